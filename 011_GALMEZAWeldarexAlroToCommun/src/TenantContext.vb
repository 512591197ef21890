''' <summary>
''' Carries a tenant ID and a connection string set by the constructor; both setters are Protected,
''' so afterwards only this class or a subclass can change them, and GetTenantID and
''' GetConnectionString return the same values as the properties.
''' </summary>
Public Class TenantContext

    Private _TenantID As String = String.Empty
    Private _ConnectionString As String = String.Empty

    Public Property TenantID As String
        Get
            Return _TenantID
        End Get
        Protected Set(value As String)
            _TenantID = value
        End Set
    End Property

    Public Property ConnectionString As String
        Get
            Return _ConnectionString
        End Get
        Protected Set(value As String)
            _ConnectionString = value
        End Set
    End Property

    Public Sub New(tenantID As String, connectionString As String)
        Me.TenantID = tenantID
        Me.ConnectionString = connectionString
    End Sub

    Public Function GetTenantID() As String
        Return Me.TenantID
    End Function

    Public Function GetConnectionString() As String
        Return Me.ConnectionString
    End Function

End Class
