' Adds a classification code by saving the given CodeClassification through the supplied DAL
' session, then exposes the identifier it received through ReturnId. Executer opens and commits a
' transaction only when the session has none, so when a caller's transaction is already open, the
' commit or rollback stays with that caller.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Command
''' <summary>Commande=BusinessServices pour l'ajout de code de classification dans le dictionnaire
''' </summary>
''' <remarks></remarks>
Public Class AjouterCodeClassificationCommand
    Inherits AbstractCommand

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private m_codeClassification As CodeClassification
    Private m_ObjSession As DALSession
    ''' <summary>
    ''' Holds the ID read back after Save and stays 0 until Executer has succeeded.
    ''' </summary>
    Private m_returnId As Long

    ''' <summary>
    ''' Instancie la commande.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal objSession As DALSession, ByVal newCodeClassification As CodeClassification)
        m_codeClassification = newCodeClassification
        m_ObjSession = objSession
    End Sub

    Public ReadOnly Property ReturnId() As Long
        Get
            Return m_returnId
        End Get
    End Property

    Public Overrides Sub Executer()

        ' True only when this command started the transaction, so only then does it commit or roll
        ' back.
        Dim tr As Boolean
        Try
            'Gestion des transactions
            If m_ObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then 'Not Started
                tr = True
                m_ObjSession.BeginTransaction()
            End If

            Me.m_codeClassification.Save(m_ObjSession)
            m_returnId = Me.m_codeClassification.ID

            If tr Then
                m_ObjSession.CommitTransaction()
            End If

        Catch ex As Exception
            If tr Then
                m_ObjSession.RollbackTransaction()
            End If
            m_logger.Error("Erreur lors de l'execute AjouterCodeClassificationCommand", ex)
            ' A bare Throw rethrows the original exception with its stack trace, after logging and
            ' any rollback.
            Throw
        End Try

    End Sub
End Class
End Namespace
