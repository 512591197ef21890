Namespace DAL
    ''' <summary>
    ''' The DAL exceptions the callers throw and catch by type. Like those of ExceptionDAL.vb, each
    ''' only adds the two base constructors to DALException.
    ''' </summary>
    Public Class RecordInexistantException
        Inherits DALException

        ''' <summary>
        ''' The message becomes Message unchanged, and InnerException stays Nothing. If Nothing is
        ''' passed as the message, Message falls back to the framework's default text naming this
        ''' type.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Wraps a lower-level failure. Message carries the text given here, while innerException
        ''' stays reachable through InnerException with its own type and stack trace. Passing
        ''' Nothing as innerException just leaves InnerException empty.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Derives straight from DALException, so a Catch of DALException or of Exception also takes
    ''' it. The first matching Catch clause wins, so a Catch for this type must come before a Catch
    ''' of DALException or it is never reached.
    ''' </summary>
    Public Class DossierGIDUnitAdmException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Has no inheritance link to ErreurValidationException. A Catch of either type misses the
    ''' other, and only a Catch of DALException takes both.
    ''' </summary>
    Public Class ErreurValidationMetadonneeException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Is unrelated by type to LockedFileException. Code that handles both must catch each one by
    ''' name, or catch DALException.
    ''' </summary>
    Public Class FileLockedByPassword
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Message is whatever text the caller passes. When that text comes from
    ''' DALException.GetErrorMessage and the resource has no entry for the key, Message holds the
    ''' key itself.
    ''' </summary>
    Public Class MaxObjSupprException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DynamicFormClipboardException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Is a sibling of RecordInexistantException, not a subtype of it. A Catch of
    ''' RecordInexistantException does not take it.
    ''' </summary>
    Public Class UnitAdmInexistantException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class FactSheetException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class NoPermissionToDestroyException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class LockedFileException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class ChildrenErrorException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Shares no base with DeleteFromFormFolderException below DALException. A handler meant for
    ''' both must list both types.
    ''' </summary>
    Public Class FormInUseInScheduleException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DeleteFromFormFolderException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' ReplaceMasterSectionByFormException is a sibling, not a subtype, so a Catch of this type
    ''' does not take it. AddFormInReplacedMasterSectionException is also a separate type.
    ''' </summary>
    Public Class ReplaceMasterSectionException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class ReplaceMasterSectionByFormException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class AddFormInReplacedMasterSectionException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' The five Diffusion classes share no base below DALException. No single Catch takes only
    ''' them, so each must be caught by its own type.
    ''' </summary>
    Public Class DiffusionCreationTempFileError
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DiffusionDeleteTempFileError
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DiffusionDirectoryNotExist
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DiffusionConnectionLoginFailed
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class DiffusionCancelConnectionFailed
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Derives from DALException and not from any database provider exception. A provider's own
    ''' exception can ride along as innerException through the second constructor.
    ''' </summary>
    Public Class ForeignKeyException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' The three SharepointHttp classes are siblings, and none stores the status in a property.
    ''' Only the thrown type tells the three apart.
    ''' </summary>
    Public Class SharepointHttp400Exception
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class SharepointHttp401Exception
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class SharepointHttp404Exception
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class HasMembersNotesException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' EmailAttachmentsReadError, EmailDeleted and EmailReadOnly are independent types. A Catch of
    ''' one of them does not take the others.
    ''' </summary>
    Public Class EmailAttachmentsReadError
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class ErrorFileInMergeAspose
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class EmailDeleted
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class EmailReadOnly
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' FileExtracted, FileReadOnly and FileDeleted are siblings, and none of them is related to
    ''' FileLockedByPassword or LockedFileException. Each needs its own Catch or a Catch of
    ''' DALException.
    ''' </summary>
    Public Class FileExtracted
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class FileReadOnly
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class FileDeleted
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    ''' <summary>
    ''' Is not derived from any SharepointHttp class. A Catch of SharepointHttp404Exception, for
    ''' example, does not take it.
    ''' </summary>
    Public Class DownloadSharePointFileException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

    Public Class ErreurValidationException
        Inherits DALException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Exception.ToString includes the inner exception and its stack trace, but Message does
        ''' not. A handler that logs only Message loses the wrapped detail.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
