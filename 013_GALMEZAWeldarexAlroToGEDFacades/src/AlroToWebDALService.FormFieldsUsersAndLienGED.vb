Imports System.Security.Claims
Imports System.Web.Script.Serialization
Imports GALMEZA.Weldarex.AlroTo
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Ced.Dto
Imports GALMEZA.Weldarex.AlroTo.GED.Facades.Form

Partial Public Class AlroToWebDALService

#Region " Fields "

#End Region

    ''' <summary>
    ''' Builds the merge-field labels of a dynamic form, each shaped "Label (Code)", and returns
    ''' them through lstMergeFields. Returns 1 on success and -1 on any exception, which is logged.
    ''' The array stays Nothing when the form has no fields or an error occurs.
    ''' </summary>
    Public Function GetListOfFormMergeFields(ByVal idForm As Long,
                                             ByRef lstMergeFields() As String) As Long

        ' Reset first so that a caller never keeps a stale array after a failure or an empty form.
        lstMergeFields = Nothing
        Dim ret As Long = 1

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim lstInternalLabelsCode = New List(Of String)
        Try
            Dim lstFields = New SortableBindingList(Of DynamicFormControl)
            Dim objForm As DynamicForm = (New GALMEZA.Weldarex.AlroTo.GED.Facades.Form.DynamicFormFacade).Get(idForm, objSession)
            ' The convention is taken from the form's own system object, so the bilingual settings
            ' used below belong to the convention that owns the form.
            Dim objConvention = Convention.GetConvention(ObjetSysteme.GetObjetSimple(idForm, objSession).IdConvention, objSession)
            lstFields = objForm.Controls
            Dim listOfSorting = New List(Of SortCriteria)

            ' Sorting by label ascending before the loop makes the output alphabetical by label,
            ' and any second-language entry follows directly after the entry it derives from.
            listOfSorting.Add(New SortCriteria("Label", System.ComponentModel.ListSortDirection.Ascending))
            lstFields.SortList(listOfSorting)

            For Each formField As DynamicFormControl In lstFields

                ' Every field gets this base entry; the bilingual branches below can only add a
                ' second entry after it.
                lstInternalLabelsCode.Add(formField.Label & " (" & formField.Code & ")")

                ' Only a bilingual convention lets a field contribute a second-language entry;
                ' otherwise the list holds exactly one entry per field.
                If objConvention.Params.IsBilingualCouncil Then
                    Dim fld As DynamicFormControl

                    If formField.IsEditable Then
                        ' An editable field gets a second-language entry unless it is a button, a
                        ' signature, or the convention's credit certificate code, compared
                        ' case-insensitively. A custom-search field qualifies only when AddLang2
                        ' is True.
                        If formField.ControlType <> Commun.Enums.ControlTypeEnum.Bouton AndAlso formField.ControlType <> Commun.Enums.ControlTypeEnum.Signature AndAlso
                            formField.Code.ToLower <> objConvention.Params.CreditCertifCode.ToLower AndAlso
                            ((formField.ControlType = Commun.Enums.ControlTypeEnum.RecherchePersonnalisee AndAlso formField.AddLang2 = True) OrElse
                                 formField.ControlType <> Commun.Enums.ControlTypeEnum.RecherchePersonnalisee) Then

                            fld = formField
                            ' Appends an underscore and the lowercased first two letters of
                            ' CSP_Language_2; for example "Fr-CA" turns code "NOM" into "NOM_fr".
                            ' A language value shorter than two characters makes Substring throw,
                            ' and the method then returns -1.
                            fld.Code &= "_" & objConvention.Params.CSP_Language_2.Substring(0, 2).ToLower
                            lstInternalLabelsCode.Add(formField.Label & " (" & formField.Code & ")")
                        End If
                    Else
                        ' A non-editable calculated field follows the same suffix rule as an
                        ' editable field.
                        If formField.ControlType = Commun.Enums.ControlTypeEnum.Calculated Then

                            fld = formField
                            fld.Code &= "_" & objConvention.Params.CSP_Language_2.Substring(0, 2).ToLower

                            lstInternalLabelsCode.Add(formField.Label & " (" & formField.Code & ")")
                        Else

                            ' Other read-only fields map to a translated merge-field code through
                            ' AlroToUtils, chosen by the exact second-language value. Any value
                            ' other than "En-US" or "Fr-CA" adds no second entry.
                            Dim mergeFieldCode As String = String.Empty
                            If objConvention.Params.CSP_Language_2 = "En-US" Then
                                mergeFieldCode = AlroToUtils.GetMergeFieldEnglishCode(formField.Code)
                                lstInternalLabelsCode.Add(formField.Label & " (" & mergeFieldCode & ")")
                            ElseIf objConvention.Params.CSP_Language_2 = "Fr-CA" Then
                                mergeFieldCode = AlroToUtils.GetMergeFieldFrenchCode(formField.Code)
                                lstInternalLabelsCode.Add(formField.Label & " (" & mergeFieldCode & ")")
                            End If
                        End If

                    End If
                End If

            Next
            If lstInternalLabelsCode.Count > 0 Then
                lstMergeFields = lstInternalLabelsCode.ToArray
            End If

        Catch ex As Exception
            m_logger.[Error]("Fonction GetListOfFormMergeFields, l'erreur suivante est survenu : " & ex.Message)
            ret = -1
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns 1 when the user, resolved to the internal AlroTo name, holds the role in the
    ''' principal built for the given convention. Returns -1 when the user lacks the role or when
    ''' any lookup throws.
    ''' </summary>
    Public Function UserIsInRole(ByVal userName As String, ByVal conventionID As Integer, ByVal role As String) As Long

        Dim result As Long = -1

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()

        Try

            Dim currentConvention As Convention = Convention.GetConvention(conventionID, objSession)
            ' The incoming name is translated with the external-authentication flag set to True
            ' before the principal is built.
            Dim internalUserName As String = GetAlrotoUserName(userName, True, objSession)
            Dim principal As AlrotoPrincipal = GetAlrotoPrincipal(internalUserName, currentConvention, objSession)
            If principal.IsInRole(role) Then
                result = 1
            End If

        Catch ex As Exception
            m_logger.Error("Fonction IsInRole, l'erreur suivante est survenu : " & ex.Message)
            result = -1
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Writes one event to an object's history through GestionnaireEvenements. Returns 1 once the
    ''' call completes and -1 if it throws.
    ''' </summary>
    Public Function AddHistoryToFile(ByVal typeEvenement As TypeEvenement, ByVal fileId As Long, ByVal typeObjet As GEDEntiteTypes, fileTitle As String, userName As String) As Long
        Dim result As Long = -1

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()

        Try

            GestionnaireEvenements.LoguerEvenement(typeEvenement, fileId, GEDEntiteTypes.Document, fileTitle, objSession, userName)

            result = 1

        Catch ex As Exception
            m_logger.Error("Fonction AddHistoryToFile, l'erreur suivante est survenu : " & ex.Message)
            result = -1
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns 1 when GraphDataManager finds a stored token for the user. It returns -1 both when
    ''' the lookup gives Nothing and when it throws, so a caller cannot tell those two cases apart.
    ''' </summary>
    Public Function UserHasMicrosoft365Token(ByVal userName As String) As Long
        Dim result As Long = -1
        Try
            Dim user365token = (New GraphDataManager).GetUserToken(userName)
            If user365token Is Nothing Then
                result = -1
            Else
                result = 1
            End If
        Catch ex As Exception
            m_logger.Error("Fonction UserHasMicrosoft365Token, l'erreur suivante est survenu : " & ex.Message)
            result = -1
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns 1 only when appSettings contain the key "AzureActiveDirectory" with the value
    ''' "TRUE". A missing key, any other value, or an exception gives -1.
    ''' </summary>
    Public Function EnvironementUsingAzureAD() As Long
        Dim result As Long = -1
        Try
            ' The AllKeys check comes first, so a missing key short-circuits AndAlso before the
            ' value is read.
            If System.Configuration.ConfigurationManager.AppSettings.AllKeys.Contains("AzureActiveDirectory") AndAlso System.Configuration.ConfigurationManager.AppSettings("AzureActiveDirectory") = "TRUE" Then
                result = 1
            End If
        Catch ex As Exception
            m_logger.Error("Fonction EnvironementUsingAzureAD, l'erreur suivante est survenu : " & ex.Message)
            result = -1
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Resolves a mail address to the unique AlroTo user name through UserData and hands it back in
    ''' userName. 1 only means the lookup ran without throwing; -1 means it threw.
    ''' </summary>
    Public Function GetAlroToUserNameUsingMail(ByVal mail As String, ByRef userName As String) As Long

        Dim result As Long = -1

        Try

            Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()

            userName = Commun.UserData.GetUniqueUserNameViaMail(objSession, mail, False)
            result = 1
        Catch ex As Exception
            m_logger.Error("Fonction EnvironementUsingAzureAD, l'erreur suivante est survenu : " & ex.Message)
            result = -1
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Reads the e-mail of a login from the ASP.NET Membership provider. Returns an empty string
    ''' when the user is unknown or the lookup throws.
    ''' </summary>
    Public Function GetAlroToUserMail(ByVal userLogin As String) As String

        Dim result As String = String.Empty

        Try

            Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim currentUser = System.Web.Security.Membership.GetUser(userLogin)
            If currentUser IsNot Nothing Then
                result = currentUser.Email
            End If

        Catch ex As Exception
            m_logger.Error("Fonction GetAlroToUserMail, l'erreur suivante est survenu : " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' When Azure AD is on or the "ActiveDirectory" setting equals "TRUE", the login is returned
    ''' unchanged. Otherwise it is mapped to the internal AlroTo user name.
    ''' </summary>
    Public Function GetExternalUserName(ByVal login As String, ByVal hasExternalAuthentification As Boolean) As String

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession()
        Dim result As String = String.Empty
        If EnvironementUsingAzureAD() = 1 OrElse System.Configuration.ConfigurationManager.AppSettings("ActiveDirectory") = "TRUE" Then
            result = login
        Else

            result = GetAlrotoUserName(login, hasExternalAuthentification, objSession)
        End If

        Return result
    End Function


    ''' <summary>
    ''' Linear scan that returns True as soon as a rule in the list has the given ID. It returns
    ''' False for an empty list or when nothing matches.
    ''' </summary>
    Public Function ValidateIfCodeClassForRule(ByVal objSession As DALSession, ByVal idRegle As Long, objReglesList As RegleConservationList) As Boolean
        For Each regle In objReglesList
            If idRegle = regle.ID Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Applies a retention rule, picked by code within the convention, to a set of files and
    ''' folders, after checking the user's modify permission on each object. Returns 1 on success,
    ''' -6 for an unknown user, -7 when the convention or principal fails to load, and -4 when the
    ''' rule is missing, inactive or not allowed by an object's classification. Returns -8 for a
    ''' missing permission, -14 for a failure while checking, and -1 otherwise.
    ''' </summary>
    Public Function UpdateObjectsRule(ByVal objectsID() As Long, ByVal userID As String, ByVal rulerCode As String, ByVal conventionID As Integer) As Integer
        m_logger.Debug("Début de la fonction UpdateFolderPropertiesAndMetadata (UpdateObjectsRule)")
        Dim returnCode As Integer = 1
        Dim cnv As Convention = Nothing

        Dim regleID As Long = 0
        Dim objRegleConservation As RegleConservation = Nothing
        Dim objPrincipal As AlrotoPrincipal = Nothing
        Dim objSession As DALSession = Nothing
        Dim objsList As New List(Of GEDObjet)
        Dim internalUserName As String = String.Empty
        Try

            objSession = GEDEntite.DALFactory.OpenSession()
            internalUserName = GetAlrotoUserName(userID, False, objSession)
            If String.IsNullOrEmpty(internalUserName) Then
                returnCode = -6
            End If

            If returnCode = 1 Then
                Try
                    cnv = Convention.GetConvention(conventionID, objSession)
                    objPrincipal = GetAlrotoPrincipal(internalUserName, cnv, objSession)
                    ' Assigning the thread principal makes any code on this thread that reads
                    ' Thread.CurrentPrincipal see this user for the rest of the call.
                    Threading.Thread.CurrentPrincipal = objPrincipal
                Catch ex As Exception
                    ' Any failure while loading the convention or the principal ends up as the -7
                    ' code below.
                    cnv = Nothing
                End Try
                If cnv Is Nothing Then
                    returnCode = -7
                End If
            End If

            ' A null, blank, or "AUCUNE" code (in any case) leaves regleID at 0, which means no
            ' rule is assigned.
            If returnCode = 1 AndAlso Not rulerCode Is Nothing AndAlso Not String.IsNullOrEmpty(rulerCode.Trim) AndAlso Not rulerCode.ToUpper = "AUCUNE" Then
                Try
                    objRegleConservation = RegleConservation.GetIdRegleConservation(rulerCode, conventionID, objSession)
                Catch ex As Exception
                    objRegleConservation = Nothing
                End Try
                If objRegleConservation Is Nothing OrElse Not objRegleConservation.IsActive Then
                    ' This path leaves the method immediately with -4, before any permission check
                    ' or update happens.
                    Return -4
                End If
                regleID = objRegleConservation.ID

            End If

            ' vérification des droits (4B) modification sur les objets
            If returnCode = 1 Then
                Try
                    Dim objList As GEDObjet
                    For Each objectID In objectsID
                        objList = ObjetSysteme.GetObjet(objectID, objSession)
                        Try
                            ' Once one object fails the check, returnCode stays -8. Later objects
                            ' are still visited, but none are added to objsList and the update
                            ' phase never runs.
                            If Not objPrincipal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.MODIFICATION, objList, True) Then
                                returnCode = -8
                            End If
                        Catch ex As Exception
                            returnCode = -1
                        End Try

                        If returnCode = 1 Then
                            ' When regleID is 0, OrElse skips the classification check, so
                            ' objRegleConservation (still Nothing) is not read there. Otherwise
                            ' the rule must appear among the rules of the object's classification
                            ' code.
                            If regleID = 0 OrElse ValidateIfCodeClassForRule(objSession, objRegleConservation.ID, objList.CalendrierConservation.CalendrierCodeClassification.ListeRegleConservation) Then
                                objsList.Add(objList)
                            Else
                                returnCode = -4
                                Exit For
                            End If
                        End If
                    Next

                Catch ex As Exception
                    returnCode = -14
                End Try
            End If

            ' Updates run only when every object passed both checks. A failure on one object sets
            ' -1, but the loop still continues with the remaining objects.
            If returnCode = 1 Then
                For Each objList As GEDObjet In objsList
                    If objList.Type = GEDObjetTypes.Fichier Then
                        Try
                            Dim fileObj As Fichier = Fichier.GetFichier(objList.ID, objSession)
                            ' A file is rewritten only when a rule was chosen; with regleID 0,
                            ' files are left untouched.
                            If regleID > 0 Then
                                If (fileObj.CalendrierConservation Is Nothing) Then
                                    fileObj.CalendrierConservation = New Calendrier
                                End If
                                If (fileObj.CalendrierConservation.CalendrierRegleConservation Is Nothing) Then
                                    fileObj.CalendrierConservation.CalendrierRegleConservation = New RegleConservation
                                End If
                                ' This assignment replaces whatever rule the calendar held; the
                                ' two Nothing checks above only make sure the calendar object
                                ' exists first.
                                fileObj.CalendrierConservation.CalendrierRegleConservation = objRegleConservation

                                Dim modifierCommand As New ModifierDocumentCommand(fileObj, Nothing, objSession)

                                modifierCommand.Executer()
                            End If
                        Catch ex As Exception
                            returnCode = -1
                        End Try
                    ElseIf objList.Type = GEDObjetTypes.Dossier Then
                        Try

                            Dim dossierObj As Dossier = Dossier.GetDossier(objList.ID, objSession)
                            Dim classificationScheme As CodeClassification = dossierObj.CalendrierConservation.CalendrierCodeClassification

                            If regleID > 0 Then
                                If (dossierObj.CalendrierConservation Is Nothing) Then
                                    dossierObj.CalendrierConservation = New Calendrier
                                End If
                                If (dossierObj.CalendrierConservation.CalendrierRegleConservation Is Nothing) Then
                                    dossierObj.CalendrierConservation.CalendrierRegleConservation = New RegleConservation
                                End If
                                dossierObj.CalendrierConservation.CalendrierRegleConservation = objRegleConservation
                            End If

                            ' A folder is saved even when no rule was chosen, and the internal
                            ' user name is passed to the command.
                            Dim modifierCommand As New ModifierDossierCommand(dossierObj, internalUserName, Nothing, Nothing, Nothing, objSession)
                            modifierCommand.Executer()
                        Catch ex As Exception
                            returnCode = -1
                        End Try
                    End If
                Next
            End If

        Catch ex As Exception
            Return -1
        End Try

        Return returnCode
    End Function

    ''' <summary>
    ''' Serializes every GED link as a JSON array of objects with NoLien and Description into
    ''' lstInfos; with no links the result is an empty array. Returns 1, or -1 after logging an
    ''' exception.
    ''' </summary>
    Public Function GetListOfLienGED(ByRef lstInfos As String) As Integer
        Dim ret As Integer = 1
        Dim lstAuroraLiens As New SortableBindingList(Of AuroraAlroToLien)
        Dim lstLiens As New List(Of SerializableLienGED)
        Try
            lstAuroraLiens = AuroraAlroToLien.FetchAuroraAlroToLienList(GEDEntite.DALFactory.OpenSession)
            If lstAuroraLiens.Count > 0 Then
                For Each auroraLien As AuroraAlroToLien In lstAuroraLiens
                    lstLiens.Add(New SerializableLienGED() With {.NoLien = auroraLien.NoLien, .Description = auroraLien.DescriptionLien})
                Next
            End If


            Dim jss As New JavaScriptSerializer()

            lstInfos = jss.Serialize(lstLiens)
        Catch ex As Exception
            m_logger.Error("Fonction GetListOfLienGED, l'erreur suivante est survenu : " & ex.Message)
            ret = -1

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Looks up a GED link by number and returns its folder structure and its metadata definitions
    ''' as two JSON arrays. Returns -2 when the link is not found and -1 on an exception.
    ''' </summary>
    Public Function GetLienGEDInfos(ByVal noLien As String, ByRef lstStructures As String, ByRef lstMetadonnees As String) As Integer
        Dim ret As Integer = 1
        Dim lien As AuroraAlroToLien = Nothing
        Dim objSession As DALSession = Nothing
        Try
            objSession = GEDEntite.DALFactory.OpenSession()
            ' A fetch that throws is swallowed and treated like a missing link, which produces -2.
            Try
                lien = AuroraAlroToLien.FetchAuroraAlroToLienByNumber(objSession, noLien)
            Catch ex As Exception

            End Try


            If lien IsNot Nothing Then
                Dim jss As New JavaScriptSerializer()

                '-------------- Structures --------------
                Dim lstAuroraStructures As SortableBindingList(Of AuroraAlroToStructure) = AuroraAlroToStructure.FetchAuroraAlroToStructureListByLien(objSession, lien.Id)
                ' Each structure entry is copied into a serializable DTO holding its level, fixed
                ' text and variable.
                Dim lst As New List(Of JsonAuroraAlroToStrutucture)
                Dim jsonStructure As JsonAuroraAlroToStrutucture = Nothing
                For Each auroraStructure As AuroraAlroToStructure In lstAuroraStructures
                    jsonStructure = New JsonAuroraAlroToStrutucture
                    jsonStructure.Niveau = auroraStructure.Niveau
                    jsonStructure.TexteFixe = auroraStructure.TexteFixe
                    jsonStructure.Variable = auroraStructure.Variable
                    lst.Add(jsonStructure)
                Next
                Dim res As String = jss.Serialize(lst)
                lstStructures = res


                '-------------- Metadonnees --------------
                Dim lstAuroraMetadonnees As SortableBindingList(Of AuroraAlroToMetadonnee) = AuroraAlroToMetadonnee.FetchAuroraAlroToMetadonneeListByLien(objSession, lien.Id)
                ' These DTOs carry the mandatory flag, title, type and size.
                ' UpdateFilesMetadatasFromLienGED deserializes the same DTO type, with a value
                ' added, and checks it against these definitions.
                Dim lstMetadonnee As New List(Of JsonAuroraAlroToMetadonnee)
                Dim jsonMetadonnee As JsonAuroraAlroToMetadonnee = Nothing
                For Each auroraMetadonnee As AuroraAlroToMetadonnee In lstAuroraMetadonnees
                    jsonMetadonnee = New JsonAuroraAlroToMetadonnee
                    jsonMetadonnee.Obligatoire = auroraMetadonnee.Obligatoire
                    jsonMetadonnee.TitreMetadonnee = auroraMetadonnee.TitreMetadonnee
                    jsonMetadonnee.TypeMetadonnee = auroraMetadonnee.TypeMetadonnee
                    jsonMetadonnee.TailleMetadonnee = auroraMetadonnee.TailleMetadonnee
                    lstMetadonnee.Add(jsonMetadonnee)
                Next
                Dim res2 As String = jss.Serialize(lstMetadonnee)
                lstMetadonnees = res2

            Else
                ret = -2
            End If

        Catch ex As Exception
            m_logger.Error("Fonction GetLienGEDInfos, l'erreur suivante est survenu : " & ex.Message)
            ret = -1
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Uploads the bytes to the Azure storage configured for the link and returns the generated
    ''' blob key in fileId. Returns 1 on success and -1 on failure.
    ''' </summary>
    Public Function AddAttachmentsWithLienGED(ByVal userID As String, ByVal fileData() As Byte, ByVal noLien As Integer, ByRef fileId As String) As Long

        Dim result As Long = -1

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            ' The stream wraps fileData directly and is opened read-only (writable False).
            Using fileMemoryStream = New IO.MemoryStream(fileData, False)
                Try
                    Dim strGuid As String = Guid.NewGuid.ToString
                    ' When a tenant context is set, the key is prefixed with the tenant ID, giving
                    ' "T1/" followed by the GUID for a tenant "T1". Without a tenant context, the
                    ' key is the bare GUID.
                    If TenantContextService.Current IsNot Nothing Then
                        strGuid = String.Format("{0}/{1}", TenantContextService.Current.TenantID, strGuid)
                    End If
                    ' fileId is assigned before the upload, so it already holds the key even when
                    ' the upload fails and the method returns -1.
                    fileId = strGuid
                    ' config is used only for the debug log, but a failure while loading it still
                    ' lands in the Catch and gives -1.
                    Dim config As AzureStorageConfig = AzureStorageConfig.GetAzureStorageConfig(objSession, noLien)
                    m_logger.Debug($"Container Azure : {config.Container}")

                    Dim azureHandler As AzureStorageHandler = New AzureStorageHandler(objSession, noLien)
                    ' The async upload runs on the thread pool, and Wait blocks until it finishes.
                    ' A failure surfaces as an exception that the Catch below handles.
                    System.Threading.Tasks.Task.Run(Async Function()
                                 Await azureHandler.UploadStream(strGuid, fileMemoryStream)
                             End Function).Wait()

                    result = 1
                Catch ex As Exception
                    m_logger.[Error]($"Fonction {NameOf(AddAttachmentsWithLienGED)} : une erreur est survenue : {ex}")
                    result = -1
                End Try
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Deletes the blob stored under fileId from the Azure storage configured for the link.
    ''' </summary>
    Public Function DeleteAttachmentsWithLienGED(ByVal userID As String, ByVal noLien As Integer, ByVal fileId As String) As Long

        Dim result As Long = -1

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Try
                Dim config As AzureStorageConfig = AzureStorageConfig.GetAzureStorageConfig(objSession, noLien)
                m_logger.Debug($"Container Azure : {config.Container}")
                Dim azureHandler As AzureStorageHandler = New AzureStorageHandler(objSession, noLien)
                Try
                    azureHandler.DeleteStream(fileId)
                Catch ex As Exception
                    result = -1
                End Try

                result = 1
            Catch ex As Exception
                m_logger.[Error]($"Fonction {NameOf(GetAttachmentsWithLienGED)} : une erreur est survenue : {ex}")
                result = -1
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Downloads the blob stored under fileId from the link's storage into fileData. Returns 1 on
    ''' success, and -1 with fileData set to Nothing when no stream comes back or anything throws.
    ''' </summary>
    Public Function GetAttachmentsWithLienGED(ByVal userID As String, ByVal noLien As Integer, ByVal fileId As String, ByRef fileData() As Byte) As Long

        Dim result As Long = -1

        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Try
                Dim config As AzureStorageConfig = AzureStorageConfig.GetAzureStorageConfig(objSession, noLien)
                m_logger.Debug($"Container Azure : {config.Container}")
                Dim azureHandler As AzureStorageHandler = New AzureStorageHandler(objSession, noLien)
                ' GetAwaiter.GetResult blocks on the async download and rethrows its exception
                ' unwrapped, so the Catch logs the original error.
                Dim memStream As IO.Stream = azureHandler.GetStream(fileId).GetAwaiter.GetResult
                ' A VB Using block accepts Nothing and then skips disposal, which lets the null
                ' check sit inside it.
                Using memStream
                    If memStream Is Nothing Then
                        m_logger.Warn($"{NameOf(GetAttachmentsWithLienGED)} : Aucun stream retourné pour fileId='{fileId}'.")
                        fileData = Nothing
                        Return -1
                    End If
                    ' BuildByteArray turns the stream's content into the byte array returned to
                    ' the caller.
                    fileData = AlroToUtils.BuildByteArray(memStream)
                End Using

                result = 1
            Catch ex As Exception
                m_logger.[Error]($"Fonction {NameOf(GetAttachmentsWithLienGED)} : une erreur est survenue : {ex}")
                fileData = Nothing
                result = -1
            End Try
        End Using

        Return result

    End Function


End Class
