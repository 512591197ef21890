' Shared helpers for the data access classes: the table name prefix, and a wrapper that runs a
' delegate and turns any exception into a logged DALException.
Imports System.Runtime.CompilerServices
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient

Public Class MyTableConfiguration

    Public Shared ReadOnly Prefix As String = "SYGID_"

    'generates exceptions 
    
    Public Shared Function GetDALException(ByVal msg As String, ByVal ex As System.Exception) As DALException

        LoggingManager.GetLogger().Error(msg + " " + ex.ToString())
        Return New DALException("the exception was thrown by " + msg + ex.Message, ex)

    End Function

    
    ''' <summary>
    ''' Returns the delegate's result unchanged. On failure, msg names the operation in the wrapped
    ''' exception, which is logged twice.
    ''' </summary>
    Public Shared Function Handler(Of T)(ByVal caller As Throwable(Of T), ByVal msg As String) As T
        Try
            Return caller.Invoke

        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Handler'", ex)
            Throw GetDALException(msg, ex)
        End Try
    End Function

    Private Shared m_logger As Logger = LoggingManager.GetLogger()


End Class
