' Represents a detailed content record that ties a physical file, a convention and a container
' together, and keeps the file's retention schedule in step with the container. Save can load a
' FieldReference (the physical file, its administrative unit and the container) and copy the
' container's state onto the file's retention schedule. It then saves that file, creates the
' record through the DAL and sends an indexing request. All of this runs inside a transaction when
' none is already open. Delete refuses when the stored container has active circulations.
' Otherwise it removes the record and sends an indexing request.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command

''' <summary>
''' Class qui définit le contexte d'un contenuDetaille
''' </summary>
Public Class ContenuDetaille
	Inherits GEDEntite
	Implements IDisposable

	Private m_idContenuDetaille As Long
	Private m_idConvention As Long
	Private m_idDossPhysique As Long
	Private m_idContenant As Long
	''' <summary>
	''' Defaults to True, so Save loads and updates references unless a caller turns this off
	''' through ShouldUpdateReference.
	''' </summary>
	Private m_shouldUpdateReference As Boolean = True

	''' <summary>
	''' Loads its three related objects once, at construction, and disposes each one that is not
	''' Nothing in Dispose.
	''' </summary>
	Public Class FieldReference
		Implements IDisposable

		Public Sub New(ByVal oSession As DALSession, ByVal idDossierPhysique As Long, ByVal idcontenant As Long)
			m_dossierPhysique = DossierPhysique.ObtenirDossierPhysique(idDossierPhysique, oSession)
			' Depends on the physical file loaded just above, because the unit is looked up from
			' that file's IdUniteAdministrative.
			m_uniteAdmin = UniteAdministrative.GetUniteAdministrative(oSession, m_dossierPhysique.IdUniteAdministrative)
			m_contenant = (New ContenantContexte(oSession)).ObtenirUnContenant(idcontenant, False)
		End Sub

		#Region "Membres"
		Private m_dossierPhysique As DossierPhysique
		Private m_uniteAdmin As UniteAdministrative
		Private m_contenant As Contenant
		#End Region

		#Region "Proprietes"
		Public ReadOnly Property DossierPhysique As DossierPhysique
			Get
				Return m_dossierPhysique
			End Get
		End Property

		Public ReadOnly Property UniteAdmin As UniteAdministrative
			Get
				Return m_uniteAdmin
			End Get
		End Property

		Public ReadOnly Property Contenant As Contenant
			Get
				Return m_contenant
			End Get
		End Property
		#End Region

		Public Sub Dispose() Implements IDisposable.Dispose
			If m_dossierPhysique IsNot Nothing Then
				m_dossierPhysique.Dispose()
			End If
			If m_uniteAdmin IsNot Nothing Then
				m_uniteAdmin.Dispose()
			End If
			If m_contenant IsNot Nothing Then
				m_contenant.Dispose()
			End If
			GC.SuppressFinalize(Me)
		End Sub
	End Class


	#Region "Les proprietes"
	''' <summary>
	''' Identifiant unique d'un contenu detaille
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property IdContenuDetaille() As Long
		Get
			Return m_idContenuDetaille
		End Get
		Set(ByVal Value As Long)
			m_idContenuDetaille = Value
		End Set
	End Property

	''' <summary>
	''' Identifiant unique d'une convention
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property IdConvention() As Long
		Get
			Return m_idConvention
		End Get
		Set(ByVal Value As Long)
			m_idConvention = Value
		End Set
	End Property

	''' <summary>
	''' Identifiant unique d'un contenant
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property IdContenant() As Long
		Get
			Return m_idContenant
		End Get
		Set(ByVal Value As Long)
			m_idContenant = Value
		End Set
	End Property

	''' <summary>
	''' Identifiant unique d'un dossier physique
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property IdDossPhysique() As Long
		Get
			Return m_idDossPhysique
		End Get
	  Set(ByVal Value As Long)
			m_idDossPhysique = Value
		End Set
	End Property

	Public WriteOnly Property ShouldUpdateReference As Boolean
		Set(ByVal value As Boolean)
			m_shouldUpdateReference = value
		End Set
	End Property

	''' <summary>
	''' Stays Nothing until LoadReference runs; Save calls LoadReference itself when updates are
	''' enabled and nothing is loaded yet.
	''' </summary>
	Private m_references As FieldReference


	Public ReadOnly Property References As FieldReference
		Get
			Return m_references
		End Get
	End Property

	Public Sub LoadReference(ByVal oSession As DALSession)
		' Uses the current IdDossPhysique and IdContenant, so both must be set before this call.
		m_references = New FieldReference(oSession, m_idDossPhysique, m_idContenant)
	End Sub

	Public Sub UpdateReference(ByVal oSession As DALSession)
		' Precondition: LoadReference must already have run, otherwise the retention schedule
		' cannot be updated.
		If m_references Is Nothing Then
			Throw New ApplicationException("Impossible de charger References")
		End If

		If m_references IsNot Nothing Then
			Dim ctnt As Contenant = m_references.Contenant

			' Copies the container state onto the file's schedule; for example, a DETRUIT
			' container sets the schedule to Detruit. A state not listed leaves the schedule state
			' as it was, but the file is still saved.
			Select Case ctnt.EtatCourant
				Case Contenant.ETAT.ACTIF
					m_references.DossierPhysique.CalendrierConservation.Etat = EtatsCalendrier.Actif
				Case Contenant.ETAT.DETRUIT
					m_references.DossierPhysique.CalendrierConservation.Etat = EtatsCalendrier.Detruit
				Case Contenant.ETAT.INACTIF
					m_references.DossierPhysique.CalendrierConservation.Etat = EtatsCalendrier.Inactif
				Case Contenant.ETAT.SEMI_ACTIF
					m_references.DossierPhysique.CalendrierConservation.Etat = EtatsCalendrier.SEMI_ACTIF
			End Select

			' Uses the caller's session, so this save joins the transaction that Save may have
			' opened.
			m_references.DossierPhysique.Save(oSession)
		End If
	End Sub


	#End Region

	#Region "Méthodes partagées"
	''' <summary>
	''' Methode appelee pour la suppression du contenu detaille dans l'espace de
	''' travail circulation
	''' </summary>
	''' <param name="objSession">Session objet que l'utilisateur a actuellement en main </param>
	''' <remarks></remarks>
	Public Overrides Sub Delete(ByVal objSession As DALSession)
		Using objCirculationContexte As New CirculationContexte
			objCirculationContexte.Init(CType(GEDEntite.DALFactory.GetDAL(objSession, "DossierPhysiqueCirculation"), ICirculationDAL))
			' Reloads the stored record by IdContenuDetaille, so the circulation check uses the
			' persisted container rather than the in-memory IdContenant.
			Dim contenuDetaille As ContenuDetaille = GetDAL(objSession).ObtenirUnContenuDetaille(Me.IdContenuDetaille)
			Dim list As List(Of Circulation) = objCirculationContexte.ObtenirListActiveCirculationBy(contenuDetaille.IdContenant)
			' Any active circulation aborts the call before anything is removed or sent for
			' indexing.
			If list.Count > 0 Then
				Throw New CirculationFoundException(DALException.GetErrorMessage("CirculationFoundException"))
			End If
		End Using
		GetDAL(objSession).Supprimer(Me)
		' Sends the indexing request only after removal, with the physical file and convention
		' identifiers.
		Dim cmdSendToIndexingSystem As New SendIndexingRequestCommand(Me.IdDossPhysique, Me.IdConvention, objSession)
		cmdSendToIndexingSystem.Executer()
	End Sub

	''' <summary>
	''' Methode qui sauvegarde les informations d'un contenu detaille
	''' </summary>
	''' <param name="objSession">Session-objet que l'utilisateur a actuellement en main. Si inexistante,
	'''                   passer une nouvelle instance de DALSession</param>
	''' <remarks></remarks>
	Public Overrides Sub Save(ByVal objSession As DALSession)
		' References are loaded before any transaction begins, so these lookups happen outside it.
		If m_shouldUpdateReference AndAlso References Is Nothing Then
			LoadReference(objSession)
		End If
		' Opens a transaction only when the session has none; for example, if a caller already
		' began one, this method neither commits nor rolls back and leaves that to the caller.
		Dim beginTransaction As Boolean = objSession.TransactionState = DALSession.TransactionStates.NoTransaction
		If beginTransaction Then
			objSession.BeginTransaction()
		End If
		Try
			If m_shouldUpdateReference Then
				UpdateReference(objSession)
			End If
			' Runs after the schedule update, so both writes share the same transaction.
			GetDAL(objSession).Creer(Me)
			Dim cmdSendToIndexingSystem As New SendIndexingRequestCommand(Me.IdDossPhysique, Me.IdConvention, objSession)
			cmdSendToIndexingSystem.Executer()
			If beginTransaction Then
				objSession.CommitTransaction()
			End If
		Catch
			If beginTransaction Then
				objSession.RollbackTransaction()
			End If
			' Rethrows the original exception after any rollback, so callers still see the
			' failure.
			Throw
		End Try
	End Sub
	#End Region

	#Region "Interfaces"

	Public Sub Dispose() Implements IDisposable.Dispose
		' Supprimer le dossier physique de la memoire
		If m_references IsNot Nothing Then
			' Releases the physical file, unit and container held by the references.
			m_references.Dispose()
		End If
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Resolves the "ContenuDetaille" DAL for the given session; Save, Delete and
	''' ContenuDetailleContexte all go through it.
	''' </summary>
	Public Shared Function GetDAL(ByVal oSession As DALSession) As IContenuDetailleDAL
		Return CType(DALFactory.GetDAL(oSession, "ContenuDetaille"), IContenuDetailleDAL)
	End Function

	#End Region

End Class
