' Represents one stored search criterion: the query it belongs to, a numeric field code and the
' criterion text. The FIELDTYPE enumeration names the field codes, but Field itself is a Short, so
' callers convert between the two. Criteria are usually built with the two-argument constructor
' and tied to a query through IdQuery.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class SearchCriteria
#Region "Property and Constructor"
    Private m_id As Long
    Private m_idQuery As Long
    ''' <summary>
    ''' Field is kept as a Short rather than FIELDTYPE; for example CShort(FIELDTYPE.Title) stores
    ''' 2, and any Short, including one with no enum member, is accepted.
    ''' </summary>
    Private m_field As Short
    Private m_criteria As String

    ''' <summary>
    ''' Members carry explicit numbers because Field holds the number, not the name; renumbering a
    ''' member changes what existing Field values refer to.
    ''' </summary>
    Public Enum FIELDTYPE
        FullText = 0
        SearchMode = 1
        Title = 2
        Description = 3
        ObjectTypes = 4
        CreatedBy = 5
        CreationDate = 6
        ModifiedDate = 7
        ShowAllMetadata = 8
        AllConvention = 9
        UnitAdm = 10
        ClassCode = 11
        ReportSort = 12
        ModifiedBy = 13
        RulerCode = 14
        MaxResults = 15
        State = 16
        Copy = 17
        DeclasDate = 18
        DeclasPeriods = 19
        DeclasDisposition = 20
        ShowPathObject = 21
        ReferenceObjectReport = 22
        LocationLocal = 23
        LocationRangee = 24
        LocationEtagere = 25
        LocationTablette = 26
        LocationClasseur = 27
        LocationTiroir = 28
        LocationBoite = 29
        LocationMicrofilm = 30
        LocationDisposition = 31
        LocationReference = 32
        LocationDepot = 33
        LocationNoContenant = 34
        PhysicalFoldersOptions = 35
        PhysicalDocumentsReport = 36
        DocumentDate = 37
        OpeningDate = 38
        ClosingDate = 39
        FinancialYear = 40
        Medium = 41
        SubdvisionUniforme = 42
        SubdvisionSpecifique = 43
        SubdvisionNominative = 44
        FilenameWithExtension = 45
        ContainerCapacity = 46
        ContainerSpaceAvailable = 47
        TaskTitle = 48
        TaskDescription = 49
        TaskRemark = 50
        TaskFrom = 51
        TaskTo = 52
        TaskType = 53
        TaskStatus = 54
        TaskTransmittedDate = 55
        TaskDueDate = 56
        TaskCompletedDate = 57
        TaskOperatingUnit = 58
        ShowInfosObject = 59
        ShowFileSummary = 60
        ConfidentialityLevel = 61
        RuleWithNoCodeClass = 62
        TaskNumber = 63
        GroupsMetadataForReport = 64
        TaskSearch = 65

        ''' <summary>
        ''' Metadata stands apart at 100, leaving 66 to 99 unassigned, so codes added after 65 do
        ''' not collide with it.
        ''' </summary>
        Metadata = 100
    End Enum

    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property IdQuery() As Long
        Get
            Return m_idQuery
        End Get
        Set(ByVal Value As Long)
            m_idQuery = Value
        End Set
    End Property

    Public Property Field() As Short
        Get
            Return m_field
        End Get
        Set(ByVal Value As Short)
            m_field = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return m_criteria
        End Get
        Set(ByVal Value As String)
            m_criteria = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigns through the properties; Me. is needed because VB names are case-insensitive and the
    ''' parameters field and criteria would otherwise refer to themselves.
    ''' </summary>
    Public Sub New(ByVal field As Short, ByVal criteria As String)
        Me.Field = field
        Me.Criteria = criteria
    End Sub

#End Region

End Class
