''' <summary>
''' Keeps a help topic's id, description and URL as fixed values set once by the constructor.
''' </summary>
Public Class HelpTopic
    Private m_description As String
    Private m_topicId As String
    Private m_url As String

    ''' <summary>
    ''' Arguments come in the order id, description, URL, and are stored without any checks.
    ''' </summary>
    Public Sub New(ByVal topicId As String, ByVal desc As String, ByVal url As String)
        m_description = desc
        m_topicId = topicId
        m_url = url

    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return m_description
        End Get
    End Property

    Public ReadOnly Property TopicId() As String
        Get
            Return m_topicId
        End Get
    End Property

    Public ReadOnly Property Url() As String
        Get
            Return m_url
        End Get
    End Property

End Class
