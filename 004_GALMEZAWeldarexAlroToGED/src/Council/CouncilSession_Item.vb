' Models one item of a council session, carrying its linked form, section numbering, vote tallies,
' member lists, notes and comments. Most members are plain values set by callers.
' ContainAttachments, GenerateResolution, HasProposedBy and HasSupportedBy are instead derived
' from ObjectForm. The last three open their own DAL session on every uncached read, so ObjectForm
' should be assigned before they are read. HasProposedBy and HasSupportedBy keep a value once one
' is assigned, but GenerateResolution never caches.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Systeme
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
Imports GALMEZA.Weldarex.AlroTo.Commun.WorkflowEntite
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Namespace Council
Public Class CouncilSession_Item
    Inherits BusinessEntity

    ''' <summary>
    ''' Source for all four derived flags. While it is Nothing, ContainAttachments, HasProposedBy
    ''' and HasSupportedBy report False and GenerateResolution reports True, with no database
    ''' access.
    ''' </summary>
    Public Property ObjectForm As ObjetSysteme
    Public ReadOnly Property ContainAttachments As Boolean
        Get
            If Not ObjectForm Is Nothing Then
                Return ObjectForm.HasReferences
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read with a fresh DAL session, so reading it in a loop queries once per
    ''' read.
    ''' </summary>
    Public ReadOnly Property GenerateResolution As Boolean
        Get
            ' Starting at True makes True the answer when no form is linked and also when the
            ' lookup throws, because the empty Catch discards the exception and falls through to
            ' return this default.
            Dim result = True

            Try
                If Not ObjectForm Is Nothing Then
                    ' Using disposes the session even when IsGenerateResolutionForm throws, before
                    ' the Catch runs.
                    Using dalSession = DALFactory.OpenSession()
                        Dim dynamicFormLinkDAL = CType(DALFactory.GetDAL(dalSession, "DynamicFormLink"), IDynamicFormLinkDAL)

                        result = dynamicFormLinkDAL.IsGenerateResolutionForm(ObjectForm.ID)
                    End Using

                End If
            Catch ex As Exception

            End Try

            Return result
        End Get
    End Property

    Public Property CouncilSession As CouncilSession

    Public Property ScheduleDetailId As Long = 0
    Public Property ProposedById As Long
    Public Property IdTemp As Guid
    Public Property LstNotes As SortableBindingList(Of CouncilSession_ItemNote)
    Public Property LstComments As SortableBindingList(Of CouncilSession_ItemNote)
    Public Property SupportedById As Long
    Public Property ResolutionNumber As String
    Public Property IsMasterSection As Boolean
    Public Property ObjectId As Long = 0
    Public Property NumberLine As String
    Public Property ItemText As String
    Public Property ItemText2 As String = String.Empty
    Public Property FromClassificationPlan As Boolean
    Public Property IsNoneRow As Boolean
    Public Property IDParent As Long
    Public Property OrderNumber As Integer
    Public Property NumTitleSectionSchedule As String = String.Empty
    Public Property NumSectionSchedule As String = String.Empty
    Public Property TitleSectionSchedule As String = String.Empty
    Public Property ResultVote As String = String.Empty
    Public Property ResultVote2 As String = String.Empty

    ''' <summary>
    ''' These tallies are independent values; nothing in this class derives them from the lengths of
    ''' MembersListFor, MembersListAgainst or MembersListAbstention.
    ''' </summary>
    Public Property CountFor As Integer
    Public Property CountAgainst As Integer
    Public Property CountAbstention As Integer

    Public Property LstItemVote As SortableBindingList(Of CouncilSession_ItemVote)
    Public Property HideNumReso As Boolean


    ''' <summary>
    ''' Each read queries the "ProposePar" form link unless a value has been assigned. It returns
    ''' False when no form is linked; a failed lookup throws.
    ''' </summary>
    Public Property HasProposedBy As Boolean
        Get
            ' After the setter has run, the stored value wins on every later read. Because the
            ' setter takes a plain Boolean, this class offers no way to return to the database
            ' lookup.
            If m_hasProposedBy.HasValue Then Return m_hasProposedBy.Value
            Dim result = False
            Try
                If Not ObjectForm Is Nothing Then
                    Using dalSession = DALFactory.OpenSession()
                        Dim dynamicFormLinkDAL = CType(DALFactory.GetDAL(dalSession, "DynamicFormLink"), IDynamicFormLinkDAL)

                        result = dynamicFormLinkDAL.IsDynamicFormLinkPresent("ProposePar", ObjectForm.ID)

                    End Using

                End If
            Catch ex As Exception
                ' Rethrows with the original stack trace after Using has already disposed the
                ' session.
                Throw
            End Try

            Return result
        End Get
        Set(value As Boolean)
            m_hasProposedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing means no value has been assigned, which sends each read of HasProposedBy to the
    ''' database.
    ''' </summary>
    Private m_hasProposedBy As Boolean?

    ''' <summary>
    ''' Each read queries the "AppuyePar" form link unless a value has been assigned. It returns
    ''' False when no form is linked; a failed lookup throws.
    ''' </summary>
    Public Property HasSupportedBy As Boolean
        Get
            ' Same caching rule as HasProposedBy, kept in its own separate field.
            If m_hasSupportedBy.HasValue Then Return m_hasSupportedBy.Value
            Dim result = False
            Try
                If Not ObjectForm Is Nothing Then
                    Using dalSession = DALFactory.OpenSession()
                        Dim dynamicFormLinkDAL = CType(DALFactory.GetDAL(dalSession, "DynamicFormLink"), IDynamicFormLinkDAL)

                        result = dynamicFormLinkDAL.IsDynamicFormLinkPresent("AppuyePar", ObjectForm.ID)

                    End Using

                End If
            Catch ex As Exception
                Throw
            End Try

            Return result
        End Get
        Set(value As Boolean)
            m_hasSupportedBy = value
        End Set
    End Property
    Private m_hasSupportedBy As Boolean?
    Public Property CommentBefore As String
    Public Property CommentBefore2 As String
    Public Property CommentAfter As String
    Public Property CommentAfter2 As String
    ''' <summary>
    ''' The three member lists start empty, so callers can add to them directly. By contrast,
    ''' LstNotes, LstComments and LstItemVote have no initializer and stay Nothing until assigned.
    ''' </summary>
    Public Property MembersListFor As SortableBindingList(Of Councillor) = New SortableBindingList(Of Councillor)
    Public Property MembersListAgainst As SortableBindingList(Of Councillor) = New SortableBindingList(Of Councillor)
    Public Property MembersListAbstention As SortableBindingList(Of Councillor) = New SortableBindingList(Of Councillor)
    Public Property CodeClassificationParentID As Long = 0
    Public Property IsAlreadyDisplay As Boolean = False
    Public Property NotesOfMember As String = String.Empty
    Public Property StartTime As DateTime?
    Public Property MinutesDuration As Integer
    Public Property HasAttachmentsModeEdit As Boolean
    Public Property ReplaceSectionTitleByForm As Boolean
    Public Property Remarque As String
    Public Property Remarque2 As String = String.Empty
    ''' <summary>
    ''' Only Remarque is tested; Remarque2 is ignored. A whitespace-only value such as " " counts as
    ''' present and yields True, while Nothing or "" yields False.
    ''' </summary>
    Public ReadOnly Property HasRemarque As Boolean
        Get
            If String.IsNullOrEmpty(Remarque) = False Then Return True

            Return False
        End Get
    End Property
    Public Property IsReplacedNoneRow As Boolean = False
    Public Property NoCertificatCredit As String = String.Empty
    Public Property IdCouncil As Long
End Class
End Namespace
