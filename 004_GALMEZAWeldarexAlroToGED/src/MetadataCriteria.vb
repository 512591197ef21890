' Holds one metadata search criterion as ten independent values: a name, opening and closing
' parenthesis strings, criteria and condition text, an order string, and Show, Sort, IsDate and
' IsNumber flags. Every property reads and writes its own backing field with no checks or
' cross-field rules, so any combination the caller sets is kept as is. The shared
' GetMetadataCriteriaList is the only member that reaches data access; it passes a list of strings
' to the search-query DAL and returns the MetadataCriteria objects that call produces.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MetadataCriteria
#Region "Property and Constructor"
    ''' <summary>
    ''' The four Boolean fields start False and the six String fields start as Nothing, since none
    ''' of them has an initializer.
    ''' </summary>
    Private m_show As Boolean
    Private m_openParenth As String
    Private m_name As String
    Private m_criteria As String
    Private m_closeParenth As String
    Private m_condition As String
    Private m_sort As Boolean
    Private m_isDate As Boolean
    Private m_isNumber As Boolean
    Private m_order As String

    ''' <summary>
    ''' Leaves every field at its default; callers fill the object through the properties
    ''' afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property OpenParenth() As String
        Get
            Return m_openParenth
        End Get
        Set(ByVal Value As String)
            m_openParenth = Value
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

    Public Property CloseParenth() As String
        Get
            Return m_closeParenth
        End Get
        Set(ByVal Value As String)
            m_closeParenth = Value
        End Set
    End Property

    Public Property Condition() As String
        Get
            Return m_condition
        End Get
        Set(ByVal Value As String)
            m_condition = Value
        End Set
    End Property

    Public Property Show() As Boolean
        Get
            Return m_show
        End Get
        Set(ByVal Value As Boolean)
            m_show = Value
        End Set
    End Property

    Public Property Sort() As Boolean
        Get
            Return m_sort
        End Get
        Set(ByVal Value As Boolean)
            m_sort = Value
        End Set
    End Property

    Public Property IsDate() As Boolean
        Get
            Return m_isDate
        End Get
        Set(ByVal Value As Boolean)
            m_isDate = Value
        End Set
    End Property

    Public Property IsNumber() As Boolean
        Get
            Return m_isNumber
        End Get
        Set(ByVal Value As Boolean)
            m_isNumber = Value
        End Set
    End Property

    Public Property Order() As String
        Get
            Return m_order
        End Get
        Set(ByVal Value As String)
            m_order = Value
        End Set
    End Property

#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Obtains the DAL from the private GetIDAL using objSession and returns the result of
    ''' FetchMetadataCriteriaList for MetaCriteria as is.
    ''' </summary>
    Public Shared Function GetMetadataCriteriaList(ByVal MetaCriteria As List(Of String), ByVal objSession As DALSession) As List(Of MetadataCriteria)
        Return GetIDAL(objSession).FetchMetadataCriteriaList(MetaCriteria)
    End Function

    Private Shared Function GetIDAL(ByVal objSession As DALSession) As ISearchQueryDAL
        Return Nothing
    End Function
#End Region

End Class
