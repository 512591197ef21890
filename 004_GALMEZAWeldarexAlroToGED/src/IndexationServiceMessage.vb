''' <summary>
''' Carries one request for the indexing service: which task to run, on which object and for which
''' convention, plus ID, Tagged, IndexedCount and TimeStamp. The three-argument constructor fills
''' only the object, task and convention. ID and IndexedCount stay 0, TimeStamp stays the default
''' DateTime, and Tagged stays an empty string. The parameterless constructor leaves every field at
''' those defaults, for filling through the properties. Every property reads or writes its backing
''' field directly, with no validation. IndexationTasks members carry no explicit values, so they
''' are numbered from 0 in declaration order, from CreateConvention as 0 to ServiceEnd as 9.
''' Inserting a member therefore shifts the numbers of all members after it.
''' </summary>
Public Class IndexationServiceMessage

    Enum IndexationTasks
        CreateConvention
        DeleteConvention
        AddDocument
        RemoveDocument
        BuildFullIndexFromDatasource
        BuildIndexWithCriteria
        OCRDataSourceDocuments
        OCRDataSourceDocumentsWithImages
        ''' <summary>Markers of the indexing service's start and end in the queue (the DAL keeps only the latest).</summary>
        ServiceStart
        ServiceEnd
    End Enum

    Private mID As Long
    Private mObjectID As Long
    Private mTask As IndexationTasks
    Private mConventionID As Long
    Private mTagged As String = String.Empty
    Private mIndexedCount As Long
    Private mTimeStamp As DateTime

    Public Sub New()

    End Sub

    Public Sub New(ByVal objectID As Long, ByVal task As IndexationTasks, ByVal conventionID As Long)
        Me.mObjectID = objectID
        Me.mTask = task
        Me.mConventionID = conventionID
    End Sub

    Public Property ID() As Long
        Get
            Return mID
        End Get
        Set(ByVal value As Long)
            mID = value
        End Set
    End Property

    Public Property ObjectID() As Long
        Get
            Return mObjectID
        End Get
        Set(ByVal value As Long)
            mObjectID = value
        End Set
    End Property

    Public Property Task() As IndexationTasks
        Get
            Return mTask
        End Get
        Set(ByVal value As IndexationTasks)
            mTask = value
        End Set
    End Property

    Public Property ConventionID() As Long
        Get
            Return mConventionID
        End Get
        Set(ByVal value As Long)
            mConventionID = value
        End Set
    End Property

    Public Property Tagged() As String
        Get
            Return mTagged
        End Get
        Set(ByVal value As String)
            mTagged = value
        End Set
    End Property

    Public Property IndexedCount() As Long
        Get
            Return mIndexedCount
        End Get
        Set(ByVal value As Long)
            mIndexedCount = value
        End Set
    End Property

    Public Property TimeStamp() As DateTime
        Get
            Return mTimeStamp
        End Get
        Set(ByVal value As DateTime)
            mTimeStamp = value
        End Set
    End Property

End Class
