Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command
''' <summary>
''' Business operations that move a container or physical folder between states. Each change is
''' followed by a modification-date touch, an event log entry and an indexing request.
''' </summary>
Public Class DeclassementContenant

    Private m_ObjSession As DALSession
    Private m_iDeclassementContenant As IDeclassementContenantDAL

    ''' <summary>
    ''' Default constructor opens its own session from the factory. Callers that already hold a
    ''' session should use init so the work joins their session.
    ''' </summary>
    Public Sub New()
        'Service c# crée les objets
        m_ObjSession = Nothing
        Dim objDALFactory As DALFactory = DALFactory.GetInstance()
        Dim objSession As DALSession = objDALFactory.OpenSession()
        Dim iDeclassementContenant As IDeclassementContenantDAL = DirectCast(objDALFactory.GetDAL(objSession, "declassementContenant"), IDeclassementContenantDAL)
        init(objSession, iDeclassementContenant)
    End Sub

    ''' <summary>
    ''' Injects the session and DAL used by every later call.
    ''' </summary>
    Public Sub init(ByVal oDalSession As DALSession, ByVal iDeclassement As IDeclassementContenantDAL)
        m_ObjSession = oDalSession
        m_iDeclassementContenant = iDeclassement
    End Sub

    ''' <summary>
    ''' The container is reloaded by id, so whatever the caller passed in ContModif is replaced and
    ''' the saved object comes back. AddYears keeps the day, except that 29 February becomes 28
    ''' February in a non-leap year.
    ''' </summary>
    Public Sub Prolonger1anDateDisposition(ByVal id As Long, ByRef ContModif As Contenant)
        'Service c# crée les objets
        'On modifie la date de disposition
        'On met à jour en base
        'Chercher le contenant et le modifier
        'On boucle sur la récupération des documents pour modifier la date de réévaluation

        Dim ConContext As New ContenantContexte()
        'Observation : pourquoi chercher si déja fait ???
        ContModif = ConContext.ObtenirUnContenant(id, True)
        ContModif.DispositionPrevu = ContModif.DispositionPrevu.AddYears(1)
        ContModif.Save(m_ObjSession)
    End Sub

    ''' <summary>
    ''' Acts only on a container that is currently SEMI_ACTIF. Any other state leaves it untouched
    ''' and raises no error.
    ''' </summary>
    Public Sub Declasser(ByVal idContenant As Long)
        'Service C# Crée les objects
        Dim ConModif As New Contenant()
        Dim ConContext As New ContenantContexte()
        ConModif = ConContext.obtenirUnContenant(idContenant, True)
        If ConModif.EtatCourant = Contenant.ETAT.SEMI_ACTIF Then
            m_iDeclassementContenant.MAJEtatContenant(idContenant, 0, True)

            'Mise à jour de la date de modification sur le contenant
            Dim objObjet As GEDObjet = ObjetSysteme.GetObjetSimple(idContenant, m_ObjSession)
            Dim iObjet As IObjetDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(m_ObjSession, "Objet"), IObjetDAL)
            iObjet.UpdateObjet(objObjet, True)


            'Le declassement du contenant doit être journalisé
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.DateReelleModif, ConModif.ID, GEDEntiteTypes.GEDObjet, ConModif.Titre, m_ObjSession)
            'Mise a jour de l'index de recherche
            Dim req As SendIndexingRequestCommand = New SendIndexingRequestCommand(ConModif.ID, ConModif.IdConvention, m_ObjSession)
            ' The indexing request goes last, after the state, modification date and log entry are
            ' written.
            req.Executer()
        End If

    End Sub

    ''' <summary>
    ''' No current-state check here, unlike the container methods. The state is written through the
    ''' calendar table for the physical folder, and the event type is Declasser, not
    ''' DateReelleModif.
    ''' </summary>
    Public Sub DeclasserAInactif(ByVal idDossierPhysique As Long, ByVal etat As EtatsCalendrier)
        Dim iCalendrier As ICalendrierDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(m_ObjSession, "Calendrier"), ICalendrierDAL)
        iCalendrier.MAJEtatDossierPhysiqueDansTableCalendrier(idDossierPhysique, etat)

        'Mise à jour de la date de modification sur le d.p.
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjetSimple(idDossierPhysique, m_ObjSession)
        Dim iObjet As IObjetDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(m_ObjSession, "Objet"), IObjetDAL)
        iObjet.UpdateObjet(objObjet, True)

        'Le declassement du dossier physique doit être journalisé
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Declasser, objObjet.ID(), GEDEntiteTypes.GEDObjet, objObjet.Titre, m_ObjSession)
        'Mise a jour de l'index de recherche
        Dim req As SendIndexingRequestCommand = New SendIndexingRequestCommand(objObjet.ID, objObjet.IdConvention, m_ObjSession)
        req.Executer()
    End Sub

    ''' <summary>
    ''' Same guard and sequence as Declasser, writing state 3 instead of 0.
    ''' </summary>
    Public Sub MettreEtatDetruit(ByVal idContenant As Long)
        ''Service C# Crée les objects
        Dim ConModif As New Contenant()
        Dim ConContext As New ContenantContexte()
        ConModif = ConContext.obtenirUnContenant(idContenant, True)
        If ConModif.EtatCourant = Contenant.ETAT.SEMI_ACTIF Then
            m_iDeclassementContenant.MAJEtatContenant(idContenant, 3, True)

            'Mise à jour de la date de modification sur le contenant
            Dim objObjet As GEDObjet = ObjetSysteme.GetObjetSimple(idContenant, m_ObjSession)
            Dim iObjet As IObjetDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(m_ObjSession, "Objet"), IObjetDAL)
            iObjet.UpdateObjet(objObjet, True)


            'Le declassement du contenant doit être journalisé
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.DateReelleModif, ConModif.ID, GEDEntiteTypes.GEDObjet, ConModif.Titre, m_ObjSession)
            Dim req As SendIndexingRequestCommand = New SendIndexingRequestCommand(ConModif.ID, ConModif.IdConvention, m_ObjSession)
            req.Executer()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no container is found. The dissociation runs in a session opened here, not
    ''' in m_ObjSession.
    ''' </summary>
    Public Sub EnleverLocalisation(ByVal idcontenant As Long)
        'Service C# Crée les objects
        Dim LConModif As New Contenant()
        Dim LConContext As New ContenantContexte()
        LConModif = LConContext.ObtenirUnContenant(idcontenant, True)
        If Not LConModif Is Nothing Then
            Dim oDalFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance
            Dim oSession As Commun.DAL.DALSession = oDalFactory.OpenSession
            Dim iContenant As DAL.IContenantDAL = DirectCast(oDalFactory.GetDAL(oSession, "Contenant"), DAL.IContenantDAL)
            iContenant.DesassocierLocalisationDuContenant(idcontenant)
        End If

    End Sub

    ''' <summary>
    ''' Thin pass-throughs to the DAL with the criteria or id list unchanged.
    ''' </summary>
    Public Function ObtenirContenantListselonRequete(ByVal mesConditions As DeclassementContenantRecherche) As SortableBindingList(Of Contenant)
        Return m_iDeclassementContenant.ObtenirContenantListselonRequete(mesConditions)
    End Function

    Public Function ObtenirIdContenantADeclasser(ByVal alIdContenant As ArrayList, ByVal idConvention As Long) As SortableBindingList(Of Contenant)
        Return m_iDeclassementContenant.ObtenirIdContenantADeclasser(alIdContenant, idConvention)
    End Function

    Public Function ObtenirIdContenantADetruire(ByVal alIdContenant As ArrayList, ByVal idConvention As Long) As SortableBindingList(Of Contenant)
        Return m_iDeclassementContenant.ObtenirIdContenantADetruire(alIdContenant, idConvention)
    End Function

    ''' <summary>
    ''' Unlike Declasser, writes any state without checking the current one.
    ''' </summary>
    Public Sub MAJEtatContenant(ByVal idContenant As Long, ByVal Etat As Long, ByVal DateReelleModif As Boolean)
        'Service c# crée les objets
        Dim ConModif As New Contenant()
        Dim ConContext As New ContenantContexte()

        m_iDeclassementContenant.MAJEtatContenant(idContenant, Etat, DateReelleModif)

        'Mise à jour de la date de modification sur le contenant
        Dim objObjet As GEDObjet = ObjetSysteme.GetObjetSimple(idContenant, m_ObjSession)
        Dim iObjet As IObjetDAL = DirectCast(Commun.GEDEntite.DALFactory.GetDAL(m_ObjSession, "Objet"), IObjetDAL)
        iObjet.UpdateObjet(objObjet, True)

        'Le declassement du contenant doit être journalisé
        GestionnaireEvenements.LoguerEvenement(TypeEvenement.DateReelleModif, idContenant, GEDEntiteTypes.GEDObjet, ConModif.Titre, m_ObjSession)
        ' Reloaded after the update to get the convention the indexing request needs.
        ConModif = ConContext.ObtenirUnContenant(idContenant, True)
        Dim req As SendIndexingRequestCommand = New SendIndexingRequestCommand(ConModif.ID, ConModif.IdConvention, m_ObjSession)
        req.Executer()
    End Sub
End Class
