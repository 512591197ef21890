''' <summary>
''' Keeps one TenantContext per thread in a thread data slot: a value set on one thread is not seen
''' by others, and a thread that never set Current reads Nothing.
''' </summary>
Public Class TenantContextService
    Private Shared ReadOnly _tenantContextSlot As LocalDataStoreSlot = Threading.Thread.AllocateDataSlot()

    Public Shared Property Current As TenantContext
        Get
            Return DirectCast(Threading.Thread.GetData(_tenantContextSlot), TenantContext)
        End Get
        Set(value As TenantContext)
            Threading.Thread.SetData(_tenantContextSlot, value)
        End Set
    End Property
End Class
