' Stores and queries circulation records tied to summary content items through the
' SYGID_CIRCULATIONACONTENUSOMM link table, on top of the inherited circulation persistence. The
' constructor builds the SQL texts once and points the inherited selectClause at the joined query,
' so reads return the base circulation columns plus the content id, which CreateObject reads back.
' Writes pair the base row with a link row inside the session transaction: creation inserts the
' base row first, and deletion removes the link row first. The lookup methods differ only in their
' WHERE filter on content id, history flag and status code, while GetContenuSommaireObjetGedList
' returns bare content ids.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports System.Text

Public Class MssqlContenuSommaireCirculationDAL
    Inherits MssqlCirculationDAL
    Implements IContenuSommaireCirculation

#Region "Declaration"

    Private deleteClause As String
    Private m_selectClause As String
    Private insertClause As String
    Private SQLFETCHCONTENUSOMMAIRE As String
    ''' <summary>
    ''' Format text for wrapped errors: {0} receives the method name, and the caught exception's
    ''' message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

#Region "Initialisation"

    Public Sub New()

        deleteClause = "DELETE FROM SYGID_CIRCULATIONACONTENUSOMM WHERE IDCIRCULATION = @idcirculation "

        ' Base circulation columns followed by the content id. CreateObject reads that id at
        ' ordinal 16, so the number of base columns fixes its position.
        m_selectClause = "SELECT " & selectCirculationBase _
                & ", CIRCCS.IDCONTENUSOMMAIRE " & fromCirculationBase _
                & " INNER JOIN SYGID_CIRCULATIONACONTENUSOMM CIRCCS" _
                & " ON C.IDCIRCULATION = CIRCCS.IDCIRCULATION "

        insertClause = "INSERT INTO SYGID_CIRCULATIONACONTENUSOMM (IDCIRCULATION, IDCONTENUSOMMAIRE) VALUES " _
                 & "(@idcirculation, @idcontenusommaire)"

        ' Used by GetContenuSommaireObjetGedList, which appends more AND filters to it. It keeps
        ' links whose circulation is not historised and has status E or R.
        SQLFETCHCONTENUSOMMAIRE = "SELECT C.IDCIRCULATION, C.IDCONTENUSOMMAIRE" _
                & " FROM SYGID_CIRCULATIONACONTENUSOMM C, SYGID_CIRCULATION" _
                & " WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION" _
                & " AND ENHISTORIQUE <> '1'" _
                & " AND RESERVATIONEMPRUNT IN ('E','R')"

        ' Replaces the inherited select text, so inherited reads and EstEmpruntable use the join
        ' with the link table.
        selectClause = m_selectClause

    End Sub

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Maps one reader row: the inherited columns go through CreatePartialObject, then the content
    ''' id is read at ordinal 16.
    ''' </summary>
    Protected Overrides Function CreateObject(ByVal item As IDataReader) As Circulation
        Dim obj As New ContenuSommaireCirculation()
        CreatePartialObject(item, obj)
        obj.IdContenuSommaire = item.GetInt64(16)
        Return obj
    End Function

    ''' <summary>
    ''' The base insert runs first. The link row then uses unite.Id as it stands after that call and
    ''' stores unite.IdType as the content id. Both commands are bound to the session transaction.
    ''' </summary>
    Public Overrides Sub CreerUneCirculation(ByVal unite As Circulation)
        MyBase.CreerUneCirculation(unite)
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerUneCirculation")
        cmd.CommandText = insertClause
        Session.BindToTransaction(cmd)

        ' idcirculation
        Dim param = cmd.CreateParameter()
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        cmd.Parameters.Add(param)

        ' idcontenusommaire
        param = cmd.CreateParameter()
        param.ParameterName = "idcontenusommaire"
        param.Value = unite.IdType
        cmd.Parameters.Add(param)

        ' Dispose runs whether or not the insert throws, and the exception still propagates.
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "CreerUneCirculation")
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns every circulation of the content, whether historised or not.
    ''' </summary>
    Public Overrides Function ChercherListeCirculationPar(ByVal idType As Long) As List(Of Circulation)

        Return GetListCirculationSelect(idType, m_selectClause & " where CIRCCS.IDCONTENUSOMMAIRE = @idType ")

    End Function

    ''' <summary>
    ''' Deletes the link row before the base row. If the link delete throws, the base delete is
    ''' never reached, and the command is still disposed.
    ''' </summary>
    Public Overrides Sub SupprimerUneCirculation(ByVal unite As Circulation)

        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")
        cmd.CommandText = deleteClause
        Session.BindToTransaction(cmd)

        Dim param = cmd.CreateParameter()
        param.Value = unite.Id
        param.ParameterName = "idcirculation"

        cmd.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "SupprimerUneCirculation")

            MyBase.SupprimerUneCirculation(unite)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same as ChercherListeCirculationPar, but rows flagged ENHISTORIQUE = '1' are dropped.
    ''' </summary>
    Public Overrides Function ChercherListeActiveCirculationPar(ByVal idType As Long) As List(Of Circulation)

        Return GetListCirculationSelect(idType, m_selectClause & " WHERE CIRCCS.IDCONTENUSOMMAIRE = @idType AND C.ENHISTORIQUE <> '1'  ")

    End Function

    ''' <summary>
    ''' ROW_NUMBER over SORTIE descending ranks the content's R and E circulations, and the outer
    ''' query keeps rank 1. At most one row comes back: of two rows, it is the one with the later
    ''' SORTIE, and ties leave the pick to the server. The method returns Nothing when no row
    ''' matches.
    ''' </summary>
    Public Overrides Function GetDerniereActiveCirculation(idtype As Long) As Circulation Implements IContenuSommaireCirculation.GetDerniereActiveCirculation
        Dim sqlCmd As String
        ' The outer list, selectCirculationBase2 followed by IDCONTENUSOMMAIRE, is what
        ' CreateObject maps, so the content id must stay last.
        sqlCmd = "SELECT " & selectCirculationBase2 & ", IDCONTENUSOMMAIRE FROM  (SELECT Row_Number() Over(ORDER BY C.SORTIE DESC) as RowNum, " & selectCirculationBase & ", CIRCCS.IDCONTENUSOMMAIRE " _
                & fromCirculationBase _
                & "INNER JOIN SYGID_CIRCULATIONACONTENUSOMM CIRCCS ON C.IDCIRCULATION = CIRCCS.IDCIRCULATION " _
                & " WHERE CIRCCS.IDCONTENUSOMMAIRE = @idType and C.RESERVATIONEMPRUNT IN ('R', 'E')) as ObjetInfo " _
            & "WHERE RowNum = 1"
        Dim list As List(Of Circulation) = GetListCirculationSelect(idtype, sqlCmd)
        If list.Count > 0 Then
            Return list.Item(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Uses the same ranking as GetDerniereActiveCirculation, but over status L rows ordered by
    ''' RETOURPREVU. It returns the row with the latest expected return, or Nothing.
    ''' </summary>
    Public Overrides Function GetDernierEmprunt(idtype As Long) As Circulation Implements IContenuSommaireCirculation.GetDernierEmprunt
        Dim sqlCmd As String
        sqlCmd = "SELECT " & selectCirculationBase2 & ", IDCONTENUSOMMAIRE FROM  (SELECT Row_Number() Over(ORDER BY C.RETOURPREVU DESC) as RowNum, " & selectCirculationBase & ", CIRCCS.IDCONTENUSOMMAIRE " _
                & fromCirculationBase _
                & " INNER JOIN SYGID_CIRCULATIONACONTENUSOMM CIRCCS ON C.IDCIRCULATION = CIRCCS.IDCIRCULATION " _
                & " WHERE CIRCCS.IDCONTENUSOMMAIRE = @idType AND C.RESERVATIONEMPRUNT = 'L' ) as ObjetInfo " _
            & "WHERE RowNum = 1"
        Dim list As List(Of Circulation) = GetListCirculationSelect(idtype, sqlCmd)
        If list.Count > 0 Then
            Return list.Item(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' True only when the content has no circulation with status E. Rows with any other status do
    ''' not block, and the history flag is not checked.
    ''' </summary>
    Public Overrides Function EstEmpruntable(typeId As Long) As Boolean Implements IContenuSommaireCirculation.EstEmpruntable
        Return GetListCirculationSelect(typeId, selectClause & " WHERE CIRCCS.IDCONTENUSOMMAIRE = @idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function

    ''' <summary>
    ''' Returns only circulations flagged ENHISTORIQUE = '1'.
    ''' </summary>
    Public Overrides Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As List(Of Circulation)

        Return GetListCirculationSelect(idType, m_selectClause & " WHERE CIRCCS.IDCONTENUSOMMAIRE = @idType AND C.ENHISTORIQUE = '1'  ")

    End Function

#End Region

    ''' <summary>
    ''' Returns a new empty list whatever the arguments. Only the content-id variant queries in this
    ''' class.
    ''' </summary>
    Public Overrides Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Builds the filter by appending to SQLFETCHCONTENUSOMMAIRE. A convention clause is added
    ''' unless idConvention is 0, and an OR group is added unless idList is empty. For example,
    ''' idList {4, 9} adds " AND (C.IDCONTENUSOMMAIRE=4 OR C.IDCONTENUSOMMAIRE=9)". With neither
    ''' filter, every active E or R link is read. idList must not be Nothing; that failure happens
    ''' before the Try, so it is not wrapped.
    ''' </summary>
    Public Overrides Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim listeObjetGed As New ArrayList
        Dim command As SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing

        command = New System.Data.SqlClient.SqlCommand
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        ' Binding to the session transaction lets the query see rows written earlier in the same
        ' transaction.
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHCONTENUSOMMAIRE
        If idConvention <> 0 Then
            command.CommandText &= " AND IDCONVENTION =" & idConvention.ToString
        End If

        If idList.Count > 0 Then
            Dim strFiltre As New StringBuilder
            Dim firstTime As Boolean = True

            For Each id As Long In idList
                If Not firstTime Then
                    strFiltre.Append(" OR ")
                End If
                strFiltre.Append("C.IDCONTENUSOMMAIRE=" & id.ToString)
                firstTime = False
            Next
            command.CommandText &= " AND (" & strFiltre.ToString() & ")"
        End If

        Try
            reader = command.ExecuteReader()
            While reader.Read()
                ' Column 1 is the content id. There is no DISTINCT, so an id repeats once for each
                ' matching circulation.
                listeObjetGed.Add(reader.GetInt64(1))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetContenuSommaireObjetGedList", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetContenuSommaireObjetGedList") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return listeObjetGed
    End Function

#Region "Prpriétés"

    ''' <summary>
    ''' CType throws InvalidCastException when the session connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region
End Class
