Imports System.Collections.Generic
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.GED

Imports GALMEZA.Weldarex.AlroTo.GED.BR
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Security.Principal
Imports System.Web.Security.AntiXss
Imports GALMEZA.AntiXSSProtection
Imports System.Threading
Imports GdPicture14

Imports GALMEZA.Weldarex.AlroTo.Commun.ExceptionSystem


Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' Retourne les propriétés et métadonnées d'un objet
    ''' </summary>
    ''' <param name="objectID">Id de l'objet concerné</param>
    ''' <param name="userID">Identifiant de l'utilisateur</param>
    ''' <param name="description">Description de l'objet</param>
    ''' <param name="codeClass">Code de classification</param>
    ''' <param name="UACode">Code de l'unité administrative</param>
    ''' <param name="rulerCode">Code de la RC</param>
    ''' <param name="confidentialityLevel">Niveau de confidentialité</param>
    ''' <param name="filename">Nom de fichier (uniquement pour un fichier)</param>
    ''' <param name="documentDate">Date du document (uniquement pour un fichier)</param>
    ''' <param name="draftFlag">Indicateur "Provisoire" (uniquement pour un fichier)</param>
    ''' <param name="metaNameList">Liste des noms des métadonnées</param>
    ''' <param name="metaValueList">Liste des valeurs des métadonnées</param>
    ''' <param name="getGIDDates">Booléen utilisé pour déterminer si l'on doit retourner les dates d'ouverture et de fermeture du GID</param>
    ''' <returns>Un entier représentant le résultat de l'opération ou un code d'erreur</returns>
    ''' <remarks>Retourne 1 lors d'un succès</remarks>
    Public Function GetObjectPropertiesAndMetadatas(ByVal objectID As Long, ByVal userID As String, ByRef description As String, ByRef codeClass As String, ByRef UACode As String, ByRef rulerCode As String, ByRef confidentialityLevel As String, ByRef filename As String, ByRef documentDate As String, ByRef draftFlag As Boolean, ByRef metaNameList() As String, ByRef metaValueList() As String, ByRef openingDate As String, ByRef closingDate As String, ByVal getGIDDates As Boolean) As Integer
        ' Returns 1 on success, -6 when the user ID resolves to no user name, -8 when the user
        ' lacks read permission on the object, and -1 when any exception is raised. Results come
        ' back through the ByRef parameters. metaNameList works in both directions: on entry it is
        ' an optional filter of metadata names, and on exit it holds the names actually returned,
        ' paired index by index with metaValueList.
        m_logger.Debug("Début de la fonction GetObjectPropertiesAndMetadata (AlroToWebDALService)")

        Dim returnValue As Integer = 1
        Dim newGEDObjet As GEDObjet = Nothing
        Dim newFichier As Fichier = Nothing
        Dim newDossier As Dossier = Nothing
        ' Every output is reset to empty or False first, so an early -6, -8 or -1 result leaves
        ' the caller with blank values rather than whatever was passed in.
        description = String.Empty
        UACode = String.Empty
        codeClass = String.Empty
        rulerCode = String.Empty
        confidentialityLevel = String.Empty
        filename = String.Empty
        documentDate = String.Empty
        draftFlag = False
        closingDate = String.Empty
        openingDate = String.Empty

        ' The caller's filter names are copied before the ByRef arrays are cleared below. When the
        ' copy stays empty, no filtering happens and every metadata entry of the object is
        ' returned.
        Dim metadataNameConfidentialityList As New List(Of String) ' On conserve les noms des métas que l'utilisateur peut voir c'est à dire que la confidentialité est 0.
        If (Not metaNameList Is Nothing AndAlso metaNameList.Count > 0) Then
            For Each itm As String In metaNameList
                metadataNameConfidentialityList.Add(itm) ' On conserve les noms des métas dont la confidentialité doit être appliquées et donc supperimés avant de quitter. Dans le cas où l'utilisateur peut les voir.
            Next
        End If
        ' Both output arrays stay Nothing unless at least one metadata entry passes the filter, so
        ' callers must treat Nothing as "no metadata".
        metaNameList = Nothing
        metaValueList = Nothing

        ' The Using block disposes the session on every exit path, including the early Return -8
        ' inside the Try.
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Using session

            Try

                Dim alrotoUserName As String = String.Empty

                '----------- Vérification de l'existence de l'utilisateur -----------
                alrotoUserName = Me.GetAlrotoUserName(userID, False, session)
                ' An empty or missing user name marks the caller as unknown. The code -6 skips all
                ' the reading below but still flows through to the single Return at the end.
                If String.IsNullOrEmpty(alrotoUserName) Then
                    returnValue = -6
                End If

                '----------- Exécution de la méthode -----------

                If returnValue = 1 Then

                    newGEDObjet = ObjetSysteme.GetObjet(objectID, session)
                    ' Read permission is checked for the resolved user name against the convention
                    ' that owns the object. The convention is loaded from the object's
                    ' IdConvention, so the same user can get different answers on objects of
                    ' different conventions.
                    If Not Me.GetAlrotoPrincipal(alrotoUserName, Convention.GetConvention(newGEDObjet.IdConvention, session), session).HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.LECTURE, newGEDObjet, True) Then
                        Return -8
                    End If
                    With newGEDObjet

                        description = .description

                        ' An id of zero or less means no administrative unit and leaves UACode
                        ' empty. Otherwise the unit is loaded only to read its Code.
                        If (.IdUniteAdministrative > 0) Then
                            UACode = UniteAdministrative.GetUniteAdministrative(session, .IdUniteAdministrative).Code
                        End If

                        ' The classification code and the rule code both hang under
                        ' CalendrierConservation, and each may be Nothing independently. Each is
                        ' therefore checked before its Code is read, and a missing one simply
                        ' leaves that output empty.
                        If Not (.CalendrierConservation Is Nothing) Then
                            If Not (.CalendrierConservation.CalendrierCodeClassification Is Nothing) Then
                                codeClass = .CalendrierConservation.CalendrierCodeClassification.Code
                            End If
                        End If

                        If Not (.CalendrierConservation Is Nothing) Then
                            If Not (.CalendrierConservation.CalendrierRegleConservation Is Nothing) Then
                                rulerCode = .CalendrierConservation.CalendrierRegleConservation.Code
                            End If
                        End If

                        ' The level is exposed only when the object has a confidentiality id above
                        ' zero; otherwise the output stays empty.
                        If (.IdConfidentiality > 0) Then
                            confidentialityLevel = .ConfidentialityLevel.ToString()
                        End If

                        'Chargement des métadonnées
                        Dim metaNameL As New List(Of String)
                        Dim metaValueL As New List(Of String)
                        ' Metadata instances are read in their stored order. The output arrays
                        ' keep that order, not the order of the caller's filter.
                        Dim InstanceMetadonneeL As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(session, objectID)
                        ' This flag starts True and is recalculated only when a filter exists.
                        ' With a filter, an entry is shown only if its Nom equals a filter name
                        ' exactly, since List(Of String).IndexOf uses ordinal comparison. Example:
                        ' the filter {"Auteur"} keeps an entry named "Auteur" but drops "auteur"
                        ' and "Sujet".
                        Dim metadataConfidentialityV = True ' On gère ou non la confidentialité des métas
                        For Each metadata As InstanceMetadonnee In InstanceMetadonneeL
                            ' Pour la gestion de l'affichage des confidentialités
                            If (metadataNameConfidentialityList.Count > 0) Then ' On refuse l'affichage de la métas si l'unilisateur n'a pas le droit.
                                metadataConfidentialityV = False
                                If (metadataNameConfidentialityList.IndexOf(metadata.Nom) > -1) Then
                                    metadataConfidentialityV = True
                                End If
                            End If
                            If (metadataConfidentialityV) Then
                                ' Gestion de la sécurisation des métadonnées avec des univers confidentialité
                                Dim conventionMetadata As Convention = Convention.GetConvention(newGEDObjet.IdConvention, session)
                                Dim alroToPrincipalMetadataConfidentiality As AlrotoPrincipal = Me.GetAlrotoPrincipal(userID, conventionMetadata, session)

                                ' Masking applies only when the convention enables security with
                                ' confidentiality and the user is not an administrator.
                                ' Administrators, and users of conventions without this setting,
                                ' get every value in clear.
                                If (conventionMetadata.Params.IsGenSecurWithConfidentiality AndAlso alroToPrincipalMetadataConfidentiality.IsAdministrator = False) Then

                                    'On cherche la Confidentialité de cette métadonnées
                                    Dim metadataModele As ModeleMetadonnee = ModeleMetadonnee.GetModeleMetadonnee(session, metadata.IDModeleMetadonnee)

                                    ' A metadata model with no confidentiality id (zero or less)
                                    ' is never masked, whatever the user's levels are.
                                    If (metadataModele.IdConfidentiality > 0) Then
                                        'Récupération de la confidentialitée associé à la métadonnée
                                        Dim metadataConfidentiality As Confidentiality = Confidentiality.GetConfidentiality(session, metadataModele.IdConfidentiality)
                                        'Récupération de l'univers de l'objet
                                        Dim ua As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(session, newGEDObjet.IdUniteAdministrative)

                                        ' The user's level is checked for the object's
                                        ' administrative unit against the level of the metadata's
                                        ' confidentiality. On failure, only the value is replaced
                                        ' by a fixed row of asterisks; the name is still returned,
                                        ' so the caller sees that the entry exists without its
                                        ' content. The replacement is written into the loaded
                                        ' instance itself.
                                        If Not alroToPrincipalMetadataConfidentiality.IsValidConfidentialityLevel(ua.Id, metadataConfidentiality.Level) Then
                                            'On remplace la valeur par des * pour qu'elle ne soit pas visible
                                            metadata.Valeur = "**************"
                                        End If
                                    End If

                                End If

                                'Gestion de la sécurisation des métadonnées avec des univers confidentialité : FIN

                                metaNameL.Add(metadata.Nom)
                                ' Names and values are appended together, so index i of one array
                                ' always matches index i of the other.
                                metaValueL.Add(metadata.Valeur)
                            End If
                        Next
                        ' Converting only when something was kept preserves the Nothing result for
                        ' an empty or fully filtered list.
                        If metaNameL.Count > 0 Then
                            metaNameList = metaNameL.ToArray
                            metaValueList = metaValueL.ToArray
                        End If
                    End With

                    ' File outputs are filled only for Fichier objects. GID dates are filled only
                    ' for DossierGID objects, and only when getGIDDates is True. Every other case
                    ' leaves these outputs at their reset values.
                    If newGEDObjet.Type = GEDObjetTypes.Fichier Then

                        ' The file is loaded separately from the generic object to reach its
                        ' current version's file name, its document date and its draft flag.
                        newFichier = Fichier.GetFichierSimple(objectID, session)
                        filename = newFichier.VersionCourrante.NomFichier

                        ' Comparing a Date with Nothing tests for the Date default value, so an
                        ' unset date leaves documentDate empty. Otherwise the date is formatted
                        ' with ToString under the current culture.
                        If (newFichier.DateDuDocument <> Nothing) Then
                            documentDate = newFichier.DateDuDocument.ToString
                        End If

                        draftFlag = newFichier.BrouillonFlag

                    ElseIf newGEDObjet.Type = GEDObjetTypes.DossierGID Then
                        If getGIDDates = True Then
                            ' The folder is loaded only when the dates were asked for, so callers
                            ' that pass False avoid this extra read.
                            newDossier = Dossier.GetDossierSimple(objectID, session)
                            If (newDossier.DateOuverture <> Nothing) Then
                                openingDate = newDossier.DateOuverture.ToString
                            End If

                            ' The same default-date test applies here: an unset closing date keeps
                            ' closingDate empty, while an opening date may still be filled.
                            If (newDossier.Datefermeture <> Nothing) Then
                                closingDate = newDossier.Datefermeture.ToString
                            End If
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Any exception ends as -1 and its cause is discarded. Outputs already assigned
                ' before the failure keep their values in the caller.
                returnValue = -1

            Finally

            End Try

        End Using

        ' This is the single exit for 1, -6 and -1; only the permission failure returns earlier.
        Return returnValue

    End Function

    ''' <summary>
    ''' Modifie les propriétés et métadonnées d'un document
    ''' </summary>
    ''' <param name="fileID">Id du fichier</param>
    ''' <param name="userID">Identifiant de l'utilisateur</param>
    ''' <param name="filename">Nouveau nom de fichier</param>
    ''' <param name="description">Nouvelle description</param>
    ''' <param name="UACode">Nouveau code de l'unité administrative</param>
    ''' <param name="rulerCode">Nouveau code de la RC</param>
    ''' <param name="confidentialityLevel">Nouveau niveau de confidentialité</param>
    ''' <param name="documentDate">Nouvelle date du document</param>
    ''' <param name="draftFlag">Nouvel indicateur "Provisoire"</param>
    ''' <param name="metaNameList">Liste des noms des métadonnées</param>
    ''' <param name="metaValueList">Liste des valeurs des métadonnées</param>
    ''' <returns>Un entier représentant le résultat de l'opération ou un code d'erreur</returns>
    ''' <remarks>Retourne 1 lors d'un succès</remarks>
    Public Function UpdateFilePropertiesAndMetadataFileTitle(ByVal fileID As Long, ByVal userID As String, ByVal filename As String, ByVal description As String, ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByVal documentDate As String, ByVal draftFlag As Boolean, ByVal metaNameList() As String, ByVal metaValueList() As String, ByVal fileTitle As String) As Integer
        ' Returns 1 on success, -6 for an unknown user, -8 without modification permission, -9
        ' when adding a new metadata entry fails, and -1 for any other exception. The steps run in
        ' order: resolve the user, load the file, check permission, rename the current version,
        ' set the properties, merge the metadata, save through the modification command, then
        ' create the metadata entries that did not exist yet.
        m_logger.Debug("Début de la fonction UpdateFilePropertiesAndMetadataFileTitle (AlroToWebDALService)")

        Dim returnValue As Integer = 1
        Dim currentFichier As Fichier = Nothing
        Dim fileConvention As Convention = Nothing

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Using session
            Try

                Dim alrotoUserName As String = String.Empty

                '----------- Vérification de l'existence de l'utilisateur -----------
                alrotoUserName = Me.GetAlrotoUserName(userID, False, session)

                If String.IsNullOrEmpty(alrotoUserName) Then
                    returnValue = -6
                End If

                If returnValue = 1 Then
                    Try
                        ' A failed load is caught here, so returnValue becomes -1 and the later
                        ' blocks, which all test for 1, are skipped instead of using a Nothing
                        ' file.
                        currentFichier = Fichier.GetFichier(fileID, session)
                    Catch ex As Exception
                        returnValue = -1
                    End Try
                End If

                '**************************************************************
                'Création du principal Alroto pour vérifier les droits 
                '*************************************************************
                Dim alroToPrincipal As AlrotoPrincipal = Nothing

                If returnValue = 1 Then
                    ' The principal is built for the convention that owns the file, so the
                    ' modification right depends on both the user and that convention.
                    fileConvention = Convention.GetConvention(currentFichier.IdConvention, session)
                    alroToPrincipal = Me.GetAlrotoPrincipal(alrotoUserName, fileConvention, session)

                    Try
                        ' An exception raised by the permission check is turned into -1, which
                        ' likewise blocks every change below.
                        If alroToPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, currentFichier, True) = False Then
                            returnValue = -8
                        End If
                    Catch ex As Exception
                        returnValue = -1
                    End Try
                End If
                '*************************************************************

                If returnValue = 1 Then
                    With currentFichier
                        ' A Nothing or empty filename keeps the current name, and an identical
                        ' name is skipped too. The version command therefore runs only on a real
                        ' rename, and it runs before the document properties are saved.
                        If (Not String.IsNullOrEmpty(filename)) Then
                            If (filename <> .VersionCourrante.NomFichier) Then
                                .VersionCourrante.NomFichier = filename
                                .VersionCourrante.UpdateObjProperties = True
                                Dim modifierVersionDocumentCommand As New GED.Command.ModifierVersionDocumentCommand(.VersionCourrante, alrotoUserName, session)
                                modifierVersionDocumentCommand.Executer()
                            End If
                        End If

                        ' The thread principal is set before the property changes, so any code run
                        ' later on this thread that reads Thread.CurrentPrincipal gets this user.
                        Thread.CurrentPrincipal = alroToPrincipal

                        ' Title and description are always overwritten, so passing Nothing or an
                        ' empty string clears them, unlike filename.
                        .Titre = fileTitle

                        .description = description

                        ' A string that does not parse as a date leaves DateDuDocument unchanged,
                        ' and so does a parsed value equal to the default Date.
                        If IsDate(documentDate) Then
                            If (CDate(documentDate) <> Nothing) Then
                                .DateDuDocument = CDate(documentDate)
                            End If
                        End If

                        .BrouillonFlag = draftFlag

                        ' ValidCodesExist fills these locals ByRef from the three codes. Each id
                        ' is applied below only when it comes back above zero, so a code that
                        ' yields no id keeps the file's current value.
                        Dim UAId As Long = 0
                        Dim CalendrierRegleConservationId As Long = 0
                        Dim ConfidentialiteId As Long = 0
                        Dim CalendrierRegleConservation As RegleConservation = Nothing
                        ValidCodesExist(.IdConvention, UACode, rulerCode, confidentialityLevel, UAId, CalendrierRegleConservationId, ConfidentialiteId, CalendrierRegleConservation, session, alroToPrincipal)
                        If (UAId > 0) Then
                            .IdUniteAdministrative = UAId
                        End If

                        If (CalendrierRegleConservationId > 0) Then
                            ' Missing parents are created before the assignment to avoid a null
                            ' reference. The new RegleConservation is then replaced at once by the
                            ' one returned from ValidCodesExist.
                            If .CalendrierConservation Is Nothing Then .CalendrierConservation = New Calendrier
                            If .CalendrierConservation.CalendrierRegleConservation Is Nothing Then .CalendrierConservation.CalendrierRegleConservation = New RegleConservation
                            .CalendrierConservation.CalendrierRegleConservation = CalendrierRegleConservation
                        End If

                        If (ConfidentialiteId > 0) Then
                            .IdConfidentiality = ConfidentialiteId
                        End If
                        '******************************************************
                        'Métadonnées
                        '******************************************************
                        'Logique suivi pour la gestion des métadonnées 
                        'modification des métadonnés et ajout si métadonnées 
                        'n'existe pas
                        '******************************************************
                        Dim metaNameL As New List(Of String)
                        Dim metaValueL As New List(Of String)
                        Dim InstanceMetadonneeL As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(session, currentFichier.ID)
                        Dim indexmetaValue As Integer = 0
                        Dim indexNewMetaValue As Integer = 0
                        ' Names that match an existing instance update its value in place; unknown
                        ' names are queued and created only after the document is saved. Values,
                        ' and queued names, are HTML-encoded by the AntiXSS service before
                        ' storage.
                        If Not (metaNameList Is Nothing) AndAlso metaNameList.Count > 0 Then

                            Dim metaUpdateList As New List(Of String)
                            ' metaUpdateList mirrors InstanceMetadonneeL position by position, so
                            ' an index found by name addresses the same instance in the list.
                            For Each metadata As InstanceMetadonnee In InstanceMetadonneeL
                                metaUpdateList.Add(metadata.Nom)
                            Next

                            For Each metadataname As String In metaNameList
                                If (Not String.IsNullOrEmpty(metadataname)) Then
                                    ' IndexOf returns the first instance with this exact name.
                                    ' When two stored instances share a name, every input with
                                    ' that name updates the first one.
                                    Dim index As Integer = metaUpdateList.IndexOf(metadataname)
                                    If index > -1 Then
                                        InstanceMetadonneeL(index).Valeur = AntiXSSProtectionService.EncodeHTML(metaValueList(indexmetaValue))
                                    Else
                                        metaNameL.Add(AntiXSSProtectionService.EncodeHTML(metadataname))
                                        metaValueL.Add(AntiXSSProtectionService.EncodeHTML(metaValueList(indexmetaValue)))
                                    End If
                                End If
                                ' The value index advances even for skipped empty names, which
                                ' keeps name i paired with value i. Example: names {"A", "", "B"}
                                ' with values {"1", "2", "3"} store "1" for A and "3" for B.
                                indexmetaValue += 1
                            Next
                        End If

                        '------------------------------ Modification de l'objet ------------------------------

                        'Gere l'historique
                        Dim modifierDocumentCommand As New GED.Command.ModifierDocumentCommand(currentFichier, InstanceMetadonneeL, session)

                        modifierDocumentCommand.Executer()

                        ' New entries go through AddMetadataToObject, which opens its own session
                        ' and checks the user and the permission again from userID. The first
                        ' failure stops the loop with -9 and keeps earlier additions. Example:
                        ' with three new names where the second is rejected, the first stays added
                        ' and the third is never tried.
                        If metaNameL.Count > 0 Then
                            For Each metadataname As String In metaNameL
                                Dim addMetaReturn As Integer = Me.AddMetadataToObject(userID, currentFichier.ID, metadataname, metaValueL(indexNewMetaValue))
                                If addMetaReturn < 0 Then
                                    returnValue = -9
                                    Exit For
                                End If
                                indexNewMetaValue += 1
                            Next
                        End If
                    End With
                End If

            Catch ex As Exception
                ' Any exception here ends as -1, and this method itself performs no rollback of
                ' steps already executed by the commands.
                returnValue = -1

            Finally

            End Try
        End Using

        Return returnValue

    End Function


    ''' <summary>
    ''' Modifie les propriétés et métadonnées d'un document
    ''' </summary>
    ''' <param name="fileID">Id du fichier</param>
    ''' <param name="userID">Identifiant de l'utilisateur</param>
    ''' <param name="filename">Nouveau nom de fichier</param>
    ''' <param name="description">Nouvelle description</param>
    ''' <param name="UACode">Nouveau code de l'unité administrative</param>
    ''' <param name="rulerCode">Nouveau code de la RC</param>
    ''' <param name="confidentialityLevel">Nouveau niveau de confidentialité</param>
    ''' <param name="documentDate">Nouvelle date du document</param>
    ''' <param name="draftFlag">Nouvel indicateur "Provisoire"</param>
    ''' <param name="metaNameList">Liste des noms des métadonnées</param>
    ''' <param name="metaValueList">Liste des valeurs des métadonnées</param>
    ''' <returns>Un entier représentant le résultat de l'opération ou un code d'erreur</returns>
    ''' <remarks>Retourne 1 lors d'un succès</remarks>
    Public Function UpdateFilePropertiesAndMetadataFileTitle2(ByVal fileID As Long, ByVal userID As String, ByVal filename As String, ByVal description As String, ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByVal documentDate As String, ByVal draftFlag As Boolean, ByVal metaNameList() As String, ByVal metaValueList() As String, ByVal fileTitle As String) As Integer
        ' Same contract and steps as UpdateFilePropertiesAndMetadataFileTitle. It differs in two
        ' ways: every parameter is logged at Debug level, and repeated metadata names are matched
        ' so that several stored instances with the same name can each receive their own value.
        m_logger.Debug("Début de la fonction UpdateFilePropertiesAndMetadataFileTitle2 (AlroToWebDALService)")

        m_logger.Debug("Paramètre fileID :" & fileID.ToString())
        m_logger.Debug("Paramètre userID :" & userID)
        m_logger.Debug("Paramètre filename :" & filename)
        m_logger.Debug("Paramètre description :" & description)
        m_logger.Debug("Paramètre UACode :" & UACode)
        m_logger.Debug("Paramètre fileID :" & fileID.ToString())
        m_logger.Debug("Paramètre rulerCode :" & rulerCode)
        m_logger.Debug("Paramètre confidentialityLevel :" & confidentialityLevel)
        m_logger.Debug("Paramètre documentDate :" & documentDate)
        m_logger.Debug("Paramètre draftFlag :" & draftFlag.ToString())
        ' Items are joined with a "-" after each one for the log. A Nothing array logs as an empty
        ' string.
        Dim metanameTraces As String = ""
        If metaNameList IsNot Nothing Then
            For Each itm As String In metaNameList
                metanameTraces &= itm & "-"
            Next
        End If
        Dim metaValueTraces As String = ""
        If metaValueList IsNot Nothing Then
            For Each itm As String In metaValueList
                metaValueTraces &= itm & "-"
            Next
        End If

        m_logger.Debug("Paramètre metaNameList :" & metanameTraces)
        m_logger.Debug("Paramètre metaValueList :" & metaValueTraces)
        m_logger.Debug("Paramètre fileTitle :" & fileTitle)

        Dim returnValue As Integer = 1
        Dim currentFichier As Fichier = Nothing
        Dim fileConvention As Convention = Nothing

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Using session
            Try

                Dim alrotoUserName As String = String.Empty

                '----------- Vérification de l'existence de l'utilisateur -----------
                alrotoUserName = Me.GetAlrotoUserName(userID, False, session)

                If String.IsNullOrEmpty(alrotoUserName) Then
                    returnValue = -6
                End If

                If returnValue = 1 Then
                    Try
                        ' As above, a failed load turns into -1 and skips every later block.
                        currentFichier = Fichier.GetFichier(fileID, session)
                    Catch ex As Exception
                        returnValue = -1
                    End Try
                End If

                '**************************************************************
                'Création du principal Alroto pour vérifier les droits 
                '*************************************************************
                Dim alroToPrincipal As AlrotoPrincipal = Nothing

                If returnValue = 1 Then
                    fileConvention = Convention.GetConvention(currentFichier.IdConvention, session)
                    alroToPrincipal = Me.GetAlrotoPrincipal(alrotoUserName, fileConvention, session)

                    Try
                        If alroToPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, currentFichier, True) = False Then
                            returnValue = -8
                        End If
                    Catch ex As Exception
                        returnValue = -1
                    End Try
                End If
                '*************************************************************

                If returnValue = 1 Then
                    With currentFichier
                        If (Not String.IsNullOrEmpty(filename)) Then
                            ' Same rule as above: the version command runs only for a non-empty
                            ' name that differs from the current one.
                            If (filename <> .VersionCourrante.NomFichier) Then
                                .VersionCourrante.NomFichier = filename
                                .VersionCourrante.UpdateObjProperties = True
                                Dim modifierVersionDocumentCommand As New GED.Command.ModifierVersionDocumentCommand(.VersionCourrante, alrotoUserName, session)
                                modifierVersionDocumentCommand.Executer()
                            End If
                        End If

                        Thread.CurrentPrincipal = alroToPrincipal

                        .Titre = fileTitle

                        .description = description

                        If IsDate(documentDate) Then
                            If (CDate(documentDate) <> Nothing) Then
                                .DateDuDocument = CDate(documentDate)
                            End If
                        End If

                        .BrouillonFlag = draftFlag

                        Dim UAId As Long = 0
                        Dim CalendrierRegleConservationId As Long = 0
                        Dim ConfidentialiteId As Long = 0
                        Dim CalendrierRegleConservation As RegleConservation = Nothing
                        ' Same code resolution as above; an id that comes back at zero leaves the
                        ' matching property untouched.
                        ValidCodesExist(.IdConvention, UACode, rulerCode, confidentialityLevel, UAId, CalendrierRegleConservationId, ConfidentialiteId, CalendrierRegleConservation, session, alroToPrincipal)
                        If (UAId > 0) Then
                            .IdUniteAdministrative = UAId
                        End If

                        If (CalendrierRegleConservationId > 0) Then
                            If .CalendrierConservation Is Nothing Then .CalendrierConservation = New Calendrier
                            If .CalendrierConservation.CalendrierRegleConservation Is Nothing Then .CalendrierConservation.CalendrierRegleConservation = New RegleConservation
                            .CalendrierConservation.CalendrierRegleConservation = CalendrierRegleConservation
                        End If

                        If (ConfidentialiteId > 0) Then
                            .IdConfidentiality = ConfidentialiteId
                        End If
                        '******************************************************
                        'Métadonnées
                        '******************************************************
                        'Logique suivi pour la gestion des métadonnées 
                        'modification des métadonnés et ajout si métadonnées 
                        'n'existe pas
                        '******************************************************
                        Dim metaNameL As New List(Of String)
                        Dim metaValueL As New List(Of String)
                        Dim InstanceMetadonneeL As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(session, currentFichier.ID)
                        Dim indexmetaValue As Integer = 0
                        Dim indexNewMetaValue As Integer = 0
                        If Not (metaNameList Is Nothing) AndAlso metaNameList.Count > 0 Then

                            Dim metaUpdateList As New List(Of String)
                            For Each metadata As InstanceMetadonnee In InstanceMetadonneeL
                                metaUpdateList.Add(metadata.Nom)
                            Next

                            For Each metadataname As String In metaNameList
                                If (Not String.IsNullOrEmpty(metadataname)) Then
                                    Dim index As Integer = -1
                                    ' Matching first searches from the position of the current
                                    ' input entry, so when input order follows stored order, the
                                    ' instance at the same position is preferred. The bound check
                                    ' keeps the start within what IndexOf accepts; a start equal
                                    ' to Count is allowed and finds nothing.
                                    If indexmetaValue <= metaUpdateList.Count Then
                                        index = metaUpdateList.IndexOf(metadataname, indexmetaValue)
                                    End If
                                    ' When nothing matches from that position onward, the search
                                    ' restarts from the beginning of the list.
                                    If index = -1 Then
                                        index = metaUpdateList.IndexOf(metadataname)
                                    End If
                                    If index > -1 Then
                                        ' The matched slot is set to Nothing so the same instance
                                        ' cannot be matched twice. Example: stored {"Ref", "Ref"}
                                        ' and input names {"Ref", "Ref"} with values {"x", "y"}:
                                        ' the first search finds index 0, the second starts at 1
                                        ' and finds index 1, so the stored values become "x" and
                                        ' "y". A non-empty name never matches a cleared slot.
                                        metaUpdateList(index) = Nothing
                                        InstanceMetadonneeL(index).Valeur = AntiXSSProtectionService.EncodeHTML(metaValueList(indexmetaValue))
                                    Else
                                        metaNameL.Add(AntiXSSProtectionService.EncodeHTML(metadataname))
                                        metaValueL.Add(AntiXSSProtectionService.EncodeHTML(metaValueList(indexmetaValue)))
                                    End If
                                End If
                                ' The value index also serves as the search start above, so it
                                ' must advance for every input entry, including skipped ones.
                                indexmetaValue += 1
                            Next
                        End If

                        '------------------------------ Modification de l'objet ------------------------------

                        'Gere l'historique
                        Dim modifierDocumentCommand As New GED.Command.ModifierDocumentCommand(currentFichier, InstanceMetadonneeL, session)

                        modifierDocumentCommand.Executer()

                        If metaNameL.Count > 0 Then
                            For Each metadataname As String In metaNameL
                                ' indexNewMetaValue walks metaValueL in step with metaNameL, since
                                ' both were appended together during the merge.
                                Dim addMetaReturn As Integer = Me.AddMetadataToObject(userID, currentFichier.ID, metadataname, metaValueL(indexNewMetaValue))
                                If addMetaReturn < 0 Then
                                    returnValue = -9
                                    Exit For
                                End If
                                indexNewMetaValue += 1
                            Next
                        End If
                    End With
                End If

            Catch ex As Exception
                returnValue = -1

            Finally

            End Try
        End Using

        Return returnValue

    End Function

    ''' <summary>
    ''' Ajoute une métadonnée à un objet
    ''' </summary>
    ''' <param name="userID">Identifiant de l'utilisateur</param>
    ''' <param name="objectID">Id de l'objet</param>
    ''' <param name="metaName">Nom de la métadonnée</param>
    ''' <param name="metaValue">Valeur de la métadonnée</param>
    ''' <returns>Un entier représentant le résultat de l'opération ou un code d'erreur</returns>
    ''' <remarks>Retourne 1 lors d'un succès</remarks>
    Public Function AddMetadataToObject(ByVal userID As String, ByVal objectID As Long, ByVal metaName As String, ByVal metaValue As String) As Integer
        ' Returns 1 on success. Error codes: -6 unknown user; -8 no modification right; -1 unknown
        ' metadata name or any exception; -2 value not among the active list values; -3 unique
        ' model already present on the object; -4 value failing its type check; -5 model not
        ' allowed for this object type. All checks run before the transaction starts, so a
        ' rejected call writes nothing.
        m_logger.Debug("Début de la fonction AddMetadataToObject (AlroToWebDALService)")

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        Using session
            Try

                Dim alrotoUserName As String = Me.GetAlrotoUserName(userID, False, session)
                If String.IsNullOrEmpty(alrotoUserName) Then
                    Return -6
                End If

                ' The light object is loaded only to find its convention for the permission check.
                ' It is loaded again further down to read its type and title.
                Dim objetDroits As GEDObjet = ObjetSysteme.GetObjetSimple(objectID, session)
                Dim alroToPrincipal As AlrotoPrincipal = Me.GetAlrotoPrincipal(alrotoUserName, Convention.GetConvention(objetDroits.IdConvention, session), session)
                If alroToPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, objetDroits, True) = False Then
                    Return -8
                End If

                ' The model is looked up from metaName. When no model is found, the method returns
                ' -1 and creates nothing.
                Dim modeleMeta As ModeleMetadonnee = ModeleMetadonnee.FetchModeleMetadonneeTitle(session, metaName)

                If (modeleMeta Is Nothing) Then
                    Return -1
                Else

                    ' For list models, the value must equal one of the model's values, compared in
                    ' lower case with the stored value trimmed, and that value must be active. An
                    ' inactive match is passed over and the search goes on. The stored spelling
                    ' then replaces the input: "ROUGE" matching "Rouge" is saved as "Rouge". A
                    ' Nothing metaValue raises an exception here and ends as -1.
                    If (modeleMeta.Type = MetadataTypes.ListeValeurs OrElse modeleMeta.Type = MetadataTypes.ListeValeurs) Then

                        Dim isMetaFound As Boolean = False
                        Dim valeurList As ModeleMetadonneeValeurList = modeleMeta.ValeurList(False, False)
                        If (Not valeurList Is Nothing) Then
                            Dim metaValueLower As String = metaValue.ToLower
                            For Each Valeur As ModeleMetadonneeValeur In valeurList
                                If (Valeur.Valeur.Trim.ToLower = metaValueLower) Then
                                    If (Valeur.IsActive()) Then
                                        metaValue = Valeur.Valeur
                                        isMetaFound = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' A list model with no value list, or with no active match, gives -2.
                        If isMetaFound = False Then
                            Return -2
                        End If

                    End If

                    ' Uniqueness is checked by model id, not by name, across all instances of the
                    ' object. Any existing instance of the model blocks a second one with -3.
                    If (modeleMeta.Unique = True) Then

                        Dim metadataL As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeList(session, objectID)

                        For Each metadata As InstanceMetadonnee In metadataL
                            If metadata.IDModeleMetadonnee = modeleMeta.Id Then
                                Return -3
                            End If
                        Next

                    End If

                    Select Case modeleMeta.Type

                        ' An empty integer value becomes "0". Otherwise the text must pass
                        ' IsNumeric, and when Taille is above zero, the text length must not
                        ' exceed it. Example: with Taille 3, "999" passes and "1000" returns -4.
                        Case MetadataTypes.Entier

                            If (String.IsNullOrEmpty(metaValue)) Then
                                metaValue = "0"
                            End If
                            If (IsNumeric(metaValue)) Then
                                If (modeleMeta.Taille > 0) Then
                                    If (metaValue.Length > modeleMeta.Taille) Then
                                        Return -4
                                    End If
                                End If
                            Else
                                Return -4
                            End If

                        ' An empty date becomes "00:00:00", which IsDate accepts as a time-only
                        ' value. Any other text must parse as a date or the result is -4. Other
                        ' metadata types get no value check here.
                        Case MetadataTypes.Date_
                            If (String.IsNullOrEmpty(metaValue)) Then
                                metaValue = "00:00:00"
                            End If
                            If (IsDate(metaValue) = False) Then
                                Return -4
                            End If

                    End Select

                    Dim ObjetSimple As GEDObjet = ObjetSysteme.GetObjetSimple(objectID, session)

                    ' Each of the four object types tested here has its own applicability flag on
                    ' the model. Object types other than these four are not checked.
                    If (ObjetSimple.Type = GEDObjetTypes.Fichier AndAlso modeleMeta.ApplyToFile = False) Then
                        Return -5
                    End If
                    If (ObjetSimple.Type = GEDObjetTypes.Dossier AndAlso modeleMeta.ApplyToFolder = False) Then
                        Return -5
                    End If
                    If (ObjetSimple.Type = GEDObjetTypes.DossierGID AndAlso modeleMeta.ApplyToImdFolder = False) Then
                        Return -5
                    End If
                    If (ObjetSimple.Type = GEDObjetTypes.EMail AndAlso modeleMeta.ApplyToEmail = False) Then
                        Return -5
                    End If

                    ' The instance takes its name and type from the model, so the stored name uses
                    ' the model's spelling rather than metaName.
                    Dim newInstance As New InstanceMetadonnee

                    newInstance.IdObjetProprietaire = objectID
                    newInstance.Nom = modeleMeta.Nom
                    newInstance.Type = modeleMeta.Type
                    newInstance.IDModeleMetadonnee = modeleMeta.Id

                    ' Upper-casing happens after validation, so list matching and the length check
                    ' saw the original case.
                    If (modeleMeta.UpperCase) Then
                        metaValue = metaValue.ToUpper
                    End If
                    newInstance.Valeur = metaValue

                    ' A transaction is started only if the session has none and committed only if
                    ' one is open. The instance, the event and the history row are therefore saved
                    ' together, or rolled back together in the Catch.
                    If (session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                        session.BeginTransaction()
                    End If

                    newInstance.Save(session)

                    ' The event is logged against the object's id and title. Its IdEvenement links
                    ' the optional history row below.
                    Dim loggedEvent As Evenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.AjoutMetadonnee, ObjetSimple.ID, GEDEntiteTypes.GEDObjet, ObjetSimple.Titre, session)

                    'Si on n'a aucune clé dans le fichier de parametre c'est que 
                    'le client souhaite tracer l'historique même si cela crée énormement de données
                    If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

                        ' The history row records the model's name as the column title and the
                        ' final stored value, after any upper-casing.
                        Dim historyEntry As New History
                        historyEntry.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
                        historyEntry.ColumnValue = newInstance.Valeur
                        historyEntry.ColumnTitle = newInstance.Nom
                        historyEntry.IdEvenement = loggedEvent.IdEvenement
                        historyEntry.Save(session)

                    End If

                    ' A transaction that was already open before this method began is committed
                    ' here too, since only the state is tested.
                    If (session.TransactionState = DALSession.TransactionStates.InTransaction) Then
                        session.CommitTransaction()
                    End If

                End If

            Catch ex As Exception

                ' A rollback happens only if a transaction was open when the failure occurred.
                ' Every exception ends as -1.
                If (session.TransactionState = DALSession.TransactionStates.InTransaction) Then
                    session.RollbackTransaction()
                End If
                Return -1

            Finally

            End Try
        End Using

        ' This line is reached only when every check passed and the save completed without an
        ' exception.
        Return 1

    End Function

End Class
