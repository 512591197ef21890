Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization

Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' déplace les objetc passés en paramètres vers un dossier cible
    ''' </summary>
    ''' <param name="objectIDList">Liste des objets à déplacer</param>
    ''' <param name="userID">Code Utilisateur</param>
    ''' <param name="IDFolderTarget">Dossier cible</param>
    ''' <param name="preserveClassification">Gestion de la preservation de la classification de document lors du déplacement</param>
    ''' <param name="IDObjectPermissionDenied">Objet sans droits passé en paramètre retourné</param>
    ''' <returns>1 si ok, -1 en cas d'erreur, cas particuliers : -6 utilisateur invalide, -8 droits d'accès insuffisants, -10 dossier destination invalide (dossier contenant des raccourcis non déplaçable par exemple)</returns>
    <WebMethod()>
    Public Function MoveObjectsToTargetFolder(ByVal objectIDList() As Long, ByVal userID As String, ByVal IDFolderTarget As Long, ByVal preserveClassification As Boolean, ByRef IDObjectPermissionDenied As Long) As Integer
        ' Runs in three phases on one DAL session: check the user and the target folder, check
        ' every requested object, then move the retained objects in a single transaction. Each
        ' phase runs only while ret is still 1, so the first failure code set is the one returned.
        m_logger.Debug("Début de la fonction MoveObjectsToTargetFolder (AlroToWebDALService)")

        ' Reset so the caller reads 0 unless an object is actually refused with -8.
        IDObjectPermissionDenied = 0
        Dim ret As Integer = 1

        Dim gedObject As GALMEZA.Weldarex.AlroTo.GED.GEDObjet = Nothing
        Dim currentConvention As GALMEZA.Weldarex.AlroTo.GED.Convention = Nothing
        Dim alrotoPrincipal As GALMEZA.Weldarex.AlroTo.GED.AlrotoPrincipal = Nothing
        Dim objList As New List(Of GEDObjet)

        ' The session is opened before the Using block, so it is disposed on every exit path,
        ' including the final Return.
        Dim objsession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim objcommand As AbstractCommand = Nothing

        Using objsession

            Try
                Dim AlrotoUserName As String = String.Empty

                'Renvoie le nom de l'utilisateur Alroto à partir de son userID
                AlrotoUserName = GetAlrotoUserName(userID, False, objsession)
                ' An empty name means the userID did not resolve to an Alroto user; -6 then skips
                ' every later phase.
                If String.IsNullOrEmpty(AlrotoUserName) Then
                    ret = -6
                End If

                If ret = 1 Then
                    Try
                        ' Any failure while loading the target, its convention or the principal is
                        ' turned into -10 by the Catch below, not into -1.
                        gedObject = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetObjet(IDFolderTarget, objsession)

                        'Vérification de la validité du dossier destination (pas de corbeille ou dossier arhivé par exemple)
                        If gedObject.Supprime = "O" Then
                            ret = -10
                        Else
                            ' The convention and principal computed here for the target are reused
                            ' by the object loop as a cache and reloaded only when an object
                            ' belongs to another convention.
                            currentConvention = GALMEZA.Weldarex.AlroTo.GED.Convention.GetConvention(gedObject.IdConvention, objsession)
                            ' The user must hold MODIFICATION on the target folder itself; lacking
                            ' it gives -10, not the -8 used for refused objects.
                            alrotoPrincipal = GetAlrotoPrincipal(AlrotoUserName, currentConvention, objsession)

                            'cas déplacement vers une corbeille de convention
                            If Not alrotoPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, gedObject, True) Then ret = -10
                        End If
                    Catch ex As Exception
                        ret = -10
                    End Try
                End If

                'Vérification des droits d'accès
                'Si un seul objet demande n'est pas accessible, on génère une erreur
                If ret = 1 Then
                    ' Every object is checked before anything moves, so one refusal stops the
                    ' whole request with nothing moved. If objectIDList is Nothing, For Each
                    ' throws outside the inner Try and the outer Catch returns -1.
                    For Each idObject In objectIDList
                        Try
                            gedObject = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetObjet(idObject, objsession)

                            ' Objects marked deleted (Supprime = "O") are skipped silently: they
                            ' are neither checked nor moved and raise no error.
                            If gedObject.Supprime <> "O" Then

                                ' Example: target in convention 5, objects in conventions 5, 5 and
                                ' 9. The principal is reused for the first two and rebuilt for the
                                ' third; further objects of convention 9 reuse the rebuilt one.
                                If gedObject.IdConvention <> currentConvention.ID Then
                                    currentConvention = GALMEZA.Weldarex.AlroTo.GED.Convention.GetConvention(gedObject.IdConvention, objsession)
                                    alrotoPrincipal = GetAlrotoPrincipal(AlrotoUserName, currentConvention, objsession)
                                End If

                                ' Objects need AJOUT, whereas the target needed MODIFICATION. The
                                ' first refused object ends the loop with -8 and its ID is written
                                ' to IDObjectPermissionDenied.
                                If Not alrotoPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, gedObject, True) Then
                                    ret = -8
                                    IDObjectPermissionDenied = idObject
                                    Exit For
                                End If

                                'On n'ajoute que les objets ayant un caractère déplaçable dans la liste des objets à traiter
                                If gedObject.IDParent <> IDFolderTarget Then
                                    ' Objects whose parent already is the target are left out. If
                                    ' all of them are filtered, objList is empty, no transaction
                                    ' is opened and 1 is still returned.
                                    objList.Add(gedObject)
                                End If
                            End If
                        Catch ex As Exception
                            ' Any load or permission-check error ends the check phase with -1, so
                            ' no move is attempted.
                            ret = -1
                            Exit For
                        End Try
                    Next
                End If


                'Si la liste contient les objets à déplacer, on lance les commandes de déplacement de ces objet avec les droits d'accès correspondant
                If ret = 1 AndAlso objList.Count > 0 Then
                    ' All moves share one transaction, so either every retained object moves or
                    ' the first exception makes the outer Catch roll all of them back.
                    objsession.BeginTransaction()

                    For Each oGedObject In objList
                        ' Each object type has its own move command, all built with the same
                        ' arguments; preserveClassification is passed through unchanged.
                        Select Case oGedObject.Type
                            Case GEDObjetTypes.Fichier
                                objcommand = New DéplacerDocumentCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            Case GEDObjetTypes.Raccourci
                                objcommand = New DéplacerRaccourciCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            Case GEDObjetTypes.URL
                                objcommand = New DéplacerURLCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            ' Ordinary folders and DossierGID folders both use the folder move
                            ' command.
                            Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID
                                objcommand = New DéplacerDossierCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            Case GEDObjetTypes.EMail
                                objcommand = New DéplacerEmailCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            Case GEDObjetTypes.DocumentPhysique
                                objcommand = New GALMEZA.Weldarex.AlroTo.GED.Command.DocumentPhysiqueCommand.DeplacerDocumentPhysiqueCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                            Case GEDObjetTypes.DossierPhysique
                                objcommand = New DossierPhysiqueCommand.DeplacerDossierPhysiqueCommand(oGedObject.ID, IDFolderTarget, AlrotoUserName, preserveClassification, objsession)

                        End Select

                        ' Types not listed in the Select leave objcommand as Nothing and are
                        ' skipped without error.
                        If objcommand IsNot Nothing Then objcommand.Executer()
                        ' Cleared after each object so that an unmatched type cannot execute the
                        ' previous object's command a second time.
                        objcommand = Nothing
                    Next

                    objsession.CommitTransaction()

                End If

            Catch ex As Exception
                ' Rollback only when the transaction was actually opened, since errors raised
                ' before BeginTransaction also land here.
                If objsession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objsession.RollbackTransaction()
                End If
                ret = -1
            End Try

        End Using

        Return ret
    End Function

    ''' <summary>
    ''' déplace les objetc passés en paramètres vers un dossier du lien ged calculé à partir du lien ged du document
    ''' </summary>
    ''' <param name="objectIDList">Liste des objets à déplacer</param>
    ''' <param name="userID">Code Utilisateur</param>
    ''' <param name="conventionID">identifiant de la convention</param>
    ''' <param name="lienGED">lien ged du document</param>
    ''' <returns>1 si ok, -1 en cas d'erreur, -8 fichier introuvable, sinon le code d'erreur de la validation du lien ged</returns>
    <WebMethod()>
    Public Function MoveObjectsToLienGed(ByVal objectIDList() As Long, ByVal userID As String, ByVal conventionID As Long, ByVal lienGED As String, ByVal structures As String, ByVal lstMetadonnes As String, ByRef titleMetadataError As String) As Integer
        ' Builds a destination path from the classification code of the GED link and the supplied
        ' structure levels, creating missing folders. It then moves each file there, updates its
        ' link number and retention calendar, and replaces its metadata. While running, any value
        ' of 0 or above means success; it is mapped to 1 at the end, and negative codes from
        ' ValidateGedLinkInfos reach the caller unchanged.
        m_logger.Debug("Début de la fonction MoveObjectsToLienGed (AlroToWebDALService)")

        Dim ret As Integer = 1

        Dim gedObject As GALMEZA.Weldarex.AlroTo.GED.GEDObjet = Nothing
        Dim objList As New List(Of GEDObjet)

        Dim objsession As DALSession = GEDEntite.DALFactory.OpenSession()

        Dim insertedInstanceList As InstanceMetadonneeList = Nothing
        Dim calendar As Calendrier = Nothing
        Dim codeClassID As Long = 0
        Dim rulerCode As String = "Aucune"
        Dim dictStructures As List(Of JsonAuroraAlroToStrutucture) = Nothing
        Dim dictMetadonnees As List(Of JsonAuroraAlroToMetadonnee) = Nothing
        ' Holds the folder reached so far while descending the path; after the walk it is the
        ' final destination.
        Dim folderToMove As Long = 0

        Dim currentConvention As Convention = Nothing

        Dim isActivationGeneratorActive As Boolean

        Using objsession

            Try
                'Validation des infos envoyés par WebDMX
                Try
                    ' Fills codeClassID, rulerCode, dictStructures and dictMetadonnees by
                    ' reference; an unexpected exception leaves them at their defaults and gives
                    ' -1.
                    ret = ValidateGedLinkInfos(objsession, lienGED, structures, lstMetadonnes, titleMetadataError, codeClassID, rulerCode, dictStructures, dictMetadonnees)
                Catch
                    ret = -1
                End Try


                'Récupérer l'activation generateur No sequence
                Try
                    ' Runs even after a validation failure, but its own failure overrides ret only
                    ' if validation succeeded, so the more specific validation code is kept.
                    currentConvention = GALMEZA.Weldarex.AlroTo.GED.Convention.GetConvention(conventionID, objsession)
                    ' Read once here; it decides later whether each moved file receives a new
                    ' sequence number.
                    isActivationGeneratorActive = currentConvention.Params.IsActivationNoSeqFichier
                Catch ex As Exception
                    If ret >= 0 Then ret = -1
                End Try

                Dim AlrotoUserName As String = String.Empty
                'Renvoie le nom de l'utilisateur Alroto à partir de son userID
                AlrotoUserName = GetAlrotoUserName(userID, False, objsession)
                ' An unknown user gives -1 here, not the -6 used by the other methods.
                If ret >= 0 AndAlso String.IsNullOrEmpty(AlrotoUserName) Then ret = -1
                If ret >= 0 Then

                    'Récupérer le dossier cible par rapport à la règle de classification
                    Dim classCode As CodeClassification = CodeClassification.GetCodeClassification(objsession, codeClassID)
                    ' The path starts at the folder under parent 0 titled "<Code> - <Titre>" of
                    ' the classification code; for example, Code "100" and Titre "Admin" give "100
                    ' - Admin".
                    folderToMove = GetFolderByTitle(userID, conventionID, 0, classCode.Code & " - " & classCode.Titre)

                    Dim allTitle As New List(Of String)

                    ' One title per supplied structure level, in list order. Fixed text and
                    ' variable value are joined by a space ("Projet" and "7" give "Projet 7").
                    ' Without fixed text the title is just the value, and an empty string is used
                    ' when both are empty.
                    For Each lienStructure In dictStructures
                        Dim chaine As String = String.Empty
                        If Not String.IsNullOrEmpty(lienStructure.TexteFixe) Then
                            chaine = lienStructure.TexteFixe
                            If Not String.IsNullOrEmpty(lienStructure.ValeurVariable) Then
                                chaine = chaine & " " & lienStructure.ValeurVariable
                            End If
                        Else
                            If Not String.IsNullOrEmpty(lienStructure.ValeurVariable) Then
                                chaine = lienStructure.ValeurVariable
                            End If
                        End If
                        allTitle.Add(chaine)
                    Next

                    Dim additionnalFolderID As Long = 0

                    ' Descends level by level: each title is looked up under the current folder,
                    ' created there if absent, and then becomes the new parent. Example: "100 -
                    ' Admin" with titles "Projet 7" and "Phase B" ends in 100 - Admin / Projet 7 /
                    ' Phase B.
                    For Each folderTitle In allTitle
                        additionnalFolderID = GetFolderByTitle(userID, conventionID, folderToMove, folderTitle)

                        If additionnalFolderID = 0 Then
                            ' A created folder gets the rule code from validation ("Aucune" when
                            ' the classification has no coded rule) and the current time as a
                            ' string. Its returned ID becomes the parent for the next title.
                            folderToMove = AddNewFolderWithSecurity(userID, conventionID, folderToMove, GEDObjetTypes.Dossier, folderTitle, String.Empty, String.Empty, rulerCode, String.Empty, CStr(Date.Now), String.Empty, String.Empty, "A", "P", False, False)
                        Else
                            folderToMove = additionnalFolderID
                        End If
                    Next

                    ' Called for the final folder with the file type. It receives the
                    ' insertedInstanceList and calendar variables, which are then given to every
                    ' moved file through ModifierDocumentCommand and CalendrierConservation.
                    GetInfoParentFolder(userID, folderToMove, objsession, GEDObjetTypes.Fichier, insertedInstanceList, calendar, AlrotoUserName, False, True)

                    'Récupération des objets à déplacer
                    If ret >= 0 Then
                        Dim alrotoPrincipal As AlrotoPrincipal = Nothing
                        ' Unlike MoveObjectsToTargetFolder, a refused object gives -1 and no
                        ' refused ID is reported. A load error also sets -1, but the loop goes on;
                        ' that can only leave ret at -1.
                        For Each idObject In objectIDList
                            Try
                                gedObject = GALMEZA.Weldarex.AlroTo.GED.ObjetSysteme.GetObjet(idObject, objsession)

                                If gedObject.Supprime <> "O" Then

                                    ' The principal is built on first use and rebuilt only when an
                                    ' object's convention differs from the one it was built for.
                                    If alrotoPrincipal Is Nothing OrElse alrotoPrincipal.CurrentConvention.ID <> gedObject.IdConvention Then
                                        alrotoPrincipal = GetAlrotoPrincipal(AlrotoUserName, GALMEZA.Weldarex.AlroTo.GED.Convention.GetConvention(gedObject.IdConvention, objsession), objsession)
                                    End If
                                    If Not alrotoPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, gedObject, True) Then
                                        ret = -1
                                        Exit For
                                    End If

                                    ' Files already in the destination are not updated at all, so
                                    ' their link number and metadata stay as they were.
                                    If gedObject.IDParent <> folderToMove Then
                                        objList.Add(gedObject)
                                    End If
                                End If
                            Catch ex As Exception
                                ret = -1
                            End Try
                        Next
                    End If


                    'Si la liste contient les objets à déplacer, on lance les commandes de déplacement de ces objet avec les droits d'accès correspondant
                    Try
                        If ret >= 0 AndAlso objList.Count > 0 Then
                            ' All file updates and metadata replacements run in one transaction,
                            ' committed once after the loop.
                            objsession.BeginTransaction()
                            For Each oGedObject In objList

                                Dim unFichier As Fichier = Nothing

                                Try
                                    ' Every retained object is handled as a file; if one cannot be
                                    ' loaded as a file, the method returns -8 at once.
                                    unFichier = Fichier.GetFichier(oGedObject.ID, objsession)
                                Catch ex As Exception
                                    ret = -8
                                    Return ret
                                End Try

                                With unFichier
                                    .IDParent = folderToMove
                                    .ModifiePar = AlrotoUserName
                                    .NoLienGED = lienGED
                                    .CalendrierConservation = calendar

                                    ' When the convention activates file sequence numbers and the
                                    ' calendar has a classification (ID above 0), the next number
                                    ' is taken from the Calendrier DAL using the convention's mask
                                    ' and global-sequence option.
                                    If isActivationGeneratorActive Then
                                        If .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                                            Dim dal As GALMEZA.Weldarex.AlroTo.GED.DAL.ICalendrierDAL = CType(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objsession, "Calendrier"), GALMEZA.Weldarex.AlroTo.GED.DAL.ICalendrierDAL)
                                            .CalendrierConservation.NumeroSequence = dal.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID, -1, -1, -1, currentConvention.Params.MasqueSequence, currentConvention.Params.OpNoSequenceGlobal)
                                        End If
                                    End If

                                End With

                                ' Persists the new parent, modifier, link number and calendar,
                                ' along with the instance list obtained for the destination
                                ' folder.
                                Dim updateCommand As New GALMEZA.Weldarex.AlroTo.GED.Command.ModifierDocumentCommand(unFichier, insertedInstanceList, objsession)
                                updateCommand.Executer()

                                'Suppression des metadonnees
                                Dim currentObjMetadataList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(objsession, oGedObject.ID)
                                For Each instanceMeta As InstanceMetadonnee In currentObjMetadataList
                                    instanceMeta.Delete(objsession)
                                Next

                                'Creation de nouveaux metadonnees
                                For Each ojMetaData In dictMetadonnees
                                    AddMetadataToObject(userID, oGedObject.ID, ojMetaData.TitreMetadonnee, ojMetaData.ValeurMetadonnee)
                                Next


                            Next

                            ' The commit is guarded by the session state, as in the Catch blocks.
                            If objsession.TransactionState = DALSession.TransactionStates.InTransaction Then
                                objsession.CommitTransaction()
                            End If
                        End If
                    Catch ex As Exception
                        If objsession.TransactionState = DALSession.TransactionStates.InTransaction Then
                            objsession.RollbackTransaction()
                        End If
                        ret = -1
                    End Try

                    ' Validation reports success as 0, so any non-negative result is mapped to the
                    ' documented 1 here.
                    If ret >= 0 Then
                        ret = 1
                    End If
                End If



            Catch ex As Exception
                If objsession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objsession.RollbackTransaction()
                End If
                ret = -1
            End Try

        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Checks the link number and the caller's JSON against the stored link definition and returns
    ''' 0 when everything matches. Codes: -2 unknown link, -60 load or JSON error, -10 no structure
    ''' or no metadata supplied, -3 structure mismatch, -61 error during the structure check, -8
    ''' unknown metadata title, -4 empty mandatory value, -5 invalid date, -6 value too long. The
    ''' last four also write the offending title to titleMetadataError. On success it outputs the
    ''' classification ID, the rule code and both deserialized lists.
    ''' </summary>
    Private Function ValidateGedLinkInfos(objsession As DALSession, lienGED As String, structures As String, lstMetadonnes As String, ByRef titleMetadataError As String, ByRef codeClassID As Long, ByRef rulerCode As String, ByRef dictStructures As List(Of JsonAuroraAlroToStrutucture), ByRef dictMetadonnees As List(Of JsonAuroraAlroToMetadonnee)) As Integer

        Dim ret As Integer = 0
        Dim lien As AuroraAlroToLien = Nothing
        Dim lstLienStructure As SortableBindingList(Of AuroraAlroToStructure) = Nothing
        Dim lstLienMetadonnees As SortableBindingList(Of AuroraAlroToMetadonnee) = Nothing
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

        Try
            ' Exceptions are swallowed here, so a failed lookup and a missing link both end as -2.
            lien = AuroraAlroToLien.FetchAuroraAlroToLienByNumber(objsession, lienGED)
        Catch ex As Exception
        End Try

        If lien Is Nothing Then
            ret = -2
        End If

        If ret = 0 Then
            Try
                m_logger.Debug("Récupération de la structure du lien " & lienGED & " dans la BD")
                lstLienStructure = AuroraAlroToStructure.FetchAuroraAlroToStructureListByLien(objsession, lien.Id)
                m_logger.Debug("Récupération des métadonnées lien " & lienGED & " dans la BD")
                lstLienMetadonnees = AuroraAlroToMetadonnee.FetchAuroraAlroToMetadonneeListByLien(objsession, lien.Id)
                ' Both JSON strings are deserialized here; malformed JSON lands in the Catch and
                ' gives -60.
                dictStructures = serializer.Deserialize(Of List(Of JsonAuroraAlroToStrutucture))(structures)
                dictMetadonnees = serializer.Deserialize(Of List(Of JsonAuroraAlroToMetadonnee))(lstMetadonnes)

                'Code de classification
                m_logger.Debug("Récupération du code de classification lié au lien " & lienGED)
                codeClassID = lien.IdCodeClass
                ' Only the first associated retention rule is used. Its code replaces the caller's
                ' default rulerCode when not empty; otherwise the default stays.
                Dim lstCodeClass As RegleConservationList = CodeClassification.FetchReglesAssociees(codeClassID, objsession)
                If lstCodeClass.Count > 0 Then
                    Dim ruleID = lstCodeClass(0).ID
                    If Not String.IsNullOrEmpty(lstCodeClass(0).Code) Then
                        rulerCode = lstCodeClass(0).Code
                    End If
                End If

            Catch ex As Exception
                ret = -60
                m_logger.[Error]("Erreur lors de la récupération de la structure et des métadonnées")
            End Try

        End If


        'Vérification des APIs
        If ret = 0 AndAlso dictStructures.Count = 0 Then
            ' At least one structure level must be supplied.
            ret = -10
        End If

        'Verification du lien de structure
        If ret = 0 Then
            Try
                ' Each supplied level is compared with every stored level of the same Niveau; a
                ' supplied level with no stored counterpart is not checked. Fixed texts must be
                ' equal. If both sides declare a variable, a value is required; if neither does,
                ' no value is allowed; a variable on one side only is a mismatch. Exit For leaves
                ' only the inner loop, and ret stays -3.
                For Each lienStructure In dictStructures
                    For Each storedStructure As AuroraAlroToStructure In lstLienStructure
                        ' Example: the stored level 2 has TexteFixe "Projet" and a variable. A
                        ' supplied level 2 with "Projet", a variable and an empty ValeurVariable
                        ' gives -3.
                        If lienStructure.Niveau = storedStructure.Niveau Then
                            If lienStructure.TexteFixe = storedStructure.TexteFixe Then
                                If Not String.IsNullOrEmpty(lienStructure.Variable) AndAlso Not String.IsNullOrEmpty(storedStructure.Variable) Then
                                    If String.IsNullOrEmpty(lienStructure.ValeurVariable) Then
                                        ret = -3
                                        Exit For
                                    End If

                                ElseIf String.IsNullOrEmpty(lienStructure.Variable) AndAlso String.IsNullOrEmpty(storedStructure.Variable) Then
                                    If Not String.IsNullOrEmpty(lienStructure.ValeurVariable) Then
                                        'On ne devrait pas avoir un valeur variable s'il n'y'a pas de variable dans le lien
                                        ret = -3
                                        Exit For
                                    End If
                                Else
                                    ret = -3
                                    Exit For
                                End If
                            Else
                                ret = -3
                                Exit For
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                ret = -61
                m_logger.[Error]("Erreur lors de la validation de la structure")
            End Try
        End If

        'Verification des metadonnees
        If lstLienMetadonnees IsNot Nothing AndAlso lstLienMetadonnees.Count > 0 Then

            'on verifie que des metadonnees sont fournies
            If ret = 0 AndAlso dictMetadonnees.Count = 0 Then
                ' These checks run only when the stored link defines metadata, and then at least
                ' one metadata entry must be supplied.
                ret = -10
            End If

            'on verifie si metadonnees existent dans l'appli
            If ret = 0 Then
                For Each metadata In dictMetadonnees

                    ' Each supplied title must exist as a metadata model; the first unknown title
                    ' returns -8 at once with that title.
                    Dim modelMeta As ModeleMetadonnee = ModeleMetadonnee.FetchModeleMetadonneeTitle(objsession, metadata.TitreMetadonnee)
                    If modelMeta Is Nothing Then
                        titleMetadataError = metadata.TitreMetadonnee
                        Return -8
                    End If
                Next
            End If

            'on verifie les obligatoires ici
            If ret = 0 Then
                ' For each mandatory metadata of the link, any supplied entry with the same title
                ' must not be empty. A mandatory title that is absent from the supplied list
                ' passes this check.
                For Each metadata As AuroraAlroToMetadonnee In lstLienMetadonnees
                    If metadata.Obligatoire Then
                        For Each ojMetaData In dictMetadonnees
                            If metadata.TitreMetadonnee = ojMetaData.TitreMetadonnee AndAlso String.IsNullOrEmpty(ojMetaData.ValeurMetadonnee) Then
                                titleMetadataError = metadata.TitreMetadonnee
                                Return -4
                            End If
                        Next
                    End If
                Next
            End If

            'on verifie la nature des ds valeurs ici
            If ret = 0 Then

                For Each ojMetaData In dictMetadonnees

                    ' Dates are tested with IsDate under the server's current culture; empty
                    ' values are accepted.
                    If ojMetaData.TypeMetadonnee = "Date" AndAlso Not String.IsNullOrEmpty(ojMetaData.ValeurMetadonnee) Then
                        If Not IsDate(ojMetaData.ValeurMetadonnee) Then
                            titleMetadataError = ojMetaData.TitreMetadonnee
                            ret = -5
                            Exit For
                        End If
                    ElseIf ojMetaData.TypeMetadonnee = "Texte" OrElse ojMetaData.TypeMetadonnee = "Entier" Then

                        ' For "Texte" and "Entier", a positive size caps the string length: with
                        ' TailleMetadonnee 5, "123456" (6 characters) gives -6. A size of 0 or
                        ' less means no limit, and other types are not checked.
                        If ojMetaData.TailleMetadonnee > 0 AndAlso Not String.IsNullOrEmpty(ojMetaData.ValeurMetadonnee) Then
                            If ojMetaData.ValeurMetadonnee.Length > ojMetaData.TailleMetadonnee Then
                                titleMetadataError = ojMetaData.TitreMetadonnee
                                ret = -6
                                Exit For
                            End If

                        End If
                    End If


                Next

            End If

        End If

        Return ret
    End Function


    ''' <summary>
    ''' retourne la liste des unités administratives associés à la convention
    ''' </summary>
    ''' <param name="userID">Code utilisateur</param>
    ''' <param name="conventionID">Identifiant de la convention</param>
    ''' <param name="IDList">liste d'identifiants retourné</param>
    ''' <param name="titleList">liste de titres(designation) retourné</param>
    ''' <returns>Nombre d'éléments dans la liste, ou -1 en cas d'erreur cas particuliers : -6 utilisateur invalide, -7 convention invalide</returns>
    <WebMethod()>
    Public Function GetListOfOperatingUnits(ByVal userID As String, ByVal conventionID As Long, ByRef IDList() As Long, ByRef titleList() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfOperatingUnits (AlroToWebDALService)")

        ' Starts at its default of 0, which the checks below treat as "still ok".
        Dim ret As Integer

        'Initialisation des paramètres de sortie
        IDList = Nothing
        titleList = Nothing

        Dim resIDList As New List(Of Long)
        Dim resTitleList As New List(Of String)

        Dim currentConvention As Convention = Nothing
        Dim objsession As DALSession = GEDEntite.DALFactory.OpenSession()

        Using objsession
            Try
                Try
                    ' A failure is logged and swallowed; the missing convention then yields -7.
                    currentConvention = Convention.GetConvention(conventionID, objsession)
                Catch ex As Exception
                    m_logger.Error("Fonction GetListOfOperatingUnits, erreur lors de GetConvention : " & ex.ToString)
                End Try
                If currentConvention Is Nothing Then ret = -7

                ' The convention is checked before the user, so an invalid convention hides an
                ' invalid user.
                If ret = 0 Then
                    Dim alrotoUserName As String = String.Empty

                    'Validation du code utilisateur et renvoie du code utilisateur Alroto
                    alrotoUserName = GetAlrotoUserName(userID, False, objsession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ret = -6
                    End If
                End If

                If ret = 0 Then

                    'Récupération des unitées administratives pour la convention
                    Dim resList = UniteAdministrative.GetUnitesAdminByConvention(objsession, currentConvention.ID)


                    If resList.Count > 0 Then
                        ' Sorted on "Code" before copying, so the two output arrays share one
                        ' order: index i of IDList matches index i of titleList.
                        resList.SortList("Code", 0)


                        For Each item In resList
                            resIDList.Add(item.Id)
                            resTitleList.Add(item.CodeFormat)
                        Next
                    End If

                    'Remplissage de la sortie
                    ret = resIDList.Count

                    ' The return value is the item count; with zero items both output arrays stay
                    ' Nothing rather than empty.
                    If ret > 0 Then
                        IDList = resIDList.ToArray
                        titleList = resTitleList.ToArray
                    End If

                End If

            Catch ex As Exception
                ret = -1
            End Try
        End Using


        Return ret
    End Function

    ''' <summary>
    ''' retourne la liste des niveaux de confidentialité
    ''' </summary>
    ''' <param name="userID">Code utilisateur</param>
    ''' <param name="IDList">liste d'identifiants retourné</param>
    ''' <param name="titleList">liste de titres(designation) retourné</param>
    ''' <returns>Nombre d'éléments dans la liste, ou -1 en cas d'erreur cas particuliers : -6 utilisateur invalide</returns>
    <WebMethod()>
    Public Function GetListOfConfidentialityLevels(ByVal userID As String, ByRef IDList() As Long, ByRef titleList() As String) As Integer
        m_logger.Debug("Début de la fonction GetListOfConfidentialityLevels (AlroToWebDALService)")

        ' Starts at its default of 0, the success value tested below.
        Dim ret As Integer

        'Initialisation des paramètres de sortie
        IDList = Nothing
        titleList = Nothing

        Dim resIDList As New List(Of Long)
        Dim resTitleList As New List(Of String)

        Dim objsession As DALSession = GEDEntite.DALFactory.OpenSession()

        Using objsession


            Try
                Dim alrotoUserName As String = String.Empty

                'Validation du code utilisateur et renvoie du code utilisateur Alroto
                alrotoUserName = GetAlrotoUserName(userID, False, objsession)
                If String.IsNullOrEmpty(alrotoUserName) Then
                    ret = -6
                End If

                If ret = 0 Then

                    'Récupération des confidentialités
                    Dim resList = Confidentiality.ObtenirConfidentialityList(objsession)

                    If resList.Count > 0 Then
                        ' Sorted on "Level"; IDs and descriptions are then filled in parallel, so
                        ' each index pairs an ID with its description.
                        resList.SortList("Level", 0)

                        For Each item In resList
                            resIDList.Add(item.IDConfidentiality)
                            resTitleList.Add(item.LevelDescription)
                        Next
                    End If

                    'Remplissage de la sortie
                    ret = resIDList.Count

                    ' With no levels the result is 0 and both output arrays stay Nothing.
                    If ret > 0 Then
                        IDList = resIDList.ToArray
                        titleList = resTitleList.ToArray
                    End If
                End If

            Catch ex As Exception
                ret = -1
            End Try
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' indique si un fichier est vérouillé ou pas
    ''' </summary>
    ''' <param name="idFichier">Identifiant du fichier</param> 
    ''' <param name="userID">Code Utilisateur</param>
    ''' <returns>1 si vérouillé, -1 si dévérouillé, -4 fichier introuvable, -6 utilisateur invalide</returns>
    <WebMethod()>
    Public Function IsFileLocked(ByVal idFichier As Long, ByVal userID As String) As Integer
        ' Returns 1 when locked and -1 when unlocked, so -1 here is a normal answer, not an error.
        ' The method has no Try block, so an exception from the lookups reaches the web service
        ' caller.
        m_logger.Debug("Début de la fonction IsFileLocked (AlroToWebDALService)")

        Dim ret As Integer

        Dim objsession As DALSession = GEDEntite.DALFactory.OpenSession()

        Using objsession
            Dim AlrotoUserName As String = String.Empty
            ' Within this file, only this method passes True as the second argument of
            ' GetAlrotoUserName.
            AlrotoUserName = GetAlrotoUserName(userID, True, objsession)
            If String.IsNullOrEmpty(AlrotoUserName) Then
                ret = -6
            Else

                Dim currentFile As Fichier = Fichier.GetFichier(idFichier, objsession)


                ' -4 is returned only when GetFichier gives back Nothing.
                If IsNothing(currentFile) Then
                    ret = -4
                ElseIf currentFile.EstVerrouille Then
                    ret = 1
                Else
                    ret = -1
                End If

            End If
        End Using

        Return ret

    End Function


End Class
