Imports System.Threading
Imports GALMEZA.Weldarex.AlroTo.Commun.NewInterface

Namespace NewClass
    ''' <summary>
    ''' Defines a Business Entity object for managing 
    ''' identity, ValidationErrors, and audit information
    ''' </summary>
    Public MustInherit Class BusinessEntity
        Implements IBusinessEntity

        ''' <summary>
        ''' Computed from Id on the first GetHashCode call and then kept, so a later Id change (for
        ''' example 0 to 42 after saving) does not change the hash.
        ''' </summary>
        Private m_HashCode As Integer?
        Private m_Id As Long
        Private m_isDirty As Boolean
        ''' <summary>
        ''' Both dates start at construction time. The Nothing checks in
        ''' ModifyDateCreeUserProperties only apply after a date is reset to Date.MinValue.
        ''' </summary>
        Private m_modifieLe As Date = Date.Now
        ''' <summary>
        ''' Captured from the current principal when the entity is constructed, not when it is
        ''' saved.
        ''' </summary>
        Private m_modifiePar As String = Thread.CurrentPrincipal.Identity.Name
        Private m_creerLe As Date = Date.Now
        Private m_creerPar As String = Thread.CurrentPrincipal.Identity.Name
        Private m_erreurList As New List(Of ErreurValidation)


#Region "Properties"
        ''' <summary>
        ''' Property used to store the date when the record has been created
        ''' </summary>
        ''' <value>Current SystemTime value when record created</value>
        ''' <returns>date when current record has been created</returns>
        Public Property CreerLe() As Date Implements IBusinessEntity.CreerLe
            Get
                Return m_creerLe
            End Get
            Set(ByVal Value As Date)
                If Value <> m_creerLe Then
                    m_creerLe = Value
                    MarkDirty(True)
                End If
            End Set
        End Property


        ''' <summary>
        ''' Property used to store who create the record
        ''' </summary>
        ''' <value>Current Identity Name</value>
        ''' <returns>User that create the record</returns>
        Public Property CreerPar() As String Implements IBusinessEntity.CreerPar
            Get
                Return m_creerPar
            End Get
            Set(ByVal Value As String)
                ' The check runs before trimming, so assigning " bob" over "bob" stores "bob" but
                ' still marks the entity dirty. VB Trim turns Nothing into "".
                If Value <> m_creerPar Then
                    m_creerPar = Trim(Value)
                    MarkDirty(True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the collection of validation errors of the current BO
        ''' </summary>
        ''' <returns>A collection of ErreurValidation value object for current BO</returns>
        Public ReadOnly Property Erreurs() As List(Of ErreurValidation) Implements IBusinessEntity.Erreurs
            Get
                Return m_erreurList
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets numeric Id value for current business entity
        ''' </summary>
        ''' <value>Numeric Id value</value>
        ''' <returns>Numeric Id value</returns>
        Public Property Id() As Long Implements IBusinessEntity.Id
            Get
                Return m_Id
            End Get
            Set(ByVal Value As Long)
                ' Dirty is marked only when Value differs from the current Id. The first clause is
                ' already covered by the second.
                If (m_Id = 0 AndAlso Value > 0) OrElse Not m_Id.Equals(Value) Then
                    m_Id = Value
                    MarkDirty(True)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets a value indicating whether this BO has changed since it was loaded.
        ''' </summary>
        ''' <returns>dirty flag for current BO</returns>
        Public ReadOnly Property IsDirty() As Boolean Implements IBusinessEntity.IsDirty
            Get
                Return m_isDirty
            End Get
        End Property
        ''' <summary>
        ''' Gets a value indicating whether this BO is new.
        ''' </summary>
        ''' <returns>True if the Id of current BO is 0</returns>
        Public ReadOnly Property IsNew() As Boolean Implements IBusinessEntity.IsNew
            Get
                Dim Value As Boolean
                If GetType(Long).IsAssignableFrom(GetType(Long)) Then
                    ' IsNew is true exactly when Id is 0.
                    Value = Id.Equals(0L)
                End If
                Return Value
            End Get
        End Property

        ''' <summary>
        ''' Return True value if BO is Valid else False value
        ''' </summary>
        ''' <returns>Return True value if BO is Valid else False value</returns>
        Public ReadOnly Property IsValid() As Boolean Implements IBusinessEntity.IsValid
            Get
                ' Errors are cleared first, so each read of IsValid rebuilds Erreurs from
                ' Validate. Errors added earlier are discarded.
                m_erreurList.Clear()
                Validate()
                Return (m_erreurList.Count = 0)
            End Get
        End Property

        ''' <summary>
        ''' Property used to store the date when the record has been last modify
        ''' </summary>
        ''' <value>Current SystemTime value when record last Modifie</value>
        ''' <returns>date when currect record has been modified</returns>
        Public Property ModifieLe() As Date Implements IBusinessEntity.ModifieLe
            Get
                Return m_modifieLe
            End Get
            Set(ByVal Value As Date)
                If Value <> m_modifieLe Then
                    m_modifieLe = Value
                    MarkDirty(True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Property used to store who modify the record
        ''' </summary>
        ''' <value>Current Identity Name</value>
        ''' <returns>User that last modify the record</returns>
        Public Property ModifiePar() As String Implements IBusinessEntity.ModifiePar
            Get
                Return m_modifiePar
            End Get
            Set(ByVal Value As String)
                ' Same rule as CreerPar: compared untrimmed, stored trimmed.
                If Value <> m_modifiePar Then
                    m_modifiePar = Trim(Value)
                    MarkDirty(True)
                End If
            End Set
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Defines an error code and add a new ValidationError value object to the collection. 
        ''' </summary>
        ''' <param name="codeErreur">Error code</param>
        Protected Sub AjouterErreurValidation(ByVal codeErreur As String) Implements IBusinessEntity.AjouterErreurValidation
            ' Errors accumulate until the next IsValid read clears them.
            m_erreurList.Add(New ErreurValidation(codeErreur))
        End Sub


        ''' <summary>
        ''' Determines whether the specified business entity is equal to the current business entity.
        ''' </summary>
        ''' <param name="objectToCompare">The object to compare.</param>
        ''' <returns>True if both entities have the same type and Id</returns>
        Public Overrides Function Equals(ByVal objectToCompare As Object) As Boolean Implements IBusinessEntity.Equals
            If objectToCompare Is Nothing Then
                Return False
            ElseIf Object.ReferenceEquals(Me, objectToCompare) Then
                Return True
            ElseIf Me.GetType() IsNot GetObjectType(objectToCompare) Then
                Return False
            ElseIf Not TypeOf objectToCompare Is IBusinessEntity Then
                Return False
            ElseIf IsNew Then
                Return False
            Else
                Dim b As IBusinessEntity = TryCast(objectToCompare, IBusinessEntity)
                ' The cast cannot return Nothing here, because the TypeOf check above already
                ' passed.
                Return Id.Equals(b.Id)
            End If
        End Function

        ''' <summary>
        '''  Serves as a hash function for a particular type. 
        ''' </summary>
        ''' <returns>A hash code for the current business entity.</returns>
        Public Overrides Function GetHashCode() As Integer Implements IBusinessEntity.GetHashCode
            If Not m_HashCode.HasValue Then
                ' An entity hashed while new keeps the hash of 0 even after it receives a real Id.
                m_HashCode = Id.GetHashCode
            End If
            Return m_HashCode.Value
        End Function

        ''' <summary>
        ''' Gets the type of the object, or the persistent class of an intercepted object.
        ''' </summary>
        ''' <param name="objectToEvaluate">The object to evaluate.</param>
        ''' <returns>The type of the object</returns>
        Private Function GetObjectType(ByVal objectToEvaluate As Object) As Type
            ' The object counts as intercepted only if it has a public instance field named
            ' "__interceptor" whose value exposes a public PersistentClass property. Otherwise its
            ' runtime type is used.
            Dim interceptorField As System.Reflection.FieldInfo = objectToEvaluate.GetType.GetField("__interceptor", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            If Not interceptorField Is Nothing Then
                Dim objectIntercept As Object = interceptorField.GetValue(objectToEvaluate)
                Dim persistentClassProperty As System.Reflection.PropertyInfo = objectIntercept.GetType.GetProperty("PersistentClass", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                If Not persistentClassProperty Is Nothing Then
                    Return CType(persistentClassProperty.GetValue(objectIntercept, Nothing), Type)
                Else
                    Return objectToEvaluate.GetType
                End If
            Else
                Return objectToEvaluate.GetType
            End If
        End Function

        ''' <summary>
        '''  Set the dirty flag of a Business Entity to a boolean value.
        ''' </summary>
        ''' <param name="dirtyFlag">Set the dirty flag of a Business Entity to a boolean value.</param>
        Public Sub MarkDirty(ByVal dirtyFlag As Boolean) Implements IBusinessEntity.MarkDirty
            ' Every property setter passes True. Only a direct call with False clears the flag.
            m_isDirty = dirtyFlag
        End Sub
        ''' <summary>
        ''' Use to modify the info About Cree/Modifie
        '''     1 - If creeLe is Null use LocalTime
        '''     2 - If creePar is empty use the current Identity Name, or "admin"
        '''     3 - If modifieLe is Null use creeLe
        '''     4 - If modifiePar is empty use CreePar
        ''' </summary>
        Public Sub ModifyDateCreeUserProperties() Implements IBusinessEntity.ModifyDateCreeUserProperties
            ' Nothing for a Date is Date.MinValue, so this replaces only an unset or reset date.
            If CreerLe = Nothing Then CreerLe = Date.Now
            ' VB Trim turns Nothing into "", so a Nothing or blank name is treated as missing.
            If Trim(CreerPar) = "" Then
                If Not String.IsNullOrEmpty(Thread.CurrentPrincipal.Identity.Name) Then
                    CreerPar = Thread.CurrentPrincipal.Identity.Name
                Else
                    CreerPar = "admin"
                End If
            End If
            ' This must run after CreerLe is filled, so the modification date falls back to a real
            ' creation date.
            If ModifieLe = Nothing Then ModifieLe = CreerLe
            ' CreerPar is never blank at this point, so ModifiePar is always filled afterwards.
            If Trim(ModifiePar) = "" Then ModifiePar = CreerPar
        End Sub

        ''' <summary>
        ''' Use to modify the info About Modifie
        ''' </summary>
        Public Sub ModifyDateModifUserProperties() Implements IBusinessEntity.ModifyDateModifUserProperties
            ' Date.Now almost always differs from the stored value, so this call normally marks
            ' the entity dirty.
            ModifieLe = Date.Now
            If Not String.IsNullOrEmpty(Thread.CurrentPrincipal.Identity.Name) Then
                ModifiePar = Thread.CurrentPrincipal.Identity.Name
            Else
                ModifiePar = "admin"
            End If
        End Sub


        ''' <summary>
        ''' Validate business entity
        ''' </summary>
        Protected Overridable Sub Validate() Implements IBusinessEntity.Validate
        End Sub
#End Region

    End Class
End Namespace
