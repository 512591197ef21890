''' <summary>
''' Carries twelve values of one record as independent properties, with no logic linking them. The
''' constructor is the only place that assigns values itself: every string property gets an empty
''' string, while ID_Unique and the dates keep their type defaults. The class inherits only from
''' Object, and no setter checks or converts what it is given, so any caller can overwrite the
''' constructor's defaults, including with Nothing.
''' </summary>
Public Class EVDAVEL_Vue_UniteAdmin

#Region "ATTRIBUTES"

    ''' <summary>
    ''' Starts at 0 and stays 0 until assigned; nothing here generates or checks it.
    ''' </summary>
    Private _ID_Unique As Long
    Private _Convention As String
    Private _Code As String
    Private _Description As String
    Private _Remarque As String
    Private _Ancien_nom As String
    ''' <summary>
    ''' This field and the three other date fields start without a value, so HasValue False marks a
    ''' date not yet known.
    ''' </summary>
    Private _Date_Inactive As Nullable(Of Date)
    Private _Date_Creation As Nullable(Of Date)
    Private _Date_Modification As Nullable(Of Date)
    Private _Usager_Creation As String
    Private _Usager_Modification As String
    Private _Date_Suppression As Nullable(Of Date)

#End Region

#Region "SET CONSTRUCTOR"

    ''' <summary>
    ''' Sets the seven string properties to String.Empty through their setters, so a fresh instance
    ''' returns empty strings rather than Nothing. ID_Unique stays 0 and the four dates stay without
    ''' value. A later setter call with Nothing replaces the empty string, so this only holds until
    ''' such a call.
    ''' </summary>
    Public Sub New()

        Me.Convention = String.Empty
        Me.Code = String.Empty
        Me.Description = String.Empty
        Me.Remarque = String.Empty
        Me.Ancien_nom = String.Empty
        Me.Usager_Creation = String.Empty
        Me.Usager_Modification = String.Empty

    End Sub

#End Region

#Region "ACCESSORS"


    Public Property ID_Unique() As Long
        Get
            Return Me._ID_Unique
        End Get
        Set(ByVal Value As Long)
            Me._ID_Unique = Value
        End Set
    End Property


    ''' <summary>
    ''' Like every setter in this class, stores the value as given, with no trimming, length or null
    ''' check.
    ''' </summary>
    Public Property Convention() As String
        Get
            Return Me._Convention
        End Get
        Set(ByVal Value As String)
            Me._Convention = Value
        End Set
    End Property


    Public Property Code() As String
        Get
            Return Me._Code
        End Get
        Set(ByVal Value As String)
            Me._Code = Value
        End Set
    End Property


    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal Value As String)
            Me._Description = Value
        End Set
    End Property


    Public Property Remarque() As String
        Get
            Return Me._Remarque
        End Get
        Set(ByVal Value As String)
            Me._Remarque = Value
        End Set
    End Property


    Public Property Ancien_nom() As String
        Get
            Return Me._Ancien_nom
        End Get
        Set(ByVal Value As String)
            Me._Ancien_nom = Value
        End Set
    End Property


    Public Property Date_Inactive() As Nullable(Of Date)
        Get
            Return Me._Date_Inactive
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me._Date_Inactive = Value
        End Set
    End Property


    Public Property Date_Creation() As Nullable(Of Date)
        Get
            Return Me._Date_Creation
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me._Date_Creation = Value
        End Set
    End Property


    Public Property Date_Modification() As Nullable(Of Date)
        Get
            Return Me._Date_Modification
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me._Date_Modification = Value
        End Set
    End Property


    Public Property Usager_Creation() As String
        Get
            Return Me._Usager_Creation
        End Get
        Set(ByVal Value As String)
            Me._Usager_Creation = Value
        End Set
    End Property


    Public Property Usager_Modification() As String
        Get
            Return Me._Usager_Modification
        End Get
        Set(ByVal Value As String)
            Me._Usager_Modification = Value
        End Set
    End Property


    Public Property Date_Suppression() As Nullable(Of Date)
        Get
            Return Me._Date_Suppression
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me._Date_Suppression = Value
        End Set
    End Property


#End Region

End Class
