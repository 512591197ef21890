Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Web

Namespace DAL
''' <summary>
''' Hands out one DALSession per web request, stored in HttpContext.Items, or outside ASP.NET, one
''' per call context. All DAL classes in that scope therefore share one connection and one
''' transaction.
''' </summary>
Public Class MssqlDALSessionFactory
    Implements IDALSessionFactory

#Region "Constantes"
    Private Const DAL_SESSION_KEY As String = "__ALROTO_DAL_SESSION__"
    Private Const INIT_CONNECTION_CMD As String = " BEGIN" & _
    "     exec sp_setapprole 'PG_GED_USAGER', '{0}';" & _
    " END;"
#End Region

#Region "Variables Privées"

    Private m_connectionString As String
    Private m_initConnectionSql As String
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Propriétés Privées"

    'Retourne et set la session courante. Utilise soit la session HTTP ou le CallContext selon 
    'le type d'application 
    Private Property ThreadSession() As DALSession
        Get

            ' The store depends on whether HttpContext.Current is set. Code running without it,
            ' such as a thread started from a request, sees a separate session.
            If HttpContext.Current IsNot Nothing Then
                If Not HttpContext.Current.Items(DAL_SESSION_KEY) Is Nothing Then
                    Return DirectCast(HttpContext.Current.Items(DAL_SESSION_KEY), DALSession)
                Else
                    Return Nothing
                End If
            Else
                If Not System.Runtime.Remoting.Messaging.CallContext.GetData(DAL_SESSION_KEY) Is Nothing Then
                    Return DirectCast(System.Runtime.Remoting.Messaging.CallContext.GetData(DAL_SESSION_KEY), DALSession)
                Else
                    Return Nothing
                End If
            End If

        End Get
        Set(ByVal value As DALSession)
            If HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Items(DAL_SESSION_KEY) = value
            Else
                ' Data set with CallContext.SetData does not flow to threads started from this
                ' one.
                System.Runtime.Remoting.Messaging.CallContext.SetData(DAL_SESSION_KEY, value)
            End If
        End Set
    End Property

#End Region

#Region "Constructeurs"
    Public Sub New()
        'lit la valeur de la clé dans le fichier de configuration
        Dim appSetting As String = System.Configuration.ConfigurationManager.AppSettings("ValidationKey")

        'Construit et assigne la commande d'initialisation de la connexion
        m_initConnectionSql = String.Format(INIT_CONNECTION_CMD, appSetting)
    End Sub
#End Region

#Region "Méthodes Publiques"

    ''' <summary>
    ''' Repeated calls in the same scope return the existing session instead of opening another
    ''' connection.
    ''' </summary>
    Public Function CreateSession() As DALSession Implements IDALSessionFactory.CreateSession
        'Détermine si la session est créé, ne créé pas deux session par thread
        If Not Me.ThreadSession Is Nothing Then
            Return Me.ThreadSession
        End If

        Dim cnt As SqlClient.SqlConnection = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing

        Try

            'créé et ouvre la connexion
            cnt = New SqlClient.SqlConnection(m_connectionString)
            ' ConnectionString must be assigned before this call. The connection stays open until
            ' the session is disposed.
            cnt.Open()

            cmd = New SqlClient.SqlCommand(m_initConnectionSql, cnt)
            cmd.ExecuteNonQuery()

            'créé la session et l'assigne à la connexion
            Dim newSession As New DALSession(cnt)
            Me.ThreadSession = newSession

            'retourne la session
            Return newSession

        Catch ex As Exception
            'Si une erreur est faite au cours de la création de la session, ferme la connexion
            'puis propage l'erreur vers la class appelante
            If Not cnt Is Nothing Then
                ' No session has been stored at this point, so the next call starts again with a
                ' fresh connection.
                cnt.Close()
                cnt.Dispose()
            End If
            m_logger.Fatal("Erreur à l'exécution de la fonction 'CreateSession'", ex)
            Throw New DALException("The following error occured while MssqlDALFactory attempted to execute the 'OpenSession' method: " & ex.Message, ex)

        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If

        End Try
    End Function

    Public Property ConnectionString() As String Implements IDALSessionFactory.ConnectionString
        Get
            Return m_connectionString
        End Get
        Set(ByVal Value As String)
            m_connectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when the current scope has no session.
    ''' </summary>
    Public Sub CloseSession() Implements IDALSessionFactory.CloseSession

        'Ferme la session liée au thread courant
        Dim currentSession As DALSession = Me.ThreadSession
        If Not currentSession Is Nothing Then
            currentSession.Dispose(True)
            Me.ThreadSession = Nothing
        End If

    End Sub

#End Region

End Class
End Namespace
