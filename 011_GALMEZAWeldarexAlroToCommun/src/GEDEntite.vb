''' <summary>
''' Gives persisted business objects a common base: audit stamps for who created and changed them
''' and when, a dirty flag, a list of validation errors and a shared way to reach the DAL factory.
''' Subclasses implement Save and Delete against a DALSession and override Validate, which reports
''' problems through AjouterErreurValidation. The audit setters mark the object dirty only when a
''' value really changes. ModifyDateCreeUserProperties fills in blank creation data, and
''' ModifyDateModifUserProperties stamps the current time and user. IsValid runs Validate again on
''' every read and leaves the findings in Erreurs.
''' </summary>
Public MustInherit Class GEDEntite

    ''' <summary>
    ''' Fallback factory, used only when no tenant context is current.
    ''' </summary>
    Private Shared m_dalFactory As DAL.DALFactory
    Private m_tenantDalFactory As DAL.DALFactory = Nothing
    Private m_isDirty As Boolean
    ''' <summary>
    ''' These four stamps start at construction time and with the current thread principal's name,
    ''' so a new object begins with its creation and modification stamps equal.
    ''' </summary>
    Private m_modifieLe As DateTime = Date.Now
    Private m_modifiePar As String = Threading.Thread.CurrentPrincipal.Identity.Name
    Private m_creerLe As DateTime = Date.Now
    Private m_creerPar As String = Threading.Thread.CurrentPrincipal.Identity.Name
    Private m_erreurList As New Generic.List(Of ErreurValidation)

    Public MustOverride Sub Save(ByVal objSession As DAL.DALSession)
    Public MustOverride Sub Delete(ByVal objSession As DAL.DALSession)

    Protected Sub New()
    End Sub

    Protected ReadOnly Property IsDirty() As Boolean
        Get
            Return m_isDirty
        End Get
    End Property

    Protected Sub MarkDirty(ByVal dirtyFlag As Boolean)
        m_isDirty = dirtyFlag
    End Sub

    Public Shared Property DALFactory() As DAL.DALFactory
        Get
            ' With a tenant context, every read asks DALFactory.GetInstanceByTenantId for that
            ' tenant's id and connection string, and the value given to the setter is ignored.
            If Not TenantContextService.Current Is Nothing Then
                Return DAL.DALFactory.GetInstanceByTenantId(TenantContextService.Current.GetTenantID(), TenantContextService.Current.GetConnectionString())
            Else
                Return m_dalFactory
            End If
        End Get
        Set(ByVal value As DAL.DALFactory)
            ' Changes only the fallback factory used outside a tenant context.
            m_dalFactory = value
        End Set
    End Property

    Public Property CreerLe() As DateTime
        Get
            Return m_creerLe
        End Get
        Set(ByVal Value As DateTime)
            ' Assigning the value already held does nothing, so the object does not become dirty.
            If Value <> m_creerLe Then
                m_creerLe = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property CreerPar() As String
        Get
            Return m_creerPar
        End Get
        Set(ByVal Value As String)
            If Value <> m_creerPar Then
                ' The comparison uses the untrimmed value: setting " bob " while "bob" is held
                ' counts as a change, stores "bob" and marks the object dirty.
                m_creerPar = Trim(Value)
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property ModifieLe() As DateTime
        Get
            Return m_modifieLe
        End Get
        Set(ByVal Value As DateTime)
            If Value <> m_modifieLe Then
                m_modifieLe = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    Public Property ModifiePar() As String
        Get
            Return m_modifiePar
        End Get
        Set(ByVal Value As String)
            If Value <> m_modifiePar Then
                m_modifiePar = Trim(Value)
                MarkDirty(True)
            End If
        End Set
    End Property

    Protected Overridable Sub Validate()
    End Sub

    Public ReadOnly Property IsValid() As Boolean
        Get
            ' The list is cleared first so that errors do not pile up across reads; reading
            ' IsValid twice gives the same list, not a doubled one.
            m_erreurList.Clear()
            Validate()

            If m_erreurList.Count = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list. It shows the result of the most recent IsValid read and is empty
    ''' before the first one.
    ''' </summary>
    Public ReadOnly Property Erreurs() As Generic.List(Of ErreurValidation)
        Get
            Return m_erreurList
        End Get
    End Property

    Protected Sub AjouterErreurValidation(ByVal codeErreur As String)
        ' The code is passed on as the message text unchanged; ErreurValidation looks up a
        ' resource only when it is Nothing.
        m_erreurList.Add(New ErreurValidation(codeErreur))
    End Sub

    Public Sub ModifyDateCreeUserProperties()
        ' Because the stamps start at the current time and user, these fill-ins take effect only
        ' after a caller has set them to MinValue or blank. For example, if both dates are
        ' MinValue, CreerLe becomes now and ModifieLe then copies it.
        If CreerLe = Date.MinValue Then
            CreerLe = Date.Now
        End If
        ' If the current identity has no name, CreerPar stays blank, and ModifiePar then copies
        ' that blank.
        If Trim(CreerPar) = "" AndAlso Not String.IsNullOrEmpty(Threading.Thread.CurrentPrincipal.Identity.Name) Then
            CreerPar = Threading.Thread.CurrentPrincipal.Identity.Name
        End If
        If ModifieLe = Date.MinValue Then
            ModifieLe = CreerLe
        End If
        If Trim(ModifiePar) = "" Then
            ModifiePar = CreerPar
        End If

    End Sub

    Public Sub ModifyDateModifUserProperties()
        ModifieLe = Date.Now
        ' The time is always refreshed, but the user changes only when the identity has a name;
        ' otherwise the previous ModifiePar stays.
        If Not String.IsNullOrEmpty(Threading.Thread.CurrentPrincipal.Identity.Name) Then
            ModifiePar = Threading.Thread.CurrentPrincipal.Identity.Name
        End If
    End Sub

End Class
