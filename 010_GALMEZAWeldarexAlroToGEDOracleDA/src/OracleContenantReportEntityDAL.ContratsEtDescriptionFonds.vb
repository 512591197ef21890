' Builds and runs three Oracle report queries for one convention, each returning a list of
' ContenantReportEntity. Each method starts from a base SQL text and binds the convention id. It
' then appends optional AND clauses for container status, text or date ranges, administrative
' units and sorting, and executes on the session's connection inside its current transaction. Each
' row is turned into an entity by a matching Create...FromDataReader helper, in reader order. A
' failure while executing or reading is logged and rethrown as DALException, and the command is
' disposed on both paths.
Imports System.Text
Imports System.ComponentModel
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entity


Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL
    Implements IContenantReportEntityDAL

#Region "StatistiquesArchiveFonds"

    ''' <summary>
    ''' Returns one entity per row of SQLFETCHCONTRATSAECHEANCE for the convention, narrowed by an
    ''' optional container-number range, an optional location-code range and a status list. A range
    ''' filter is added only when both of its bounds differ from the literal "TOUS", so "TOUS" at
    ''' either end drops that filter. No ORDER BY is appended here, so row order is whatever the
    ''' base query yields.
    ''' </summary>
    Public Function GetContratsAEcheance(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal statut() As String) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContratsAEcheance
        Dim list As New List(Of ContenantReportEntity)
        Dim cmd As New OracleCommand
        Dim dr As OracleDataReader = Nothing
        Dim addedResult As Boolean = False
        Dim strStatut As New System.Text.StringBuilder

        cmd.CommandType = CommandType.Text
        ' The connection and transaction come from Me.Session, not from the osession argument,
        ' which is only handed on to the row-mapping helper.
        cmd.Connection = CType(Me.Session.Connection, OracleConnection)
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHCONTRATSAECHEANCE
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        'Ajout des parametres a la commande
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

        ' UPPER on both sides makes the range case-insensitive, and BETWEEN keeps both ends:
        ' bounds "a10" and "A20" keep "A10", "A15" and "A20". Each placeholder is appended
        ' together with its parameter, so the collection order matches the text order. That
        ' matters because ODP.NET binds by position unless BindByName is set.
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

        ' The status clause is built in its own buffer and only joined to the query once at least
        ' one status has been accepted.
        strStatut.Append(" AND SYGID_CONTENANT.STATUT in (")
        'ajout d'un paramètre par statut coché

        For Each item As String In statut
            ' Entries that are empty, Nothing or "Tous" are skipped. In VB, comparing a String
            ' with Nothing treats Nothing as an empty string, so the first two tests accept the
            ' same values.
            If item <> "" And item <> Nothing And item <> "Tous" Then
                ' Status labels become numeric codes written straight into the SQL text, not
                ' bound. For {"Tous", "En transit", "En entrepôt"} the buffer becomes " AND
                ' SYGID_CONTENANT.STATUT in (2,0,".
                Select Case item
                    Case "En entrepôt"
                        strStatut.Append("0")
                    Case "En transit"
                        strStatut.Append("2")
                    Case "En entrepôt externe"
                        strStatut.Append("1")
                End Select

                strStatut.Append(",")
                addedResult = True
            End If
        Next

        ' If no entry was accepted (for example an array holding only "Tous"), no status condition
        ' is added and every status is returned.
        If addedResult Then
            ' Removes the trailing comma left by the loop and closes the list, turning "in (2,0,"
            ' into "in (2,0) ".
            strStatut.Remove(strStatut.Length - 1, 1)
            strStatut.Append(") ")
            cmd.CommandText += strStatut.ToString
        End If

        ' Only execution and reading are inside the Try. A null statut array fails earlier, in the
        ' For Each, and is not wrapped in DALException.
        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                list.Add(CreateContratsAEcheanceFromDataReader(osession, dr))
            End While
        Catch ex As Exception
            ' The error is logged here and then wrapped, so callers get a DALException whose
            ' message ends with the provider's text and whose inner exception is the original.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContratsAEcheance'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContratsAEcheance") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only while it is still open.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return list
    End Function

#End Region

#Region "StatistiquesMicrofilmage"

    ''' <summary>
    ''' Returns one entity per row of SQLFETCHCONTRATSAMICROFILMER for the convention, using the
    ''' same status labels and "TOUS" range rules as GetContratsAEcheance. Here the status clause is
    ''' appended before the range clauses, and a fixed sort order is added at the end.
    ''' </summary>
    Public Function GetContratsAMicrofilmer(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deAdr As String, ByVal aAdr As String, ByVal statut() As String) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContratsAMicrofilmer
        Dim list As New List(Of ContenantReportEntity)
        Dim cmd As New OracleCommand
        Dim dr As OracleDataReader = Nothing
        Dim addedResult As Boolean = False
        Dim strStatut As New System.Text.StringBuilder

        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Me.Session.Connection, OracleConnection)
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHCONTRATSAMICROFILMER
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        'Ajout des parametres a la commande
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)

        ' Status labels map to the same codes as in GetContratsAEcheance: "En entrepôt" 0, "En
        ' entrepôt externe" 1, "En transit" 2.
        strStatut.Append(" AND SYGID_CONTENANT.STATUT in (")
        'ajout d'un paramètre par statut coché
        For Each item As String In statut
            If item <> "" And item <> Nothing And item <> "Tous" Then
                Select Case item
                    Case "En entrepôt"
                        strStatut.Append("0")
                    Case "En transit"
                        strStatut.Append("2")
                    Case "En entrepôt externe"
                        strStatut.Append("1")
                End Select

                strStatut.Append(",")
                addedResult = True
            End If
        Next

        If addedResult Then
            strStatut.Remove(strStatut.Length - 1, 1)
            strStatut.Append(") ")
            cmd.CommandText += strStatut.ToString
        End If

        ' Both container-number bounds must differ from "TOUS" for the case-insensitive, inclusive
        ' range to apply.
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
            OracleCommon.AddParamToCommand(cmd, "deNoContenant", OracleDbType.Varchar2, deNoContenant)
            OracleCommon.AddParamToCommand(cmd, "aNoContenant", OracleDbType.Varchar2, aNoContenant)
        End If

        ' Location-code range, with the same rule of both bounds differing from "TOUS".
        If deAdr <> "TOUS" And aAdr <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_LOCALISATIONETENDUE.CODE) BETWEEN UPPER(:deAdr) AND UPPER(:aAdr) "
            OracleCommon.AddParamToCommand(cmd, "deAdr", OracleDbType.Varchar2, deAdr)
            OracleCommon.AddParamToCommand(cmd, "aAdr", OracleDbType.Varchar2, aAdr)
        End If

        strStatut.Append(" AND SYGID_CONTENANT.STATUT in (")
        'ajout d'un paramètre par statut coché

        For Each item As String In statut
            If item <> "" And item <> Nothing And item <> "Tous" Then
                Select Case item
                    Case "En entrepôt"
                        strStatut.Append("0")
                    Case "En transit"
                        strStatut.Append("2")
                    Case "En entrepôt externe"
                        strStatut.Append("1")
                End Select

                strStatut.Append(",")
                addedResult = True
            End If
        Next

        If addedResult Then
            strStatut.Remove(strStatut.Length - 1, 1)
            strStatut.Append(") ")
            cmd.CommandText += strStatut.ToString
        End If

        ' The ORDER BY is appended last so that it follows every WHERE condition. It sorts by
        ' container number, then location code, then CoteContrat as named in the base query.
        cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, SYGID_LOCALISATIONETENDUE.CODE, CoteContrat"

        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                list.Add(CreateContratsAMicrofilmerFromDataReader(osession, dr))
            End While
        Catch ex As Exception
            ' Same handling as the other methods: log, then rethrow as DALException with the
            ' original as inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContratsAMicrofilmer'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContratsAMicrofilmer") & ex.Message, ex)
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return list
    End Function

#End Region

#Region "RAPPORT DESCRIPTION DOCUMENT DOCUMENT"
    ''' <summary>
    ''' Returns one entity per row of SQLFETCHHITORYARCHIVE for the convention, with many optional
    ''' filters. These are a status list, ranges on container number and on several metadata values,
    ''' on OBJET1.TITRE, on opening and closing dates, and a restriction to administrative units.
    ''' Text ranges follow the "TOUS" rule of the other methods. Date ranges apply only when both
    ''' dates are set. typeTri chooses the sort.
    ''' </summary>
    Public Function GetDescriptionDocumentFonds(ByVal osession As DALSession, ByVal idconvention As Long, ByVal typeTri As Long, ByVal denocontenant As String, ByVal anocontenant As String, ByVal deCote As String, ByVal aCote As String, ByVal deDateOuverture As Date, ByVal aDateOuverture As Date, ByVal deDateFermeture As Date, ByVal aDateFermeture As Date, ByVal deTitreDateCollation As String, ByVal aTitreDateCollation As String, ByVal dePorteeContenu As String, ByVal aPorteeContenu As String, ByVal deNotes As String, ByVal aNotes As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String, ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal deDescripteur As String, ByVal aDescripteur As String, ByVal UnitAdmList As List(Of Long), ByVal statut() As String) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetDescriptionDocumentFonds
        Dim list As New List(Of ContenantReportEntity)
        Dim cmd As New OracleCommand
        Dim dr As OracleDataReader = Nothing
        Dim addedResult As Boolean = False
        Dim strStatut As New StringBuilder

        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Me.Session.Connection, OracleConnection)
        Me.Session.BindToTransaction(cmd)
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        cmd.CommandText = SQLFETCHHITORYARCHIVE

        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idconvention)


        ' Same label-to-code status clause as the other methods, appended before every range
        ' filter.
        strStatut.Append(" AND SYGID_CONTENANT.STATUT in (")
        'ajout d'un paramètre par statut coché
        For Each item As String In statut
            If item <> "" And item <> Nothing And item <> "Tous" Then
                Select Case item
                    Case "En entrepôt"
                        strStatut.Append("0")
                    Case "En transit"
                        strStatut.Append("2")
                    Case "En entrepôt externe"
                        strStatut.Append("1")
                End Select

                strStatut.Append(",")
                addedResult = True
            End If
        Next

        If addedResult Then
            strStatut.Remove(strStatut.Length - 1, 1)
            strStatut.Append(") ")
            cmd.CommandText += strStatut.ToString
        End If

        ' Restricts on the value held by metadata instance 1 (GED_INSTANCEMETADONNEE1),
        ' case-insensitive and inclusive at both ends.
        If deCote <> "TOUS" And aCote <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:deCote) AND UPPER(:aCote) "
            OracleCommon.AddParamToCommand(cmd, "deCote", OracleDbType.Varchar2, deCote)
            OracleCommon.AddParamToCommand(cmd, "aCote", OracleDbType.Varchar2, aCote)
        End If

        If denocontenant <> "TOUS" And anocontenant <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
            OracleCommon.AddParamToCommand(cmd, "deNoContenant", OracleDbType.Varchar2, denocontenant)
            OracleCommon.AddParamToCommand(cmd, "aNoContenant", OracleDbType.Varchar2, anocontenant)
        End If

        ' A Date compared with Nothing is compared with the default Date value, so each date range
        ' is applied only when both bounds have been given.
        If deDateOuverture <> Nothing And aDateOuverture <> Nothing Then
            cmd.CommandText &= " and sygid_contenusommaire.dateouverture >= :deDateOuverture and sygid_contenusommaire.dateouverture < :aDateOuverture "
            OracleCommon.AddParamToCommand(cmd, "deDateOuverture", OracleDbType.Date, deDateOuverture)
            ' The upper date is pushed forward one day because the comparison uses full
            ' timestamps. An upper bound at midnight of day D becomes midnight of D+1, so rows
            ' stamped at any hour on D still match. That bound is exclusive, so a row at
            ' exactly midnight of D+1 is left out.
            OracleCommon.AddParamToCommand(cmd, "aDateOuverture", OracleDbType.Date, aDateOuverture.AddDays(1))
        End If

        ' Closing-date range, built the same way as the opening-date range, with the same shifted
        ' exclusive upper bound.
        If deDateFermeture <> Nothing And aDateFermeture <> Nothing Then
            cmd.CommandText &= " and sygid_contenusommaire.datefermeture >= :deDateFermeture and sygid_contenusommaire.datefermeture < :aDateFermeture "
            OracleCommon.AddParamToCommand(cmd, "deDateFermeture", OracleDbType.Date, deDateFermeture)
            OracleCommon.AddParamToCommand(cmd, "aDateFermeture", OracleDbType.Date, aDateFermeture.AddDays(1))
        End If

        ' Title range on OBJET1.TITRE, with the usual rule that both bounds must differ from
        ' "TOUS".
        If deTitreDateCollation <> "TOUS" And aTitreDateCollation <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(OBJET1.TITRE) BETWEEN UPPER(:deTitreDateCollation) AND UPPER(:aTitreDateCollation) "
            OracleCommon.AddParamToCommand(cmd, "deTitreDateCollation", OracleDbType.Varchar2, deTitreDateCollation)
            OracleCommon.AddParamToCommand(cmd, "aTitreDateCollation", OracleDbType.Varchar2, aTitreDateCollation)
        End If

        ' The following blocks apply the same inclusive, case-insensitive range to metadata
        ' instances 2, 3, 5, 6 and 7 in turn. Each is skipped when either of its bounds is "TOUS".
        If dePorteeContenu <> "TOUS" And aPorteeContenu <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE2.VALEURE) BETWEEN UPPER(:dePorteeContenu) AND UPPER(:aPorteeContenu) "
            OracleCommon.AddParamToCommand(cmd, "dePorteeContenu", OracleDbType.Varchar2, dePorteeContenu)
            OracleCommon.AddParamToCommand(cmd, "aPorteeContenu", OracleDbType.Varchar2, aPorteeContenu)
        End If

        If deNotes <> "TOUS" And aNotes <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE3.VALEURE) BETWEEN UPPER(:deNotes) AND UPPER(:aNotes) "
            OracleCommon.AddParamToCommand(cmd, "deNotes", OracleDbType.Varchar2, deNotes)
            OracleCommon.AddParamToCommand(cmd, "aNotes", OracleDbType.Varchar2, aNotes)
        End If

        If deCodeSupport <> "TOUS" And aCodeSupport <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE5.VALEURE) BETWEEN UPPER(:deCodeSupport) AND UPPER(:aCodeSupport) "
            OracleCommon.AddParamToCommand(cmd, "deCodeSupport", OracleDbType.Varchar2, deCodeSupport)
            OracleCommon.AddParamToCommand(cmd, "aCodeSupport", OracleDbType.Varchar2, aCodeSupport)
        End If

        If deIdentificateur <> "TOUS" And aIdentificateur <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE6.VALEURE) BETWEEN UPPER(:deIdentificateur) AND UPPER(:aIdentificateur) "
            OracleCommon.AddParamToCommand(cmd, "deIdentificateur", OracleDbType.Varchar2, deIdentificateur)
            OracleCommon.AddParamToCommand(cmd, "aIdentificateur", OracleDbType.Varchar2, aIdentificateur)
        End If

        If deDescripteur <> "TOUS" And aDescripteur <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(GED_INSTANCEMETADONNEE7.VALEURE) BETWEEN UPPER(:deDescripteur) AND UPPER(:aDescripteur) "
            OracleCommon.AddParamToCommand(cmd, "deDescripteur", OracleDbType.Varchar2, deDescripteur)
            OracleCommon.AddParamToCommand(cmd, "aDescripteur", OracleDbType.Varchar2, aDescripteur)
        End If

        ' The text from GetStringUnitAdmGrantRead, built on OBJET1.IDUNITEADMINISTRATIVE, is
        ' appended only for a non-empty list; an empty list adds no unit restriction. A null list
        ' throws here, outside the Try.
        If UnitAdmList.Count > 0 Then
            cmd.CommandText &= Me.GetStringUnitAdmGrantRead(UnitAdmList, "OBJET1.IDUNITEADMINISTRATIVE")
        End If

        ' typeTri 1 sorts by administrative unit code, then by the metadata 1 value used by the
        ' Cote filter. typeTri 2 sorts by unit code, then by opening date. Any other value adds no
        ' ORDER BY, leaving row order unspecified.
        Select Case typeTri
            Case 1
                cmd.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE1.VALEURE "
            Case 2
                cmd.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, SYGID_CONTENUSOMMAIRE.DATEOUVERTURE "
        End Select


        ' Rows are mapped one at a time while reading. A failure partway through discards the
        ' partly filled list, because the exception is rethrown.
        Try
            dr = cmd.ExecuteReader
            While dr.Read()
                list.Add(CreateDescriptionDocumentFondsFromDataReader(osession, dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDescriptionDocumentFonds'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDescriptionDocumentFonds") & ex.Message, ex)
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        ' When no row matches, the result is an empty list rather than Nothing.
        Return list
    End Function
#End Region

End Class
