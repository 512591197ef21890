' Holds clipboard entries for copy or cut operations, and manages shortcut objects that point to
' another GED object. PressePapier keeps ItemPressePapier entries with a paste mode. Raccourci
' reads and writes its data through an IRaccourciDAL taken from GEDEntite.DALFactory under the key
' "raccourci". Save inserts or updates the row, creates a standard ACL on insert, then, unless
' logging is switched off, requests indexing, logs an event and stamps pending History records
' with that event's id. Deplacer switches that logging off around its own Save so it can log a
' Deplacer event instead. RaccourcisList is a bindable list with lookup by ID.
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Clipboard contents: an ordered set of items plus the paste mode that applies to all of them.
''' </summary>
Public Class PressePapier

    Public Enum ModesCollage
        Copier 'Pour garder le style Copier/Couper actuel 
        Couper
    End Enum

    ''' <summary>
    ''' Untyped list, but Add is the only way in and only takes ItemPressePapier, so the cast in
    ''' Item always matches.
    ''' </summary>
    Private mItems As ArrayList = New ArrayList
    Private mModeCollage As ModesCollage
    ''' <summary>
    ''' An index outside 0 to Count - 1 makes the ArrayList throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ItemPressePapier
        Get
            Return CType(mItems(index), ItemPressePapier)
        End Get
    End Property
    ''' <summary>
    ''' Returns the position of the new item, which equals Count before the call, for example 0 for
    ''' the first item.
    ''' </summary>
    Public Function Add(ByVal value As ItemPressePapier) As Integer
        Return mItems.Add(value)
    End Function
    ''' <summary>
    ''' Empties the items only; ModeCollage keeps its last value.
    ''' </summary>
    Public Sub Clear()
        mItems.Clear()
    End Sub
    Public Property ModeCollage As ModesCollage
        Get
            Return mModeCollage
        End Get
        Set(ByVal Value As ModesCollage)
            mModeCollage = Value
        End Set
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return mItems.Count
        End Get
    End Property

End Class
''' <summary>
''' Data carried for each clipboard entry: the object's identity, its convention, type, title and
''' icon number.
''' </summary>
Public Class ItemPressePapier

    Public Property ID As Long
    Public Property IdConvention As Long
    'aucun possibilités de coller dans un poste et un poste ne peut jamais être copié ou couper
    Public Property Type As GEDObjetTypes
    Public Property Titre As String
    Public Property NumeroIcone As String
End Class
''' <summary>
''' Contient toutes les informations sur un objet raccourci
''' </summary>
Public Class Raccourci
    Inherits GEDObjet

    ''' <summary>
    ''' Zero until a target is assigned.
    ''' </summary>
    Private m_cibleId As Long = 0
    Private m_cibleType As GEDObjetTypes
    ''' <summary>
    ''' True by default; Deplacer sets it to False only for the duration of its own Save call.
    ''' </summary>
    Private m_logEvenement As Boolean = True
    Private m_titreRacc As String
    Private m_descriptionRacc As String
    Private m_racc As String
    Private m_path As String
    ''' <summary>
    ''' Filled by Save before the write, then saved after the event is logged so each History can
    ''' carry that event's id.
    ''' </summary>
    Private m_historiqueModifications As HistoryList = Nothing
    Private m_historiqueCreation As HistoryList = Nothing

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Public Sub New()
        MyBase.New()
        ' Every new instance is typed as a shortcut before any property is set.
        Type = GEDObjetTypes.Raccourci
    End Sub

    ''' <summary>
    ''' target object identifier
    ''' </summary>
    Public Property CibleId() As Long
        Get
            Return m_cibleId
        End Get
        Set(ByVal Value As Long)
            ' Only a real change marks the object dirty; assigning the same value leaves the dirty
            ' state as it was.
            If Not Value = m_cibleId Then
                m_cibleId = Value
                MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' target object type
    ''' </summary>
    Public Property CibleType() As GEDObjetTypes
        Get
            Return m_cibleType
        End Get
        Set(ByVal Value As GEDObjetTypes)
            ' Unlike CibleId, this setter and the ones below do not call MarkDirty.
            m_cibleType = Value
        End Set
    End Property

    ''' <summary>
    ''' Le nom de la targer d'affichage dans les arbres
    ''' </summary>
    Public Property TitreRacc() As String
        Get
            Return m_titreRacc
        End Get
        Set(ByVal Value As String)
            m_titreRacc = Value
        End Set
    End Property

    ''' <summary>
    ''' La description de l'objet
    ''' </summary>
    Public Property descriptionRacc() As String
        Get
            Return m_descriptionRacc
        End Get
        Set(ByVal Value As String)
            m_descriptionRacc = Value
        End Set
    End Property
    Public Property Racc() As String
        Get
            Return m_racc
        End Get
        Set(ByVal Value As String)
            m_racc = Value
        End Set
    End Property
    Public Property Path() As String
        Get
            Return m_path
        End Get
        Set(ByVal Value As String)
            m_path = Value
        End Set
    End Property

    ''' <summary>
    ''' Sauvegarde l'objet
    ''' </summary>
    Public Overrides Sub Save(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim TypeEv As TypeEvenement, objEvenement As Evenement
        Try
            ' Starts as Ajouter and becomes Modifier only once the update call has returned.
            TypeEv = TypeEvenement.Ajouter
            Dim myDAL As IRaccourciDAL = CreateDalRaccourci(session)
            ' A positive ID means the row already exists; zero or a negative ID takes the insert
            ' path.
            If ID > 0 Then
                'dans consTante on stocke l'information dans la cle de config ConserverHistoriqueDetaille , et par default , cette clé est vide.
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' Computed before UpdateRaccourci writes the new values.
                    m_historiqueModifications = ValiderModificationsObjet(Me)
                End If

                myDAL.UpdateRaccourci(Me)
                TypeEv = TypeEvenement.Modifier
            Else
                If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                    ' An absent or empty key, or the value TRUE, enables history; any other value,
                    ' such as FALSE, skips it.
                    m_historiqueCreation = ConserverHistoriqueCreation(Me)
                End If

                myDAL.InsertRaccourci(Me)

                ' Only new shortcuts get a standard ACL, built from the parent object fetched by
                ' IDParent.
                DACLManager.GetInstance().CreerACLStandard(session, Me, ObjetSysteme.GetObjetSimple(Me.IDParent, session))
            End If

            If m_logEvenement Then
                ' Indexing, event logging and history linking all happen only while m_logEvenement
                ' is True.
                Call New Command.SendIndexingRequestCommand(ID, IdConvention, session).Executer()
                objEvenement = GestionnaireEvenements.LoguerEvenement(TypeEv, ID, GEDEntiteTypes.Document, Titre, session)
                ' The new event id is kept on the object and copied into every pending History
                ' below.
                IdCreatedEvent = objEvenement.IdEvenement

                ' The history list chosen matches the path taken above: modifications for an
                ' update, creation for an insert.
                If TypeEv = TypeEvenement.Modifier Then
                    If m_historiqueModifications IsNot Nothing AndAlso m_historiqueModifications.Count > 0 Then
                        For Each hist As History In m_historiqueModifications
                            hist.IdEvenement = IdCreatedEvent
                            hist.Save(session)
                        Next
                    End If
                Else
                    If m_historiqueCreation IsNot Nothing AndAlso m_historiqueCreation.Count > 0 Then
                        For Each hist As History In m_historiqueCreation
                            hist.IdEvenement = IdCreatedEvent
                            hist.Save(session)
                        Next
                    End If
                End If
            End If
        Catch ex As DALException
            ' Only DALException is logged here; Throw with no argument rethrows it with its
            ' original stack trace.
            m_logger.[Error]("Error in sub save : shortcut ID=" + ID.ToString, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Supprimer l'objet
    ''' </summary>
    Public Overrides Sub Delete(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Try
            ' The row is deleted first, then the object is removed from the index, then a
            ' Supprimer event is logged.
            CreateDalRaccourci(session).DeleteRaccourci(Me)
            Call New Command.SendObjectRemovalCommand(ID, IdConvention, session).Executer()
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, ID, GEDEntiteTypes.Document, Titre, session)
        Catch e As DALException
            ' Rethrows unchanged; nothing is logged on this path.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' recupérer l'objet
    ''' </summary>
    Public Shared Function GetRaccourci(ByVal id As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As Raccourci
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        ' Passing True asks the DAL for the full object; GetRaccourciSimple passes False for base
        ' properties only.
        Return myDal.FetchRaccourci(id, True)
    End Function

    ''' <summary>
    ''' recupérer les propriétés de base de l'objet
    ''' </summary>
    Public Shared Function GetRaccourciSimple(ByVal id As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As Raccourci
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        Return myDal.FetchRaccourci(id, False)
    End Function

    ''' <summary>
    ''' supprimer tous les raccoucis
    ''' </summary>
    Public Shared Sub DeleteAllRaccourci(ByVal IDCible As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        ' Works by target id, so every shortcut pointing to that target is affected.
        myDal.DeleteAllRaccourci(IDCible)
    End Sub

    ''' <summary>
    ''' suprimer tous les raccourcis de façon permanente
    ''' </summary>
    ''' <param name="IDCible">identifiant de la target </param>
    Public Shared Sub DeleteAllRaccourciPermanently(ByVal IDCible As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        myDal.DeleteAllRaccourciPermanently(IDCible)
    End Sub

    ''' <summary>
    ''' Vérifier si l'objet possède un raccoucis
    ''' </summary>
    Public Shared Function HasRaccourci(ByVal IDCible As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As Boolean
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        ' Asks the DAL whether any shortcut refers to the given target id.
        Return myDal.HasRaccourci(IDCible)
    End Function

    ''' <summary>
    ''' Vérifier si l'objet possède un raccoucis supprimé
    ''' </summary>
    ''' <param name="IDCible">identifiant de la target </param>
    Public Shared Function HasRaccourciSupprime(ByVal IDCible As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As Boolean
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        Return myDal.HasRaccourciSupprime(IDCible)
    End Function

    ''' <summary>
    ''' Récupérer la list des objets raccourcis
    ''' </summary>
    Public Shared Function GetRaccourciList(ByVal id As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As RaccourcisList
        Dim myDal As IRaccourciDAL = CreateDalRaccourci(objSession)

        ' Delegates to the DAL; the list contents depend entirely on FetchRaccourciList.
        Return myDal.FetchRaccourciList(id)
    End Function

    ''' <summary>
    ''' Duplique l'objet
    ''' </summary>
    Public Sub Dupliquer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' Validates the destination, user and session before anything is read or written.
        ChkArguments(dosDestinationID, usager, objSession)
        ' The destination's parent supplies the convention given to the copy.
        Dim objParentDest As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)
        ' The new instance has ID 0, so Save inserts it, creates its ACL and logs an Ajouter
        ' event.
        Dim nouveauRaccourci As New Raccourci

        nouveauRaccourci.IdConvention = objParentDest.IdConvention
        nouveauRaccourci.NumeroIcone = Me.NumeroIcone
        nouveauRaccourci.IDParent = dosDestinationID
        nouveauRaccourci.Titre = Me.Titre
        nouveauRaccourci.description = Me.description
        nouveauRaccourci.CibleId = CibleId
        nouveauRaccourci.CibleType = CibleType

        If Not (CalendrierConservation Is Nothing) Then
            ' The copy receives the result of Clone instead of the same calendar reference.
            nouveauRaccourci.CalendrierConservation = CalendrierConservation.Clone
        End If

        nouveauRaccourci.Save(objSession)
        nouveauRaccourci = Nothing
    End Sub

    ''' <summary>
    ''' Deplacer l'objet
    ''' </summary>
    Public Sub Deplacer(ByVal dosDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ChkArguments(dosDestinationID, usager, objSession)
        ' The old parent id is kept so its content dates can be updated after the move.
        Dim anciendossierId As Long = IDParent
        ' IDParent changes before Save so the stored row records the new parent.
        Me.IDParent = dosDestinationID
        Dim disDestination As ObjetSysteme = ObjetSysteme.GetParent(dosDestinationID, objSession)

        'Renouvellement du SID
        Dim secureObjectManager As DACLManager = DACLManager.GetInstance
        ' The existing ACL is re-pointed at the destination's SID; if none exists, the ACL step is
        ' skipped.
        Dim objACL As GALMEZA.Weldarex.AlroTo.Commun.ACL.ACL = secureObjectManager.GetACL(GetSID)
        If (Not objACL Is Nothing) Then
            objACL.SIDParent = disDestination.GetSID
            secureObjectManager.UpdateACL(objSession, objACL)
        End If

        Dim myDal As IObjetDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "Objet"), IObjetDAL)

        ' Only the stored convention is updated; Me.IdConvention keeps the source value, which the
        ' removal check at the end relies on.
        If Me.IdConvention <> disDestination.IdConvention Then
            myDal.UpdateIdConvention(disDestination.IdConvention, ID)
        End If

        ' Logging is switched off so the save does not log a Modifier event or index; a Deplacer
        ' event and indexing follow below. The flag is switched back on even if Save throws.
        m_logEvenement = False
        Try
            Me.Save(objSession)
        Finally
            m_logEvenement = True
        End Try
        ' Zero means there was no previous parent, so no dates are updated.
        If anciendossierId <> 0 Then
            ' Stamps the old parent with the current time and the name of the current thread's
            ' identity.
            myDal.UpdateContentDatesOfParent(anciendossierId, System.DateTime.MinValue, String.Empty, System.DateTime.Now, Threading.Thread.CurrentPrincipal.Identity.Name)
        End If

        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Deplacer, ID, GEDEntiteTypes.Document, Titre, objSession)

        ' Indexing is requested under the destination convention, not the object's in-memory one.
        Call New Command.SendIndexingRequestCommand(ID, disDestination.IdConvention, objSession).Executer()

        'si le dossier est dans une autre convention, il faut l'enlever sur la convention source
        If Me.IdConvention <> disDestination.IdConvention Then
            ' Me.IdConvention still holds the source convention here, so removal targets the
            ' source index.
            Call New Command.SendObjectRemovalCommand(ID, Me.IdConvention, objSession).Executer()
        End If
    End Sub

    Private Shared Function CreateDalRaccourci(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As IRaccourciDAL
        ' CType throws InvalidCastException if the returned DAL does not implement IRaccourciDAL.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "raccourci"), IRaccourciDAL)
    End Function
End Class
''' <summary>
''' La liste d'objets raccourcis
''' </summary>
Public Class RaccourcisList
    Inherits System.ComponentModel.BindingList(Of Raccourci)

    ''' <summary>
    ''' Linear scan returning the first item with a matching ID, or Nothing when none matches or the
    ''' list is empty.
    ''' </summary>
    Public Function GetRaccourciById(ByVal id As Long) As Raccourci
        Dim i As Integer
        For i = 0 To Count - 1
            If Me.Item(i).ID = id Then
                Return MyBase.Item(i)
            End If
        Next
        Return Nothing
    End Function

End Class
