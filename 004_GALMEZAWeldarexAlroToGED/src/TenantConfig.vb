' Holds the connection and login settings of one tenant and loads them through a data access
' layer. The shared GetTenantConfig asks DALFactory for a tenant configuration DAL and casts it to
' ITenantConfigDAL. It then passes on the connection string, the tenant identifier converted to a
' number, and the product type. The result comes back as a TenantConfig.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class TenantConfig
    Private m_tenantId As String
    Private m_connectionString As String
    Private m_username As String
    Private m_password As String
    Private m_productType As String

    Public Property TenantID() As String
        Get
            Return m_tenantId
        End Get
        Set(ByVal value As String)
            m_tenantId = value
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return m_connectionString
        End Get
        Set(ByVal value As String)
            m_connectionString = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return m_username
        End Get
        Set(ByVal value As String)
            m_username = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return m_password
        End Get
        Set(ByVal value As String)
            m_password = value
        End Set
    End Property
    Public Property ProductType() As String
        Get
            Return m_productType
        End Get
        Set(ByVal value As String)
            m_productType = value
        End Set
    End Property

    ''' <summary>
    ''' Get informations about a tenant by its phy name
    ''' </summary>
    ''' <returns>Récupère les informations relatives à un tenant par son nom technique</returns>
    Public Shared Function GetTenantConfig(connectionString As String, tenantId As String, productType As String) As TenantConfig
        ' CLng turns the text identifier into a Long, so "42" becomes 42 while non-numeric text
        ' throws. The CType cast throws if the factory's object does not implement
        ' ITenantConfigDAL.
        Return CType(DALFactory.GetTenantConfigDAL(), ITenantConfigDAL).GetTenantConfig(connectionString, CLng(tenantId), productType)
    End Function

End Class
