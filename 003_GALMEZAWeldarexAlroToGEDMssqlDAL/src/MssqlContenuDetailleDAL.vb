' Stores and reads the rows of SYGID_CONTENUDETAILLE, each linking a convention, a container and a
' physical file. Every command is created through MyTableConfiguration.Handler from the session
' connection and bound to the session transaction before use. Reads join selectClause to a WHERE
' clause, then hand the command to ObtenirItems, which maps rows by ordinal and disposes the
' command. The query for unlinked physical files is passed to MssqlDossierPhysiqueDAL, which
' receives this instance's Session and Factory.
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlContenuDetailleDAL
    Inherits BaseDAL
    Implements IContenuDetailleDAL


    ''' <summary>
    ''' Shared by all instances and used only to log read failures in ObtenirItems before they are
    ''' rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#Region "Commandes SQL"
    ''' <summary>
    ''' Column order is a contract with ObtenirItems, which reads ordinals 0 to 3, 8 and 9 and
    ''' ignores the title, transfer date and administrative unit columns. Both joins are LEFT JOINs,
    ''' but callers that filter on O.SUPPRIME drop rows with no matching OBJET. This happens because
    ''' a null SUPPRIME fails the &lt;&gt; 'O' test.
    ''' </summary>
    Private selectClause As String = "SELECT C.IDCONTENUDETAILLE , C.IDCONVENTION, C.IDCONTENANT, C.IDDOSSIERPHYSIQUE, O.TITRE, D.IDDOSSIERPHYSIQUE, O.IDUNITEADMINISTRATIVE, D.DATETRANSFERT, C.CREELE, C.CREEPAR" +
        " FROM SYGID_CONTENUDETAILLE C LEFT JOIN SYGID_DOSSIERPHYSIQUE D ON C.IDDOSSIERPHYSIQUE = D.IDDOSSIERPHYSIQUE LEFT JOIN OBJET O ON C.IDDOSSIERPHYSIQUE = O.ID "
    Private insertClause As String = "INSERT INTO SYGID_CONTENUDETAILLE (IDCONVENTION, IDCONTENANT, IDDOSSIERPHYSIQUE, CREELE, CREEPAR) VALUES (@idconvention, @idcontenant, @iddossierphysique, @Creele, @CreePar) SET @Id = SCOPE_IDENTITY()"
    Private deleteClause As String = "DELETE SYGID_CONTENUDETAILLE WHERE IDCONTENUDETAILLE = @idcontenudetaille"
    Private selectCountClause As String = "SELECT COUNT(*) FROM SYGID_CONTENUDETAILLE"
#End Region

#Region "IContenuDetailleDAL Members"

    ''' <summary>
    ''' Inserts one row and writes the generated id back into oContenu.IdContenuDetaille. The object
    ''' is therefore changed twice: by ModifyDateCreeUserProperties and by the new id.
    ''' </summary>
    Public Sub Creer(ByVal oContenu As ContenuDetaille) Implements IContenuDetailleDAL.Creer

        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "Creer")
        command.CommandText = insertClause
        Session.BindToTransaction(command)

        Dim param As IDataParameter

        param = command.CreateParameter
        param.ParameterName = "idconvention"
        ' Only positive ids are sent; zero or a negative value gives a database null instead of the
        ' id.
        param.Value = IIf(oContenu.IdConvention > 0, oContenu.IdConvention, DBNull.Value)
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idcontenant"
        param.Value = IIf(oContenu.IdContenant > 0, oContenu.IdContenant, DBNull.Value)
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "iddossierphysique"
        param.Value = IIf(oContenu.IdDossPhysique > 0, oContenu.IdDossPhysique, DBNull.Value)
        command.Parameters.Add(param)

        ' Seulement les propriétés 'CreerLe' et 'CreerPar' seront sauvegardées en BD.
        oContenu.ModifyDateCreeUserProperties()

        ' These values are read after ModifyDateCreeUserProperties has run, so the parameters
        ' carry what that call set, not the object's earlier values.
        param = command.CreateParameter
        param.ParameterName = "Creele"
        param.Value = oContenu.CreerLe
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "CreePar"
        param.Value = oContenu.CreerPar
        command.Parameters.Add(param)

        ' Built as a SqlParameter, which ties this method to a SqlClient command. BigInt matches
        ' the Long cast applied to its value after execution.
        param = New SqlParameter("@Id", SqlDbType.BigInt)
        param.Direction = ParameterDirection.Output
        command.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "Creer")
            ' The output value exists only after the batch has run. If ExecuteNonQuery throws, the
            ' id on oContenu is left unchanged, and the Finally block still disposes the command.
            oContenu.IdContenuDetaille = CType(param.Value, Long)
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try
    End Sub

    Public Function ObtenirListeContenuDetailleParContenant(ByVal idContenant As Long) As List(Of ContenuDetaille) Implements IContenuDetailleDAL.ObtenirListeContenuDetailleParContenant
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        ' Deleted objects are excluded and the list is sorted by title, although the title is not
        ' mapped onto the returned items.
        command.CommandText = selectClause & " WHERE C.IDCONTENANT = @idcontenant AND O.SUPPRIME <> 'O'"
        With command
            .CommandText &= " Order by o.titre "
        End With

        Session.BindToTransaction(command)
        Dim param As IDataParameter

        param = command.CreateParameter
        param.ParameterName = "idcontenant"
        param.Value = idContenant
        command.Parameters.Add(param)

        Return Me.ObtenirItems(command)
    End Function
    ''' <summary>
    ''' Deletes by IdContenuDetaille alone, and the affected row count is discarded. An id that
    ''' matches no row therefore changes nothing.
    ''' </summary>
    Public Sub Supprimer(ByVal oContenu As ContenuDetaille) Implements IContenuDetailleDAL.Supprimer

        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "Supprimer")
        command.CommandText = deleteClause
        Session.BindToTransaction(command)

        Dim param As IDataParameter
        param = command.CreateParameter
        param.ParameterName = "idcontenudetaille"
        param.Value = oContenu.IdContenuDetaille
        command.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "Supprimer")
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Runs the command, maps each row and returns the list, which is empty when nothing matches.
    ''' Any failure is logged and rethrown as a DALException. The command is disposed and the reader
    ''' closed in every case, so callers cannot reuse the command afterwards.
    ''' </summary>
    Protected Function ObtenirItems(ByVal acommand As IDbCommand) As List(Of ContenuDetaille)
        Dim reader As IDataReader = Nothing
        Dim lstContenu As New List(Of ContenuDetaille)
        Dim objContenuDetaille As ContenuDetaille
        Try
            reader = acommand.ExecuteReader()
            While reader.Read()
                objContenuDetaille = New ContenuDetaille
                If Not reader.IsDBNull(0) Then objContenuDetaille.IdContenuDetaille = reader.GetInt64(0)
                If Not reader.IsDBNull(1) Then objContenuDetaille.IdConvention = reader.GetInt64(1)
                If Not reader.IsDBNull(2) Then objContenuDetaille.IdContenant = reader.GetInt64(2)
                If Not reader.IsDBNull(3) Then objContenuDetaille.IdDossPhysique = reader.GetInt64(3)
                If Not reader.IsDBNull(8) Then objContenuDetaille.CreerLe = reader.GetDateTime(8)
                If Not reader.IsDBNull(9) Then objContenuDetaille.CreerPar = BaseDAL.EncodeString(reader.GetString(9))
                lstContenu.Add(objContenuDetaille)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", ex)
            Throw New DALException("ObtenirItems", ex)
        Finally
            If Not acommand Is Nothing Then acommand.Dispose()
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Try
        Return lstContenu
    End Function
    ''' <summary>
    ''' Returns the first link found for the physical file, or Nothing when there is none. The query
    ''' has no ORDER BY, so when several rows share the file, the one returned is whichever row the
    ''' server yields first.
    ''' </summary>
    Public Function ObtenirContenuDetaillePar(ByVal aDosPhys As DossierPhysique) As ContenuDetaille Implements IContenuDetailleDAL.ObtenirContenuDetaillePar
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        command.CommandText = selectClause & " WHERE C.IDDOSSIERPHYSIQUE = @iddossierphysique"
        Session.BindToTransaction(command)
        Dim param As IDataParameter
        Dim lstDossierPhys As List(Of ContenuDetaille)
        Dim objDosPhys As ContenuDetaille

        param = command.CreateParameter
        param.ParameterName = "iddossierphysique"
        param.Value = aDosPhys.IdDossierPhysique
        command.Parameters.Add(param)

        lstDossierPhys = ObtenirItems(command)
        If Not command Is Nothing Then command.Dispose()
        If lstDossierPhys.Count > 0 Then
            objDosPhys = lstDossierPhys(0)
        Else
            objDosPhys = Nothing
        End If
        Return objDosPhys
    End Function
    Public Function ObtenirUnContenuDetaille(ByVal idContenuDetaille As Long) As ContenuDetaille Implements IContenuDetailleDAL.ObtenirUnContenuDetaille
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        command.CommandText = selectClause & " WHERE C.IDCONTENUDETAILLE = @idContenuDetaille"
        Session.BindToTransaction(command)
        Dim param As IDataParameter
        Dim lstDossierPhys As List(Of ContenuDetaille)
        Dim objDosPhys As ContenuDetaille

        param = command.CreateParameter
        param.ParameterName = "IdContenuDetaille"
        param.Value = idContenuDetaille
        command.Parameters.Add(param)

        lstDossierPhys = ObtenirItems(command)
        If Not command Is Nothing Then command.Dispose()
        If lstDossierPhys.Count > 0 Then
            objDosPhys = lstDossierPhys(0)
        Else
            objDosPhys = Nothing
        End If
        Return objDosPhys
    End Function

    Public Function ObtenirListeDossierPhysiqueSansAssocie(ByVal idConvention As Long) As DossierPhysiqueList Implements IContenuDetailleDAL.ObtenirListeDossierPhysiqueSansAssocie
        ' idConvention is a Long, so the concatenated text is always a plain number. The NOT IN
        ' subquery keeps only that convention's files with no row in SYGID_CONTENUDETAILLE. For
        ' example, a convention with files 5 and 6 where only 5 is linked returns file 6.
        Dim whereClause As String = "objet.idconvention = " & idConvention & " AND IDDOSSIERPHYSIQUE NOT IN (SELECT IDDOSSIERPHYSIQUE FROM SYGID_CONTENUDETAILLE) AND OBJET.SUPPRIME <> 'O' "
        ' The helper is given this instance's Session and Factory rather than getting its own.
        Dim dalDosp As MssqlDossierPhysiqueDAL = New MssqlDossierPhysiqueDAL With {.Session = Me.Session, .Factory = Me.Factory}
        Return dalDosp.GetListeDossiers(whereClause)
    End Function
    Public Function ObtenirNbrContenuDetailleParContenant(ByVal idContenant As Long) As Long Implements IContenuDetailleDAL.ObtenirNbrContenuDetailleParContenant
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        ' Appending ", OBJET" turns the count into an implicit join with OBJET. Only links whose
        ' physical file has a non-deleted object are counted.
        command.CommandText = selectCountClause & ", OBJET WHERE IDDOSSIERPHYSIQUE = OBJET.ID AND OBJET.SUPPRIME <> 'O' AND IDCONTENANT = @idcontenant"
        Dim nb As Long = 0
        Me.Session.BindToTransaction(command)

        Dim param As IDataParameter

        param = command.CreateParameter
        param.ParameterName = "idcontenant"
        param.Value = idContenant
        command.Parameters.Add(param)
        Try
            ' COUNT(*) yields a single value, and TryParse reads its text form. The result falls
            ' back to 0 if that text cannot be parsed as a Long.
            If Not Long.TryParse(command.ExecuteScalar().ToString, nb) Then
                nb = 0
            End If
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return nb
    End Function

#End Region
End Class
