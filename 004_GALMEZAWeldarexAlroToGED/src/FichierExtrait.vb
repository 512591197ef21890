' Models one extracted file record and the helpers around it. The record holds an object id, a
' file title and name, a user id, a description and an email flag, and it inherits its ID and its
' Save/Delete contract from GEDObjet. Shared helpers wrap System.IO existence checks and split
' path strings by hand. Each data method gets a DAL from GEDEntite.DALFactory under the key
' "FichierExtrait", casts it to IFichierExtraitDAL and forwards its arguments, so the session
' passed in decides which store is used.
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class FichierExtrait
    Inherits GEDObjet

#Region "fields"
    Dim m_objetID As Int64 = 0
    Dim m_fileTitle As String = Nothing
    Dim m_fileName As String = Nothing
    Dim m_idUser As Int64 = 0
    ''' <summary>
    ''' Neither constructor sets these two flags, so they stay False until a caller assigns them;
    ''' the shared FileExist and DirectoryExist helpers do not update them.
    ''' </summary>
    Dim m_fileExists As Boolean = False
    Dim m_directoryExists As Boolean = False
    Dim m_filedescription As String = Nothing
    Dim m_typeEmail As Boolean = False
#End Region

#Region "Properties"

    Public Property ObjetID() As Int64
        Get
            Return m_objetID
        End Get
        Set(ByVal value As Int64)
            m_objetID = value
        End Set
    End Property

    Public Property FileTitle() As String
        Get
            Return m_fileTitle
        End Get
        Set(ByVal value As String)
            m_fileTitle = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_fileName
        End Get
        Set(ByVal value As String)
            m_fileName = value
        End Set
    End Property

    Public Property IdUser() As Int64
        Get
            Return m_idUser
        End Get
        Set(ByVal value As Int64)
            m_idUser = value
        End Set
    End Property

    Public Property FileExists() As Boolean
        Get
            Return m_fileExists
        End Get
        Set(ByVal value As Boolean)
            m_fileExists = value
        End Set
    End Property

    Public Property DirectoryExists() As Boolean
        Get
            Return m_directoryExists
        End Get
        Set(ByVal value As Boolean)
            m_directoryExists = value
        End Set
    End Property

    Public Property FileDescription() As String
        Get
            Return m_filedescription
        End Get
        Set(ByVal value As String)
            m_filedescription = value
        End Set
    End Property

    Public Property TypeEmail() As Boolean
        Get
            Return m_typeEmail
        End Get
        Set(ByVal value As Boolean)
            m_typeEmail = value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Replaces the Nothing defaults of the string fields with String.Empty, so a new blank record
    ''' has no null strings; the two existence flags keep their False defaults.
    ''' </summary>
    Public Sub New()
        ID = 0
        ObjetID = 0
        FileTitle = String.Empty
        FileName = String.Empty
        IdUser = 0
        FileDescription = String.Empty
        TypeEmail = False

    End Sub
    ''' <summary>
    ''' Each argument is stored as given, so a Nothing string argument leaves that property Nothing.
    ''' This differs from the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ParamID As Int64, ByVal ParamIdObjet As Int64, _
                   ByVal ParamFileTitle As String, ByVal ParamFileName As String, _
                   ByVal ParamIdUser As Int64, ByVal ParamDateFile As Date, _
                   ByVal ParamFileDesciption As String, ByVal ParamTypeEmail As Boolean)
        ID = ParamID
        ObjetID = ParamIdObjet
        FileTitle = ParamFileTitle
        FileName = ParamFileName
        IdUser = ParamIdUser
        FileDescription = ParamFileDesciption
        TypeEmail = ParamTypeEmail
    End Sub

#End Region

#Region "Methodes Utilitaires"
    ''' <summary>
    ''' Returns Nothing, not an empty array, when the directory is missing, so callers must test for
    ''' Nothing before looping. Directory.GetFiles lists only the top-level files, as full paths.
    ''' </summary>
    Public Shared Function FindListOfFile(ByVal path As String) As String()
        Dim listOfFile() As String = Nothing
        If Directory.Exists(path) Then
            listOfFile = Directory.GetFiles(path)
        End If
        Return listOfFile
    End Function
    Public Shared Function DirectoryExist(ByVal path As String) As Boolean
        Return Directory.Exists(path)
    End Function
    Public Shared Function FileExist(ByVal path As String) As Boolean
        Return File.Exists(path)
    End Function
    Public Shared Sub DeleteFile(ByVal path As String)
        If File.Exists(path) Then
            File.Delete(path)
        End If
    End Sub

    ''' <summary>
    ''' Takes everything after the last backslash: "C:\dir\a.txt" gives "a.txt". A path with no
    ''' backslash, such as "a.txt", gives "" rather than the input. A path ending in "\" also gives
    ''' "", because the computed length is zero.
    ''' </summary>
    Public Shared Function findFileName(ByVal path As String) As String
        Dim result = ""
        If Not String.IsNullOrEmpty(path) Then
            If path.Contains("\") Then
                result = path.Substring(path.LastIndexOf("\") + 1, path.Length - (path.LastIndexOf("\") + 1))
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' Takes the text after the last dot, without the dot: "rapport.v2.pdf" gives "pdf". A null or
    ''' empty name, or one with no dot, gives "".
    ''' </summary>
    Public Shared Function FindExtension(ByVal fileName As String) As String
        Dim result = ""
        If Not String.IsNullOrEmpty(fileName) Then
            If fileName.Contains(".") Then
                result = fileName.Substring(fileName.LastIndexOf(".") + 1, fileName.Length - (fileName.LastIndexOf(".") + 1))
            End If
        End If
        Return result
    End Function

#End Region

    ''' <summary>
    ''' A new DAL lookup is made on every call. If the factory returns an object that does not
    ''' implement IFichierExtraitDAL, CType throws InvalidCastException.
    ''' </summary>
    Public Shared Function FetchFichierExtrait(ByVal user As String, ByVal fileList() As String, ByVal listFilePath() As String, ByVal getAllInfos As Boolean, ByVal objSession As DALSession) As SortableBindingList(Of FichierExtrait)
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).FetchFichierExtrait(user, fileList, listFilePath, getAllInfos)
    End Function
    Public Shared Function GetFichierExtraitById(ByVal id As Int64, ByVal getAllInfos As Boolean, ByVal objSession As DALSession) As FichierExtrait
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).GetFichierExtraitById(id, getAllInfos)
    End Function
    Public Shared Function GetFichierExtraitByObjetID(ByVal idObjet As Int64, ByVal objSession As DALSession) As FichierExtrait
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).GetFichierExtraitByObjetID(idObjet)
    End Function
    Public Shared Function GetFichierExtraitByObjetIDAndIDUser(ByVal idObjet As Int64, ByVal idUser As Int64, ByVal objSession As DALSession) As FichierExtrait
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).GetFichierExtraitByObjetIDAndIDUser(idObjet, idUser)
    End Function
    ''' <summary>
    ''' Deletes by the inherited ID, so a record built with the parameterless constructor sends ID
    ''' 0.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).DeleteFichierExtrait(ID)
    End Sub
    ''' <summary>
    ''' Save always calls the insert method, whatever the current ID, so saving the same record
    ''' twice makes two insert calls.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
        CType(GEDEntite.DALFactory.GetDAL(objSession, "FichierExtrait"), DAL.IFichierExtraitDAL).InsertFichierExtrait(Me)
    End Sub

End Class
