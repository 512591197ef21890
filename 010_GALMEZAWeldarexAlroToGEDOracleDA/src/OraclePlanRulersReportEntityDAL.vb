' Reads classification-plan and retention-rule rows from Oracle and turns each row into a
' PlanRulersReportEntity for report output. Each public report method builds one SQL command from
' a shared SELECT constant and adds WHERE clauses chosen from its arguments. It attaches the
' command to the session's connection and passes it to BindToTransaction, then hands every row to
' a private mapper that reads columns by position. The mappers depend on the exact column order of
' SQLFETCHPLAN, SQLFETCHREGLE and SQLFETCHPLANCLASS, so changing a select list means shifting
' every index in the matching mapper. The rule mapper also numbers remarks as R1, R2… and may run
' a further lookup per row that packs a classification code's remark, title and code into one
' "$$$"-separated string, which it then splits again. Failures in the report methods are logged
' and rethrown as DALException.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED

Imports Oracle.DataAccess.Client


''' <summary>Manages <c>PlanRulersReportEntity</c> business entities at the Oracle data source level.</summary>
Public Class OraclePlanRulersReportEntityDAL
       Inherits BaseDAL
	Implements IPlanRulersReportEntity

#Region "private consts"

	''' <summary>
	''' Composite format string: {0} receives the public method name, and the caught exception's
	''' message is appended after it to build the DALException text.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
	''' <summary>
	''' Plan-with-rules query. The LEFT OUTER JOINs from CODECLASSIFICATION keep a classification
	''' code even when it has no rule; every rule-based column then comes back DBNull. A code linked
	''' to several rules, or a rule in several admin groups, yields one row per combination. The
	''' final INNER JOIN on CONVENTION drops codes with no matching convention row. SUPPORT and
	''' DELAISCONSERVATION are joined once per slot under separate aliases, so each slot is its own
	''' column. CreateFromDataReader reads: 0–7 header, 8–25 supports, 26–37 delay code/type pairs,
	''' 38–43 remarks, 44 convention, 45–50 rule texts, 51–68 numeric slots, 69–75 numeric remarks
	''' and general remark.
	''' </summary>
	Private Const SQLFETCHPLAN As String = "SELECT P.CODE, P.TITRE, P.REMARQUE, P.DESCRIPTEUR, R.CODE, R.DATEAPPROBATION, R.ESSENTIEL, GRPADM.TITRE, SPA1.CODE, SPA2.CODE, SPA3.CODE, SSA1.CODE, SSA2.CODE, SSA3.CODE,SPS1.CODE, SPS2.CODE, SPS3.CODE, SSS1.CODE, SSS2.CODE, SSS3.CODE, SPI1.CODE, SPI2.CODE, SPI3.CODE, SSI1.CODE, SSI2.CODE, SSI3.CODE, DPA.CODE, DPA.TYPEDELAIS, DPS.CODE, DPS.TYPEDELAIS,  DPI.CODE, DPI.TYPEDELAIS, DSA.CODE, DSA.TYPEDELAIS, DSS.CODE, DSS.TYPEDELAIS, DSI.CODE, DSI.TYPEDELAIS, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREREMARQUEINACTIF, C.CODE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.REMARQUE, SPNA1.CODE, SSNA1.CODE, SPNS1.CODE,  SSNS1.CODE, SPNI1.CODE,  SSNI1.CODE, DPNA.CODE, DPNA.TYPEDELAIS, DPNS.CODE, DPNS.TYPEDELAIS, DPNI.CODE, DPNI.TYPEDELAIS, DSNA.CODE, DSNA.TYPEDELAIS, DSNS.CODE, DSNS.TYPEDELAIS, DSNI.CODE, DSNI.TYPEDELAIS, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE" _
	& " FROM CODECLASSIFICATION P LEFT OUTER JOIN CODEREGLE ON P.ID = CODEREGLE.IDCODECLASSIFICATION LEFT OUTER JOIN REGLECONSERVATION R ON CODEREGLE.IDREGLECONSERVATION = R.ID LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE ON SYGID_UNITEADMGROUPEAREGLE.IDREGLE = R.ID LEFT OUTER JOIN SYGID_UNITEADMGROUPE GRPADM ON GRPADM.IDGROUPEUNITEADM = SYGID_UNITEADMGROUPEAREGLE.IDGROUPEUNITEADM LEFT OUTER JOIN SUPPORT SPA1 ON SPA1.ID = R.PRIMAIRESUPPORTACTIF LEFT OUTER JOIN SUPPORT SPA2 ON SPA2.ID = R.PRIMAIRESUPPORTACTIF2 LEFT OUTER JOIN SUPPORT SPA3 ON SPA3.ID = R.PRIMAIRESUPPORTACTIF3 LEFT OUTER JOIN SUPPORT SSA1 ON SSA1.ID = R.SECONDAIRESUPPORTACTIF LEFT OUTER JOIN SUPPORT SSA2 ON SSA2.ID = R.SECONDAIRESUPPORTACTIF2 LEFT OUTER JOIN SUPPORT SSA3 ON SSA3.ID = R.SECONDAIRESUPPORTACTIF3 LEFT OUTER JOIN SUPPORT SPS1 ON SPS1.ID = R.PRIMAIRESUPPORTSEMIACTIF LEFT OUTER JOIN SUPPORT SPS2 ON SPS2.ID = R.PRIMAIRESUPPORTSEMIACTIF2 LEFT OUTER JOIN SUPPORT SPS3 ON SPS3.ID = R.PRIMAI" _
	& "RESUPPORTSEMIACTIF3 LEFT OUTER JOIN SUPPORT SSS1 ON SSS1.ID = R.SECONDAIRESUPPORTSEMIACTIF LEFT OUTER JOIN SUPPORT SSS2 ON SSS2.ID = R.SECONDAIRESUPPORTSEMIACTIF2 LEFT OUTER JOIN SUPPORT SSS3 ON SSS3.ID = R.SECONDAIRESUPPORTSEMIACTIF3 LEFT OUTER JOIN SUPPORT SPI1 ON SPI1.ID = R.PRIMAIRESUPPORTINACTIF LEFT OUTER JOIN SUPPORT SPI2 ON SPI2.ID = R.PRIMAIRESUPPORTINACTIF2 LEFT OUTER JOIN SUPPORT SPI3 ON SPI3.ID = R.PRIMAIRESUPPORTINACTIF3 LEFT OUTER JOIN SUPPORT SSI1 ON SSI1.ID = R.SECONDAIRESUPPORTINACTIF LEFT OUTER JOIN SUPPORT SSI2 ON SSI2.ID = R.SECONDAIRESUPPORTINACTIF2 LEFT OUTER JOIN SUPPORT SSI3 ON SSI3.ID = R.SECONDAIRESUPPORTINACTIF3 LEFT OUTER JOIN DELAISCONSERVATION DPA ON DPA.ID = R.PRIMAIREDELAISACTIF LEFT OUTER JOIN DELAISCONSERVATION DPS ON DPS.ID = R.PRIMAIREDELAISSEMIACTIF" _
	& " LEFT OUTER JOIN DELAISCONSERVATION DPI ON DPI.ID = R.PRIMAIREDELAISINACTIF LEFT OUTER JOIN DELAISCONSERVATION DSA ON DSA.ID = R.SECONDAIREDELAISACTIF LEFT OUTER JOIN DELAISCONSERVATION DSS ON DSS.ID = R.SECONDAIREDELAISSEMIACTIF LEFT OUTER JOIN DELAISCONSERVATION DSI ON DSI.ID = R.SECONDAIREDELAISINACTIF LEFT OUTER JOIN SUPPORT SPNA1 ON SPNA1.ID = R.NUM_PRIMAIRESUPPORTACTIF LEFT OUTER JOIN SUPPORT SSNA1 ON SSNA1.ID = R.NUM_SECONDAIRESUPPORTACTIF LEFT OUTER JOIN SUPPORT SPNS1 ON SPNS1.ID = R.NUM_PRIMAIRESUPPORTSEMIACTIF LEFT OUTER JOIN SUPPORT SSNS1 ON SSNS1.ID = R.NUM_SECONDAIRESUPPORTSEMIACTIF LEFT OUTER JOIN SUPPORT SPNI1 ON SPNI1.ID = R.NUM_PRIMAIRESUPPORTINACTIF LEFT OUTER JOIN SUPPORT SSNI1 ON SSNI1.ID = R.NUM_SECONDAIRESUPPORTINACTIF LEFT OUTER JOIN DELAISCONSERVATION DPNA ON DPNA.ID = R.NUM_PRIMAIREDELAISACTIF LEFT OUTER JOIN DELAISCONSERVATION DPNS ON DPNS.ID = R.NUM_PRIMAIREDELAISSEMIACTIF LEFT OUTER JOIN DELAISCONSERVATION DPNI ON DPNI.ID = " _
	& "R.NUM_PRIMAIREDELAISINACTIF LEFT OUTER JOIN DELAISCONSERVATION DSNA ON DSNA.ID = R.NUM_SECONDAIREDELAISACTIF LEFT OUTER JOIN DELAISCONSERVATION DSNS ON DSNS.ID = R.NUM_SECONDAIREDELAISSEMIACTIF LEFT OUTER JOIN DELAISCONSERVATION DSNI ON DSNI.ID = R.NUM_SECONDAIREDELAISINACTIF INNER JOIN CONVENTION C ON C.OBJETID = P.IDCONVENTION "


	''' <summary>
	''' Rule-only query starting from REGLECONSERVATION, one row per rule per admin-group link.
	''' CreateRulerFromDataReader reads: 0–7 rule header and group, 8–37 supports and delays in the
	''' same layout as the plan query, 38–43 remarks, 44 calendar number, 45 rule ID, 46 convention
	''' OBJETID, 47–48 convention code and object title, 49–56 rule texts and confidential flag,
	''' 57–74 numeric supports and delays, 75–81 numeric remarks and general remark, and 82–84
	''' collection fields. The INNER JOIN on CONVENTION drops rules whose IDCONVENTION has no
	''' convention row.
	''' </summary>
	Private Const SQLFETCHREGLE As String = "SELECT R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.DATEAPPROBATION, R.ESSENTIEL, GRPADM.TITRE, GRPADM.DESCRIPTION, " & _
               "    SPA1.CODE, SPA2.CODE, SPA3.CODE, SSA1.CODE, SSA2.CODE, SSA3.CODE, " & _
               "    SPS1.CODE, SPS2.CODE, SPS3.CODE, SSS1.CODE, SSS2.CODE, SSS3.CODE, " & _
               "    SPI1.CODE, SPI2.CODE, SPI3.CODE, SSI1.CODE, SSI2.CODE, SSI3.CODE, " & _
               "    DPA.CODE, DPA.TYPEDELAIS, DPS.CODE, DPS.TYPEDELAIS, DPI.CODE, DPI.TYPEDELAIS, DSA.CODE, DSA.TYPEDELAIS, DSS.CODE, DSS.TYPEDELAIS, " & _
               "    DSI.CODE, DSI.TYPEDELAIS, " & _
               "    R.PRIMAIREREMARQUEACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREREMARQUEINACTIF, " & _
               "    R.SECONDAIREREMARQUEACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREREMARQUEINACTIF, " & _
               "    R.NUMEROCALENDRIER, R.ID, C.OBJETID, C.CODE, O.TITRE, " & _
               "    R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, " & _
               "    SPNA1.CODE, SSNA1.CODE, SPNS1.CODE,  SSNS1.CODE, SPNI1.CODE,  SSNI1.CODE,  " & _
               "    DPNA.CODE, DPNA.TYPEDELAIS, DPNS.CODE, DPNS.TYPEDELAIS, DPNI.CODE, DPNI.TYPEDELAIS, DSNA.CODE, DSNA.TYPEDELAIS, DSNS.CODE, DSNS.TYPEDELAIS, " & _
               "    DSNI.CODE, DSNI.TYPEDELAIS, " & _
               "    R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, " & _
               "    R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, R.TITRERECUEIL, R.IDRECUEIL, R.IDREGLERECUEIL " & _
               " FROM REGLECONSERVATION R LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE ON SYGID_UNITEADMGROUPEAREGLE.IDREGLE = R.ID " & _
               "    LEFT OUTER JOIN SYGID_UNITEADMGROUPE GRPADM ON GRPADM.IDGROUPEUNITEADM = SYGID_UNITEADMGROUPEAREGLE.IDGROUPEUNITEADM " & _
               "    LEFT OUTER JOIN SUPPORT SPA1 ON SPA1.ID = R.PRIMAIRESUPPORTACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPA2 ON SPA2.ID = R.PRIMAIRESUPPORTACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SPA3 ON SPA3.ID = R.PRIMAIRESUPPORTACTIF3 " & _
               "    LEFT OUTER JOIN SUPPORT SSA1 ON SSA1.ID = R.SECONDAIRESUPPORTACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSA2 ON SSA2.ID = R.SECONDAIRESUPPORTACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SSA3 ON SSA3.ID = R.SECONDAIRESUPPORTACTIF3 " & _
               "    LEFT OUTER JOIN SUPPORT SPS1 ON SPS1.ID = R.PRIMAIRESUPPORTSEMIACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPS2 ON SPS2.ID = R.PRIMAIRESUPPORTSEMIACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SPS3 ON SPS3.ID = R.PRIMAIRESUPPORTSEMIACTIF3 " & _
               "    LEFT OUTER JOIN SUPPORT SSS1 ON SSS1.ID = R.SECONDAIRESUPPORTSEMIACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSS2 ON SSS2.ID = R.SECONDAIRESUPPORTSEMIACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SSS3 ON SSS3.ID = R.SECONDAIRESUPPORTSEMIACTIF3 " & _
               "    LEFT OUTER JOIN SUPPORT SPI1 ON SPI1.ID = R.PRIMAIRESUPPORTINACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPI2 ON SPI2.ID = R.PRIMAIRESUPPORTINACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SPI3 ON SPI3.ID = R.PRIMAIRESUPPORTINACTIF3 " & _
               "    LEFT OUTER JOIN SUPPORT SSI1 ON SSI1.ID = R.SECONDAIRESUPPORTINACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSI2 ON SSI2.ID = R.SECONDAIRESUPPORTINACTIF2 " & _
               "    LEFT OUTER JOIN SUPPORT SSI3 ON SSI3.ID = R.SECONDAIRESUPPORTINACTIF3 " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPA ON DPA.ID = R.PRIMAIREDELAISACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPS ON DPS.ID = R.PRIMAIREDELAISSEMIACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPI ON DPI.ID = R.PRIMAIREDELAISINACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSA ON DSA.ID = R.SECONDAIREDELAISACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSS ON DSS.ID = R.SECONDAIREDELAISSEMIACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSI ON DSI.ID = R.SECONDAIREDELAISINACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPNA1 ON SPNA1.ID = R.NUM_PRIMAIRESUPPORTACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSNA1 ON SSNA1.ID = R.NUM_SECONDAIRESUPPORTACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPNS1 ON SPNS1.ID = R.NUM_PRIMAIRESUPPORTSEMIACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSNS1 ON SSNS1.ID = R.NUM_SECONDAIRESUPPORTSEMIACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SPNI1 ON SPNI1.ID = R.NUM_PRIMAIRESUPPORTINACTIF " & _
               "    LEFT OUTER JOIN SUPPORT SSNI1 ON SSNI1.ID = R.NUM_SECONDAIRESUPPORTINACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPNA ON DPNA.ID = R.NUM_PRIMAIREDELAISACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPNS ON DPNS.ID = R.NUM_PRIMAIREDELAISSEMIACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DPNI ON DPNI.ID = R.NUM_PRIMAIREDELAISINACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSNA ON DSNA.ID = R.NUM_SECONDAIREDELAISACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSNS ON DSNS.ID = R.NUM_SECONDAIREDELAISSEMIACTIF " & _
               "    LEFT OUTER JOIN DELAISCONSERVATION DSNI ON DSNI.ID = R.NUM_SECONDAIREDELAISINACTIF " & _
               "    INNER JOIN CONVENTION C ON C.OBJETID = R.IDCONVENTION " & _
               "    LEFT OUTER JOIN OBJET O ON O.ID = C.OBJETID "


	''' <summary>
	''' Classification-only query. Columns 0–6 are code, ID, parent ID, title, remark, descriptor
	''' and convention code, in the order CreateClassificationFromDataReader expects.
	''' </summary>
	Private Const SQLFETCHPLANCLASS As String = "SELECT P.CODE, P.ID, P.IDPARENT, P.TITRE, P.REMARQUE, P.DESCRIPTEUR, C.CODE FROM CODECLASSIFICATION P INNER JOIN CONVENTION C ON C.OBJETID = P.IDCONVENTION "
	''' <summary>
	''' Shared by every instance; each catch block in the report methods logs here before wrapping
	''' the exception.
	''' </summary>
	Private Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

       ''' <summary>
       ''' Builds the plan-with-rules report for one convention. Only codes with SPECIFIQUE = '0'
       ''' are selected. The method can append an inclusive, case-insensitive code range and an
       ''' active/inactive filter. Rows are then ordered by classification code and rule code, so
       ''' rules group under their code. Each row becomes one entity through CreateFromDataReader,
       ''' and no matching rows gives an empty list.
       ''' </summary>
       Public Function GetDataPlanRulersReport(ByVal IDConvention As Long, ByVal deCode As String, ByVal aCode As String, includeRemarks As Boolean, actif As Boolean, inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataPlanRulersReport

           Dim result As New SortableBindingList(Of PlanRulersReportEntity)
           Dim cmd As OracleCommand = Nothing
           Dim reader As OracleDataReader = Nothing

           cmd = New OracleCommand()
           cmd.CommandType = CommandType.Text
           cmd.Connection = Me.DataSourceConnection
           ' The connection is set first, and the command is then passed to the session's
           ' BindToTransaction before any execution. Every command built in this class follows the
           ' same order.
           Me.Session.BindToTransaction(cmd)

           ' IDConvention is added right after the text that declares it. Later clauses append
           ' their placeholders after it and add their parameters in the same order, which keeps
           ' binding correct whether parameters are matched by name or by position.
           cmd.CommandText = SQLFETCHPLAN & " WHERE P.SPECIFIQUE = '0' AND P.IDCONVENTION = :IDConvention"
           OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

           ' "TOUS" on either bound disables the range, so both bounds must be real values.
           ' Example: deCode "a100" and aCode "A199" compare UPPER(P.CODE) between 'A100' and
           ' 'A199', inclusive at both ends.
           If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
               cmd.CommandText &= " and UPPER(P.CODE) between UPPER(:deCode) and UPPER(:aCode)"
               OracleCommon.AddParamToCommand(cmd, "deCode", OracleDbType.Varchar2, deCode)
               OracleCommon.AddParamToCommand(cmd, "aCode", OracleDbType.Varchar2, aCode)
           End If

           ' Only the two one-sided flag combinations filter. actif alone keeps codes with no
           ' INACTIVEDATE or one not yet reached, and inactif alone keeps codes whose INACTIVEDATE
           ' has passed. Both True or both False add no condition and return every code.
           If actif = True And inactif = False Then
               cmd.CommandText &= " AND (P.INACTIVEDATE IS NULL OR P.INACTIVEDATE >= SYSDATE)"
           ElseIf actif = False And inactif = True Then
               cmd.CommandText &= " AND P.INACTIVEDATE <= SYSDATE"
           End If

           ' Appended last so that it follows every WHERE condition built above.
           cmd.CommandText &= " ORDER BY P.CODE, R.CODE "

           Try

               ' Execution sits inside Try, so a failing query, a bad bind or a mapping error on
               ' any row all reach the same logging and wrapping.
               reader = cmd.ExecuteReader

               ' Creates one entity per row. Because of the left joins, a plan code without rules
               ' still gives one entity whose rule fields stay unset.
               Do While (reader.Read())
                   Dim entity As PlanRulersReportEntity = Me.CreateFromDataReader(reader, includeRemarks)
                   result.Add(entity)
               Loop

           Catch ex As Exception
               ' Logs the original exception, then rethrows a DALException that names the method
               ' in its message and keeps the original as its inner exception.
               m_logger.Error("Erreur GetDataPlanRulersReport", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetDataPlanRulersReport") & ex.Message, ex)

           Finally

               ' The reader is Nothing when ExecuteReader itself failed, so it is closed and
               ' disposed only if it exists and is open. The command is disposed on both the
               ' success and the failure path.
               If Not reader Is Nothing AndAlso reader.IsClosed = False Then
                   reader.Close()
                   reader.Dispose()
               End If
               If Not cmd Is Nothing Then cmd.Dispose()

           End Try

           Return result
       End Function

       ''' <summary>
       ''' Builds the rule-only report for one convention, keeping only non-specific rules that have
       ''' no INACTIVEDATE or one not yet reached. typeReport chooses the range column: "N" compares
       ''' codes, "A" compares titles, and "F" works like "N" but marks the result as a printed
       ''' form. Any other value applies no range. A non-empty ID list narrows the result to the
       ''' selected rules. Rows are mapped by CreateRulerFromDataReader, which may run a further
       ''' lookup for each row.
       ''' </summary>
       Public Function GetDataRulersReport(ByVal objSession As DALSession, ByVal IDConvention As Long, ByVal typeReport As Char, ByVal deCode As String, ByVal aCode As String, includeRemarks As Boolean, includeCalender As Boolean, ByVal selectedRulerId As IList(Of Integer), Remarque As String, processusActivite As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataRulersReport

           Dim result As New SortableBindingList(Of PlanRulersReportEntity)
           Dim cmd As OracleCommand = Nothing
           Dim reader As OracleDataReader = Nothing
           Dim IsPrintedForm As Boolean
           Dim whereUsed As Boolean

           ' Rewriting "F" as "N" lets the code-range branch below serve the printed form, while
           ' IsPrintedForm carries the difference on to the mapper.
           If typeReport = "F" Then
               typeReport = "N"
               IsPrintedForm = True
           End If

           cmd = New OracleCommand()
           cmd.CommandType = CommandType.Text
           cmd.Connection = Me.DataSourceConnection
           Me.Session.BindToTransaction(cmd)

           ' Unlike the plan report, the inactive filter here is fixed and is not controlled by
           ' flags.
           cmd.CommandText = SQLFETCHREGLE & " WHERE R.SPECIFIQUE = '0' AND " & " R.IDCONVENTION = :IDConvention AND " & _
               "      (R.INACTIVEDATE IS NULL OR R.INACTIVEDATE >= SYSDATE) "
           OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

           ' Both bounds must differ from "TOUS" for a range to apply. whereUsed records that
           ' :deCode and :aCode were placed in the text.
           If typeReport = "N" AndAlso deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
               cmd.CommandText &= " and UPPER(R.CODE) between UPPER(:deCode) and UPPER(:aCode)"
               whereUsed = True
           ElseIf typeReport = "A" AndAlso deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
               cmd.CommandText &= " and UPPER(R.TITRE) between UPPER(:deCode) and UPPER(:aCode)"
               whereUsed = True
           End If

           ' The range parameters are added once, after IDConvention, matching the order of their
           ' placeholders in the text.
           If whereUsed = True Then
               OracleCommon.AddParamToCommand(cmd, "deCode", OracleDbType.Varchar2, deCode)
               OracleCommon.AddParamToCommand(cmd, "aCode", OracleDbType.Varchar2, aCode)
           End If

           ' Nothing or an empty list skips this filter, so every rule within the range is
           ' returned. The IDs are inlined as literals rather than bound; they come from an
           ' IList(Of Integer), so each is rendered by Integer.ToString.
           If Not selectedRulerId Is Nothing AndAlso selectedRulerId.Count > 0 Then
               cmd.CommandText &= " and R.ID IN (" & Me.RulerIdList(selectedRulerId) & ")"
           End If

           Try

               reader = cmd.ExecuteReader

               Do While (reader.Read())
                   ' objSession is passed through only for the printed-form check; the query
                   ' itself runs on this object's Session.
                   Dim entity As PlanRulersReportEntity = Me.CreateRulerFromDataReader(objSession, reader, includeRemarks, IsPrintedForm, includeCalender, Remarque, processusActivite)
                   result.Add(entity)
               Loop

           Catch ex As Exception
               m_logger.Error("Erreur GetDataRulersReport", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)

           Finally

               If Not reader Is Nothing AndAlso reader.IsClosed = False Then
                   reader.Close()
                   reader.Dispose()
               End If
               If Not cmd Is Nothing Then cmd.Dispose()

           End Try

           Return result
       End Function

       ''' <summary>
       ''' Returns the active, non-specific rules of a convention whose IDREGLERECUEIL equals
       ''' regleGenerique, mapped the same way as the rule-only report. No range, selection or ORDER
       ''' BY is applied. isPrintedForm comes straight from the caller instead of being derived from
       ''' a report type.
       ''' </summary>
       Public Function GetDataCollectionRulersReport(objSession As DALSession, IDConvention As Long, includeRemarks As Boolean, isPrintedForm As Boolean, includeCalender As Boolean, Remarque As String, processusActivite As Boolean, ByVal regleGenerique As Long) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataCollectionRulersReport
           Dim result As New SortableBindingList(Of PlanRulersReportEntity)
           Dim cmd As OracleCommand = Nothing
           Dim reader As OracleDataReader = Nothing

           cmd = New OracleCommand()
           cmd.CommandType = CommandType.Text
           cmd.Connection = Me.DataSourceConnection
           Me.Session.BindToTransaction(cmd)

           cmd.CommandText = SQLFETCHREGLE & " WHERE R.SPECIFIQUE = '0' AND R.IDCONVENTION = :IDConvention AND R.IDREGLERECUEIL =:regleGenerique AND " & _
               "      (R.INACTIVEDATE IS NULL OR R.INACTIVEDATE >= SYSDATE) "
           OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)
           ' Added after IDConvention to match the order of :IDConvention and :regleGenerique in
           ' the command text.
           OracleCommon.AddParamToCommand(cmd, "regleGenerique", OracleDbType.Int64, regleGenerique)

           Try

               reader = cmd.ExecuteReader

               Do While (reader.Read())
                   Dim entity As PlanRulersReportEntity = Me.CreateRulerFromDataReader(objSession, reader, includeRemarks, isPrintedForm, includeCalender, Remarque, processusActivite)
                   result.Add(entity)
               Loop

           Catch ex As Exception
               m_logger.Error("Erreur GetDataRulersReport", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)

           Finally

               If Not cmd Is Nothing Then cmd.Dispose()
               If Not reader Is Nothing AndAlso reader.IsClosed = False Then
                   reader.Close()
               End If

           End Try

           Return result

       End Function


	''' <summary>
	''' Joins IDs into a comma-separated list for an SQL IN clause; for example, {12, 7, 30} gives
	''' "12,7,30". GetDataRulersReport calls it only when the list has at least one item.
	''' </summary>
	Private Function RulerIdList(ByVal selectedRulerId As IList(Of Integer)) As String
		Dim ids As String = String.Empty
		For Each value As Integer In selectedRulerId
			ids &= value.ToString & ","
		Next
		' Drops the trailing comma left by the loop. The length check keeps Substring from failing
		' when the list is empty, in which case an empty string is returned.
		If ids.Length > 0 Then ids = ids.Substring(0, ids.Length - 1)
		Return ids
	End Function

	''' <summary>Get a list of distinct <c>PlanRulersReportEntity</c> objects.</summary>
	''' <param name="IDConvention">ID of the associated Convention.</param>
	''' <param name="deCode">code class of start.</param>
	''' <param name="aCode">code class of end.</param>
	''' <param name="includeRemarks">Indicate if Remarks should be included or not.</param>
	''' <param name="actif">If Active code class must be showed.</param>
	''' <param name="inactif">If Inactive code class must be showed.</param>
	''' <returns>The list of matching <c>PlanRulersReportEntity</c> objects.</returns>
	''' <remarks>Returns an empty list if no <c>PlanRulersReportEntity</c> object matched.</remarks>
	Function GetDataPlanClassificationReport(ByVal IDConvention As Long, ByVal typeRapp As String, ByVal deCode As String, ByVal aCode As String, includeRemarks As Boolean, actif As Boolean, inactif As Boolean) As SortableBindingList(Of PlanRulersReportEntity) Implements IPlanRulersReportEntity.GetDataPlanClassificationReport

		Dim result As New SortableBindingList(Of PlanRulersReportEntity)

		Dim whereUsed As Boolean = False

		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		cmd = New OracleCommand()
		cmd.CommandType = CommandType.Text
		cmd.Connection = Me.DataSourceConnection

		Me.Session.BindToTransaction(cmd)

		' Selects only codes with SPECIFIQUE = '0' in the given convention; no ORDER BY is
		' appended later, so rows come in the order Oracle returns them.
		cmd.CommandText = SQLFETCHPLANCLASS & " WHERE P.SPECIFIQUE = '0' AND P.IDCONVENTION = :IDConvention"
		OracleCommon.AddParamToCommand(cmd, "IDConvention", OracleDbType.Int64, IDConvention)

		' typeRapp "A" applies the range to titles; any other value, including Nothing, applies it
		' to codes. In both cases the two bounds must differ from "TOUS".
		If typeRapp = "A" Then

			If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
				cmd.CommandText &= " and UPPER(P.TITRE) between UPPER(:deCode) and UPPER(:aCode)"
				whereUsed = True
			End If

		ElseIf deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
			cmd.CommandText &= " and UPPER(P.CODE) between UPPER(:deCode) and UPPER(:aCode)"
			whereUsed = True
		End If

		' Parameters are added only when one of the two range clauses was appended, and after
		' IDConvention, matching their order in the text.
		If whereUsed = True Then
			OracleCommon.AddParamToCommand(cmd, "deCode", OracleDbType.Varchar2, deCode)
			OracleCommon.AddParamToCommand(cmd, "aCode", OracleDbType.Varchar2, aCode)
		End If

		' Same flag rule as the plan-with-rules report: only actif alone or inactif alone adds a
		' condition.
		If actif = True And inactif = False Then
			cmd.CommandText &= " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE)"
		ElseIf actif = False And inactif = True Then
			cmd.CommandText &= " AND INACTIVEDATE <= SYSDATE"
		End If

		Try

			reader = cmd.ExecuteReader

			Do While (reader.Read())
				Dim entity As PlanRulersReportEntity = Me.CreateClassificationFromDataReader(reader, includeRemarks)
				result.Add(entity)
			Loop

		Catch ex As Exception
			m_logger.Error("Erreur GetDataPlanClassificationReport", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetDataPlanClassificationReport") & ex.Message, ex)

		Finally

			If Not reader Is Nothing AndAlso reader.IsClosed = False Then
				reader.Close()
				reader.Dispose()
			End If
               If Not cmd Is Nothing Then
                   cmd.Dispose()
               End If

		End Try

		Return result
	End Function

	''' <summary>
	''' Every OracleCommand created in this class runs on the session's connection. The CType throws
	''' InvalidCastException if that connection is not an OracleConnection.
	''' </summary>
	Private ReadOnly Property DataSourceConnection() As OracleConnection
		Get
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property

	' Use this function to populate a "standard form" ruler report.
	Private Function CreateFromDataReader(ByRef objReader As OracleDataReader, ByVal includeRemarks As Boolean) As PlanRulersReportEntity

		' Maps one SQLFETCHPLAN row. Each column is assigned only when it is not DBNull, and text
		' passes through EncodeString, so a null column leaves the entity's default value. Plan
		' remark, descriptor and the rule's remark and text columns are read only when
		' includeRemarks is True; header, supports, delays and convention are always read.
		Dim result As New PlanRulersReportEntity

		With objReader

			'Columns 0 à 7
			If Not .IsDBNull(0) Then result.PlanCode = EncodeString(.GetString(0))
			If Not .IsDBNull(1) Then result.PlanTitre = EncodeString(.GetString(1))
			If includeRemarks Then
				If Not .IsDBNull(2) Then result.PlanRemarque = EncodeString(.GetString(2))
				If Not .IsDBNull(3) Then result.PlanDescripteur = EncodeString(.GetString(3))
			End If

			If Not .IsDBNull(4) Then result.RegleCode = EncodeString(.GetString(4))
			If Not .IsDBNull(5) Then result.RegleDateApprobation = .GetDateTime(5)
			' The essential flag becomes "oui" only when the text is "1"; DBNull or any other
			' value gives an empty string.
			If Not .IsDBNull(6) AndAlso EncodeString(.GetString(6)) = "1" Then
				result.RegleIsEssentiel = "oui"
			Else
				result.RegleIsEssentiel = String.Empty
			End If

			If Not .IsDBNull(7) Then result.GrpUnAdmTitre = EncodeString(.GetString(7))

			'Columns 8 à 13
			If Not .IsDBNull(8) Then result.SupportCodePrincipalActif1 = EncodeString(.GetString(8))
			If Not .IsDBNull(9) Then result.SupportCodePrincipalActif2 = EncodeString(.GetString(9))
			If Not .IsDBNull(10) Then result.SupportCodePrincipalActif3 = EncodeString(.GetString(10))

			If Not .IsDBNull(11) Then result.SupportCodeSecondaireActif1 = EncodeString(.GetString(11))
			If Not .IsDBNull(12) Then result.SupportCodeSecondaireActif2 = EncodeString(.GetString(12))
			If Not .IsDBNull(13) Then result.SupportCodeSecondaireActif3 = EncodeString(.GetString(13))

			'Columns 14 à 19
			If Not .IsDBNull(14) Then result.SupportCodePrincipalSemiActif1 = EncodeString(.GetString(14))
			If Not .IsDBNull(15) Then result.SupportCodePrincipalSemiActif2 = EncodeString(.GetString(15))
			If Not .IsDBNull(16) Then result.SupportCodePrincipalSemiActif3 = EncodeString(.GetString(16))

			If Not .IsDBNull(17) Then result.SupportCodeSecondaireSemiActif1 = EncodeString(.GetString(17))
			If Not .IsDBNull(18) Then result.SupportCodeSecondaireSemiActif2 = EncodeString(.GetString(18))
			If Not .IsDBNull(19) Then result.SupportCodeSecondaireSemiActif3 = EncodeString(.GetString(19))

			'Columns 20 à 25
			If Not .IsDBNull(20) Then result.SupportCodePrincipalInactif1 = EncodeString(.GetString(20))
			If Not .IsDBNull(21) Then result.SupportCodePrincipalInactif2 = EncodeString(.GetString(21))
			If Not .IsDBNull(22) Then result.SupportCodePrincipalInactif3 = EncodeString(.GetString(22))

			If Not .IsDBNull(23) Then result.SupportCodeSecondaireInactif1 = EncodeString(.GetString(23))
			If Not .IsDBNull(24) Then result.SupportCodeSecondaireInactif2 = EncodeString(.GetString(24))
			If Not .IsDBNull(25) Then result.SupportCodeSecondaireInactif3 = EncodeString(.GetString(25))

			'Columns 26 à 37
			If Not .IsDBNull(26) Then result.DelaisCodePrincipalActif = EncodeString(.GetString(26))
			' Delay type columns are numeric, so the decimal is converted to Integer and then cast
			' to the DelaisType enum.
			If Not .IsDBNull(27) Then result.DelaisTypePrincipalActif = DirectCast(CInt(.GetDecimal(27)), DelaisType)
			If Not .IsDBNull(28) Then result.DelaisCodePrincipalSemiActif = EncodeString(.GetString(28))
			If Not .IsDBNull(29) Then result.DelaisTypePrincipalSemiActif = DirectCast(CInt(.GetDecimal(29)), DelaisType)
			If Not .IsDBNull(30) Then result.DelaisCodePrincipalInactif = EncodeString(.GetString(30))
			If Not .IsDBNull(31) Then result.DelaisTypePrincipalInactif = DirectCast(CInt(.GetDecimal(31)), DelaisType)

			If Not .IsDBNull(32) Then result.DelaisCodeSecondaireActif = EncodeString(.GetString(32))
			If Not .IsDBNull(33) Then result.DelaisTypeSecondaireActif = DirectCast(CInt(.GetDecimal(33)), DelaisType)
			If Not .IsDBNull(34) Then result.DelaisCodeSecondaireSemiActif = EncodeString(.GetString(34))
			If Not .IsDBNull(35) Then result.DelaisTypeSecondaireSemiActif = CType(.GetDecimal(35), DelaisType)
			If Not .IsDBNull(36) Then result.DelaisCodeSecondaireInactif = EncodeString(.GetString(36))
			If Not .IsDBNull(37) Then result.DelaisTypeSecondaireInactif = CType(.GetDecimal(37), DelaisType)

			' This block reads columns 38–43, 45–50 and 69–75. Column 44, which sits in the middle
			' of that range, is read after the block.
			If includeRemarks Then
				'Columns 38 à 50
				If Not .IsDBNull(38) Then result.RegleRemarquePrincipalActif = EncodeString(.GetString(38))
				If Not .IsDBNull(39) Then result.RegleRemarquePrincipalSemiActif = EncodeString(.GetString(39))
				If Not .IsDBNull(40) Then result.RegleRemarquePrincipalInactif = EncodeString(.GetString(40))
				If Not .IsDBNull(41) Then result.RegleRemarqueSecondaireActif = EncodeString(.GetString(41))
				If Not .IsDBNull(42) Then result.RegleRemarqueSecondaireSemiActif = EncodeString(.GetString(42))
				If Not .IsDBNull(43) Then result.RegleRemarqueSecondaireInactif = EncodeString(.GetString(43))
				If Not .IsDBNull(45) Then result.RegleBanqueDonnee = EncodeString(.GetString(45))

				If Not .IsDBNull(46) Then result.RegleSystemeInfo = EncodeString(.GetString(46))
				If Not .IsDBNull(47) Then result.RegleNoAnnexe = EncodeString(.GetString(47))
				If Not .IsDBNull(48) Then result.RegleTypeDocument = EncodeString(.GetString(48))
				If Not .IsDBNull(49) Then result.RegleFLR = EncodeString(.GetString(49))
				If Not .IsDBNull(50) Then result.RegleRemarque = EncodeString(.GetString(50)) 'regle remarque

				'Columns 69 à 75
				If Not .IsDBNull(69) Then result.RegleRemarquePrincipalNumActif = EncodeString(.GetString(69))
				If Not .IsDBNull(70) Then result.RegleRemarquePrincipalNumSemiActif = EncodeString(.GetString(70))
				If Not .IsDBNull(71) Then result.RegleRemarquePrincipalNumInactif = EncodeString(.GetString(71))
				If Not .IsDBNull(72) Then result.RegleRemarqueSecondaireNumActif = EncodeString(.GetString(72))
				If Not .IsDBNull(73) Then result.RegleRemarqueSecondaireNumSemiActif = EncodeString(.GetString(73))
				If Not .IsDBNull(74) Then result.RegleRemarqueSecondaireNumInactif = EncodeString(.GetString(74))
				If Not .IsDBNull(75) Then result.RegleRemarqueGenerale = EncodeString(.GetString(75))
			End If

			' The convention code is read outside the includeRemarks block, so it is filled even
			' when remarks are excluded.
			If Not .IsDBNull(44) Then result.Convention = EncodeString(.GetString(44))

			'Columns 51 à 68
			If Not .IsDBNull(51) Then result.SupportCodePrincipalNumActif1 = EncodeString(.GetString(51))
			' Numeric supports (51–56) and numeric delay pairs (57–68) are always read, whatever
			' includeRemarks says.
			If Not .IsDBNull(52) Then result.SupportCodeSecondaireNumActif1 = EncodeString(.GetString(52))
			If Not .IsDBNull(53) Then result.SupportCodePrincipalNumSemiActif1 = EncodeString(.GetString(53))
			If Not .IsDBNull(54) Then result.SupportCodeSecondaireNumSemiActif1 = EncodeString(.GetString(54))
			If Not .IsDBNull(55) Then result.SupportCodePrincipalNumInactif1 = EncodeString(.GetString(55))
			If Not .IsDBNull(56) Then result.SupportCodeSecondaireNumInactif1 = EncodeString(.GetString(56))

			If Not .IsDBNull(57) Then result.DelaisCodePrincipalNumActif = EncodeString(.GetString(57))
			If Not .IsDBNull(58) Then result.DelaisTypePrincipalNumActif = DirectCast(CInt(.GetDecimal(58)), DelaisType)
			If Not .IsDBNull(59) Then result.DelaisCodePrincipalNumSemiActif = EncodeString(.GetString(59))
			If Not .IsDBNull(60) Then result.DelaisTypePrincipalNumSemiActif = DirectCast(CInt(.GetDecimal(60)), DelaisType)
			If Not .IsDBNull(61) Then result.DelaisCodePrincipalNumInactif = EncodeString(.GetString(61))
			If Not .IsDBNull(62) Then result.DelaisTypePrincipalNumInactif = DirectCast(CInt(.GetDecimal(62)), DelaisType)

			If Not .IsDBNull(63) Then result.DelaisCodeSecondaireNumActif = EncodeString(.GetString(63))
			If Not .IsDBNull(64) Then result.DelaisTypeSecondaireNumActif = DirectCast(CInt(.GetDecimal(64)), DelaisType)
			If Not .IsDBNull(65) Then result.DelaisCodeSecondaireNumSemiActif = EncodeString(.GetString(65))
			If Not .IsDBNull(66) Then result.DelaisTypeSecondaireNumSemiActif = DirectCast(CInt(.GetDecimal(66)), DelaisType)
			If Not .IsDBNull(67) Then result.DelaisCodeSecondaireNumInactif = EncodeString(.GetString(67))
			If Not .IsDBNull(68) Then result.DelaisTypeSecondaireNumInactif = DirectCast(CInt(.GetDecimal(68)), DelaisType)
		End With

		Return result

	End Function

	' Use this function to populate a "rulers only" model report
	Private Function CreateRulerFromDataReader(ByVal objSession As DALSession, ByRef objReader As OracleDataReader, ByVal includeRemarks As Boolean, ByVal IsPrintedForm As Boolean, ByVal includeCalender As Boolean, ByVal Remarque As String, ByVal processusActivite As Boolean) As PlanRulersReportEntity
		' Maps one SQLFETCHREGLE row. Besides copying columns, it derives remark reference labels
		' and looks up the rule's classification code. It then reorganizes remarks according to
		' Remarque and, for printed forms, runs the association check. objSession is used only for
		' that last check; the classification lookup uses this object's Session or a session of
		' its own.
		Dim result As New PlanRulersReportEntity

		With objReader

			' Explicitly cleared here; these fields are set again only if the classification
			' lookup below returns a string.
			result.CodesClassificationTitre = Nothing
			result.CodesClassification = Nothing

			'Columns 0 à 7
			If Not .IsDBNull(0) Then result.RegleCode = EncodeString(.GetString(0))
			If Not .IsDBNull(1) Then result.RegleTitre = EncodeString(.GetString(1))

			If includeRemarks Then
				If Not .IsDBNull(2) Then result.RegleRemarque = EncodeString(.GetString(2))
				If Not .IsDBNull(3) Then result.RegleDescripteur = EncodeString(.GetString(3))
			End If

			' Column 4 is the approval date here. From column 4 on, positions differ from the plan
			' query because this query has no plan columns.
			If Not .IsDBNull(4) Then result.RegleDateApprobation = .GetDateTime(4)

			If Not .IsDBNull(5) AndAlso EncodeString(.GetString(5)) = "1" Then
				result.RegleIsEssentiel = "oui"
			Else
				result.RegleIsEssentiel = String.Empty
			End If

			' The group description exists only in the rule query; the plan mapper has no such
			' column.
			If Not .IsDBNull(6) Then result.GrpUnAdmTitre = EncodeString(.GetString(6))
			If Not .IsDBNull(7) Then result.GrpUnAdmDescription = EncodeString(.GetString(7))

			'Columns 8 à 13
			If Not .IsDBNull(8) Then result.SupportCodePrincipalActif1 = EncodeString(.GetString(8))
			If Not .IsDBNull(9) Then result.SupportCodePrincipalActif2 = EncodeString(.GetString(9))
			If Not .IsDBNull(10) Then result.SupportCodePrincipalActif3 = EncodeString(.GetString(10))

			If Not .IsDBNull(11) Then result.SupportCodeSecondaireActif1 = EncodeString(.GetString(11))
			If Not .IsDBNull(12) Then result.SupportCodeSecondaireActif2 = EncodeString(.GetString(12))
			If Not .IsDBNull(13) Then result.SupportCodeSecondaireActif3 = EncodeString(.GetString(13))

			'Columns 14 à 19
			If Not .IsDBNull(14) Then result.SupportCodePrincipalSemiActif1 = EncodeString(.GetString(14))
			If Not .IsDBNull(15) Then result.SupportCodePrincipalSemiActif2 = EncodeString(.GetString(15))
			If Not .IsDBNull(16) Then result.SupportCodePrincipalSemiActif3 = EncodeString(.GetString(16))

			If Not .IsDBNull(17) Then result.SupportCodeSecondaireSemiActif1 = EncodeString(.GetString(17))
			If Not .IsDBNull(18) Then result.SupportCodeSecondaireSemiActif2 = EncodeString(.GetString(18))
			If Not .IsDBNull(19) Then result.SupportCodeSecondaireSemiActif3 = EncodeString(.GetString(19))

			'Columns 20 à 25
			If Not .IsDBNull(20) Then result.SupportCodePrincipalInactif1 = EncodeString(.GetString(20))
			If Not .IsDBNull(21) Then result.SupportCodePrincipalInactif2 = EncodeString(.GetString(21))
			If Not .IsDBNull(22) Then result.SupportCodePrincipalInactif3 = EncodeString(.GetString(22))

			If Not .IsDBNull(23) Then result.SupportCodeSecondaireInactif1 = EncodeString(.GetString(23))
			If Not .IsDBNull(24) Then result.SupportCodeSecondaireInactif2 = EncodeString(.GetString(24))
			If Not .IsDBNull(25) Then result.SupportCodeSecondaireInactif3 = EncodeString(.GetString(25))

			'Columns 26 à 37
			If Not .IsDBNull(26) Then result.DelaisCodePrincipalActif = EncodeString(.GetString(26))
			If Not .IsDBNull(27) Then result.DelaisTypePrincipalActif = DirectCast(CInt(.GetDecimal(27)), DelaisType)

			If Not .IsDBNull(28) Then result.DelaisCodePrincipalSemiActif = EncodeString(.GetString(28))
			If Not .IsDBNull(29) Then result.DelaisTypePrincipalSemiActif = DirectCast(CInt(.GetDecimal(29)), DelaisType)

			If Not .IsDBNull(30) Then result.DelaisCodePrincipalInactif = EncodeString(.GetString(30))
			If Not .IsDBNull(31) Then result.DelaisTypePrincipalInactif = DirectCast(CInt(.GetDecimal(31)), DelaisType)

			If Not .IsDBNull(32) Then result.DelaisCodeSecondaireActif = EncodeString(.GetString(32))
			If Not .IsDBNull(33) Then result.DelaisTypeSecondaireActif = DirectCast(CInt(.GetDecimal(33)), DelaisType)

			If Not .IsDBNull(34) Then result.DelaisCodeSecondaireSemiActif = EncodeString(.GetString(34))
			If Not .IsDBNull(35) Then result.DelaisTypeSecondaireSemiActif = CType(.GetDecimal(35), DelaisType)

			If Not .IsDBNull(36) Then result.DelaisCodeSecondaireInactif = EncodeString(.GetString(36))
			If Not .IsDBNull(37) Then result.DelaisTypeSecondaireInactif = CType(.GetDecimal(37), DelaisType)


			'Columns 57 à 74
			If Not .IsDBNull(57) Then result.SupportCodePrincipalNumActif1 = EncodeString(.GetString(57))
			If Not .IsDBNull(58) Then result.SupportCodeSecondaireNumActif1 = EncodeString(.GetString(58))
			If Not .IsDBNull(59) Then result.SupportCodePrincipalNumSemiActif1 = EncodeString(.GetString(59))
			If Not .IsDBNull(60) Then result.SupportCodeSecondaireNumSemiActif1 = EncodeString(.GetString(60))
			If Not .IsDBNull(61) Then result.SupportCodePrincipalNumInactif1 = EncodeString(.GetString(61))
			If Not .IsDBNull(62) Then result.SupportCodeSecondaireNumInactif1 = EncodeString(.GetString(62))

			If Not .IsDBNull(63) Then result.DelaisCodePrincipalNumActif = EncodeString(.GetString(63))
			If Not .IsDBNull(64) Then result.DelaisTypePrincipalNumActif = DirectCast(CInt(.GetDecimal(64)), DelaisType)
			If Not .IsDBNull(65) Then result.DelaisCodePrincipalNumSemiActif = EncodeString(.GetString(65))
			If Not .IsDBNull(66) Then result.DelaisTypePrincipalNumSemiActif = DirectCast(CInt(.GetDecimal(66)), DelaisType)
			If Not .IsDBNull(67) Then result.DelaisCodePrincipalNumInactif = EncodeString(.GetString(67))
			If Not .IsDBNull(68) Then result.DelaisTypePrincipalNumInactif = DirectCast(CInt(.GetDecimal(68)), DelaisType)

			If Not .IsDBNull(69) Then result.DelaisCodeSecondaireNumActif = EncodeString(.GetString(69))
			If Not .IsDBNull(70) Then result.DelaisTypeSecondaireNumActif = DirectCast(CInt(.GetDecimal(70)), DelaisType)
			If Not .IsDBNull(71) Then result.DelaisCodeSecondaireNumSemiActif = EncodeString(.GetString(71))
			If Not .IsDBNull(72) Then result.DelaisTypeSecondaireNumSemiActif = DirectCast(CInt(.GetDecimal(72)), DelaisType)
			If Not .IsDBNull(73) Then result.DelaisCodeSecondaireNumInactif = EncodeString(.GetString(73))
			If Not .IsDBNull(74) Then result.DelaisTypeSecondaireNumInactif = DirectCast(CInt(.GetDecimal(74)), DelaisType)

			' A single counter, local to this call, numbers every distinct remark of the rule, so
			' each rule starts again at R1. The order is primary active, semi-active and inactive,
			' then the secondary remarks, then numeric primary, then numeric secondary. A
			' non-empty remark gets "R" plus the next number, unless it equals the remark it is
			' compared with, in which case it reuses that label. Example: primary active "A",
			' primary semi-active "A", secondary active "A" and secondary inactive "C" give R1,
			' R2, R1 and R3, because only same-phase pairs are compared.
			If includeRemarks Then
				' The per-slot locals remember the number each remark received, so a later
				' matching remark can reuse that label. They stay 0 for slots that were never
				' labelled.
				Dim remarqueIndexActif As Long = 0
				Dim remarqueIndexPrincipalActif As Long = 0
				Dim remarqueIndexPrincipalSemiActif As Long = 0
				Dim remarqueIndexPrincipalInactif As Long = 0
				Dim remarqueIndexSecondaireActif As Long = 0
				Dim remarqueIndexSecondaireSemiActif As Long = 0
				Dim remarqueIndexSecondaireInactif As Long = 0
				Dim remarqueIndexNumActif As Long = 0
				Dim remarqueIndexNumSemiActif As Long = 0
				Dim remarqueIndexNumInactif As Long = 0

				'Columns 38 à 43
				If Not .IsDBNull(38) Then result.RegleRemarquePrincipalActif = EncodeString(.GetString(38))
				' IsNullOrEmpty tests the property after the assignment, so both a DBNull column
				' and an empty string skip numbering.
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalActif) Then
					remarqueIndexActif += 1
					remarqueIndexPrincipalActif = remarqueIndexActif
					result.RefRemPrincipalActif = "R" & remarqueIndexActif
				End If

				If Not .IsDBNull(39) Then result.RegleRemarquePrincipalSemiActif = EncodeString(.GetString(39))
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalSemiActif) Then
					remarqueIndexActif += 1
					remarqueIndexPrincipalSemiActif = remarqueIndexActif
					result.RefRemPrincipalSemiActif = "R" & remarqueIndexActif
				End If

				If Not .IsDBNull(40) Then result.RegleRemarquePrincipalInactif = EncodeString(.GetString(40))
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalInactif) Then
					remarqueIndexActif += 1
					remarqueIndexPrincipalInactif = remarqueIndexActif
					result.RefRemPrincipalInactif = "R" & remarqueIndexActif
				End If


				If Not .IsDBNull(41) Then result.RegleRemarqueSecondaireActif = EncodeString(.GetString(41))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireActif) Then
					' A secondary remark identical to the primary remark of the same phase shares
					' its label. When the primary is missing, the string comparison treats it as
					' empty, so a non-empty secondary never matches it and gets its own number.
					If result.RegleRemarqueSecondaireActif <> result.RegleRemarquePrincipalActif Then
						remarqueIndexActif += 1
						remarqueIndexSecondaireActif = remarqueIndexActif
						result.RefRemSecondaireActif = "R" & remarqueIndexActif
					Else
						remarqueIndexSecondaireActif = remarqueIndexPrincipalActif
						result.RefRemSecondaireActif = "R" & remarqueIndexPrincipalActif
					End If
				End If


				If Not .IsDBNull(42) Then result.RegleRemarqueSecondaireSemiActif = EncodeString(.GetString(42))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireSemiActif) Then
					If result.RegleRemarqueSecondaireSemiActif <> result.RegleRemarquePrincipalSemiActif Then
						remarqueIndexActif += 1
						remarqueIndexSecondaireSemiActif = remarqueIndexActif
						result.RefRemSecondaireSemiActif = "R" & remarqueIndexActif
					Else
						remarqueIndexSecondaireSemiActif = remarqueIndexPrincipalSemiActif
						result.RefRemSecondaireSemiActif = "R" & remarqueIndexPrincipalSemiActif
					End If
				End If

				If Not .IsDBNull(43) Then result.RegleRemarqueSecondaireInactif = EncodeString(.GetString(43))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireInactif) Then
					If result.RegleRemarqueSecondaireInactif <> result.RegleRemarquePrincipalInactif Then
						remarqueIndexActif += 1
						remarqueIndexSecondaireInactif = remarqueIndexActif
						result.RefRemSecondaireInactif = "R" & remarqueIndexActif
					Else
						remarqueIndexSecondaireInactif = remarqueIndexPrincipalInactif
						result.RefRemSecondaireInactif = "R" & remarqueIndexPrincipalInactif
					End If
				End If

				'Columns 75 à 81
				If Not .IsDBNull(75) Then result.RegleRemarquePrincipalNumActif = EncodeString(.GetString(75))
				' Numeric primary remarks are compared with the non-numeric primary remark of the
				' same phase, not with secondary remarks.
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumActif) Then
					If result.RegleRemarquePrincipalNumActif <> result.RegleRemarquePrincipalActif Then
						remarqueIndexActif += 1
						remarqueIndexNumActif = remarqueIndexActif
						result.RefRemPrincipalNumActif = "R" & remarqueIndexActif
					Else
						remarqueIndexNumActif = remarqueIndexPrincipalActif
						result.RefRemPrincipalNumActif = "R" & remarqueIndexNumActif
					End If
				End If

				If Not .IsDBNull(76) Then result.RegleRemarquePrincipalNumSemiActif = EncodeString(.GetString(76))
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumSemiActif) Then
					If result.RegleRemarquePrincipalNumSemiActif <> result.RegleRemarquePrincipalSemiActif Then
						remarqueIndexActif += 1
						remarqueIndexNumSemiActif = remarqueIndexActif
						result.RefRemPrincipalNumSemiActif = "R" & remarqueIndexActif
					Else
						remarqueIndexNumSemiActif = remarqueIndexPrincipalSemiActif
						result.RefRemPrincipalNumSemiActif = "R" & remarqueIndexNumSemiActif
					End If
				End If

				If Not .IsDBNull(77) Then result.RegleRemarquePrincipalNumInactif = EncodeString(.GetString(77))
				If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumInactif) Then
					If result.RegleRemarquePrincipalNumInactif <> result.RegleRemarquePrincipalInactif Then
						remarqueIndexActif += 1
						remarqueIndexNumInactif = remarqueIndexActif
						result.RefRemPrincipalNumInactif = "R" & remarqueIndexActif
					Else
						remarqueIndexNumInactif = remarqueIndexPrincipalInactif
						result.RefRemPrincipalNumInactif = "R" & remarqueIndexNumInactif
					End If
				End If

				If Not .IsDBNull(78) Then result.RegleRemarqueSecondaireNumActif = EncodeString(.GetString(78))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireNumActif) Then
					' A numeric secondary remark is compared first with the numeric primary of its
					' phase; if that is empty, it is compared with the non-numeric secondary. If
					' both are empty, no label is assigned and the reference keeps its default. A
					' new number taken here is not stored in a local, since nothing later refers
					' back to it. The semi-active and inactive blocks below follow the same logic.
					If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumActif) Then
						If result.RegleRemarqueSecondaireNumActif <> result.RegleRemarquePrincipalNumActif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumActif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumActif = "R" & remarqueIndexNumActif
						End If
					ElseIf Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireActif) Then
						If result.RegleRemarqueSecondaireNumActif <> result.RegleRemarqueSecondaireActif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumActif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumActif = "R" & remarqueIndexSecondaireActif
						End If
					End If
				End If

				If Not .IsDBNull(79) Then result.RegleRemarqueSecondaireNumSemiActif = EncodeString(.GetString(79))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireNumSemiActif) Then
					If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumSemiActif) Then
						If result.RegleRemarqueSecondaireNumSemiActif <> result.RegleRemarquePrincipalNumSemiActif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumSemiActif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumSemiActif = "R" & remarqueIndexNumSemiActif
						End If
					ElseIf Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireSemiActif) Then
						If result.RegleRemarqueSecondaireNumSemiActif <> result.RegleRemarqueSecondaireSemiActif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumSemiActif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumSemiActif = "R" & remarqueIndexSecondaireSemiActif
						End If
					End If
				End If

				If Not .IsDBNull(80) Then result.RegleRemarqueSecondaireNumInactif = EncodeString(.GetString(80))
				If Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireNumInactif) Then
					If Not String.IsNullOrEmpty(result.RegleRemarquePrincipalNumInactif) Then
						If result.RegleRemarqueSecondaireNumInactif <> result.RegleRemarquePrincipalNumInactif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumInactif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumInactif = "R" & remarqueIndexNumInactif
						End If
					ElseIf Not String.IsNullOrEmpty(result.RegleRemarqueSecondaireInactif) Then
						If result.RegleRemarqueSecondaireNumInactif <> result.RegleRemarqueSecondaireInactif Then
							remarqueIndexActif += 1
							result.RefRemSecondaireNumInactif = "R" & remarqueIndexActif
						Else
							result.RefRemSecondaireNumInactif = "R" & remarqueIndexSecondaireInactif
						End If
					End If
				End If

				' The general remark receives no label; it is only copied.
				If Not .IsDBNull(81) Then result.RegleRemarqueGenerale = EncodeString(.GetString(81))
			End If


			' The calendar number is copied only when includeCalender is True.
			If includeCalender Then
				If Not .IsDBNull(44) Then result.RegleNumCalender = EncodeString(.GetString(44))
			End If

			' RegleId and IdConvention are read regardless of flags. IdConvention feeds the
			' classification lookup just below, so these reads must stay before it.
			If Not .IsDBNull(45) Then result.RegleId = .GetInt64(45)
			If Not .IsDBNull(46) Then result.IdConvention = .GetInt64(46)

			' The lookup needs both the rule code (column 0) and the convention (column 46); if
			' either is null, the classification fields stay Nothing.
			If Not .IsDBNull(0) And Not .IsDBNull(46) Then
				Dim carP As String = Nothing
				' processusActivite chooses the source of the classification code. True takes the
				' parents of the classification codes linked to the rule; False takes the codes
				' that RegleConservation.GetCodeClassListByRegle returns for "ByRegle". Both
				' helpers return Nothing when they find nothing, and otherwise
				' "remark$$$title$$$code", with " (++)" appended when more than one code matched.
				If processusActivite Then
					carP = Me.GetCodesClassificationListPrecedent(result.RegleCode, result.IdConvention)
				Else
					carP = Me.GetCodesClassificationListByRegle("ByRegle", result.RegleCode, result.IdConvention)
				End If

				If carP IsNot Nothing Then
                       Dim pos As Integer

					' Splits the packed string; InStr is 1-based while Remove is 0-based, hence
					' pos - 1 and pos + 2. Example: "Rem$$$Title$$$A-100 (++)" gives pos 4, so the
					' remark is "Rem" and the rest is "Title$$$A-100 (++)". The second InStr then
					' gives pos 6, producing title "Title" and code "A-100 (++)". The split
					' assumes neither remark nor title contains "$$$".
					pos = InStr(carP, "$$$", vbBinaryCompare)
					' An empty or Nothing remark makes the packed string start with "$$$". Only
					' the separator is stripped, and CodesClassificationRemarque is left
					' unchanged.
					If pos = 1 Then
						carP = carP.Remove(0, 3)
					Else
						result.CodesClassificationRemarque = carP.Remove(pos - 1, Len(carP) - pos + 1)
						carP = carP.Remove(0, pos + 2)
					End If

					pos = InStr(carP, "$$$", vbBinaryCompare)
					result.CodesClassificationTitre = carP.Remove(pos - 1, Len(carP) - pos + 1)
					result.CodesClassification = carP.Remove(0, pos + 2)

				End If
			End If

			' This runs after the split, so "Descripteur" and "RemarqueRegle" replace the
			' classification remark set above. "Remarque" and any unlisted value keep it.
			' "Descripteur" uses the rule descriptor, which is filled only when includeRemarks is
			' True. "RemarqueRegle" moves the rule remark into the classification remark and then
			' clears RegleRemarque.
			Dim strRemarque As String = Remarque

			Select Case strRemarque
				Case "Remarque"
				Case "Descripteur"
					result.CodesClassificationRemarque = result.RegleDescripteur
				Case "RemarqueRegle"
					result.CodesClassificationRemarque = result.RegleRemarque
					result.RegleRemarque = String.Empty
			End Select

			' Convention is written as "code - title" and is set only when both columns are
			' non-null.
			If Not .IsDBNull(47) And Not .IsDBNull(48) Then result.Convention = EncodeString(.GetString(47)) & " - " & EncodeString(.GetString(48))
			If Not .IsDBNull(49) Then result.RegleBanqueDonnee = EncodeString(.GetString(49))
			If Not .IsDBNull(50) Then result.RegleSystemeInfo = EncodeString(.GetString(50))
			If Not .IsDBNull(51) Then result.RegleNoAnnexe = EncodeString(.GetString(51))
			If Not .IsDBNull(52) Then result.RegleTypeDocument = EncodeString(.GetString(52))
			If Not .IsDBNull(53) Then result.RegleFLR = EncodeString(.GetString(53))

			If Not .IsDBNull(54) Then result.RegleRecueil = EncodeString(.GetString(54))
			If Not .IsDBNull(55) Then result.RegleNoRegleRecueil = EncodeString(.GetString(55))
			' Same rule as the essential flag: only the text "1" gives "oui".
			If Not .IsDBNull(56) AndAlso EncodeString(.GetString(56)) = "1" Then
				result.RegleIsConfidentiel = "oui"
			Else
				result.RegleIsConfidentiel = String.Empty
			End If

			' Collection title and collection IDs come from the last three columns of the rule
			' query.
			If Not .IsDBNull(82) Then result.TitreRecueil = EncodeString(.GetString(82))
			If Not .IsDBNull(83) Then result.IdRecueil = .GetInt64(83)
			If Not .IsDBNull(84) Then result.IdRegleRecueil = .GetInt64(84)

		End With

		' Runs only for printed forms, passing the rule ID, the caller's session and the entity's
		' PlanCode to CodeClassification.IsAssociateToClassificationPlan; its return value is not
		' used here.
		If IsPrintedForm Then
			CodeClassification.IsAssociateToClassificationPlan(result.RegleId, objSession, result.PlanCode)
		End If

		Return result

	End Function

	'Code Classification Precedent
	Private Function GetCodesClassificationListPrecedent(ByVal RegleCode As String, ByVal IdConvention As Long) As String
		' Finds the parent classification codes of every code linked to rules matching RegleCode
		' in the convention, and packs the first one into the "$$$" string that
		' CreateRulerFromDataReader splits. The match uses LIKE on lowered values, so it ignores
		' case, and any % or _ in the rule code acts as a wildcard.
		Dim result As New CodeClassificationList
		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing
		Dim listCodesClassification As New List(Of Long)
		Dim strListeCarP As String = Nothing


		cmd = New OracleCommand()
		cmd.CommandType = CommandType.Text
		cmd.Connection = Me.DataSourceConnection

		Me.Session.BindToTransaction(cmd)

		reader = Nothing

		' DISTINCT in the subquery removes duplicate parent IDs, and ORDER BY CODE makes result(0)
		' the code that sorts first.
		cmd.CommandText = "  SELECT ID, CODE, TITRE, REMARQUE FROM CODECLASSIFICATION " &
			  "WHERE ID in (  SELECT DISTINCT CODECLASSIFICATION.IDPARENT " &
                             "               FROM   REGLECONSERVATION, CODEREGLE, CODECLASSIFICATION " &
                             "               WHERE  REGLECONSERVATION.ID = CODEREGLE.IDREGLECONSERVATION AND " &
                             "                      CODEREGLE.IDCODECLASSIFICATION = CODECLASSIFICATION.ID  AND " &
                             "                      LOWER(REGLECONSERVATION.Code) like LOWER(:RegleCode)  AND " &
                             "                      REGLECONSERVATION.IDCONVENTION = :IdConvention AND " &
                             "                      REGLECONSERVATION.SPECIFIQUE = '0' ) " &
					  "ORDER BY CODECLASSIFICATION.CODE "

		OracleCommon.AddParamToCommand(cmd, "RegleCode", OracleDbType.Varchar2, RegleCode)
		OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int32, IdConvention)
		Try
			reader = cmd.ExecuteReader

			Do While (reader.Read())

				result.Add(Me.CreateCodeClassificationFromDataReader(reader))

			Loop

		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetCodesClassificationListPrecedent'", ex)
			' The original exception is logged above but is not attached to this DALException.
			Throw New DALException("An exception occured while trying to get Codes into table CODECLASSIFICATION in the Oracle data source.")
		Finally
			If Not reader Is Nothing AndAlso reader.IsClosed = False Then
				reader.Close()
				reader.Dispose()
			End If
			If Not cmd Is Nothing Then cmd.Dispose()
		End Try

		' No rows returns Nothing, which the caller treats as "no classification found"; two or
		' more rows add the " (++)" marker to the first code.
		If result.Count > 0 Then
			strListeCarP = result(0).Remarque & "$$$" & result(0).Titre & "$$$" & result(0).Code
			If result.Count > 1 Then strListeCarP += " (++)"
		End If

		Return strListeCarP
	End Function

	''' <summary>
	''' Packs the result the same way as GetCodesClassificationListPrecedent. The list comes from
	''' RegleConservation.GetCodeClassListByRegle, called on a session opened here that is separate
	''' from this object's Session.
	''' </summary>
	Private Function GetCodesClassificationListByRegle(ByVal TypeOfSearch As String, ByVal RegleCode As String, ByVal IdConvention As Long) As String
		Dim objSession As DALSession = Nothing
		Dim result As New CodeClassificationList
		Dim strListeCar As String = Nothing

		Try
			objSession = GEDEntite.DALFactory.OpenSession

			' TypeOfSearch and RegleCode are passed through unchanged; the packing below uses only
			' the first returned item.
			result = RegleConservation.GetCodeClassListByRegle(objSession, TypeOfSearch, RegleCode, IdConvention)

			If result.Count > 0 Then
				strListeCar = result(0).Remarque & "$$$" & result(0).Titre & "$$$" & result(0).Code
				If result.Count > 1 Then strListeCar += " (++)"
			End If

		Catch ex As Exception
			' On any exception, the method returns strListeCar as it stands, which is Nothing
			' unless the failure came after it was set. Nothing is logged or rethrown here.
			Return strListeCar
		Finally
			' Finally still runs after the early Return above, so the session opened here is
			' disposed on every path.
			If Not objSession Is Nothing Then objSession.Dispose()
		End Try

		Return strListeCar
	End Function

	' Use this function to populate a Plan Classification/Codes Classifications report.
	Private Function CreateClassificationFromDataReader(ByRef objReader As OracleDataReader, ByVal includeRemarks As Boolean) As PlanRulersReportEntity
		' Maps one SQLFETCHPLANCLASS row; remark and descriptor are read only when includeRemarks
		' is True.
		Dim result As New PlanRulersReportEntity

		With objReader
			'Columns 0 à 5
			If Not .IsDBNull(0) Then result.PlanCode = EncodeString(.GetString(0))
			' ID and parent ID are read with no DBNull check, so each selected code needs non-null
			' values in both. Otherwise GetInt64 throws, and the caller's catch turns that into a
			' DALException.
			result.IdCodeClassification = .GetInt64(1)
			result.IdCodeClassificationParent = .GetInt64(2)
			If Not .IsDBNull(3) Then result.PlanTitre = EncodeString(.GetString(3))

			If includeRemarks Then
				If Not .IsDBNull(4) Then result.PlanRemarque = EncodeString(.GetString(4))
				If Not .IsDBNull(5) Then result.PlanDescripteur = EncodeString(.GetString(5))
			End If

			'Column 6
			If Not .IsDBNull(6) Then result.Convention = EncodeString(.GetString(6))
		End With

		Return result
	End Function

	' Use this function to populate a Code Classification business entity.
	Private Function CreateCodeClassificationFromDataReader(ByRef objReader As OracleDataReader) As CodeClassification

		' Maps a row of ID, CODE, TITRE and REMARQUE as selected by
		' GetCodesClassificationListPrecedent. ID is read without a DBNull check, while the other
		' three keep their defaults when null.
		Dim result As New CodeClassification

		With objReader
			result.ID = .GetInt64(0)
			If Not .IsDBNull(1) Then result.Code = EncodeString(.GetString(1))
			If Not .IsDBNull(2) Then result.Titre = EncodeString(.GetString(2))
			If Not .IsDBNull(3) Then result.Remarque = EncodeString(.GetString(3))
		End With

		Return result

	End Function

End Class
