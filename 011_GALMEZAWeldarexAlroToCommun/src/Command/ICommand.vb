' Command contract: an implementation runs its whole operation in Executer.
Namespace Command
    Public Interface ICommand
        Sub Executer()
    End Interface
End Namespace
