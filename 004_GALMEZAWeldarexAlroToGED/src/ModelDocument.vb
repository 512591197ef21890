' A serializable model holding a title, a numeric object identifier and that object's title, on
' top of whatever BusinessEntity provides. Each property simply reads and writes its own private
' backing field, and the fields start as String.Empty or 0.
Imports System.Xml.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass

''' <summary>
''' XmlInclude registers BusinessEntity with XmlSerializer so that the type is recognised when this
''' class is serialized or deserialized as XML.
''' </summary>
<Serializable(), XmlInclude(GetType(BusinessEntity))>
Public Class ModelDocument
    Inherits BusinessEntity

#Region "Declarations Variables Locales"
    Public Sub New()

    End Sub

    Private _Title As String = String.Empty
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property

    Private _IDObject As Long = 0
    ''' <summary>
    ''' IDObject starts at 0, so 0 is what a new instance or an XML element with no IDObject value
    ''' leaves in place.
    ''' </summary>
    Public Property IDObject() As Long
        Get
            Return _IDObject
        End Get
        Set(ByVal Value As Long)
            _IDObject = Value
        End Set
    End Property

    Private _ObjectTitle As String = String.Empty
    Public Property ObjectTitle() As String
        Get
            Return _ObjectTitle
        End Get
        Set(ByVal Value As String)
            _ObjectTitle = Value
        End Set
    End Property

#End Region

End Class
