' Deletes a retention rule by ID, lists the delay codes and descriptions of a convention's rules,
' and runs a paged text search over a convention's non-specific rules. Each public method builds a
' SqlCommand on the session connection, binds it to the session's transaction, runs it, and turns
' rows into objects through one of two private builders. Those builders read columns purely by
' ordinal, so they depend on the column order of the SELECT text they are given. Errors are logged
' through m_logger and rethrown as DALException, while Finally blocks dispose commands and close
' readers. DeleteRegleConservation is the only method that opens and ends a transaction itself,
' and only when the session has none.
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient

Partial Public Class MssqlRegleConservationDAL
    Inherits MssqlObjetDAL
    Implements IRegleConservationDAL

#Region " Méthodes "

#Region "Methode de creation d'objet à partir des resulatats de la base de données"

    ''' <summary>
    ''' Permet de créer une règle de conservation à partir du datareader retourné par une commande SQl
    ''' </summary>
    ''' <param name="objReader">DataReader contenant le résultat de la commande SQL</param>
    ''' <returns>Nouvel objet RegleConservation</returns>
    Private Function CreateRegleConservationFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As RegleConservation
        ' Builds one rule from the reader's current row, so the caller must already have called
        ' Read. The ordinals are not grouped by topic: the second and third support IDs of both
        ' paper copies sit at 28–39, after Specifique at 27. Each nullable column is guarded by
        ' IsDBNull, so a NULL leaves that property at whatever default RegleConservation gives it.
        Dim objRegleTmp As New RegleConservation

        With objReader

            ' ID and convention ID are read without an IsDBNull check, so a NULL in column 0 or 1
            ' throws here and reaches the caller's Catch.
            objRegleTmp.ID = .GetInt64(0)
            objRegleTmp.IdConvention = .GetInt64(1)
            ' Text columns pass through the inherited EncodeString before assignment. The same
            ' treatment is applied to every string read in both builders.
            If Not .IsDBNull(2) Then objRegleTmp.Code = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objRegleTmp.Titre = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objRegleTmp.Remarque = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objRegleTmp.Descripteur = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objRegleTmp.NumeroCalendrier = EncodeString(.GetString(6))

            If Not .IsDBNull(7) Then objRegleTmp.DateApprobation = .GetDateTime(7)

            ' Column 8 is not null-checked, so GetString throws on NULL; columns 27 and 58 below
            ' are handled the same way. The single-character value is turned into a Boolean by
            ' SetBooleanFromChar.
            objRegleTmp.IsEssentiel = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(8)))

            If Not .IsDBNull(9) Then objRegleTmp.ExemplairePrimaire.IDDelaisActif = .GetInt64(9)
            If Not .IsDBNull(10) Then objRegleTmp.ExemplairePrimaire.IDSupportActif1 = .GetInt64(10)
            ' The three active supports of the primary paper copy come from columns 10, 28 and 29.
            ' The semi-active and inactive supports follow the same split: 13/30/31 and 16/32/33.
            If Not .IsDBNull(28) Then objRegleTmp.ExemplairePrimaire.IDSupportActif2 = .GetInt64(28)
            If Not .IsDBNull(29) Then objRegleTmp.ExemplairePrimaire.IDSupportActif3 = .GetInt64(29)
            If Not .IsDBNull(11) Then objRegleTmp.ExemplairePrimaire.RemarqueActif = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objRegleTmp.ExemplairePrimaire.IDDelaisSemiActif = .GetInt64(12)
            If Not .IsDBNull(13) Then objRegleTmp.ExemplairePrimaire.IDSupportSemiActif1 = .GetInt64(13)
            If Not .IsDBNull(30) Then objRegleTmp.ExemplairePrimaire.IDSupportSemiActif2 = .GetInt64(30)
            If Not .IsDBNull(31) Then objRegleTmp.ExemplairePrimaire.IDSupportSemiActif3 = .GetInt64(31)
            If Not .IsDBNull(14) Then objRegleTmp.ExemplairePrimaire.RemarqueSemiActif = EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objRegleTmp.ExemplairePrimaire.IDDelaisInactif = .GetInt64(15)
            If Not .IsDBNull(16) Then objRegleTmp.ExemplairePrimaire.IDSupportInactif1 = .GetInt64(16)
            If Not .IsDBNull(32) Then objRegleTmp.ExemplairePrimaire.IDSupportInactif2 = .GetInt64(32)
            If Not .IsDBNull(33) Then objRegleTmp.ExemplairePrimaire.IDSupportInactif3 = .GetInt64(33)
            If Not .IsDBNull(17) Then objRegleTmp.ExemplairePrimaire.RemarqueInactif = EncodeString(.GetString(17))

            ' The secondary paper copy mirrors the primary one. Delays, first supports and remarks
            ' are at 18–26, and second and third supports are at 34–39.
            If Not .IsDBNull(18) Then objRegleTmp.ExemplaireSecondaire.IDDelaisActif = .GetInt64(18)
            If Not .IsDBNull(19) Then objRegleTmp.ExemplaireSecondaire.IDSupportActif1 = .GetInt64(19)
            If Not .IsDBNull(34) Then objRegleTmp.ExemplaireSecondaire.IDSupportActif2 = .GetInt64(34)
            If Not .IsDBNull(35) Then objRegleTmp.ExemplaireSecondaire.IDSupportActif3 = .GetInt64(35)
            If Not .IsDBNull(20) Then objRegleTmp.ExemplaireSecondaire.RemarqueActif = EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then objRegleTmp.ExemplaireSecondaire.IDDelaisSemiActif = .GetInt64(21)
            If Not .IsDBNull(22) Then objRegleTmp.ExemplaireSecondaire.IDSupportSemiActif1 = .GetInt64(22)
            If Not .IsDBNull(36) Then objRegleTmp.ExemplaireSecondaire.IDSupportSemiActif2 = .GetInt64(36)
            If Not .IsDBNull(37) Then objRegleTmp.ExemplaireSecondaire.IDSupportSemiActif3 = .GetInt64(37)
            If Not .IsDBNull(23) Then objRegleTmp.ExemplaireSecondaire.RemarqueSemiActif = EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then objRegleTmp.ExemplaireSecondaire.IDDelaisInactif = .GetInt64(24)
            If Not .IsDBNull(25) Then objRegleTmp.ExemplaireSecondaire.IDSupportInactif1 = .GetInt64(25)
            If Not .IsDBNull(38) Then objRegleTmp.ExemplaireSecondaire.IDSupportInactif2 = .GetInt64(38)
            If Not .IsDBNull(39) Then objRegleTmp.ExemplaireSecondaire.IDSupportInactif3 = .GetInt64(39)
            If Not .IsDBNull(26) Then objRegleTmp.ExemplaireSecondaire.RemarqueInactif = EncodeString(.GetString(26))

            objRegleTmp.Specifique = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(27)))

            If Not .IsDBNull(40) Then objRegleTmp.CreerLe = .GetDateTime(40)
            If Not .IsDBNull(41) Then objRegleTmp.CreerPar = EncodeString(.GetString(41))
            If Not .IsDBNull(42) Then objRegleTmp.ModifieLe = .GetDateTime(42)
            If Not .IsDBNull(43) Then objRegleTmp.ModifiePar = EncodeString(.GetString(43))
            If Not .IsDBNull(44) Then objRegleTmp.InactiveDate = .GetDateTime(44)

            If Not .IsDBNull(45) Then objRegleTmp.BanqueDonnee = EncodeString(.GetString(45))
            If Not .IsDBNull(46) Then objRegleTmp.SystemeInfo = EncodeString(.GetString(46))
            If Not .IsDBNull(47) Then objRegleTmp.NoAnnexe = EncodeString(.GetString(47))
            If Not .IsDBNull(48) Then objRegleTmp.TypeDocument = EncodeString(.GetString(48))
            If Not .IsDBNull(49) Then objRegleTmp.FLR = EncodeString(.GetString(49))

            If Not .IsDBNull(50) Then objRegleTmp.ApplyParamRulerCalDates = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(50)))
            ' These four calendar values arrive as strings and are parsed with CInt, so "30"
            ' becomes 30. A non-numeric string throws InvalidCastException.
            If Not .IsDBNull(51) Then objRegleTmp.CalCalDatPhyASA = CInt(EncodeString(.GetString(51)))
            If Not .IsDBNull(52) Then objRegleTmp.CalCalDatPhySAI = CInt(EncodeString(.GetString(52)))
            If Not .IsDBNull(53) Then objRegleTmp.CalCalDatElectASA = CInt(EncodeString(.GetString(53)))
            If Not .IsDBNull(54) Then objRegleTmp.CalCalDatElectSAI = CInt(EncodeString(.GetString(54)))
            ' Column 55 is decimal, and CInt rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
            If Not .IsDBNull(55) Then objRegleTmp.GenDureeConservation = CInt(.GetDecimal(55))
            If Not .IsDBNull(56) Then objRegleTmp.Recueil = EncodeString(.GetString(56))
            If Not .IsDBNull(57) Then objRegleTmp.RegleRecueil = EncodeString(.GetString(57))

            objRegleTmp.IsConfidential = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(58)))

            ' Digital copies carry a single support per phase. Columns 59–67 hold the primary copy
            ' and 68–76 the secondary, each as a delay, support and remark triple for the active,
            ' semi-active and inactive phases.
            If Not .IsDBNull(59) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDDelaisActif = .GetInt64(59)
            If Not .IsDBNull(60) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDSupportActif1 = .GetInt64(60)
            If Not .IsDBNull(61) Then objRegleTmp.ExemplaireNumeriquePrimaire.RemarqueActif = EncodeString(.GetString(61))
            If Not .IsDBNull(62) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = .GetInt64(62)
            If Not .IsDBNull(63) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDSupportSemiActif1 = .GetInt64(63)
            If Not .IsDBNull(64) Then objRegleTmp.ExemplaireNumeriquePrimaire.RemarqueSemiActif = EncodeString(.GetString(64))
            If Not .IsDBNull(65) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDDelaisInactif = .GetInt64(65)
            If Not .IsDBNull(66) Then objRegleTmp.ExemplaireNumeriquePrimaire.IDSupportInactif1 = .GetInt64(66)
            If Not .IsDBNull(67) Then objRegleTmp.ExemplaireNumeriquePrimaire.RemarqueInactif = EncodeString(.GetString(67))

            If Not .IsDBNull(68) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDDelaisActif = .GetInt64(68)
            If Not .IsDBNull(69) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDSupportActif1 = .GetInt64(69)
            If Not .IsDBNull(70) Then objRegleTmp.ExemplaireNumeriqueSecondaire.RemarqueActif = EncodeString(.GetString(70))
            If Not .IsDBNull(71) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = .GetInt64(71)
            If Not .IsDBNull(72) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 = .GetInt64(72)
            If Not .IsDBNull(73) Then objRegleTmp.ExemplaireNumeriqueSecondaire.RemarqueSemiActif = EncodeString(.GetString(73))
            If Not .IsDBNull(74) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDDelaisInactif = .GetInt64(74)
            If Not .IsDBNull(75) Then objRegleTmp.ExemplaireNumeriqueSecondaire.IDSupportInactif1 = .GetInt64(75)
            If Not .IsDBNull(76) Then objRegleTmp.ExemplaireNumeriqueSecondaire.RemarqueInactif = EncodeString(.GetString(76))

            If Not .IsDBNull(77) Then objRegleTmp.RemarqueGenerale = EncodeString(.GetString(77))

            ' Also stored as text and parsed with CInt, with the same failure on non-numeric
            ' input.
            If Not .IsDBNull(78) Then objRegleTmp.CalCalDatObj365ASA = CInt(EncodeString(.GetString(78)))
            If Not .IsDBNull(79) Then objRegleTmp.CalCalDatObj365SAI = CInt(EncodeString(.GetString(79)))

            If Not .IsDBNull(80) Then objRegleTmp.TitreRecueil = EncodeString(.GetString(80))
            ' Unlike IsEssentiel, Specifique and IsConfidential, this flag is null-checked before
            ' the conversion. A NULL therefore leaves the default rather than throwing.
            If Not .IsDBNull(81) Then objRegleTmp.RecueilManuel = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(81)))
            If Not .IsDBNull(82) Then objRegleTmp.IdRecueil = .GetInt64(82)
            If Not .IsDBNull(83) Then objRegleTmp.IdRegleRecueil = .GetInt64(83)
        End With

        Return objRegleTmp
    End Function

    ''' <summary>
    ''' Permet de créer une regle de conservationDelais à partir du datareader retourné par une commande SQl
    ''' </summary>
    ''' <param name="objReader">DataReader contenant le résultat de la commande SQL</param>
    ''' <returns>Nouvel objet RegleConservation</returns>
    Private Function CreateRegleDelaisFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As RegleConservationDelais
        ' Column 0 is the required ID, and columns 1–3 hold code, title and descriptor. Columns
        ' 4–15 are code and description pairs per phase, first for the primary copy and then for
        ' the secondary. Columns 16–27 repeat that layout for the digital copies; for example,
        ' column 9 is the primary inactive description and column 21 the digital primary inactive
        ' description.
        Dim objRegleTmp As New GED.RegleConservationDelais

        With objReader
            objRegleTmp.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objRegleTmp.code = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objRegleTmp.titre = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objRegleTmp.descripteur = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objRegleTmp.delaisPrimaireCodeActif = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objRegleTmp.delaisPrimaireDescriptionActif = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objRegleTmp.delaisPrimaireCodeSemiActif = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objRegleTmp.delaisPrimaireDescriptionSemiActif = EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objRegleTmp.delaisPrimaireCodeInactif = EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objRegleTmp.delaisPrimaireDescriptionInactif = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objRegleTmp.delaisSecondaireCodeActif = EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then objRegleTmp.delaisSecondaireDescriptionActif = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objRegleTmp.delaisSecondaireCodeSemiActif = EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objRegleTmp.delaisSecondaireDescriptionSemiActif = EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objRegleTmp.delaisSecondaireCodeInactif = EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objRegleTmp.delaisSecondaireDescriptionInactif = EncodeString(.GetString(15))

            If Not .IsDBNull(16) Then objRegleTmp.delaisPrimaireNumCodeActif = EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objRegleTmp.delaisPrimaireNumDescriptionActif = EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objRegleTmp.delaisPrimaireNumCodeSemiActif = EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then objRegleTmp.delaisPrimaireNumDescriptionSemiActif = EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then objRegleTmp.delaisPrimaireNumCodeInactif = EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then objRegleTmp.delaisPrimaireNumDescriptionInactif = EncodeString(.GetString(21))
            If Not .IsDBNull(22) Then objRegleTmp.delaisSecondaireNumCodeActif = EncodeString(.GetString(22))
            If Not .IsDBNull(23) Then objRegleTmp.delaisSecondaireNumDescriptionActif = EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then objRegleTmp.delaisSecondaireNumCodeSemiActif = EncodeString(.GetString(24))
            If Not .IsDBNull(25) Then objRegleTmp.delaisSecondaireNumDescriptionSemiActif = EncodeString(.GetString(25))
            If Not .IsDBNull(26) Then objRegleTmp.delaisSecondaireNumCodeInactif = EncodeString(.GetString(26))
            If Not .IsDBNull(27) Then objRegleTmp.delaisSecondaireNumDescriptionInactif = EncodeString(.GetString(27))

        End With

        Return objRegleTmp
    End Function

#End Region

#Region "Accesseurs"

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' The session connection must be a SqlConnection at run time, or DirectCast throws
            ' InvalidCastException. Every command in this file takes its connection from here.
            Return DirectCast(MyBase.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region "Gestion de la suppression de règles de conservation"

    ''' <summary>
    ''' Méthode permettant de supprimer une regle de conservation
    ''' </summary>
    ''' <param name="regleId">ID de la règle de conservation à supprimer</param>
    ''' <remarks></remarks>
    Public Sub DeleteRegleConservation(ByVal regleId As Int64) Implements IRegleConservationDAL.DeleteRegleConservation
        Dim m_cmd As New SqlClient.SqlCommand
        ' True means this call owns the transaction, despite the name, and so is responsible for
        ' committing or rolling it back.
        Dim bIsInTransaction As Boolean

        ' When a caller already has a transaction open, the delete joins it, and commit or
        ' rollback is left to that caller.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bIsInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            'Déclaration de la commande SQL
            m_cmd.CommandType = CommandType.Text
            ' SqlClient refuses to run a command on a connection that has a pending local
            ' transaction unless the command is enlisted in it. That is why the binding on the
            ' next line comes before execution.
            m_cmd.Connection = DataSourceConnection
            'On lie cette commande à la transaction
            Session.BindToTransaction(m_cmd)

            ' Deleting an ID that does not exist affects zero rows, and the row count is ignored,
            ' so this is not reported as an error.
            m_cmd.CommandText = "DELETE REGLECONSERVATION WHERE ID = @ID"
            MssqlCommun.AddParamToCommand(m_cmd, "ID", SqlDbType.BigInt, regleId)

            m_cmd.ExecuteNonQuery()

            If bIsInTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            ' The rollback happens only when this method started the transaction. The error is
            ' then rethrown as a DALException whose message is the formatted ERRORMESSAGE followed
            ' by the original message.
            If bIsInTransaction Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRegleConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRegleConservation") & ex.Message, ex)
        Finally
            ' The Finally block runs on success, on failure and on the rethrow, so the command is
            ' always disposed.
            If Not m_cmd Is Nothing Then m_cmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Autre Méthodes"

    ''' <summary>
    ''' Methode qui récupére la liste des regles de conservation pour une convention
    ''' </summary>
    ''' <param name="idconvention">id de la convention</param>
    ''' <returns>retourne la liste des regles de conservation</returns>
    ''' <remarks></remarks>
    Public Function GetListeReglesDelaisParConvention(ByVal idconvention As Int64) As GED.RegleConservationDelaisList Implements IRegleConservationDAL.GetListeReglesDelaisParConvention

        ' Returns an empty list when the convention has no rules. The command is set up before the
        ' Try, so an exception there escapes without being logged or wrapped.
        Dim mCol As New GED.RegleConservationDelaisList
        Dim mReader As SqlClient.SqlDataReader = Nothing
        Dim mCmd As New SqlClient.SqlCommand

        mCmd.CommandType = CommandType.Text
        mCmd.Connection = DataSourceConnection
        Session.BindToTransaction(mCmd)
        ' This query must take an @idconvention parameter and return the 28 columns in the order
        ' that CreateRegleDelaisFromDataReader expects.
        mCmd.CommandText = SQLFETCHREGLEDELAI
        MssqlCommun.AddParamToCommand(mCmd, "idconvention", SqlDbType.BigInt, idconvention)
        Try
            mReader = mCmd.ExecuteReader()

            Do While mReader.Read()
                mCol.Add(CreateRegleDelaisFromDataReader(mReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeReglesDelaisParConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeReglesDelaisParConvention") & ex.Message, ex)

        Finally
            'Libération des différentes ressources
            If Not mCmd Is Nothing Then mCmd.Dispose()
            ' The reader is closed even on failure, because a connection without MARS cannot run
            ' another command while a reader is still open on it.
            If Not mReader Is Nothing Then
                If Not mReader.IsClosed Then mReader.Close()
            End If
        End Try
        Return mCol
    End Function

#End Region

#Region "Méthodes de recherche d'objets"

    ''' <summary>
    ''' Méthodes permettant de retrouver un ensemble d'objets selon un critère de recherche
    ''' </summary>
    ''' <param name="typeSearch">Type de recherche (Remarque, Descripteur, RémarqueDescripteur)</param>
    ''' <param name="value">Valeur à rechercher</param>
    ''' <param name="pageSize">Nombre d'enregistrements par page</param>
    ''' <param name="pageIndex">Index de la page à retourner</param>
    ''' <param name="totalRecords">Nombre total d'enregistrements</param>
    ''' <returns>Collection des objets trouvés</returns>
    ''' <remarks></remarks>
    Public Function FindReglesBy(ByVal typeSearch As String, ByVal value As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Int64) As RegleConservationList Implements IRegleConservationDAL.FindReglesBy
        ' Paging uses two queries that share the same WHERE clause. A count query first fills
        ' totalRecords. A fetch query then reads rows from the start, skipping those before the
        ' requested page on the client.
        Dim m_cmdGetRecords As SqlClient.SqlCommand = Nothing
        Dim m_cmdCount As SqlClient.SqlCommand = Nothing
        Dim m_dr As SqlClient.SqlDataReader = Nothing
        Dim m_ColRules As New GED.RegleConservationList
        Dim strCountCondition As String = String.Empty
        Dim strOrderBy As String = String.Empty

        Try
            m_cmdCount = New SqlClient.SqlCommand
            m_cmdCount.Connection = DataSourceConnection
            m_cmdCount.CommandType = CommandType.Text

            Session.BindToTransaction(m_cmdCount)

            ' When typeSearch matches none of the four cases, the condition and ORDER BY stay
            ' empty. Both queries then run without any WHERE clause, so the convention and
            ' SPECIFIQUE filters do not apply, and the two parameters are added but unused.
            Select Case typeSearch
                Case "Descripteur"
                    ' The column and the lowercased value are compared with LIKE, which makes the
                    ' match case-insensitive. Nothing adds wildcards here, so for a
                    ' contains-search the caller must pass something like "%abc%".
                    strCountCondition = " where lower(descripteur) like @filter AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"
                    strOrderBy = " order by descripteur asc"
                Case "Remarque"
                    strCountCondition = " where lower(remarque) like @filter AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"
                    strOrderBy = " order by remarque asc"
                Case "RemarqueDescripteur"
                    strCountCondition = " where (lower(remarque) like @filter OR lower(descripteur) like @filter) AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"
                    strOrderBy = " order by remarque asc, descripteur asc"
                Case "NoCalendrier"
                    strCountCondition = " where lower(numerocalendrier) like @filter AND IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"
                    strOrderBy = " order by numerocalendrier asc"
            End Select

            m_cmdCount.CommandText = SQLCOUNTREGLE & strCountCondition
            MssqlCommun.AddParamToCommand(m_cmdCount, "IdConvention", SqlDbType.BigInt, idconvention)
            MssqlCommun.AddParamToCommand(m_cmdCount, "filter", SqlDbType.NVarChar, value.ToLower)
            ' CInt turns the scalar into the total. A DBNull or Nothing result converts to 0,
            ' which leads to the early return below.
            totalRecords = CInt(m_cmdCount.ExecuteScalar())

            ' The method returns an empty list, and the Finally block still disposes the count
            ' command.
            If totalRecords <= 0 Then Return m_ColRules

            m_cmdGetRecords = New SqlClient.SqlCommand
            m_cmdGetRecords.Connection = DataSourceConnection
            m_cmdGetRecords.CommandType = CommandType.Text

            Session.BindToTransaction(m_cmdGetRecords)

            ' The fetch reuses the same condition and parameter values as the count, so
            ' totalRecords matches the rows it can return. SQLFETCHREGLE must yield columns 0–83
            ' as read by CreateRegleConservationFromDataReader.
            m_cmdGetRecords.CommandText = SQLFETCHREGLE & strCountCondition & strOrderBy
            MssqlCommun.AddParamToCommand(m_cmdGetRecords, "IdConvention", SqlDbType.BigInt, idconvention)
            MssqlCommun.AddParamToCommand(m_cmdGetRecords, "filter", SqlDbType.NVarChar, value.ToLower)

            m_dr = m_cmdGetRecords.ExecuteReader()

            Dim idx As Integer = 0
            ' pageIndex is zero-based. With pageSize 10 and pageIndex 2, absoluteMin is 20 and
            ' absoluteMax is 29. Rows 0–19 are read and skipped, rows 20–29 are mapped, and once
            ' idx reaches 30 the loop stops. With pageSize 0 and pageIndex 0, absoluteMax is -1,
            ' so row 0 is still added before the loop exits.
            Dim absoluteMin As Integer = (pageSize * pageIndex)
            Dim absoluteMax As Integer = absoluteMin + pageSize - 1

            While m_dr.Read()
                If idx >= absoluteMin Then
                    m_ColRules.Add(CreateRegleConservationFromDataReader(m_dr))
                End If

                idx += 1

                ' Si on a déjà left.count + length alors 
                ' on cancel la commande et on ne lit plus 
                ' les enregistrements suivants
                If idx > absoluteMax Then
                    ' Cancelling before the reader is closed stops the server from streaming the
                    ' rest of the result set. Closing alone would read and discard every remaining
                    ' row.
                    m_cmdGetRecords.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            ' Unlike the other methods, only ex.Message is logged and wrapped, without the
            ' ERRORMESSAGE prefix.
            m_logger.Error(ex.Message, ex)

            Throw New Commun.DAL.DALException(ex.Message, ex)
        Finally
            If Not m_cmdGetRecords Is Nothing Then m_cmdGetRecords.Dispose()
            If Not m_cmdCount Is Nothing Then m_cmdCount.Dispose()

            If Not m_dr Is Nothing AndAlso Not m_dr.IsClosed Then m_dr.Close()
        End Try

        ' A page past the end, or a final partial page, returns fewer than pageSize rules, or
        ' none, while totalRecords still holds the full count.
        Return m_ColRules
    End Function

#End Region
#End Region

End Class
