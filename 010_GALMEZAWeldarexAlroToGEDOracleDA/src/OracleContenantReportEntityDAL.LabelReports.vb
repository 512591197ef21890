' Builds container label report entries from Oracle in two forms: one per container, with an
' optional address range, and one as a contents summary. Each public function appends optional
' filters to a base query, runs it in the session's transaction, and turns each row into a fixed
' number of report entries. LabelPosition leading entries come once, before the first row's
' entries. A private helper adds the name of the user who added an object to the shared
' lstResponsable array, counted by cntLstResponsable, skipping names already there.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Objets
Imports GALMEZA.Weldarex.AlroTo.GED.Objets.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle


Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL
    Implements IContenantReportEntityDAL


#Region "Member variables"

#End Region

    ''' <summary>
    ''' Takes the event at index 0 after sorting the object's Ajouter events by SurvenuLe, and
    ''' records that user's name once. The array and its count persist across calls. When the count
    ''' is zero the array is first reset to lstVide, so setting cntLstResponsable to 0 starts a new
    ''' collection.
    ''' </summary>
    Private Sub GetResponsable(ByVal id As Long, ByVal session As DALSession)
        If cntLstResponsable = 0 Then lstResponsable = lstVide
        Dim nomPrenom As String = String.Empty
        Dim Evs As EvenementList = GEDObjet.GetListeEvenement(id, Integer.Parse(CStr(TypeEvenement.Ajouter)), -1)
        If Evs.Count > 1 Then
            Evs.SortList("SurvenuLe", 1)
        End If

        ' With no event, nomPrenom stays empty, and that empty name is still recorded once.
        If Evs.Count > 0 Then
            Dim usr As UserData = UserData.GetUser(session, Evs.Item(0).Usager, 0, 0, False)
            ' When the user lookup returns Nothing, the raw Usager value is kept so the entry is
            ' not dropped.
            If usr IsNot Nothing Then
                nomPrenom = usr.Nom
            Else
                nomPrenom = Evs.Item(0).Usager
            End If
        End If

        If Not lstResponsable.Contains(nomPrenom) Then
            ' The array grows by one slot per new name, and cntLstResponsable is both the next
            ' free index and the count. For example, with two names stored, the third goes to
            ' index 2 and the count becomes 3.
            ReDim Preserve lstResponsable(cntLstResponsable)
            lstResponsable(cntLstResponsable) = nomPrenom
            cntLstResponsable += 1
        End If
    End Sub

#Region "Implementation de l'interface IContenantReportEntityDAL"

    Public Function GetContenantLabelReport(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, _
                                  ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, _
                                  ByVal DateCreationDe As DateTime, ByVal DateCreationA As DateTime, _
                                  ByVal LabelPosition As Integer, ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContenantLabelReport
        Dim lstLabelContenant As New List(Of ContenantReportEntity)
        Dim cmd As New OracleCommand()
        Dim reader As OracleDataReader = Nothing
        Dim firstContenant As Boolean = True

        cmd.CommandType = CommandType.Text
        ' The query runs on this DAL's own Session connection and transaction. osession is only
        ' passed on to the entry builders.
        cmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(cmd)
        ' Filters are appended with AND, so the base text must end inside a WHERE clause. ORDER BY
        ' is added only after every filter, and each parameter is added in the order its
        ' placeholder is appended.
        cmd.CommandText = SQLFETCHCONTENANTLABEL

        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

        ' "TOUS" in either bound turns the range filter off, so both bounds are needed for it to
        ' apply. The comparison upper-cases both sides, so it ignores case.
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
            OracleCommon.AddParamToCommand(cmd, "deNoContenant", OracleDbType.Varchar2, deNoContenant)
            OracleCommon.AddParamToCommand(cmd, "aNoContenant", OracleDbType.Varchar2, aNoContenant)
        End If

        If deAdr <> "TOUS" And aAdr <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_LOCALISATIONETENDUE.CODE) BETWEEN UPPER(:deAdr) AND UPPER(:aAdr) "
            OracleCommon.AddParamToCommand(cmd, "deAdr", OracleDbType.Varchar2, deAdr)
            OracleCommon.AddParamToCommand(cmd, "aAdr", OracleDbType.Varchar2, aAdr)
        End If

        ' A DateTime compared to Nothing is tested against its default value, so the date filter
        ' applies only when both dates are set.
        If DateCreationDe <> Nothing And DateCreationA <> Nothing Then
            cmd.CommandText &= " and OBJET.CREELE >= :dateCreationDe and OBJET.CREELE < :dateCreationA"
            OracleCommon.AddParamToCommand(cmd, "dateCreationDe", OracleDbType.Date, DateCreationDe)
            ' Adding a day keeps the whole end day, since the upper bound is exclusive. A
            ' record created at 15:30 on the end day falls before the next midnight, so it is
            ' kept.
            OracleCommon.AddParamToCommand(cmd, "dateCreationA", OracleDbType.Date, DateCreationA.AddDays(1))
        End If

        If unitAdmList.Count > 0 Then
            ' Restricts rows to the given administrative units. An empty list adds no restriction.
            cmd.CommandText &= GetStringUnitAdmGrantRead(unitAdmList, "OBJET.IDUNITEADMINISTRATIVE")
        End If

        cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT "
        Try
            reader = cmd.ExecuteReader()
            While reader.Read()
                ' LabelPosition leading entries are built from the first row with the flag True.
                ' This happens once, and never when the query returns no rows.
                If firstContenant Then
                    Dim j As Integer = 1
                    While j <= LabelPosition
                        lstLabelContenant.Add(CreateContenantFromDataReader(osession, reader, "L", True))
                        j += 1
                    End While
                    firstContenant = False
                End If
                lstLabelContenant.Add(CreateContenantFromDataReader(osession, reader, "L", False))
                ' Each row yields m_nbreEtiquette entries in total. Example: LabelPosition 2,
                ' m_nbreEtiquette 3 and two rows give 2 + 3 + 3 = 8 entries. If m_nbreEtiquette is
                ' 1 or less, the loop is skipped and each row yields one entry.
                Dim i As Integer = m_nbreEtiquette - 1
                For j As Integer = 1 To i
                    lstLabelContenant.Add(CreateContenantFromDataReader(osession, reader, "L", False))
                Next

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContenantLabelReport'", ex)
            ' Any failure, including SQL errors, is logged and rethrown as a DALException with the
            ' original as inner exception. No partial list is returned.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContenantLabelReport") & ex.Message, ex)
        Finally
            ' The reader and command are released whether reading succeeded or not.
            If reader IsNot Nothing AndAlso reader.IsClosed = False Then
                reader.Close()
                reader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return lstLabelContenant
    End Function

    ''' <summary>
    ''' Same flow as GetContenantLabelReport, but it uses the contents-summary base query, has no
    ''' address filter, and builds entries with CreateContenuSommaireFromDataReader.
    ''' </summary>
    Public Function GetContenuSommaireLabelReport(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, _
                                          ByVal aNoContenant As String, ByVal DateCreationDe As DateTime, ByVal DateCreationA As DateTime, _
                                          ByVal LabelPosition As Integer, ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContenuSommaireLabelReport

        Dim lstContenantSommaire As New List(Of ContenantReportEntity)
        Dim cmd As New OracleCommand()
        Dim reader As OracleDataReader = Nothing
        Dim firstContenant As Boolean = True

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHCONTENUSOMMAIRE

        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

        ' As above, "TOUS" in either bound disables the container number range.
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
            OracleCommon.AddParamToCommand(cmd, "deNoContenant", OracleDbType.Varchar2, deNoContenant)
            OracleCommon.AddParamToCommand(cmd, "aNoContenant", OracleDbType.Varchar2, aNoContenant)
        End If

        If DateCreationDe <> Nothing And DateCreationA <> Nothing Then
            cmd.CommandText &= " and OBJET.CREELE >= :dateCreationDe and OBJET.CREELE < :dateCreationA"
            OracleCommon.AddParamToCommand(cmd, "dateCreationDe", OracleDbType.Date, DateCreationDe)
            ' One day is added because the upper bound is exclusive, so records from the whole end
            ' day are kept.
            OracleCommon.AddParamToCommand(cmd, "dateCreationA", OracleDbType.Date, DateCreationA.AddDays(1))
        End If

        ' An empty unit list leaves the query unrestricted by administrative unit.
        If unitAdmList.Count > 0 Then
            cmd.CommandText &= GetStringUnitAdmGrantRead(unitAdmList, "OBJET.IDUNITEADMINISTRATIVE")
        End If

        ' Sorting by container number fixes the order in which the label entries are produced.
        cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT "
        Try
            reader = cmd.ExecuteReader()
            While reader.Read()
                ' The leading entries are added only before the first row and are built from that
                ' row with the flag True.
                If firstContenant Then
                    Dim j As Integer = 1
                    While j <= LabelPosition
                        lstContenantSommaire.Add(CreateContenuSommaireFromDataReader(osession, reader, "L", True))
                        j += 1
                    End While
                    firstContenant = False
                End If
                lstContenantSommaire.Add(CreateContenuSommaireFromDataReader(osession, reader, "L", False))
                ' Adds the remaining copies so each row yields m_nbreEtiquette entries. If that
                ' value is 1 or less, only the single entry above is added.
                Dim i As Integer = m_nbreEtiquette - 1
                For j As Integer = 1 To i
                    lstContenantSommaire.Add(CreateContenuSommaireFromDataReader(osession, reader, "L", False))
                Next

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContenuSommaireLabelReport'", ex)
            ' The failure is logged and wrapped in a DALException like the container version, so
            ' callers handle both the same way.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContenuSommaireLabelReport") & ex.Message, ex)
        Finally
            ' Closes the reader and disposes the command on both success and failure.
            If reader IsNot Nothing AndAlso reader.IsClosed = False Then
                reader.Close()
                reader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return lstContenantSommaire
    End Function

#End Region

End Class
