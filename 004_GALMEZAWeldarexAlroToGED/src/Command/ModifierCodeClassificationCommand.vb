Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun


Namespace Command
''' <summary>Commande=BusinessServices pour la modification d'un code de classification déjà inséré dans le dictionnaire.
''' </summary>
''' <remarks></remarks>
Public Class ModifierCodeClassificationCommand
    Inherits AbstractCommand

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private m_ObjSession As DALSession
    Private mObjCodeClassification As CodeClassification

    ''' <summary>
    ''' Instancie la commande.
    ''' </summary>
    ''' <param name="ObjCodeClassification">Réference au code de classification à modifier.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ObjCodeClassification As CodeClassification, ByVal objSession As DALSession)
        mObjCodeClassification = ObjCodeClassification
        m_ObjSession = objSession
    End Sub

    ''' <summary>
    ''' S'occupe de modifier un code de classification.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        Dim tr As Boolean
        Try
            'Gestion des transactions
            If m_ObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then 'Not Started
                tr = True
                m_ObjSession.BeginTransaction()
            End If

            Me.mObjCodeClassification.Save(m_ObjSession)

            If tr Then
                m_ObjSession.CommitTransaction()
            End If
        Catch ex As Exception
            If tr Then
                m_ObjSession.RollbackTransaction()
            End If
            m_logger.Error("Erreur lors de l'execute ModifierCodeClassificationCommand", ex)
            ' Here the error is wrapped in a CommandException that keeps the original message and
            ' inner exception, whereas the add and delete commands rethrow it unchanged.
            Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierCodeClassification': " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
