Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun.ConstanteGlobales
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Web
Imports System.Configuration
Imports Microsoft.Win32


''' <summary>
''' Shared, stateless helpers. All stored-file paths go through GetFilePath and the FileSystemPath
''' setting.
''' </summary>
Public Class AlroToUtils


    ''' <summary>
    ''' Construction du chemin vers le path d'index d'une convetion donnée à partir du répertoire racine de stockage local
    ''' </summary>
    ''' <param name="rootDirectory">Répertoire racine</param>
    ''' <param name="conventionID">Identifiant unique de la convention</param>
    ''' <returns>Chemin vers le path d'index</returns>
    ''' <remarks></remarks>
    Public Shared Function BuildIndexPath(ByVal rootDirectory As String, ByVal conventionID As Long) As String
        If rootDirectory Is Nothing Then
            rootDirectory = ""
        End If
        ' The root is trimmed and one trailing backslash is removed so the join below does not
        ' double it. "D:\Store\" with 42 gives "D:\Store\Convention_42"; a Nothing or blank root
        ' gives "\Convention_42".
        rootDirectory = rootDirectory.Trim
        With rootDirectory
            If .EndsWith("\") Then
                rootDirectory = rootDirectory.Remove(.Length - 1, 1)
            End If
        End With
        Return rootDirectory & "\Convention_" & conventionID.ToString
    End Function

    ''' <summary>
    ''' Permet de définir l'extension à partir de la classe de l'image dans le navigateur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileIconNumber(ByVal fileExtension As String) As String
        Dim iconName As String = String.Empty

        ' Définition du tableau de nommage des fichiers 
        If Not String.IsNullOrEmpty(fileExtension) AndAlso fileExtension.Length > 0 Then
            fileExtension = fileExtension.ToUpper
        Else
            iconName = "fichier"
            Return iconName
        End If

        Select Case fileExtension
            Case "DOC", "DOCX", "DOT", "DOTM"
                iconName = "word"
            Case "PDF"
                iconName = "pdf"
            Case "XLS", "XLSX", "CSV"
                iconName = "excel"
            Case "PPT", "PPTX", "PPS"
                iconName = "powerpoint"
            Case "VSS", "VSD", "VST", "VDX", "VSX", "VTX"
                iconName = "visio"
            Case "BMP", "PCX", "DIB"
                iconName = "bmp"
            Case "JPEG", "JPG"
                iconName = "jpeg"
            Case "PNG", "GIF"
                iconName = "png"
            Case "WAV", "CDA", "MID", "MP2", "MP3", "MOD", "WMA", "OGG", "AIF", "AAC", "M4A", "FLAC", "RM"
                iconName = "fichieraudio"
            Case "AVI", "DIVX", "MOV", "MPG", "MPEG", "MPA", "ASF", "MP4", "M2P", "VOB", "WMV", "MKV", "H264", "FLV", "3GP", "XVID", "DV"
                iconName = "fichiervideo"
            Case "ZIP", "RAR", "7Z", "7ZIP", "TAR", "MSI", "CAB", "ISO", "GZ"
                iconName = "fichiercompresse"
            Case Else
                iconName = "fichier"
        End Select
        Return iconName
    End Function

    ''' <summary>
    ''' Retourn le type de fichier en fonction de son extension.
    ''' </summary>
    ''' <param name="filepath">Le cemin du fichier</param>
    ''' <returns>Le type de fichier</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMIMEType(ByVal filepath As String) As String
        Dim mime As String = String.Empty
        Dim rp As New RegistryPermission(RegistryPermissionAccess.Read, "\\HKEY_CLASSES_ROOT")
        Dim myKey As RegistryKey = Registry.ClassesRoot
        Dim myFI As New FileInfo(filepath)
        Dim Extension As String = LCase(myFI.Extension)
        Using contentTypeKey As RegistryKey = myKey.OpenSubKey("MIME\Database\Content Type")
            For Each mimetype As String In contentTypeKey.GetSubKeyNames()
                ' FileInfo.Extension keeps the dot and is compared case-insensitively with each
                ' registered Extension value. A content type with no Extension value compares as
                ' empty, so a file without an extension matches the first such key.
                Using mimeKey As RegistryKey = contentTypeKey.OpenSubKey(mimetype)
                    If LCase(CType(mimeKey.GetValue("Extension"), String)) = Extension Then
                        mime = mimetype
                        Exit For
                    End If
                End Using
            Next
        End Using
        ' When no registered content type matches, the bare word "application" is returned rather
        ' than a full MIME type.
        If mime = String.Empty Then
            mime = "application"
        End If
        Return mime
    End Function


    ''' <summary>
    ''' Permet de transformer un stream e input en array of Byte
    ''' </summary>
    ''' <param name="objFileStream">stream</param>
    ''' <returns>array of Byte</returns>
    ''' <remarks></remarks>
    Public Shared Function BuildByteArray(ByVal objFileStream As System.IO.Stream) As Byte()
        ' Rewinding means the full content is read regardless of earlier use, so the stream must
        ' be seekable.
        If objFileStream.Position > 0 Then
            objFileStream.Position = 0
        End If

        ' The whole stream is held in memory, and a length above Integer.MaxValue makes this
        ' conversion throw. An empty stream yields a zero-length array.
        Dim ufileSize As Integer = CType(objFileStream.Length, Integer)
        Dim ufileData(ufileSize - 1) As Byte
        objFileStream.Read(ufileData, 0, ufileSize)

        If Not objFileStream Is Nothing Then
            ' The stream is closed here, so callers must not reuse it.
            objFileStream.Flush()
            objFileStream.Close()
        End If

        Return ufileData
    End Function

    ''' <summary>
    ''' Ecrit un stream sur disque et retoune le nom unique du fichier créé
    ''' </summary>
    ''' <param name="inputStream">Le stream à écrire</param>
    ''' <returns>Le nom du fichier créé</returns>
    ''' <remarks></remarks>
    Public Shared Function WriteFileToDisk(ByVal inputStream As Stream) As String
        Return WriteFileToDisk(inputStream, String.Empty)
    End Function

    ''' <summary>
    ''' Ecrit un stream sur disque sous le nom spécifié.
    ''' </summary>
    ''' <param name="inputStream">Le stream à écrire</param>
    ''' <param name="uniqueFilename">Le nom de destination du fichier, si la valeur de ce paramêtre est vide un nom aléateoire est donnée au fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WriteFileToDisk(ByVal inputStream As Stream, ByVal uniqueFilename As String) As String
        Dim isRandomFileName As Boolean = False

        If String.IsNullOrEmpty(uniqueFilename) Then
            ' A GUID string always has more than the three characters GetFilePath needs.
            uniqueFilename = Guid.NewGuid.ToString
            isRandomFileName = True
        End If

        Dim filePath As String = GetFilePath(uniqueFilename)
        Directory.CreateDirectory(filePath)

        filePath &= uniqueFilename

        ' An explicit name replaces any existing file with that name. A generated GUID name is
        ' taken as new and is not checked.
        If Not isRandomFileName Then
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        End If

        Dim br As BinaryReader = New BinaryReader(inputStream)
        Dim fileLength As Long = inputStream.Length
        Dim bytesRead As Integer = 0
        Dim maxByteArraySize As Integer = 65536
        ' VB array bounds are inclusive, so this buffer holds 65,537 bytes and each chunk is at
        ' most that size.
        Dim buffer(maxByteArraySize) As Byte
        Dim chunkLength As Integer = 0

        Using fs As New FileStream(filePath, FileMode.Create)

        ' The loop copies inputStream.Length bytes from the stream's current position. The stream
        ' must therefore report its length and be positioned at its start.
        While fileLength > 0

            If fileLength < buffer.Length Then
                chunkLength = CInt(fileLength)
            Else
                chunkLength = buffer.Length
            End If

            bytesRead = br.Read(buffer, 0, chunkLength)
            fs.Write(buffer, 0, bytesRead)
            fs.Flush()
            fileLength = fileLength - bytesRead
        End While

        End Using
        ' Closing the reader also closes inputStream, so the caller cannot use it afterwards.
        br.Close()

        ' The returned name is the key later passed to ReadFileFromDisk, the checksum methods and
        ' DeleteFileFromDisk.
        Return uniqueFilename
    End Function

    ''' <summary>
    ''' Retourne un stream d'accès au fichier
    ''' </summary>
    ''' <param name="uniqueFilename">Nom unique du fichier</param>
    ''' <returns>Le stream accès au fichier</returns>
    ''' <remarks></remarks>
    Public Shared Function ReadFileFromDisk(ByVal uniqueFilename As String) As FileStream
        ' A missing file raises FileNotFoundException. FileShare.Read lets other readers open the
        ' file but blocks writing or deleting it until the stream is disposed.
        Dim filePath As String = GetFilePath(uniqueFilename)
        filePath &= uniqueFilename
        ' Le flux reste ouvert, il est libéré par l'appelant
        Return New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
    End Function


    ''' <summary>
    ''' Permet de calculer le code checksum du fichier depuis le disque apres l'upload
    ''' </summary>
    ''' <param name="uniqueFilename">Valeur du nom unique d'un fichier.</param>
    ''' <returns>le Checksum du fichier</returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateFileCheckSum(ByVal uniqueFilename As String) As String
        Dim filePath As String = GetFilePath(uniqueFilename)
        filePath &= uniqueFilename
        Using fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            Dim sha As HashAlgorithm = SHA512.Create()
            Dim hash() As Byte = sha.ComputeHash(fs)
            ' Base64 of the 64-byte SHA-512 hash is 88 characters. CalculateFileCheckSumSHA_512
            ' returns the same value for the same file.
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>
    ''' Permet de calculer le code checksum du fichier à partir d'un stream
    ''' </summary>
    ''' <param name="fs">stream du fichier</param>
    ''' <returns>le Checksum du fichier stream</returns>
    ''' <remarks>surchage de la methode CalculateCheckSum</remarks>
    Public Shared Function CalculateFileCheckSum(ByVal fs As Stream) As String
        ' Rewinding requires a seekable stream. The stream is left at its end and is not closed.
        fs.Position = 0
        Dim sha As HashAlgorithm = SHA512.Create()
        Dim hash() As Byte = sha.ComputeHash(fs)
        Return Convert.ToBase64String(hash)
    End Function

    ''' <summary>
    ''' Calculer le checksum d'un fichier réel
    ''' </summary>
    ''' <param name="uniqueFilename">nom unique du fichier</param>
    ''' <returns>le Checksum du fichier stream avec SHA512</returns>
    ''' <remarks>surchage de la methode CalculateCheckSum</remarks>
    Public Shared Function CalculateFileCheckSumSHA_512(ByVal uniqueFilename As String) As String
        Dim filePath As String = GetFilePath(uniqueFilename)
        filePath &= uniqueFilename
        Using fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            fs.Position = 0
            Dim Provider As SHA512 = SHA512.Create()
            Dim hash() As Byte = Provider.ComputeHash(fs)
            Return Convert.ToBase64String(hash)
        End Using
    End Function

    ''' <summary>
    ''' Calculer le checksum d'une source de données
    ''' </summary>
    ''' <param name="fs">nom unique du fichier</param>
    ''' <returns>le Checksum du fichier stream avec SHA512</returns>
    ''' <remarks>surchage de la methode CalculateCheckSum</remarks>
    Public Shared Function CalculateFileCheckSumSHA512(ByVal fs As Stream) As String
        ' Same rules as CalculateFileCheckSum(Stream): the stream must be seekable, and it is left
        ' at its end and open.
        fs.Position = 0
        Dim Provider As SHA512 = SHA512.Create()
        Dim hash() As Byte = Provider.ComputeHash(fs)
        Return Convert.ToBase64String(hash)
    End Function

    ''' <summary>
    ''' Calculer le checksum d'un tableau de byte
    ''' </summary>
    ''' <param name="fileBytes">Tableau de byte du fichier</param>
    ''' <returns>Checksum en mode SHA-512</returns>
    ''' <remarks>surchage de la methode CalculateCheckSum</remarks>
    Public Shared Function CalculateFileBytesCheckSumSHA512(fileBytes() As Byte) As String
        Dim result As String
        Try
            Using sha512Provider As SHA512 = SHA512.Create()
                ' This overload returns 128 lowercase hex characters. The other checksum methods
                ' return an 88-character Base64 string for the same 64-byte SHA-512 hash, so
                ' values in the two formats cannot be compared directly.
                result = BitConverter.ToString(sha512Provider.ComputeHash(fileBytes)).Replace("-", "").ToLowerInvariant()
            End Using
        Catch ex As Exception
            ' A Nothing array, or any hashing failure, gives an empty string instead of an
            ' exception.
            result = String.Empty
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Construit le répertoire de stockage d'un fichier à partir des trois premiers caractères de son nom unique
    ''' </summary>
    ''' <param name="uniqueFilename">Le nom unique du fichier.</param>
    ''' <returns>Le chemin du répertoire</returns>
    ''' <remarks></remarks>
    Private Shared Function GetFilePath(ByVal uniqueFilename As String) As String
        ' Stored files are spread over three folder levels taken from the first three characters
        ' of the unique name, so root R and name "abc123" give R\a\b\c\ (R/a/b/c/ under Mono on
        ' Linux, where Directory.CreateDirectory takes a backslash literally). GetChar is 1-based and
        ' throws when the name is Nothing or shorter than three characters. Writing, reading,
        ' hashing and deleting all build their path here, which is what keeps them pointing at the
        ' same file.
        Dim filePath As String = ConfigurationManager.AppSettings("FileSystemPath")
        For i As Integer = 1 To 3
            filePath = filePath & Path.DirectorySeparatorChar & GetChar(uniqueFilename, i)
            If i = 3 Then
                filePath &= Path.DirectorySeparatorChar
            End If
        Next
        Return filePath
    End Function

    ''' <summary>
    ''' Supprime un fichier du disque
    ''' </summary>
    ''' <param name="uniqueFilename">Le nom unique du fichier.</param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteFileFromDisk(ByVal uniqueFilename As String)
        Dim filePath As String = GetFilePath(uniqueFilename)
        filePath &= uniqueFilename
        ' A file that does not exist is ignored without error.
        If Not String.IsNullOrEmpty(filePath) Then
            If File.Exists(filePath) Then
                IO.File.Delete(filePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converti une date en string, de formart AAAAMMJJ
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildDateString(ByVal value As String) As String
        Dim resultat As String = String.Empty
        Dim d As Date = Date.MinValue
        Try
            ' The text is converted with the current culture. Unparsable text, or a value equal to
            ' Date.MinValue, gives an empty string.
            d = CType(value, Date)
        Catch ex As Exception
        End Try
        If d <> Date.MinValue Then
            resultat = BuildDateString(d)
        End If
        Return resultat
    End Function

    Public Shared Function BuildDateString(ByVal date_ As Date) As String
        ' The year is padded to four digits and the month and day to two, so the result is always
        ' eight characters and sorts in date order as text.
        Return date_.Year.ToString.PadLeft(4, "0"c) & date_.Month.ToString.PadLeft(2, "0"c) & date_.Day.ToString.PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Retourne le caratère de la valeur true ou false
    ''' </summary>
    ''' <param name="value">La valeur à tester </param>
    ''' <returns>Le caractère du booléen</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCharFromBoolean(ByVal value As Boolean) As Char
        If value Then
            Return "1"c
        End If
        Return "0"c
    End Function

    ''' <summary>
    ''' Retourne la valeur bouléenne correspondante de la valeur string. Par convenance, 0=false and 1=true.
    ''' </summary>
    ''' <param name="value">La valeur de conversion</param>
    ''' <returns>la valeur bouléenne</returns>
    ''' <remarks></remarks>
    Public Shared Function SetBooleanFromChar(ByVal value As String) As Boolean
        ' Only exactly "1" gives True; Nothing, "" and "true" give False. This is the inverse of
        ' GetCharFromBoolean.
        Return (value = "1")
    End Function

    ''' <summary>
    ''' Retourne la valeur booleenne si le fichier est à exclure ou pas.
    ''' </summary>
    ''' <param name="extension">L'extension du fichier</param>
    ''' <returns>Une valeur booleenne qui definit si le fichier est a miniaturiser</returns>
    ''' <remarks>Lecture de la valeur depuis la configuration files</remarks>
    Public Shared Function ExclureFichier(ByVal extension As String) As Boolean
        Dim extensionFichiersExclus As String = System.Configuration.ConfigurationManager.AppSettings("ExcludeExtensionFromMiniaturisation")
        ' True means the file is kept for thumbnailing; False means its extension is in the
        ' excluded list. A missing or blank setting excludes nothing.
        Dim isValidFile As Boolean = True

        'Extraction des extensions
        If Not String.IsNullOrEmpty(extensionFichiersExclus) Then
            If Not String.IsNullOrEmpty(extensionFichiersExclus.Trim) Then

                ' Entries are not trimmed, so list them without dots or spaces, e.g. "pdf,tif". An
                ' entry written " tif" would become ". tif" and never match.
                Dim tableauExtensions() As String = extensionFichiersExclus.Split(","c)
                Dim listeExtensions As New List(Of String)
                For Each ext As String In tableauExtensions
                    If Not String.IsNullOrEmpty(ext) Then
                        listeExtensions.Add("." & ext.ToLower)
                    End If
                Next

                If listeExtensions.Count > 0 Then

                    For Each e As String In listeExtensions
                        ' This is a substring test on the given extension, which must include its
                        ' leading dot and be lowercase to match. ".tif" also excludes ".tiff".
                        If extension.Contains(e) Then
                            isValidFile = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return isValidFile
    End Function


    Public Shared Function ValidateKey(ByVal key As String) As Boolean
        Try
            Dim date_ As Date = Date.MinValue
            ' If the decrypted text is not a date, TryParse leaves Date.MinValue and the key
            ' fails. Any decryption exception is caught below and also gives False.
            Date.TryParse(CryptoUtils.DecryptTripleDES(key), date_)
            ' The key is accepted only when the decrypted date is in the past and less than two
            ' hours old. A key stamped 90 minutes ago passes; one stamped 121 minutes ago, or in
            ' the future, fails.
            If date_ <> Date.MinValue AndAlso date_ < Now Then
                date_ = date_.AddHours(2)
                If date_ > Now Then
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Retourne le suffic d'un element de date en f(culture)
    ''' </summary>
    ''' <param name="day">La date à formatter</param>
    ''' <param name="language">La langue</param>
    ''' <returns>la valeur suffix</returns>
    ''' <remarks>Fait pour la version anglaise st, th, rd, nd</remarks>
    Public Shared Function GetSuffixDate(ByVal day As String, ByVal language As String) As String
        Dim suffix As String = String.Empty
        ' Only the exact string "En-US" gets a suffix; any other language, including "en-US",
        ' returns an empty string. In this branch Integer.Parse throws if day is not numeric.
        If language = "En-US" Then
            suffix = "th"
            ' Days 11 to 20 always take "th". Other days follow their last digit: 1 → "st", 22 →
            ' "nd", 23 → "rd", 30 → "th".
            If Integer.Parse(day) < 11 OrElse Integer.Parse(day) > 20 Then
                day = day.ToCharArray()(day.ToCharArray.Length - 1).ToString
                Select Case day
                    Case "1"
                        suffix = "st"
                    Case "2"
                        suffix = "nd"
                    Case "3"
                        suffix = "rd"
                End Select
            End If
        End If
        Return suffix
    End Function

    ''' <summary>
    ''' Retourne l'extension d'un nom de fichier, sans le point
    ''' </summary>
    ''' <param name="nomFichier">Le nom du fichier</param>
    ''' <returns>L'extension, ou une chaîne vide</returns>
    ''' <remarks></remarks>
    Public Shared Function GetExtension(ByVal nomFichier As String) As String
        Dim extens As String = ""

        If (Not String.IsNullOrEmpty(nomFichier)) AndAlso nomFichier.Contains(".") Then
            ' Only the text after the last dot is returned: "archive.tar.gz" → "gz", "name." → "",
            ' and a name without a dot → "".
            extens = nomFichier.Substring((nomFichier.LastIndexOf(".") + 1), nomFichier.Length - (nomFichier.LastIndexOf(".") + 1))
        End If
        Return extens
    End Function

    ''' <summary>
    ''' Retourne où non I?extension du fichier est valide vis-à-vis la configuration, non sensitive
    ''' </summary>
    ''' <param name="nomfichier">Nom en cours de validation</param>
    ''' <returns>True ou False</returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidExtension(ByVal nomfichier As String) As Boolean
        ' A name without an extension is looked up as ".".
        Dim ext As String = "." & AlroToUtils.GetExtension(nomfichier).ToLower
        Return ConstanteGlobales.ALLOWEDFILESEXTENSIONS.Contains(ext)
    End Function

    ''' <summary>
    ''' Retourne si l'extension est visualisable ou pas.
    ''' </summary>
    ''' <param name="nomfichier">Le nom du fichier à tester</param>
    ''' <returns>true or false</returns>
    ''' <remarks>Compléments : rtf, dot, xls, ppt, vss, vsd, vst et vsx</remarks>
    Public Shared Function IsValidViewerFile(ByVal nomfichier As String) As Boolean
        Dim retour As Boolean = False
        Dim extension As String = AlroToUtils.GetExtension(nomfichier).ToLower
        ' The extension is compared lowercase and without its dot, and both groups return True.
        Select Case extension
            Case "pdf", "bmp", "dib", "jpg", "jpeg", "gif", "png", "tif", "tiff"
                'Format natifs interprétés par Flash
                retour = True

            Case "doc", "rtf", "dot", "docx", "html", "htm",
                 "xls", "xlsx",
                 "ppt", "pps", "pptx", "pptm",
                 "msg", "eml",
                 "txt", "csv",
                 "vss", "vsd", "vst", "vdx", "vsx", "vtx"
                retour = True
        End Select

        Return retour
    End Function

    ''' <summary>
    ''' Retourne le code anglais d'un champ de fusion à partir de son code français
    ''' </summary>
    ''' <param name="code">Le code français du champ de fusion</param>
    ''' <returns>Le code anglais, ou une chaîne vide si le code est inconnu</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMergeFieldEnglishCode(ByVal code As String) As String
        ' Codes must match exactly, case included, and an unknown code returns an empty string.
        ' Each entry needs its inverse in GetMergeFieldFrenchCode so a code survives a round trip.
        GetMergeFieldEnglishCode = String.Empty

        Select Case code
            Case "AppuyePar"
                GetMergeFieldEnglishCode = "SupportedBy"
            Case "AutresPresences"
                GetMergeFieldEnglishCode = "OtherPresences"
            Case "CodeUnitAdm0"
                GetMergeFieldEnglishCode = "AdmUnitCode0"
            Case "CommentaireApresReso0"
                GetMergeFieldEnglishCode = "CommentAfterReso0"
            Case "CommentaireAvantReso0"
                GetMergeFieldEnglishCode = "CommentBeforeReso0"
            Case "DateImpression"
                GetMergeFieldEnglishCode = "PrintDate"
            Case "DateSeance"
                GetMergeFieldEnglishCode = "CouncilSessionDate"
            Case "DateHeureSeance"
                GetMergeFieldEnglishCode = "CouncilSessionDateTime"
            Case "DescriptifResultatVote0"
                GetMergeFieldEnglishCode = "ResultVoteDescription0"
            Case "DescUniteAdm0"
                GetMergeFieldEnglishCode = "AdmUnitDesc0"
            Case "DirecteurGeneral"
                GetMergeFieldEnglishCode = "GeneralDirector"
            Case "DureeTemps0"
                GetMergeFieldEnglishCode = "DurationTime0"
            Case "Greffier"
                GetMergeFieldEnglishCode = "Clerk"
            Case "GreffierAdjoint"
                GetMergeFieldEnglishCode = "AssistantClerk"
            Case "HeureDebut0"
                GetMergeFieldEnglishCode = "StartTime0"
            Case "ListeMembresAbsents"
                GetMergeFieldEnglishCode = "MembersListAbsent"
            Case "ListeMembresPresents"
                GetMergeFieldEnglishCode = "MembersListPresent"
            Case "ListeMembres"
                GetMergeFieldEnglishCode = "MembersList"
            Case "ListeMembresAbstention0"
                GetMergeFieldEnglishCode = "MembersListAbstention0"
            Case "ListeMembresContre0"
                GetMergeFieldEnglishCode = "MembersListAgainst0"
            Case "ListeMembresPour0"
                GetMergeFieldEnglishCode = "MembersListFor0"
            Case "MaireOuMaireSuppleant"
                GetMergeFieldEnglishCode = "MayorOrSubstituteMayor"
            Case "NoCertificatCredit0"
                GetMergeFieldEnglishCode = "NoCreditCertificate0"
            Case "NoDossierGD0"
                GetMergeFieldEnglishCode = "NumberFolderGD0"
            Case "NbrPages"
                GetMergeFieldEnglishCode = "NumberPages"
            Case "NotePersonnelle0"
                GetMergeFieldEnglishCode = "PersonalNote0"
            Case "NumeroSeance"
                GetMergeFieldEnglishCode = "SessionNumber"
            Case "NumDansOrdreDuJour0"
                GetMergeFieldEnglishCode = "NumInSchedule0"
            Case "NSOJ0"
                GetMergeFieldEnglishCode = "NSS0"
            Case "NumTitreDansOrdreDuJour0"
                GetMergeFieldEnglishCode = "NumTitleInSchedule0"
            Case "NumTitreDansSeance0"
                GetMergeFieldEnglishCode = "NumTitleInCouncilSession0"
            Case "NumTitreSectionOrdreDuJour0"
                GetMergeFieldEnglishCode = "NumTitleSectionSchedule0"
            Case "OrdreDuJour"
                GetMergeFieldEnglishCode = "Schedule"
            Case "ProposePar"
                GetMergeFieldEnglishCode = "ProposedBy"
            Case "TexteReso0"
                GetMergeFieldEnglishCode = "TextReso0"
            Case "TitreDansOrdreDuJour0"
                GetMergeFieldEnglishCode = "TitleInSchedule0"
            Case "TitreDansSeance0"
                GetMergeFieldEnglishCode = "TitleInCouncilSession0"
            Case "TitreSectionOrdreDuJour0"
                GetMergeFieldEnglishCode = "TitleSectionSchedule0"
            Case "TypeAssemblee"
                GetMergeFieldEnglishCode = "AssemblyType"
            Case "VoteContre0"
                GetMergeFieldEnglishCode = "VoteAgainst0"
            Case "VotePour0"
                GetMergeFieldEnglishCode = "VoteFor0"
            Case "CpSignatureApprobateur1"
                GetMergeFieldEnglishCode = "PfApproverSignature1"
            Case "CpSignatureApprobateur2"
                GetMergeFieldEnglishCode = "PfApproverSignature2"
            Case "CpSignatureApprobateur3"
                GetMergeFieldEnglishCode = "PfApproverSignature3"
            Case "CpSignatureApprobateur4"
                GetMergeFieldEnglishCode = "PfApproverSignature4"
            Case "CpSignatureApprobateur5"
                GetMergeFieldEnglishCode = "PfApproverSignature5"
            Case "CpDateApprobation1"
                GetMergeFieldEnglishCode = "PfApprovalDate1"
            Case "CpDateApprobation2"
                GetMergeFieldEnglishCode = "PfApprovalDate2"
            Case "CpDateApprobation3"
                GetMergeFieldEnglishCode = "PfApprovalDate3"
            Case "CpDateApprobation4"
                GetMergeFieldEnglishCode = "PfApprovalDate4"
            Case "CpDateApprobation5"
                GetMergeFieldEnglishCode = "PfApprovalDate5"
            Case "CpNomApprobateur1"
                GetMergeFieldEnglishCode = "PfApproverName1"
            Case "CpNomApprobateur2"
                GetMergeFieldEnglishCode = "PfApproverName2"
            Case "CpNomApprobateur3"
                GetMergeFieldEnglishCode = "PfApproverName3"
            Case "CpNomApprobateur4"
                GetMergeFieldEnglishCode = "PfApproverName4"
            Case "CpNomApprobateur5"
                GetMergeFieldEnglishCode = "PfApproverName5"
        End Select

    End Function

    ''' <summary>
    ''' Retourne le code français d'un champ de fusion à partir de son code anglais
    ''' </summary>
    ''' <param name="code">Le code anglais du champ de fusion</param>
    ''' <returns>Le code français, ou une chaîne vide si le code est inconnu</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMergeFieldFrenchCode(ByVal code As String) As String
        ' This is the mirror of GetMergeFieldEnglishCode; add a new field to both tables.
        GetMergeFieldFrenchCode = String.Empty

        Select Case code
            Case "SupportedBy"
                GetMergeFieldFrenchCode = "AppuyePar"
            Case "OtherPresences"
                GetMergeFieldFrenchCode = "AutresPresences"
            Case "AdmUnitCode0"
                GetMergeFieldFrenchCode = "CodeUnitAdm0"
            Case "CommentAfterReso0"
                GetMergeFieldFrenchCode = "CommentaireApresReso0"
            Case "CommentBeforeReso0"
                GetMergeFieldFrenchCode = "CommentaireAvantReso0"
            Case "PrintDate"
                GetMergeFieldFrenchCode = "DateImpression"
            Case "CouncilSessionDate"
                GetMergeFieldFrenchCode = "DateSeance"
            Case "CouncilSessionDateTime"
                GetMergeFieldFrenchCode = "DateHeureSeance"
            Case "ResultVoteDescription0"
                GetMergeFieldFrenchCode = "DescriptifResultatVote0"
            Case "AdmUnitDesc0"
                GetMergeFieldFrenchCode = "DescUniteAdm0"
            Case "GeneralDirector"
                GetMergeFieldFrenchCode = "DirecteurGeneral"
            Case "DurationTime0"
                GetMergeFieldFrenchCode = "DureeTemps0"
            Case "Clerk"
                GetMergeFieldFrenchCode = "Greffier"
            Case "AssistantClerk"
                GetMergeFieldFrenchCode = "GreffierAdjoint"
            Case "StartTime0"
                GetMergeFieldFrenchCode = "HeureDebut0"
            Case "MembersListAbsent"
                GetMergeFieldFrenchCode = "ListeMembresAbsents"
            Case "MembersListPresent"
                GetMergeFieldFrenchCode = "ListeMembresPresents"
            Case "MembersList"
                GetMergeFieldFrenchCode = "ListeMembres"
            Case "MembersListAbstention0"
                GetMergeFieldFrenchCode = "ListeMembresAbstention0"
            Case "MembersListAgainst0"
                GetMergeFieldFrenchCode = "ListeMembresContre0"
            Case "MembersListFor0"
                GetMergeFieldFrenchCode = "ListeMembresPour0"
            Case "MayorOrSubstituteMayor"
                GetMergeFieldFrenchCode = "MaireOuMaireSuppleant"
            Case "NoCreditCertificate0"
                GetMergeFieldFrenchCode = "NoCertificatCredit0"
            Case "NumberFolderGD0"
                GetMergeFieldFrenchCode = "NoDossierGD0"
            Case "NumberPages"
                GetMergeFieldFrenchCode = "NbrPages"
            Case "PersonalNote0"
                GetMergeFieldFrenchCode = "NotePersonnelle0"
            Case "SessionNumber"
                GetMergeFieldFrenchCode = "NumeroSeance"
            Case "NumInSchedule0"
                GetMergeFieldFrenchCode = "NumDansOrdreDuJour0"
            Case "NSS0"
                GetMergeFieldFrenchCode = "NSOJ0"
            Case "NumTitleInSchedule0"
                GetMergeFieldFrenchCode = "NumTitreDansOrdreDuJour0"
            Case "NumTitleInCouncilSession0"
                GetMergeFieldFrenchCode = "NumTitreDansSeance0"
            Case "NumTitleSectionSchedule0"
                GetMergeFieldFrenchCode = "NumTitreSectionOrdreDuJour0"
            Case "Schedule"
                GetMergeFieldFrenchCode = "OrdreDuJour"
            Case "ProposedBy"
                GetMergeFieldFrenchCode = "ProposePar"
            Case "TextReso0"
                GetMergeFieldFrenchCode = "TexteReso0"
            Case "TitleInSchedule0"
                GetMergeFieldFrenchCode = "TitreDansOrdreDuJour0"
            Case "TitleInCouncilSession0"
                GetMergeFieldFrenchCode = "TitreDansSeance0"
            Case "TitleSectionSchedule0"
                GetMergeFieldFrenchCode = "TitreSectionOrdreDuJour0"
            Case "AssemblyType"
                GetMergeFieldFrenchCode = "TypeAssemblee"
            Case "VoteAgainst0"
                GetMergeFieldFrenchCode = "VoteContre0"
            Case "VoteFor0"
                GetMergeFieldFrenchCode = "VotePour0"
            Case "PfApproverSignature1"
                GetMergeFieldFrenchCode = "CpSignatureApprobateur1"
            Case "PfApproverSignature2"
                GetMergeFieldFrenchCode = "CpSignatureApprobateur2"
            Case "PfApproverSignature3"
                GetMergeFieldFrenchCode = "CpSignatureApprobateur3"
            Case "PfApproverSignature4"
                GetMergeFieldFrenchCode = "CpSignatureApprobateur4"
            Case "PfApproverSignature5"
                GetMergeFieldFrenchCode = "CpSignatureApprobateur5"
            Case "PfApprovalDate1"
                GetMergeFieldFrenchCode = "CpDateApprobation1"
            Case "PfApprovalDate2"
                GetMergeFieldFrenchCode = "CpDateApprobation2"
            Case "PfApprovalDate3"
                GetMergeFieldFrenchCode = "CpDateApprobation3"
            Case "PfApprovalDate4"
                GetMergeFieldFrenchCode = "CpDateApprobation4"
            Case "PfApprovalDate5"
                GetMergeFieldFrenchCode = "CpDateApprobation5"
            Case "PfApproverName1"
                GetMergeFieldFrenchCode = "CpNomApprobateur1"
            Case "PfApproverName2"
                GetMergeFieldFrenchCode = "CpNomApprobateur2"
            Case "PfApproverName3"
                GetMergeFieldFrenchCode = "CpNomApprobateur3"
            Case "PfApproverName4"
                GetMergeFieldFrenchCode = "CpNomApprobateur4"
            Case "PfApproverName5"
                GetMergeFieldFrenchCode = "CpNomApprobateur5"
        End Select

    End Function

    ''' <summary>
    ''' Retourne le folder temporaire de l'application baséé sur la config
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTemporaryFilesFolder() As String
        Dim tempFolder As String
        ' La clé des fichiers temporaire permet de spécifier un
        ' repertoire fichier temp qui se trouve en dehors de l'application
        ' Si non spécifié alors c'est le repertoire défini dans l'application
        ' Alors le Chemin est ~/FichiersTemp/Guid.ToString()
        ' Sinon le chemin est gerer par la configuration
        If ConfigurationManager.AppSettings("RepertoireFichiersTemporaires") = Nothing OrElse
            ConfigurationManager.AppSettings("RepertoireFichiersTemporaires") = "" Then
            ' Every call returns a new GUID folder name, and the folder is not created here. This
            ' branch needs HttpContext.Current, so it works only inside a web request.
            tempFolder = HttpContext.Current.Server.MapPath("~/FichiersTemp/") & Guid.NewGuid().ToString()
        Else
            tempFolder = ConfigurationManager.AppSettings("RepertoireFichiersTemporaires") & "\" &
                         Guid.NewGuid().ToString()
        End If
        Return tempFolder
    End Function

    ''' <summary>
    ''' Retourne le booléen de validation d'extension de fichier MS OFFICE
    ''' </summary>
    ''' <param name="fileName">Nom du fichier</param>
    ''' <returns>Booléen de type Boolean</returns>
    Public Shared Function IsOfficeFile(ByVal fileName As String) As Boolean
        Dim retour As Boolean = False
        Dim extension As String = AlroToUtils.GetExtension(fileName).ToLower
        Select Case extension
            Case "doc", "docx", "docm", "ppt", "pptm", "pptx", "xls", "xlsx", "xlsm"
                'Format OFFICE
                retour = True
            Case Else
                retour = False

        End Select

        Return retour
    End Function


    ''' <summary>
    ''' Retourne le booléen de validation d'extension de fichier Image
    ''' </summary>
    ''' <param name="fileName">Nom du fichier</param>
    ''' <returns>Booléen de type Boolean</returns>
    Public Shared Function IsImageFile(ByVal fileName As String) As Boolean
        Dim retour As Boolean = False
        Dim extension As String = AlroToUtils.GetExtension(fileName).ToLower
        Select Case extension
            Case "jpeg", "jpg", "bmp", "pcx", "dib", "png", "gif", "tif", "tiff"
                'Format d'image
                retour = True
            Case Else
                retour = False

        End Select

        Return retour
    End Function

    ''' <summary>
    ''' Outil permettant de copier un stream dans une autre stream.
    ''' </summary>
    ''' <param name="input">Le stream d'entrée.</param>
    ''' <param name="output">Le stream de sortie.</param>
    ''' <returns>Le nombre total de bytes copiés</returns>
    ''' <remarks></remarks>
    Public Shared Function CopyStream(ByVal input As Stream, ByVal output As Stream) As Int32
        If Not input.CanRead Then
            Throw New ArgumentException("Input stream must support CanRead")
        End If
        If Not output.CanWrite Then
            Throw New ArgumentException("Output stream must support CanWrite")
        End If

        ' The bound is inclusive, so the buffer holds 32,769 bytes.
        Dim Buffer As Byte() = New Byte(32768) {}
        Dim Read As Int32
        Dim TotalBytesWritten As Int32
        ' Copying starts at the current position of input and stops when Read returns 0; the last
        ' pass writes zero bytes. Neither stream is rewound or closed.
        Do
            Read = input.Read(Buffer, 0, Buffer.Length)
            output.Write(Buffer, 0, Read)
            TotalBytesWritten += Read
        Loop While Read > 0
        Return TotalBytesWritten
    End Function

End Class
