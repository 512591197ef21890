' Handles circulations of physical folders, each tied to a circulation through the link table
' SYGID_CIRCULATIONADOSSIERPHYS. The constructor replaces the inherited select with a join that
' appends IDDOSSIERPHYSIQUE as column 16, so inherited reads return only linked rows and
' CreateObject can read that folder id. Writes pair the base row with its link row: create inserts
' the circulation first to get its id, and delete removes the link before the circulation.
' Filtered lookups pass WHERE fragments on the folder id to the base helpers. One method collects
' the folder ids held by active circulations.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entite
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports System.Text

Public Class MssqlDossierPhysiqueCirculationDAL
    Inherits MssqlCirculationDAL
    Implements IDossierPhysiqueCirculation
    ''' <summary>
    ''' An inner join, so circulations without a link row never appear in results that use this
    ''' select.
    ''' </summary>
    Private m_selectClause As String = "SELECT " & selectCirculationBase & ", " & "CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & fromCirculationBase & " INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS CIRCULATIONADOSSIERPHYSIQUE ON C.IDCIRCULATION = CIRCULATIONADOSSIERPHYSIQUE.IDCIRCULATION"
    Private insertClause As String = "INSERT INTO SYGID_CIRCULATIONADOSSIERPHYS (IDCIRCULATION, IDDOSSIERPHYSIQUE) VALUES (@idcirculation, @iddossierphysique)"
    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATIONADOSSIERPHYS WHERE IDCIRCULATION = @idcirculation"
    ''' <summary>
    ''' Keeps only rows not in history and in state 'E' or 'R'. GetDossierPhysiqueObjetGedList
    ''' appends convention and folder-id conditions to this text.
    ''' </summary>
    Private SQLFETCHDOSSIERPHYSIQUE As String = "SELECT C.IDCIRCULATION, C.IDDOSSIERPHYSIQUE FROM SYGID_CIRCULATIONADOSSIERPHYS C, SYGID_CIRCULATION WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION AND ENHISTORIQUE <> '1' AND RESERVATIONEMPRUNT IN ('E','R')" ' pour récupérer les ids de dossiers phys liés à une convention
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    Public Sub New()
        ' Runs after the base field initializers, so from here on inherited methods that read
        ' selectClause use this joined query.
        selectClause = m_selectClause
    End Sub
    Protected Overrides Function CreateObject(ByVal item As System.Data.IDataReader) As Circulation
        Dim circulation As New DossierPhysiqueCirculation
        CreatePartialObject(item, circulation)
        ' Position 16 is the IDDOSSIERPHYSIQUE column that each select issued by this class
        ' appends.
        circulation.IdDossierPhysique = item.GetInt64(COLS.TYPECIRCULATION)
        Return circulation
    End Function

    Public Overrides Sub CreerUneCirculation(ByVal unite As Circulation)
        ' Must run first, because the base insert sets unite.Id and the link row needs it.
        MyBase.CreerUneCirculation(unite)

        Dim sqlcommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")
        sqlcommand.CommandText = insertClause
        Session.BindToTransaction(sqlcommand)


        Dim param As IDataParameter = sqlcommand.CreateParameter()
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        sqlcommand.Parameters.Add(param)
        param = sqlcommand.CreateParameter()
        param.ParameterName = "iddossierphysique"

        ' The folder id stored in the link row comes from the entity's IdType.
        param.Value = unite.IdType
        sqlcommand.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf sqlcommand.ExecuteNonQuery, "CreerDossierPhysiqueCirculation")
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
                sqlcommand = Nothing
            End If
        End Try
    End Sub
    Public Overrides Function ChercherListeCirculationPar(ByVal idType As Long) As System.Collections.Generic.List(Of Circulation)
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idType ")
    End Function
    ''' <summary>
    ''' Deletes the link row, then calls the base delete for the circulation itself. If the first
    ''' command throws, the base delete is skipped.
    ''' </summary>
    Public Overrides Sub SupprimerUneCirculation(ByVal unite As Circulation)

        Dim sqlcommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")
        sqlcommand.CommandText = deleteClause
        Session.BindToTransaction(sqlcommand)
        Dim param As IDataParameter = sqlcommand.CreateParameter
        param.Value = unite.Id
        param.ParameterName = "idcirculation"
        sqlcommand.Parameters.Add(param)
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf sqlcommand.ExecuteNonQuery, "SupprimerUneCirculation")
            MyBase.SupprimerUneCirculation(unite)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
                sqlcommand = Nothing
            End If
        End Try
    End Sub
    Public Overrides Function ChercherListeActiveCirculationPar(ByVal idType As Long) As List(Of Circulation)
        ' Active means ENHISTORIQUE is not '1', whatever the reservation state.
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idType AND C.ENHISTORIQUE <> '1' ")
    End Function

    Public Overrides Function GetDerniereActiveCirculation(ByVal idType As Long) As Circulation
        ' Row_Number over SORTIE descending keeps only the latest circulation in state 'R' or 'E'
        ' for the folder. The outer select lists unaliased columns in COLS order plus
        ' IDDOSSIERPHYSIQUE, so CreateObject reads the same positions.
        Dim temp As String = "SELECT " + selectCirculationBase2 + ", IDDOSSIERPHYSIQUE " +
            "FROM (SELECT Row_Number() Over(ORDER BY C.SORTIE DESC) as RowNum, " & selectCirculationBase & ", " & "CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & fromCirculationBase & "INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS CIRCULATIONADOSSIERPHYSIQUE ON C.IDCIRCULATION = CIRCULATIONADOSSIERPHYSIQUE.IDCIRCULATION WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idType AND C.RESERVATIONEMPRUNT IN ( 'R', 'E')) as ObjetInfo WHERE(RowNum = 1)"
        Dim l As List(Of Circulation) = GetListCirculationSelect(idType, temp)
        ' A folder with no reserved or borrowed circulation gets Nothing.
        If l.Count > 0 Then
            Return l(0)
        End If
        Return Nothing
    End Function
    Public Overrides Function GetDernierEmprunt(ByVal idtype As Long) As Circulation
        ' Same pattern, but it keeps rows in state 'L', the letter RETOUR is stored as, and takes
        ' the one with the latest expected return date.
        Dim query As String = "SELECT " + selectCirculationBase2 + ", IDDOSSIERPHYSIQUE " +
           "FROM (SELECT Row_Number() Over(ORDER BY C.RETOURPREVU DESC) as RowNum, " & selectCirculationBase & ", " & "CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & fromCirculationBase & "INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS CIRCULATIONADOSSIERPHYSIQUE ON C.IDCIRCULATION = CIRCULATIONADOSSIERPHYSIQUE.IDCIRCULATION WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idType AND C.RESERVATIONEMPRUNT = 'L') as ObjetInfo WHERE(RowNum = 1)"
        Dim l As List(Of Circulation) = GetListCirculationSelect(idtype, query)
        If l.Count > 0 Then
            Return l(0)
        End If
        Return Nothing
    End Function
    Public Overrides Function EstEmpruntable(ByVal typeId As Long) As Boolean
        ' True when the folder has no circulation in state 'E'. A reservation in state 'R' does
        ' not affect the result.
        Return GetListCirculationSelect(typeId, selectClause + " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function
    Public Overrides Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As List(Of Circulation)
        ' Historical circulations are those with ENHISTORIQUE = '1'.
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = @idType AND C.ENHISTORIQUE = '1' ")
    End Function
    ''' <summary>
    ''' Returns the folder ids (column 1) of active circulations as Long values. A convention id of
    ''' 0 skips the convention filter, and an empty idList skips the folder filter.
    ''' </summary>
    Public Overrides Function GetDossierPhysiqueObjetGedList(idConvention As Long, ByVal idList As List(Of Long)) As ArrayList
        Dim resultlist As New ArrayList
        Dim Command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Command = New SqlCommand
        Command.CommandType = CommandType.Text
        Command.Connection = DataSourceConnection
        Session.BindToTransaction(Command)
        Command.CommandText = SQLFETCHDOSSIERPHYSIQUE
        If idConvention <> 0 Then
            Command.CommandText += " AND IDCONVENTION =" & idConvention.ToString
        End If
        If idList.Count > 0 Then
            Dim cond As New StringBuilder
            Dim firstPass As Boolean = True
            ' Builds an OR chain. For idList {5, 9} the text gains " AND (C.IDDOSSIERPHYSIQUE=5 OR
            ' C.IDDOSSIERPHYSIQUE=9)".
            For Each id As Long In idList
                If firstPass = False Then
                    cond.Append(" OR ")
                End If
                cond.Append("C.IDDOSSIERPHYSIQUE=" & id.ToString)
                firstPass = False
            Next
            Command.CommandText += " AND (" & cond.ToString & ")"
        End If

        Try
            reader = Command.ExecuteReader()
            While (reader.Read())
                Dim objid As Long = reader.GetInt64(1)
                resultlist.Add(objid)

            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetDossierPhysiqueObjetGedList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueObjetGedList") + ex.Message, ex)

        Finally
            If (Command IsNot Nothing) Then
                Command.Dispose()
                Command = Nothing
            End If
            If (reader IsNot Nothing) Then
                If Not (reader.IsClosed) Then
                    reader.Close()
                End If
            End If
        End Try
        Return resultlist

    End Function
    Public Overrides Function GetDocumentPhysiqueObjetGedList(idConvention As Long, ByVal idList As List(Of Long)) As ArrayList
        ' Folder circulations track no document ids here, so this returns an empty list.
        Return New ArrayList
    End Function
    Public Overrides Function GetContenuSommaireObjetGedList(idConvention As Long, ByVal idList As List(Of Long)) As ArrayList
        Return New ArrayList
    End Function
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' Casts the session connection, and CType throws InvalidCastException if it is not a
            ' SqlConnection.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property
End Class
