' Holds the shared table-name prefix and turns any exception from a data-access delegate into a
' logged DALException named after the operation that failed.
Option Explicit On
Option Strict On

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class MyTableConfiguration

    Private Shared m_logger As Logger = LoggingManager.GetLogger

    Public Shared ReadOnly Prefix As String = "SYGID_"

    Public Shared Function GetDALException(ByVal msg As String, ByVal ex As Exception) As DALException
        LoggingManager.GetLogger.Error(msg & " " & ex.ToString)
        Return New DALException("the exception was thrown by " & msg & ex.Message, ex)
    End Function

    ''' <summary>
    ''' Runs caller and returns its result. On failure the error is logged here, logged again inside
    ''' GetDALException, and then thrown as a DALException.
    ''' </summary>
    Public Shared Function Handler(Of T)(ByVal caller As Throwable(Of T), ByVal msg As String) As T
        Try
            Return caller.Invoke()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Handler' de la classe MyTableConfiguration", ex)
            Throw GetDALException(msg, ex)
        End Try
    End Function

End Class
