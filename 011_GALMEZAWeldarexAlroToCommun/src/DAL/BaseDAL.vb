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
        ''' A text column as the DAL classes hand it to the entities: the stored text as is, so a
        ''' value read and written back unchanged reads back the same. Text encoded on its way in
        ''' (EncodeHTML) is read in that form, and its readers decode it once.
        ''' </summary>
        Public Shared Function EncodeString(ByVal value As String) As String
            Return value
        End Function

    End Class
End Namespace
