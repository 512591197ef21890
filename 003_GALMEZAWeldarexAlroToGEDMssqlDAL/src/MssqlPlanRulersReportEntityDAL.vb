' Builds the report rows for classification plans and retention rules of one convention, reading
' them from SQL Server through the session held by the base DAL class. Each public method builds
' its SQL from one of three fixed SELECT constants, adds WHERE clauses and parameters from its
' arguments, runs a reader, and turns each row into a PlanRulersReportEntity. The rows come back
' in a SortableBindingList. The private Create…FromDataReader helpers read columns by position, so
' each one is tied to the column order of its constant. The rule helper also runs a second lookup
' for each row to find the rule's classification codes. It turns remark texts into short "R1",
' "R2" references so that identical remarks share a number.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED.Entite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.Report
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

''' <summary>
''' Implements IPlanRulersReportEntity on top of BaseDAL. Every query runs on Me.Session, through
''' DataSourceConnection. The one exception is GetCodesClassificationListByRegle, which opens its
''' own DAL session.
''' </summary>
Public Class MssqlPlanRulersReportEntityDAL
    Inherits BaseDAL
    Implements IPlanRulersReportEntity
    ''' <summary>
    ''' The {0} placeholder is filled with the calling method's name, and the caught exception's
    ''' message is appended after the colon. For example, a failure in GetDataPlanRulersReport
    ''' yields the sentence naming 'GetDataPlanRulersReport', followed by the SQL error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' CreateFromDataReader reads this result by ordinal. Indexes 0-3 are plan code, title, remark
    ''' and descriptor. Index 4 is the rule code, 5 the approval date, 6 the essential flag and 7
    ''' the group title. Indexes 8-25 hold the 18 support codes and 26-37 hold six delay code/type
    ''' pairs. Indexes 38-43 are the phase remarks, 44 is the convention code and 45-50 are the rule
    ''' text fields. Indexes 51-56 are the NUM support codes, 57-68 the NUM delay pairs, 69-74 the
    ''' NUM remarks and 75 the general remark. Adding or reordering a column shifts every later
    ''' index. The LEFT joins keep plan codes that have no rule. The final INNER join drops rows
    ''' that have no matching convention.
    ''' </summary>
    Private Const SQLFETCHPLAN As String = "SELECT P.CODE, P.TITRE, P.REMARQUE, P.DESCRIPTEUR, " & _
        "R.CODE, R.DATEAPPROBATION, R.ESSENTIEL, GRPADM.TITRE, " & _
        "SPA1.CODE, SPA2.CODE, SPA3.CODE, SSA1.CODE, SSA2.CODE, SSA3.CODE," & _
        "SPS1.CODE, SPS2.CODE, SPS3.CODE, SSS1.CODE, SSS2.CODE, SSS3.CODE, " & _
        "SPI1.CODE, SPI2.CODE, SPI3.CODE, SSI1.CODE, SSI2.CODE, SSI3.CODE, " & _
        "DPA.CODE, DPA.TYPEDELAIS, DPS.CODE, DPS.TYPEDELAIS,  " & _
        "DPI.CODE, DPI.TYPEDELAIS, DSA.CODE, DSA.TYPEDELAIS, " & _
        "DSS.CODE, DSS.TYPEDELAIS, DSI.CODE, DSI.TYPEDELAIS, " & _
        "R.PRIMAIREREMARQUEACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREREMARQUEINACTIF, " & _
        "R.SECONDAIREREMARQUEACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREREMARQUEINACTIF, " & _
        "C.CODE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.REMARQUE, " & _
        "SPNA1.CODE, SSNA1.CODE, SPNS1.CODE,  " & _
        "SSNS1.CODE, SPNI1.CODE,  SSNI1.CODE, " & _
        "DPNA.CODE, DPNA.TYPEDELAIS, DPNS.CODE, DPNS.TYPEDELAIS, DPNI.CODE, DPNI.TYPEDELAIS, DSNA.CODE, " & _
        "DSNA.TYPEDELAIS, DSNS.CODE, DSNS.TYPEDELAIS, DSNI.CODE, DSNI.TYPEDELAIS, " & _
        "R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, " & _
        "R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREREMARQUEINACTIF, " & _
        "R.REMARQUEGENERALE FROM CODECLASSIFICATION P LEFT OUTER JOIN CODEREGLE ON P.ID = CODEREGLE.IDCODECLASSIFICATION " & _
        "LEFT OUTER JOIN REGLECONSERVATION R ON CODEREGLE.IDREGLECONSERVATION = R.ID " & _
        "LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE ON SYGID_UNITEADMGROUPEAREGLE.IDREGLE = R.ID " & _
        "LEFT OUTER JOIN SYGID_UNITEADMGROUPE GRPADM ON GRPADM.IDGROUPEUNITEADM = SYGID_UNITEADMGROUPEAREGLE.IDGROUPEUNITEADM " & _
        "LEFT OUTER JOIN SUPPORT SPA1 ON SPA1.ID = R.PRIMAIRESUPPORTACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPA2 ON SPA2.ID = R.PRIMAIRESUPPORTACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SPA3 ON SPA3.ID = R.PRIMAIRESUPPORTACTIF3 " & _
        "LEFT OUTER JOIN SUPPORT SSA1 ON SSA1.ID = R.SECONDAIRESUPPORTACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSA2 ON SSA2.ID = R.SECONDAIRESUPPORTACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SSA3 ON SSA3.ID = R.SECONDAIRESUPPORTACTIF3 " & _
        "LEFT OUTER JOIN SUPPORT SPS1 ON SPS1.ID = R.PRIMAIRESUPPORTSEMIACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPS2 ON SPS2.ID = R.PRIMAIRESUPPORTSEMIACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SPS3 ON SPS3.ID = R.PRIMAIRESUPPORTSEMIACTIF3 " & _
        "LEFT OUTER JOIN SUPPORT SSS1 ON SSS1.ID = R.SECONDAIRESUPPORTSEMIACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSS2 ON SSS2.ID = R.SECONDAIRESUPPORTSEMIACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SSS3 ON SSS3.ID = R.SECONDAIRESUPPORTSEMIACTIF3 " & _
        "LEFT OUTER JOIN SUPPORT SPI1 ON SPI1.ID = R.PRIMAIRESUPPORTINACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPI2 ON SPI2.ID = R.PRIMAIRESUPPORTINACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SPI3 ON SPI3.ID = R.PRIMAIRESUPPORTINACTIF3 " & _
        "LEFT OUTER JOIN SUPPORT SSI1 ON SSI1.ID = R.SECONDAIRESUPPORTINACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSI2 ON SSI2.ID = R.SECONDAIRESUPPORTINACTIF2 " & _
        "LEFT OUTER JOIN SUPPORT SSI3 ON SSI3.ID = R.SECONDAIRESUPPORTINACTIF3 " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPA ON DPA.ID = R.PRIMAIREDELAISACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPS ON DPS.ID = R.PRIMAIREDELAISSEMIACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPI ON DPI.ID = R.PRIMAIREDELAISINACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSA ON DSA.ID = R.SECONDAIREDELAISACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSS ON DSS.ID = R.SECONDAIREDELAISSEMIACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSI ON DSI.ID = R.SECONDAIREDELAISINACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPNA1 ON SPNA1.ID = R.NUM_PRIMAIRESUPPORTACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSNA1 ON SSNA1.ID = R.NUM_SECONDAIRESUPPORTACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPNS1 ON SPNS1.ID = R.NUM_PRIMAIRESUPPORTSEMIACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSNS1 ON SSNS1.ID = R.NUM_SECONDAIRESUPPORTSEMIACTIF " & _
        "LEFT OUTER JOIN SUPPORT SPNI1 ON SPNI1.ID = R.NUM_PRIMAIRESUPPORTINACTIF " & _
        "LEFT OUTER JOIN SUPPORT SSNI1 ON SSNI1.ID = R.NUM_SECONDAIRESUPPORTINACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPNA ON DPNA.ID = R.NUM_PRIMAIREDELAISACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPNS ON DPNS.ID = R.NUM_PRIMAIREDELAISSEMIACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DPNI ON DPNI.ID = R.NUM_PRIMAIREDELAISINACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSNA ON DSNA.ID = R.NUM_SECONDAIREDELAISACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSNS ON DSNS.ID = R.NUM_SECONDAIREDELAISSEMIACTIF " & _
        "LEFT OUTER JOIN DELAISCONSERVATION DSNI ON DSNI.ID = R.NUM_SECONDAIREDELAISINACTIF " & _
        "INNER JOIN CONVENTION C ON C.OBJETID = P.IDCONVENTION "

    'Pour les recueils
    Private Const SQLFETCHREGLE As String = "SELECT R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, " & _
        "R.DATEAPPROBATION, R.ESSENTIEL, GRPADM.TITRE, GRPADM.DESCRIPTION, " & _
        "    SPA1.CODE, SPA2.CODE, SPA3.CODE, SSA1.CODE, SSA2.CODE, SSA3.CODE, " & _
        "    SPS1.CODE, SPS2.CODE, SPS3.CODE, SSS1.CODE, SSS2.CODE, SSS3.CODE, " & _
        "    SPI1.CODE, SPI2.CODE, SPI3.CODE, SSI1.CODE, SSI2.CODE, SSI3.CODE, " & _
        "    DPA.CODE, DPA.TYPEDELAIS, DPS.CODE, DPS.TYPEDELAIS, DPI.CODE, DPI.TYPEDELAIS, DSA.CODE, DSA.TYPEDELAIS, DSS.CODE, DSS.TYPEDELAIS, " & _
        "    DSI.CODE, DSI.TYPEDELAIS, " & _
        "    R.PRIMAIREREMARQUEACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREREMARQUEINACTIF, " & _
        "    R.SECONDAIREREMARQUEACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREREMARQUEINACTIF, " & _
        "    R.NUMEROCALENDRIER, R.ID, C.OBJETID, C.CODE, O.TITRE, " & _
        "    R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL,  " & _
        "    SPNA1.CODE, SSNA1.CODE, SPNS1.CODE,  SSNS1.CODE, SPNI1.CODE,  SSNI1.CODE,  " & _
        "    DPNA.CODE, DPNA.TYPEDELAIS, DPNS.CODE, DPNS.TYPEDELAIS, DPNI.CODE, DPNI.TYPEDELAIS, DSNA.CODE, DSNA.TYPEDELAIS, DSNS.CODE, DSNS.TYPEDELAIS, " & _
        "    DSNI.CODE, DSNI.TYPEDELAIS, " & _
        "    R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, " & _
        "    R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, R.TITRERECUEIL, R.IDRECUEIL, R.IDREGLERECUEIL" & _
        " FROM REGLECONSERVATION R" & _
        " LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE ON SYGID_UNITEADMGROUPEAREGLE.IDREGLE = R.ID" & _
        "     LEFT OUTER JOIN SYGID_UNITEADMGROUPE GRPADM ON GRPADM.IDGROUPEUNITEADM = SYGID_UNITEADMGROUPEAREGLE.IDGROUPEUNITEADM" & _
        "     LEFT OUTER JOIN SUPPORT SPA1 ON SPA1.ID = R.PRIMAIRESUPPORTACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPA2 ON SPA2.ID = R.PRIMAIRESUPPORTACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SPA3 ON SPA3.ID = R.PRIMAIRESUPPORTACTIF3" & _
        "     LEFT OUTER JOIN SUPPORT SSA1 ON SSA1.ID = R.SECONDAIRESUPPORTACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSA2 ON SSA2.ID = R.SECONDAIRESUPPORTACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SSA3 ON SSA3.ID = R.SECONDAIRESUPPORTACTIF3" & _
        "     LEFT OUTER JOIN SUPPORT SPS1 ON SPS1.ID = R.PRIMAIRESUPPORTSEMIACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPS2 ON SPS2.ID = R.PRIMAIRESUPPORTSEMIACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SPS3 ON SPS3.ID = R.PRIMAIRESUPPORTSEMIACTIF3" & _
        "     LEFT OUTER JOIN SUPPORT SSS1 ON SSS1.ID = R.SECONDAIRESUPPORTSEMIACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSS2 ON SSS2.ID = R.SECONDAIRESUPPORTSEMIACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SSS3 ON SSS3.ID = R.SECONDAIRESUPPORTSEMIACTIF3" & _
        "     LEFT OUTER JOIN SUPPORT SPI1 ON SPI1.ID = R.PRIMAIRESUPPORTINACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPI2 ON SPI2.ID = R.PRIMAIRESUPPORTINACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SPI3 ON SPI3.ID = R.PRIMAIRESUPPORTINACTIF3" & _
        "     LEFT OUTER JOIN SUPPORT SSI1 ON SSI1.ID = R.SECONDAIRESUPPORTINACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSI2 ON SSI2.ID = R.SECONDAIRESUPPORTINACTIF2" & _
        "     LEFT OUTER JOIN SUPPORT SSI3 ON SSI3.ID = R.SECONDAIRESUPPORTINACTIF3" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPA ON DPA.ID = R.PRIMAIREDELAISACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPS ON DPS.ID = R.PRIMAIREDELAISSEMIACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPI ON DPI.ID = R.PRIMAIREDELAISINACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSA ON DSA.ID = R.SECONDAIREDELAISACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSS ON DSS.ID = R.SECONDAIREDELAISSEMIACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSI ON DSI.ID = R.SECONDAIREDELAISINACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPNA1 ON SPNA1.ID = R.NUM_PRIMAIRESUPPORTACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSNA1 ON SSNA1.ID = R.NUM_SECONDAIRESUPPORTACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPNS1 ON SPNS1.ID = R.NUM_PRIMAIRESUPPORTSEMIACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSNS1 ON SSNS1.ID = R.NUM_SECONDAIRESUPPORTSEMIACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SPNI1 ON SPNI1.ID = R.NUM_PRIMAIRESUPPORTINACTIF" & _
        "     LEFT OUTER JOIN SUPPORT SSNI1 ON SSNI1.ID = R.NUM_SECONDAIRESUPPORTINACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPNA ON DPNA.ID = R.NUM_PRIMAIREDELAISACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPNS ON DPNS.ID = R.NUM_PRIMAIREDELAISSEMIACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DPNI ON DPNI.ID = R.NUM_PRIMAIREDELAISINACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSNA ON DSNA.ID = R.NUM_SECONDAIREDELAISACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSNS ON DSNS.ID = R.NUM_SECONDAIREDELAISSEMIACTIF" & _
        "     LEFT OUTER JOIN DELAISCONSERVATION DSNI ON DSNI.ID = R.NUM_SECONDAIREDELAISINACTIF" & _
        "     INNER JOIN CONVENTION C ON C.OBJETID = R.IDCONVENTION" & _
        "     LEFT OUTER JOIN OBJET O ON O.ID = C.OBJETID "

    ''' <summary>
    ''' Seven columns, read by CreateClassificationFromDataReader in this order: code (0), ID (1),
    ''' parent ID (2), title (3), remark (4), descriptor (5) and convention code (6).
    ''' </summary>
    Private Const SQLFETCHPLANCLASS As String = "SELECT P.CODE, P.ID, P.IDPARENT, P.TITRE, P.REMARQUE, P.DESCRIPTEUR, " & _
        "C.CODE FROM CODECLASSIFICATION P INNER JOIN CONVENTION C ON C.OBJETID = P.IDCONVENTION "


    ''' <summary>
    ''' Shared by all instances and used only to log an exception before it is rethrown as a
    ''' DALException, or swallowed.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Returns one entity per row of the classification-code/rule join for the convention. A code
    ''' linked to two rules, or a rule linked to two administrative groups, gives several rows.
    ''' Non-specific codes only ('0'). deCode/aCode bound a code range, and actif/inactif select
    ''' codes by inactivation date. With includeRemarks false, the remark, descriptor and rule text
    ''' columns are skipped in CreateFromDataReader.
    ''' </summary>
    Public Function GetDataPlanRulersReport(ByVal IDConvention As Long, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, actif As Boolean, inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataPlanRulersReport
        Dim objReport As New SortableBindingList(Of PlanRulersReportEntity)
        Dim objCmdToExecute As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCmdToExecute = New SqlCommand
        objCmdToExecute.CommandType = CommandType.Text
        objCmdToExecute.Connection = Me.DataSourceConnection

        ' Binds the command through the session before it runs, the same step every query in this
        ' class takes.
        Me.Session.BindToTransaction(objCmdToExecute)

        ' IDConvention is always sent as a BIGINT parameter. The range and status filters below
        ' are appended with AND, so they only narrow this base condition.
        objCmdToExecute.CommandText = SQLFETCHPLAN & " WHERE P.SPECIFIQUE = '0' AND P.IDCONVENTION = @IDConvention"
        MssqlCommun.AddParamToCommand(objCmdToExecute, "IDConvention", SqlDbType.BigInt, IDConvention)

        ' The code range applies only when neither bound is the "TOUS" sentinel; if either one is
        ' "TOUS", no range filter is added. BETWEEN is inclusive at both ends. For example, deCode
        ' "100" and aCode "200" keep codes "100" through "200" in VarChar order.
        If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and P.CODE between @deCode and @aCode"
            MssqlCommun.AddParamToCommand(objCmdToExecute, "deCode", SqlDbType.VarChar, deCode)
            MssqlCommun.AddParamToCommand(objCmdToExecute, "aCode", SqlDbType.VarChar, aCode)
        End If

        ' Only one of actif and inactif being set adds a filter; both set or both clear returns
        ' every code. An INACTIVEDATE that equals GetDate() at the moment of the query satisfies
        ' both conditions, since one test uses >= and the other uses <=.
        If actif And (inactif = False) Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " AND (P.INACTIVEDATE IS NULL OR P.INACTIVEDATE >= GetDate())"
        ElseIf (actif = False) And inactif Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " AND P.INACTIVEDATE <= GetDate()"
        End If

        ' Appended last, after every WHERE fragment, so the rows come out grouped by plan code and
        ' then by rule code.
        objCmdToExecute.CommandText = objCmdToExecute.CommandText & " ORDER BY P.CODE, R.CODE "


        Try
            ' Each row becomes a new entity in read order. An empty result returns an empty list,
            ' not Nothing.
            objReader = objCmdToExecute.ExecuteReader()

            While objReader.Read()

                Dim objReportItem As PlanRulersReportEntity
                objReportItem = CreateFromDataReader(objReader, includeRemarks)

                objReport.Add(objReportItem)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetDataPlanRulersReport", ex)
            ' The original exception is kept as the inner exception, and its message is also
            ' appended to the formatted text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDataPlanRulersReport") & ex.Message, ex)
        Finally
            ' Runs on success and on failure. The command is disposed, then the reader is closed
            ' if it was opened and not already closed.
            If objCmdToExecute IsNot Nothing Then
                objCmdToExecute.Dispose()
            End If

            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        Return objReport

    End Function
    ''' <summary>
    ''' Returns one entity per active rule of the convention. typeReport "N" filters a code range
    ''' and "A" a title range; "F" is treated as "N" and marks the result for the printed form. A
    ''' non-empty selectedRulerId restricts the rows to those rule IDs. objSession is not used for
    ''' the query, which runs on Me.Session. It is only passed on to CreateRulerFromDataReader for
    ''' the printed-form check. Remarque and processusActivite control how the classification codes
    ''' and remarks are placed on each entity.
    ''' </summary>
    Public Function GetDataRulersReport(ByVal objSession As DALSession, ByVal IDConvention As Long, ByVal typeReport As Char, ByVal deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, ByVal includeCalender As Boolean, ByVal selectedRulerId As System.Collections.Generic.IList(Of Integer), ByVal Remarque As String, ByVal processusActivite As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataRulersReport

        Dim objReport As New SortableBindingList(Of PlanRulersReportEntity)
        Dim objCmdToExecute As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim recueil As Boolean = False
        Dim recuSel As Boolean

        ' "F" has no range logic of its own. It is rewritten to "N" so the code-range branch below
        ' applies. recueil remembers the original choice and reaches CreateRulerFromDataReader as
        ' IsPrintedForm.
        If typeReport = "F" Then
            typeReport = "N"
            recueil = True
        End If

        objCmdToExecute = New SqlCommand
        objCmdToExecute.CommandType = CommandType.Text
        objCmdToExecute.Connection = Me.DataSourceConnection

        Me.Session.BindToTransaction(objCmdToExecute)

        ' Unlike the plan report, this query always keeps only rules that are not yet inactive: a
        ' NULL date, or a date at or after GetDate().
        objCmdToExecute.CommandText = SQLFETCHREGLE & " WHERE R.SPECIFIQUE = '0' AND R.IDCONVENTION = @IDConvention AND " & _
         "      (R.INACTIVEDATE IS NULL OR R.INACTIVEDATE >= GetDate()) "
        MssqlCommun.AddParamToCommand(objCmdToExecute, "IDConvention", SqlDbType.BigInt, IDConvention)

        ' REMPLACEMENT DE TITRE DE REGLE PAR CODE DE REGLE pour la commande
        If typeReport = "N" AndAlso deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and R.CODE between @deCode and @aCode"
            recuSel = True
        ElseIf typeReport = "A" AndAlso deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
            ' Same inclusive BETWEEN, applied to R.TITRE, so the bounds are compared as titles
            ' rather than codes.
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and R.TITRE between @deCode and @aCode"
            recuSel = True
        Else
            recuSel = False
        End If

        ' Both range parameters are added only when a range clause was appended. Any other
        ' typeReport value, or a "TOUS" bound, leaves the query without @deCode/@aCode.
        If recuSel Then
            MssqlCommun.AddParamToCommand(objCmdToExecute, "deCode", SqlDbType.VarChar, deCode)
            MssqlCommun.AddParamToCommand(objCmdToExecute, "aCode", SqlDbType.VarChar, aCode)
        End If


        If Not selectedRulerId Is Nothing AndAlso selectedRulerId.Count > 0 Then
            ' The IDs are written into the SQL text as a comma list built by RulerIdList, not as
            ' parameters. For example, IDs 4 and 9 append " and R.ID IN (4,9)".
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and R.ID IN (" & RulerIdList(selectedRulerId) & ")"
        End If

        Try
            objReader = objCmdToExecute.ExecuteReader()

            While objReader.Read()

                Dim objReportItem As PlanRulersReportEntity
                ' recueil is true only when typeReport was "F" on entry, so only that report
                ' triggers the classification-plan check at the end of CreateRulerFromDataReader.
                objReportItem = CreateRulerFromDataReader(objSession, objReader, includeRemarks, recueil, includeCalender, Remarque, processusActivite)

                objReport.Add(objReportItem)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetDataRulersReport", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)
        Finally
            If objCmdToExecute IsNot Nothing Then
                objCmdToExecute.Dispose()
            End If

            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        Return objReport


    End Function

    ''' <summary>
    ''' Joins the IDs in enumeration order with commas, for example [3, 7, 12] becomes "3,7,12". An
    ''' empty list gives an empty string, which is why the caller only calls it when Count &gt; 0.
    ''' </summary>
    Private Function RulerIdList(selectedRulerId As System.Collections.Generic.IList(Of Integer)) As String
        Dim list As String = String.Empty

        For Each key As Integer In selectedRulerId
            list = list & key.ToString & ","
        Next
        ' Each ID is followed by a comma inside the loop, so the last character is always a
        ' trailing comma when anything was added. The Substring drops it: "3,7,12," becomes
        ' "3,7,12".
        If list.Length > 0 Then
            list = list.Substring(0, list.Length - 1)
        End If
        Return list
    End Function

    ''' <summary>
    ''' Returns the active non-specific rules of the convention whose IDREGLERECUEIL equals
    ''' regleGenerique. No code or title range is applied here. isPrintedForm goes straight through
    ''' to CreateRulerFromDataReader as IsPrintedForm, and rows follow the server's order because no
    ''' ORDER BY is added.
    ''' </summary>
    Public Function GetDataCollectionRulersReport(ByVal objSession As DALSession, ByVal IDConvention As Long, ByVal includeRemarks As Boolean, ByVal isPrintedForm As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean, ByVal regleGenerique As Long) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataCollectionRulersReport

        Dim objReport As New SortableBindingList(Of PlanRulersReportEntity)
        Dim objCmdToExecute As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCmdToExecute = New SqlCommand
        objCmdToExecute.CommandType = CommandType.Text
        objCmdToExecute.Connection = Me.DataSourceConnection

        Me.Session.BindToTransaction(objCmdToExecute)

        ' Shares SQLFETCHREGLE, and therefore the same column layout, with GetDataRulersReport.
        ' Only the WHERE clause differs, adding the IDREGLERECUEIL match to the active-date test.
        objCmdToExecute.CommandText = SQLFETCHREGLE & " WHERE R.SPECIFIQUE = '0' AND R.IDCONVENTION = @IDConvention AND R.IDREGLERECUEIL =@regleGenerique AND " & _
         "      (R.INACTIVEDATE IS NULL OR R.INACTIVEDATE >= GetDate()) "
        MssqlCommun.AddParamToCommand(objCmdToExecute, "IDConvention", SqlDbType.BigInt, IDConvention)
        MssqlCommun.AddParamToCommand(objCmdToExecute, "regleGenerique", SqlDbType.VarChar, regleGenerique)
        Try
            objReader = objCmdToExecute.ExecuteReader()
            While objReader.Read()

                Dim objReportItem As PlanRulersReportEntity
                ' The entity is built exactly as in GetDataRulersReport, so the remark numbering
                ' and classification-code lookup run once per row here as well.
                objReportItem = CreateRulerFromDataReader(objSession, objReader, includeRemarks, isPrintedForm, includeCalender, Remarque, processusActivite)

                objReport.Add(objReportItem)


            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetDataRulersReport", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)
        Finally
            If objCmdToExecute IsNot Nothing Then
                objCmdToExecute.Dispose()
            End If

            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        Return objReport


    End Function

    ''' <summary>
    ''' Returns one entity per non-specific classification code of the convention, without rule
    ''' data. typeRapp "A" ranges on title and any other value ranges on code. actif/inactif filter
    ''' on the inactivation date as in GetDataPlanRulersReport. Only the ID and parent ID are read
    ''' as 64-bit integers with no null check.
    ''' </summary>
    Public Function GetDataPlanClassificationReport(ByVal IDConvention As Long, typeRapp As String, deCode As String, ByVal aCode As String, ByVal includeRemarks As Boolean, actif As Boolean, inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataPlanClassificationReport
        Dim objReport As New SortableBindingList(Of PlanRulersReportEntity)
        Dim objCmdToExecute As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCmdToExecute = New SqlCommand
        objCmdToExecute.CommandType = CommandType.Text
        objCmdToExecute.Connection = Me.DataSourceConnection

        Me.Session.BindToTransaction(objCmdToExecute)

        objCmdToExecute.CommandText = SQLFETCHPLANCLASS & " WHERE P.SPECIFIQUE = '0' AND P.IDCONVENTION = @IDConvention"
        MssqlCommun.AddParamToCommand(objCmdToExecute, "IDConvention", SqlDbType.BigInt, IDConvention)

        ' Both branches skip the range entirely when either bound is "TOUS". Only the compared
        ' column changes.
        If typeRapp = "A" Then
            If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
                objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and P.TITRE between @deCode and @aCode"
                MssqlCommun.AddParamToCommand(objCmdToExecute, "deCode", SqlDbType.VarChar, deCode)
                MssqlCommun.AddParamToCommand(objCmdToExecute, "aCode", SqlDbType.VarChar, aCode)
            End If
        Else
            If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
                objCmdToExecute.CommandText = objCmdToExecute.CommandText & " and P.CODE between @deCode and @aCode"
                MssqlCommun.AddParamToCommand(objCmdToExecute, "deCode", SqlDbType.VarChar, deCode)
                MssqlCommun.AddParamToCommand(objCmdToExecute, "aCode", SqlDbType.VarChar, aCode)
            End If
        End If

        ' With actif and inactif both true or both false, no status filter is added, so active and
        ' inactive codes are both returned.
        If actif And (inactif = False) Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"
        ElseIf (actif = False) And inactif Then
            objCmdToExecute.CommandText = objCmdToExecute.CommandText & " AND INACTIVEDATE <= GetDate()"
        End If

        ' No ORDER BY is appended here, so the list keeps whatever order the server returns.
        Try
            objReader = objCmdToExecute.ExecuteReader()

            While objReader.Read()

                Dim objReportItem As PlanRulersReportEntity
                objReportItem = CreateClassificationFromDataReader(objReader, includeRemarks)

                objReport.Add(objReportItem)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetDataPlanClassificationReport", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDataPlanClassificationReport") & ex.Message, ex)
        Finally
            If objCmdToExecute IsNot Nothing Then
                objCmdToExecute.Dispose()
            End If

            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        Return objReport
    End Function


#Region "Function privée"

    ''' <summary>
    ''' The cast requires the session's connection to be a SqlConnection; CType throws
    ''' InvalidCastException for any other connection type. Every method in this class uses this
    ''' property except GetCodesClassificationListPrecedent, which repeats the cast inline.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)

        End Get
    End Property

    ' Modif affectation date d'approbation et Essentiel
    Private Function CreateFromDataReader(ByRef objReader As SqlDataReader, ByVal includeRemarks As Boolean) As PlanRulersReportEntity

        ' Maps one SQLFETCHPLAN row onto a new entity. Each nullable column is checked with
        ' IsDBNull first, so a NULL leaves the property at its default. This covers every rule
        ' column of a plan code that has no rule, because the join is a LEFT join. Every string
        ' goes through EncodeString before it is stored.
        Dim objReportItem As New PlanRulersReportEntity

        With objReader

            If Not .IsDBNull(0) Then
                objReportItem.PlanCode = EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objReportItem.PlanTitre = EncodeString(.GetString(1))
            End If

            ' The plan remark and descriptor are read only when remarks are requested; otherwise
            ' columns 2 and 3 are ignored.
            If includeRemarks Then
                If Not .IsDBNull(2) Then
                    objReportItem.PlanRemarque = EncodeString(.GetString(2))
                End If

                If Not .IsDBNull(3) Then
                    objReportItem.PlanDescripteur = EncodeString(.GetString(3))
                End If
            End If

            If Not .IsDBNull(4) Then
                objReportItem.RegleCode = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objReportItem.RegleDateApprobation = .GetDateTime(5)
            End If

            ' The flag is "oui" only when the column holds "1" after EncodeString. NULL or any
            ' other value gives an empty string, never Nothing.
            If Not .IsDBNull(6) AndAlso EncodeString(.GetString(6)) = "1" Then
                objReportItem.RegleIsEssentiel = "oui"
            Else
                objReportItem.RegleIsEssentiel = String.Empty
            End If

            If Not .IsDBNull(7) Then
                objReportItem.GrpUnAdmTitre = EncodeString(.GetString(7))
            End If

            'CODES SUPPORTS ACTIF
            If Not .IsDBNull(8) Then
                ' Indexes 8 to 25 run in six groups of three: primary active, secondary active,
                ' primary semi-active, secondary semi-active, primary inactive, secondary
                ' inactive. Each group holds supports 1, 2 and 3.
                objReportItem.SupportCodePrincipalActif1 = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objReportItem.SupportCodePrincipalActif2 = EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                objReportItem.SupportCodePrincipalActif3 = EncodeString(.GetString(10))
            End If

            If Not .IsDBNull(11) Then
                objReportItem.SupportCodeSecondaireActif1 = EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                objReportItem.SupportCodeSecondaireActif2 = EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                objReportItem.SupportCodeSecondaireActif3 = EncodeString(.GetString(13))
            End If

            'CODES SUPPORTS SEMI-ACTIF
            If Not .IsDBNull(14) Then
                objReportItem.SupportCodePrincipalSemiActif1 = EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objReportItem.SupportCodePrincipalSemiActif2 = EncodeString(.GetString(15))
            End If

            If Not .IsDBNull(16) Then
                objReportItem.SupportCodePrincipalSemiActif3 = EncodeString(.GetString(16))
            End If

            If Not .IsDBNull(17) Then
                objReportItem.SupportCodeSecondaireSemiActif1 = EncodeString(.GetString(17))
            End If

            If Not .IsDBNull(18) Then
                objReportItem.SupportCodeSecondaireSemiActif2 = EncodeString(.GetString(18))
            End If

            If Not .IsDBNull(19) Then
                objReportItem.SupportCodeSecondaireSemiActif3 = EncodeString(.GetString(19))
            End If

            'CODES SUPPORTS INACTIF
            If Not .IsDBNull(20) Then
                objReportItem.SupportCodePrincipalInactif1 = EncodeString(.GetString(20))
            End If

            If Not .IsDBNull(21) Then
                objReportItem.SupportCodePrincipalInactif2 = EncodeString(.GetString(21))
            End If

            If Not .IsDBNull(22) Then
                objReportItem.SupportCodePrincipalInactif3 = EncodeString(.GetString(22))
            End If

            If Not .IsDBNull(23) Then
                objReportItem.SupportCodeSecondaireInactif1 = EncodeString(.GetString(23))
            End If

            If Not .IsDBNull(24) Then
                objReportItem.SupportCodeSecondaireInactif2 = EncodeString(.GetString(24))
            End If

            If Not .IsDBNull(25) Then
                objReportItem.SupportCodeSecondaireInactif3 = EncodeString(.GetString(25))
            End If

            'DELAIS ACTIF
            If Not .IsDBNull(26) Then
                ' Delay columns come in code/type pairs. The even index is the code and the
                ' following odd index is the TYPEDELAIS value of the same join.
                objReportItem.DelaisCodePrincipalActif = EncodeString(.GetString(26))
            End If

            If Not .IsDBNull(27) Then
                ' TYPEDELAIS is read with GetDecimal, so the column must be a decimal/numeric
                ' type. Convert.ToInt32 rounds to the nearest integer, with halves going to the
                ' even one: 2.5 becomes 2 and 3.5 becomes 4. A value outside the Int32 range
                ' throws OverflowException, which the caller wraps in a DALException.
                objReportItem.DelaisTypePrincipalActif = Convert.ToInt32(.GetDecimal(27))
            End If

            If Not .IsDBNull(28) Then
                objReportItem.DelaisCodePrincipalSemiActif = EncodeString(.GetString(28))
            End If

            If Not .IsDBNull(29) Then
                objReportItem.DelaisTypePrincipalSemiActif = Convert.ToInt32(.GetDecimal(29))
            End If
            'DELAIS INACTIF
            If Not .IsDBNull(30) Then
                objReportItem.DelaisCodePrincipalInactif = EncodeString(.GetString(30))
            End If

            If Not .IsDBNull(31) Then
                objReportItem.DelaisTypePrincipalInactif = Convert.ToInt32(.GetDecimal(31))
            End If

            If Not .IsDBNull(32) Then
                objReportItem.DelaisCodeSecondaireActif = EncodeString(.GetString(32))
            End If

            If Not .IsDBNull(33) Then
                objReportItem.DelaisTypeSecondaireActif = Convert.ToInt32(.GetDecimal(33))
            End If

            If Not .IsDBNull(34) Then
                objReportItem.DelaisCodeSecondaireSemiActif = EncodeString(.GetString(34))
            End If

            If Not .IsDBNull(35) Then
                objReportItem.DelaisTypeSecondaireSemiActif = Convert.ToInt32(.GetDecimal(35))
            End If

            If Not .IsDBNull(36) Then
                objReportItem.DelaisCodeSecondaireInactif = EncodeString(.GetString(36))
            End If

            If Not .IsDBNull(37) Then
                objReportItem.DelaisTypeSecondaireInactif = Convert.ToInt32(.GetDecimal(37))
            End If

            ' Everything in this block is read only with includeRemarks. That covers the six phase
            ' remarks (38-43), the rule text fields 45-50, the NUM remarks 69-74 and the general
            ' remark 75. Index 44 is skipped here and read after the block because it holds the
            ' convention code, which is always wanted.
            If includeRemarks Then
                If Not .IsDBNull(38) Then
                    objReportItem.RegleRemarquePrincipalActif = EncodeString(.GetString(38))
                End If

                If Not .IsDBNull(39) Then
                    objReportItem.RegleRemarquePrincipalSemiActif = EncodeString(.GetString(39))
                End If

                If Not .IsDBNull(40) Then
                    objReportItem.RegleRemarquePrincipalInactif = EncodeString(.GetString(40))
                End If

                If Not .IsDBNull(41) Then
                    objReportItem.RegleRemarqueSecondaireActif = EncodeString(.GetString(41))
                End If

                If Not .IsDBNull(42) Then
                    objReportItem.RegleRemarqueSecondaireSemiActif = EncodeString(.GetString(42))
                End If

                If Not .IsDBNull(43) Then
                    objReportItem.RegleRemarqueSecondaireInactif = EncodeString(.GetString(43))
                End If

                If Not .IsDBNull(45) Then
                    objReportItem.RegleBanqueDonnee = EncodeString(.GetString(45))
                End If

                If Not .IsDBNull(46) Then
                    objReportItem.RegleSystemeInfo = EncodeString(.GetString(46))
                End If

                If Not .IsDBNull(47) Then
                    objReportItem.RegleNoAnnexe = EncodeString(.GetString(47))
                End If

                If Not .IsDBNull(48) Then
                    objReportItem.RegleTypeDocument = EncodeString(.GetString(48))
                End If

                If Not .IsDBNull(49) Then
                    objReportItem.RegleFLR = EncodeString(.GetString(49))
                End If

                If Not .IsDBNull(50) Then
                    objReportItem.RegleRemarque = EncodeString(.GetString(50))
                End If

                'NUM REMARQUE ACTIF
                If Not .IsDBNull(69) Then
                    objReportItem.RegleRemarquePrincipalNumActif = EncodeString(.GetString(69))
                End If

                If Not .IsDBNull(70) Then
                    objReportItem.RegleRemarquePrincipalNumSemiActif = EncodeString(.GetString(70))
                End If

                If Not .IsDBNull(71) Then
                    objReportItem.RegleRemarquePrincipalNumInactif = EncodeString(.GetString(71))
                End If

                If Not .IsDBNull(72) Then
                    objReportItem.RegleRemarqueSecondaireNumActif = EncodeString(.GetString(72))
                End If

                If Not .IsDBNull(73) Then
                    objReportItem.RegleRemarqueSecondaireNumSemiActif = EncodeString(.GetString(73))
                End If

                If Not .IsDBNull(74) Then
                    objReportItem.RegleRemarqueSecondaireNumInactif = EncodeString(.GetString(74))
                End If

                If Not .IsDBNull(75) Then
                    objReportItem.RegleRemarqueGenerale = EncodeString(.GetString(75))
                End If

            End If

            ' Read whether or not remarks were requested, so the convention code is present on
            ' every row.
            If Not .IsDBNull(44) Then
                objReportItem.Convention = EncodeString(.GetString(44))
            End If
            'codes supports actif
            If Not .IsDBNull(51) Then
                ' The NUM support and delay columns (51-68) are read unconditionally. Only their
                ' remarks (69-74) depend on includeRemarks.
                objReportItem.SupportCodePrincipalNumActif1 = EncodeString(.GetString(51))
            End If
            If Not .IsDBNull(52) Then
                objReportItem.SupportCodeSecondaireNumActif1 = EncodeString(.GetString(52))
            End If
            If Not .IsDBNull(53) Then
                objReportItem.SupportCodePrincipalNumSemiActif1 = EncodeString(.GetString(53))
            End If
            If Not .IsDBNull(54) Then
                objReportItem.SupportCodeSecondaireNumSemiActif1 = EncodeString(.GetString(54))
            End If
            If Not .IsDBNull(55) Then
                objReportItem.SupportCodePrincipalNumInactif1 = EncodeString(.GetString(55))
            End If
            If Not .IsDBNull(56) Then
                objReportItem.SupportCodeSecondaireNumInactif1 = EncodeString(.GetString(56))
            End If

            'DELAIS ACTIF
            If Not .IsDBNull(57) Then
                objReportItem.DelaisCodePrincipalNumActif = EncodeString(.GetString(57))
            End If

            If Not .IsDBNull(58) Then
                objReportItem.DelaisTypePrincipalNumActif = Convert.ToInt32(.GetDecimal(58))
            End If

            If Not .IsDBNull(59) Then
                objReportItem.DelaisCodePrincipalNumSemiActif = EncodeString(.GetString(59))
            End If

            If Not .IsDBNull(60) Then
                objReportItem.DelaisTypePrincipalNumSemiActif = Convert.ToInt32(.GetDecimal(60))
            End If
            'DELAIS INACTIF
            If Not .IsDBNull(61) Then
                objReportItem.DelaisCodePrincipalNumInactif = EncodeString(.GetString(61))
            End If

            If Not .IsDBNull(62) Then
                objReportItem.DelaisTypePrincipalNumInactif = Convert.ToInt32(.GetDecimal(62))
            End If

            If Not .IsDBNull(63) Then
                objReportItem.DelaisCodeSecondaireNumActif = EncodeString(.GetString(63))
            End If

            If Not .IsDBNull(64) Then
                objReportItem.DelaisTypeSecondaireNumActif = Convert.ToInt32(.GetDecimal(64))
            End If

            If Not .IsDBNull(65) Then
                objReportItem.DelaisCodeSecondaireNumSemiActif = EncodeString(.GetString(65))
            End If

            If Not .IsDBNull(66) Then
                objReportItem.DelaisTypeSecondaireNumSemiActif = Convert.ToInt32(.GetDecimal(66))
            End If

            If Not .IsDBNull(67) Then
                objReportItem.DelaisCodeSecondaireNumInactif = EncodeString(.GetString(67))
            End If

            If Not .IsDBNull(68) Then
                objReportItem.DelaisTypeSecondaireNumInactif = Convert.ToInt32(.GetDecimal(68))
            End If

        End With

        Return objReportItem

    End Function

    ''' <summary>
    ''' Maps one SQLFETCHREGLE row onto a new entity. It also attaches the rule's classification
    ''' codes and gives each distinct remark a reference such as "R1". Columns 0-37 follow the same
    ''' layout as the plan query shifted by the group description at 7. Columns 44-56 are the
    ''' calendar number, IDs and rule texts. Columns 57-74 are the NUM supports and delays, 75-80
    ''' the NUM remarks and 81-84 the general remark, collection title and collection IDs.
    ''' </summary>
    Private Function CreateRulerFromDataReader(ByVal objSession As DALSession, ByRef objReader As SqlDataReader, ByVal includeRemarks As Boolean, ByVal IsPrintedForm As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean) As PlanRulersReportEntity
        Dim objReportItem As New PlanRulersReportEntity

        With objReader

            'Initialisations de la classe
            'Le plan de classification ne peut être rempli actuellement. Cependant,
            'au cas où il faudrait l'implémenter, la propriété existe dans la classe
            objReportItem.CodesClassificationTitre = Nothing
            ' Both properties are cleared before any column is read. They receive values only if
            ' the classification lookup further down finds at least one code.
            objReportItem.CodesClassification = Nothing

            If Not .IsDBNull(0) Then
                objReportItem.RegleCode = EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objReportItem.RegleTitre = EncodeString(.GetString(1))
            End If

            If includeRemarks Then
                If Not .IsDBNull(2) Then
                    objReportItem.RegleRemarque = EncodeString(.GetString(2))
                End If
                If Not .IsDBNull(3) Then
                    objReportItem.RegleDescripteur = EncodeString(.GetString(3))
                End If
            End If

            If Not .IsDBNull(4) Then
                objReportItem.RegleDateApprobation = .GetDateTime(4)
            End If

            ' Same rule as for the essential flag: "oui" only for the value "1", otherwise an
            ' empty string.
            If Not .IsDBNull(5) AndAlso EncodeString(.GetString(5)) = "1" Then
                objReportItem.RegleIsEssentiel = "oui"
            Else
                objReportItem.RegleIsEssentiel = String.Empty
            End If

            If Not .IsDBNull(6) Then
                objReportItem.GrpUnAdmTitre = EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                objReportItem.GrpUnAdmDescription = EncodeString(.GetString(7))
            End If

            'CODE SUPPORTS ACTIF
            If Not .IsDBNull(8) Then
                objReportItem.SupportCodePrincipalActif1 = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objReportItem.SupportCodePrincipalActif2 = EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                objReportItem.SupportCodePrincipalActif3 = EncodeString(.GetString(10))
            End If

            If Not .IsDBNull(11) Then
                objReportItem.SupportCodeSecondaireActif1 = EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                objReportItem.SupportCodeSecondaireActif2 = EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                objReportItem.SupportCodeSecondaireActif3 = EncodeString(.GetString(13))
            End If

            'CODES SUPPORTS SEMI-ACTIF
            If Not .IsDBNull(14) Then
                objReportItem.SupportCodePrincipalSemiActif1 = EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objReportItem.SupportCodePrincipalSemiActif2 = EncodeString(.GetString(15))
            End If

            If Not .IsDBNull(16) Then
                objReportItem.SupportCodePrincipalSemiActif3 = EncodeString(.GetString(16))
            End If

            If Not .IsDBNull(17) Then
                objReportItem.SupportCodeSecondaireSemiActif1 = EncodeString(.GetString(17))
            End If

            If Not .IsDBNull(18) Then
                objReportItem.SupportCodeSecondaireSemiActif2 = EncodeString(.GetString(18))
            End If

            If Not .IsDBNull(19) Then
                objReportItem.SupportCodeSecondaireSemiActif3 = EncodeString(.GetString(19))
            End If

            'CODES SUPPORTS INACTIF
            If Not .IsDBNull(20) Then
                objReportItem.SupportCodePrincipalInactif1 = EncodeString(.GetString(20))
            End If

            If Not .IsDBNull(21) Then
                objReportItem.SupportCodePrincipalInactif2 = EncodeString(.GetString(21))
            End If

            If Not .IsDBNull(22) Then
                objReportItem.SupportCodePrincipalInactif3 = EncodeString(.GetString(22))
            End If

            If Not .IsDBNull(23) Then
                objReportItem.SupportCodeSecondaireInactif1 = EncodeString(.GetString(23))
            End If

            If Not .IsDBNull(24) Then
                objReportItem.SupportCodeSecondaireInactif2 = EncodeString(.GetString(24))
            End If

            If Not .IsDBNull(25) Then
                objReportItem.SupportCodeSecondaireInactif3 = EncodeString(.GetString(25))
            End If

            'DELAIS ACTIF
            If Not .IsDBNull(26) Then
                objReportItem.DelaisCodePrincipalActif = EncodeString(.GetString(26))
            End If

            If Not .IsDBNull(27) Then
                objReportItem.DelaisTypePrincipalActif = Convert.ToInt32(.GetDecimal(27))
            End If

            If Not .IsDBNull(28) Then
                objReportItem.DelaisCodePrincipalSemiActif = EncodeString(.GetString(28))
            End If

            If Not .IsDBNull(29) Then
                objReportItem.DelaisTypePrincipalSemiActif = Convert.ToInt32(.GetDecimal(29))
            End If
            'DELAIS INACTIF
            If Not .IsDBNull(30) Then
                objReportItem.DelaisCodePrincipalInactif = EncodeString(.GetString(30))
            End If

            If Not .IsDBNull(31) Then
                objReportItem.DelaisTypePrincipalInactif = Convert.ToInt32(.GetDecimal(31))
            End If

            If Not .IsDBNull(32) Then
                objReportItem.DelaisCodeSecondaireActif = EncodeString(.GetString(32))
            End If

            If Not .IsDBNull(33) Then
                objReportItem.DelaisTypeSecondaireActif = Convert.ToInt32(.GetDecimal(33))
            End If

            If Not .IsDBNull(34) Then
                objReportItem.DelaisCodeSecondaireSemiActif = EncodeString(.GetString(34))
            End If

            If Not .IsDBNull(35) Then
                objReportItem.DelaisTypeSecondaireSemiActif = Convert.ToInt32(.GetDecimal(35))
            End If

            If Not .IsDBNull(36) Then
                objReportItem.DelaisCodeSecondaireInactif = EncodeString(.GetString(36))
            End If

            If Not .IsDBNull(37) Then
                objReportItem.DelaisTypeSecondaireInactif = Convert.ToInt32(.GetDecimal(37))
            End If


            ' In this query the NUM supports start at 57, after the collection columns 54-56. This
            ' differs from the plan query, where they start at 51.
            If Not .IsDBNull(57) Then
                objReportItem.SupportCodePrincipalNumActif1 = EncodeString(.GetString(57))
            End If

            If Not .IsDBNull(58) Then
                objReportItem.SupportCodeSecondaireNumActif1 = EncodeString(.GetString(58))
            End If

            If Not .IsDBNull(59) Then
                objReportItem.SupportCodePrincipalNumSemiActif1 = EncodeString(.GetString(59))
            End If

            If Not .IsDBNull(60) Then
                objReportItem.SupportCodeSecondaireNumSemiActif1 = EncodeString(.GetString(60))
            End If

            If Not .IsDBNull(61) Then
                objReportItem.SupportCodePrincipalNumInactif1 = EncodeString(.GetString(61))
            End If

            If Not .IsDBNull(62) Then
                objReportItem.SupportCodeSecondaireNumInactif1 = EncodeString(.GetString(62))
            End If

            'DELAIS ACTIF
            If Not .IsDBNull(63) Then
                objReportItem.DelaisCodePrincipalNumActif = EncodeString(.GetString(63))
            End If

            If Not .IsDBNull(64) Then
                objReportItem.DelaisTypePrincipalNumActif = Convert.ToInt32(.GetDecimal(64))
            End If

            If Not .IsDBNull(65) Then
                objReportItem.DelaisCodePrincipalNumSemiActif = EncodeString(.GetString(65))
            End If

            If Not .IsDBNull(66) Then
                objReportItem.DelaisTypePrincipalNumSemiActif = Convert.ToInt32(.GetDecimal(66))
            End If
            'DELAIS INACTIF
            If Not .IsDBNull(67) Then
                objReportItem.DelaisCodePrincipalNumInactif = EncodeString(.GetString(67))
            End If

            If Not .IsDBNull(68) Then
                objReportItem.DelaisTypePrincipalNumInactif = Convert.ToInt32(.GetDecimal(68))
            End If


            If Not .IsDBNull(69) Then
                objReportItem.DelaisCodeSecondaireNumActif = EncodeString(.GetString(69))
            End If

            If Not .IsDBNull(70) Then
                objReportItem.DelaisTypeSecondaireNumActif = Convert.ToInt32(.GetDecimal(70))
            End If

            If Not .IsDBNull(71) Then
                objReportItem.DelaisCodeSecondaireNumSemiActif = EncodeString(.GetString(71))
            End If

            If Not .IsDBNull(72) Then
                objReportItem.DelaisTypeSecondaireNumSemiActif = Convert.ToInt32(.GetDecimal(72))
            End If
            If Not .IsDBNull(73) Then
                objReportItem.DelaisCodeSecondaireNumInactif = EncodeString(.GetString(73))
            End If

            If Not .IsDBNull(74) Then
                objReportItem.DelaisTypeSecondaireNumInactif = Convert.ToInt32(.GetDecimal(74))
            End If

            ' Variables de comptage du nombre de remarques
            Dim NumRem As Long
            ' These hold the reference number given to each primary or secondary phase remark. A
            ' secondary or NUM remark with the same text as its counterpart reuses that number
            ' instead of taking a new one. Zero means no number has been given.
            Dim IdRemPA As Long
            Dim IdRemPSA As Long
            Dim IdRemPI As Long
            Dim IdRemSA As Long
            Dim IdRemSSA As Long
            Dim IdRemSI As Long
            Dim IdRemPNA As Long
            Dim IdRemPNSA As Long
            Dim IdRemPNI As Long


            ' Numbers are handed out in a fixed order: primary active, semi-active, inactive, then
            ' secondary active, semi-active, inactive, then primary NUM, then secondary NUM.
            ' Reordering these blocks changes which remark is R1. Without includeRemarks no remark
            ' or reference is set at all.
            If includeRemarks Then


                ' Initialisations des variables de comptage du nombre de remarques
                NumRem = 0
                IdRemPA = 0
                IdRemPSA = 0
                IdRemPI = 0
                IdRemSA = 0
                IdRemSSA = 0
                IdRemSI = 0
                IdRemPNA = 0
                IdRemPNSA = 0
                IdRemPNI = 0


                If Not .IsDBNull(38) Then
                    objReportItem.RegleRemarquePrincipalActif = EncodeString(.GetString(38))
                End If

                ' An empty remark takes no number. For example, if only the primary active and
                ' primary inactive remarks exist, they become R1 and R2, and
                ' RefRemPrincipalSemiActif stays unset.
                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalActif) Then
                    NumRem = NumRem + 1
                    IdRemPA = NumRem
                    objReportItem.RefRemPrincipalActif = "R" & NumRem
                End If

                If Not .IsDBNull(39) Then
                    objReportItem.RegleRemarquePrincipalSemiActif = EncodeString(.GetString(39))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalSemiActif) Then
                    NumRem = NumRem + 1
                    IdRemPSA = NumRem
                    objReportItem.RefRemPrincipalSemiActif = "R" & NumRem
                End If

                If Not .IsDBNull(40) Then
                    objReportItem.RegleRemarquePrincipalInactif = EncodeString(.GetString(40))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalInactif) Then
                    NumRem = NumRem + 1
                    IdRemPI = NumRem
                    objReportItem.RefRemPrincipalInactif = "R" & NumRem
                End If

                If Not .IsDBNull(41) Then
                    objReportItem.RegleRemarqueSecondaireActif = EncodeString(.GetString(41))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireActif) Then
                    ' A secondary remark with exactly the same text as the primary of the same
                    ' phase shares its number. For example, primary active "A" gets R1, so
                    ' secondary active "A" also gets R1, while a secondary inactive "C" takes the
                    ' next free number. The comparison is case- and space-sensitive.
                    If objReportItem.RegleRemarqueSecondaireActif <> objReportItem.RegleRemarquePrincipalActif Then
                        NumRem = NumRem + 1
                        IdRemSA = NumRem
                        objReportItem.RefRemSecondaireActif = "R" & NumRem
                    Else
                        IdRemSA = IdRemPA
                        objReportItem.RefRemSecondaireActif = "R" & IdRemPA
                    End If
                End If


                If Not .IsDBNull(42) Then
                    objReportItem.RegleRemarqueSecondaireSemiActif = EncodeString(.GetString(42))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireSemiActif) Then
                    If objReportItem.RegleRemarqueSecondaireSemiActif <> objReportItem.RegleRemarquePrincipalSemiActif Then
                        NumRem = NumRem + 1
                        IdRemSSA = NumRem
                        objReportItem.RefRemSecondaireSemiActif = "R" & NumRem
                    Else
                        IdRemSSA = IdRemPSA
                        objReportItem.RefRemSecondaireSemiActif = "R" & IdRemPSA
                    End If
                End If


                If Not .IsDBNull(43) Then
                    objReportItem.RegleRemarqueSecondaireInactif = EncodeString(.GetString(43))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireInactif) Then
                    If objReportItem.RegleRemarqueSecondaireInactif <> objReportItem.RegleRemarquePrincipalInactif Then
                        NumRem = NumRem + 1
                        IdRemSI = NumRem
                        objReportItem.RefRemSecondaireInactif = "R" & NumRem
                    Else
                        IdRemSI = IdRemPI
                        objReportItem.RefRemSecondaireInactif = "R" & IdRemPI
                    End If
                End If

                'NUMREMARQUES ACTIF
                If Not .IsDBNull(75) Then
                    objReportItem.RegleRemarquePrincipalNumActif = EncodeString(.GetString(75))
                End If

                ' A primary NUM remark is compared with the primary remark of the same phase, not
                ' with other NUM remarks. If the texts match, it reuses that remark's number,
                ' which is non-zero because that remark was numbered above.
                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumActif) Then
                    If objReportItem.RegleRemarquePrincipalNumActif <> objReportItem.RegleRemarquePrincipalActif Then
                        NumRem = NumRem + 1
                        IdRemPNA = NumRem
                        objReportItem.RefRemPrincipalNumActif = "R" & NumRem
                    Else
                        IdRemPNA = IdRemPA
                        objReportItem.RefRemPrincipalNumActif = "R" & IdRemPNA
                    End If
                End If

                If Not .IsDBNull(76) Then
                    objReportItem.RegleRemarquePrincipalNumSemiActif = EncodeString(.GetString(76))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumSemiActif) Then
                    If objReportItem.RegleRemarquePrincipalNumSemiActif <> objReportItem.RegleRemarquePrincipalSemiActif Then
                        NumRem = NumRem + 1
                        IdRemPNSA = NumRem
                        objReportItem.RefRemPrincipalNumSemiActif = "R" & NumRem
                    Else
                        IdRemPNSA = IdRemPSA
                        objReportItem.RefRemPrincipalNumSemiActif = "R" & IdRemPNSA
                    End If
                End If

                If Not .IsDBNull(77) Then
                    objReportItem.RegleRemarquePrincipalNumInactif = EncodeString(.GetString(77))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumInactif) Then
                    If objReportItem.RegleRemarquePrincipalNumInactif <> objReportItem.RegleRemarquePrincipalInactif Then
                        NumRem = NumRem + 1
                        IdRemPNI = NumRem
                        objReportItem.RefRemPrincipalNumInactif = "R" & NumRem
                    Else
                        IdRemPNI = IdRemPI
                        objReportItem.RefRemPrincipalNumInactif = "R" & IdRemPNI
                    End If
                End If

                If Not .IsDBNull(78) Then
                    objReportItem.RegleRemarqueSecondaireNumActif = EncodeString(.GetString(78))
                End If

                ' The secondary NUM remark is first compared with the primary NUM remark of the
                ' same phase. If that one is empty, it is compared with the secondary remark
                ' instead. When both are empty, no reference is set even though the text exists.
                ' New numbers here are not stored in an IdRem variable, because no later block
                ' refers back to them. For example, primary NUM "x" as R1 and secondary NUM "y"
                ' gives R2.
                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireNumActif) Then
                    If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumActif) Then
                        If objReportItem.RegleRemarqueSecondaireNumActif <> objReportItem.RegleRemarquePrincipalNumActif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumActif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumActif = "R" & IdRemPNA
                        End If
                    ElseIf Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireActif) Then
                        If objReportItem.RegleRemarqueSecondaireNumActif <> objReportItem.RegleRemarqueSecondaireActif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumActif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumActif = "R" & IdRemSA
                        End If
                    End If
                End If

                'NUMREMARQUES SEMI-ACTIF
                If Not .IsDBNull(79) Then
                    objReportItem.RegleRemarqueSecondaireNumSemiActif = EncodeString(.GetString(79))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireNumSemiActif) Then
                    If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumSemiActif) Then
                        If objReportItem.RegleRemarqueSecondaireNumSemiActif <> objReportItem.RegleRemarquePrincipalNumSemiActif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumSemiActif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumSemiActif = "R" & IdRemPNSA
                        End If
                    ElseIf Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireSemiActif) Then
                        If objReportItem.RegleRemarqueSecondaireNumSemiActif <> objReportItem.RegleRemarqueSecondaireSemiActif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumSemiActif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumSemiActif = "R" & IdRemSSA
                        End If
                    End If
                End If

                If Not .IsDBNull(80) Then
                    objReportItem.RegleRemarqueSecondaireNumInactif = EncodeString(.GetString(80))
                End If

                If Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireNumInactif) Then
                    If Not String.IsNullOrEmpty(objReportItem.RegleRemarquePrincipalNumInactif) Then
                        If objReportItem.RegleRemarqueSecondaireNumInactif <> objReportItem.RegleRemarquePrincipalNumInactif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumInactif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumInactif = "R" & IdRemPNI
                        End If
                    ElseIf Not String.IsNullOrEmpty(objReportItem.RegleRemarqueSecondaireInactif) Then
                        If objReportItem.RegleRemarqueSecondaireNumInactif <> objReportItem.RegleRemarqueSecondaireInactif Then
                            NumRem = NumRem + 1
                            objReportItem.RefRemSecondaireNumInactif = "R" & NumRem
                        Else
                            objReportItem.RefRemSecondaireNumInactif = "R" & IdRemSI
                        End If
                    End If
                End If

                If Not .IsDBNull(81) Then
                    objReportItem.RegleRemarqueGenerale = EncodeString(.GetString(81))
                End If

            End If


            ' The calendar number at index 44 is read only on request. Otherwise RegleNumCalender
            ' keeps its default.
            If includeCalender Then
                If Not .IsDBNull(44) Then
                    objReportItem.RegleNumCalender = EncodeString(.GetString(44))
                End If
            End If

            'MODIF IDENTIFIANT
            If Not .IsDBNull(45) Then
                ' R.ID and C.OBJETID are read with GetInt64, so both columns must be BIGINT. They
                ' are read before the lookup below, which needs IdConvention.
                objReportItem.RegleId = .GetInt64(45)
            End If

            If Not .IsDBNull(46) Then
                objReportItem.IdConvention = .GetInt64(46)
            End If

            'Objectif : Déplacer les codes classifications
            If Not .IsDBNull(0) And Not .IsDBNull(46) Then
                ' The lookup runs once per row, with one extra query per rule, and only when both
                ' the rule code and the convention ID are present.
                Dim CodeList As String = Nothing
                ' processusActivite chooses the source of the codes. When true, the parents of the
                ' rule's classification codes are used, through this instance's session. When
                ' false, the codes linked to the rule are fetched through RegleConservation in a
                ' separate session. Both return "remark$$$title$$$code", with " (++)" added when
                ' there is more than one.
                If processusActivite Then
                    CodeList = Me.GetCodesClassificationListPrecedent(objReportItem.RegleCode, objReportItem.IdConvention)
                Else
                    CodeList = Me.GetCodesClassificationListByRegle("ByRegle", objReportItem.RegleCode, objReportItem.IdConvention)
                End If

                If Not CodeList Is Nothing Then
                    Dim CodeListSep As Integer

                    ' Splits "remark$$$title$$$code". A string that starts with "$$$" has an empty
                    ' remark, so the first three characters are dropped and
                    ' CodesClassificationRemarque is left unset. Otherwise the text before the
                    ' first separator becomes the remark. For example, "Rm$$$T$$$C1 (++)" gives
                    ' remark "Rm" and leaves "T$$$C1 (++)", which then splits into title "T" and
                    ' codes "C1 (++)".
                    CodeListSep = InStr(CodeList, "$$$")
                    If CodeListSep = 1 Then
                        CodeList = CodeList.Remove(0, 3)
                    Else
                        objReportItem.CodesClassificationRemarque = CodeList.Remove(CodeListSep - 1, Len(CodeList) - CodeListSep + 1)
                        CodeList = CodeList.Remove(0, CodeListSep + 2)
                    End If
                    CodeListSep = InStr(CodeList, "$$$")
                    ' Remove(sep-1, rest) keeps what comes before the separator. Remove(0, sep+2)
                    ' drops that text plus the three separator characters, because InStr is
                    ' 1-based while Remove is 0-based.
                    objReportItem.CodesClassificationTitre = CodeList.Remove(CodeListSep - 1, Len(CodeList) - CodeListSep + 1)
                    objReportItem.CodesClassification = CodeList.Remove(0, CodeListSep + 2)

                End If
            End If

            'Remarque sur plan de classification/linéaire
            Select Case Remarque
                ' Runs after the code list is parsed, so it can replace the remark taken from it.
                ' "Remarque" keeps the classification remark. "Descripteur" puts the rule
                ' descriptor in its place, which is only set when includeRemarks is true.
                ' "RemarqueRegle" moves the rule remark there and empties RegleRemarque so it does
                ' not print twice. Any other value changes nothing.
                Case "Remarque"
                Case "Descripteur"
                    objReportItem.CodesClassificationRemarque = objReportItem.RegleDescripteur
                Case "RemarqueRegle"
                    objReportItem.CodesClassificationRemarque = objReportItem.RegleRemarque
                    objReportItem.RegleRemarque = String.Empty
            End Select


            ' The convention label is set only when both the code and the object title are
            ' present. For example, "C12" and "Archives" give "C12 - Archives". The INNER join
            ' guarantees a convention row, but the LEFT join to OBJET can leave the title NULL.
            If Not .IsDBNull(47) And Not .IsDBNull(48) Then
                objReportItem.Convention = String.Concat(EncodeString(.GetString(47)), " - ", EncodeString(.GetString(48)))
            End If

            If Not .IsDBNull(49) Then
                objReportItem.RegleBanqueDonnee = EncodeString(.GetString(49))
            End If

            If Not .IsDBNull(50) Then
                objReportItem.RegleSystemeInfo = EncodeString(.GetString(50))
            End If

            If Not .IsDBNull(51) Then
                objReportItem.RegleNoAnnexe = EncodeString(.GetString(51))
            End If

            If Not .IsDBNull(52) Then
                objReportItem.RegleTypeDocument = EncodeString(.GetString(52))
            End If

            If Not .IsDBNull(53) Then
                objReportItem.RegleFLR = EncodeString(.GetString(53))
            End If

            If Not .IsDBNull(54) Then
                objReportItem.RegleRecueil = EncodeString(.GetString(54))
            End If

            If Not .IsDBNull(55) Then
                objReportItem.RegleNoRegleRecueil = EncodeString(.GetString(55))
            End If

            ' Same "1" → "oui" rule as the essential flag, applied to the confidential column.
            If Not .IsDBNull(56) AndAlso EncodeString(.GetString(56)) = "1" Then
                objReportItem.RegleIsConfidentiel = "oui"
            Else
                objReportItem.RegleIsConfidentiel = String.Empty
            End If

            If Not .IsDBNull(82) Then
                objReportItem.TitreRecueil = EncodeString(.GetString(82))
            End If

            'RECUEIL ID

            If Not .IsDBNull(83) Then
                ' The collection IDs at 83 and 84 are read with GetInt64, so they must be BIGINT
                ' columns. A NULL leaves the property at its default.
                objReportItem.IdRecueil = .GetInt64(83)
            End If

            If Not .IsDBNull(84) Then
                objReportItem.IdRegleRecueil = .GetInt64(84)
            End If

        End With

        ' Runs after the With block, once the entity is complete. It passes the rule ID, the
        ' caller's session and the entity's PlanCode to
        ' CodeClassification.IsAssociateToClassificationPlan. Its return value is not used here.
        If IsPrintedForm Then
            CodeClassification.IsAssociateToClassificationPlan(objReportItem.RegleId, objSession, objReportItem.PlanCode)
        End If

        Return objReportItem

    End Function

    ''' <summary>
    ''' Finds the parent classification codes of the codes linked to the given rule within the
    ''' convention. It loads them into a CodeClassificationList and returns the first as
    ''' "remark$$$title$$$code". " (++)" is added when a second parent exists. Nothing is returned
    ''' when no parent is found.
    ''' </summary>
    Private Function GetCodesClassificationListPrecedent(ByVal RegleCode As String, ByVal IdConvention As Long) As String
        Dim objCodeClassificationList As New CodeClassificationList

        Dim objCmdToExecute As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        Dim idsParent As New List(Of Long)
        Dim codeClassificationList As String = Nothing

        objCmdToExecute = New SqlCommand
        objReader = Nothing

        objCmdToExecute.CommandType = CommandType.Text
        objCmdToExecute.Connection = CType(Me.Session.Connection, SqlConnection)

        Me.Session.BindToTransaction(objCmdToExecute)

        ' The inner query yields at most two distinct parent IDs, so the list holds zero, one or
        ' two codes. The outer ORDER BY on code decides which one is first. The rule code is
        ' compared with LIKE against the lowercased stored code, so its text, including any LIKE
        ' wildcards, is used as a pattern.
        objCmdToExecute.CommandText = "  SELECT ID, CODE, TITRE, REMARQUE FROM CODECLASSIFICATION WHERE ID in (  SELECT DISTINCT TOP 2 CODECLASSIFICATION.IDPARENT " & _
        "               FROM   REGLECONSERVATION, CODEREGLE, CODECLASSIFICATION " & _
        "               WHERE  REGLECONSERVATION.ID = CODEREGLE.IDREGLECONSERVATION AND " & _
        "                      CODEREGLE.IDCODECLASSIFICATION = CODECLASSIFICATION.ID  AND " & _
        "                      LOWER(REGLECONSERVATION.Code) like @RegleCode  AND " & _
        "                      REGLECONSERVATION.IDCONVENTION = @IdConvention AND " & _
        "                      REGLECONSERVATION.SPECIFIQUE = '0' ) ORDER BY CODECLASSIFICATION.CODE "

        ' IdConvention is declared as SqlDbType.Int here, while the report queries send it as
        ' BigInt.
        MssqlCommun.AddParamToCommand(objCmdToExecute, "RegleCode", SqlDbType.VarChar, RegleCode)
        MssqlCommun.AddParamToCommand(objCmdToExecute, "IdConvention", SqlDbType.Int, IdConvention)
        Try
            objReader = objCmdToExecute.ExecuteReader()

            While objReader.Read()
                objCodeClassificationList.Add(CreateCodeClassificationFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetCodesClassificationListPrecedent'", ex)
            ' The caught exception is only logged. The DALException thrown to
            ' CreateRulerFromDataReader carries a fixed message, which the calling report method
            ' then wraps again.
            Throw New DALException("An exception occured while trying to get Codes into table CODECLASSIFICATION in the MSSQL data source.")
        Finally
            If objCmdToExecute IsNot Nothing Then
                objCmdToExecute.Dispose()
            End If

            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End If
        End Try

        ' A Nothing remark or title concatenates as an empty string, so a code with no remark
        ' yields a string starting with "$$$". CreateRulerFromDataReader relies on that when it
        ' splits the string.
        If objCodeClassificationList.Count > 0 Then
            codeClassificationList = objCodeClassificationList(0).Remarque & "$$$" & objCodeClassificationList(0).Titre & "$$$" & objCodeClassificationList(0).Code
            If objCodeClassificationList.Count > 1 Then
                codeClassificationList = codeClassificationList & " (++)"
            End If
        End If

        Return codeClassificationList
    End Function

    ''' <summary>
    ''' Builds the same "remark$$$title$$$code[ (++)]" string from
    ''' RegleConservation.GetCodeClassListByRegle, passing TypeOfSearch through unchanged. It works
    ''' in a session opened just for this call rather than Me.Session. Any failure is swallowed, and
    ''' the string built so far, usually Nothing, is returned, so the report row simply gets no
    ''' classification codes.
    ''' </summary>
    Private Function GetCodesClassificationListByRegle(ByVal TypeOfSearch As String, ByVal RegleCode As String, ByVal IdConvention As Long) As String
        'Dans le DAL de CodeClassificationList : fonction ne prenant pas en compte les éléments supprimés

        'j'utilise l'ancienne fonction car elle récupère 
        'l'ensemble des codes de classifications valides

        Dim dalSession As DALSession = Nothing
        Dim objCodeClassificationList As New CodeClassificationList

        Dim codeClassificationList As String = Nothing

        Try
            ' Each call opens and disposes a session, so a report with many rules opens one
            ' session per row when processusActivite is false.
            dalSession = GEDEntite.DALFactory.OpenSession()

            objCodeClassificationList = RegleConservation.GetCodeClassListByRegle(dalSession, TypeOfSearch, RegleCode, IdConvention)

            If objCodeClassificationList.Count > 0 Then
                codeClassificationList = objCodeClassificationList(0).Remarque & "$$$" & objCodeClassificationList(0).Titre & "$$$" & objCodeClassificationList(0).Code

                If objCodeClassificationList.Count > 1 Then
                    codeClassificationList = codeClassificationList & " (++)"
                End If
            End If
        Catch ex As Exception
            ' The Return inside Catch still runs the Finally block, so the session is disposed on
            ' the error path too.
            Return codeClassificationList
        Finally
            If dalSession IsNot Nothing Then
                dalSession.Dispose()
            End If
        End Try

        'Commit est fait dans Dispose
        Return codeClassificationList

    End Function


    ''' <summary>
    ''' Maps one SQLFETCHPLANCLASS row. The code, title and convention code are null-checked, and
    ''' the remark and descriptor are read only with includeRemarks.
    ''' </summary>
    Private Function CreateClassificationFromDataReader(ByRef objReader As SqlDataReader, ByVal includeRemarks As Boolean) As PlanRulersReportEntity

        Dim objReportItem As New PlanRulersReportEntity

        With objReader

            If Not .IsDBNull(0) Then
                objReportItem.PlanCode = EncodeString(.GetString(0))
            End If

            ' ID and IDPARENT are read with GetInt64 and no IsDBNull check. Each row must
            ' therefore carry a non-NULL BIGINT in both columns for GetInt64 to succeed.
            objReportItem.IdCodeClassification = .GetInt64(1)
            objReportItem.IdCodeClassificationParent = .GetInt64(2)

            If Not .IsDBNull(3) Then
                objReportItem.PlanTitre = EncodeString(.GetString(3))
            End If

            If includeRemarks Then
                If Not .IsDBNull(4) Then
                    objReportItem.PlanRemarque = EncodeString(.GetString(4))
                End If

                If Not .IsDBNull(5) Then
                    objReportItem.PlanDescripteur = EncodeString(.GetString(5))
                End If
            End If

            If Not .IsDBNull(6) Then
                objReportItem.Convention = EncodeString(.GetString(6))
            End If

        End With

        Return objReportItem

    End Function


    ''' <summary>
    ''' Maps an ID, CODE, TITRE, REMARQUE row from the parent query into a CodeClassification. Only
    ''' these four fields are filled.
    ''' </summary>
    Private Function CreateCodeClassificationFromDataReader(ByRef objReader As SqlDataReader) As CodeClassification

        Dim objCodeClassification As New CodeClassification

        With objReader

            ' The ID is read unchecked as a 64-bit value. It is always present, because the parent
            ' query selects rows by ID.
            objCodeClassification.ID = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objCodeClassification.Code = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objCodeClassification.Titre = EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objCodeClassification.Remarque = EncodeString(.GetString(3))
            End If

        End With

        Return objCodeClassification

    End Function

#End Region

End Class
