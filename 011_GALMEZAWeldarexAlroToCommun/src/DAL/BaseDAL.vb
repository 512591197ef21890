Namespace DAL
    ''' <summary>
    ''' Base of every DAL class of the back-ends. DALFactory.GetDAL creates the class with its
    ''' parameterless constructor, then gives it the session and the factory.
    ''' </summary>
    Public MustInherit Class BaseDAL

        Private m_session As DALSession
        Private m_factory As DALFactory

        Public Sub New()
        End Sub

        Public Property Session() As DALSession
            Get
                Return m_session
            End Get
            Set(ByVal value As DALSession)
                m_session = value
            End Set
        End Property

        Public Property Factory() As DALFactory
            Get
                Return m_factory
            End Get
            Set(ByVal value As DALFactory)
                m_factory = value
            End Set
        End Property

        ''' <summary>
        ''' A text column as the DAL classes hand it to the entities: HTML-encoded, so a value read
        ''' holds the encoded form rather than the stored text.
        ''' </summary>
        Public Shared Function EncodeString(ByVal value As String) As String
            Return System.Web.HttpUtility.HtmlEncode(value)
        End Function

    End Class
End Namespace
