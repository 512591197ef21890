' Data access for conservation rules in an Oracle database: deleting a rule, listing the retention
' periods of a convention, and searching rules by text with paging. Each public method builds an
' OracleCommand on the session's connection and binds it to any open session transaction. Result
' rows are turned into domain objects by the two private reader mappers, which read columns by
' position. Every string read from the database passes through EncodeString before it is stored.
' Errors are logged and rethrown as DALException, and commands and readers are disposed in Finally
' blocks.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.AntiXSSProtection

Partial Public Class OracleRegleConservationDAL
    Inherits OracleObjetDAL
    Implements IRegleConservationDAL


    Public Sub DeleteRegleConservation(ByVal regleId As Long) Implements IRegleConservationDAL.DeleteRegleConservation

        ' Set only when this method opens the transaction itself, so that it commits or rolls back
        ' only its own work and never a transaction owned by a caller.
        Dim startedTransaction As Boolean

        Dim dataSourceCmd As OracleCommand = Nothing

        ' If a caller already holds a transaction, the delete joins it and the caller decides
        ' whether it is committed.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try

            'Exécute la requête
            dataSourceCmd = New OracleCommand
            dataSourceCmd.CommandType = CommandType.Text
            dataSourceCmd.Connection = DataSourceConnection
            ' Without this binding the command would run outside the session transaction and could
            ' not be rolled back with it.
            Session.BindToTransaction(dataSourceCmd)

            dataSourceCmd.CommandText = "DELETE REGLECONSERVATION WHERE ID = :ID"

            ' An ID that matches no row deletes nothing and raises no error, so the call still
            ' succeeds.
            AddParamToCommand(dataSourceCmd, "ID", OracleDbType.Int64, regleId)

            dataSourceCmd.ExecuteNonQuery()

            If startedTransaction Then Session.CommitTransaction()

        Catch ex As Exception

            ' Undoes the delete only if this method started the transaction; otherwise the
            ' exception carries the failure up to the caller that owns it.
            If startedTransaction Then Session.RollbackTransaction()
            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteRegleConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRegleConservation") & ex.Message, ex)

        Finally
            If dataSourceCmd IsNot Nothing Then dataSourceCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Maps the current reader row to a RegleConservation by fixed column position, so it depends
    ''' on the column order of the SELECT in SQLFETCHREGLE. Ordinals 0, 1, 8, 27 and 58 are read
    ''' without a null check, so the query must return a value there. The second and third support
    ''' of each printed exemplaire phase sit at ordinals 28 to 39, after column 27, not next to the
    ''' first support. The reader is passed ByRef but is never reassigned; only the current row is
    ''' read.
    ''' </summary>
    Private Function CreateRegleConservationFromDataReader(ByRef objReader As OracleDataReader) As RegleConservation
        Dim newRegle As New RegleConservation

        With objReader

            newRegle.ID = .GetInt64(0)
            newRegle.IdConvention = .GetInt64(1)

            If Not .IsDBNull(2) Then newRegle.Code = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then newRegle.Titre = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then newRegle.Remarque = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then newRegle.Descripteur = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then newRegle.NumeroCalendrier = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then newRegle.DateApprobation = .GetDateTime(7)

            ' The character column is encoded first and then turned into a Boolean by
            ' SetBooleanFromChar.
            newRegle.IsEssentiel = SetBooleanFromChar(EncodeString(.GetString(8)))
            ' Columns 9 to 26 and 28 to 39 fill ExemplairePrimaire and ExemplaireSecondaire. Each
            ' holds an active, a semi-active and an inactive phase, and each phase has a period
            ' ID, up to three support IDs and a remark.
            If Not .IsDBNull(9) Then newRegle.ExemplairePrimaire.IDDelaisActif = .GetInt64(9)
            If Not .IsDBNull(10) Then newRegle.ExemplairePrimaire.IDSupportActif1 = .GetInt64(10)
            If Not .IsDBNull(28) Then newRegle.ExemplairePrimaire.IDSupportActif2 = .GetInt64(28)
            If Not .IsDBNull(29) Then newRegle.ExemplairePrimaire.IDSupportActif3 = .GetInt64(29)
            If Not .IsDBNull(11) Then newRegle.ExemplairePrimaire.RemarqueActif = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then newRegle.ExemplairePrimaire.IDDelaisSemiActif = .GetInt64(12)
            If Not .IsDBNull(13) Then newRegle.ExemplairePrimaire.IDSupportSemiActif1 = .GetInt64(13)
            If Not .IsDBNull(30) Then newRegle.ExemplairePrimaire.IDSupportSemiActif2 = .GetInt64(30)
            If Not .IsDBNull(31) Then newRegle.ExemplairePrimaire.IDSupportSemiActif3 = .GetInt64(31)
            If Not .IsDBNull(14) Then newRegle.ExemplairePrimaire.RemarqueSemiActif = EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then newRegle.ExemplairePrimaire.IDDelaisInactif = .GetInt64(15)
            If Not .IsDBNull(16) Then newRegle.ExemplairePrimaire.IDSupportInactif1 = .GetInt64(16)
            If Not .IsDBNull(32) Then newRegle.ExemplairePrimaire.IDSupportInactif2 = .GetInt64(32)
            If Not .IsDBNull(33) Then newRegle.ExemplairePrimaire.IDSupportInactif3 = .GetInt64(33)
            If Not .IsDBNull(17) Then newRegle.ExemplairePrimaire.RemarqueInactif = EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then newRegle.ExemplaireSecondaire.IDDelaisActif = .GetInt64(18)
            If Not .IsDBNull(19) Then newRegle.ExemplaireSecondaire.IDSupportActif1 = .GetInt64(19)
            If Not .IsDBNull(34) Then newRegle.ExemplaireSecondaire.IDSupportActif2 = .GetInt64(34)
            If Not .IsDBNull(35) Then newRegle.ExemplaireSecondaire.IDSupportActif3 = .GetInt64(35)
            If Not .IsDBNull(20) Then newRegle.ExemplaireSecondaire.RemarqueActif = EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then newRegle.ExemplaireSecondaire.IDDelaisSemiActif = .GetInt64(21)
            If Not .IsDBNull(22) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif1 = .GetInt64(22)
            If Not .IsDBNull(36) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif2 = .GetInt64(36)
            If Not .IsDBNull(37) Then newRegle.ExemplaireSecondaire.IDSupportSemiActif3 = .GetInt64(37)
            If Not .IsDBNull(23) Then newRegle.ExemplaireSecondaire.RemarqueSemiActif = EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then newRegle.ExemplaireSecondaire.IDDelaisInactif = .GetInt64(24)
            If Not .IsDBNull(25) Then newRegle.ExemplaireSecondaire.IDSupportInactif1 = .GetInt64(25)
            If Not .IsDBNull(38) Then newRegle.ExemplaireSecondaire.IDSupportInactif2 = .GetInt64(38)
            If Not .IsDBNull(39) Then newRegle.ExemplaireSecondaire.IDSupportInactif3 = .GetInt64(39)
            If Not .IsDBNull(26) Then newRegle.ExemplaireSecondaire.RemarqueInactif = EncodeString(.GetString(26))
            newRegle.Specifique = SetBooleanFromChar(EncodeString(.GetString(27)))

            If Not .IsDBNull(40) Then newRegle.CreerLe = .GetDateTime(40)
            If Not .IsDBNull(41) Then newRegle.CreerPar = EncodeString(.GetString(41))
            If Not .IsDBNull(42) Then newRegle.ModifieLe = .GetDateTime(42)
            If Not .IsDBNull(43) Then newRegle.ModifiePar = EncodeString(.GetString(43))
            If Not .IsDBNull(44) Then newRegle.InactiveDate = .GetDateTime(44)

            If Not .IsDBNull(45) Then newRegle.BanqueDonnee = EncodeString(.GetString(45))
            If Not .IsDBNull(46) Then newRegle.SystemeInfo = EncodeString(.GetString(46))

            If Not .IsDBNull(47) Then newRegle.NoAnnexe = EncodeString(.GetString(47))
            If Not .IsDBNull(48) Then newRegle.TypeDocument = EncodeString(.GetString(48))
            If Not .IsDBNull(49) Then newRegle.FLR = EncodeString(.GetString(49))
            If Not .IsDBNull(50) Then newRegle.ApplyParamRulerCalDates = SetBooleanFromChar(EncodeString(.GetString(50)))
            ' These calendar values are stored as text. CInt parses the encoded string, so text
            ' that is not numeric throws InvalidCastException, which the caller wraps in a
            ' DALException.
            If Not .IsDBNull(51) Then newRegle.CalCalDatPhyASA = CInt(EncodeString(.GetString(51)))
            If Not .IsDBNull(52) Then newRegle.CalCalDatPhySAI = CInt(EncodeString(.GetString(52)))
            If Not .IsDBNull(53) Then newRegle.CalCalDatElectASA = CInt(EncodeString(.GetString(53)))
            If Not .IsDBNull(54) Then newRegle.CalCalDatElectSAI = CInt(EncodeString(.GetString(54)))
            ' Convert.ToInt32 rounds a Decimal to the nearest integer, with halves going to the
            ' even value: 2.5 becomes 2 and 3.5 becomes 4.
            If Not .IsDBNull(55) Then newRegle.GenDureeConservation = Convert.ToInt32(.GetDecimal(55))
            If Not .IsDBNull(56) Then newRegle.Recueil = EncodeString(.GetString(56))
            If Not .IsDBNull(57) Then newRegle.RegleRecueil = EncodeString(.GetString(57))
            newRegle.IsConfidential = SetBooleanFromChar(EncodeString(.GetString(58)))

            ' The digital exemplaires (columns 59 to 76) keep only one support per phase, unlike
            ' the printed ones, which keep three.
            If Not .IsDBNull(59) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisActif = .GetInt64(59)
            If Not .IsDBNull(60) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportActif1 = .GetInt64(60)
            If Not .IsDBNull(61) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueActif = EncodeString(.GetString(61))
            If Not .IsDBNull(62) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = .GetInt64(62)
            If Not .IsDBNull(63) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportSemiActif1 = .GetInt64(63)
            If Not .IsDBNull(64) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueSemiActif = EncodeString(.GetString(64))
            If Not .IsDBNull(65) Then newRegle.ExemplaireNumeriquePrimaire.IDDelaisInactif = .GetInt64(65)
            If Not .IsDBNull(66) Then newRegle.ExemplaireNumeriquePrimaire.IDSupportInactif1 = .GetInt64(66)
            If Not .IsDBNull(67) Then newRegle.ExemplaireNumeriquePrimaire.RemarqueInactif = EncodeString(.GetString(67))
            If Not .IsDBNull(68) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisActif = .GetInt64(68)
            If Not .IsDBNull(69) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportActif1 = .GetInt64(69)
            If Not .IsDBNull(70) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueActif = EncodeString(.GetString(70))
            If Not .IsDBNull(71) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = .GetInt64(71)
            If Not .IsDBNull(72) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 = .GetInt64(72)
            If Not .IsDBNull(73) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueSemiActif = EncodeString(.GetString(73))
            If Not .IsDBNull(74) Then newRegle.ExemplaireNumeriqueSecondaire.IDDelaisInactif = .GetInt64(74)
            If Not .IsDBNull(75) Then newRegle.ExemplaireNumeriqueSecondaire.IDSupportInactif1 = .GetInt64(75)
            If Not .IsDBNull(76) Then newRegle.ExemplaireNumeriqueSecondaire.RemarqueInactif = EncodeString(.GetString(76))
            If Not .IsDBNull(77) Then newRegle.RemarqueGenerale = EncodeString(.GetString(77))
            If Not .IsDBNull(78) Then newRegle.CalCalDatObj365ASA = CInt(EncodeString(.GetString(78)))
            If Not .IsDBNull(79) Then newRegle.CalCalDatObj365SAI = CInt(EncodeString(.GetString(79)))
            If Not .IsDBNull(80) Then newRegle.TitreRecueil = EncodeString(.GetString(80))
            If Not .IsDBNull(81) Then newRegle.RecueilManuel = SetBooleanFromChar(EncodeString(.GetString(81)))
            If Not .IsDBNull(82) Then newRegle.IdRecueil = .GetInt64(82)
            If Not .IsDBNull(83) Then newRegle.IdRegleRecueil = .GetInt64(83)

        End With

        Return newRegle

    End Function

    ''' <summary>
    ''' Maps a row of SQLFETCHREGLE DELAI by position: ID, code, title and descriptor, then 24
    ''' columns that pair a code and a description for each phase (active, semi-active, inactive).
    ''' The pairs cover the primary and secondary exemplaires, first printed (4 to 15) and then
    ''' digital (16 to 27). Only the ID is read without a null check.
    ''' </summary>
    Private Function CreateRegleDelaisFromDataReader(ByRef objReader As OracleDataReader) As RegleConservationDelais
        Dim newRegle As New RegleConservationDelais

        With objReader

            newRegle.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then newRegle.code = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then newRegle.titre = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then newRegle.descripteur = EncodeString(.GetString(3))

            If Not .IsDBNull(4) Then newRegle.delaisPrimaireCodeActif = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then newRegle.delaisPrimaireDescriptionActif = EncodeString(.GetString(5))

            If Not .IsDBNull(6) Then newRegle.delaisPrimaireCodeSemiActif = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then newRegle.delaisPrimaireDescriptionSemiActif = EncodeString(.GetString(7))

            If Not .IsDBNull(8) Then newRegle.delaisPrimaireCodeInactif = EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then newRegle.delaisPrimaireDescriptionInactif = EncodeString(.GetString(9))

            If Not .IsDBNull(10) Then newRegle.delaisSecondaireCodeActif = EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then newRegle.delaisSecondaireDescriptionActif = EncodeString(.GetString(11))

            If Not .IsDBNull(12) Then newRegle.delaisSecondaireCodeSemiActif = EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then newRegle.delaisSecondaireDescriptionSemiActif = EncodeString(.GetString(13))

            If Not .IsDBNull(14) Then newRegle.delaisSecondaireCodeInactif = EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then newRegle.delaisSecondaireDescriptionInactif = EncodeString(.GetString(15))

            If Not .IsDBNull(16) Then newRegle.delaisPrimaireNumCodeActif = EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then newRegle.delaisPrimaireNumDescriptionActif = EncodeString(.GetString(17))

            If Not .IsDBNull(18) Then newRegle.delaisPrimaireNumCodeSemiActif = EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then newRegle.delaisPrimaireNumDescriptionSemiActif = EncodeString(.GetString(19))

            If Not .IsDBNull(20) Then newRegle.delaisPrimaireNumCodeInactif = EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then newRegle.delaisPrimaireNumDescriptionInactif = EncodeString(.GetString(21))

            If Not .IsDBNull(22) Then newRegle.delaisSecondaireNumCodeActif = EncodeString(.GetString(22))
            If Not .IsDBNull(23) Then newRegle.delaisSecondaireNumDescriptionActif = EncodeString(.GetString(23))

            If Not .IsDBNull(24) Then newRegle.delaisSecondaireNumCodeSemiActif = EncodeString(.GetString(24))
            If Not .IsDBNull(25) Then newRegle.delaisSecondaireNumDescriptionSemiActif = EncodeString(.GetString(25))

            If Not .IsDBNull(26) Then newRegle.delaisSecondaireNumCodeInactif = EncodeString(.GetString(26))
            If Not .IsDBNull(27) Then newRegle.delaisSecondaireNumDescriptionInactif = EncodeString(.GetString(27))

        End With

        Return newRegle

    End Function

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The cast throws InvalidCastException if the session's connection is not an
            ' OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns the retention periods of every rule of one convention, in the order the query yields
    ''' them. It starts no transaction of its own. It only joins one that is already open.
    ''' </summary>
    Public Function GetListeReglesDelaisParConvention(ByVal idconvention As Long) As RegleConservationDelaisList Implements IRegleConservationDAL.GetListeReglesDelaisParConvention

        Dim collDomRetour As New RegleConservationDelaisList

        Dim objReader As OracleDataReader = Nothing

        'Déclaration de la commande
        Dim dataSourceCmd As New OracleCommand
        dataSourceCmd.CommandType = CommandType.Text
        dataSourceCmd.Connection = DataSourceConnection
        Session.BindToTransaction(dataSourceCmd)
        dataSourceCmd.CommandText = SQLFETCHREGLEDELAI


        ' Only one parameter is bound and BindByName is not set, so it is bound by position to the
        ' query's single placeholder.
        AddParamToCommand(dataSourceCmd, "idconvention", OracleDbType.Int64, idconvention)

        Try

            objReader = dataSourceCmd.ExecuteReader()

            While objReader.Read()
                collDomRetour.Add(CreateRegleDelaisFromDataReader(objReader))
            End While

        Catch ex As Exception

            m_logger.[Error]("Erreur à l'exécution de la fonction 'GetListeReglesDelaisParConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeReglesDelaisParConvention") & ex.Message, ex)

        Finally
            If objReader IsNot Nothing Then

                ' The reader is closed and disposed only while it is still open; a reader found
                ' already closed is left as it is.
                If Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If

            End If

            If dataSourceCmd IsNot Nothing Then dataSourceCmd.Dispose()
        End Try


        ' A convention with no rules gives an empty list, not Nothing.
        Return collDomRetour

    End Function

    ''' <summary>
    ''' Retourne une liste de règle de conservation qui correspondent au critère de recherche
    ''' </summary>
    ''' <param name="typeSearch">Type de recherche</param>
    ''' <param name="value">Valeur recherchée</param>
    ''' <returns>La liste des règles trouvées</returns>
    Public Function FindReglesBy(ByVal typeSearch As String, ByVal value As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As RegleConservationList Implements IRegleConservationDAL.FindReglesBy

        ' Two statements are used: a COUNT over the same WHERE clause gives totalRecords, and a
        ' fetch over the same clause returns only the rows of the requested page.
        Dim dataSourceCmd As OracleCommand = Nothing
        Dim dataSourceCmdCount As OracleCommand = Nothing

        Dim objReader As OracleDataReader = Nothing

        Dim concatString, orderByString As String

        Dim collDomRetour As New RegleConservationList

        concatString = String.Empty
        orderByString = String.Empty

        Try

            'Exécute la requête
            dataSourceCmdCount = New OracleCommand
            dataSourceCmdCount.Connection = DataSourceConnection
            Session.BindToTransaction(dataSourceCmdCount)
            dataSourceCmdCount.CommandType = CommandType.Text
            ' BindByName is needed because the parameters are added with IdConvention first, while
            ' :filter comes first in the SQL text. In the RemarqueDescripteur case, :filter also
            ' appears twice but is bound once.
            dataSourceCmdCount.BindByName = True

            ' Every known search type keeps only non-specific rules (SPECIFIQUE = '0') of the
            ' given convention. Any other value leaves both strings empty, so the base count and
            ' fetch texts run with no filter or ordering added.
            Select Case typeSearch
                Case "Descripteur"
                    concatString = " where lower(descripteur) like :filter AND IDCONVENTION = :IdConvention AND SPECIFIQUE = '0'"
                    orderByString = " order by descripteur asc"
                Case "Remarque"
                    concatString = " where lower(remarque) like :filter AND IDCONVENTION = :IdConvention AND SPECIFIQUE = '0'"
                    orderByString = " order by remarque asc"
                Case "RemarqueDescripteur"
                    concatString = " where (lower(remarque) like :filter OR lower(descripteur) like :filter) AND IDCONVENTION = :IdConvention AND SPECIFIQUE = '0'"
                    orderByString = " order by remarque asc, descripteur asc"
                Case "NoCalendrier"
                    concatString = " where lower(numerocalendrier) like :filter AND IDCONVENTION = :IdConvention AND SPECIFIQUE = '0'"
                    orderByString = " order by numerocalendrier asc"
            End Select

            dataSourceCmdCount.CommandText = SQLCOUNTREGLE + concatString
            AddParamToCommand(dataSourceCmdCount, "IdConvention", OracleDbType.Int64, idconvention)
            ' Lower-casing the value and the column makes the LIKE match case-insensitive. No
            ' wildcards are added here, so the caller must put any % in value. A value of Nothing
            ' throws NullReferenceException, which is wrapped below.
            AddParamToCommand(dataSourceCmdCount, "filter", OracleDbType.Varchar2, value.ToLower)

            ' ExecuteScalar returns an Object, and the conversion to Integer is implicit.
            totalRecords = dataSourceCmdCount.ExecuteScalar

            ' Leaving early still runs the Finally block, which disposes the count command. The
            ' fetch command is still Nothing at that point.
            If totalRecords <= 0 Then Return collDomRetour

            'Exécute la requête
            dataSourceCmd = New OracleCommand
            dataSourceCmd.Connection = DataSourceConnection
            Session.BindToTransaction(dataSourceCmd)

            dataSourceCmd.CommandType = CommandType.Text
            dataSourceCmd.BindByName = True
            ' The ORDER BY goes only on the fetch. The page boundaries depend on it, while the
            ' count does not.
            dataSourceCmd.CommandText = SQLFETCHREGLE + concatString + orderByString
            AddParamToCommand(dataSourceCmd, "IdConvention", OracleDbType.Int64, idconvention)
            AddParamToCommand(dataSourceCmd, "filter", OracleDbType.Varchar2, value.ToLower)

            objReader = dataSourceCmd.ExecuteReader()

            Dim counter As Integer = 0
            ' Paging happens on the client side by skipping rows. For example, pageSize 10 and
            ' pageIndex 2 give startRow 20 and endRow 29: rows 0 to 19 are read and dropped, rows
            ' 20 to 29 are mapped, and when counter reaches 30 the loop stops.
            Dim startRow As Integer = (pageSize * pageIndex)
            Dim endRow As Integer = startRow + pageSize - 1

            While objReader.Read()

                If counter >= startRow Then collDomRetour.Add(CreateRegleConservationFromDataReader(objReader))

                counter += 1

                If counter > endRow Then

                    ' Cancel asks the server to stop sending the remaining rows, because the page
                    ' is already complete.
                    dataSourceCmd.Cancel()

                    Exit While
                End If

            End While


        Catch ex As Exception

            ' Unlike the other methods, this one logs and wraps only the original message, with no
            ' ERRORMESSAGE prefix.
            m_logger.[Error](ex.Message, ex)
            Throw New DALException(ex.Message, ex)

        Finally
            If objReader IsNot Nothing Then

                If Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If

            End If

            ' Both commands are disposed here. The count command exists from the start of the Try,
            ' while the fetch command may still be Nothing.
            If dataSourceCmd IsNot Nothing Then dataSourceCmd.Dispose()
            If dataSourceCmdCount IsNot Nothing Then dataSourceCmdCount.Dispose()
        End Try

        ' On an empty count this is an empty list. Otherwise it holds at most pageSize rules, and
        ' fewer on the last page or past the end.
        Return collDomRetour

    End Function


End Class
