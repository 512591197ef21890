' Describes one file attached to a council record: its id, file name, a temporary Guid, flags for
' deleted and new, and the content as a Stream with a separate length. It also carries whether the
' file goes into the diary, a rank, a document date and a classification volume code. Every
' property stores the value it is given, with no validation or cross-checks. Only IncludeInDiary
' (True) and Rank (0) get explicit defaults.
#Region "Imports"

Imports System.IO

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
#End Region

Namespace Council

    <System.Serializable()> _
    Public Class Council_Attachment
        Inherits NewClass.BusinessEntity

        Shared m_logger As Logger = LoggingManager.GetLogger

#Region "Properties"

        Private _AttachmentId As Long

        Public Property AttachmentId() As Long
            Get
                Return _AttachmentId
            End Get
            Set(ByVal value As Long)
                _AttachmentId = value
            End Set
        End Property

        Private _FileName As String


        Public Property FileName() As String

            Get
                Return _FileName
            End Get
            Set(ByVal Value As String)

                _FileName = Value
            End Set
        End Property


        ''' <summary>
        ''' Defaults to Guid.Empty until assigned, since Guid is a value type with no initializer
        ''' here.
        ''' </summary>
        Private _IdTemp As Guid
        Public Property IdTemp() As Guid
            Get
                Return _IdTemp
            End Get
            Set(ByVal Value As Guid)
                _IdTemp = Value
            End Set
        End Property

        Private _Deleted As Boolean
        Public Property Deleted() As Boolean
            Get
                Return _Deleted
            End Get
            Set(ByVal Value As Boolean)
                _Deleted = Value
            End Set
        End Property


        ''' <summary>
        ''' Holds only a reference to the stream. This class never reads, resets or disposes it, so
        ''' the code that sets it remains responsible for its position and lifetime.
        ''' </summary>
        Private _InputStream As Stream
        Public Property InputStream() As Stream
            Get
                Return _InputStream
            End Get
            Set(ByVal Value As Stream)
                _InputStream = Value
            End Set
        End Property

        ''' <summary>
        ''' Set separately from InputStream and never derived from it, so callers must keep the two
        ''' consistent. As an Integer it cannot describe content longer than 2,147,483,647 bytes.
        ''' </summary>
        Private _ContentLength As Integer
        Public Property ContentLength() As Integer
            Get
                Return _ContentLength
            End Get
            Set(ByVal Value As Integer)
                _ContentLength = Value
            End Set
        End Property

        Private _NewAttachment As Boolean

        Public Property NewAttachment() As Boolean
            Get
                Return _NewAttachment
            End Get
            Set(ByVal Value As Boolean)
                _NewAttachment = Value
            End Set
        End Property


        ''' <summary>
        ''' New attachments go into the diary unless a caller clears this flag.
        ''' </summary>
        Private _IncludeInDiary As Boolean = True

        Public Property IncludeInDiary() As Boolean
            Get
                Return _IncludeInDiary
            End Get
            Set(ByVal Value As Boolean)
                _IncludeInDiary = Value
            End Set
        End Property


        Private _Rank As Integer = 0
        Public Property Rank() As Integer
            Get
                Return _Rank
            End Get
            Set(ByVal Value As Integer)
                _Rank = Value
            End Set
        End Property

        ''' <summary>
        ''' Left unset, this is Date.MinValue, because Date is a value type and there is no
        ''' initializer.
        ''' </summary>
        Private _DateDuDocument As Date
        Public Property DateDuDocument() As Date
            Get
                Return _DateDuDocument
            End Get
            Set(ByVal Value As Date)
                _DateDuDocument = Value
            End Set
        End Property


        Private _CodeClassificationVolume As String
        Public Property CodeClassificationVolume() As String
            Get
                Return _CodeClassificationVolume
            End Get
            Set(ByVal Value As String)
                _CodeClassificationVolume = Value
            End Set
        End Property
#End Region


    End Class

End Namespace
