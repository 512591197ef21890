' Contract holding a connection string, creating DALSession objects and closing the session.
Namespace DAL
    Public Interface IDALSessionFactory
 
        Property ConnectionString() As String
        Function CreateSession() As DALSession
        Sub CloseSession()

    End Interface
End Namespace
