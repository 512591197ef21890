Public Class AvailableOfficeProperty

    Public Sub New()

    End Sub

    Private _Name As String
    Private _Type As String
    Private _DisplayName As String
    Private _Description As String

    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set(ByVal value As String)
            Me._Type = value
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return Me._DisplayName
        End Get
        Set(ByVal value As String)
            Me._DisplayName = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one entry per key in the display-name resource set of the thread's CurrentCulture.
    ''' Description and Type are looked up by the same key, so a key missing from those resources
    ''' leaves that field Nothing.
    ''' </summary>
    Public Shared Function GetAvailableOfficeProperties() As List(Of AvailableOfficeProperty)
        Dim result As New List(Of AvailableOfficeProperty)
        Dim ResourceDescription = My.Resources.AvailableOfficePropertyDescription.ResourceManager
        Dim ResourceType = My.Resources.AvailableOfficePropertyType.ResourceManager
        Dim oap As AvailableOfficeProperty

        ' GetResourceSet falls back to parent cultures and loads the set if needed. A ResourceSet
        ' enumerates in no guaranteed order, so callers must sort the list themselves if order
        ' matters.
        For Each entry As DictionaryEntry In My.Resources.AvailableOfficePropertyDisplayName.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentCulture, True, True)
            oap = New AvailableOfficeProperty()
            oap.Name = entry.Key.ToString()
            oap.DisplayName = entry.Value.ToString()
            oap.Description = ResourceDescription.GetString(entry.Key.ToString())
            oap.Type = ResourceType.GetString(entry.Key.ToString())
            result.Add(oap)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Works for any name. An unknown name still sets Name but leaves DisplayName, Description and
    ''' Type as Nothing.
    ''' </summary>
    Public Shared Function GetAvailableOfficeProperty(name As String) As AvailableOfficeProperty
        Dim Culture As String = "Fr"

        ' The resources are read in French; the calling thread's cultures are left as they are.
        Dim resourceCulture As New System.Globalization.CultureInfo(Culture)

        Dim ResourceDescription = My.Resources.AvailableOfficePropertyDescription.ResourceManager
        Dim ResourceType = My.Resources.AvailableOfficePropertyType.ResourceManager
        Dim ResourceDisplayName = My.Resources.AvailableOfficePropertyDisplayName.ResourceManager

        Return New AvailableOfficeProperty() With {
            .Name = name,
            .DisplayName = ResourceDisplayName.GetString(name, resourceCulture),
            .Description = ResourceDescription.GetString(name, resourceCulture),
            .Type = ResourceType.GetString(name, resourceCulture)
        }

    End Function

End Class
