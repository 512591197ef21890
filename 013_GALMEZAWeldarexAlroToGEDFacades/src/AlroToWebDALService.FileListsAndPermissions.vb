Imports System.IO
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Web.ApplicationServices
Imports System.Text.RegularExpressions
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Aspose
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL

Partial Public Class AlroToWebDALService

    ''' <summary>
    ''' Grants or refuses read, write and delete on one object to a named user or group by inserting
    ''' a new access entry on the object's ACL. It returns 1 on success and 0 when that identity
    ''' already has an entry, which is left unchanged. It returns -6 when the caller is not known,
    ''' -8 when the caller lacks modification rights, -2 when the identity is neither a group nor a
    ''' membership user, and -1 on any exception.
    ''' </summary>
    Public Function AddObjectSecurityToObject(ByVal userID As String, ByVal objectID As Long, ByVal addSecurityFor As String, _
                                              ByVal grantRead As Boolean, ByVal grantWrite As Boolean, ByVal grantDelete As Boolean) As Integer
        m_logger.Debug("Début de la fonction AddObjectSecurityToObject (AlroToWebDALService)")
        Dim alrotoUserName As String
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Dim group As GALMEZA.Weldarex.AlroTo.GED.Groupe = Nothing
        ' The Using block disposes the session on every exit path, including the early Return
        ' statements inside the Try.
        Using objSession

            Try
                ' An empty user name means the caller could not be mapped to a back-office user,
                ' so no lookup or write is attempted.
                alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                If String.IsNullOrEmpty(alrotoUserName) Then
                    ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                    Return -6
                End If

                ' Si l'objet ne doit pas être authentifié à un objet, on s'assure que l'objet existe bien
                Dim obj As GEDObjet = ObjetSysteme.GetObjetSimple(objectID, objSession)

                ' The principal is built for the object's own convention, not for one passed by
                ' the caller. Only callers with MODIFICATION on the object itself may change its
                ' security.
                Dim objConvention As Ged.Convention = Convention.GetConvention(obj.IdConvention, objSession)
                If Not Me.GetAlrotoPrincipal(alrotoUserName, objConvention, objSession).HasPermissions(PermissionType.MODIFICATION, obj, True) Then
                    Return -8
                End If

                ' An existing entry for this identity on the object's ACL (keyed by obj.GetSID())
                ' stops the call with 0. Existing grants are never overwritten or merged here.
                Dim aclMngr As DACLManager = DACLManager.GetInstance()
                Dim ace As ACE = aclMngr.GetACE(objSession, obj.GetSID(), addSecurityFor)
                If ace IsNot Nothing Then
                    ' L'utilisateur existe déjà
                    Return 0
                End If

                ' Essaye de déterminer si c'est un groupe ou un utilisateur
                Try
                    ' A failed group lookup is swallowed, leaving group as Nothing, so that the
                    ' identity can still be resolved as a user below.
                    group = GALMEZA.Weldarex.AlroTo.GED.Groupe.GetGroupSimple(addSecurityFor, objSession)
                Catch ex As Exception
                End Try

                ' The ASP.NET membership provider returns Nothing for an unknown user name, so the
                ' identity is rejected only when both the group lookup and the user lookup fail.
                If (group Is Nothing AndAlso
                        System.Web.Security.Membership.GetUser(addSecurityFor) Is Nothing) Then
                    ' L'utilisateur ou le groupe n'existe pas
                    Return -2
                End If

                ' Each of the three permissions ends up in exactly one mask. For example,
                ' grantRead=True, grantWrite=False and grantDelete=False give granted = LECTURE
                ' and denied = MODIFICATION Or DESTRUCTION. AJOUT is never placed in either mask.
                Dim grantedPerm As Integer = 0
                Dim deniedPerm As Integer = 0

                ' The three grant tests build the granted mask by OR-ing the flag of each
                ' permission asked for.
                If grantDelete = True Then
                    grantedPerm = grantedPerm Or PermissionType.DESTRUCTION
                End If
                If grantWrite = True Then
                    grantedPerm = grantedPerm Or PermissionType.MODIFICATION
                End If
                If grantRead = True Then
                    grantedPerm = grantedPerm Or PermissionType.LECTURE
                End If

                ' The three deny tests are the exact complement of the grant tests above.
                If grantDelete = False Then
                    deniedPerm = deniedPerm Or PermissionType.DESTRUCTION
                End If
                If grantWrite = False Then
                    deniedPerm = deniedPerm Or PermissionType.MODIFICATION
                End If
                If grantRead = False Then
                    deniedPerm = deniedPerm Or PermissionType.LECTURE
                End If

                ' The new entry is tied to the object through its SID, and its identity type
                ' records whether the name resolved as a group or as a user.
                ace = New ACE()
                ace.IdACL = obj.GetSID()
                ace.Identite = addSecurityFor
                ' A name that resolves as a group is stored as GROUPE even if a membership user
                ' with the same name also exists.
                If group IsNot Nothing Then
                    ace.IdentiteType = GALMEZA.Weldarex.AlroTo.Commun.ACL.IdentiteType.GROUPE
                Else
                    ace.IdentiteType = GALMEZA.Weldarex.AlroTo.Commun.ACL.IdentiteType.USAGER
                End If
                ace.GrantedPermissionMask = grantedPerm
                ace.DeniedPermissionMask = deniedPerm

                ' A transaction is opened only if the session has none, and it is committed only
                ' while one is active.
                If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                    objSession.BeginTransaction()
                End If
                aclMngr.InsertACE(objSession, ace)
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.CommitTransaction()
                End If

            Catch ex As Exception
                ' Any failure after the transaction began, including in InsertACE, rolls it back
                ' before -1 is returned, so no partial entry is left.
                If objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    objSession.RollbackTransaction()
                End If
                Return -1
            End Try

        End Using

        ' This line is reached only when the insert and commit completed without an exception.
        Return 1
    End Function

    ''' <summary>
    ''' Fills titles and descriptions with one entry per id in objectsID, in the same order. A slot
    ''' whose object cannot be shown gets "-1" as its title and an empty description. It returns -1
    ''' for a null or empty id array and -6 for an unknown caller.
    ''' </summary>
    Public Function GetTitleDescriptionOfObjects(ByVal userID As String, ByVal objectsID() As Long, ByRef titles() As String, ByRef descriptions() As String) As Integer
        m_logger.Debug("Début de la fonction GetTitleDescriptionOfObjects (AlroToWebDALService)")
        Dim retVal As Integer = 1

        ' The output arrays are reset first, so callers see Nothing on every early return.
        titles = Nothing
        descriptions = Nothing
        ' A null array is tested before Count, so OrElse prevents a NullReferenceException.
        If objectsID Is Nothing OrElse objectsID.Count = 0 Then
            Return -1
        End If

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Dim listTitles As New List(Of String)
            Dim listDescriptions As New List(Of String)

            Dim alrotoUserName As String = GetAlrotoUserName(userID, False, objSession)
            If String.IsNullOrEmpty(alrotoUserName) Then
                ' L'utiliser ne s'est pas authentifié (ou le backoffice ne le représente pas), on retourne une erreur
                Return -6
            End If

            Dim obj As GEDObjet = Nothing
            Dim principal As AlrotoPrincipal = Nothing
            ' Each id is handled in its own Try, so one missing, deleted or unreadable object only
            ' marks its own slot and does not abort the loop.
            For Each objId As Long In objectsID
                Try
                    obj = ObjetSysteme.GetObjetSimple(objId, objSession)
                    If obj.Supprime = "O" Then
                        Throw New System.Exception("Object deleted")
                    End If
                    ' The principal is rebuilt only when the convention changes from the previous
                    ' object. For example, ids in conventions A, A, B, A build it three times: for
                    ' the first A, for B, and again for the last A.
                    If principal Is Nothing OrElse principal.CurrentConvention.ID <> obj.IdConvention Then
                        principal = Me.GetAlrotoPrincipal(alrotoUserName, Convention.GetConvention(obj.IdConvention, objSession), objSession)
                    End If
                    ' Deleted objects (Supprime = "O") and objects the caller cannot read are both
                    ' raised as exceptions, so they take the same "-1" path as objects that do not
                    ' exist.
                    If Not principal.HasPermissions(PermissionType.LECTURE, obj, True) Then
                        Throw New System.Exception("Object not readable")
                    End If
                    listTitles.Add(obj.Titre)
                    listDescriptions.Add(obj.description)
                Catch ex As Exception
                    ' Objet non trouvé
                    listTitles.Add("-1")
                    ' An empty description is added alongside "-1" so that both arrays keep the
                    ' same length as objectsID.
                    listDescriptions.Add(String.Empty)
                End Try
            Next objId

            ' When the id array is not empty, every iteration adds exactly one title, so this
            ' branch returns 1 with arrays as long as the input.
            If listTitles.Count > 0 Then
                titles = listTitles.ToArray()
                descriptions = listDescriptions.ToArray()
            Else
                retVal = -1
            End If

        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Lists the files the caller may read in one folder of a convention, optionally including
    ''' sub-folders and skipping given extensions. The three output arrays run in parallel. It
    ''' returns the number of files listed, 0 when there are none (arrays left as Nothing), -7 for
    ''' an unknown convention, -6 for an unknown caller, and -1 on an exception.
    ''' </summary>
    Public Function GetListOfFilesFromFolder(ByVal userID As String, ByVal conventionID As Long, ByVal folderId As Long, ByVal recursiveInSubFolders As Boolean, _
                                             ByVal excludeExtensions As String, ByVal getThumbnails As Boolean, _
                                             ByRef filesID() As Long, ByRef filenames() As String, ByRef filesSizeKo() As Integer) As Integer

        m_logger.Debug("Début de la fonction GetListOfFilesFromFolder (AlroToWebDALService)")
        Dim retVal As Integer
        Dim convention As Convention = Nothing

        ' The output arrays are cleared first, so every non-positive return leaves them as
        ' Nothing.
        filesID = Nothing
        filenames = Nothing
        filesSizeKo = Nothing

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try

                ' get the convention
                Try
                    convention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction GetListOfFilesFromFolder, erreur lors de GetConvention : " & ex.ToString)
                End Try
                ' retVal starts at 0, the Integer default, so that 0 means "no error so far". Each
                ' later stage runs only while it is still 0.
                If convention Is Nothing Then
                    retVal = -7
                End If

                Dim alrotoUserName As String = String.Empty
                ' The caller is looked up only when the convention was found, so a -7 is never
                ' replaced by -6.
                If retVal = 0 Then
                    alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                        retVal = -6
                    End If
                End If

                ' Get the list of all file in this folder
                If retVal = 0 Then
                    ' The file list and each file's current version both come from the data layer.
                    ' Only the current version's name and size are reported.
                    Dim filesList As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Fichier) = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFilesListFromFolder(conventionID, folderId, recursiveInSubFolders, False, objSession)
                    If filesList.Count > 0 Then
                        Dim listFileIDs As New List(Of Long)
                        Dim listFileNames As New List(Of String)
                        Dim listFileSizeOctets As New List(Of Integer)
                        Dim excludeExtensionsList As New List(Of String)
                        Dim fileSize As Integer

                        ' An exclusion string made only of blanks is treated as no exclusion at
                        ' all.
                        If Not String.IsNullOrEmpty(excludeExtensions) AndAlso
                            Not String.IsNullOrEmpty(excludeExtensions.Trim()) Then

                            Dim tmpstr As String = String.Empty
                            ' Each comma-separated entry is trimmed, lowercased, stripped of every
                            ' dot and prefixed with one dot. For example, " .PDF,doc,,tar.gz"
                            ' gives ".pdf", ".doc" and ".targz", and the empty entry between the
                            ' two commas is skipped.
                            For Each item As String In excludeExtensions.Split(",")
                                If Not String.IsNullOrEmpty(item) Then
                                    tmpstr = item.Trim().ToLower()
                                    tmpstr = tmpstr.Replace(".", String.Empty)
                                    excludeExtensionsList.Add("." & tmpstr)
                                End If
                            Next
                        End If

                        ' One principal is built for the whole call, because every listed file
                        ' belongs to the requested convention.
                        Dim principal As GED.AlrotoPrincipal = GetAlrotoPrincipal(alrotoUserName, convention, objSession)

                        For Each fichier As GALMEZA.Weldarex.AlroTo.GED.Fichier In filesList
                            Dim version As VersionFichier = fichier.VersionCourrante
                            If excludeExtensionsList.Count > 0 Then
                                ' Names are lowercased before the suffix test, and the list
                                ' entries are already lowercase, so "Plan.PDF" is excluded by
                                ' ".pdf".
                                If Me.IsExcludeExtenion(version.NomFichier.ToLower(), excludeExtensionsList) Then
                                    Continue For
                                End If
                            End If

                            ' Files the caller cannot read are silently left out, so the returned
                            ' count can be lower than the number of files in the folder.
                            If principal.HasPermissions(PermissionType.LECTURE, fichier, True) Then
                                listFileIDs.Add(fichier.ID)
                                listFileNames.Add(version.NomFichier)
                                If getThumbnails = True Then
                                    ' When thumbnails are asked for and the version has one,
                                    ' through either an id above zero or a unique thumbnail name,
                                    ' the size reported is the fixed value 8 rather than the
                                    ' file's size.
                                    If version.IdMiniature > 0 OrElse Not String.IsNullOrEmpty(version.NomMiniatureUnique) Then
                                        fileSize = 8
                                    Else
                                        ' Sizes are bytes divided by 1024 and rounded to the
                                        ' nearest whole Ko, with halves going to the even number.
                                        ' For example, 1536 bytes gives 1.5, which becomes 2, and
                                        ' 2560 bytes gives 2.5, which also becomes 2.
                                        fileSize = Convert.ToInt32(version.TailleOctet / 1024)
                                    End If
                                Else
                                    fileSize = Convert.ToInt32(version.TailleOctet / 1024)
                                End If
                                listFileSizeOctets.Add(fileSize)
                            End If
                            version = Nothing
                        Next fichier

                        ' The count of readable, non-excluded files becomes the return value,
                        ' which is why success is a positive number and not 1.
                        retVal = listFileIDs.Count

                        ' Arrays are produced only for a positive count, so an empty result leaves
                        ' them Nothing even though retVal is 0.
                        If retVal > 0 Then
                            filesID = listFileIDs.ToArray()
                            filenames = listFileNames.ToArray()
                            filesSizeKo = listFileSizeOctets.ToArray()
                        End If

                    End If

                End If

            Catch ex As Exception
                ' Any exception, whether from the listing, a permission check or a version lookup,
                ' discards the partial lists and returns -1 with the outputs left as Nothing.
                retVal = -1
            End Try

        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Lists the readable files of a folder like GetListOfFilesFromFolder, but returns each file's
    ''' title instead of its name and takes no extension filter or thumbnail option. It uses the
    ''' same return codes: a positive count, 0, -7, -6 or -1.
    ''' </summary>
    Public Function GetListOfFilesFromFolder2(ByVal userID As String, ByVal conventionID As Long, ByVal folderId As Long, ByVal recursiveInSubFolders As Boolean, _
                                             ByRef filesID() As Long, ByRef filesTitle() As String, ByRef filesSizeKo() As Integer) As Integer

        m_logger.Debug("Début de la fonction GetListOfFilesFromFolder (AlroToWebDALService)")
        Dim retVal As Integer
        Dim convention As Convention = Nothing

        filesID = Nothing
        filesTitle = Nothing
        filesSizeKo = Nothing

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try

                ' get the convention
                Try
                    convention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction GetListOfFilesFromFolder2, erreur lors de GetConvention : " & ex.ToString)
                End Try
                If convention Is Nothing Then
                    retVal = -7
                End If

                Dim alrotoUserName As String = String.Empty
                If retVal = 0 Then
                    alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                        retVal = -6
                    End If
                End If

                ' Get the list of all file in this folder
                If retVal = 0 Then
                    ' The third argument passed on is recursiveInSubFolders, so sub-folders are
                    ' included only when the caller asks for them.
                    Dim filesList As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Fichier) = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFilesListFromFolder(conventionID, folderId, recursiveInSubFolders, False, objSession)
                    If filesList.Count > 0 Then
                        Dim listFileIDs As New List(Of Long)
                        Dim listFileSizeOctets As New List(Of Integer)
                        Dim excludeExtensionsList As New List(Of String)
                        Dim listOfFileTitle As New List(Of String)
                        Dim fileSize As Integer

                        ' One principal for the requested convention is used for every file in the
                        ' list.
                        Dim principal As GED.AlrotoPrincipal = GetAlrotoPrincipal(alrotoUserName, convention, objSession)

                        For Each fichier As GALMEZA.Weldarex.AlroTo.GED.Fichier In filesList
                            Dim version As VersionFichier = fichier.VersionCourrante
                            If excludeExtensionsList.Count > 0 Then
                                If Me.IsExcludeExtenion(version.NomFichier.ToLower(), excludeExtensionsList) Then
                                    Continue For
                                End If
                            End If

                            If principal.HasPermissions(PermissionType.LECTURE, fichier, True) Then
                                listFileIDs.Add(fichier.ID)

                                ' A file with an empty or missing title falls back to the current
                                ' version's file name, so every slot holds text.
                                If Not String.IsNullOrEmpty(fichier.Titre) Then
                                    listOfFileTitle.Add(fichier.Titre)
                                Else
                                    listOfFileTitle.Add(version.NomFichier)
                                End If

                                ' The size is always the rounded Ko value here, because this
                                ' variant never substitutes a thumbnail size.
                                fileSize = Convert.ToInt32(version.TailleOctet / 1024)
                                listFileSizeOctets.Add(fileSize)
                            End If
                            version = Nothing
                        Next fichier

                        ' The return value is the number of readable files, and the three arrays
                        ' are filled only when it is positive.
                        retVal = listFileIDs.Count

                        If retVal > 0 Then
                            filesID = listFileIDs.ToArray()
                            filesSizeKo = listFileSizeOctets.ToArray()
                            filesTitle = listOfFileTitle.ToArray()
                        End If

                    End If

                End If

            Catch ex As Exception
                retVal = -1
            End Try

        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Get the list of all files ID and their Document Date in folder "folderId". Search in all sub folders if "recursiveInSubFolders" = TRUE
    ''' </summary>
    ''' <param name="userID"></param>
    ''' <param name="conventionID"></param>
    ''' <param name="folderId"></param>
    ''' <param name="recursiveInSubFolders"></param>
    ''' <param name="excludeExtensions"></param>
    ''' <param name="getThumbnails"></param>
    ''' <param name="filesID"></param>
    ''' <param name="filenames"></param>
    ''' <param name="filesSizeKo"></param>
    ''' <param name="documentDates"></param>
    ''' <param name="datesCreation"></param>
    ''' <param name="usagersCreation"></param>
    ''' <param name="usagersPrenomNomCreation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListOfFilesFromFolder3(ByVal userID As String, ByVal conventionID As Long, ByVal folderId As Long, ByVal recursiveInSubFolders As Boolean, _
                                             ByVal excludeExtensions As String, ByVal getThumbnails As Boolean, _
                                             ByRef filesID() As Long, ByRef filenames() As String, ByRef filesSizeKo() As Decimal, ByRef documentDates() As Date, ByRef datesCreation() As Date,
                                              ByRef usagersCreation() As String, ByRef usagersPrenomNomCreation() As String) As Integer

        ' Lists the readable files of a folder with the same filtering as
        ' GetListOfFilesFromFolder, adding the document date, creation date, creator login and
        ' creator display name for each file. It returns a positive count, 0, -7, -6 or -1, and
        ' logs the exception on failure.
        m_logger.Debug("Début de la fonction GetListOfFilesFromFolder3 (AlroToWebDALService)")
        m_logger.Debug("Paramètres de la fonction reçus: userID=" & userID & ", conventionID=" & conventionID & ", folderId=" & folderId & _
                       ", recursiveInSubFolders=" & recursiveInSubFolders.ToString() & ", excludeExtensions=" & excludeExtensions & _
                       ", getThumbnails=" & getThumbnails.ToString())

        Dim retVal As Integer
        Dim convention As Convention = Nothing

        ' Only the first four output arrays are reset here, so datesCreation and the two creator
        ' arrays keep whatever the caller passed in unless files are found.
        filesID = Nothing
        filenames = Nothing
        filesSizeKo = Nothing
        documentDates = Nothing
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try

                ' get the convention
                Try
                    convention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction GetListOfFilesFromFolder3, erreur lors de GetConvention : " & ex.ToString)
                End Try
                If convention Is Nothing Then
                    retVal = -7
                End If

                Dim alrotoUserName As String = String.Empty
                If retVal = 0 Then
                    alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                        retVal = -6
                    End If
                End If

                ' Get the list of all file in this folder
                If retVal = 0 Then
                    Dim filesList As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Fichier) = GALMEZA.Weldarex.AlroTo.GED.Fichier.GetFilesListFromFolder(conventionID, folderId, recursiveInSubFolders, False, objSession)
                    If filesList.Count > 0 Then
                        Dim listFileIDs As New List(Of Long)
                        Dim listFileNames As New List(Of String)
                        ' Sizes in this variant are Decimal values with three decimals instead of
                        ' rounded integers.
                        Dim listFileSizeOctets As New List(Of Decimal)
                        Dim excludeExtensionsList As New List(Of String)
                        Dim fileSize As Decimal
                        Dim listOfDates As New List(Of Date)
                        Dim listOfDatesCreation As New List(Of Date)
                        Dim listOfUsernames As New List(Of String)
                        Dim listOfUsernamePrenomNom As New List(Of String)
                        Dim user As GALMEZA.Weldarex.AlroTo.Commun.UserData

                        If Not String.IsNullOrEmpty(excludeExtensions) AndAlso
                            Not String.IsNullOrEmpty(excludeExtensions.Trim()) Then

                            Dim tmpstr As String = String.Empty
                            For Each item As String In excludeExtensions.Split(",")
                                If Not String.IsNullOrEmpty(item) Then
                                    tmpstr = item.Trim().ToLower()
                                    tmpstr = tmpstr.Replace(".", String.Empty)
                                    excludeExtensionsList.Add("." & tmpstr)
                                End If
                            Next
                        End If

                        ' The principal is built once for the requested convention and reused for
                        ' every file.
                        Dim principal As GED.AlrotoPrincipal = GetAlrotoPrincipal(alrotoUserName, convention, objSession)

                        For Each fichier As GALMEZA.Weldarex.AlroTo.GED.Fichier In filesList
                            Dim version As VersionFichier = fichier.VersionCourrante
                            If excludeExtensionsList.Count > 0 Then
                                If Me.IsExcludeExtenion(version.NomFichier.ToLower(), excludeExtensionsList) Then
                                    Continue For
                                End If
                            End If

                            If principal.HasPermissions(PermissionType.LECTURE, fichier, True) Then
                                listFileIDs.Add(fichier.ID)
                                listFileNames.Add(version.NomFichier)
                                If getThumbnails = True Then
                                    If version.IdMiniature > 0 OrElse Not String.IsNullOrEmpty(version.NomMiniatureUnique) Then
                                        fileSize = 8
                                    Else
                                        ' Bytes are divided by 1024 and rounded to three decimals.
                                        ' For example, 1000 bytes gives 0.9765625, which becomes
                                        ' 0.977 Ko.
                                        fileSize = CDec(Math.Round(version.TailleOctet / 1024, 3))
                                    End If
                                Else
                                    fileSize = CDec(Math.Round(version.TailleOctet / 1024, 3))
                                End If
                                ' The four metadata lists are appended in the same step as the id,
                                ' so index i in every output array describes the same file.
                                listOfDates.Add(fichier.DateDuDocument)
                                listOfDatesCreation.Add(fichier.CreerLe)
                                listOfUsernames.Add(fichier.CreerPar)

                                ' The creator's record is fetched per file using the CreerPar
                                ' login, and its Nom becomes the display name. A failure here goes
                                ' to the outer Catch and fails the whole call with -1.
                                user = UserData.GetUser(objSession, fichier.CreerPar, 0L, 0L, False)
                                listOfUsernamePrenomNom.Add(user.Nom)

                                listFileSizeOctets.Add(fileSize)
                            End If
                            version = Nothing
                        Next fichier

                        ' All seven arrays are built together, so they always share the same
                        ' length when the count is positive.
                        retVal = listFileIDs.Count
                        If retVal > 0 Then
                            filesID = listFileIDs.ToArray()
                            filenames = listFileNames.ToArray()
                            filesSizeKo = listFileSizeOctets.ToArray()
                            documentDates = listOfDates.ToArray()
                            datesCreation = listOfDatesCreation.ToArray()
                            usagersCreation = listOfUsernames.ToArray()
                            usagersPrenomNomCreation = listOfUsernamePrenomNom.ToArray()
                        End If

                    End If

                End If

            Catch ex As Exception
                ' Unlike the other listing variants, this one logs the exception before returning
                ' -1.
                m_logger.Error("Erreur lors de la fonction GetListOfFilesFromFolder3 (" & ex.Message & ")", ex)
                retVal = -1
            End Try

        End Using
        m_logger.Debug("Fin de la fonction GetListOfFilesFromFolder3 (AlroToWebDALService)")
        Return retVal
    End Function

    ''' <summary>
    ''' Runs a search on the convention's files, by searchType, valueToSearch, metaName and a
    ''' starting folder, then applies the same extension exclusion, read-permission filter and size
    ''' rules as GetListOfFilesFromFolder. It uses the same return codes.
    ''' </summary>
    Public Function GetListOfFilesBy(ByVal userID As String, ByVal conventionID As Long, ByVal searchType As String, ByVal valueToSearch As String, ByVal metaName As String, ByVal fromFolderId As Long, ByVal excludeExtensions As String, ByVal getThumbnails As Boolean, _
                                            ByRef filesID() As Long, ByRef filenames() As String, ByRef filesSizeKo() As Integer) As Integer
        m_logger.Debug("Début de la fonction GetListOfFilesBy (AlroToWebDALService)")
        Dim retVal As Integer
        Dim convention As Convention = Nothing

        filesID = Nothing
        filenames = Nothing
        filesSizeKo = Nothing

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try

                ' get the convention
                Try
                    convention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction GetListOfFilesBy, erreur lors de GetConvention : " & ex.ToString)
                End Try
                If convention Is Nothing Then
                    retVal = -7
                End If

                Dim alrotoUserName As String = String.Empty
                If retVal = 0 Then
                    alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                        retVal = -6
                    End If
                End If

                ' Get the list of all file where "searchType" = "valueToSearch"
                If retVal = 0 Then
                    ' How searchType, valueToSearch, metaName and fromFolderId select files is
                    ' decided by Fichier.GetListOfFilesBy. This method only filters and formats
                    ' what it returns.
                    Dim filesList As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Fichier) = GED.Fichier.GetListOfFilesBy(conventionID, searchType, valueToSearch, metaName, fromFolderId, objSession)
                    If filesList.Count > 0 Then
                        Dim listFileIDs As New List(Of Long)
                        Dim listFileNames As New List(Of String)
                        Dim listFileSizeOctets As New List(Of Integer)
                        Dim excludeExtensionsList As New List(Of String)
                        Dim fileSize As Integer

                        If Not String.IsNullOrEmpty(excludeExtensions) AndAlso
                            Not String.IsNullOrEmpty(excludeExtensions.Trim()) Then

                            Dim tmpstr As String = String.Empty
                            For Each item As String In excludeExtensions.Split(",")
                                If Not String.IsNullOrEmpty(item) Then
                                    tmpstr = item.Trim().ToLower()
                                    tmpstr = tmpstr.Replace(".", String.Empty)
                                    excludeExtensionsList.Add("." & tmpstr)
                                End If
                            Next
                        End If

                        Dim principal As GED.AlrotoPrincipal = GetAlrotoPrincipal(alrotoUserName, convention, objSession)

                        For Each fichier As GALMEZA.Weldarex.AlroTo.GED.Fichier In filesList
                            Dim version As VersionFichier = fichier.VersionCourrante
                            If excludeExtensionsList.Count > 0 Then
                                If Me.IsExcludeExtenion(version.NomFichier.ToLower(), excludeExtensionsList) Then
                                    Continue For
                                End If
                            End If

                            If principal.HasPermissions(PermissionType.LECTURE, fichier, True) Then
                                listFileIDs.Add(fichier.ID)
                                listFileNames.Add(version.NomFichier)
                                If getThumbnails = True Then
                                    If version.IdMiniature > 0 OrElse Not String.IsNullOrEmpty(version.NomMiniatureUnique) Then
                                        fileSize = 8
                                    Else
                                        ' Sizes follow the same rounding as
                                        ' GetListOfFilesFromFolder, with the fixed value 8 used
                                        ' when a thumbnail exists and thumbnails are requested.
                                        fileSize = Convert.ToInt32(version.TailleOctet / 1024)
                                    End If
                                Else
                                    fileSize = Convert.ToInt32(version.TailleOctet / 1024)
                                End If
                                listFileSizeOctets.Add(fileSize)
                            End If
                            version = Nothing
                        Next fichier

                        ' The returned count covers only files that pass both the exclusion filter
                        ' and the read-permission check.
                        retVal = listFileIDs.Count
                        If retVal > 0 Then
                            filesID = listFileIDs.ToArray()
                            filenames = listFileNames.ToArray()
                            filesSizeKo = listFileSizeOctets.ToArray()
                        End If

                    End If

                End If

            Catch ex As Exception
                retVal = -1
            End Try

        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Returns True as soon as the name ends with one of the listed suffixes, and returns False for
    ''' an empty list. The comparison is case-sensitive, so callers pass a lowercased name and a
    ''' lowercased list.
    ''' </summary>
    Private Function IsExcludeExtenion(ByVal filename As String, ByVal excludeExtensionsList As List(Of String)) As Boolean
        m_logger.Debug("Début de la fonction IsExcludeExtenion (AlroToWebDALService)")
        Dim retVal As Boolean = False
        For Each fileExtension In excludeExtensionsList
            ' Each entry starts with a dot, so ".doc" matches "a.doc" but not "a.docx". A name
            ' that is exactly ".doc" also matches.
            If filename.EndsWith(fileExtension) Then
                retVal = True
                Exit For
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Reports whether a file with the given id can be found in a convention. It returns 1 when
    ''' found, 0 when not, -7 for an unknown convention, -6 for an unknown caller, and -1 on an
    ''' exception.
    ''' </summary>
    Public Function IsExistsFile(ByVal userID As String, ByVal conventionID As Long, ByVal idToSearch As Long) As Integer
        m_logger.Debug("Début de la fonction IsExistsFile (AlroToWebDALService)")
        Dim retVal As Integer
        Dim convention As Convention = Nothing

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try

                ' get the convention
                Try
                    convention = Convention.GetConvention(conventionID, objSession)
                Catch ex As Exception
                    m_logger.Error("Fonction IsExistsFile, erreur lors de GetConvention : " & ex.ToString)
                End Try
                If convention Is Nothing Then
                    retVal = -7
                End If

                Dim alrotoUserName As String = String.Empty
                If retVal = 0 Then
                    alrotoUserName = GetAlrotoUserName(userID, False, objSession)
                    If String.IsNullOrEmpty(alrotoUserName) Then
                        ' L'utiliser ne s'est pas authentifié, on retourne une erreur
                        retVal = -6
                    End If
                End If

                If retVal = 0 Then
                    ' The lookup reuses the generic search with the "OBJECTID" search type, the id
                    ' as text, no meta name and folder 0.
                    Dim filesList As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Fichier) = GED.Fichier.GetListOfFilesBy(conventionID, "OBJECTID", idToSearch.ToString(), String.Empty, 0, objSession)
                    ' Only the first result is compared, and its ID must equal the requested id,
                    ' so a non-empty result for another id still leaves 0.
                    If filesList.Count > 0 AndAlso filesList(0).ID = idToSearch Then
                        retVal = 1
                    End If
                End If

            Catch ex As Exception
                retVal = -1
            End Try

        End Using
        Return retVal
    End Function

    ''' <summary>
    ''' Checks whether a user may perform a named action on an object, passing
    ''' hasExternalAuthentication on to the user lookup. It returns 1 when allowed, -8 when refused,
    ''' -6 for an unknown user, and -1 when the object is missing or deleted or any exception
    ''' occurs.
    ''' </summary>
    Public Function ValidObjectPermissionForUserWithExternalAuthentication(ByVal objectID As Long, ByVal userID As String, ByVal permission As String, _
                                                                           ByVal hasExternalAuthentication As Boolean) As Integer

        m_logger.Debug("Début de la fonction ValidObjectPermissionForUserWithExternalAuthentication (AlroToWebDALService)")
        ' retVal starts at 1 and each later stage runs only while it is still 1, so the first
        ' failure decides the result.
        Dim retVal As Integer = 1
        Dim objet As GEDObjet = Nothing

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Using objSession

            Try
                ' Est-ce que le user est identifie
                Dim alrotoUserName As String = String.Empty
                ' The external-authentication flag is the only difference from the other methods'
                ' user lookups, which all pass False.
                alrotoUserName = GetAlrotoUserName(userID, hasExternalAuthentication, objSession)
                If String.IsNullOrEmpty(alrotoUserName) Then
                    ' L'utiliser ne s'est pas authentifié (ou le backoffice ne le représente pas), on retourne une erreur
                    retVal = -6
                End If

                ' retVal: 1->Object OK And Convention OK	,-1->objet introuvable ou délété
                If retVal = 1 Then
                    Try
                        ' The full object is loaded here rather than the simple one. A lookup
                        ' failure and a deleted object (Supprime = "O") both give -1.
                        objet = ObjetSysteme.GetObjet(objectID, objSession)
                        If objet.Supprime = "O" Then
                            retVal = -1
                        End If
                    Catch ex As Exception
                        retVal = -1
                    End Try
                End If

                If retVal = 1 Then
                    ' determine if user had the permission
                    Dim perm As PermissionType = PermissionType.DESTRUCTION

                    ' The action name is matched without regard to case, so "read" and "Read" both
                    ' map to LECTURE. A null permission string throws here and ends as -1.
                    Select Case permission.ToUpper()
                        Case "READ"
                            perm = PermissionType.LECTURE
                        Case "ADD"
                            perm = PermissionType.AJOUT
                        Case "MODIFY"
                            perm = PermissionType.MODIFICATION
                        ' Any other action name, including "DELETE" or a misspelling, keeps the
                        ' initial DESTRUCTION and is checked as a delete right.
                        Case Else
                    End Select

                    Dim convention As Ged.Convention = Convention.GetConvention(objet.IdConvention, objSession)

                    ' The principal is built for the object's own convention, so no convention id
                    ' is needed from the caller.
                    If Not Me.GetAlrotoPrincipal(alrotoUserName, convention, objSession).HasPermissions(perm, objet, True) Then
                        retVal = -8
                    End If
                End If

            Catch ex As Exception
                ' Exceptions raised after the object check, including in the convention lookup or
                ' the permission test, also end as -1, the same code used for a missing object.
                retVal = -1
            End Try
        End Using
        Return retVal
    End Function

End Class
