' Builds the rows of a collection-and-rules report from one query that reads a collection joined
' to its rules, optionally limited to a range of rule numbers. Each returned row goes through
' CreateDataFromDataReader, which fills an entity from the reader. It then asks
' PlanRulersReportEntity for the detailed rule list and copies summary fields from the first
' detail item. The command runs on the session connection and is bound to the session transaction,
' so it shares any transaction the caller has open.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Public Class MssqlPlanCollectionRulersReportEntityDAL
    Inherits BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IPlanCollectionRulersReportEntity

#Region "constantes"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order matters because CreateDataFromDataReader reads by position, 0 to 5; the left
    ''' join keeps a collection that has no rules, with NULL rule columns.
    ''' </summary>
    Private Const SQLFETCH As String = "SELECT REC.ID, REC.NOM, REC.NoRecueil,RG.ID, RG.TITRE, RG.NOREGLE" &
                                      " FROM RECUEILCONSERVATION REC" &
                                      " LEFT OUTER JOIN RECUEILCONSERVATIONREGLES RG ON RG.IDRECUEIL = REC.ID"

#End Region

#Region "Attributes"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Methods"

#Region "Public Methods"

    ''' <summary>
    ''' Returns one entity per row of the collection identified by recueil, ordered by rule number,
    ''' and an unknown ID yields an empty list; any failure is logged and rethrown as DALException.
    ''' </summary>
    Public Function GetDataReport(recueil As Long, IDConvention As Long, objSession As DALSession, TypeReport As Char, deCode As String, aCode As String, includeRemarks As Boolean,
                                     includeCalender As Boolean, Remarque As String, processusActivite As Boolean) As SortableBindingList(Of PlanCollectionRulersReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IPlanCollectionRulersReportEntity.GetDataReport
        Dim returnReportEntity As New SortableBindingList(Of PlanCollectionRulersReportEntity)
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim dataReader As SqlClient.SqlDataReader = Nothing
        Dim IsPrintedForm As Boolean
        Dim IsWithCriteria As Boolean

        ' A report type of "F" becomes "N" and is remembered as a printed form; IsPrintedForm is
        ' only passed on to the detail lookup.
        If TypeReport = "F" Then
            TypeReport = "N"c
            IsPrintedForm = True
        End If

        cmd = New SqlClient.SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        ' SqlClient requires a command on a connection with an open transaction to carry that
        ' transaction, so binding comes before execution.
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCH & " WHERE REC.ID =@recueil"

        MssqlCommun.AddParamToCommand(cmd, "recueil", SqlDbType.BigInt, recueil)


        ' The range filter applies only when both bounds are given, and if either is "TOUS" all
        ' rules are kept. For example, deCode "A10" and aCode "A20" keep rules whose NOREGLE sorts
        ' between them as strings, bounds included. Because the test is on RG, a collection
        ' without rules is dropped in that case.
        If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
            cmd.CommandText &= " and RG.NOREGLE between @deCode and @aCode"
            IsWithCriteria = True
        End If

        If IsWithCriteria Then
            MssqlCommun.AddParamToCommand(cmd, "deCode", SqlDbType.VarChar, deCode)
            MssqlCommun.AddParamToCommand(cmd, "aCode", SqlDbType.VarChar, aCode)
        End If

        cmd.CommandText &= " ORDER BY RG.NOREGLE"
        Try
            dataReader = cmd.ExecuteReader()

            While dataReader.Read()
                Dim reportEntity As PlanCollectionRulersReportEntity = CreateDataFromDataReader(objSession, dataReader, IDConvention, includeRemarks, IsPrintedForm, includeCalender, Remarque, processusActivite)
                returnReportEntity.Add(reportEntity)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetDataReport", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
            End If
        End Try
        Return returnReportEntity
    End Function

#End Region


#Region "Private Methods"

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Maps the current row by column position and adds the detail rules of that rule ID; a NULL
    ''' column leaves the matching property as the new entity had it.
    ''' </summary>
    Private Function CreateDataFromDataReader(objSession As DALSession, ByRef objReader As SqlClient.SqlDataReader, idConvention As Long, includeRemarks As Boolean,
                                                     IsPrintedForm As Boolean, includeCalender As Boolean, Remarque As String, processusActivite As Boolean) As PlanCollectionRulersReportEntity

        Dim objPlanReportEntity As New PlanCollectionRulersReportEntity

        With objReader

            If Not .IsDBNull(0) Then objPlanReportEntity.RecueilID = .GetInt64(0)

            If Not .IsDBNull(4) Then objPlanReportEntity.RegleTitre = EncodeString(.GetString(4))

            If Not .IsDBNull(2) Then objPlanReportEntity.RegleRecueil = EncodeString(.GetString(2))

            If Not .IsDBNull(3) Then objPlanReportEntity.RegleID = .GetInt64(3)

            If Not .IsDBNull(5) Then objPlanReportEntity.RegleNoRegleRecueil = EncodeString(.GetString(5))

            ' The rule code is simply the rule number.
            objPlanReportEntity.RegleCode = objPlanReportEntity.RegleNoRegleRecueil



            ' One further lookup runs per reader row; when column 3 is NULL, RegleID keeps the
            ' value the new entity started with.
            objPlanReportEntity.LstRèglesConservations = PlanRulersReportEntity.GetDataCollectionRulersReport(idConvention, objSession, includeRemarks, IsPrintedForm, includeCalender, Remarque, processusActivite, objPlanReportEntity.RegleID)

            ' Summary fields come from the first detail item only, and with an empty list they
            ' stay unset.
            If objPlanReportEntity.LstRèglesConservations.Count > 0 Then
                objPlanReportEntity.RegleNumCalender = objPlanReportEntity.LstRèglesConservations(0).RegleNumCalender
                objPlanReportEntity.CodesClassificationTitre = objPlanReportEntity.LstRèglesConservations(0).CodesClassificationTitre
                objPlanReportEntity.CodesClassification = objPlanReportEntity.LstRèglesConservations(0).CodesClassification
                objPlanReportEntity.CodesClassificationRemarque = objPlanReportEntity.LstRèglesConservations(0).CodesClassificationRemarque
                objPlanReportEntity.RegleIsEssentiel = objPlanReportEntity.LstRèglesConservations(0).RegleIsEssentiel
                objPlanReportEntity.RegleIsConfidentiel = objPlanReportEntity.LstRèglesConservations(0).RegleIsConfidentiel
                objPlanReportEntity.RegleFLR = objPlanReportEntity.LstRèglesConservations(0).RegleFLR
                objPlanReportEntity.RegleRemarqueGenerale = objPlanReportEntity.LstRèglesConservations(0).RegleRemarqueGenerale
            End If
        End With

        Return objPlanReportEntity
    End Function

#End Region

#End Region

End Class
