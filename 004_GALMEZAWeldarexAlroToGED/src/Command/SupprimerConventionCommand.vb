Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command

Namespace Command

''' <summary>
''' Sert à la suppression d'une convention.
''' </summary>
''' <remarks></remarks>
Public Class SupprimerConventionCommand
    Inherits AbstractCommand

    Private mObjSession As DALSession
    Private mID As Long

    ''' <summary>
    ''' Instancie la commande.
    ''' </summary>
    ''' <param name="id">Identificateur de la convention à supprimer.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal id As Long, ByVal objSession As DALSession)
        mID = id
        mObjSession = objSession
    End Sub

    ''' <summary>
    ''' S'occupe de supprimer la convention. Ceci entraîne également la suppression du dossier 'root'
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        Dim tr As Boolean
        Try
            Dim objConvention As Convention = Convention.GetConvention(mID, mObjSession)

            Dim lngDossierId As Long = objConvention.DossierId
            objConvention.Delete(mObjSession) 'Éffacer la convention

#Region "Message de suppression de la convention pour l'indexation"

            'Demande la suppression de l'index de recherche de la convention
            Dim objSendDeletionMsgCommand As SendConventionDeletionMessageCommand = New SendConventionDeletionMessageCommand(mID, mObjSession)
            objSendDeletionMsgCommand.Executer()
#End Region

        Catch ex As Exception
            If tr And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                mObjSession.RollbackTransaction()
            End If
            Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'SupprimerConvention': " & ex.Message, ex)
        End Try
    End Sub

End Class

End Namespace
