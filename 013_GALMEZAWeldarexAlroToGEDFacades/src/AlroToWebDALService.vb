Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Security.Principal
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.AntiXSSProtection

Partial Public Class AlroToWebDALService
    ''' <summary>
    ''' Shared logger that every method here except HasOcrModule uses to trace its entry;
    ''' SetEmailAttachedFile also uses it to log the message of a rejected file.
    ''' </summary>
    Private Shared m_logger As Logger

#Region "Export FolderConvention"

    ''' <summary>
    ''' Loads the folder through the "dossier" DAL and returns its parent id narrowed to Integer by
    ''' CInt. It returns -1 both when the lookup throws and when it returns Nothing, so callers
    ''' cannot tell a missing folder from a failed query.
    ''' </summary>
    Public Function GetIDDossierParent(ByVal dossierId As Long) As Integer
        m_logger.Debug("Début de la fonction GetIDDossierParent (AlroToWebDALService)")
        Dim dossierObj As Dossier = Nothing

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()
        ' The DAL is bound to this session, so the GetDossier call has to run inside the Using
        ' block that follows, before the session is disposed.
        Dim dossierDAL As IDossierDAL = CType(GEDEntite.DALFactory.GetDAL(session, "dossier"), IDossierDAL)

        Using session
            Try
                dossierObj = dossierDAL.GetDossier(dossierId)
            Catch ex As Exception
                ' Returning from inside the Using block still disposes the session.
                Return -1
            End Try
        End Using

        If dossierObj IsNot Nothing Then
            Return CInt(dossierObj.IDParent)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the DossierId of the convention, which CheckIfRootFolder treats as the root folder.
    ''' Any exception leaves folderID at -1, and the empty Catch gives no other signal. That
    ''' includes a convention that is not found, because reading DossierId on Nothing throws.
    ''' </summary>
    Public Function GetFolderOfConvention(ByVal conventionID As Integer) As Integer
        m_logger.Debug("Début de la fonction GetFolderOfConvention (AlroToWebDALService)")
        Dim folderID As Integer = -1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Try
                Dim conv As Convention = Convention.GetConvention(CType(conventionID, Long), session)
                folderID = CInt(conv.DossierId)
            Catch ex As Exception
            End Try
        End Using
        Return folderID
    End Function

    ''' <summary>
    ''' Same lookup as GetFolderOfConvention, but it first checks that the user exists and keeps the
    ''' id as a Long with no narrowing. Result codes: -6 for an unknown user, -1 when the convention
    ''' lookup fails, otherwise the folder id.
    ''' </summary>
    Public Function GetFolderOfConventionWithUser(ByVal userID As String, ByVal conventionID As Long) As Long
        m_logger.Debug("Début de la fonction GetFolderOfConventionWithUser (AlroToWebDALService)")
        Dim folderID As Long = -1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            'Vérifie avant tout traitement si l'utilisateur existe
            Dim userName As String = GetAlrotoUserName(userID, False, session)
            ' The user check runs before any convention access. An unknown user is reported as -6,
            ' separate from the generic -1.
            If String.IsNullOrEmpty(userName) Then
                Return -6
            End If

            Try
                Dim conv As Convention = Convention.GetConvention(conventionID, session)
                folderID = conv.DossierId
            Catch ex As Exception
            End Try
        End Using
        Return folderID
    End Function

    ''' <summary>
    ''' Returns True only when the object exists and its Supprime flag is not "O". It returns False
    ''' when the flag is "O", when no object is found, or when anything throws. A Nothing flag makes
    ''' ToUpper throw, so that case also gives False.
    ''' </summary>
    Public Function CheckFolderIsDeleted(ByVal FolderID As Integer) As Boolean
        m_logger.Debug("Début de la fonction CheckFolderIsDeleted (AlroToWebDALService)")
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session

        Try
            Dim folderObj As GEDObjet = ObjetSysteme.GetObjet(FolderID, session)

            If folderObj IsNot Nothing Then
                ' ToUpper makes "o" and "O" count the same.
                If folderObj.Supprime.ToUpper() = "O" Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        End Using

    End Function

    ''' <summary>
    ''' Creates an email under a folder inside one transaction and returns its new id. Result codes:
    ''' -3 for a metadata validation error, -2 for an administrative-unit error, -1 for any other
    ''' failure. Steps: read the parent folder's metadata and calendar, build the user's principal
    ''' for the convention, choose the copy type, save the email, then save its metadata. Code
    ''' before the Try (folder info, convention, principal) is not caught here, so its exceptions
    ''' reach the caller instead of becoming a code.
    ''' </summary>
    Public Function CreateNewEmailWithMetadataValue(ByVal userID As String, ByVal type As Integer, ByVal conventionID As Integer, ByVal folderID As Integer, ByVal listMetadata As List(Of String())) As Integer

        m_logger.Debug("Début de la fonction CreateNewEmailWithMetadataValue (AlroToWebDALService)")

        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Dim principalAlroto As AlrotoPrincipal
            Dim metas As InstanceMetadonneeList = Nothing
            Dim cal As Calendrier = Nothing
            Dim nomUserName As String = Nothing
            ' metas, cal and nomUserName start as Nothing and are only read after this call, which
            ' supplies them from the parent folder for a file-type object.
            GetInfoParentFolder(userID, folderID, session, GEDObjetTypes.Fichier, metas, cal, nomUserName, True, True)
            Dim conv As Convention = Convention.GetConvention(CType(conventionID, Long), session)
            principalAlroto = GetAlrotoPrincipal(nomUserName, conv, session)
            If principalAlroto.CurrentConvention.Params.IsGenSecurOnState Then
                SetStateInSecurityOnState(principalAlroto, cal)
            End If
            ' The principal is set on the thread before Save, so the email is created under this
            ' user's identity. It is not restored afterwards.
            Thread.CurrentPrincipal = principalAlroto

            Try
                ' A transaction is opened only if none is active. The other write methods here
                ' follow the same pattern.
                If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    session.BeginTransaction()
                End If

                ' The placeholder title stays on the email until SetEmailProperties writes Titre.
                Dim emailObject As New Email(CType(type, Email.EMAILTYPE), conventionID, folderID, cal, "**** Processing ****")
                ' The copy type is PRIMAIRE_NUMERIQUE only when the convention manages numeric
                ' copies and the rule's numeric primary copy has an active delay id above zero.
                ' Otherwise it is PRIMAIRE.
                If principalAlroto.CurrentConvention.Params.ManageNumericCopy Then
                    If emailObject.CalendrierConservation.CalendrierRegleConservation.ExemplaireNumeriquePrimaire.IDDelaisActif > 0 Then
                        emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                    Else
                        emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                    End If
                Else
                    emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                End If
                emailObject.IdUniteAdministrative = GetUniteAdministrativeDefault(principalAlroto, conv)
                Dim contexte As New UniteAdmGroupeContexte(session)
                ' The groups and the units are both fetched for the calendar rule of the email.
                ' They drive the downgrade decision below.
                Dim listeUADGroupCalendar As UniteAdmGroupeList = contexte.ObtenirListeAdmGroupeSelon(emailObject.CalendrierConservation.CalendrierRegleConservation.ID)
                Dim unites As List(Of UniteAdministrative) = New UniteAdministrative().ObtenirListeUniteAdministrativesPourRegle(emailObject.CalendrierConservation.CalendrierRegleConservation.ID)
                Dim uaDossierExiste As Boolean = False
                ' Linear scan that checks whether the email's default administrative unit is one
                ' of the units attached to the rule.
                For Each unite In unites
                    If unite.Id = emailObject.IdUniteAdministrative Then
                        uaDossierExiste = True
                        Exit For
                    End If
                Next

                ' Only the first group is consulted, and only when the list is not empty. If that
                ' group is not IsDetOuvert and the email's unit is not attached to the rule, the
                ' primary type becomes secondary. Example: numeric copies managed, IDDelaisActif
                ' 5, so PRIMAIRE_NUMERIQUE; the first group is closed and unit 12 is not among the
                ' rule's units, so the result is SECONDAIRE_NUMERIQUE.
                If listeUADGroupCalendar.Count > 0 Then
                    If Not listeUADGroupCalendar(0).IsDetOuvert Then
                        ' When the unit is attached, both branches assign the value already held,
                        ' so the type stays as it is.
                        If uaDossierExiste Then
                            If emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                                emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE
                            ElseIf emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                                emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE
                            End If
                        Else
                            If emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE_NUMERIQUE Then
                                emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE_NUMERIQUE
                            ElseIf emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.PRIMAIRE Then
                                emailObject.CalendrierConservation.TypeExemplaire = ExemplaireTypes.SECONDAIRE
                            End If
                        End If
                    End If
                End If

                ' The user's default confidentiality is copied only when the convention enables it
                ' and the value is positive. Integer.Parse on the text form throws for a value
                ' beyond the Integer range, which ends in the -1 branch.
                If principalAlroto.CurrentConvention.Params.IsGenSecurWithConfidentiality Then
                    If principalAlroto.ConfidentialityDefault > 0 Then
                        emailObject.IdConfidentiality = Integer.Parse(principalAlroto.ConfidentialityDefault.ToString())
                    End If
                End If

                ' Save assigns the email's ID and IdCreatedEvent, and the metadata calls below
                ' read both.
                emailObject.Save(session)

                'Return the ID of the new email created
                Dim newEmailId As Integer = CInt(emailObject.ID)


                'Gestions métadonnées
                If metas IsNot Nothing Then
                    ' With no caller values, the folder's metadata set is saved with its defaults.
                    ' Otherwise the caller's entries are saved, so every array must have at least
                    ' two elements or indexing throws and the result is -1.
                    If listMetadata Is Nothing Then
                        metas.SaveListAsMetadataSet(session, emailObject.ID, emailObject.IdCreatedEvent)
                    Else
                        For Each listMeta As String() In listMetadata
                            ' The HTML encoding replaces element 1 in place, so the caller's
                            ' arrays are modified.
                            listMeta(1) = AntiXSSProtectionService.EncodeHTML(listMeta(1))
                        Next

                        metas.SaveListAsMetadataSetWithValue(session, emailObject.ID, emailObject.IdCreatedEvent, listMetadata)
                    End If
                End If

                ' The commit covers both the email and its metadata, so a metadata failure rolls
                ' back the email too.
                session.CommitTransaction()

                Return newEmailId
            Catch ex As ErreurValidationMetadonneeException
                ' Rollback happens only when a transaction is actually open. Unlike the other
                ' write methods, no cleanup call follows here.
                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If
                Return -3
            Catch ex As DossierGIDUnitAdmException
                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If
                Return -2
            Catch ex As Exception
                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If
                Return -1
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Compares against the convention's folder through GetFolderOfConvention, which opens its own
    ''' session. If that lookup fails it returns -1, so a folderID of -1 yields True.
    ''' </summary>
    Public Function CheckIfRootFolder(ByVal folderID As Integer, ByVal conventionID As Integer) As Boolean
        m_logger.Debug("Début de la fonction CheckIfRootFolder (AlroToWebDALService)")
        Dim rootFolderID As Integer = GetFolderOfConvention(conventionID)
        If rootFolderID = folderID Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Type 2 selects folder metadata and any other value selects file metadata. The list built
    ''' from the parent folder is passed to GetModelCreationAutoList before filtering. Only
    ''' mandatory entries are returned.
    ''' </summary>
    Public Function GetMetadataIsRequiered(ByVal folderID As Integer, ByVal type As Integer) As List(Of String())
        m_logger.Debug("Début de la fonction GetMetadataIsRequiered (AlroToWebDALService)")
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session

        Dim objType As GEDObjetTypes
        If type = 2 Then
            objType = GEDObjetTypes.Dossier
        Else
            objType = GEDObjetTypes.Fichier
        End If

        Dim instanceMetadonneeList As InstanceMetadonneeList = InstanceMetadonneeList.GetInstanceMetadonneeListFromParent(session, folderID, objType)
        ModeleMetadonneeList.GetModelCreationAutoList(session, objType, instanceMetadonneeList)
        Dim listInstanceMetadonnee As New List(Of String())

        For Each instanceMetas In instanceMetadonneeList
            If instanceMetas.Obligatoire Then
                ' New String(5) creates six elements, indices 0 to 5: name, type, size, edit mask,
                ' model id, and an empty value slot left as Nothing.
                listInstanceMetadonnee.Add(New String(5) {instanceMetas.Nom, CStr(instanceMetas.Type), instanceMetas.Taille.ToString(), instanceMetas.EditMask, CStr(instanceMetas.IDModeleMetadonnee), Nothing})
            End If
        Next
        Return listInstanceMetadonnee
        End Using
    End Function

    ''' <summary>
    ''' Returns True when the model identified by idModele has a value matching valeur. CLng runs
    ''' outside any Try, so a non-numeric idModele throws to the caller.
    ''' </summary>
    Public Function CheckMetadataValueExist(ByVal idModele As String, ByVal valeur As String) As Boolean
        m_logger.Debug("Début de la fonction CheckMetadataValueExist (AlroToWebDALService)")
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Dim modMetaValue As ModeleMetadonneeValeur = ModeleMetadonneeValeur.GetModeleMetadonneValeurDependValeur(session, CLng(idModele), valeur)
            If modMetaValue IsNot Nothing Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Scans the list returned by GetModeleMetadonneeUsagerList and returns True on the first entry
    ''' whose Valeur equals valeur. A Nothing list gives False.
    ''' </summary>
    Public Function CheckMetadataUserExist(ByVal idModele As String, ByVal valeur As String) As Boolean
        m_logger.Debug("Début de la fonction CheckMetadataUserExist (AlroToWebDALService)")
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Dim mdtUserList As ModeleMetadonneeValeurList = ModeleMetadonneeValeurList.GetModeleMetadonneeUsagerList(session, True, False)

            If Not mdtUserList Is Nothing Then
                For Each userValue As ModeleMetadonneeValeur In mdtUserList
                    If userValue.Valeur = valeur Then
                        Return True
                    End If
                Next
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Fills the content of an email created earlier and returns 1 on success. Text fields except
    ''' Form are HTML-encoded, and the subject goes into both Titre and Subject. On any failure it
    ''' rolls back, calls CleanupObjectWithSecurity on the same email id, and returns -1.
    ''' </summary>
    Public Function SetEmailProperties(ByVal AlroToEmailID As Integer, ByVal subject As String, ByVal bodyText As String, ByVal emailBytes() As Byte, ByVal deliveredDate As Date,
ByVal from As String, ByVal sentTo As String, ByVal copyTo As String, ByVal blindCopyTo As String, ByVal principal As String, ByVal form As String, ByVal postedDate As Date, ByVal bodyRTFBytes() As Byte) As Integer

        m_logger.Debug("Début de la fonction SetEmailProperties (AlroToWebDALService)")

        Dim streamEmail As MemoryStream = Nothing
        Dim streamBody As MemoryStream = Nothing

        Dim resultValue As Integer = 1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Try
                If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    session.BeginTransaction()
                End If

                Dim emailObj As Email = Email.GetEmail(AlroToEmailID, session)

                ' The thread runs as the email's creator, with a GenericPrincipal that has no
                ' roles, during the Save.
                Dim securityID As New GenericIdentity(emailObj.CreerPar)
                Thread.CurrentPrincipal = New GenericPrincipal(securityID, Nothing)

                emailObj.Titre = AntiXSSProtectionService.EncodeHTML(subject)
                emailObj.Subject = AntiXSSProtectionService.EncodeHTML(subject)
                emailObj.Message = AntiXSSProtectionService.EncodeHTML(bodyText)
                emailObj.DeliveredDate = deliveredDate
                emailObj.DateDuDocument = deliveredDate
                emailObj.From = AntiXSSProtectionService.EncodeHTML(from)
                emailObj.SentTo = AntiXSSProtectionService.EncodeHTML(sentTo)
                emailObj.CopyTo = AntiXSSProtectionService.EncodeHTML(copyTo)
                emailObj.BlindCopyTo = AntiXSSProtectionService.EncodeHTML(blindCopyTo)
                emailObj.Principal = AntiXSSProtectionService.EncodeHTML(principal)
                emailObj.Form = form
                emailObj.PostedDate = postedDate

                ' A deliveredDate left at the default Date value falls back to the posted date as
                ' the document date.
                If emailObj.DateDuDocument = Nothing Then
                    emailObj.DateDuDocument = emailObj.PostedDate
                End If

                If emailBytes IsNot Nothing Then
                    streamEmail = New MemoryStream
                    streamEmail.Write(emailBytes, 0, emailBytes.Length)
                    ' Rewinding the stream lets the Save read it from the start.
                    streamEmail.Position = 0
                    emailObj.StreamEmail = streamEmail
                    ' The checksum is computed from the raw bytes, not from the stream.
                    emailObj.Checksum = CalculateFileCheckSum(emailBytes, False)
                End If

                If bodyRTFBytes IsNot Nothing Then
                    streamBody = New MemoryStream
                    streamBody.Write(bodyRTFBytes, 0, bodyRTFBytes.Length)
                    streamBody.Position = 0
                    emailObj.StreamBody = streamBody
                End If

                emailObj.Save(session)
                emailObj = Nothing

                session.CommitTransaction()
            Catch ex As Exception
                resultValue = -1
                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If

                CleanupObjectWithSecurity(String.Empty, AlroToEmailID, False, False, False)
            Finally
                ' The streams are released only after Save and commit, so the email must have
                ' consumed them by then.
                If streamEmail IsNot Nothing Then
                    streamEmail.Close()
                    streamEmail.Dispose()
                End If

                If streamBody IsNot Nothing Then
                    streamBody.Close()
                    streamBody.Dispose()
                End If
            End Try
        End Using

        Return resultValue
    End Function

    ''' <summary>
    ''' Stores a small text descriptor as the email's stream and records guid as GuidExternal. It
    ''' returns 1, or -1 after rollback and CleanupObjectWithSecurity. Example: guid "g", id 42,
    ''' server "s", database "d" give four lines, GUID=g, ID=42, SERVERNAME=s, MAILDBNAME=d, joined
    ''' by CRLF with no trailing newline.
    ''' </summary>
    Public Function CreateSygFile(ByVal AlroToEmailID As Integer, ByVal guid As String, ByVal serverName As String, ByVal mailDBName As String) As Integer

        m_logger.Debug("Début de la fonction CreateSygFile (AlroToWebDALService)")

        Dim memStream As MemoryStream = Nothing

        Dim resultValue As Integer = 1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Try
                Dim sygFileContent As New StringBuilder
                sygFileContent.Append("GUID=" + guid + vbCrLf + "ID=" + AlroToEmailID.ToString + vbCrLf + "SERVERNAME=" + serverName + vbCrLf + "MAILDBNAME=" + mailDBName)
                ' Encoding.Unicode produces UTF-16 little-endian, two bytes per character, and
                ' GetBytes adds no byte-order mark.
                Dim contentByte() As Byte = System.Text.Encoding.Unicode.GetBytes(sygFileContent.ToString)

                memStream = New MemoryStream
                memStream.Write(contentByte, 0, contentByte.Length)
                memStream.Position = 0


                If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    session.BeginTransaction()
                End If

                Dim emailObj As Email = Email.GetEmail(AlroToEmailID, session)

                ' As in SetEmailProperties, the Save runs under the creator's identity.
                Dim securityID As New GenericIdentity(emailObj.CreerPar)
                Thread.CurrentPrincipal = New GenericPrincipal(securityID, Nothing)

                emailObj.GuidExternal = guid
                emailObj.StreamEmail = memStream

                emailObj.Save(session)
                emailObj = Nothing

                session.CommitTransaction()
            Catch ex As Exception
                resultValue = -1

                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If
                CleanupObjectWithSecurity(String.Empty, AlroToEmailID, False, False, False)
            Finally
                If memStream IsNot Nothing Then
                    memStream.Close()
                    memStream.Dispose()
                End If
            End Try
        End Using

        Return resultValue

    End Function

    ''' <summary>
    ''' Adds one attachment to an email. Result codes: -62 for a disallowed extension, -1 for any
    ''' other failure, 1 on success. Only the -1 path calls CleanupObjectWithSecurity; an invalid
    ''' extension leaves the email in place and only logs the message.
    ''' </summary>
    Public Function SetEmailAttachedFile(ByVal AlroToEmailID As Integer, ByVal attachedFile() As Byte, ByVal fileName As String, ByVal fileMIMEType As String) As Integer

        m_logger.Debug("Début de la fonction SetEmailAttachedFile (AlroToWebDALService)")

        Dim memStream As MemoryStream = Nothing

        Dim resultValue As Integer = 1
        Dim session As DALSession = GEDEntite.DALFactory.OpenSession()

        Using session
            Try
                If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    session.BeginTransaction()
                End If
                'Vérifie si le format du fichier à insérer est permis dans AlroTo.

                If Not AlroToUtils.IsValidExtension(fileName) Then
                    ' Throwing here routes to the -62 branch. The transaction is already open but
                    ' nothing has been written yet.
                    Throw New InvalidFileException("Invalid file Format: ." + GetExtension(fileName))
                End If

                'Create new file
                memStream = New MemoryStream
                ' A Nothing attachedFile throws at this point and ends in the -1 branch.
                memStream.Write(attachedFile, 0, attachedFile.Length)
                memStream.Position = 0

                'Insert the file
                If Not Email.InsertAttachedFile(New AttachedFile(AlroToEmailID, fileName, fileMIMEType), memStream, session) Then
                    ' A False result from InsertAttachedFile is turned into an exception so it
                    ' gets the same rollback and cleanup as other failures.
                    Throw New Exception
                End If
                session.CommitTransaction()
            Catch ex As InvalidFileException
                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If
                resultValue = -62
                m_logger.Debug(ex.Message)
            Catch ex As Exception

                resultValue = -1

                If session.TransactionState = DALSession.TransactionStates.InTransaction Then
                    session.RollbackTransaction()
                End If

                'en cas de plantage à ce stade on nettoie ce qui a été fait dans la DB
                CleanupObjectWithSecurity(String.Empty, AlroToEmailID, False, False, False)
            Finally
                'Close MemoryStream
                If memStream IsNot Nothing Then
                    memStream.Close()
                    memStream.Dispose()
                End If
            End Try
        End Using

        Return resultValue

    End Function


    ''' <summary>
    ''' Returns 1 when the decrypted value of the "Module" / "Utilitaire OCR" setting equals the
    ''' expected text, 0 when it differs, and -1 when the session, the lookup or the decryption
    ''' throws. The Finally block still disposes the session after either Return inside the Try.
    ''' </summary>
    Public Function HasOcrModule() As Integer
        Dim session As DALSession = Nothing
        Try
            session = GEDEntite.DALFactory.OpenSession()

            Dim currentOCRModule As String = Config.ObtenirValeurParGroupeCle("Module", "Utilitaire OCR", session)
            If CryptoUtils.DecryptTripleDES(currentOCRModule) = "Utilitaire OCR-acquis" Then
                Return 1
            End If
        Catch ex As Exception
            Return -1
        Finally
            ' The session is Nothing if OpenSession itself threw, hence the check before Dispose.
            If session IsNot Nothing Then session.Dispose()
        End Try
        Return 0
    End Function

#End Region

End Class
