Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.ServiceIndexationDocumentaire
Imports System.Configuration
Imports System

Namespace Command

    ''' <summary>
    ''' Cette commande est utilisée pour envoyer un message de requête de création d'index de recherche
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendConventionCreationMessageCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal conventionID As Long, ByVal objSession As DALSession)
            mConventionID = conventionID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            Try
                ' Only the exact value "FALSE" skips the request. A missing key compares as not
                ' equal, so it keeps indexing on, and so does "false" under the default binary
                ' string comparison.
                If ConfigurationManager.AppSettings("Indexation") = "FALSE" Then
                    Exit Sub
                End If

                Dim message As IndexationServiceMessage

                'Créer le message d'envoi
                message = New IndexationServiceMessage(0, IndexationServiceMessage.IndexationTasks.CreateConvention, mConventionID)

                'Envoyer le message
                CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages).AddMessage(message)

            Catch ex As Exception
                ' The message text appears both in the log and in the CommandException, which
                ' keeps the original as InnerException.
                m_logger.Error("L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'SendConventionCreationMessage': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'SendConventionCreationMessage': " & ex.Message, ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Cette commande est utilisée pour envoyer un message de requête de suppression de l'index de SolR correspondant à une convention
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendConventionDeletionMessageCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal conventionID As Long, ByVal objSession As DALSession)
            mConventionID = conventionID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            ' Unlike creation and document addition, this request does not check the Indexation
            ' setting, so deletions are queued even when indexing is off.
            Try
                Dim message As IndexationServiceMessage

                'Créer le message d'envoi
                message = New IndexationServiceMessage(0, IndexationServiceMessage.IndexationTasks.DeleteConvention, mConventionID)

                'Envoyer le message
                CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages).AddMessage(message)

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'SendConventionDeletionMessage': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'SendConventionDeletionMessage': " & ex.Message, ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Cette commande est utilisée pour envoyer un message d'ajout d'un document à SolR
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendIndexingRequestCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long
        Private mObjectID As Long

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal objectID As Long, ByVal conventionID As Long, ByVal objSession As DALSession)
            mObjectID = objectID
            mConventionID = conventionID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            Try
                ' Same switch as the creation command: only the exact string "FALSE" suppresses
                ' the request.
                If ConfigurationManager.AppSettings("Indexation") = "FALSE" Then
                    Exit Sub
                End If

                Dim message As IndexationServiceMessage

                'Créer le message d'envoi
                message = New IndexationServiceMessage(mObjectID, IndexationServiceMessage.IndexationTasks.AddDocument, mConventionID)

                'Envoyer le message
                CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages).AddMessage(message)

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'SendIndexingRequestMessage': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'SendIndexingRequestMessage': " & ex.Message, ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Cette commande est utilisée pour envoyer un message de suppression d'un document dans SolR
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendObjectRemovalCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long
        Private mObjectID As Long

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal objectID As Long, ByVal conventionID As Long, ByVal objSession As DALSession)
            mObjectID = objectID
            mConventionID = conventionID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            ' No Indexation check here: removal requests are queued whatever the setting.
            Try
                Dim message As IndexationServiceMessage

                'Créer le message d'envoi
                message = New IndexationServiceMessage(mObjectID, IndexationServiceMessage.IndexationTasks.RemoveDocument, mConventionID)

                'Envoyer le message
                CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages).AddMessage(message)

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'SendDocumentRemovalCommand': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " & _
                "l'exécution de la commande 'SendDocumentRemovalCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Cette commande est utilisée pour effacer tous les messages pour l'indexation de la convention qui se trouvent dans la table IndexationServiceMessages
    ''' et pour envoyer un message de reconstruction complète de l'index de recherche
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendFullIndexRebuildCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal conventionID As Long, ByVal objSession As DALSession)
            mConventionID = conventionID
            mObjSession = objSession
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            Try
                Dim message As IndexationServiceMessage
                Dim dal As IIndexationServiceMessages

                ' The same DAL instance is used for both the deletion and the insertion below.
                dal = CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages)

                'Efface tous les anciens messages pour la convention
                dal.DeleteAllMessages(mConventionID)

                'Créer le message de reconstruction complète de l'index
                message = New IndexationServiceMessage(0, IndexationServiceMessage.IndexationTasks.BuildFullIndexFromDatasource, mConventionID)

                'Envoyer le message
                dal.AddMessage(message)

            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " & _
                                "l'exécution de la commande 'SendFullIndexRebuildCommand': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " & _
                    "l'exécution de la commande 'SendFullIndexRebuildCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Cette commande est utilisée pour envoyer un message de reconstruction de l'index de recherche avec critères
    ''' pour chacun des documents sélectionnés.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SendBuildIndexWithCriteriaCommand
        Inherits AbstractCommand

        Private mObjSession As DALSession
        Private mConventionID As Long
        Private mObjTypeString As String
        Private mCreationDateFrom As DateTime
        Private mCreationDateTo As DateTime
        Private mModifiedDateFrom As DateTime
        Private mModifiedDateTo As DateTime
        Private mCreatedBy As String
        Private mModifiedBy As String
        Private mClassificationCodeFrom As String
        Private mClassificationCodeTo As String
        Private mUnitAdm As Long
        Private mdocList As List(Of Long)

        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Constructeur de la commande
        ''' </summary>
        ''' <remarks></remarks>
        Sub New(ByVal conventionID As Long,
        ByVal objSession As DALSession,
        ByVal objTypeString As String,
        ByVal creationDateFrom As DateTime,
        ByVal creationDateTo As DateTime,
        ByVal modifiedDateFrom As DateTime,
        ByVal modifiedDateTo As DateTime,
        ByVal createdBy As String,
        ByVal modifiedBy As String,
        ByVal classificationCodeFrom As String,
        ByVal classificationCodeTo As String,
        ByVal unitAdm As Long,
        ByVal docList As List(Of Long))
            mConventionID = conventionID
            mObjSession = objSession
            ' Trim is called on every string argument, so passing Nothing for an unused criterion
            ' throws NullReferenceException here; callers must pass empty strings instead.
            mObjTypeString = objTypeString.Trim()
            mCreationDateFrom = creationDateFrom
            mCreationDateTo = creationDateTo
            mModifiedDateFrom = modifiedDateFrom
            mModifiedDateTo = modifiedDateTo
            mCreatedBy = createdBy.Trim()
            mModifiedBy = modifiedBy.Trim()
            mClassificationCodeFrom = classificationCodeFrom.Trim()
            mClassificationCodeTo = classificationCodeTo.Trim()
            mUnitAdm = unitAdm
            ' The list is kept by reference. Nothing means the documents are selected from the
            ' criteria when the command executes.
            mdocList = docList
        End Sub

        ''' <summary>
        ''' Exécute la commande
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Executer()
            Try
                Dim dal As IIndexationServiceMessages

                dal = CType(GEDEntite.DALFactory.GetDAL(mObjSession, "IndexationServiceMessages"), IIndexationServiceMessages)

                ' When a list was supplied, all the criteria fields are ignored.
                If (mdocList Is Nothing) Then
                    ' The fetched list is stored in the field, so a second call to Executer reuses
                    ' it instead of querying again.
                    mdocList = ObjetSysteme.FetchIndexableObjectsFromConvention(mConventionID, mObjSession, mObjTypeString, mCreationDateFrom, mCreationDateTo, mModifiedDateFrom, mModifiedDateTo, mCreatedBy, mModifiedBy, mClassificationCodeFrom, mClassificationCodeTo, mUnitAdm)
                End If

                ' Only Nothing is rejected. An empty list passes and queues no messages.
                If (mdocList Is Nothing) Then Throw New RecordInexistantException("Record Inexistant Exception")


                ' The Indexation setting is not checked here. Messages are added one at a time, so
                ' those before a failing AddMessage have already been handed to the DAL.
                For Each objectID As Long In mdocList

                    Dim message As IndexationServiceMessage

                    'Créer le message d'envoi
                    message = New IndexationServiceMessage(objectID, IndexationServiceMessage.IndexationTasks.BuildIndexWithCriteria, mConventionID)

                    'Envoyer le message
                    dal.AddMessage(message)

                Next

            Catch ex As RecordInexistantException
                Throw
            Catch ex As Exception
                m_logger.Error("L'erreur suivante s'est produite à " &
                                "l'exécution de la commande 'SendBuildIndexWithCriteriasCommand': " & ex.Message, ex)
                Throw New CommandException("L'erreur suivante s'est produite à " &
                    "l'exécution de la commande 'SendBuildIndexWithCriteriasCommand': " & ex.Message, ex)
            End Try

        End Sub

    End Class
End Namespace
