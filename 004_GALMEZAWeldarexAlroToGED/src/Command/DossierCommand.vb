' Commands that create, update, move and duplicate folders (Dossier). AjouterDossierCommand and
' ModifierDossierCommand save the folder first. They then write its metadata, uniqueness-group
' instance and taxonomy instance, all keyed on the folder's ID. Both use the same
' session-transaction rule: commit or roll back only a transaction they opened themselves. On
' creation, the parent folder's permissive security entries can also be copied onto the new
' folder. The move and duplicate commands load the folder, delegate to Dossier.Deplacer or
' Dossier.Dupliquer, pass known domain exceptions through, and log and wrap everything else.
Imports System.Configuration
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.AbstractBO
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Compression
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.File
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Workflow


Namespace Command
    ''' <summary>
    ''' Nothing is written at construction. The folder and its optional metadata, uniqueness and
    ''' taxonomy instances are only stored until Executer persists them.
    ''' </summary>
    Public Class AjouterDossierCommand
        Inherits AbstractCommand

#Region "attributs privés"
        Private mObjSession As DALSession
        Private mObjDossier As Dossier
        Private mObjInstanceMetadonneeList As InstanceMetadonneeList
        Private mUser As String
        Dim mObjInstanceGrpUniciteMetadonnee As InstanceGrpUniciteMetadonnee
        Dim mObjInstanceTaxonomy As InstanceTaxonomy
        ''' <summary>
        ''' Shared by every instance of the command.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "constructeurs"
        Public Sub New(ByVal objDossier As Dossier, ByVal user As String, ByVal objInstanceMetadonneeList As InstanceMetadonneeList, ByVal objInstanceGrpUniciteMetadonnee As InstanceGrpUniciteMetadonnee, ByVal objInstanceTaxonomy As InstanceTaxonomy, ByVal objSession As DALSession)
            mObjDossier = objDossier
            mUser = user
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
            mObjSession = objSession
            mObjInstanceGrpUniciteMetadonnee = objInstanceGrpUniciteMetadonnee
            mObjInstanceTaxonomy = objInstanceTaxonomy
        End Sub
#End Region

#Region "Methodes"
        ''' <summary>
        ''' Opens its own transaction only when the session has none pending, that is, when the
        ''' state is NoTransaction. Otherwise every step joins the caller's transaction, and the caller
        ''' decides whether to commit or roll back.
        ''' </summary>
        Public Overrides Sub Executer()
            ' Starts False, so the catch blocks never roll back a transaction that belongs to the
            ' caller.
            Dim localTransactionStarted As Boolean
            Try
                If (mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                    localTransactionStarted = True
                    mObjSession.BeginTransaction()
                End If
                ' The folder is saved before anything else. The later steps read mObjDossier.ID
                ' and IdCreatedEvent after this call.
                mObjDossier.Save(mObjSession)
                If (mObjInstanceMetadonneeList IsNot Nothing) Then
                    ' History is kept when the setting is missing or empty (both equal
                    ' vbNullString in Visual Basic) or equals "TRUE". Any other value skips the
                    ' history step but still saves the metadata.
                    If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = vbNullString OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
                        ' Creation history is written before the metadata set itself is saved.
                        mObjInstanceMetadonneeList.ConserverHistoriqueMetaDonneeCreation(mObjSession, mObjDossier.IdCreatedEvent)
                    End If
                    mObjInstanceMetadonneeList.SaveListAsMetadataSet(mObjSession, mObjDossier.ID, mObjDossier.IdCreatedEvent)
                End If
                If Not mObjInstanceGrpUniciteMetadonnee Is Nothing Then
                    ' ID is forced to 0 for a new folder, so no ID carried in by the given
                    ' instance is reused. ModifierDossierCommand uses 0 the same way when no
                    ' stored instance exists.
                    mObjInstanceGrpUniciteMetadonnee.ID = 0
                    mObjInstanceGrpUniciteMetadonnee.IdProprietaire = mObjDossier.ID
                    mObjInstanceGrpUniciteMetadonnee.Save(mObjSession)
                End If
                If Not mObjInstanceTaxonomy Is Nothing Then
                    mObjInstanceTaxonomy.ID = 0
                    mObjInstanceTaxonomy.IdProprietaire = mObjDossier.ID
                    mObjInstanceTaxonomy.Save(mObjSession)
                End If

                ' The convention comes from the folder's IdConvention, and its parameters decide
                ' whether parent security is inherited.
                Dim objConvention As Convention = Convention.GetConvention(mObjDossier.IdConvention, mObjSession)
                If objConvention.Params.PropagatePermissiveSecurity = True Then
                    ' Only folders of type Dossier or DossierGID inherit parent security; other
                    ' types skip this block.
                    If mObjDossier.Type = GEDObjetTypes.Dossier OrElse mObjDossier.Type = GEDObjetTypes.DossierGID Then
                        Dim lstPermissiveSecurity As PermissiveSecurityList = PermissiveSecurity.GetAllPermissiveSecurity(mObjSession, mObjDossier.IDParent, True)
                        If (lstPermissiveSecurity.Count > 0) Then
                            For Each objPermissiveSecurity As PermissiveSecurity In lstPermissiveSecurity
                                ' Each parent entry is copied field by field onto a new object
                                ' whose ObjectId is the new folder. Example: a parent with three
                                ' entries yields three new saved entries; fields not listed here
                                ' are not copied.
                                Dim objToAddPermissiveSecurity As New PermissiveSecurity()
                                objToAddPermissiveSecurity.ObjectId = mObjDossier.ID
                                objToAddPermissiveSecurity.Identite = objPermissiveSecurity.Identite
                                objToAddPermissiveSecurity.TypeIdentite = objPermissiveSecurity.TypeIdentite
                                objToAddPermissiveSecurity.IsGrantRead = objPermissiveSecurity.IsGrantRead
                                objToAddPermissiveSecurity.IsGrantWrite = objPermissiveSecurity.IsGrantWrite
                                objToAddPermissiveSecurity.IsGrantDelete = objPermissiveSecurity.IsGrantDelete
                                objToAddPermissiveSecurity.IdUser = objPermissiveSecurity.IdUser
                                objToAddPermissiveSecurity.IdGroup = objPermissiveSecurity.IdGroup
                                objToAddPermissiveSecurity.Save(mObjSession)
                            Next
                        End If
                    End If
                End If
                ' A caller-owned transaction is left open, so this command's writes become final
                ' only when the caller commits.
                If localTransactionStarted Then
                    mObjSession.CommitTransaction()
                End If

            Catch ex As DossierGIDUnitAdmException
                ' Rollback happens only if this command began the transaction and the session
                ' still reports InTransaction. In a caller's transaction, the rethrown exception
                ' leaves the decision to the caller.
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error(ex.Message, ex)
                ' The exception is logged with its own message and then rethrown unchanged.
                Throw
            Catch ex As ErreurValidationMetadonneeException
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error(ex.Message, ex)
                Throw
            Catch ex As Exception
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterDossier'", ex)
                ' Any other failure is logged and wrapped, with the original exception kept as
                ' InnerException.
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterDossier': " & ex.Message, ex)
            End Try
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Uses the same ordering and transaction rule as AjouterDossierCommand. Instead of always
    ''' inserting, it reconciles the uniqueness and taxonomy instances with what is already stored
    ''' for the folder.
    ''' </summary>
    Public Class ModifierDossierCommand
        Inherits AbstractCommand

#Region "attributs privés"
        Private mObjSession As DALSession
        Private mObjDossier As Dossier
        Private mUser As String
        Private mObjInstanceMetadonneeList As InstanceMetadonneeList
        Dim mObjInstanceGrpUniciteMetadonnee As InstanceGrpUniciteMetadonnee
        Dim mObjInstanceTaxonomy As InstanceTaxonomy
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#End Region

#Region "constructeurs"
        Public Sub New(ByVal objDossier As Dossier, ByVal user As String, ByVal objInstanceMetadonneeList As InstanceMetadonneeList, ByVal objInstanceGrpUniciteMetadonnee As InstanceGrpUniciteMetadonnee, ByVal objInstanceTaxonomy As InstanceTaxonomy, ByVal objSession As DALSession)
            mObjDossier = objDossier
            mUser = user
            mObjInstanceMetadonneeList = objInstanceMetadonneeList
            mObjSession = objSession
            mObjInstanceGrpUniciteMetadonnee = objInstanceGrpUniciteMetadonnee
            mObjInstanceTaxonomy = objInstanceTaxonomy
        End Sub
#End Region

#Region "méthodes"
        Public Overrides Sub Executer()
            Dim libFs As String = String.Empty
            Dim listHistoriqueAncienneValeurFs As New HistoryList
            Dim listHistoriqueApresModificationValeurFs As New HistoryList
            Dim localTransactionStarted As Boolean

            Try
                If (mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                    localTransactionStarted = True
                    mObjSession.BeginTransaction()
                End If
                ' Saved first so the metadata and instance steps below read the folder's ID after
                ' the update.
                mObjDossier.Save(mObjSession)
                If (mObjInstanceMetadonneeList IsNot Nothing) Then
                    If (ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = vbNullString OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE") Then
                        ' Validation of metadata changes runs only when detailed history is
                        ' enabled. With the setting at another value, the list is saved without
                        ' this call.
                        mObjInstanceMetadonneeList.ValiderModificationsMetadonnees(mObjSession, mObjDossier.ID, mObjDossier.IdCreatedEvent)
                    End If
                    mObjInstanceMetadonneeList.SaveListAsMetadataSet(mObjSession, mObjDossier.ID, mObjDossier.IdCreatedEvent)
                End If
                Dim storedInstanceGrpUnicite As InstanceGrpUniciteMetadonnee
                ' The stored instance is read first. If both exist, the given one takes the stored
                ' ID. If only the given one exists, it is saved with ID 0. If only the stored one
                ' exists, it is deleted. If neither exists, nothing happens.
                storedInstanceGrpUnicite = InstanceGrpUniciteMetadonnee.GetUnicityInstance(mObjDossier.ID, mObjSession)
                If Not mObjInstanceGrpUniciteMetadonnee Is Nothing Then
                    mObjInstanceGrpUniciteMetadonnee.IdProprietaire = mObjDossier.ID
                    If Not storedInstanceGrpUnicite Is Nothing Then
                        mObjInstanceGrpUniciteMetadonnee.ID = storedInstanceGrpUnicite.ID
                    Else
                        mObjInstanceGrpUniciteMetadonnee.ID = 0
                    End If
                    mObjInstanceGrpUniciteMetadonnee.Save(mObjSession)
                Else : If Not storedInstanceGrpUnicite Is Nothing Then
                        storedInstanceGrpUnicite.Delete(mObjSession)
                    End If
                End If
                Dim storedInstanceTaxonomy As InstanceTaxonomy
                ' Taxonomy follows the same four cases as the uniqueness group: reuse the stored
                ' ID, save with ID 0, delete the stored instance, or do nothing.
                storedInstanceTaxonomy = InstanceTaxonomy.GetTaxonomyInstance(mObjDossier.ID, mObjSession)
                If Not mObjInstanceTaxonomy Is Nothing Then
                    mObjInstanceTaxonomy.IdProprietaire = mObjDossier.ID
                    If Not storedInstanceTaxonomy Is Nothing Then
                        mObjInstanceTaxonomy.ID = storedInstanceTaxonomy.ID
                    Else
                        mObjInstanceTaxonomy.ID = 0
                    End If
                    mObjInstanceTaxonomy.Save(mObjSession)
                Else
                    If Not storedInstanceTaxonomy Is Nothing Then
                        storedInstanceTaxonomy.Delete(mObjSession)
                    End If
                End If

                If localTransactionStarted Then
                    mObjSession.CommitTransaction()
                End If
            Catch ex As DossierGIDUnitAdmException
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error(ex.Message, ex)
                ' Unlike AjouterDossierCommand, a new exception is built from the message only, so
                ' the caller receives no InnerException and no original stack trace.
                Throw New DossierGIDUnitAdmException(ex.Message)
            Catch ex As ErreurValidationMetadonneeException
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error(ex.Message, ex)
                Throw
            Catch ex As Exception
                If localTransactionStarted And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                    mObjSession.RollbackTransaction()
                End If
                m_logger.Error("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierDossier'", ex)
                Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'ModifierDossier': " & ex.Message, ex)
            End Try
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Moves a folder to DossierDestinationID. Before the move, it can pass drive information to
    ''' the folder through the two properties.
    ''' </summary>
    Public Class DéplacerDossierCommand
        Inherits ClipboardCommandBase

#Region "variables privés"
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

        ''' <summary>
        ''' Defaults to True, so a caller that never sets it gets the drive handling in Executer.
        ''' </summary>
        Private _AllowMoving365 As Boolean = True

        Public Property AllowMoving365 As Boolean
            Get
                Return _AllowMoving365
            End Get
            Set(value As Boolean)
                _AllowMoving365 = value
            End Set
        End Property
#End Region

#Region "propriétés"

        ''' <summary>
        ''' Empty by default. In that case the folder's own IdDrive is left unchanged.
        ''' </summary>
        Private _ParentMicrosoft365IDDrive As String = String.Empty

        Public Property ParentMicrosoft365IDDrive As String
            Get
                Return _ParentMicrosoft365IDDrive
            End Get
            Set(value As String)
                _ParentMicrosoft365IDDrive = value
            End Set
        End Property


#End Region

#Region "constructeurs"
        Public Sub New(ByVal dossierID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)
            MyBase.New(dossierID, dossierDestinationID, usager, ConserverClassification, objSession)

        End Sub
#End Region

#Region "méthodes publiques"

        Public Overrides Sub Executer()
            Try
                Dim objDossier As Dossier = CType(DALFactory.GetDAL(Session, "dossier"), IDossierDAL).GetDossier(ObjectID)

                ' When the flag is False, neither AllowMovingFolder nor IdDrive is touched, and
                ' the folder moves with the values it was loaded with.
                If AllowMoving365 Then
                    objDossier.AllowMovingFolder = AllowMoving365
                    'Le dossier parent chargé via le drag and drop ou le copier/coller doit être spécifié.
                    If Not String.IsNullOrEmpty(ParentMicrosoft365IDDrive) Then
                        objDossier.IdDrive = ParentMicrosoft365IDDrive
                    End If
                End If


                ' The move receives the destination, the user, the classification flag and the
                ' session from the base class.
                objDossier.Deplacer(DossierDestinationID, Usager, ConserverClassification, Session)

                'Si pour un dossier classe l'utilisateur connecté appartient à plusieurs unité administrative
                'qui possède chacune des accès sur le dossier physique 
                'elle souhaite spécifier à quelle unité administrative elle veut associer le dossier classé 
            Catch ex As DossierGIDUnitAdmException
                Throw
            Catch ex As RecordInexistantException
                Throw
            Catch ex As RegleConservationValidationException
                Throw
            Catch ex As UnitAdmInexistantException
                Throw
            Catch ex As ErreurValidationMetadonneeException
                Throw
            Catch ex As DynamicFormClipboardException
                Throw
            Catch ex As FactSheetException
                Throw
            Catch ex As Exception
                ' Only this generic case is logged. The domain exceptions above are rethrown
                ' without a log entry.
                m_logger.Error("L'erreur suivante s'est produite à l'exécution de la commande 'DéplacerDossierCommand'", ex)
                Throw New CommandException("'DéplacerDossierCommand': " & ex.Message, ex)
            End Try
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Duplicates a folder into DossierDestinationID. A flag passed through to Dossier.Dupliquer
    ''' says whether the folder's content is duplicated too.
    ''' </summary>
    Public Class DupliquerDossierCommand
        Inherits ClipboardCommandBase

#Region "variables privés"
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "propriétés"
        ''' <summary>
        ''' Stays True when the five-argument constructor is used. Only the overload with
        ''' duplicateContent can turn it off.
        ''' </summary>
        Private m_duplicateContent As Boolean = True
#End Region

#Region "constructeurs"
        Public Sub New(ByVal dossierID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)
            MyBase.New(dossierID, dossierDestinationID, usager, ConserverClassification, objSession)
        End Sub

        Public Sub New(ByVal dossierID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal duplicateContent As Boolean, ByVal objSession As DALSession)
            MyBase.New(dossierID, dossierDestinationID, usager, ConserverClassification, objSession)
            m_duplicateContent = duplicateContent
        End Sub
#End Region

#Region "méthodes publiques"
        Public Overrides Sub Executer()
            Try
                'La propriété objectID du dossier à dupliquer, ici, dossierID, est/a été assigné par une commande(monWorkItemParticipantCommand, par exemple)
                Dim objDossier As Dossier = CType(DALFactory.GetDAL(Session, "dossier"), IDossierDAL).GetDossier(ObjectID)

                ' The content flag is passed alongside the user, the classification flag and the
                ' session, all under the caller's session.
                objDossier.Dupliquer(DossierDestinationID, Usager, ConserverClassification, m_duplicateContent, Session)

            Catch ex As DossierGIDUnitAdmException
                Throw
            Catch ex As RecordInexistantException
                Throw
            Catch ex As RegleConservationValidationException
                Throw
            Catch ex As UnitAdmInexistantException
                Throw
            Catch ex As ErreurValidationMetadonneeException
                Throw
            Catch ex As FactSheetException
                Throw
            Catch ex As Exception
                ' Only unexpected exceptions are logged before being wrapped. The listed domain
                ' exceptions reach the caller as they were thrown.
                m_logger.Error("L'erreur suivante s'est produite à l'exécution de la commande 'DupliquerDossierCommand'", ex)
                Throw New CommandException("'DupliquerDossierCommand': " & ex.Message, ex)
            End Try
        End Sub
#End Region

    End Class

End Namespace
