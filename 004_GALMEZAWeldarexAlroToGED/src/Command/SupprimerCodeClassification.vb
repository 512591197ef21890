Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Command

''' <summary>
''' Commande qui s'occupe de supprimer un code de classification dans le dictionnaire
''' </summary>
''' <remarks></remarks>
Public Class SupprimerCodeClassification
    Inherits AbstractCommand

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private m_ObjSession As Commun.DAL.DALSession
    Private mCodeID As Long

    ''' <summary>
    ''' Instancie la commande par le CodeClassificationid
    ''' </summary>
    ''' <param name="CodeID">Identifiant du code de classification à supprimer</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal CodeID As Long, ByVal objSession As Commun.DAL.DALSession)
        m_ObjSession = objSession
        mCodeID = CodeID
    End Sub

    ''' <summary>
    ''' Instancie la commande par le CodeClassification objet
    ''' </summary>
    ''' <param name="CodeClassification">Instance de code de classification du CodeClassification à supprimer</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal CodeClassification As CodeClassification, ByVal objSession As Commun.DAL.DALSession)
        m_ObjSession = objSession
        ' Only the ID is kept, so the object passed in is not used after construction.
        mCodeID = CodeClassification.ID
    End Sub

    ''' <summary>
    ''' Supprime un code de classification dans le dictionnaire
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        Dim tr As Boolean
        ' Only when no transaction has started does this command open one and end it.
        If m_ObjSession.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then 'Not Started
            tr = True
            m_ObjSession.BeginTransaction()
        End If

        ' The DAL is taken from the same session, so the delete runs inside that session's
        ' transaction.
        Dim objDal As GED.DAL.ICodeClassificationDAL = CType(DALFactory.GetDAL(m_ObjSession, "CodeClassification"), GED.DAL.ICodeClassificationDAL)

        Try
            objDal.DeleteCodeClassification(mCodeID)
            If tr Then
                m_ObjSession.CommitTransaction()
            End If
        Catch ex As Exception
            If tr Then
                m_ObjSession.RollbackTransaction()
            End If
            m_logger.Error("Erreur lors de la destruction du code de classification", ex)
            Throw
        End Try
    End Sub

End Class

End Namespace
