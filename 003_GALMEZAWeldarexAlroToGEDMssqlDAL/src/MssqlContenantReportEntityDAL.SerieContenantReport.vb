' Builds the container report for one convention. GetSerieContenantReport assembles a
' parameterised SQL query, adding a WHERE clause for each criterion not left at its "TOUS",
' "Tous", empty or Date.MinValue default. It turns each row into an entity through
' CreateContenantFromDataReader, then prunes the list in memory for the document-type and rule
' criteria that the query does not handle. Every command is bound to the session's connection and
' current transaction before it runs, and failures are logged and rethrown as DALException.
' GetMeta reads one metadata value for an object. GetMetas adds distinct TypeDocument or
' Responsable values to the class's shared arrays and counters, so successive calls add to the
' same arrays until a counter is back at zero.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IContenantReportEntityDAL


    ''' <summary>
    ''' Returns one entity per joined row, so a container with several summary contents yields
    ''' several entries. oSession is only forwarded to CreateContenantFromDataReader; the commands
    ''' use the Session member. Range criteria work in pairs: a pair is applied only when both ends
    ''' differ from "TOUS", or from Date.MinValue for dates, so setting one end alone filters
    ''' nothing.
    ''' </summary>
    Public Function GetSerieContenantReport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal deNoContenant As String, _
            ByVal aNoContenant As String, ByVal deDescription As String, ByVal aDescription As String, ByVal deAdrConservation As String, _
            ByVal aAdrConservation As String, ByVal RegleConservation As String, ByVal AutreRegle As String, ByVal TypeDocument As String, _
            ByVal deDateOuverture As Date, ByVal aDateOuverture As Date, ByVal deDateDisposition As Date, ByVal aDateDisposition As Date, _
            ByVal etat() As String, ByVal serieContenant() As String, _
            ByVal disposition() As String, ByVal version As String, ByVal unitAdmList As List(Of Long), ByVal tri As Long _
            ) As SortableBindingList(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetSerieContenantReport
        Dim oContenantEntityList As New SortableBindingList(Of ContenantReportEntity)
        Dim cmd As New SqlCommand()
        Dim datareader As SqlDataReader = Nothing
        Dim i As Integer

        ' A mettre à jour si nécessaire en cas d'ajout de versions d'élements de contenant
        Dim maxVersion As String = "S+"

        cmd.CommandType = CommandType.Text
        cmd.Connection = Session.Connection
        cmd.CommandTimeout = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.CommandTimeOutSelect

        Session.BindToTransaction(cmd)
        ' The summary content object is joined as OBJET2 through SYGID_CONTENUSOMMAIRE with outer
        ' joins, so containers without summary content still come back with nulls in those
        ' columns, and the deleted-flag test on OBJET2 accepts NULL for that reason. NOT EXISTS
        ' drops rows whose summary object carries a metadata entry titled 'T' with value 'CON'.
        ' The text ends open, so each filter below starts with its own AND.
        cmd.CommandText = "SELECT	CONVENTION.CODE, OBJET.ID, OBJET.IDPARENT, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, OBJET.IDCONVENTION, " & _
                   "       SYGID_CONTENANT.IDCONTENANT, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENANT.IDTYPEDECONTENANT, " & _
                   "       SYGID_CONTENANT.TYPECONTENU, SYGID_CONTENANT.STATUT, SYGID_CONTENANT.ETAT, " & _
                   "       SYGID_CONTENANT.IDSERIEDECONTENANTS, " & _
                   "       OBJET.IDUNITEADMINISTRATIVE, SYGID_CONTENANT.IDLOCALISATIONETENDUE, " & _
                   "       SYGID_CONTENANT.CAPACITE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
                   "       SYGID_LOCALISATIONETENDUE.CODE, SYGID_CONTENANT.DISPOSITION, SYGID_CONTENANT.DISPOSITIONPREVUE, " & _
                   "       SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, SYGID_CONTENUSOMMAIRE.REGLE, SYGID_CONTENUSOMMAIRE.DATEOUVERTURE, " & _
                   "       SYGID_CONTENUSOMMAIRE.DATEFERMETURE, OBJET2.TITRE, REGLECONSERVATION.CODE, DELAISCONSERVATION.CODE, DELAISCONSERVATION.DESCRIPTION, " & _
                   "       SYGID_SERIEDEDOSSIERS.CODE, SYGID_SERIEDEDOSSIERS.DESCRIPTION, SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION " & _
                   "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
                   "       INNER JOIN SYGID_CONTENANT ON OBJET.ID = SYGID_CONTENANT.IDCONTENANT " & _
                   "       INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " & _
                   "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE " & _
                   "       LEFT OUTER JOIN SYGID_CONTENUSOMMAIRE ON SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT " & _
                   "       LEFT OUTER JOIN REGLECONSERVATION ON SYGID_CONTENUSOMMAIRE.REGLE = REGLECONSERVATION.ID " & _
                   "       LEFT OUTER JOIN SYGID_SERIEDEDOSSIERS ON SYGID_CONTENUSOMMAIRE.IDSERIEDEDOSSIERS = SYGID_SERIEDEDOSSIERS.IDSERIEDEDOSSIERS " & _
                   "       LEFT OUTER JOIN DELAISCONSERVATION ON SYGID_CONTENANT.DISPOSITION = DELAISCONSERVATION.ID " & _
                   "       LEFT OUTER JOIN OBJET AS OBJET2 ON OBJET2.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE " & _
                   "      	LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE AS SYGID_UNITEADMINISTRATIVE2 ON OBJET2.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE " & _
                   "WHERE  OBJET.IDCONVENTION = @IdConvention AND " & _
                   "       TYPECONTENU = 0 AND OBJET.SUPPRIME <> 'O' AND (OBJET2.SUPPRIME IS NULL OR OBJET2.SUPPRIME <> 'O') AND " & _
                   "       NOT EXISTS(	SELECT	GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE" & _
                   "                    FROM	GED_INSTANCEMETADONNEE" & _
                   "                	WHERE	GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE = OBJET2.ID AND " & _
                   "   						GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'CON') "


        ' The convention id is always bound; every filter after this one is optional and appended
        ' with a leading connector.
        AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)


        ' BETWEEN on strings follows the database collation and includes both ends, so bounds "A"
        ' and "C" include "B12" but exclude "C5", which sorts after "C".
        If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
            cmd.CommandText &= " and SYGID_CONTENANT.NOCONTENANT between @deNoContenant and @aNoContenant "
            AddParamToCommand(cmd, "deNoContenant", SqlDbType.VarChar, deNoContenant)
            AddParamToCommand(cmd, "aNoContenant", SqlDbType.VarChar, aNoContenant)
        End If

        If deDescription <> "TOUS" And aDescription <> "TOUS" Then
            cmd.CommandText &= " and OBJET.DESCRIPTION between @deDescription and @aDescription "
            AddParamToCommand(cmd, "deDescription", SqlDbType.VarChar, deDescription)
            AddParamToCommand(cmd, "aDescription", SqlDbType.VarChar, aDescription)
        End If

        If deAdrConservation <> "TOUS" And aAdrConservation <> "TOUS" Then
            cmd.CommandText &= " and SYGID_LOCALISATIONETENDUE.CODE between @deAdrConservation and @aAdrConservation "
            AddParamToCommand(cmd, "deAdrConservation", SqlDbType.VarChar, deAdrConservation)
            AddParamToCommand(cmd, "aAdrConservation", SqlDbType.VarChar, aAdrConservation)
        End If

        ' The conservation rule goes into SQL as an exact code match only when no other rule is
        ' requested; when AutreRegle is also set, both rules are handled by the in-memory pass
        ' after reading, where a match on either rule keeps the entity.
        If RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
            cmd.CommandText &= " and REGLECONSERVATION.CODE = @RegleConservation "
            AddParamToCommand(cmd, "RegleConservation", SqlDbType.VarChar, RegleConservation)
        End If

        ' The upper date is sent one day later, so rows stamped at any time during the last chosen
        ' day fall inside BETWEEN; an end day D is sent as midnight of D+1.
        If deDateOuverture <> Date.MinValue And aDateOuverture <> Date.MinValue Then
            cmd.CommandText &= " and SYGID_CONTENUSOMMAIRE.DATEOUVERTURE between @deDateOuverture and @aDateOuverture"
            AddParamToCommand(cmd, "deDateOuverture", SqlDbType.DateTime, deDateOuverture)
            AddParamToCommand(cmd, "aDateOuverture", SqlDbType.DateTime, aDateOuverture.AddDays(1))
        End If


        ' Uses the same one-day widening of the upper bound, applied to the planned disposition
        ' date.
        If deDateDisposition <> Date.MinValue And aDateDisposition <> Date.MinValue Then
            cmd.CommandText &= " and SYGID_CONTENANT.DISPOSITIONPREVUE between @deDateDisposition and @aDateDisposition"
            AddParamToCommand(cmd, "deDateDisposition", SqlDbType.DateTime, deDateDisposition)
            AddParamToCommand(cmd, "aDateDisposition", SqlDbType.DateTime, aDateDisposition.AddDays(1))
        End If

        ' Gestion de la sélection multiple Etat
        Dim latPresentEtat As Boolean = False
        Dim lstrequetteEtat As New System.Text.StringBuilder()

        lstrequetteEtat.Append(" AND SYGID_CONTENANT.ETAT in (")

        ' Labels are mapped to numeric ETAT codes. A label outside the three known ones reaches
        ' Continue For, which skips both the comma and the flag, so it adds nothing; the clause is
        ' emitted only when at least one code was written. Example: {"Inactif", "Tous", "Détruit"}
        ' gives " AND SYGID_CONTENANT.ETAT in (0,3) ".
        For Each strEtat As String In etat
            If (strEtat <> "" And strEtat <> Nothing And strEtat <> "Tous") Then
                Select Case strEtat
                    Case "Inactif"
                        lstrequetteEtat.Append("0")
                    Case "Semi-Actif"
                        lstrequetteEtat.Append("1")
                    Case "Détruit"
                        lstrequetteEtat.Append("3")
                    Case Else
                        Continue For
                End Select
                lstrequetteEtat.Append(",")
                latPresentEtat = True
            End If
        Next

        If latPresentEtat = True Then
            ' After the last written code the final character is always the trailing comma, so
            ' removing it before closing gives a valid IN list.
            lstrequetteEtat.Remove(lstrequetteEtat.Length - 1, 1)
            lstrequetteEtat.Append(") ")
            cmd.CommandText &= lstrequetteEtat.ToString
        End If

        'Gestion de la multiSélection des séries de contenants
        i = 0
        ' Each accepted series gets its own numbered parameter; the first one opens the AND clause
        ' and later ones are joined with OR. Whether parentheses are opened depends on the array's
        ' upper bound, not on how many entries are accepted. Example: {"12", "15"} gives " AND
        ' (SYGID_CONTENANT.IDSERIEDECONTENANTS = @seriecontenant1 OR
        ' SYGID_CONTENANT.IDSERIEDECONTENANTS = @seriecontenant2) ", while a one-element array
        ' gives the bare comparison.
        For Each serie As String In serieContenant
            If (serie <> "" And serie <> Nothing And serie <> "Tous") Then
                i += 1
                If i > 1 Then
                    cmd.CommandText &= " OR SYGID_CONTENANT.IDSERIEDECONTENANTS = @seriecontenant" & i
                Else
                    If UBound(serieContenant) > 0 Then
                        cmd.CommandText &= " AND (SYGID_CONTENANT.IDSERIEDECONTENANTS = @seriecontenant" & i
                    Else
                        cmd.CommandText &= " AND SYGID_CONTENANT.IDSERIEDECONTENANTS = @seriecontenant" & i
                    End If
                End If
                AddParamToCommand(cmd, "seriecontenant" & i, SqlDbType.VarChar, serie)
            End If
        Next
        ' Closes the group opened for the first accepted series, using the same upper-bound test
        ' that chose the opening parenthesis.
        If i > 0 And UBound(serieContenant) > 0 Then
            cmd.CommandText &= ") "
        End If

        ' The counter is reset so disposition parameters are numbered from 1 on their own; the
        ' different prefix keeps their names distinct from the series parameters.
        i = 0

        ' Dispositions use the same AND/OR grouping, matched on DELAISCONSERVATION.DESCRIPTION.
        ' That table is outer-joined, so rows without a disposition drop out as soon as any
        ' description is chosen, because comparing NULL is never true.
        For Each disp As String In disposition
            If (disp <> "" And disp <> Nothing And disp <> "Tous") Then
                i += 1
                If i > 1 Then
                    cmd.CommandText &= " OR DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                Else
                    If UBound(disposition) > 0 Then
                        cmd.CommandText &= " AND (DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                    Else
                        cmd.CommandText &= " AND DELAISCONSERVATION.DESCRIPTION = @disposition" & i
                    End If
                End If
                AddParamToCommand(cmd, "disposition" & i, SqlDbType.VarChar, disp)
            End If
        Next
        If i > 0 And UBound(disposition) > 0 Then
            cmd.CommandText &= ") "
        End If
        ' ajouter unitAdmList à la requête
        If unitAdmList.Count > 0 Then
            ' The ids are Long, so they are written into the IN list as digits instead of being
            ' bound as parameters. Rows with no summary content, where OBJET2 is null, are kept
            ' regardless. Example: ids 4 and 9 give " AND (OBJET2.IDUNITEADMINISTRATIVE IS NULL OR
            ' OBJET2.IDUNITEADMINISTRATIVE IN (4,9)) ".
            Dim reqAdmUnite As New System.Text.StringBuilder()
            reqAdmUnite.Append(" AND (OBJET2.IDUNITEADMINISTRATIVE IS NULL OR OBJET2.IDUNITEADMINISTRATIVE IN (")
            For Each admUnite As Long In unitAdmList
                reqAdmUnite.Append(admUnite.ToString + ",")
            Next
            reqAdmUnite.Remove(reqAdmUnite.Length - 1, 1)
            reqAdmUnite.Append(")) ")
            cmd.CommandText &= reqAdmUnite.ToString
        End If

        ' Sort codes 1 to 4 and 6 to 8 become ORDER BY clauses. Code 5 is sorted in memory after
        ' pruning, and any other value leaves the row order to the server.
        Select Case tri
            Case 1
                cmd.CommandText &= " ORDER BY SYGID_CONTENANT.NOCONTENANT, OBJET2.TITRE "
            Case 2
                cmd.CommandText &= " ORDER BY OBJET.DESCRIPTION "
            Case 3
                cmd.CommandText &= " ORDER BY SYGID_LOCALISATIONETENDUE.CODE "
            Case 4
                cmd.CommandText &= " ORDER BY REGLECONSERVATION.CODE "
            Case 6
                cmd.CommandText &= " ORDER BY OBJET2.TITRE "
            Case 7
                cmd.CommandText &= " ORDER BY SYGID_CONTENUSOMMAIRE.DATEOUVERTURE "
            Case 8
                cmd.CommandText &= " ORDER BY SYGID_CONTENANT.DISPOSITIONPREVUE "

        End Select

        Try
            datareader = cmd.ExecuteReader()

            ' Each row becomes an entity through CreateContenantFromDataReader, which receives the
            ' session, the maxVersion marker and False exactly as passed here.
            While datareader.Read
                oContenantEntityList.Add(Me.CreateContenantFromDataReader(oSession, datareader, maxVersion, False))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetSerieContenantReport'", ex)
            ' The new message combines ERRORMESSAGE, formatted with the method name, with the
            ' original message, and the original exception is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetSerieContenantReport") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only if it is still open, and the command is
            ' disposed in every case. Disposing a command does not close its connection, so the
            ' session's connection stays usable for later calls.
            If Not (datareader Is Nothing) Then
                If Not datareader.IsClosed Then
                    datareader.Close()
                    datareader.Dispose()
                End If
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        ' nombre mirrors the list count while the pruning loop below removes items in place.
        Dim nombre As Integer = oContenantEntityList.Count

        ' The condition reduces to AutreRegle and TypeDocument both being "TOUS". The in-memory
        ' pass therefore runs only when the list is non-empty and at least one of those two is
        ' set, because those criteria are matched with Contains against entity properties instead
        ' of in SQL.
        If nombre > 0 And Not (((RegleConservation <> "TOUS" And AutreRegle = "TOUS") Or RegleConservation = "TOUS") _
            And AutreRegle = "TOUS" And TypeDocument = "TOUS") Then
            'on traite TypeDocument, autres réglès et réglès de conservation ici
            Dim J As Integer = 0
            Dim NoRemove As Boolean
            Dim RC As String
            Dim AR As String
            Dim TD As String
            ' After every RemoveAt, J is decremented and nombre reduced, so the J += 1 at the
            ' bottom revisits the same index, which now holds the next entity. The loop ends when
            ' J reaches the shrinking count; the body can run first without a check because nombre
            ' is above zero on entry.
            Do
                NoRemove = False
                RC = oContenantEntityList.Item(J).RegleConservation
                AR = oContenantEntityList.Item(J).AutreRegle
                TD = oContenantEntityList.Item(J).TypeDocument
                ' gestion des contenants sans objet actif
                If TypeDocument <> "TOUS" Then
                    ' Document type is tested as a substring of the entity's TypeDocument, and an
                    ' empty value is removed. NoRemove then keeps the rule checks away from the
                    ' index just vacated. Example: criterion "Fact" keeps "Factures;Devis" and
                    ' removes "Devis".
                    If String.IsNullOrEmpty(TD) Then
                        oContenantEntityList.RemoveAt(J)
                        NoRemove = True
                        nombre -= 1
                        J -= 1
                    ElseIf Not TD.Contains(TypeDocument) Then
                        oContenantEntityList.RemoveAt(J)
                        NoRemove = True
                        nombre -= 1
                        J -= 1
                    End If
                End If
                ' When both rule criteria are "TOUS", the document-type test above is the only
                ' filter.
                If Not NoRemove Then
                    ' cas où on ne filtre que sur les types de documents
                    If RegleConservation = "TOUS" And AutreRegle = "TOUS" Then
                    Else
                        ' cas où on filtre sur des règles autres que les règles de conservation
                        If RegleConservation = "TOUS" And AutreRegle <> "TOUS" Then
                            ' When only another rule is requested, the entity stays only if its
                            ' AutreRegle text contains the requested value.
                            If String.IsNullOrEmpty(AR) Then
                                oContenantEntityList.RemoveAt(J)
                                NoRemove = True
                                nombre -= 1
                                J -= 1
                            ElseIf Not AR.Contains(AutreRegle) Then
                                oContenantEntityList.RemoveAt(J)
                                NoRemove = True
                                nombre -= 1
                                J -= 1
                            End If
                        End If
                        ' cas où on filtre sur les règles de conservation
                        If Not NoRemove And RegleConservation <> "TOUS" And AutreRegle = "TOUS" Then
                            ' When only the conservation rule is requested, SQL has already
                            ' matched the code exactly, and this pass also requires the entity's
                            ' RegleConservation text to contain it.
                            If String.IsNullOrEmpty(RC) Then
                                oContenantEntityList.RemoveAt(J)
                                NoRemove = True
                                nombre -= 1
                                J -= 1
                            ElseIf Not RC.Contains(RegleConservation) Then
                                oContenantEntityList.RemoveAt(J)
                                NoRemove = True
                                nombre -= 1
                                J -= 1
                            End If
                        End If
                        ' cas où on filtre sur des règles d'un autre type que les 2 listées au dessus
                        If Not NoRemove And RegleConservation <> "TOUS" And AutreRegle <> "TOUS" Then
                            ' When both rules are requested, the entity stays if at least one
                            ' non-empty rule contains its requested value. Example: RC "R1" with
                            ' AR empty and criteria "R1" and "X" stays; RC "R2" with AR "Y" is
                            ' removed because neither matches.
                            If String.IsNullOrEmpty(RC) And String.IsNullOrEmpty(AR) Then
                                oContenantEntityList.RemoveAt(J)
                                NoRemove = True
                                nombre -= 1
                                J -= 1
                            End If
                            If Not NoRemove And String.IsNullOrEmpty(AR) Then
                                ' RC is non-empty here because the case where both are empty has
                                ' already been removed, so Contains never sees Nothing.
                                If Not RC.Contains(RegleConservation) Then
                                    oContenantEntityList.RemoveAt(J)
                                    NoRemove = True
                                    nombre -= 1
                                    J -= 1
                                End If
                            End If
                            If Not NoRemove And String.IsNullOrEmpty(RC) Then
                                ' AR is non-empty here for the same reason, since the case where
                                ' both are empty was handled first.
                                If Not AR.Contains(AutreRegle) Then
                                    oContenantEntityList.RemoveAt(J)
                                    NoRemove = True
                                    nombre -= 1
                                    J -= 1
                                End If
                            End If
                            If Not NoRemove And Not String.IsNullOrEmpty(RC) And Not String.IsNullOrEmpty(AR) Then
                                If Not RC.Contains(RegleConservation) And Not AR.Contains(AutreRegle) Then
                                    oContenantEntityList.RemoveAt(J)
                                    NoRemove = True
                                    nombre -= 1
                                    J -= 1
                                End If
                            End If
                        End If
                    End If
                End If
                ' Advances to the next index, or back to the same index after a removal, because
                ' of the earlier decrement.
                J += 1
            Loop While J < nombre
        End If


        If tri = 5 Then
            ' Code 5 added no ORDER BY, so the pruned list is sorted here on the AutreRegle
            ' property.
            oContenantEntityList.SortList("AutreRegle", 0)
        End If

        Return (oContenantEntityList)

    End Function

    ''' <summary>
    ''' Returns VALEURE from the first matching metadata row, with the title compared
    ''' case-insensitively through UPPER on both sides. No row gives the empty string, and a
    ''' database NULL also ends up empty because DBNull converts to an empty string. Errors are
    ''' logged, and the thrown DALException carries only a fixed message, so the original exception
    ''' reaches only the log.
    ''' </summary>
    Private Function GetMeta(ByVal id As Long, ByVal MetaTitre As String) As String

        Dim objCommand As New SqlCommand
        Dim objResultat
        Dim strLib As String = String.Empty

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        objCommand.CommandTimeout = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.CommandTimeOutSelect

        Session.BindToTransaction(objCommand)
        objCommand.CommandText = "SELECT VALEURE FROM GED_INSTANCEMETADONNEE WHERE IDOBJETPROPRIETAIRE = @id AND UPPER(TITRE) = UPPER(@MetaTitre)"
        AddParamToCommand(objCommand, "id", SqlDbType.BigInt, id)
        AddParamToCommand(objCommand, "MetaTitre", SqlDbType.VarChar, MetaTitre)
        Try
            objResultat = objCommand.ExecuteScalar
            If objResultat IsNot Nothing Then
                strLib = objResultat.ToString
            End If
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMeta'", ex)

            Throw New DALException("An exception occured while trying to get MetaData into table GED_INSTANCEMATADONNEE in the MSSQL data source.")
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return strLib

    End Function

    ''' <summary>
    ''' Reads every matching VALEURE for the object and appends each new distinct value, after
    ''' BaseDAL.EncodeString, to lstTypeDocument or lstResponsable depending on MetaTitre. The
    ''' counters cntLstTypeDocument and cntLstResponsable hold the next free slot and persist
    ''' between calls, so values from several ids accumulate in the same array.
    ''' </summary>
    Private Sub GetMetas(ByVal id As Long, ByVal MetaTitre As String)

        Dim objCommand As New SqlCommand
        Dim dataReader As SqlDataReader = Nothing
        Dim strLib As String = String.Empty

        ' A counter at zero means its list is started over from lstVide, and the counter then
        ' stays the only record of how many slots are filled.
        If cntLstTypeDocument = 0 Then
            lstTypeDocument = lstVide
        End If
        If cntLstResponsable = 0 Then
            lstResponsable = lstVide
        End If

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        objCommand.CommandTimeout = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.CommandTimeOutSelect

        Session.BindToTransaction(objCommand)
        objCommand.CommandText = "SELECT VALEURE FROM GED_INSTANCEMETADONNEE WHERE IDOBJETPROPRIETAIRE = @id AND UPPER(TITRE) = UPPER(@MetaTitre)"
        AddParamToCommand(objCommand, "id", SqlDbType.BigInt, id)
        AddParamToCommand(objCommand, "MetaTitre", SqlDbType.VarChar, MetaTitre)
        Try
            dataReader = objCommand.ExecuteReader()
            While dataReader.Read
                strLib = String.Empty
                If Not dataReader.IsDBNull(0) Then
                    ' A NULL becomes an empty string and is stored once like any other value.
                    strLib = BaseDAL.EncodeString(dataReader.GetString(0))
                End If
                ' Only the exact spellings "TypeDocument" and "Responsable" store values, even
                ' though the SQL match ignores case; any other title reads rows but keeps nothing.
                Select Case MetaTitre
                    Case "TypeDocument"
                        If Not lstTypeDocument.Contains(strLib) Then
                            ' The Contains test runs before ReDim Preserve, so each distinct value
                            ' grows the array by exactly one slot. Example: with
                            ' cntLstTypeDocument at 2 and a new value, the array is resized to
                            ' indices 0 to 2, the value goes into slot 2, and the counter becomes
                            ' 3.
                            ReDim Preserve lstTypeDocument(cntLstTypeDocument)
                            lstTypeDocument(cntLstTypeDocument) = strLib
                            cntLstTypeDocument += 1
                        End If
                    Case "Responsable"
                        If Not lstResponsable.Contains(strLib) Then
                            ReDim Preserve lstResponsable(cntLstResponsable)
                            lstResponsable(cntLstResponsable) = strLib
                            cntLstResponsable += 1
                        End If
                End Select
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetMetas'", ex)

            Throw New DALException("An exception occured while trying to get MetaData into table GED_INSTANCEMATADONNEE in the MSSQL data source.")
        Finally
            ' As in GetSerieContenantReport, the reader is closed and disposed only while still
            ' open, and the command is disposed in every case.
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

End Class
