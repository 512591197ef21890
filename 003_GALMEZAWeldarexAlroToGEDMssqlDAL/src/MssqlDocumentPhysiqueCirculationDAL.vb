' Stores and queries circulation records tied to physical documents through the
' SYGID_CIRCULATIONADOCUMENTPHYS link table, extending the inherited circulation persistence. The
' constructor prepares the SQL texts and sets the inherited selectClause to the joined query, so
' each mapped row carries the document id after the base columns. Creation inserts the base row
' and then the link row; deletion removes the link row and then the base row; both run in the
' session transaction. The list lookups pass only a WHERE fragment to the inherited
' GetListCirculationBy, while the "latest" lookups and EstEmpruntable build full statements for
' GetListCirculationSelect. GetDocumentPhysiqueObjetGedList returns raw document ids.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports System.Text

Public Class MssqlDocumentPhysiqueCirculationDAL
    Inherits MssqlCirculationDAL
    Implements IDocumentPhysiqueCirculation

#Region "Declaration"

    Private deleteClause As String
    Private m_selectClause As String
    Private insertClause As String
    Private SQLFETCHDOCUMENTPHYSIQUE As String
    ''' <summary>
    ''' Format text for wrapped errors: {0} takes the method name, and the caught exception's
    ''' message follows it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

#Region "Initialisation"

    Public Sub New()

        deleteClause = "DELETE FROM SYGID_CIRCULATIONADOCUMENTPHYS WHERE IDCIRCULATION = @idcirculation "

        ' Base circulation columns with the document id appended last, which is where CreateObject
        ' reads it (ordinal 16).
        m_selectClause = "SELECT " & selectCirculationBase & ", CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & fromCirculationBase _
                & " INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS CIRCULATIONADOCUMENTPHYSIQUE" _
                & " ON C.IDCIRCULATION = CIRCULATIONADOCUMENTPHYSIQUE.IDCIRCULATION "

        insertClause = "INSERT INTO SYGID_CIRCULATIONADOCUMENTPHYS (IDCIRCULATION, IDDOCUMENTPHYSIQUE) VALUES " & " (@idcirculation, @iddocumentphysique)"

        ' Read only by GetDocumentPhysiqueObjetGedList, which appends AND filters. It keeps links
        ' whose circulation is not historised and has status E or R.
        SQLFETCHDOCUMENTPHYSIQUE = "SELECT C.IDCIRCULATION, C.IDDOCUMENTPHYSIQUE" _
                & " FROM SYGID_CIRCULATIONADOCUMENTPHYS C, SYGID_CIRCULATION" _
                & " WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION" _
                & " AND ENHISTORIQUE <> '1'" _
                & " AND RESERVATIONEMPRUNT IN ('E','R')"

        ' Points the inherited select text at the join, so inherited reads and EstEmpruntable
        ' include the document id.
        selectClause = m_selectClause

    End Sub

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' CreatePartialObject fills the inherited fields, then ordinal 16 gives the document id. The
    ''' ToString and Parse round trip yields the same Int64 value.
    ''' </summary>
    Protected Overrides Function CreateObject(ByVal item As IDataReader) As Circulation
        Dim obj As New DocumentPhysiqueCirculation()
        CreatePartialObject(item, obj)
        obj.IdDocumentPhysique = Int64.Parse(item.GetInt64(16).ToString)
        Return obj
    End Function

    ''' <summary>
    ''' The base insert comes first. The link row then takes unite.Id as left by that call and
    ''' stores unite.IdType as the document id, bound to the same session transaction.
    ''' </summary>
    Public Overrides Sub CreerUneCirculation(ByVal unite As Circulation)
        MyBase.CreerUneCirculation(unite)
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")
        cmd.CommandText = insertClause
        Session.BindToTransaction(cmd)

        Dim param = cmd.CreateParameter()
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        cmd.Parameters.Add(param)

        param = cmd.CreateParameter()
        param.ParameterName = "iddocumentphysique"
        param.Value = unite.IdType
        cmd.Parameters.Add(param)

        ' The command is disposed even when the insert throws, and the exception still reaches the
        ' caller.
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "CreerDocumentPhysiqueCirculation")
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' This local selectClause shadows the inherited field, so only the WHERE fragment is passed
    ''' and the field stays unchanged. All circulations of the document are returned, historised or
    ''' not.
    ''' </summary>
    Public Overrides Function ChercherListeCirculationPar(ByVal idType As Long) As List(Of Circulation)
        Dim selectClause As String = " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idType "
        Return GetListCirculationBy(idType, selectClause)
    End Function

    ''' <summary>
    ''' The link row is deleted before the base row. A failure in the link delete skips the base
    ''' delete, and the command is still disposed.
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
    ''' Like ChercherListeCirculationPar, but excludes rows flagged ENHISTORIQUE = '1'.
    ''' </summary>
    Public Overrides Function ChercherListeActiveCirculationPar(ByVal idType As Long) As List(Of Circulation)

        Dim selectClause As String = " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idType AND C.ENHISTORIQUE <> '1'  "
        Return GetListCirculationBy(idType, selectClause)

    End Function

    ''' <summary>
    ''' Ranks the document's R and E circulations by SORTIE descending and keeps RowNum 1, so at
    ''' most one row is returned: of two rows, the one with the later SORTIE. Ties are broken by the
    ''' server. Returns Nothing when there is no match.
    ''' </summary>
    Public Overrides Function GetDerniereActiveCirculation(idtype As Long) As Circulation Implements IDocumentPhysiqueCirculation.GetDerniereActiveCirculation
        Dim sqlCmd As String
        ' The outer list, selectCirculationBase2 followed by IDDOCUMENTPHYSIQUE, is what
        ' CreateObject maps, so the document id has to stay last.
        sqlCmd = "SELECT " & selectCirculationBase2 & ", IDDOCUMENTPHYSIQUE " _
            & "FROM (SELECT Row_Number() Over(ORDER BY C.SORTIE DESC) as RowNum, " & selectCirculationBase & ", CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
                & fromCirculationBase _
                & "INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS CIRCULATIONADOCUMENTPHYSIQUE ON C.IDCIRCULATION = CIRCULATIONADOCUMENTPHYSIQUE.IDCIRCULATION " _
            & "WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idType AND C.RESERVATIONEMPRUNT IN ( 'R', 'E')) as ObjetInfo " _
            & "WHERE(RowNum = 1)"
        Dim list As List(Of Circulation) = GetListCirculationSelect(idtype, sqlCmd)
        If list.Count > 0 Then
            Return list.Item(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same pattern as GetDerniereActiveCirculation, but over status L rows ranked by RETOURPREVU
    ''' descending. Yields the row with the latest expected return, or Nothing.
    ''' </summary>
    Public Overrides Function GetDernierEmprunt(idtype As Long) As Circulation Implements IDocumentPhysiqueCirculation.GetDernierEmprunt
        Dim sqlCmd As String
        sqlCmd = "SELECT " & selectCirculationBase2 & ", IDDOCUMENTPHYSIQUE " _
            & "FROM (SELECT Row_Number() Over(ORDER BY C.RETOURPREVU DESC) as RowNum, " & selectCirculationBase & ", CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " _
                & fromCirculationBase _
                & "INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS CIRCULATIONADOCUMENTPHYSIQUE " _
                & " ON C.IDCIRCULATION = CIRCULATIONADOCUMENTPHYSIQUE.IDCIRCULATION " _
            & "WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idType AND C.RESERVATIONEMPRUNT = 'L') as ObjetInfo " _
            & "WHERE(RowNum = 1)"
        Dim list As List(Of Circulation) = GetListCirculationSelect(idtype, sqlCmd)
        If list.Count > 0 Then
            Return list.Item(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Uses the field selectClause set in the constructor, not a local. True only when the document
    ''' has no circulation with status E; other statuses and the history flag do not affect the
    ''' result.
    ''' </summary>
    Public Overrides Function EstEmpruntable(typeId As Long) As Boolean Implements IDocumentPhysiqueCirculation.EstEmpruntable
        Return GetListCirculationSelect(typeId, selectClause & " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function

    ''' <summary>
    ''' The local selectClause again shadows the field. Only circulations flagged ENHISTORIQUE = '1'
    ''' are returned.
    ''' </summary>
    Public Overrides Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As List(Of Circulation)

        Dim selectClause As String = " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = @idType AND C.ENHISTORIQUE = '1'  "
        Return GetListCirculationBy(idType, selectClause)

    End Function

#End Region

    ''' <summary>
    ''' Returns a new empty list whatever the arguments; in this class only the document variant
    ''' queries.
    ''' </summary>
    Public Overrides Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Appends filters to SQLFETCHDOCUMENTPHYSIQUE: a convention clause unless idConvention is 0,
    ''' and an OR group unless idList is empty. For example, idList {7, 12} adds " AND
    ''' (C.IDDOCUMENTPHYSIQUE=7 OR C.IDDOCUMENTPHYSIQUE=12)". Without filters, every active E or R
    ''' link is read. A Nothing idList fails before the Try, so that error is not wrapped.
    ''' </summary>
    Public Overrides Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim listeObjetGed As New ArrayList
        Dim command As SqlClient.SqlCommand = Nothing
        Dim reader As SqlClient.SqlDataReader = Nothing

        command = New System.Data.SqlClient.SqlCommand
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        ' Joining the session transaction lets the query see rows written earlier in that
        ' transaction.
        Session.BindToTransaction(command)
        command.CommandText = SQLFETCHDOCUMENTPHYSIQUE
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
                strFiltre.Append("C.IDDOCUMENTPHYSIQUE=" & id.ToString)
                firstTime = False
            Next
            command.CommandText &= " AND (" & strFiltre.ToString() & ")"
        End If

        Try
            reader = command.ExecuteReader()
            While reader.Read()
                ' Column 1 is the document id. Without DISTINCT, an id appears once for each
                ' matching circulation.
                listeObjetGed.Add(reader.GetInt64(1))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetDocumentPhysiqueObjetGedList", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetDocumentPhysiqueObjetGedList") + ex.Message, ex)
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

    ''' <summary>
    ''' Returns a new empty list whatever the arguments.
    ''' </summary>
    Public Overrides Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Return New ArrayList
    End Function

#Region "Prpriétés"

    ''' <summary>
    ''' CType raises InvalidCastException if the session connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

End Class
