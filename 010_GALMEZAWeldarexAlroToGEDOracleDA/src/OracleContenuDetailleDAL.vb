' Stores and reads SYGID_CONTENUDETAILLE rows, each tying a convention, a contenant and a dossier
' physique together, and answers lookups and counts over them. Each method builds its command
' through MyTableConfiguration.Handler on the inherited Session's connection and enlists it with
' Session.BindToTransaction. It then sets the text from a private clause string plus a WHERE part,
' binds named parameters and runs the command. Row queries go through ObtenirItems, which maps
' columns by ordinal and disposes both the reader and the command. Creer writes the
' database-generated key back onto the ContenuDetaille it receives.
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Definitions
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Imports Oracle.DataAccess

Public Class OracleContenuDetailleDAL
    Inherits BaseDAL
    Implements IContenuDetailleDAL

#Region "Variables privées"
    'Expression de sélection de Contenudetaille
    Private selectClause As String = _
        "SELECT C.IDCONTENUDETAILLE , C.IDCONVENTION, C.IDCONTENANT, C.IDDOSSIERPHYSIQUE, " & _
        "O.TITRE, D.IDDOSSIERPHYSIQUE, " & _
        "O.IDUNITEADMINISTRATIVE, D.DATETRANSFERT, C.CREELE, C.CREEPAR " & _
        "FROM SYGID_CONTENUDETAILLE C " & _
        "LEFT JOIN SYGID_DOSSIERPHYSIQUE D ON C.IDDOSSIERPHYSIQUE = D.IDDOSSIERPHYSIQUE " & _
        "LEFT JOIN OBJET O ON C.IDDOSSIERPHYSIQUE = O.ID "

    'Expression d'insertion de Contenudetaille
    Private insertClause As String = _
        " DECLARE IDRETURN NUMBER(16); BEGIN " & _
        "INSERT INTO SYGID_CONTENUDETAILLE " & _
        "(IDCONVENTION, IDCONTENANT, IDDOSSIERPHYSIQUE, CREELE, CREEPAR) " & _
        "VALUES (:idconvention, :idcontenant, :iddossierphysique, :Creele, :CreePar) " & _
        "returning IDCONTENUDETAILLE into :IDRETURN; " & _
        "END; "

    'Expression de suppression de Contenudetaille
    Private deleteClause As String = _
        "DELETE SYGID_CONTENUDETAILLE " & _
        "WHERE IDCONTENUDETAILLE = :idcontenudetaille"

    'Expression de comptage de Contenudetaille
    Private selectCountClause As String = _
        "SELECT COUNT(*) " & _
        "FROM SYGID_CONTENUDETAILLE"

    ''' <summary>
    ''' Shared by all instances; ObtenirItems uses it to log a failure before rethrowing.
    ''' </summary>
    Private Shared m_logger As Global.GALMEZA.Weldarex.AlroTo.Commun.Logger = Global.GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

#End Region

#Region "IContenuDetailleDAL Members"

    ''' <summary>
    ''' Inserts one row and sets oContenu.IdContenuDetaille from the returned key; the command is
    ''' disposed even when execution throws.
    ''' </summary>
    Public Sub Creer(ByVal oContenu As ContenuDetaille) Implements IContenuDetailleDAL.Creer
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "Creer")
        Session.BindToTransaction(acommand)

        acommand.CommandText = insertClause

        'idconvention
        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "idconvention"
        ' An id of zero or less is treated as absent and bound as Nothing; the contenant and
        ' dossier ids below follow the same rule.
        param.Value = IIf(oContenu.IdConvention > 0, oContenu.IdConvention, Nothing)
        acommand.Parameters.Add(param)

        'idcontenant
        param = acommand.CreateParameter()
        param.ParameterName = "idcontenant"
        param.Value = IIf(oContenu.IdContenant > 0, oContenu.IdContenant, Nothing)
        acommand.Parameters.Add(param)

        'iddossierphysique
        param = acommand.CreateParameter()
        param.ParameterName = "iddossierphysique"
        param.Value = IIf(oContenu.IdDossPhysique > 0, oContenu.IdDossPhysique, Nothing)
        acommand.Parameters.Add(param)

        ' The creation date and user bound next are read from oContenu after this call, so
        ' whatever it sets there is what gets stored.
        oContenu.ModifyDateCreeUserProperties()
        ' creele
        param = acommand.CreateParameter()
        param.ParameterName = "Creele"
        param.Value = oContenu.CreerLe
        acommand.Parameters.Add(param)

        ' creepar
        param = acommand.CreateParameter()
        param.ParameterName = "CreePar"
        param.Value = oContenu.CreerPar
        acommand.Parameters.Add(param)

        ' Built as an OracleParameter rather than through CreateParameter, so its type can be
        ' Int64 and its direction Output.
        Dim aIdreturn As New Global.Oracle.DataAccess.Client.OracleParameter
        aIdreturn.OracleDbType = Global.Oracle.DataAccess.Client.OracleDbType.Int64
        aIdreturn.ParameterName = "IDRETURN"
        aIdreturn.Direction = ParameterDirection.Output

        acommand.Parameters.Add(aIdreturn)

        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf acommand.ExecuteNonQuery), "Creer")
            ' The returned value is converted to its string form and parsed as a Long.
            oContenu.IdContenuDetaille = Long.Parse(aIdreturn.Value.ToString)
        Finally
            If Not acommand Is Nothing Then
                acommand.Dispose()
            End If
        End Try
    End Sub

    Public Function ObtenirListeContenuDetailleParContenant(ByVal idContenant As Long) As System.Collections.Generic.List(Of ContenuDetaille) Implements IContenuDetailleDAL.ObtenirListeContenuDetailleParContenant
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(acommand)

        ' Rows whose objet has SUPPRIME = 'O' are dropped. With the LEFT JOIN, a row with no objet
        ' has a NULL SUPPRIME, and NULL <> 'O' is not true, so those rows are dropped too.
        acommand.CommandText = selectClause & " WHERE C.IDCONTENANT = :idcontenant AND O.SUPPRIME <> 'O'"
        ' Oracle treats a SUBSTR start of 0 as 1, so the ordering uses the first 700 characters of
        ' the title.
        acommand.CommandText += " Order by SUBSTR (o.titre,0,700)"

        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "idcontenant"
        param.Value = idContenant

        acommand.Parameters.Add(param)

        Return ObtenirItems(acommand)
    End Function

    ''' <summary>
    ''' Deletes by IdContenuDetaille only. The affected-row count is discarded, so an id with no
    ''' matching row completes without error.
    ''' </summary>
    Public Sub Supprimer(ByVal oContenu As ContenuDetaille) Implements IContenuDetailleDAL.Supprimer
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "Supprimer")
        Session.BindToTransaction(acommand)

        acommand.CommandText = deleteClause

        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "idcontenudetaille"
        param.Value = oContenu.IdContenuDetaille

        acommand.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf acommand.ExecuteNonQuery), "Supprimer")
        Finally
            If Not acommand Is Nothing Then
                acommand.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "Méthodes protégées"

    ''' <summary>
    ''' Obtient une liste d'éléments ContenuDetaille à partir d'une commande SQL
    ''' </summary>
    ''' <param name="acommand">commande</param>
    ''' <returns>Liste de ContenuDetaille</returns>
    Protected Function ObtenirItems(ByVal acommand As IDbCommand) As List(Of ContenuDetaille)
        ' Declared outside the Try so the Finally block can still close it if ExecuteReader
        ' succeeded but a later read fails.
        Dim areader As IDataReader = Nothing

        Dim aitemlist = New List(Of ContenuDetaille)

        Try
            areader = acommand.ExecuteReader()

            While areader.Read()
                Dim aitem As New ContenuDetaille
                ' Column 0 is the key. It is read without a DBNull check, as a Decimal converted
                ' to Long through its string form.
                aitem.IdContenuDetaille = Long.Parse(areader.GetDecimal(0).ToString)
                If Not areader.IsDBNull(1) Then aitem.IdConvention = areader.GetInt64(1)
                If Not areader.IsDBNull(2) Then aitem.IdContenant = areader.GetInt64(2)
                If Not areader.IsDBNull(3) Then aitem.IdDossPhysique = areader.GetInt64(3)
                If Not areader.IsDBNull(8) Then aitem.CreerLe = areader.GetDateTime(8)
                If Not areader.IsDBNull(9) Then aitem.CreerPar = BaseDAL.EncodeString(areader.GetString(9))

                aitemlist.Add(aitem)
            End While
        Catch ex As Exception
            ' Any failure while executing or reading is logged and rethrown inside a DALException
            ' named after this function; items already read are lost.
            OracleContenuDetailleDAL.m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", ex)
            Throw New DALException("ObtenirItems", ex)
        Finally
            If Not (areader Is Nothing OrElse areader.IsClosed) Then
                areader.Close()
                areader.Dispose()
            End If
            ' The command passed in is disposed here, so callers must not reuse it after this
            ' function returns.
            If Not acommand Is Nothing Then
                acommand.Dispose()
            End If
        End Try

        Return aitemlist
    End Function


    ''' <summary>
    ''' Returns the first ContenuDetaille for the given dossier physique, or Nothing if there is
    ''' none. With no ORDER BY, the database decides which row comes first when several match.
    ''' </summary>
    Public Function ObtenirContenuDetaillePar(ByVal aDosPhys As DossierPhysique) As ContenuDetaille Implements IContenuDetailleDAL.ObtenirContenuDetaillePar
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(acommand)

        acommand.CommandText = selectClause & " WHERE C.IDDOSSIERPHYSIQUE = :iddossierphysique"

        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "iddossierphysique"
        param.Value = aDosPhys.IdDossierPhysique

        acommand.Parameters.Add(param)
        Dim ll As List(Of ContenuDetaille) = ObtenirItems(acommand)

        If Not acommand Is Nothing Then
            acommand.Dispose()
        End If

        If ll.Count > 0 Then
            Return ll(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function ObtenirUnContenuDetaille(ByVal idContenuDetaille As Long) As ContenuDetaille Implements IContenuDetailleDAL.ObtenirUnContenuDetaille
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(acommand)

        acommand.CommandText = selectClause & " WHERE C.IDCONTENUDETAILLE = :idContenuDetaille"

        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "iddossierphysique"
        param.Value = idContenuDetaille

        acommand.Parameters.Add(param)
        Dim ll As List(Of ContenuDetaille) = ObtenirItems(acommand)

        If Not acommand Is Nothing Then
            acommand.Dispose()
        End If

        If ll.Count > 0 Then
            Return ll(0)
        Else
            Return Nothing
        End If
    End Function

    ' Objet enfant obligatoire (dossier physique) sans association au contenu détaillé
    Public Function ObtenirListeDossierPhysiqueSansAssocie(ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueList Implements IContenuDetailleDAL.ObtenirListeDossierPhysiqueSansAssocie
        ' The convention id is a Long concatenated into the text, so only a number enters the
        ' clause. The clause keeps dossiers of that convention that are absent from
        ' SYGID_CONTENUDETAILLE and whose objet is not marked deleted.
        Dim wc As String = "objet.idconvention = " & idConvention & " AND IDDOSSIERPHYSIQUE NOT IN (SELECT IDDOSSIERPHYSIQUE FROM SYGID_CONTENUDETAILLE) AND OBJET.SUPPRIME <> 'O' "
        Dim dal As New OracleDossierPhysiqueDAL
        ' Sharing Session and Factory makes the dossier query run on this DAL's session.
        dal.Session = MyBase.Session
        dal.Factory = MyBase.Factory
        Return dal.GetListeDossiers(wc)
    End Function

    ''' <summary>
    ''' Counts through an inner join with OBJET, so only rows whose objet is not marked SUPPRIME =
    ''' 'O' are counted. This matches the rows that ObtenirListeContenuDetailleParContenant returns.
    ''' </summary>
    Public Function ObtenirNbrContenuDetailleParContenant(ByVal idContenant As Long) As Long Implements IContenuDetailleDAL.ObtenirNbrContenuDetailleParContenant
        Dim acommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(acommand)

        acommand.CommandText = selectCountClause & ", OBJET" & " WHERE IDDOSSIERPHYSIQUE = OBJET.ID" & " AND OBJET.SUPPRIME <> 'O' " & " AND IDCONTENANT = :idcontenant"
        Dim nombre As Long = 0
        Session.BindToTransaction(acommand)
        Dim param As IDataParameter = acommand.CreateParameter()
        param.ParameterName = "idcontenant"
        param.Value = idContenant

        acommand.Parameters.Add(param)
        Try
            ' The scalar is converted to its string form; if that does not parse as a Long, the
            ' count falls back to 0.
            If Not Long.TryParse(acommand.ExecuteScalar().ToString(), nombre) Then nombre = 0
        Finally
            If Not acommand Is Nothing Then
                acommand.Dispose()
            End If
        End Try
        Return nombre
    End Function

#End Region
End Class
