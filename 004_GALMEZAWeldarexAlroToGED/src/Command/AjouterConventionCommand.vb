' Creates a new convention together with its root folder and its default parameter set, then asks
' for the convention's search index to be created. All of this runs in one transaction when the
' session has none open. The folder is saved first because the convention needs its DossierId. The
' folder is then stamped with the new convention id, which did not exist when the folder was
' saved. Default parameters come partly from fixed values and partly from configuration keys read
' through the same session. Any failure rolls back a transaction this command began and surfaces
' as a CommandException that wraps the original.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Namespace Command

''' <summary>
''' C'est la commande=BusinessServices qui s'occupe de l'insertion d'une nouvelle convention.
''' </summary>
''' <remarks></remarks>
Public Class AjouterConventionCommand
    Inherits AbstractCommand

    ''' <summary>
    ''' Used as both the title and the description of the root folder created for each new
    ''' convention.
    ''' </summary>
    Private Const STR_Root As String = "root"

    Private mObjSession As DALSession
    Private mCode As String
    Private mDescription As String
    Private mTitre As String
    Private mNbVersionMax As Integer
    Private mUser As String
    ''' <summary>
    ''' Set by Executer once the convention is saved and read through IdConvention; it is 0 before a
    ''' successful run.
    ''' </summary>
    Private mConventionId As Long
    Private mConserverHistConsultation As String
    Private mDelaiSuppr As Integer
    Private mTypeDelaiSuppr As Integer
    Private mMunicipalCouncil As String
    ''' <summary>
    ''' The first constructor never assigns the languages, so conventions built through it get
    ''' "Fr-CA" and an empty second language, which keeps ExtractContentForm off.
    ''' </summary>
    Private mCSP_Language_1 As String = "Fr-CA"
    Private mCSP_Language_2 As String = String.Empty
    Private mLogoConvention As String = String.Empty
    Private mManageDuplicate As String = "0"
    Private mAllowNoruleFolderAddin As String = "0"
    ''' <summary>
    ''' Permet de récupéré l'Id de la convention nouvellement créée
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property IdConvention() As Long
        Get
            Return mConventionId
        End Get
    End Property

    ''' <summary>
    ''' Instancie la commande=BusinessServices.
    ''' </summary>
    ''' <param name="code">Code de la convention.</param>
    ''' <param name="description">Description de la convention.</param>
    ''' <param name="titre">Titre de la convention.</param>
    '''<param name="nbVersionMax">nombre de versions de la convention.</param>
    ''' <param name="user">Utilisateur.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal code As String, ByVal description As String, ByVal titre As String, ByVal nbVersionMax As Integer, ByVal user As String, ByVal objSession As DALSession, ByVal conserverHistConsultation As String, ByVal delaiSuppr As Integer, ByVal typeDelaiSuppr As Integer, ByVal lsMunicipalCouncil As String, Optional ByVal logoConvention As String = "", Optional ByVal manageDuplicate As String = "0", Optional ByVal allownorulefolderaddin As String = "0")
        mCode = code
        mDescription = description
        mTitre = titre
        mNbVersionMax = nbVersionMax
        mObjSession = objSession
        mUser = user
        mConserverHistConsultation = conserverHistConsultation
        mDelaiSuppr = delaiSuppr
        mTypeDelaiSuppr = typeDelaiSuppr
        mMunicipalCouncil = lsMunicipalCouncil
        mLogoConvention = logoConvention
        mManageDuplicate = manageDuplicate
        mAllowNoruleFolderAddin = allownorulefolderaddin
    End Sub
    ''' <summary>
    ''' Instancie la commande=BusinessServices.
    ''' </summary>
    ''' <param name="code">Code de la convention.</param>
    ''' <param name="description">Description de la convention.</param>
    ''' <param name="titre">Titre de la convention.</param>
    '''<param name="nbVersionMax">nombre de versions max.</param>
    ''' <param name="user">Utilisateur.</param>
    ''' <param name="objSession"></param>
    ''' <param name="conserverHistConsultation"></param>
    ''' <param name="delaiSuppr"></param>
    ''' <param name="typeDelaiSuppr"></param>
    ''' <param name="lsMunicipalCouncil"></param>
    ''' <param name="CSP_Language_1">1er langue du CSP dans la convention</param>
    ''' <param name="CSP_Language_2">2e langue du CSP dans laconvention</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal code As String, ByVal description As String, ByVal titre As String, ByVal nbVersionMax As Integer, ByVal user As String, ByVal objSession As DALSession, ByVal conserverHistConsultation As String, ByVal delaiSuppr As Integer, ByVal typeDelaiSuppr As Integer, ByVal lsMunicipalCouncil As String, ByVal CSP_Language_1 As String, ByVal CSP_Language_2 As String, ByVal manageDuplicate As String, Optional ByVal allownorulefolderaddin As String = "0")
        ' This overload takes the languages from its arguments but does not assign the logo, so
        ' mLogoConvention keeps its empty initial value.
        mCode = code
        mDescription = description
        mTitre = titre
        mNbVersionMax = nbVersionMax
        mObjSession = objSession
        mUser = user
        mConserverHistConsultation = conserverHistConsultation
        mDelaiSuppr = delaiSuppr
        mTypeDelaiSuppr = typeDelaiSuppr
        mMunicipalCouncil = lsMunicipalCouncil
        mCSP_Language_1 = CSP_Language_1
        mCSP_Language_2 = CSP_Language_2
        mManageDuplicate = manageDuplicate
        mAllowNoruleFolderAddin = allownorulefolderaddin
    End Sub

    ''' <summary>
    ''' S'occupe de créer un nouveau dossier ayant l'objet root comme parent.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        ' True only when this command began the transaction; it then commits at the end and may
        ' roll back on error.
        Dim tr As Boolean
        Try

            'Gestion des transactions
            If mObjSession.TransactionState = DALSession.TransactionStates.NoTransaction Then 'Not Started
                tr = True
                mObjSession.BeginTransaction()
            End If

            'Créons l'objet racine du dossier.
            Dim objDossier As Dossier = New Dossier
            objDossier.description = STR_Root
            objDossier.Titre = STR_Root
            objDossier.NumeroIcone = "dossier"
            ' Saving the folder first yields the ID that the convention must reference as its
            ' DossierId.
            objDossier.Save(mObjSession)

            Dim objConvention As New Convention
            With objConvention
                .DossierId = objDossier.ID
                .Code = mCode
                .description = mDescription
                .Titre = mTitre
                .nbVersionMax = mNbVersionMax
                .ConserverHistConsultation = mConserverHistConsultation
                .DelaiSuppr = mDelaiSuppr
                .TypeDelaiSuppr = mTypeDelaiSuppr
                .LogoConvention = mLogoConvention
                .ManageDuplicate = mManageDuplicate
                .AllowNoRuleFolderAddin = mAllowNoruleFolderAddin
                .Save(mObjSession)
                mConventionId = .ID
            End With

            Dim objObjetDAL As IObjetDAL = DirectCast(DALFactory.GetDAL(mObjSession, "Objet"), IObjetDAL)
            ' The root folder was saved before the convention existed, so its convention id can
            ' only be filled in here, once mConventionId is known.
            objObjetDAL.UpdateIdConvention(mConventionId, objDossier.ID) 'On met à jour l'idConvention pour le dossier 'root'

            ' Ajouter les paramètres par défaut sur une nouvelle convention 
            Dim objParam As New Parametres()
            objParam.IdConvention = mConventionId
            objParam.IsClasValidCodeAvecPlan = True
            objParam.IsClasValidDureeAvecCalendrier = True
            objParam.CalCalDatElectASA = ParametresDateValidationTypes.DateDeModification
            objParam.CalCalDatElectSAI = ParametresDateValidationTypes.DateDeModification
            objParam.CalCalDatPhyASA = parametresdateValidationDossierPhysique.DateFermeture
            objParam.CalCalDatPhySAI = parametresdateValidationDossierPhysique.DateFermeture
            objParam.CalMoisDebutAnnneeFinanciere = 1

            ' Each global setting is looked up by group and key through the same session. Only the
            ' exact string "1" switches the matching flag on. Any other value leaves the flag as
            ' the new Parametres object already holds it.
            Dim strSynchroWithAD As String = Commun.Config.ObtenirValeurParGroupeCle("Active Directory", "Synchro", mObjSession)
            Dim strValidateUnitAdm As String = Commun.Config.ObtenirValeurParGroupeCle("Dossier GID", "Validate unit adm", mObjSession)
            Dim StrVerrouEdition As String = Commun.Config.ObtenirValeurParGroupeCle("Verrou", "Edition", mObjSession)
            Dim StrGenSecurOnWorkflow As String = Commun.Config.ObtenirValeurParGroupeCle("Workflow", "Security", mObjSession)
            Dim StrAffichageMiniatures As String = Commun.Config.ObtenirValeurParGroupeCle("Gestion", "Miniatures photos", mObjSession)
            Dim StrDateDocument As String = Commun.Config.ObtenirValeurParGroupeCle("Document", "DateReelle", mObjSession)

            If strSynchroWithAD = "1" Then
                objParam.IsSynchroWithAD = True
            End If

            If strValidateUnitAdm = "1" Then
                objParam.IsValidateGIDUnitAdm = True
            End If

            If StrVerrouEdition = "1" Then
                objParam.IsVerrouEdition = True
            End If

            If StrGenSecurOnWorkflow = "1" Then
                objParam.IsGenSecurOnWorkflow = True
            End If

            If StrAffichageMiniatures = "1" Then
                objParam.AffichageMiniatures = True
            End If

            If StrDateDocument = "1" Then
                objParam.IsUpdateDateDocument = True
            End If

            ' Unlike the configuration flags, the council flag is set explicitly both ways from
            ' the constructor argument: "1" gives True and anything else gives False.
            If mMunicipalCouncil = "1" Then
                objParam.MunicipalCouncil = True
            Else
                objParam.MunicipalCouncil = False
            End If

            objParam.CSP_Language_1 = mCSP_Language_1
            objParam.CSP_Language_2 = mCSP_Language_2
            ' Activation conditionnelle du bouton 'Extraire le contenu du formulaire' 
            ' lorsque les deux langues sont renseignées et différentes
            If Not String.IsNullOrEmpty(mCSP_Language_2) AndAlso Not String.IsNullOrEmpty(mCSP_Language_1) Then
                If mCSP_Language_1 <> mCSP_Language_2 Then
                    objParam.ExtractContentForm = True
                End If
            End If

            Dim objParamContexteDAL As New ParametresContexte(mObjSession)
            ' The parameter row is inserted under the new convention's id, which was stored in
            ' objParam.IdConvention above.
            objParamContexteDAL.InsererUnNouveauParametre(objParam)

            ' Demande la création de l'index de recherche de la nouvelle convention
            Dim objSendCreationMsgCommand As SendConventionCreationMessageCommand = New SendConventionCreationMessageCommand(objConvention.ID, mObjSession)
            ' This runs on the same session before the commit. If the request throws, the
            ' convention, its folder and its parameters are rolled back with it whenever this
            ' command owns the transaction.
            objSendCreationMsgCommand.Executer()

            If tr Then
                mObjSession.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rolls back only a transaction that this command started and that is still open, so a
            ' caller's transaction is left for the caller to handle.
            If tr = True And mObjSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                mObjSession.RollbackTransaction()
            End If
            ' Wraps any error in a CommandException whose message carries the original text,
            ' keeping the original as the inner exception.
            Throw New CommandException("L'erreur suivante s'est produite à l'exécution de la commande 'AjouterDossier': " & ex.Message, ex)
        End Try
    End Sub
End Class

End Namespace
