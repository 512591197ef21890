' Links circulation rows to IDDOSSIERPHYSIQUE values through SYGID_CIRCULATIONADOSSIERPHYS. The
' constructor replaces the inherited selectClause with a join that adds IDDOSSIERPHYSIQUE as the
' extra column, so inherited reads and CreateObject find it at the TYPECIRCULATION ordinal. Create
' and delete extend the base operations with the link row, in an order that makes the new key
' available before the link is written and removes the link before the circulation. The query
' overrides filter by folder id, state and history flag. GetDossierPhysiqueObjetGedList lists the
' folder ids that have active loans or reservations.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.ObjetGEDCtrl

Public Class OracleDossierPhysiqueCirculationDAL
    Inherits OracleCirculationDAL
    Implements IDossierPhysiqueCirculation

    '***********************************************************
    '
    '               V A R I A B L E S
    '
    '***********************************************************

    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' IDDOSSIERPHYSIQUE lands at ordinal 16, right after the 16 base columns, which is where
    ''' COLS.TYPECIRCULATION points.
    ''' </summary>
    Private m_selectClause As String = "SELECT " & selectCirculationBase &
            ", CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " & fromCirculationBase &
                 " INNER JOIN SYGID_CIRCULATIONADOSSIERPHYS CIRCULATIONADOSSIERPHYSIQUE " &
                 "ON C.IDCIRCULATION = CIRCULATIONADOSSIERPHYSIQUE.IDCIRCULATION"


    Private insertClause As String = "INSERT INTO SYGID_CIRCULATIONADOSSIERPHYS " &
                                      "(IDCIRCULATION, IDDOSSIERPHYSIQUE) " &
                                      "VALUES (:idcirculation, :iddossierphysique)"
    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATIONADOSSIERPHYS " & "WHERE IDCIRCULATION = :idcirculation"


    ''' <summary>
    ''' Keeps active links only: rows not in history and in state 'E' or 'R'. In SQL, ENHISTORIQUE
    ''' &lt;&gt; '1' is not true for NULL, so rows with a NULL flag are left out as well.
    ''' </summary>
    Private SQLFETCHDOSSIERPHYSIQUE As String = "SELECT C.IDCIRCULATION, C.IDDOSSIERPHYSIQUE " & _
                                                  "FROM SYGID_CIRCULATIONADOSSIERPHYS C, SYGID_CIRCULATION " & _
                                                  "WHERE SYGID_CIRCULATION.IDCIRCULATION = C.IDCIRCULATION " & _
                                                  "AND ENHISTORIQUE <> '1' " & _
                                                  "AND RESERVATIONEMPRUNT IN ('E','R')"


    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    '***********************************************************
    '
    '    C O N S T R U C T E U R S   E T   D E S T R U C T E U R S
    '
    '***********************************************************

    Public Sub New()
        MyBase.New()
        ' Runs after the base field initializers, so every inherited read built on selectClause
        ' uses the join from here on.
        Me.selectClause = Me.m_selectClause
    End Sub

    '***********************************************************
    '
    '               M E T H O D E S   P R O T E G E E S
    '
    '***********************************************************
    ''' <summary>
    ''' Remplir l'objet Circulation à partir du reader de la base de données
    ''' </summary>
    Protected Overrides Function CreateObject(item As IDataReader) As Circulation

        Dim circObj As DossierPhysiqueCirculation = New DossierPhysiqueCirculation

        CreatePartialObject(item, circObj)

        ' The extra column is read as a decimal and converted through its string form, for example
        ' 42D becomes "42" and then 42L.
        circObj.IdDossierPhysique = Long.Parse(item.GetDecimal(COLS.TYPECIRCULATION).ToString())

        Return circObj

    End Function

    Public Overrides Sub CreerUneCirculation(unite As Circulation)

        ' The base insert runs first because it fills unite.Id with the new key that the link row
        ' needs.
        MyBase.CreerUneCirculation(unite)

        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")

        Session.BindToTransaction(command)

        command.CommandText = insertClause

        Dim parm As IDataParameter
        parm = command.CreateParameter
        parm.ParameterName = "idcirculation"
        parm.Value = unite.Id
        command.Parameters.Add(parm)

        parm = command.CreateParameter
        parm.SourceColumn = "iddossierPhysique"
        ' unite.IdType becomes IDDOSSIERPHYSIQUE; parameters are added in the placeholder order of
        ' insertClause.
        parm.Value = unite.IdType
        command.Parameters.Add(parm)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "CreerDossierPhysiqueCirculation")
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    Public Overrides Function ChercherListeCirculationPar(idType As Long) As System.Collections.Generic.List(Of Circulation)

        Return Me.GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idType ")

    End Function

    Public Overrides Sub SupprimerUneCirculation(unite As Circulation)

        Dim command As IDbCommand

        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerDossierPhysiqueCirculation")

        Session.BindToTransaction(command)

        command.CommandText = deleteClause

        Dim parm As IDataParameter
        parm = command.CreateParameter

        parm.Value = unite.Id
        parm.ParameterName = "idcirculation"
        command.Parameters.Add(parm)

        Try
            ' The link row is deleted first, and then the base class deletes the circulation row.
            ' If the link delete throws, the circulation row is left in place.
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "SupprimerUneCirculation")

            MyBase.SupprimerUneCirculation(unite)
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

	Public Overrides Function ChercherListeActiveCirculationPar(idType As Long) As System.Collections.Generic.List(Of Circulation)

		' Rows with a NULL ENHISTORIQUE are excluded too, because <> '1' is not true for NULL.
		Return Me.GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idType AND C.ENHISTORIQUE <> '1' ")

	End Function

	Public Overrides Function GetDerniereActiveCirculation(idType As Long) As Circulation

		Dim circulationRes As Circulation
		' The inner query sorts 'R' and 'E' rows by SORTIE, newest first, and the ROWNUM = 1
		' template keeps only the first row; of two exits on different dates, the later one is
		' returned.
		Dim selectClauseModif As String = m_selectClause & " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idType AND C.RESERVATIONEMPRUNT IN ( 'R', 'E') ORDER BY C.SORTIE DESC "
		Dim sqlSelect As String = String.Format(selectLastReservation, "IDDOSSIERPHYSIQUE", selectClauseModif)

		Dim list As System.Collections.Generic.List(Of Circulation) = Me.GetListCirculationSelect(idType, sqlSelect)
		' No matching row gives Nothing.
		If list.Count > 0 Then
			circulationRes = (list(0))
		Else
			circulationRes = Nothing
		End If
		Return circulationRes

	End Function

	Public Overrides Function GetDernierEmprunt(idtype As Long) As Circulation

		Dim circulationRes As Circulation
		' Same pattern for state 'L', ordered by RETOURPREVU, so the row with the latest planned
		' return is returned.
		Dim selectClauseModif As String = m_selectClause & " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idType AND C.RESERVATIONEMPRUNT = 'L'  ORDER BY C.RETOURPREVU DESC "
		Dim sqlSelect As String = String.Format(selectLastRetourPrevu, "IDDOSSIERPHYSIQUE", selectClauseModif)

		Dim list As System.Collections.Generic.List(Of Circulation) = Me.GetListCirculationSelect(idtype, sqlSelect)
		If list.Count > 0 Then
			circulationRes = (list(0))
		Else
			circulationRes = Nothing
		End If
		Return circulationRes

	End Function

	Public Overrides Function EstEmpruntable(typeId As Long) As Boolean

		' Runs on the joined selectClause, so a folder counts as borrowable when none of its
		' circulations is in state 'E'; reservations ('R') do not count against it.
		Return Me.GetListCirculationSelect(typeId, selectClause & " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idtype and C.RESERVATIONEMPRUNT = 'E' ").Count() = 0

	End Function

	Public Overrides Function ChercherListeHistoriqueCirculation(idType As Long) As System.Collections.Generic.List(Of Circulation)

		Return Me.GetListCirculationBy(idType, " WHERE CIRCULATIONADOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = :idType AND C.ENHISTORIQUE = '1' ")

	End Function

	''' <summary>
	''' Returns IDDOSSIERPHYSIQUE for every active link, optionally narrowed to one convention and
	''' to a set of folder ids. A folder with several active circulations appears once per matching
	''' row.
	''' </summary>
	Public Overrides Function GetDossierPhysiqueObjetGedList(idConvention As Long, idList As List(Of Long)) As ArrayList

		Dim list As ArrayList = New ArrayList

		Dim command As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		command = New OracleCommand
		command.CommandType = CommandType.Text
		command.Connection = Me.DataSourceConnection
		Session.BindToTransaction(command)

		command.CommandText = SQLFETCHDOSSIERPHYSIQUE

		' An idConvention of 0 (Nothing for Long) means no convention filter is applied.
		If (idConvention <> Nothing) Then
			command.CommandText &= " AND IDCONVENTION = :idconvention"
			command.Parameters.Add("idconvention", idConvention)
		End If

		' An empty idList adds no id filter, so all active links come back. For {5, 9}, the code
		' appends AND (C.IDDOSSIERPHYSIQUE = :iddossier0 OR C.IDDOSSIERPHYSIQUE = :iddossier1);
		' the parentheses keep the OR inside the earlier AND conditions.
		If idList.Count() > 0 Then

			Dim sb As New StringBuilder
			Dim isFirst As Boolean = True
			Dim index As Integer = 0
			For Each id As Long In idList
				If (Not isFirst) Then
					sb.Append(" OR ")
				End If
				sb.Append("C.IDDOSSIERPHYSIQUE = :iddossier" & index.ToString())
				' Each id gets its own numbered bind parameter, added in the same order as its
				' placeholder.
				command.Parameters.Add("iddossier" & index.ToString(), id)
				index += 1
				isFirst = False
			Next

			command.CommandText &= " AND (" & sb.ToString() & ")"

		End If

		Try

			reader = command.ExecuteReader()

			While reader.Read()
				' Column 1 of SQLFETCHDOSSIERPHYSIQUE is IDDOSSIERPHYSIQUE.
				list.Add(reader.GetInt64(1))
			End While

		Catch exc As Exception

			m_logger.Error("Erreur GetDossierPhysiqueObjetGedList", exc)

			' Logged, then rethrown as a DALException whose text is ERRORMESSAGE followed by the
			' original message.
			Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueObjetGedList") & exc.Message, exc)

		Finally
			If Not reader Is Nothing AndAlso
				Not reader.IsClosed() Then
				reader.Close()
				reader.Dispose()
			End If

			If Not command Is Nothing Then
				command.Dispose()
			End If

		End Try

		Return list

	End Function

	Public Overrides Function GetDocumentPhysiqueObjetGedList(idConvention As Long, idList As List(Of Long)) As ArrayList

		' Always returns an empty list, whatever the arguments; the same holds for
		' GetContenuSommaireObjetGedList below.
		Return New ArrayList

	End Function

	Public Overrides Function GetContenuSommaireObjetGedList(idConvention As Long, idList As List(Of Long)) As ArrayList

		Return New ArrayList

	End Function

#Region "connection"
	''' <summary>
	''' Exposes Session.Connection as an OracleConnection so it can be assigned to
	''' OracleCommand.Connection.
	''' </summary>
	Private ReadOnly Property DataSourceConnection() As OracleConnection
		Get
			Return Session.Connection
		End Get
	End Property
#End Region

End Class
