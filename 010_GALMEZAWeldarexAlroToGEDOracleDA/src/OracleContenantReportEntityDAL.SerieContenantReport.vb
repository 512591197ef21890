' Builds and runs an Oracle query that lists the containers of one convention, joined to their
' object, administrative unit, location and summary content, and then narrows the result in
' memory. GetSerieContenantReport appends optional SQL fragments and numbered bind parameters to a
' single command. It turns each row into an entity through CreateContenantFromDataReader. It then
' drops entities whose type of document or rules do not contain the requested text, and optionally
' sorts them by AutreRegle. GetMeta and GetMetas read the metadata values of one object by title;
' GetMetas gathers distinct values into lists held outside the method, so those lists grow across
' calls.
Imports System.Collections.Generic
Imports System.Data
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon

Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL
    Implements IContenantReportEntityDAL

    ''' <summary>
    ''' A text filter equal to "TOUS" is skipped. A range filter applies only when both of its ends
    ''' are set, and a date left at Nothing disables its range. RegleConservation is filtered in SQL
    ''' only when AutreRegle is "TOUS". Otherwise both rules, along with TypeDocument, are checked
    ''' on the loaded entities after the query. tri picks the ORDER BY, and the value 5 sorts in
    ''' memory instead.
    ''' </summary>
    Public Function GetSerieContenantReport(oSession As Commun.DAL.DALSession, idConvention As Long, deNoContenant As String,
        aNoContenant As String, deDescription As String, aDescription As String, deAdrConservation As String, aAdrConservation As String,
        RegleConservation As String, AutreRegle As String, TypeDocument As String, deDateOuverture As Date, aDateOuverture As Date,
        deDateDisposition As Date, aDateDisposition As Date, etat() As String, serieContenant() As String, disposition() As String,
        version As String, unitAdmList As List(Of Long), tri As Long) _
        As Commun.SortableBindingList(Of ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetSerieContenantReport
        Dim objRes = New Commun.SortableBindingList(Of ContenantReportEntity)
        Dim cmd As New OracleCommand
        Dim rd As OracleDataReader = Nothing
        Dim cntSeries As Integer
        Dim nombre As Integer
        Dim estvalide As Boolean
        Dim TypeDoc As String
        Dim autreRe As String
        Dim RegleCons As String
        Dim sCritere As Boolean
        Dim sql As StringBuilder

        ' Passed unchanged to CreateContenantFromDataReader for every row read.
        Dim _version As String = "S+"

        cmd.CommandType = CommandType.Text
        ' Uses the session's connection; CType throws if that connection is not an
        ' OracleConnection.
        cmd.Connection = CType(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect
        ' The base query keeps only non-deleted containers with TYPECONTENU 0. The summary object
        ' OBJET2 is reached through left joins, so a container without a summary still appears
        ' with null summary columns, and a container with several summaries yields one row per
        ' summary. A summary owning metadata T = 'CON' excludes its row.
        cmd.CommandText =
            "SELECT	CONVENTION.CODE, OBJET.ID, OBJET.IDPARENT, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, OBJET.IDCONVENTION, " &
            "       SYGID_CONTENANT.IDCONTENANT, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENANT.IDTYPEDECONTENANT, " &
            "       SYGID_CONTENANT.TYPECONTENU, SYGID_CONTENANT.STATUT, SYGID_CONTENANT.ETAT, " &
            "       SYGID_CONTENANT.IDSERIEDECONTENANTS, " &
            "       OBJET.IDUNITEADMINISTRATIVE, SYGID_CONTENANT.IDLOCALISATIONETENDUE, " &
            "       SYGID_CONTENANT.CAPACITE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
            "       SYGID_LOCALISATIONETENDUE.CODE, SYGID_CONTENANT.DISPOSITION, SYGID_CONTENANT.DISPOSITIONPREVUE, " &
            "       SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, SYGID_CONTENUSOMMAIRE.REGLE, SYGID_CONTENUSOMMAIRE.DATEOUVERTURE, " &
            "       SYGID_CONTENUSOMMAIRE.DATEFERMETURE, OBJET2.TITRE, REGLECONSERVATION.CODE, DELAISCONSERVATION.CODE, " &
            " DELAISCONSERVATION.DESCRIPTION, " &
            "       SYGID_SERIEDEDOSSIERS.CODE, SYGID_SERIEDEDOSSIERS.DESCRIPTION, SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION " &
            "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
            "       INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT " &
            "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
            "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE " &
            "       LEFT OUTER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT " &
            "       LEFT OUTER JOIN REGLECONSERVATION ON SYGID_CONTENUSOMMAIRE.REGLE = REGLECONSERVATION.ID " &
            "       LEFT OUTER JOIN SYGID_SERIEDEDOSSIERS ON SYGID_CONTENUSOMMAIRE.IDSERIEDEDOSSIERS = SYGID_SERIEDEDOSSIERS.IDSERIEDEDOSSIERS " &
            "       LEFT OUTER JOIN DELAISCONSERVATION ON SYGID_CONTENANT.DISPOSITION = DELAISCONSERVATION.ID " &
            "       LEFT OUTER JOIN OBJET OBJET2 ON OBJET2.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE " &
            "      	LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE " &
            "WHERE  OBJET.IDCONVENTION = :IdConvention AND " &
            "       TYPECONTENU = 0 AND OBJET.SUPPRIME <> 'O' AND (OBJET2.SUPPRIME IS NULL OR OBJET2.SUPPRIME <> 'O') AND " &
            "       NOT EXISTS(	SELECT	GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " &
            "                   FROM	GED_INSTANCEMETADONNEE " &
            "               	WHERE	GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE = OBJET2.ID AND " &
            "   						GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'CON') "
        ' Each later fragment binds its parameters right after appending its text, so parameters
        ' are added in the same order as their placeholders appear in the SQL.
        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        ' With only one bound given, the range is ignored rather than left open. UPPER on both
        ' sides makes BETWEEN case-insensitive, so "a10".."A20" matches "A15".
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText &=
                " and UPPER(SYGID_CONTENANT.NOCONTENANT) between UPPER(:deNoContenant) and UPPER(:aNoContenant) "
            AddParamToCommand(cmd, "deNoContenant", OracleDbType.Varchar2, deNoContenant)
            AddParamToCommand(cmd, "aNoContenant", OracleDbType.Varchar2, aNoContenant)
        End If

        If deDescription <> "TOUS" And aDescription <> "TOUS" Then
            cmd.CommandText &=
                " and UPPER(OBJET.DESCRIPTION) between UPPER(:deDescription) and UPPER(:aDescription) "
            AddParamToCommand(cmd, "deDescription", OracleDbType.Varchar2, deDescription)
            AddParamToCommand(cmd, "aDescription", OracleDbType.Varchar2, aDescription)
        End If

        If deAdrConservation <> "TOUS" And aAdrConservation <> "TOUS" Then
            cmd.CommandText &=
                " and UPPER(SYGID_LOCALISATIONETENDUE.CODE) between UPPER(:deAdrConservation) and UPPER(:aAdrConservation) "
            AddParamToCommand(cmd, "deAdrConservation", OracleDbType.Varchar2, deAdrConservation)
            AddParamToCommand(cmd, "aAdrConservation", OracleDbType.Varchar2, aAdrConservation)
        End If

        ' When AutreRegle is also set, this SQL test is left out because an entity may then
        ' qualify through either rule, which the in-memory pass below decides.
        If RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
            cmd.CommandText &= " and UPPER(REGLECONSERVATION.CODE) = UPPER(:RegleConservation) "
            AddParamToCommand(cmd, "RegleConservation", OracleDbType.Varchar2, RegleConservation)
        End If

        ' Comparing a Date with Nothing compares it with the default Date value, so an unset date
        ' turns the range off.
        If deDateOuverture <> Nothing And aDateOuverture <> Nothing Then
            cmd.CommandText &=
                " and SYGID_CONTENUSOMMAIRE.DATEOUVERTURE between :deDateOuverture and :aDateOuverture"
            AddParamToCommand(cmd, "deDateOuverture", OracleDbType.Date, deDateOuverture)
            ' One day is added to the upper bound so that rows carrying a time on the last day
            ' still fall inside the inclusive BETWEEN; midnight of the following day is included
            ' too.
            AddParamToCommand(cmd, "aDateOuverture", OracleDbType.Date, aDateOuverture.AddDays(1))
        End If

        If deDateDisposition <> Nothing And aDateDisposition <> Nothing Then
            cmd.CommandText &=
                " and SYGID_CONTENANT.DISPOSITIONPREVUE between :deDateDisposition and :aDateDisposition"
            AddParamToCommand(cmd, "deDateDisposition", OracleDbType.Date, deDateDisposition)
            AddParamToCommand(cmd, "aDateDisposition", OracleDbType.Date, aDateDisposition.AddDays(1))
        End If
        sCritere = False
        sql = New StringBuilder
        ' Each recognised label becomes its state code followed by a comma, so {"Inactif",
        ' "Détruit"} gives "in (0,3,". Unknown labels, empty entries and "Tous" add nothing.
        sql.Append(" AND SYGID_CONTENANT.ETAT in (")
        For Each sText As String In etat
            If sText <> "" And sText <> Nothing And sText <> "Tous" Then
                If sText = "Inactif" Then
                    sql.Append("0")
                ElseIf sText = "Semi-Actif" Then
                    sql.Append("1")
                ElseIf sText = "Détruit" Then
                    sql.Append("3")
                Else
                    Continue For
                End If
                sql.Append(",")
                sCritere = True
            End If
        Next
        ' sCritere stays False when no label was recognised, and the whole IN clause is then
        ' dropped. Otherwise the trailing comma is removed and the parenthesis closed.
        If sCritere = True Then
            sql.Remove(sql.Length - 1, 1)
            sql.Append(") ")
            cmd.CommandText &= sql.ToString()
        End If
        nombre = 0
        ' Selected series are OR-ed together. The first accepted value opens "AND (" when the
        ' array has more than one slot, and later ones add "OR". {"12","15"} yields "AND
        ' (IDSERIEDECONTENANTS = :seriecontenant1 OR IDSERIEDECONTENANTS = :seriecontenant2) ".
        ' The parentheses keep the OR from escaping the preceding AND conditions.
        For Each strSerieContenant As String In serieContenant
            If strSerieContenant <> "" And strSerieContenant <> Nothing And strSerieContenant <> "Tous" Then
                nombre = nombre + 1
                If nombre > 1 Then
                    cmd.CommandText &= " OR SYGID_CONTENANT.IDSERIEDECONTENANTS = :seriecontenant" & CStr(nombre)
                ElseIf UBound(serieContenant) > 0 Then
                    cmd.CommandText &= " AND (SYGID_CONTENANT.IDSERIEDECONTENANTS = :seriecontenant" & CStr(nombre)
                Else
                    cmd.CommandText &= " AND SYGID_CONTENANT.IDSERIEDECONTENANTS = :seriecontenant" & CStr(nombre)
                End If
                AddParamToCommand(cmd, "seriecontenant" & CStr(nombre), OracleDbType.Varchar2, strSerieContenant)
            End If
        Next
        If nombre > 0 And UBound(serieContenant) > 0 Then
            cmd.CommandText &= ") "
        End If

        nombre = 0
        ' Same OR-group construction as for the series, compared case-insensitively against the
        ' description of the disposition delay.
        For Each delaisdispo As String In disposition
            If delaisdispo <> "" And delaisdispo <> Nothing And delaisdispo <> "Tous" Then
                nombre = nombre + 1
                If nombre > 1 Then
                    cmd.CommandText &=
                        " OR UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & CStr(nombre) & ")"
                ElseIf UBound(disposition) > 0 Then
                    cmd.CommandText &=
                        " AND (UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & CStr(nombre) & ")"
                Else
                    cmd.CommandText &=
                        " AND UPPER(DELAISCONSERVATION.DESCRIPTION) = UPPER(:disposition" & CStr(nombre) & ")"
                End If
                AddParamToCommand(cmd, "disposition" & CStr(nombre), OracleDbType.Varchar2, delaisdispo)
            End If
        Next
        If nombre > 0 And UBound(disposition) > 0 Then
            cmd.CommandText &= ") "
        End If
        ' An empty list adds no unit restriction. Otherwise the returned fragment applies to the
        ' summary object's unit, not the container's.
        If unitAdmList.Count > 0 Then
            cmd.CommandText &= GetStringUnitAdmGrantRead(unitAdmList, "OBJET2.IDUNITEADMINISTRATIVE")
        End If

        ' ORDER BY must follow every WHERE fragment, so it is appended last. Case 5 and any value
        ' outside 1 to 8 add no ORDER BY; 5 is sorted on AutreRegle after the in-memory filtering.
        Select Case tri
            Case 1 : cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, OBJET2.TITRE "
            Case 2 : cmd.CommandText &= " ORDER BY OBJET.DESCRIPTION "
            Case 3 : cmd.CommandText &= " ORDER BY SYGID_LOCALISATIONETENDUE.CODE "
            Case 4 : cmd.CommandText &= " ORDER BY REGLECONSERVATION.CODE "
            Case 5
            Case 6 : cmd.CommandText &= " ORDER BY OBJET2.TITRE "
            Case 7 : cmd.CommandText &= " ORDER BY SYGID_CONTENUSOMMAIRE.DATEOUVERTURE "
            Case 8 : cmd.CommandText &= " ORDER BY SYGID_CONTENANT.DISPOSITIONPREVUE "
        End Select

        Try
            rd = cmd.ExecuteReader()
            While rd.Read()
                objRes.Add(CreateContenantFromDataReader(oSession, rd, _version, False))
            End While
        Catch ex As Exception
            ' The failure is logged, then rethrown as a DALException whose message ends with the
            ' original message and which keeps the original as its inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetSerieContenantReport'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetSerieContenantReport") & ex.Message, ex)
        Finally
            ' Runs on success and failure alike; the reader is closed before the command is
            ' disposed.
            If Not rd Is Nothing Then
                If Not rd.IsClosed Then
                    rd.Close()
                    rd.Dispose()
                End If
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        cntSeries = objRes.Count
        ' The condition inside Not reduces to AutreRegle = "TOUS" And TypeDocument = "TOUS",
        ' because the first group is true whatever RegleConservation holds. The pass therefore
        ' runs only when rows exist and AutreRegle or TypeDocument is set.
        If cntSeries > 0 And Not (((RegleConservation <> "TOUS" And AutreRegle = "TOUS") Or
                                   RegleConservation = "TOUS") And AutreRegle = "TOUS" And TypeDocument = "TOUS") Then
            nombre = 0
            ' nombre indexes objRes and cntSeries holds its current size. After a removal both are
            ' decremented, so the increment at the bottom returns to the same index, which now
            ' holds the next item. For example, removing index 2 of 5 leaves cntSeries at 4 and
            ' revisits index 2. estvalide set to True marks the current item as removed, so later
            ' tests skip it.
            Do
                estvalide = False

                RegleCons = objRes(nombre).RegleConservation
                autreRe = objRes(nombre).AutreRegle
                TypeDoc = objRes(nombre).TypeDocument

                ' String.Contains matches a case-sensitive substring, so a filter "AB" keeps
                ' "XABY" but not "xaby". An entity with an empty type is always dropped.
                If TypeDocument <> "TOUS" Then
                    If String.IsNullOrEmpty(TypeDoc) Then
                        objRes.RemoveAt(nombre)
                        estvalide = True
                        cntSeries = cntSeries - 1
                        nombre = nombre - 1
                    ElseIf Not TypeDoc.Contains(TypeDocument) Then
                        objRes.RemoveAt(nombre)
                        estvalide = True
                        cntSeries = cntSeries - 1
                        nombre = nombre - 1
                    End If
                End If

                If estvalide = False Then
                    If RegleConservation = "TOUS" And AutreRegle = "TOUS" Then
                    Else 'controle si deja tt vide ou non
                        ' When only AutreRegle is set, an entity is kept only if its own
                        ' AutreRegle contains that text.
                        If RegleConservation = "TOUS" And AutreRegle <> "TOUS" Then
                            If String.IsNullOrEmpty(autreRe) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            ElseIf Not autreRe.Contains(AutreRegle) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If
                        End If

                        ' When only RegleConservation is set, SQL already required a
                        ' case-insensitive equal code. This pass additionally requires the
                        ' entity's RegleConservation to contain the text.
                        If estvalide = False And RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
                            If String.IsNullOrEmpty(RegleCons) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            ElseIf Not RegleCons.Contains(RegleConservation) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If
                        End If

                        ' When both rules are set, the four checks together keep an entity whose
                        ' RegleConservation contains RegleConservation or whose AutreRegle
                        ' contains AutreRegle, and drop one whose rules are both empty. And and
                        ' AndAlso share one precedence and run left to right, so Contains is only
                        ' reached on non-empty values.
                        If estvalide = False And RegleConservation <> "TOUS" And AutreRegle <> "TOUS" Then
                            If String.IsNullOrEmpty(RegleCons) And String.IsNullOrEmpty(autreRe) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If
                            If estvalide = False And String.IsNullOrEmpty(autreRe) = True _
                               AndAlso Not RegleCons.Contains(RegleConservation) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If

                            If estvalide = False And String.IsNullOrEmpty(RegleCons) = True _
                               AndAlso Not autreRe.Contains(AutreRegle) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If

                            If estvalide = False _
                               And String.IsNullOrEmpty(RegleCons) = False And String.IsNullOrEmpty(autreRe) =
                               False _
                               AndAlso (Not RegleCons.Contains(RegleConservation) _
                               And Not autreRe.Contains(AutreRegle)) Then
                                objRes.RemoveAt(nombre)
                                estvalide = True
                                cntSeries = cntSeries - 1
                                nombre = nombre - 1
                            End If
                        End If
                    End If
                End If
                nombre = nombre + 1
            Loop While nombre < cntSeries
        End If

        ' Sorting happens after filtering, on the AutreRegle property by name.
        If tri = 5 Then
            objRes.SortList("AutreRegle", System.ComponentModel.ListSortDirection.Ascending)
        End If

        Return objRes
    End Function

    ''' <summary>
    ''' Returns VALEURE of a metadata row owned by id whose trimmed title matches MetaTitre ignoring
    ''' case. ExecuteScalar reads the first column of the first row only, so with several matches
    ''' which value is returned is not specified. When no row matches, Nothing comes back and the
    ''' result stays empty. A NULL value comes back as DBNull, whose ToString is also empty.
    ''' </summary>
    Private Function GetMeta(id As Long, MetaTitre As String) As String
        Dim cmd As New OracleCommand
        Dim objValue As Object = Nothing
        Dim res As String = String.Empty

        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect
        cmd.CommandText =
            "SELECT VALEURE FROM GED_INSTANCEMETADONNEE WHERE IDOBJETPROPRIETAIRE = :id AND UPPER(TRIM(TITRE)) = UPPER(:MetaTitre)"
        AddParamToCommand(cmd, "id", OracleDbType.Int64, id)
        AddParamToCommand(cmd, "MetaTitre", OracleDbType.Varchar2, MetaTitre)

        Try
            objValue = cmd.ExecuteScalar()
            If objValue IsNot Nothing Then res = objValue.ToString()

        Catch ex As Exception
            ' The DALException carries only a fixed message; the details are in the log entry
            ' written just before it.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMeta'", ex)
            Throw New Commun.DAL.DALException("An exception occured while trying to get MetaData into table GED_INSTANCEMATADONNEE in the MSSQL data source.")
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Reads every value of one metadata title for the object and appends each one not yet present
    ''' to lstTypeDocument or lstResponsable, chosen by MetaTitre. The lists and their counters live
    ''' outside this method, so repeated calls accumulate distinct values until a counter returns to
    ''' zero.
    ''' </summary>
    Private Sub GetMetas(id As Long, MetaTitre As String)
        Dim cmd As New OracleCommand
        Dim rd As OracleDataReader = Nothing
        Dim res As String = String.Empty

        ' A zero counter makes the list start again from lstVide before any value is appended.
        If cntLstTypeDocument = 0 Then lstTypeDocument = lstVide
        If cntLstResponsable = 0 Then lstResponsable = lstVide

        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect
        cmd.CommandText =
            "SELECT VALEURE FROM GED_INSTANCEMETADONNEE WHERE IDOBJETPROPRIETAIRE = :id AND  UPPER(TRIM(TITRE)) = UPPER(:MetaTitre)"
        AddParamToCommand(cmd, "id", OracleDbType.Int64, id)
        AddParamToCommand(cmd, "MetaTitre", OracleDbType.Varchar2, MetaTitre)

        Try
            rd = cmd.ExecuteReader()

            While rd.Read
                res = String.Empty
                If Not rd.IsDBNull(0) Then
                    ' A DBNull value is stored as an empty string.
                    res = Commun.DAL.BaseDAL.EncodeString(rd.GetString(0))
                End If

                ' Only these two titles store anything; rows read for any other title are
                ' discarded.
                Select Case MetaTitre
                    Case "TypeDocument"
                        If lstTypeDocument.Contains(res) Then
                        Else
                            ' ReDim Preserve grows the array by one slot per new value and keeps
                            ' the old items. With cntLstTypeDocument at 2, the array gets indices
                            ' 0 to 2, the value goes into slot 2, and the counter becomes 3.
                            ReDim Preserve lstTypeDocument(cntLstTypeDocument)
                            lstTypeDocument(cntLstTypeDocument) = res
                            cntLstTypeDocument += 1
                        End If
                    Case "Responsable"
                        If lstResponsable.Contains(res) Then
                        Else
                            ReDim Preserve lstResponsable(cntLstResponsable)
                            lstResponsable(cntLstResponsable) = res
                            cntLstResponsable += 1
                        End If
                End Select
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMetas'", ex)
            Throw New Commun.DAL.DALException("An exception occured while trying to get MetaData into table GED_INSTANCEMATADONNEE in the MSSQL data source.")
        Finally
            If Not rd Is Nothing Then
                If Not rd.IsClosed Then
                    rd.Close()
                    rd.Dispose()
                End If
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
End Class
