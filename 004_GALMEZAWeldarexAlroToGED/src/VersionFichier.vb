' Describes one version of a stored file: number, size, content type, names, checksum, raw-data
' and thumbnail references. For a new version, Save rewinds the stream or copies it into memory.
' Outside Box and AWS builds, it then writes the file to disk and hashes it, or hashes the stream,
' before inserting through the "document" DAL. Existing versions are only updated, and both paths
' ask for the parent to be reindexed. The remaining methods duplicate raw data, read the stored
' file back, clone descriptive fields, build thumbnails and classify files by extension.
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration
Imports System.Drawing.Drawing2D
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Linq

Public Class VersionFichier
    Inherits GEDObjet

#Region "Attributes"

    Private m_numeroVersion As Integer
    Private m_tailleOctet As Long
    Private m_idFichier As Long
    Private m_idRawData As Long
    Private m_contentType As String
    Private m_nomFichier As String
    Private m_verrouille As Boolean

    Private m_nomFichierUnique As String
    Private m_checkSum As String

    Private m_updateObjProperties As Boolean = False
    Private m_idMiniature As Long
    Private m_nomMiniatureUnique As String
    Private m_UrlMicrosoft365 As String
    ''' <summary>
    ''' Mise à jour du champs GEDOBJET .modifieLe (Plusieurs mise à jour survienne lors de la syncro des métadonnées des dossiers parent vers l'ensemble des fichiers ex: jeu de métadonnée).
    ''' </summary>
    ''' <remarks>valeur par défaut TRUE</remarks>
    Public Property UpdateModifieLe As Boolean = True

    Public Property ResolutionGenerated As Boolean = False

#End Region

    ''' <summary>
    ''' Marks the instance with the version type inherited from GEDObjet.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Type = GEDObjetTypes.VersionFicher
    End Sub

#Region "Properties"

    Public Property IdFichier() As Long
        Get
            Return Me.m_idFichier
        End Get
        Set(ByVal Value As Long)
            Me.m_idFichier = Value
        End Set
    End Property

    Public Property IdRawData() As Long
        Get
            Return Me.m_idRawData
        End Get
        Set(ByVal Value As Long)
            Me.m_idRawData = Value
        End Set
    End Property

    Public Property IdMiniature() As Long
        Get
            Return Me.m_idMiniature
        End Get
        Set(ByVal Value As Long)
            Me.m_idMiniature = Value
        End Set
    End Property

    Public Property NumeroVersion() As Integer
        Get
            Return Me.m_numeroVersion
        End Get
        Set(ByVal Value As Integer)
            Me.m_numeroVersion = Value
        End Set
    End Property

    Public Property ContentType() As String
        Get
            Return Me.m_contentType
        End Get
        Set(ByVal Value As String)
            Me.m_contentType = Value
        End Set
    End Property

    Public Property TailleOctet() As Long
        Get
            Return Me.m_tailleOctet
        End Get
        Set(ByVal Value As Long)
            Me.m_tailleOctet = Value
        End Set
    End Property

    Public Property NomFichier() As String
        Get
            Return Me.m_nomFichier
        End Get
        Set(ByVal Value As String)
            Me.m_nomFichier = Value
        End Set
    End Property

    Public Property Verrouille() As Boolean
        Get
            Return Me.m_verrouille
        End Get
        Set(ByVal Value As Boolean)
            Me.m_verrouille = Value
        End Set
    End Property

    Public Property NomFichierUnique() As String
        Get
            Return Me.m_nomFichierUnique
        End Get
        Set(ByVal Value As String)
            Me.m_nomFichierUnique = Value
        End Set
    End Property

    Public Property NomMiniatureUnique() As String
        Get
            Return Me.m_nomMiniatureUnique
        End Get
        Set(ByVal Value As String)
            Me.m_nomMiniatureUnique = Value
        End Set
    End Property

    Public Property CheckSum() As String
        Get
            Return Me.m_checkSum
        End Get
        Set(ByVal Value As String)
            Me.m_checkSum = Value
        End Set
    End Property

    Public Property UpdateObjProperties() As Boolean
        Get
            Return Me.m_updateObjProperties
        End Get
        Set(ByVal Value As Boolean)
            Me.m_updateObjProperties = Value
        End Set
    End Property

    Public Property UrlMicrosoft365() As String
        Get
            Return Me.m_UrlMicrosoft365
        End Get
        Set(ByVal Value As String)
            Me.m_UrlMicrosoft365 = Value
        End Set
    End Property

#End Region

#Region "Méthodes publiques"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' La méthode Save permet de sauver l'objet VersionFichier et ses propriétés dans le
    ''' datastore
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal InputStream As System.IO.Stream)
        Try
            Dim dalDoc As IDocumentDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
            ' Only an ID of exactly 0 counts as new. For existing versions the stream's content is
            ' ignored, though the Finally block may still close it.
            Dim isnew As Boolean = Me.ID = 0
            If isnew Then   ' version nouvellement créée
                If InputStream IsNot Nothing Then
                    ' A seekable stream is rewound in place. A non-seekable one is copied into a
                    ' MemoryStream that replaces the parameter, so the later steps and the Finally
                    ' block work on that copy.
                    If InputStream.CanSeek() Then
                        InputStream.Position = 0
                    Else
                        Dim ms As New MemoryStream
                        InputStream.CopyTo(ms)
                        ms.Position = 0
                        InputStream = ms
                    End If
                    InputStream.Position = 0

#If Not Ged_BOX And Not Ged_AWS Then 'Si pas GED BOX ni GED AWS
                    ' Only the exact value "TRUE" writes the file to disk. In that case the
                    ' checksum is computed from the written file through the unique name the write
                    ' returned. Otherwise it is computed from the stream.
                    If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                        Me.NomFichierUnique = Commun.AlroToUtils.WriteFileToDisk(InputStream)
                        Me.CheckSum = Commun.AlroToUtils.CalculateFileCheckSum(Me.NomFichierUnique())
                    Else
                        Me.CheckSum = Commun.AlroToUtils.CalculateFileCheckSum(InputStream)
                    End If
#End If
                End If

                dalDoc.SaveVersionFichier(Me)
            Else
                dalDoc.UpdateVersionFichier(Me)
            End If

            ' The indexing request uses the parent's id rather than the version's, and it is sent
            ' after both inserts and updates.
            Dim sendIndexingRequestCommand = New Command.SendIndexingRequestCommand(Me.IDParent, Me.IdConvention, objSession)
            sendIndexingRequestCommand.Executer()
        Catch db As Commun.DAL.DALException
            Throw
        Finally
            ' InputStream may be cloned in DALDocument.SaveVersionFile() call
            If ConfigurationManager.AppSettings.AllKeys.Contains("StoreFileIntoAzureStorage") AndAlso
               Not CBool(ConfigurationManager.AppSettings("StoreFileIntoAzureStorage")) AndAlso
               InputStream IsNot Nothing Then
                ' The stream is closed only when the StoreFileIntoAzureStorage key exists and
                ' converts to False. If the key is absent, the stream stays open. A value CBool
                ' cannot convert raises an exception from the Finally block itself.
                InputStream.Close()
            End If
        End Try
    End Sub

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Try
            Dim dalDoc As IDocumentDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
            dalDoc.DeleteVersionFichier(Me)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Duplicates the raw-data row referenced by IdRawData and returns the new row's id; this
    ''' version's own IdRawData is left unchanged.
    ''' </summary>
    Public Function DupliquerDonneeBrute(ByVal session As Commun.DAL.DALSession) As Long

        Dim objDataFichier As New DataFichier
        Dim newDataFichier As DataFichier = objDataFichier.Duplicate(session, Me.IdRawData)
        Return newDataFichier.Id()

    End Function

    ''' <summary>
    ''' Reads back the file saved on disk under NomFichierUnique, the name Save assigns when files
    ''' go to the file system.
    ''' </summary>
    Public Function DupliquerFichier() As System.IO.Stream

        Return Commun.AlroToUtils.ReadFileFromDisk(Me.NomFichierUnique)

    End Function

    ''' <summary>
    ''' Copies only descriptive fields. ID, NumeroVersion, IdRawData, NomFichierUnique, CheckSum,
    ''' Verrouille and the thumbnail fields keep their defaults. With ID left at 0, saving the clone
    ''' takes the insert path.
    ''' </summary>
    Public Function CloneVersion() As VersionFichier

        Dim version As New VersionFichier
        version.Titre = Me.Titre
        version.NumeroIcone = Me.NumeroIcone
        version.description = Me.description
        version.Marqueur = Me.Marqueur
        version.TailleOctet = Me.TailleOctet
        version.IdFichier = Me.IdFichier
        version.ContentType = Me.ContentType
        version.NomFichier = Me.NomFichier
        version.UpdateObjProperties = Me.UpdateObjProperties
        version.IdConvention = Me.IdConvention()

        Return version
    End Function

#If Not Ged_BOX Then 'Si pas GED BOX
    ''' <summary>
    ''' Scales to fit 160x120 while keeping the aspect ratio and returns a rewound JPEG
    ''' MemoryStream. Example: 400x800 first gives height 800*160/400 = 320, which is over 120, so
    ''' width becomes 160*120/320 = 60 and the result is 60x120. Small images are enlarged, for
    ''' example 80x60 becomes 160x120.
    ''' </summary>
    Public Function MiniaturiserImage(ByVal stream As Stream) As Stream

        Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(stream)

        Dim haut As Integer = img.Height
        Dim larg As Integer = img.Width
        Dim hautPermise As Integer = 120
        Dim largPermise As Integer = 160

        haut = CInt((haut * largPermise) / larg)
        larg = largPermise

        If haut > hautPermise Then
            larg = CInt((larg * hautPermise) / haut)
            haut = hautPermise
        End If

        Dim newimg As System.Drawing.Bitmap = New System.Drawing.Bitmap(img, larg, haut)
        img.Dispose()

        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
        newimg.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        newimg.Dispose()
        ms.Position = 0
        Return ms

    End Function
#End If

    ''' <summary>
    ''' Returns the text after the last dot, without the dot. Example: "rapport.final.PDF" gives
    ''' "PDF". A name without a dot, an empty name or a name ending in a dot gives "".
    ''' </summary>
    Public Function GetExtension() As String
        Dim ext As String = ""
        If Not String.IsNullOrEmpty(Me.NomFichier()) AndAlso Me.NomFichier.Contains(".") Then
            ext = Me.NomFichier.Substring(Me.NomFichier.LastIndexOf(".") + 1, Me.NomFichier.Length - (Me.NomFichier.LastIndexOf(".") + 1))
        End If
        Return ext
    End Function

    ''' <summary>
    ''' The extension is lowercased first, so "photo.JPG" counts as a picture.
    ''' </summary>
    Public Function IsPicture() As Boolean
        Select Case GetExtension.ToLower
            Case "png", "gif", "jpeg", "jpg", "tiff", "tif", "bmp", "dib", "pcx"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Releases the object's resources through DisposeGEDObject, then tells the garbage collector
    ''' that finalization is no longer needed.
    ''' </summary>
    Public Overrides Sub Dispose()
        Me.DisposeGEDObject()
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
