' Base class for commands: subclasses supply Executer, and all commands share one DALFactory
' property. While TenantContextService.Current is set, that property returns a factory for the
' current tenant's ID and connection string; otherwise it returns the factory last assigned to it.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Namespace Command

    Public MustInherit Class AbstractCommand
        Implements ICommand

#Region "Champs"
        Private Shared m_dalFactory As DALFactory
#End Region

#Region "Constructeurs et destructeurs"

#End Region

#Region "Proprietes"
        ''' <summary>
        ''' Accéder à la factory d'objet d'accès au données
        ''' </summary>
        ''' <value>Factory d'accès au données</value>
        ''' <returns>retourne l'instance de la factory</returns>
        Public Shared Property DALFactory() As DALFactory
            Get
                If TenantContextService.Current IsNot Nothing Then
                    Return DALFactory.GetInstanceByTenantId(TenantContextService.Current.GetTenantID(), TenantContextService.Current.GetConnectionString())
                Else
                    Return m_dalFactory
                End If
            End Get
            Set(ByVal Value As DALFactory)
                ' Stores only the fallback; while a tenant context is current, the getter ignores
                ' this value.
                m_dalFactory = Value
            End Set
        End Property
#End Region

#Region "Méthodes"

        Public MustOverride Sub Executer() Implements ICommand.Executer
#End Region

    End Class
End Namespace
