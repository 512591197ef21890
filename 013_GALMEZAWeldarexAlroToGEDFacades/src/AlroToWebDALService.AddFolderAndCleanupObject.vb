Imports System.Web.Services
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Web
Imports System.Configuration
Imports System.Threading
Imports System.Web.Script.Services


Partial Public Class AlroToWebDALService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Creates a folder under folderId, or a GID folder when typeOfFolder is "0", and returns the
    ''' new folder's ID or a negative code. The codes are: -7 unknown convention, -6 unknown user,
    ''' -8 no add permission, -3, -4 or -5 from ValidCodesExist, -2 on DossierGIDUnitAdmException,
    ''' and -1 for other errors. Each stage runs only while the result is still 0, so the first
    ''' failing stage decides the code.
    ''' </summary>
    <WebMethod()> Public Function AddNewFolderWithSecurity(ByVal userID As String, ByVal conventionID As Long, ByVal folderId As Long, ByVal typeOfFolder As String, ByVal title As String, ByVal description As String, ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByVal openingDate As String, ByVal closingDate As String, ByVal financialYear As String, ByVal state As String, ByVal copy As String, ByVal verifSecurity As Boolean, ByVal getMetadataFromParent As Boolean) As Long
        m_logger.Debug("Début de la fonction AddNewFolderWithSecurity (AlroToWebDALService)")
        Dim username As String = Nothing
        Dim NewObjectType As GEDObjetTypes = GEDObjetTypes.Dossier
        Dim metadatasList As InstanceMetadonneeList = Nothing
        Dim objCalendar As Calendrier = Nothing
        ' Nothing on a Long is 0. Every later stage tests for 0 to mean that no earlier stage has
        ' failed.
        Dim strNewFolder As Long = Nothing
        m_logger.Debug("Fonction AddNewFolderWithSecurity : Avant OpenSession")

        ' Using calls the session's Dispose on every exit from this block. That releases this
        ' holder, and the connection closes only when no other holder or transaction is left.
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession()
            Dim objFolder As Dossier = Nothing
            Dim currentConvention As Convention = Nothing
            Dim objRuler As RegleConservation = Nothing
            Dim principal As AlrotoPrincipal = Nothing
            Dim UnitAdminID As Long = Nothing
            Dim RulerID As Long = Nothing
            Dim ConfidentialityID As Long = Nothing
            Dim squenceByConvention As Boolean = Nothing

            Try
                ' Only the exact string "0" selects a GID folder. Any other value, including
                ' Nothing, keeps a plain folder.
                If typeOfFolder = "0" Then
                    NewObjectType = GEDObjetTypes.DossierGID
                End If

                'Get current convention
                Try
                    ' Lookup errors are only logged here. A failed lookup leaves currentConvention
                    ' as Nothing, which the check below turns into -7.
                    m_logger.Debug("Fonction AddNewFolderWithSecurity : Avant GetConvention")
                    currentConvention = Convention.GetConvention(conventionID, objSession)
                    m_logger.Debug("Fonction AddNewFolderWithSecurity : Avant currentConvention.Params.IsActivationNoSeqFichier")
                    ' The sequence flag comes from the convention's GID-folder setting, but it is
                    ' applied further down only to plain folders.
                    squenceByConvention = currentConvention.Params.IsActivationNoSeqDossierGid
                Catch ex As Exception
                    m_logger.Error("Fonction AddNewFolderWithSecurity, erreur lors de GetConvention : " & ex.ToString)
                End Try


                If currentConvention Is Nothing Then
                    strNewFolder = -7
                    m_logger.Debug("Fonction AddNewFolderWithSecurity : Pas de convention trouvé l'id suivant : " + conventionID.ToString)
                End If

                'Get parent's meta-data
                If strNewFolder = 0 Then
                    m_logger.Debug("Fonction AddNewFolderWithSecurity, avant GetInfoParentFolder, userID : " + userID + " FolderID : " + folderId.ToString)
                    ' username, metadatasList and objCalendar are passed in as well. If username
                    ' is still empty after this call, the result becomes -6 and no later stage
                    ' runs.
                    GetInfoParentFolder(userID, folderId, objSession, NewObjectType, metadatasList, objCalendar, username, False, getMetadataFromParent)
                    If String.IsNullOrEmpty(username) Then
                        strNewFolder = -6
                        m_logger.Debug("Fonction AddNewFolderWithSecurity : Pas d'utilisateur pour le UserID " + userID.ToString)
                    End If
                End If

                'Get Sygedprincipal object for user
                If strNewFolder = 0 Then
                    m_logger.Debug("Fonction AddNewFolderWithSecurity, avant GetGetAlrotoPrincipal pour le username : " + username.ToString)
                    ' This principal is used for the permission check, for the PARAM_USER defaults
                    ' in ValidCodesExist, and as the thread's principal during creation.
                    principal = GetAlrotoPrincipal(username, currentConvention, objSession)
                End If

                If strNewFolder = 0 Then
                    If verifSecurity Then
                        Try
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, avant GetDossier1 pour le folderID : " + folderId.ToString)
                            ' With verifSecurity, the parent folder is loaded and the principal
                            ' must hold AJOUT permission on it. An exception in the load or the
                            ' check gives -1 rather than -8.
                            objFolder = Dossier.GetDossier(folderId, objSession)
                            If Not principal.HasPermissions(GALMEZA.Weldarex.AlroTo.Commun.ACL.PermissionType.AJOUT, objFolder, True) Then
                                strNewFolder = -8
                                m_logger.Debug("Fonction AddNewFolderWithSecurity, pas les autorisations pour le folderID : " + folderId.ToString)
                            End If
                        Catch ex As Exception
                            strNewFolder = -1
                            m_logger.Error("Erreur dans la fonction AddNewFolderWithSecurity dans le GetDossier1 pour la raison suivante : " + ex.Message)
                        End Try
                    End If
                End If


                ' Assign meta-data values
                If strNewFolder = 0 Then
                    m_logger.Debug("Fonction AddNewFolderWithSecurity, avant ValidCodesExist pour l'unité adm : " + UACode + ", la règle : " + rulerCode + " et le niveau de confidentialité : " + confidentialityLevel)
                    ' ValidCodesExist returns 0 or a negative code, so its result goes straight
                    ' into the result. When it returns 0, it has also filled UnitAdminID, RulerID,
                    ' ConfidentialityID and objRuler through its ByRef parameters.
                    strNewFolder = ValidCodesExist(conventionID, UACode, rulerCode, confidentialityLevel, UnitAdminID, RulerID, ConfidentialityID, objRuler, objSession, principal)
                End If

                'Create new folder
                If strNewFolder = 0 Then
                    'assign current principal to the current thread
                    Thread.CurrentPrincipal = principal
                    If principal.CurrentConvention.Params.IsGenSecurOnState Then
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, avant SetStateInSecurityOnState")
                        ' The calendar's state is set from the principal only when the convention
                        ' ties security to state. The explicit state argument below can still
                        ' override it for plain folders.
                        SetStateInSecurityOnState(principal, objCalendar)
                    End If
                    objFolder = New Dossier(NewObjectType)
                    With objCalendar
                        ' A rule found by ValidCodesExist replaces the calendar's rule. The code
                        ' "AUCUNE", in any case, sets an empty RegleConservation. Any other case
                        ' leaves the calendar's rule as it was.
                        If RulerID > 0 Then
                            .CalendrierRegleConservation = objRuler
                        Else
                            If RulerID = 0 AndAlso rulerCode IsNot Nothing AndAlso rulerCode.ToUpper = "AUCUNE" Then
                                .CalendrierRegleConservation = New RegleConservation
                            End If
                        End If
                        ' State and copy type are applied only to plain folders; a GID folder
                        ' keeps the calendar's values.
                        If objFolder.Type = GEDObjetTypes.Dossier Then
                            If Not String.IsNullOrEmpty(state) Then
                                state = state.Trim.ToUpper
                                ' The state is trimmed and upper-cased: "A" gives active, "SA"
                                ' semi-active and "INA" inactive. Any other value leaves the
                                ' calendar's state unchanged.
                                If state = "A" OrElse state = "SA" OrElse state = "INA" Then
                                    If state = "A" Then
                                        .Etat = EtatsCalendrier.Actif
                                    Else
                                        If state = "SA" Then
                                            .Etat = EtatsCalendrier.SEMI_ACTIF
                                        Else
                                            .Etat = EtatsCalendrier.Inactif
                                        End If
                                    End If
                                End If
                            End If
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.Etat : " + state)

                            If Not String.IsNullOrEmpty(copy) Then
                                ' "P" or "S", in any case, picks a primary or secondary copy. The
                                ' digital variant is used only when the convention manages digital
                                ' copies and the rule's digital copy of that kind has an
                                ' active-delay ID above 0. Any other letter leaves the copy type
                                ' unchanged.
                                If copy.ToUpper = "P" Then
                                    If currentConvention.Params.ManageNumericCopy Then
                                        If .CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
                                            .TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                                        Else
                                            .TypeExemplaire = ExemplaireTypes.PRIMAIRE
                                        End If
                                    Else
                                        .TypeExemplaire = ExemplaireTypes.PRIMAIRE
                                    End If

                                ElseIf copy.ToUpper = "S" Then
                                    If currentConvention.Params.ManageNumericCopy Then
                                        If .CalendrierRegleConservation.ExemplaireNumeriqueSecondaire.IDDelaisActif > 0 Then
                                            .TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE
                                        Else
                                            .TypeExemplaire = ExemplaireTypes.Secondaire
                                        End If
                                    Else
                                        .TypeExemplaire = ExemplaireTypes.Secondaire
                                    End If
                                End If
                            End If
                            m_logger.Debug("Fonction AddNewFileWithSecurity, objFolder.TypeExemplaire : " + copy)
                        End If
                    End With
                    With objFolder
                        .IDParent = folderId
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.IDParent : " + folderId.ToString)
                        .IdConvention = conventionID
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.IdConvention : " + .IdConvention.ToString)
                        .Titre = title
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.Titre : " + .Titre.ToString)
                        .description = description
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.description : " + .description.ToString)
                        .CreerPar = username
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.CreerPar : " + .CreerPar.ToString)
                        .ModifiePar = username
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.ModifiePar : " + .ModifiePar.ToString)
                        If objFolder.Type = GEDObjetTypes.Dossier Then
                            ' A plain folder always gets the administrative unit, even 0 when no
                            ' unit was resolved. Confidentiality is set only when an ID above 0
                            ' was resolved, so otherwise the folder keeps its own value.
                            .IdUniteAdministrative = UnitAdminID
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.IdUniteAdministrative : " + .IdUniteAdministrative.ToString)
                            If ConfidentialityID > 0 Then
                                .IdConfidentiality = ConfidentialityID
                            End If
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.IdConfidentiality : " + .IdConfidentiality.ToString)

                            ' A date is used only if it parses and is not the default date value.
                            ' Otherwise the opening date becomes today, and the closing date is
                            ' left unset.
                            If IsDate(openingDate) AndAlso CDate(openingDate) <> Nothing Then
                                .DateOuverture = CDate(openingDate)
                            Else
                                .DateOuverture = System.DateTime.Today
                            End If
                            If IsDate(closingDate) AndAlso CDate(closingDate) <> Nothing Then
                                .Datefermeture = CDate(closingDate)
                            End If
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, avant fonction pour créer l'année finacière. Date ouverture : " + .DateOuverture.ToString + " date de fermeture : " + .Datefermeture.ToString)
                            If Not String.IsNullOrEmpty(financialYear) Then
                                ' The financial year is taken only in the form of four digits, a
                                ' dash, then four digits: 9 characters, a dash at index 4, and
                                ' numeric once the dash is removed. Any other form is ignored and
                                ' may be derived below.
                                If financialYear.Length = 9 Then
                                    If financialYear(4) = "-" AndAlso IsNumeric(financialYear.Remove(4, 1)) Then
                                        .AnneeFinanciere = financialYear
                                    End If
                                End If
                            End If
                        End If
                        ' The calendar must be attached here, because the financial-year and
                        ' sequence steps below read it through CalendrierConservation.
                        .CalendrierConservation = objCalendar
                        ' Ajout de cette condition afin de pouvoir calculer l'année finacière par calcule sur la règle si demandé.
                        ' Retourne aucune si pas de règle ou calcule sur la règle.
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, avant fonction pour créer l'année finacière si la règle calcule par année financière.")
                        If objFolder.Type = GEDObjetTypes.Dossier Then
                            If String.IsNullOrEmpty(.AnneeFinanciere) Then
                                ' When no financial year was given, the rule is reloaded by its
                                ' ID. If the rule applies its calendar parameters, and its date
                                ' basis for the current state is the financial year, the year is
                                ' derived from the opening date. The active state is checked
                                ' against CalCalDatPhyASA and the other states against
                                ' CalCalDatPhySAI. An opening year Y gives "Y-(Y+1)".
                                If .CalendrierConservation IsNot Nothing AndAlso _
                                    .CalendrierConservation.CalendrierRegleConservation IsNot Nothing AndAlso _
                                   .CalendrierConservation.CalendrierRegleConservation.ID > 0 Then
                                    Dim objRegleConservation As RegleConservation = _
                                     RegleConservation.GetRegleConservation(.CalendrierConservation.CalendrierRegleConservation.ID, objSession)
                                    If objRegleConservation IsNot Nothing AndAlso objRegleConservation.ApplyParamRulerCalDates Then
                                        If (.CalendrierConservation.Etat = EtatsCalendrier.Actif AndAlso objRegleConservation.CalCalDatPhyASA = parametresdateValidationDossierPhysique.AnneFinanciere) OrElse _
                                        (.CalendrierConservation.Etat <> EtatsCalendrier.Actif AndAlso objRegleConservation.CalCalDatPhySAI = parametresdateValidationDossierPhysique.AnneFinanciere) Then
                                            .AnneeFinanciere = .DateOuverture.Year.ToString + "-" + (.DateOuverture.Year + 1).ToString
                                            m_logger.Debug("Fonction AddNewFolderWithSecurity, Année financière par calcule sur la règle et objFolder.AnneeFinanciere : " + .AnneeFinanciere.ToString)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If squenceByConvention AndAlso objFolder.Type = GEDObjetTypes.Dossier Then
                            ' With sequence numbering on, a plain folder whose calendar has a
                            ' classification code above 0 gets the next number from the calendar
                            ' DAL. The convention's sequence mask and its global-sequence option
                            ' are passed along.
                            If .CalendrierConservation.CalendrierCodeClassification.ID > 0 Then
                                Dim daoCalendar As ICalendrierDAL = _
                            DirectCast(GALMEZA.Weldarex.AlroTo.Commun.GedEntite.DALFactory.GetDAL(objSession, "Calendrier"), ICalendrierDAL)
                                .CalendrierConservation.NumeroSequence = daoCalendar.GetNextNumeroSequence(.CalendrierConservation.CalendrierCodeClassification.ID, -1, -1, -1, currentConvention.Params.MasqueSequence, _
                                currentConvention.Params.OpNoSequenceGlobal)
                                m_logger.Debug("Fonction AddNewFolderWithSecurity, objFolder.CalendrierConservation.NumeroSequence : " + .CalendrierConservation.NumeroSequence.ToString)
                            End If
                        End If
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, avant compléter info du calendrier")
                        ' CompleterInfoCalendrier runs after every field is set, since it receives
                        ' the finished folder and the convention.
                        .CalendrierConservation.CompleterInfoCalendrier(
                            objFolder, conventionID, objSession)
                    End With
                    ' The folder save and the metadata writes share one session transaction. It is
                    ' committed only after both succeed.
                    If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                        objSession.BeginTransaction()
                    End If
                    m_logger.Debug("Fonction AddNewFolderWithSecurity, avant d'ajouter le dossier dans la BD.")
                    objFolder.Save(objSession)
                    m_logger.Debug("Fonction AddNewFolderWithSecurity, le fichier suivant à été ajouté a AlroTo : " + objFolder.ID.ToString)
                    ' The saved folder's ID replaces the 0 and becomes the result.
                    strNewFolder = objFolder.ID

                    ' Copy the meta-data from the parent
                    If Not metadatasList Is Nothing Then
                        ' sauvegarder une copie des métadonnées originales
                        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse _
                           ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                            m_logger.Debug("Fonction AddNewFolderWithSecurity, avant conserver l'historique des métadonnées au dossier.")
                            ' This branch runs when the ConserverHistoriqueDetaille setting is
                            ' absent or exactly "TRUE". For example, "true" or "FALSE" skips the
                            ' history copy, but the metadata are still saved below.
                            metadatasList.ConserverHistoriqueMetaDonneeCreation(objSession, objFolder.IdCreatedEvent)
                        End If
                        m_logger.Debug("Fonction AddNewFolderWithSecurity, avant d'ajouter les métadonnées au dossier.")
                        ' The parent's metadata are stored as a set on the new folder, tied to the
                        ' folder's creation event.
                        metadatasList.SaveListAsMetadataSet(objSession, objFolder.ID, objFolder.IdCreatedEvent)
                    End If
                    ' Fin de la copie des métadonnées originales
                    If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                        objSession.CommitTransaction()
                    End If
                End If
            Catch ex As DossierGIDUnitAdmException
                ' Si l'unité administrative du dossier GID n'est pas pareille à celle du dossier à créer, retourner l'erreur -2 pour avertir les clients.
                m_logger.Error("Fonction AddNewFileWithSecurity, le fichier n'a pas la même unité administrative que le dossier GID dans laquelle vous ajouter le fichier.")
                ' Rolling back here undoes the folder save and any metadata written before the
                ' failure.
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If
                strNewFolder = -2
            Catch ex As Exception
                m_logger.Error("Fonction AddNewFolderWithSecurity, l'erreur suivante est survenu : " + ex.Message)
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If
                strNewFolder = -1
            Finally
                ' The objects loaded or built above are disposed whether or not the creation
                ' succeeded. This happens before Using releases the session. objFolder is either
                ' the parent loaded for the permission check or the new folder.
                If objFolder IsNot Nothing Then
                    objFolder.Dispose()
                End If
                If objRuler IsNot Nothing Then
                    objRuler.Dispose()
                End If
                If currentConvention IsNot Nothing Then
                    currentConvention.Dispose()
                End If
                If objCalendar IsNot Nothing Then
                    objCalendar.Dispose()
                End If
                If metadatasList IsNot Nothing Then
                    metadatasList.Dispose()
                End If
            End Try
        End Using
        m_logger.Debug("Fonction AddNewFileWithSecurity, le resultat est : " + strNewFolder.ToString)
        Return strNewFolder
    End Function

    ''' <summary>
    ''' Resolves the three request codes into IDs for the convention. It returns 0 on success, or
    ''' -3, -4 or -5 for the first code that cannot be used. The ByRef outputs are reset to 0 and
    ''' Nothing first, so codes after a failing one stay unset.
    ''' </summary>
    Private Function ValidCodesExist(ByVal conventionID As Long, ByVal UACode As String, ByVal rulerCode As String, ByVal confidentialityLevel As String, ByRef unitAdmID As Long, ByRef rulerID As Long, ByRef confidentialityID As Long, ByRef objRuler As RegleConservation, ByVal objSession As DALSession, ByVal principal As AlrotoPrincipal) As Long
        m_logger.Debug("Début de la fonction ValidCodesExist (AlroToWebDALService)")
        objRuler = Nothing

        unitAdmID = 0
        rulerID = 0
        confidentialityID = 0


        ' A non-blank code other than "PARAM_USER", in any case, must name an active
        ' administrative unit. A lookup exception counts as not found and gives -3. "PARAM_USER"
        ' takes the principal's default unit when it is above 0. A blank code leaves 0.
        If Not UACode Is Nothing AndAlso Not String.IsNullOrEmpty(UACode.Trim) AndAlso Not UACode.ToUpper = "PARAM_USER" Then
            ' Utilisation de la méthode getunitAdminByCode au lieu de GetAllUnitAdmin et chercher dans un query
            Dim objUnitAdmin As UniteAdministrative = Nothing
            Try
                objUnitAdmin = UniteAdministrative.GetUnitAdminByCode(objSession, UACode, conventionID)
            Catch ex As Exception 'Unit Admin not found, error
            End Try

            If objUnitAdmin Is Nothing OrElse Not objUnitAdmin.IsActive() Then
                Return -3
            Else
                unitAdmID = objUnitAdmin.Id
            End If
        Else
            If Not UACode Is Nothing AndAlso UACode.ToUpper = "PARAM_USER" AndAlso principal.SecurityUnitAdmDefault > 0 Then
                unitAdmID = principal.SecurityUnitAdmDefault
            End If
        End If

        ' A non-blank rule code other than "AUCUNE" must name an active rule, or the result is -4.
        ' "AUCUNE" or a blank code leaves rulerID at 0 and objRuler as Nothing. The caller then
        ' uses rulerCode itself to tell "AUCUNE" apart.
        If Not rulerCode Is Nothing AndAlso Not String.IsNullOrEmpty(rulerCode.Trim) AndAlso rulerCode.ToUpper <> "AUCUNE" Then
            ' Utilisation de la méthode getregleconservation au lieu de GetAllRC et chercher dans un query
            Try
                objRuler = RegleConservation.GetIdRegleConservation(rulerCode, conventionID, objSession)
            Catch ex As Exception
            End Try
            If objRuler Is Nothing OrElse Not objRuler.IsActive Then
                Return -4
            Else
                rulerID = objRuler.ID
            End If
        End If

        If confidentialityLevel IsNot Nothing AndAlso Not String.IsNullOrEmpty(confidentialityLevel.Trim) AndAlso confidentialityLevel.ToUpper <> "PARAM_USER" Then
            Try
                Dim objConfidentiality As Confidentiality = Nothing
                Try
                    ' The level must convert with CInt. For example, "abc" throws, which leaves
                    ' Nothing and gives -5, while "2" looks up level 2.
                    objConfidentiality = Confidentiality.GetConfidentialityByLevel(objSession, CInt(confidentialityLevel))
                Catch ex As Exception
                End Try
                If objConfidentiality Is Nothing Then
                    Return -5
                Else
                    confidentialityID = objConfidentiality.IDConfidentiality
                End If
            Catch ex As Exception
                Return -5
            End Try
        Else
            ' "PARAM_USER" takes the principal's default confidentiality when it is above 0. A
            ' blank level leaves confidentialityID at 0, so the caller does not set it.
            If confidentialityLevel IsNot Nothing AndAlso confidentialityLevel.ToUpper = "PARAM_USER" AndAlso principal.ConfidentialityDefault > 0 Then
                confidentialityID = principal.ConfidentialityDefault
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Deletes an object in the archival database
    ''' </summary>
    <WebMethod()> Public Function CleanupObjectWithSecurity(ByVal userID As String, ByVal objectId As Long, ByVal verifUser As Boolean, ByVal verifSecurity As Boolean, ByVal permanentlyDelete As Boolean) As Integer
        ' Deletes an object and returns 1 on success. The other results are: -6 unknown user when
        ' verifUser is set, -2 a file reserved by someone, -3 a locked-children error, -4 another
        ' children error, and -1 any other error.
        m_logger.Debug("Début de la fonction CleanupObjectWithSecurity")
        ' 1 is the success value. Only the early returns and the Catch blocks replace it.
        Dim intResultat As Integer = 1
        Using objSession As DALSession = GEDEntite.DALFactory.OpenSession
            Try
                Dim strCurrentUser As String = String.Empty
                ' Without verifUser, strCurrentUser stays empty and is still passed to the
                ' principal and reservation checks below.
                If verifUser Then
                    strCurrentUser = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(strCurrentUser) Then
                        ' An early return still leaves through Using, so the session holder is
                        ' released.
                        Return -6
                    End If
                End If

                Dim obj As GEDObjet = ObjetSysteme.GetObjet(objectId, objSession)

                If verifSecurity Then
                    Dim curConvention As Convention = Convention.GetConvention(obj.IdConvention, objSession)
                    ' With verifSecurity, the principal for the object's own convention is
                    ' attached to the object before deletion.
                    obj.AlrotoPrincipal = GetAlrotoPrincipal(strCurrentUser, _
                                                           curConvention, _
                                                           objSession)
                End If

                ' A transaction already running on this session is rolled back before the
                ' reservation check, so the deletion runs in its own transaction, begun below.
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If

                If obj.Type = GEDObjetTypes.Fichier Then
                    ' Any valid reservation counted for the file stops the deletion with -2 before
                    ' anything is changed.
                    Dim nbValidReservation As Integer = IsFileLocked2(obj.ID, strCurrentUser)
                    ' Le fichier est utilisé par un autre utilisateur.
                    If nbValidReservation > 0 Then
                        Return -2
                    End If
                End If

                If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    objSession.BeginTransaction()
                End If

                ' permanentlyDelete chooses between DeleteFromCorbeille and DeleteObject. Either
                ' call runs inside the transaction committed just below.
                If permanentlyDelete Then
                    GEDObjet.DeleteFromCorbeille(objSession, obj)
                Else
                    GEDObjet.DeleteObject(objSession, obj)
                End If

                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.CommitTransaction()
                End If

            Catch ex As ChildrenErrorException
                ' Children errors are told apart by their message text: "verrouillé" or "locked"
                ' gives -3, and any other message gives -4.
                If ex.Message.Contains("verrouillé") OrElse ex.Message.Contains("locked") Then
                    intResultat = -3
                Else
                    intResultat = -4
                End If
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If
            Catch ex As Exception
                intResultat = -1
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If
            End Try
        End Using
        Return intResultat
    End Function

End Class
