' Stores and queries circulations tied to a contenu sommaire through the link table
' SYGID_CIRCULATIONACONTENUSOMM, on top of the generic circulation access in OracleCirculationDAL.
' The constructor gives the base class a select that adds the link table's IDCONTENUSOMMAIRE after
' the base circulation columns, and CreateObject reads that extra column back. Inserts and deletes
' pair the base operation with a link-row statement on the session transaction, ordered so the
' circulation row exists whenever its link row does. The lookups differ only in the filter and
' ordering they append, while GetContenuSommaireObjetGedList builds its own filtered Oracle query.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Imports Oracle.DataAccess.Client
Imports System.Text

Public Class OracleContenuSommaireCirculationDAL
    Inherits OracleCirculationDAL
    Implements IContenuSommaireCirculation

    'Initialisation de la classe
    Public Sub New()
        ' Instance field initializers run right after MyBase.New, so m_selectClause is already
        ' built when it is assigned to SelectClause below.
        MyBase.New()

        'Initialisation des champs
        Me.SelectClause = m_selectClause
    End Sub

#Region "Utility Variables"
    ''' <summary>
    ''' Format string where {0} receives the failing method name; the exception message is appended
    ''' after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Shared ReadOnly m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
    'Clause delete
    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATIONACONTENUSOMM WHERE IDCIRCULATION = :idcirculation "

    ''' <summary>
    ''' CreateObject reads the link-table id at ordinal 16, so this column must stay directly after
    ''' the base columns; adding or removing a base column shifts that ordinal.
    ''' </summary>
    Private m_selectClause As String = "SELECT " & selectCirculationBase & _
              ", CIRCCS.IDCONTENUSOMMAIRE " & _
              "" & fromCirculationBase & _
              " INNER JOIN SYGID_CIRCULATIONACONTENUSOMM CIRCCS ON C.IDCIRCULATION = CIRCCS.IDCIRCULATION "

    'Clause Insert
    Private insertClause As String = "INSERT INTO SYGID_CIRCULATIONACONTENUSOMM (IDCIRCULATION, IDCONTENUSOMMAIRE) " & _
           "VALUES " & _
           "(:idcirculation, :idcontenusommaire)"

    ''' <summary>
    ''' Keeps only circulations whose ENHISTORIQUE is not '1' and whose state is E or R;
    ''' GetContenuSommaireObjetGedList appends its convention and id filters with AND.
    ''' </summary>
    Private SQLFETCHCONTENUSOMMAIRE As String = "SELECT C.IDCIRCULATION, " & _
    "C.IDCONTENUSOMMAIRE FROM SYGID_CIRCULATIONACONTENUSOMM C, " & _
   "SYGID_CIRCULATION WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION AND ENHISTORIQUE <> '1' AND " & _
   "RESERVATIONEMPRUNT IN ('E','R')"


#End Region


#Region "Implementation Methods"

    Protected Overrides Function CreateObject(ByVal item As System.Data.IDataReader) As GED.Circulation
        Dim circ As New ContenuSommaireCirculation
        CreatePartialObject(item, circ)

        ' Oracle NUMBER arrives as Decimal and is parsed to Long through its string form, e.g. 42D
        ' gives "42" and then 42.
        circ.IdContenuSommaire = Long.Parse(item.GetDecimal(16).ToString())

        Return circ
    End Function


    ''' <summary>
    ''' Creer une nouvelle circulation.
    ''' </summary>
    ''' <param name="unite">L'entite a creer.</param>
    Public Overrides Sub CreerUneCirculation(ByVal unite As Circulation)
        ' The base insert runs first so the circulation row exists before the link row pairing
        ' unite.Id with unite.IdType is added.
        MyBase.CreerUneCirculation(unite)

        Dim cmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand), "CreerUneCirculation")
        ' Enlisting the command in the session transaction keeps the link insert in the same unit
        ' of work as the base insert.
        MyBase.Session.BindToTransaction(cmd)
        cmd.CommandText = Me.insertClause

        Dim param As IDataParameter = cmd.CreateParameter
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        cmd.Parameters.Add(param)

        param = cmd.CreateParameter
        param.ParameterName = "idcontenusommaire"
        param.Value = unite.IdType
        cmd.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf cmd.ExecuteNonQuery), _
            "CreerUneCirculation")
        Finally
            ' The command is disposed whether or not the insert throws; any exception still
            ' propagates.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns every circulation of one contenu sommaire, archived or not; idType fills the :idType
    ''' placeholder.
    ''' </summary>
    Public Overrides Function ChercherListeCirculationPar(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        Return GetListCirculationSelect(idType, Me.m_selectClause & _
            " where CIRCCS.IDCONTENUSOMMAIRE = :idType ")
    End Function

    ''' <summary>
    ''' Deletes in the reverse order of creation: the link row is removed first, then the base class
    ''' removes the circulation itself.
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
    ''' SQL treats ENHISTORIQUE NULL &lt;&gt; '1' as unknown, so such rows appear in neither this
    ''' list nor the historical one.
    ''' </summary>
    Public Overrides Function ChercherListeActiveCirculationPar(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        Return GetListCirculationSelect(idType, Me.m_selectClause & " WHERE CIRCCS.IDCONTENUSOMMAIRE = :idType AND C.ENHISTORIQUE <> '1' " & _
        " ")
    End Function

    ''' <summary>
    ''' selectLastReservation wraps the inner query with the id column name; ordering by SORTIE
    ''' descending makes the first item the latest R or E circulation, and Nothing is returned when
    ''' there is none.
    ''' </summary>
    Public Overrides Function GetDerniereActiveCirculation(ByVal idtype As Long) As Circulation
        Dim items As List(Of Circulation) = GetListCirculationSelect(idtype, String.Format(Me.selectLastReservation, "IDCONTENUSOMMAIRE", m_selectClause & _
                         " WHERE CIRCCS.IDCONTENUSOMMAIRE = :idType and C.RESERVATIONEMPRUNT IN ('R', 'E') ORDER BY C.SORTIE DESC "))

        If items.Count > 0 Then
            Return items(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern over state L rows ordered by RETOURPREVU descending, so the first item has the
    ''' latest expected return date.
    ''' </summary>
    Public Overrides Function GetDernierEmprunt(ByVal idtype As Long) As Circulation
        Dim items As List(Of Circulation) = GetListCirculationSelect(idtype, String.Format(Me.selectLastRetourPrevu, "IDCONTENUSOMMAIRE", m_selectClause & _
                         " WHERE CIRCCS.IDCONTENUSOMMAIRE = :idType AND C.RESERVATIONEMPRUNT = 'L' ORDER BY C.RETOURPREVU DESC "))

        If items.Count > 0 Then
            Return items(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True only when no circulation for this id is in state E; R or L rows alone still give True.
    ''' </summary>
    Public Overrides Function EstEmpruntable(ByVal typeId As Long) As Boolean
        Return GetListCirculationSelect(typeId, selectClause & _
            " WHERE CIRCCS.IDCONTENUSOMMAIRE = :idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function

    Public Overrides Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As System.Collections.Generic.List(Of GED.Circulation)
        Return GetListCirculationSelect(idType, Me.m_selectClause & _
            " WHERE CIRCCS.IDCONTENUSOMMAIRE = :idType AND C.ENHISTORIQUE = '1' " & _
        " ")
    End Function

#End Region

    ''' <summary>
    ''' Always returns a new empty list; among the three ObjetGed lookups in this class, only the
    ''' contenu sommaire one queries.
    ''' </summary>
    Public Overrides Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim objetGEDList As New ArrayList
        Return objetGEDList
    End Function

    Public Overrides Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim objetGEDList As New ArrayList
        Return objetGEDList
    End Function

    ''' <summary>
    ''' Returns the IDCONTENUSOMMAIRE values of active E or R circulations. idList must not be
    ''' Nothing because its Count is read; an empty list, or an idConvention of 0, means that filter
    ''' is skipped.
    ''' </summary>
    Public Overrides Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
        Dim objetGEDList As New ArrayList

        Dim cmd As OracleCommand = Nothing
        Dim dr As OracleDataReader = Nothing

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        MyBase.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHCONTENUSOMMAIRE

        'Filtre de convention?
        If (idConvention <> 0) Then
            ' For example, idConvention 7 appends " AND IDCONVENTION =7".
            cmd.CommandText = cmd.CommandText & " AND IDCONVENTION =" & idConvention.ToString

        End If

        'Filtre sur idList?
        If (idList.Count > 0) Then
            ' Builds an OR chain, e.g. [5, 9] gives "C.IDCONTENUSOMMAIRE=5 OR
            ' C.IDCONTENUSOMMAIRE=9".
            Dim listIds As StringBuilder = New StringBuilder()
            Dim first As Boolean = True
            For Each Id As Long In idList

                If first = False Then
                    listIds.Append(" OR ")
                End If
                listIds.Append("C.IDCONTENUSOMMAIRE=" & Id.ToString & "")
                first = False
            Next
            ' The parentheses matter: AND binds tighter than OR, so without them every alternative
            ' after the first would bypass the earlier filters.
            cmd.CommandText = cmd.CommandText & " AND (" & listIds.ToString & ")"
        End If
        Try
            dr = cmd.ExecuteReader()
            While dr.Read
                ' Column 1 is C.IDCONTENUSOMMAIRE, stored as boxed Long values.
                objetGEDList.Add(dr.GetInt64(1))
            End While


        Catch ex As Exception
            ' Failures are logged, then rethrown as a DALException that keeps the original
            ' exception as inner exception.
            m_logger.Error("Erreur GetContenuSommaireObjetGedList", ex)
            Throw New DALException( _
                String.Format(ERRORMESSAGE, "GetContenuSommaireObjetGedList") & ex.Message, ex)
        Finally
            ' This cleanup runs on both success and failure.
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

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' DirectCast throws InvalidCastException if the session's connection is not an
            ' OracleConnection.
            Return DirectCast(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property
End Class
