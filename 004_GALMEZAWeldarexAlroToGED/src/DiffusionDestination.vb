' DiffusionDestination describes one target of a diffusion: a kind taken from TypeDest, a value
' for that target, login credentials, mail fields (recipients, subject and body) and a portal
' path. It reads and writes itself through the IDiffusionDAL that the factory returns for the key
' "Diffusion". Save chooses between insert and update by whether Id is still zero. TypeDescription
' and TypeList turn the enum into localised text from the Diffusion resources, for display and
' selection.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class DiffusionDestination
    Inherits GEDEntite

#Region "Champs"
    Dim m_id As Long

    ''' <summary>
    ''' The stored values are fixed numbers from 1 to 6, and TypeList hands them out as strings, so
    ''' renumbering a member changes what bound lists return.
    ''' </summary>
    Public Enum TypeDest
        Path = 1
        FTP = 2
        WebService = 3
        DB = 4
        Email = 5
        Http = 6
    End Enum

    ''' <summary>
    ''' A new instance defaults to Path, and its description, value and credential fields to empty
    ''' strings, whereas the mail and portal fields start as Nothing.
    ''' </summary>
    Dim m_type As TypeDest = TypeDest.Path
    Dim m_description As String = String.Empty
    Dim m_valueDiffusion As String = String.Empty
    Dim m_userLogin As String = String.Empty
    Dim m_userPwd As String = String.Empty
    Dim m_diffuseXMLFile As Boolean
    Dim m_SendTo As String
    Dim m_CC As String
    Dim m_CCC As String
    Dim m_Subject As String
    Dim m_MessageBody As String
    Dim m_PortalPath As String

    ''' <summary>
    ''' Gestion des titres liés pour la diffusion
    ''' </summary>
    Dim m_UseFileTitle As Boolean = False
#End Region


#Region "Propriétés"

#Region "ID"
    Public Property Id() As Long
        Get
            Return Me.m_id
        End Get

        Set(ByVal Value As Long)
            Me.m_id = Value
        End Set

    End Property
#End Region

    Public Property Type() As TypeDest
        Get
            Return Me.m_type
        End Get

        Set(ByVal Value As TypeDest)
            Me.m_type = Value
        End Set

    End Property

    Public Property Description() As String
        Get
            Return Me.m_description
        End Get

        Set(ByVal Value As String)
            Me.m_description = Value
        End Set

    End Property

    Public Property ValueDiffusion() As String
        Get
            Return Me.m_valueDiffusion
        End Get

        Set(ByVal Value As String)
            Me.m_valueDiffusion = Value
        End Set

    End Property

    Public Property UserLogin() As String
        Get
            Return Me.m_userLogin
        End Get

        Set(ByVal Value As String)
            Me.m_userLogin = Value
        End Set

    End Property
    Public Property UserPassword() As String
        Get
            Return Me.m_userPwd
        End Get

        Set(ByVal Value As String)
            Me.m_userPwd = Value
        End Set

    End Property

    Public ReadOnly Property TypeDescription() As String
        Get
            Dim resultat As String = String.Empty
            ' Each enum member maps to its own resource key. A value outside the six, such as one
            ' cast from 7, matches no case and yields an empty string. A key missing from the
            ' resources makes GetString return Nothing.
            Select Case m_type
                Case TypeDest.Path

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationPath")
                Case TypeDest.FTP

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationFTP")
                Case TypeDest.WebService

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationWebService")
                Case TypeDest.DB

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationDB")
                Case TypeDest.Email

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationEmail")
                Case TypeDest.Http

                    resultat = My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationHttp")
            End Select
            Return resultat
        End Get
    End Property

    ''' <summary>
    ''' Builds a new two-column table on every read: "text" holds the localised label and "value"
    ''' holds the enum number.
    ''' </summary>
    Public Shared ReadOnly Property TypeList() As DataTable
        Get
            Dim table As New DataTable
            table.Columns.Add("text")
            ' The value column is typed String, so CInt(TypeDest.Path) is stored as "1", and
            ' consumers have to parse it back before comparing it with TypeDest.
            table.Columns.Add("value", GetType(String))
            'tous les types de destination proposés
            table.Rows.Add(My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationPath"), CInt(GALMEZA.Weldarex.AlroTo.GED.DiffusionDestination.TypeDest.Path))
            ' Only Path, FTP and Http are offered, in that order; WebService, DB and Email still
            ' have descriptions in TypeDescription but cannot be picked from this table.
            table.Rows.Add(My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationFTP"), CInt(GALMEZA.Weldarex.AlroTo.GED.DiffusionDestination.TypeDest.FTP))
            table.Rows.Add(My.Resources.Diffusion.ResourceManager.GetString("TypeDestinationHttp"), CInt(GALMEZA.Weldarex.AlroTo.GED.DiffusionDestination.TypeDest.Http))
            Return table
        End Get
    End Property

    Public Property DiffuseXMLFile() As Boolean
        Get
            Return Me.m_diffuseXMLFile
        End Get

        Set(ByVal Value As Boolean)
            Me.m_diffuseXMLFile = Value
        End Set

    End Property

#Region "NoField"

    Public Property SendTo() As String
        Get
            Return Me.m_SendTo
        End Get

        Set(ByVal Value As String)
            Me.m_SendTo = Value
        End Set

    End Property

    Public Property CC() As String
        Get
            Return Me.m_CC
        End Get

        Set(ByVal Value As String)
            Me.m_CC = Value
        End Set

    End Property

    Public Property CCC() As String
        Get
            Return Me.m_CCC
        End Get

        Set(ByVal Value As String)
            Me.m_CCC = Value
        End Set

    End Property

    Public Property Subject() As String
        Get
            Return Me.m_Subject
        End Get

        Set(ByVal Value As String)
            Me.m_Subject = Value
        End Set

    End Property

    Public Property MessageBody() As String
        Get
            Return Me.m_MessageBody
        End Get

        Set(ByVal Value As String)
            Me.m_MessageBody = Value
        End Set

    End Property

    Public Property PortalPath() As String
        Get
            Return Me.m_PortalPath
        End Get

        Set(ByVal Value As String)
            Me.m_PortalPath = Value
        End Set

    End Property

#End Region

    ''' <summary>
    ''' Gestion des titres liés pour la diffusion
    ''' </summary>
    Public Property UseFileTitle() As Boolean
        Get
            Return Me.m_UseFileTitle
        End Get

        Set(ByVal Value As Boolean)
            Me.m_UseFileTitle = Value
        End Set

    End Property


#End Region

#Region "Constructeurs"

    Sub New()

    End Sub

    ''' <summary>
    ''' Sets only the id and the description; every other field keeps its default, with Type left at
    ''' Path.
    ''' </summary>
    Sub New(ByVal id As Long, ByVal description As String)
        Me.Id = id
        Me.Description = description
    End Sub
#End Region

#Region "Méthodes"

    Private Shared Function GetIDAL(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As DAL.IDiffusionDAL
        ' Every shared and instance method resolves the DAL again from the session it receives;
        ' nothing is cached on the object.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Diffusion"), DAL.IDiffusionDAL)
    End Function

    Public Shared Function GetDiffusionDestination(ByVal id As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As DiffusionDestination
        ' Returns whatever the DAL produces for that id; this class adds no check of its own.
        Return GetIDAL(objSession).FetchDiffusionDestination(id)
    End Function

    Public Shared Function GetDiffusionDestinationList(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of DiffusionDestination)
        Return GetIDAL(objSession).FetchDiffusionDestinationList()
    End Function

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' Deletion goes by Id alone, so an instance that was never saved passes 0 to the DAL.
        GetIDAL(objSession).DeleteDiffusionDestination(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

        ' Zero marks a row that has not been stored yet. For example, a destination built with
        ' New() has Id 0 and takes the insert branch, while one loaded by GetDiffusionDestination
        ' with Id 12 goes to UpdateDiffusionDestination.
        If Me.Id = 0 Then
            ' pas d'ID; donc nouvel enregistrement, effectue un Insert, l'id est rempli dans la méthode pour ensuite l'avoir dans les info
            GetIDAL(objSession).InsertDiffusionDestination(Me)
        Else
            ' sinon c'est une mise a jour
            GetIDAL(objSession).UpdateDiffusionDestination(Me)
        End If
    End Sub

#End Region

End Class
