' Declares the data layer's own exception types, each a DALException subclass with no members of
' its own. Every type offers the same two constructors: one takes a message, and the other takes a
' message plus the exception that caused it, and both pass their arguments unchanged to
' DALException. The classes differ only by type, so callers tell the conditions apart with typed
' Catch clauses rather than by reading message text.
Imports System

Namespace DAL
    ''' <summary>
    ''' Catch clauses are tried in order, so a Catch for DALException placed before a Catch for this
    ''' type would take this exception first.
    ''' </summary>
    Public Class DeleteFileSharePointFileException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Use this overload when wrapping a lower-level failure; the caught exception goes to
        ''' DALException along with the message.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DeleteFolderSharePointFileException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class InvalidSharePointTitleException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Holds no state beyond what DALException keeps, so handlers can only tell this case apart by
    ''' type.
    ''' </summary>
    Public Class InvalidArrayConfigException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
    Public Class InvalidFileException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Like its siblings, it adds no data; any detail about the folder must go into the message
    ''' text.
    ''' </summary>
    Public Class FolderAlreadyInSyncException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class FormUsedInModelTemplateException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class


    ''' <summary>
    ''' Both constructors forward to DALException without checking their arguments.
    ''' </summary>
    Public Class ParentFolderIs365Exception
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class InstanceGrpUniciteIsUsedException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DeleteIMDFolderFromParametersException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Last of the types here; it follows the same two-constructor pattern as the others.
    ''' </summary>
    Public Class EditInApprovalException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class


End Namespace
