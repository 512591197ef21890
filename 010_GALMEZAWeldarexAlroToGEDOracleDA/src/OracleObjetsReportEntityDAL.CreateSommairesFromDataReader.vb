' Maps rows from an Oracle data reader into ObjetsReportEntity instances for correspondence
' summary reports, with one function per query shape, each reading columns by fixed ordinal, so
' every ordinal must match the SELECT order of its query. The detailed summary builder looks up
' the follow-up and parent tasks through Task.GetTaskSimple and returns Nothing when either has
' status Nothing_ or Completed, or when column 44 marks the row as hidden, so callers must skip
' Nothing results. The two table builders never return Nothing; they let later date columns
' override earlier ones and compose SyGID_SC from the task id. The EVDAVEL variant also builds the
' author and organisation text from task assignees and a user lookup. All three take the displayed
' task number from a raw number column for rows without a parent task, and from the rank
' otherwise.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Addin.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Machine


Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements IObjetsReportEntityDAL

#Region "GetSommaireCorrespodanceReport"

    '''<summary>
    ''' Créer une nouvelle instance de l'objet ObjetsReportEntity à partir des données contenues dans 
    ''' l'objet de type OracleDataReader passé en paramètre.
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks>Méthode introduite dans la version 1.15.5.0</remarks>
    Private Function CreateSommaireCorrespondanceFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity

        ' The entity is filled step by step and may still be thrown away, either by an early
        ' Return Nothing or by the hidden-row check at the end.
        Dim objNew As New ObjetsReportEntity
        ' Holds column 43 until IdTacheParent is known, then decides TaskNumber; it stays 0 when
        ' the column is null.
        Dim numTache As Int64 = 0

        With objReader

            'No convention
            objNew.OSession = oSession

            ' Every read is guarded by IsDBNull because the typed Get methods cannot read a
            ' database null; a null column leaves the property at its default.
            If Not .IsDBNull(0) Then
                objNew.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objNew.IdTacheSuivi = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                objNew.TitreSuivi = BaseDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objNew.DescriptionSuivi = BaseDAL.EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objNew.IdTacheParent = .GetInt64(4)
            End If

            ' The task checks run right after the ids in columns 1 and 4 are read and before the
            ' remaining columns, so discarded rows cost no further reads; an id of 0, including a
            ' null column, skips the lookup.
            Dim oTache_suivi As Task
            If objNew.IdTacheSuivi > 0 Then
                oTache_suivi = Task.GetTaskSimple(objNew.IdTacheSuivi, Me.Session)
                If oTache_suivi.Status = Task.StatusType.Nothing_ OrElse oTache_suivi.Status = Task.StatusType.Completed Then
                    Return Nothing
                End If
            End If

            ' Same filter applied to the parent task: a row under a parent whose status is
            ' Nothing_ or Completed is dropped.
            Dim oTache_parent As Task
            If objNew.IdTacheParent > 0 Then
                oTache_parent = Task.GetTaskSimple(objNew.IdTacheParent, Me.Session)
                If oTache_parent.Status = Task.StatusType.Nothing_ OrElse oTache_parent.Status = Task.StatusType.Completed Then
                    Return Nothing
                End If
            End If

            If Not .IsDBNull(5) Then
                objNew.TitreTache = BaseDAL.EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objNew.DescriptionTache = BaseDAL.EncodeString(.GetString(6))
                ' The 300-character limit applies to the text as read. For example, a
                ' 450-character description becomes its first 300 characters followed by "
                ' ...", which is 304 characters.
                If objNew.DescriptionTache.Length > 300 Then
                    objNew.DescriptionTache = objNew.DescriptionTache.Substring(0, 300) + " ..."
                End If

            End If

            If Not .IsDBNull(7) Then
                objNew.IdTache = .GetInt64(7)
            End If

            If Not .IsDBNull(8) Then
                ' Column 8 is read as a decimal and converted, so it must fit in Int32; this rank
                ' becomes TaskNumber for rows that have a parent.
                objNew.RangTache = Convert.ToInt32(.GetDecimal(8))
            End If

            If Not .IsDBNull(9) Then
                objNew.IdTypeTache = .GetInt64(9)
            End If

            'id Auteur
            If Not .IsDBNull(10) Then
                objNew.IdAuteur = .GetInt64(10)
            End If

            'Date de mise en transmission utilisé pour la date de commande
            If Not .IsDBNull(11) Then
                objNew.DateTransmission = New Date?(.GetDateTime(11))
            End If

            'Date non réelle de l'echeance de la commande
            'DateEcheanceRef (42)
            If Not .IsDBNull(42) Then
                objNew.DateEcheanceRef = New Date?(.GetDateTime(42))
            ElseIf Not .IsDBNull(12) Then
                objNew.DateEcheanceRef = New Date?(.GetDateTime(12))
            End If

            If Not .IsDBNull(13) Then
                objNew.DateCompletee = New Date?(.GetDateTime(13))
            End If

            If Not .IsDBNull(14) Then
                objNew.RemarquesTache = BaseDAL.EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objNew.TypeTache = BaseDAL.EncodeString(.GetString(15))
            End If

            If Not .IsDBNull(16) Then
                ' LLevel drives the choice of IdTacheTri further down, so this column must hold a
                ' whole number that fits Int32.
                objNew.LLevel = Convert.ToInt32(.GetDecimal(16))
            End If

            If Not .IsDBNull(17) Then
                objNew.CC = BaseDAL.EncodeString(.GetString(17))
            End If

            'IdTache avec Categorie=A ()
            If Not .IsDBNull(18) Then
                objNew.IdTacheA = .GetInt64(18)
            End If

            If Not .IsDBNull(19) Then
                objNew.NomA = BaseDAL.EncodeString(.GetString(19))
            End If

            If Not .IsDBNull(20) Then
                objNew.PrenomA = BaseDAL.EncodeString(.GetString(20))
            End If

            If Not .IsDBNull(21) Then
                objNew.FonctionA = BaseDAL.EncodeString(.GetString(21))
            End If

            If Not .IsDBNull(22) Then
                objNew.ObjId = .GetInt64(22)
            End If

            If Not .IsDBNull(23) Then
                ' IDParent is assigned through the GEDObjet view of the entity, so the runtime
                ' object must be a GEDObjet for the cast to succeed.
                DirectCast(objNew, GEDObjet).IDParent = .GetInt64(23)
            End If

            If Not .IsDBNull(24) Then
                objNew.DateDocument = New Date?(.GetDateTime(24))
            End If

            ' Read after column 24, so when both columns hold dates, column 34 is the one kept in
            ' DateDocument.
            If Not .IsDBNull(34) Then
                objNew.DateDocument = New Date?(.GetDateTime(34))
            End If

            If Not .IsDBNull(25) Then
                objNew.ObjTitre = BaseDAL.EncodeString(.GetString(25))
            End If

            If Not .IsDBNull(26) Then
                objNew.ObjDescription = BaseDAL.EncodeString(.GetString(26))
            End If

            If Not .IsDBNull(27) Then
                ' Column 27 arrives as a decimal and is turned into Int64 through its string form;
                ' the result picks the branch of the Select Case below.
                objNew.ObjType = Int64.Parse(.GetDecimal(27).ToString())
            End If


            If Not .IsDBNull(31) Then
                ' A leading space is added to the sequence text, so it reads with a separator when
                ' shown after other text.
                objNew.ObjSequence = " " + BaseDAL.EncodeString(.GetString(31))
            End If

            'Titre de la UA du document
            '---------------------------

            Select Case objNew.ObjType
                ' The object type decides where the unit and classification values come from:
                ' these types use columns 28, 29, 32 and 33; physical documents use 35, 36 and 38
                ' plus a computed code; any other type leaves all four properties unset.
                Case GEDObjetTypes.Fichier, GEDObjetTypes.Dossier, GEDObjetTypes.URL, GEDObjetTypes.DossierPhysique, GEDObjetTypes.Email, GEDObjetTypes.DossierGID
                    If Not .IsDBNull(28) Then
                        objNew.ObjUA = BaseDAL.EncodeString(.GetString(28))
                    End If

                    If Not .IsDBNull(29) Then
                        objNew.ObjUATitre = BaseDAL.EncodeString(.GetString(29))
                    End If

                    '>> Ajouté pour la version 1.15.5.0
                    If Not .IsDBNull(32) Then
                        objNew.ObjCodeClass = BaseDAL.EncodeString(.GetString(32))
                    End If

                    If Not .IsDBNull(33) Then
                        objNew.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(33))
                    End If

                Case GEDObjetTypes.DocumentPhysique
                    'si c'est une annexe
                    If Not .IsDBNull(35) Then
                        objNew.ObjUA = BaseDAL.EncodeString(.GetString(35))
                    End If

                    If Not .IsDBNull(36) Then
                        objNew.ObjUATitre = BaseDAL.EncodeString(.GetString(36))
                    End If

                    ' The null check is on column 22, the object id read earlier, because the full
                    ' classification code is computed from ObjId rather than read from a column.
                    If Not .IsDBNull(22) Then
                        objNew.ObjCodeClass = CALENDRIER.GetCalendrierCodeClassComplet(objNew.ObjId)
                    End If

                    If Not .IsDBNull(38) Then
                        objNew.ObjCodeClassTitre = BaseDAL.EncodeString(.GetString(38))
                    End If
            End Select

            ' Column 30 maps 1 to "S" and 2 to "P"; any other non-null value leaves
            ' ObjTypeExemplaire at its default, while a null column sets it to an empty string.
            If Not .IsDBNull(30) Then
                Select Case .GetDecimal(30)
                    Case 1
                        objNew.ObjTypeExemplaire = "S"
                    Case 2
                        objNew.ObjTypeExemplaire = "P"
                End Select
            Else
                objNew.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(39) Then
                objNew.MetaId = .GetInt64(39)
            End If

            If Not .IsDBNull(40) Then
                objNew.MetaTitre = BaseDAL.EncodeString(.GetString(40))
            End If

            If Not .IsDBNull(41) Then
                objNew.MetaValeure = BaseDAL.EncodeString(.GetString(41))
            End If

            If Not .IsDBNull(43) Then
                numTache = .GetInt64(43)
            End If

            ' Defaults to False, so a null column 44 keeps the row.
            Dim cache As Boolean
            If Not .IsDBNull(44) Then
                cache = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(44)))
            End If

            'numero tache d'affichage
            If objNew.IdTacheParent = 0 Then
                objNew.TaskNumber = numTache
            Else
                objNew.TaskNumber = objNew.RangTache
            End If

            objNew.TaskNumberActivate = taskNumberActivate

            'Pour l'ID de la tâche de tri
            '-----------------------
            If objNew.LLevel = 3 Then
                objNew.IdTacheTri = objNew.IdTacheParent
            Else
                objNew.IdTacheTri = objNew.IdTache
            End If

            ' These report fields are not supplied by this query, so they are set to empty strings
            ' rather than left as Nothing for the code that renders the report.
            objNew.Repondant = String.Empty
            objNew.TitreMeta = String.Empty
            objNew.Organisme = String.Empty
            objNew.Provenance = String.Empty
            objNew.DossierBSM = String.Empty

            objNew.SyGID_SC = String.Empty
            objNew.NomAuteurOrganisme = String.Empty
            objNew.NomCopieConformeOrganisme = String.Empty
            objNew.Destinataire = String.Empty

            'exclusion des tâches et actions via la delegation et lorsque la base Dynamic est utilisé
            If cache Then
                objNew = Nothing
            End If
        End With

        Return objNew

    End Function

    '''<summary>
    ''' Créer une nouvelle instance de l'objet ObjetsReportEntity à partir des données contenues dans l'objet de type OracleDataReader passé en paramètre.
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks>Méthode introduite dans la version 1.7 du module Web</remarks>
    Private Function CreateTableauSommaireCorrespondanceFromDataReader(ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity

        ' Unlike the detailed builder, this one sets no session and calls no task lookups, so it
        ' always returns a filled entity.
        Dim objNew As New ObjetsReportEntity

        Dim numTache As Int64 = 0

        With objReader

            'No convention

            If Not .IsDBNull(0) Then
                objNew.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objNew.IdTache = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                objNew.SyGID_SC = BaseDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objNew.Destinataire = BaseDAL.EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objNew.NomAuteurOrganisme = BaseDAL.EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objNew.ObjTitre = BaseDAL.EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objNew.TitreSuivi = BaseDAL.EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                objNew.TitreTache = BaseDAL.EncodeString(.GetString(7))
            End If

            'Date de mise en transmission utilisé pour la date de commande
            If Not .IsDBNull(8) Then
                objNew.DateTransmission = New Date?(.GetDateTime(8))
            End If

            ' Column 21 is preferred over column 9; either result can still be replaced by columns
            ' 22 or 17 further down.
            If Not .IsDBNull(21) Then
                objNew.DueDate = New Date?(.GetDateTime(21))
            ElseIf Not .IsDBNull(9) Then
                objNew.DueDate = New Date?(.GetDateTime(9))
            End If

            If Not .IsDBNull(10) Then
                objNew.DateCompletee = New Date?(.GetDateTime(10))
            End If


            'numéro de tâche affiché quand la tâche n'a pas de tâche parent
            If Not .IsDBNull(11) Then
                numTache = .GetInt64(11)
            End If

            If Not .IsDBNull(12) Then
                objNew.RangTache = .GetInt64(12)
            End If

            If Not .IsDBNull(13) Then
                objNew.IdTacheParent = .GetInt64(13)
            End If

            If Not .IsDBNull(14) Then
                objNew.TitreAction = BaseDAL.EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objNew.IdTacheCommande = .GetInt64(15)
            End If

            'si le rapport est appellé par une instance de classe CorrespondanceDAL
            If Not .IsDBNull(16) Then
                ' Only a date strictly later than Date.MinValue replaces the transmission date
                ' from column 8, so a MinValue placeholder keeps the earlier value.
                If DateTime.Compare(.GetDateTime(16), Date.MinValue) > 0 Then
                    objNew.DateTransmission = New Date?(.GetDateTime(16))
                End If
            End If

            ' Second due-date pass: column 22 beats 17, and each counts only when later than
            ' Date.MinValue; if neither qualifies, the value from 21 or 9 stands, e.g. 21 null, 9
            ' set and 22 at MinValue keeps the date from column 9.
            If Not .IsDBNull(22) AndAlso DateTime.Compare(.GetDateTime(22), Date.MinValue) > 0 Then
                objNew.DueDate = New Date?(.GetDateTime(22))
            ElseIf Not .IsDBNull(17) AndAlso DateTime.Compare(.GetDateTime(17), Date.MinValue) > 0 Then
                objNew.DueDate = New Date?(.GetDateTime(17))
            End If


            If Not .IsDBNull(18) Then
                ' Same rule for the completion date: a MinValue in column 18 keeps whatever column
                ' 10 supplied.
                If DateTime.Compare(.GetDateTime(18), Date.MinValue) > 0 Then
                    objNew.DateCompletee = New Date?(.GetDateTime(18))
                End If
            End If

            If Not .IsDBNull(19) Then
                ' Both ranks come from decimal columns and must fit Int32 for Convert.ToInt32.
                objNew.RangCommande = Convert.ToInt32(.GetDecimal(19))
            End If

            If Not .IsDBNull(20) Then
                objNew.RangAction = Convert.ToInt32(.GetDecimal(20))
            End If

            'numero tache d'affichage
            If objNew.IdTacheParent = 0 Then
                objNew.TaskNumber = numTache
            Else
                objNew.TaskNumber = objNew.RangTache
            End If

            objNew.TaskNumberActivate = taskNumberActivate

            ' In VB, comparing a String to Nothing with = also matches an empty string, so a null
            ' or empty column 2 gives just the id, e.g. IdTache 845 gives "845"; otherwise it
            ' gives "845-" followed by the text.
            If objNew.SyGID_SC = Nothing Then
                objNew.SyGID_SC = objNew.IdTache.ToString()
            Else
                objNew.SyGID_SC = objNew.IdTache & "-" & objNew.SyGID_SC
            End If

        End With

        Return objNew

    End Function

    '''<summary>
    ''' Créer une nouvelle instance de l'objet ObjetsReportEntity à partir des données contenues dans l'objet de type OracleDataReader passé en paramètre.
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks>Méthode introduite dans la version 1.11</remarks>
    Private Function CreateTableauSommaireCorrespondanceFromDataReaderEVDAVEL(ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity

        ' Same mapping as the table builder above, except columns 3 and 4 are not read; it also
        ' reads columns 23 to 25 and derives NomAuteurOrganisme from them.
        Dim objNew As New ObjetsReportEntity

        Dim numTache As Int64 = 0

        With objReader

            'No convention

            If Not .IsDBNull(0) Then
                objNew.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objNew.IdTache = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                objNew.SyGID_SC = BaseDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(5) Then
                objNew.ObjTitre = BaseDAL.EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objNew.TitreSuivi = BaseDAL.EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                objNew.TitreTache = BaseDAL.EncodeString(.GetString(7))
            End If

            'Date de mise en transmission utilisé pour la date de commande
            If Not .IsDBNull(8) Then
                objNew.DateTransmission = New Date?(.GetDateTime(8))
            End If

            If Not .IsDBNull(21) Then
                objNew.DueDate = New Date?(.GetDateTime(21))
            ElseIf Not .IsDBNull(9) Then
                objNew.DueDate = New Date?(.GetDateTime(9))
            End If

            If Not .IsDBNull(10) Then
                objNew.DateCompletee = New Date?(.GetDateTime(10))
            End If


            'numéro de tâche affiché quand la tâche n'a pas de tâche parent
            If Not .IsDBNull(11) Then
                numTache = .GetInt64(11)
            End If

            If Not .IsDBNull(12) Then
                objNew.RangTache = .GetInt64(12)
            End If

            If Not .IsDBNull(13) Then
                objNew.IdTacheParent = .GetInt64(13)
            End If

            If Not .IsDBNull(14) Then
                objNew.TitreAction = BaseDAL.EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objNew.IdTacheCommande = .GetInt64(15)
            End If

            'si le rapport est appellé par une instance de classe CorrespondanceDAL
            If Not .IsDBNull(16) Then
                If DateTime.Compare(.GetDateTime(16), Date.MinValue) > 0 Then
                    objNew.DateTransmission = New Date?(.GetDateTime(16))
                End If
            End If

            If Not .IsDBNull(22) AndAlso DateTime.Compare(.GetDateTime(22), Date.MinValue) > 0 Then
                objNew.DueDate = New Date?(.GetDateTime(22))
            ElseIf Not .IsDBNull(17) AndAlso DateTime.Compare(.GetDateTime(17), Date.MinValue) > 0 Then
                objNew.DueDate = New Date?(.GetDateTime(17))
            End If

            If Not .IsDBNull(18) Then
                If DateTime.Compare(.GetDateTime(18), Date.MinValue) > 0 Then
                    objNew.DateCompletee = New Date?(.GetDateTime(18))
                End If
            End If

            If Not .IsDBNull(19) Then
                objNew.RangCommande = Convert.ToInt32(.GetDecimal(19))
            End If

            If Not .IsDBNull(20) Then
                objNew.RangAction = Convert.ToInt32(.GetDecimal(20))
            End If

            If Not .IsDBNull(24) Then
                ' The author id from column 24 gates the user lookup below; with a null column it
                ' stays 0 and the lookup is skipped.
                objNew.IdAuteur = .GetInt64(24)
            End If

            'numero tache d'affichage
            If objNew.IdTacheParent = 0 Then
                objNew.TaskNumber = numTache
            Else
                objNew.TaskNumber = objNew.RangTache
            End If

            objNew.TaskNumberActivate = taskNumberActivate

            If objNew.SyGID_SC = Nothing Then
                objNew.SyGID_SC = objNew.IdTache.ToString()
            Else
                objNew.SyGID_SC = objNew.IdTache & "-" & objNew.SyGID_SC
            End If

            ' Both ids default to 0 when their columns are null, which turns off the assignee
            ' lookup and the organisation override respectively.
            Dim idTacheCreateur As Int64
            If Not .IsDBNull(23) Then
                idTacheCreateur = .GetInt64(23)
            End If
            Dim idUserOrganisme As Int64
            If Not .IsDBNull(25) Then
                idUserOrganisme = .GetInt64(25)
            End If
            'cela permet de remplir la colonne "Envoyée par : Fonction Organisme" du rapport de liste des correspondances
            'sans saisir le destinataire dans le rapport
            If (idTacheCreateur > 0) Then
                ' Each assignee name is appended with a leading ", " and the first two characters
                ' are then removed, e.g. names A and B give ", A, B" and then "A, B".
                Dim oCol As SortableBindingList(Of TaskAssignedTo) = Task.GetAssignedToList(idTacheCreateur, Me.Session, True, False)
                Dim sb As New StringBuilder
                If oCol.Count > 0 Then

                    For Each item As TaskAssignedTo In oCol
                        sb.Append(", " & item.FullName)
                    Next
                    sb.Remove(0, 2)

                End If
                ' An empty assignee list leaves the builder empty, so the column shows "N/A"
                ' instead of a blank.
                If sb.Length = 0 Then
                    sb.Append("N/A")
                End If
                objNew.NomAuteurOrganisme = sb.ToString()
                If objNew.IdAuteur > 0 Then
                    ' The user is looked up by author id together with the organisation user id
                    ' from column 25.
                    Dim oUserData As UserData = UserData.GetUser(Me.Session, String.Empty, objNew.IdAuteur, idUserOrganisme, False, True)

                    If Not oUserData Is Nothing Then
                        ' With an organisation user id, the assignee list is replaced by "Nom -
                        ' FunctionTitle"; without one, the assignee list or "N/A" is kept.
                        If idUserOrganisme > 0 Then
                            objNew.NomAuteurOrganisme = oUserData.Nom & " - " & oUserData.FunctionTitle
                        End If
                        ' The unit code is appended in either case, e.g. "A, B (U1)" when there is
                        ' no organisation user id, and it is skipped when the code is null or
                        ' empty.
                        If Not String.IsNullOrEmpty(oUserData.UnitAdminCode) Then
                            objNew.NomAuteurOrganisme += " (" & oUserData.UnitAdminCode & ")"
                        End If
                    End If
                End If
            End If
        End With

        Return objNew

    End Function

#End Region

End Class
