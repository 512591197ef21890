' Stores and queries circulations tied to a physical document through the link table
' SYGID_CIRCULATIONADOCUMENTPHYS, extending the generic circulation access of
' OracleCirculationDAL. The constructor passes the base class a select that adds
' IDDOCUMENTPHYSIQUE after the base circulation columns, and CreateObject reads that column back.
' Inserts run the base insert before the link row, while deletes remove the link row before the
' base delete, both on the session transaction. The list lookups pass only WHERE fragments to
' GetListCirculationBy, the "last" lookups pass full statements to GetListCirculationSelect, and
' GetDocumentPhysiqueObjetGedList runs its own filtered Oracle query.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Public Class OracleDocumentPhysiqueCirculationDAL
    Inherits OracleCirculationDAL
    Implements IDocumentPhysiqueCirculation
    'Initialisation de la classe
    Public Sub New()
        ' After MyBase.New returns, field initializers have already built m_selectClause, so it is
        ' complete when the body assigns it to SelectClause.
        MyBase.New()


        'Initialisation des champs
        Me.SelectClause = m_selectClause
    End Sub

#Region "Utility Variables"
    ''' <summary>
    ''' {0} receives the method name, and the caught exception's message follows the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Shared ReadOnly m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
    'Clause delete
    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATIONADOCUMENTPHYS WHERE IDCIRCULATION = :idcirculation "

    ''' <summary>
    ''' The added column must stay right after the base columns because CreateObject reads it at
    ''' ordinal 16.
    ''' </summary>
    Private m_selectClause As String = "SELECT " & selectCirculationBase & _
              ", CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE " & _
              "" & fromCirculationBase & _
              " INNER JOIN SYGID_CIRCULATIONADOCUMENTPHYS CIRCULATIONADOCUMENTPHYSIQUE ON C.IDCIRCULATION = CIRCULATIONADOCUMENTPHYSIQUE.IDCIRCULATION "

    'Clause Insert
    Private insertClause As String = "INSERT INTO SYGID_CIRCULATIONADOCUMENTPHYS (IDCIRCULATION, IDDOCUMENTPHYSIQUE) " & _
           "VALUES " & _
           " (:idcirculation, :iddocumentphysique)"

    ''' <summary>
    ''' Restricted to circulations with ENHISTORIQUE not '1' in state E or R; further filters are
    ''' appended with AND.
    ''' </summary>
    Private SQLFETCHDOCUMENTPHYSIQUE As String = "SELECT C.IDCIRCULATION, " & _
     "C.IDDOCUMENTPHYSIQUE FROM SYGID_CIRCULATIONADOCUMENTPHYS C, " & _
    "SYGID_CIRCULATION WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION AND ENHISTORIQUE <> '1' AND " & _
    "RESERVATIONEMPRUNT IN ('E','R')"

#End Region


#Region "Implementation Methods"

    Protected Overrides Function CreateObject(ByVal item As System.Data.IDataReader) As GED.Circulation
        Dim circ As New DocumentPhysiqueCirculation
        CreatePartialObject(item, circ)

        ' Converts the Oracle Decimal to Long through its text, e.g. 15D becomes "15" and then 15.
        circ.IdDocumentPhysique = Long.Parse(item.GetDecimal(16).ToString())

        Return circ
    End Function


    ''' <summary>
    ''' Creer une nouvelle circulation.
    ''' </summary>
    ''' <param name="unite">L'entite a creer.</param>
    Public Overrides Sub CreerUneCirculation(ByVal unite As Circulation)
        ' The base insert comes first so the circulation row exists when its link row, pairing
        ' unite.Id with unite.IdType, is written.
        MyBase.CreerUneCirculation(unite)

        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand), "CreerDossierPhysiqueCirculation")
        ' Binding to the session transaction places this insert in the same unit of work as the
        ' base insert.
        MyBase.Session.BindToTransaction(cmd)
        cmd.CommandText = Me.insertClause

        Dim param As IDataParameter = cmd.CreateParameter
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        cmd.Parameters.Add(param)

        param = cmd.CreateParameter
        param.ParameterName = "iddocumentphysique"
        param.Value = unite.IdType
        cmd.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf cmd.ExecuteNonQuery), _
            "CreerDocumentPhysiqueCirculation")
        Finally
            ' Disposal happens even when ExecuteNonQuery throws, and the exception is not
            ' swallowed.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    Public Overrides Function ChercherListeCirculationPar(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        ' Only a WHERE fragment is passed; it names the CIRCULATIONADOCUMENTPHYSIQUE alias, so the
        ' statement it is attached to must include that join.
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idType ")
    End Function

    ''' <summary>
    ''' The link row is deleted before the base class deletes the circulation, the reverse of the
    ''' creation order.
    ''' </summary>
    Public Overrides Sub SupprimerUneCirculation(ByVal unite As GED.Circulation)
        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand), "CreerDossierPhysiqueCirculation")
        MyBase.Session.BindToTransaction(cmd)
        cmd.CommandText = Me.deleteClause

        Dim param As IDataParameter = cmd.CreateParameter
        param.Value = unite.Id
        param.ParameterName = "idcirculation"
        cmd.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf cmd.ExecuteNonQuery), "SupprimerUneCirculation")
            MyBase.SupprimerUneCirculation(unite)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rows with a NULL ENHISTORIQUE fail both &lt;&gt; '1' and = '1', so they appear in neither
    ''' the active nor the historical list.
    ''' </summary>
    Public Overrides Function ChercherListeActiveCirculationPar(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idType AND C.ENHISTORIQUE <> '1' " & _
        " ")
    End Function

    ''' <summary>
    ''' Sorted by SORTIE descending inside selectLastReservation; the first item is the most recent
    ''' R or E circulation, or Nothing when the list is empty.
    ''' </summary>
    Public Overrides Function GetDerniereActiveCirculation(ByVal idtype As Long) As Circulation
        Dim items As List(Of Circulation) = GetListCirculationSelect(idtype, String.Format(Me.selectLastReservation, "IDDOCUMENTPHYSIQUE", m_selectClause & " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idType and C.RESERVATIONEMPRUNT IN ('R', 'E') ORDER BY C.SORTIE DESC "))

        If items.Count > 0 Then
            Return items(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Among state L rows sorted by RETOURPREVU descending, returns the one with the latest
    ''' expected return date, or Nothing.
    ''' </summary>
    Public Overrides Function GetDernierEmprunt(ByVal idtype As Long) As Circulation
        Dim items As List(Of Circulation) = GetListCirculationSelect(idtype, String.Format(Me.selectLastRetourPrevu, "IDDOCUMENTPHYSIQUE", m_selectClause & " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idType AND C.RESERVATIONEMPRUNT = 'L' ORDER BY C.RETOURPREVU DESC "))

        If items.Count > 0 Then
            Return items(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' False as soon as one circulation of this document is in state E; other states do not affect
    ''' the result.
    ''' </summary>
    Public Overrides Function EstEmpruntable(ByVal typeId As Long) As Boolean
        Return GetListCirculationSelect(typeId, selectClause & " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function

    Public Overrides Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        Return GetListCirculationBy(idType, " WHERE CIRCULATIONADOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE = :idType AND C.ENHISTORIQUE = '1' " & _
        " ")
    End Function

#End Region


    ''' <summary>
    ''' Returns an empty list; in this class only the physical document lookup queries the database.
    ''' </summary>
    Public Overrides Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim objetGEDList As New ArrayList
        Return objetGEDList
    End Function

    Public Overrides Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        ' Collects IDDOCUMENTPHYSIQUE values of active E or R circulations. idList must not be
        ' Nothing since Count is read; idConvention 0 and an empty idList each disable their
        ' filter.
        Dim objetGEDList As New ArrayList


        Dim cmd As OracleCommand = Nothing
        Dim dr As OracleDataReader = Nothing

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        MyBase.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHDOCUMENTPHYSIQUE

        'Filtre de convention?
        If (idConvention <> 0) Then
            ' For example, idConvention 12 adds " AND IDCONVENTION =12".
            cmd.CommandText = cmd.CommandText & " AND IDCONVENTION =" & idConvention.ToString

        End If

        'Filtre sur idList?
        If (idList.Count > 0) Then
            ' For example, [3, 8] produces "C.IDDOCUMENTPHYSIQUE=3 OR C.IDDOCUMENTPHYSIQUE=8".
            Dim listIds As StringBuilder = New StringBuilder()
            Dim first As Boolean = True
            For Each Id As Long In idList

                If first = False Then
                    listIds.Append(" OR ")
                End If
                listIds.Append("C.IDDOCUMENTPHYSIQUE=" & Id.ToString & "")
                first = False
            Next
            ' The surrounding parentheses keep the OR chain from escaping the preceding AND
            ' conditions, since AND binds tighter than OR.
            cmd.CommandText = cmd.CommandText & " AND (" & listIds.ToString & ")"
        End If
        Try
            dr = cmd.ExecuteReader()
            While dr.Read
                ' Reads column 1, the document id, as a boxed Long.
                objetGEDList.Add(dr.GetInt64(1))
            End While

        Catch ex As Exception
            ' The error is logged, then wrapped in a DALException that keeps the original
            ' exception as its inner exception.
            m_logger.Error("Erreur GetDocumentPhysiqueObjetGedList", ex)
            Throw New DALException( _
                String.Format(ERRORMESSAGE, "GetDocumentPhysiqueObjetGedList") & ex.Message, ex)
        Finally
            ' The reader and command are released in both the success path and the failure path.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try


        Return objetGEDList
    End Function

    ''' <summary>
    ''' Returns an empty list, since contenu sommaire ids are not stored by this class.
    ''' </summary>
    Public Overrides Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim objetGEDList As New ArrayList
        Return objetGEDList
    End Function

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' Raises InvalidCastException when the session connection is not an OracleConnection.
            Return DirectCast(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property

End Class
