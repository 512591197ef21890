Namespace NewInterface
    Public Interface IBusinessEntity

#Region "Properties"

        Property CreerLe() As Date

        Property CreerPar() As String

        ''' <summary>
        ''' Erreurs is read-only, so in this contract errors are added through
        ''' AjouterErreurValidation, which takes only an error code.
        ''' </summary>
        ReadOnly Property Erreurs() As List(Of ErreurValidation)

        Property Id() As Long

        ''' <summary>
        ''' This is read-only, and the contract changes it through MarkDirty.
        ''' </summary>
        ReadOnly Property IsDirty() As Boolean

        ReadOnly Property IsNew() As Boolean

        ReadOnly Property IsValid() As Boolean

        Property ModifieLe() As Date

        Property ModifiePar() As String

#End Region

#Region "Methods"

        Sub AjouterErreurValidation(ByVal codeErreur As String)

        ''' <summary>
        ''' Implementations must keep GetHashCode consistent with Equals: entities that compare
        ''' equal must return the same hash, or hashed collections will fail to find them.
        ''' </summary>
        Overloads Function Equals(ByVal objectToCompare As Object) As Boolean

        Overloads Function GetHashCode() As Integer

        ''' <summary>
        ''' Marque l'état "Dirty" de l'objet (modifié, pas modifié)
        ''' </summary>
        ''' <param name="dirtyFlag"></param>
        ''' <remarks></remarks>
        Sub MarkDirty(ByVal dirtyFlag As Boolean)

        ''' <summary>
        ''' Cette méthode doit être appelée lorsqu'un objet métier doit etre sauvegardé.
        ''' Elle permet de renseigner les propriétés qui indiquent la date de création
        ''' de l'objet métier et son créateur
        ''' </summary>
        ''' <remarks></remarks>
        Sub ModifyDateCreeUserProperties()

        ''' <summary>
        ''' Cette méthode doit être appelée lorsqu'un objet métier doit etre sauvegardé.
        ''' Elle permet de renseigner les propriétés qui indiquent la date de modification
        ''' de l'objet métier et son modificateur
        ''' </summary>
        ''' <remarks></remarks>
        Sub ModifyDateModifUserProperties()

        Sub Validate()

#End Region

    End Interface
End Namespace
