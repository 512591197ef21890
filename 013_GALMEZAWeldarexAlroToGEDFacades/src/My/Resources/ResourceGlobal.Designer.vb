Namespace My.Resources

    '''<summary>
    '''  Texts shared by the facades (history column titles, approval messages, council rows), in French
    '''  (neutral) and English.
    '''</summary>
    Friend Class ResourceGlobal

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Sub New()
            MyBase.New
        End Sub

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GALMEZA.Weldarex.AlroTo.GED.Facades.ResourceGlobal", GetType(ResourceGlobal).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

    End Class
End Namespace
