Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Gives access to detailed contents through one session; it owns that session only when built
''' with the parameterless constructor.
''' </summary>
Public Class ContenuDetailleContexte
	Implements IDisposable

	Private m_oSession As DALSession
	Private m_iContenuDetaille As IContenuDetailleDAL
	Private m_convention As Convention
	Private m_autoDetruit As Boolean = False

	Public Sub New()
		Dim oSession As DALSession = DALFactory.GetInstance.OpenSession
		' Marks the session as opened here, so Dispose closes it.
		m_autoDetruit = True
		init(oSession)
	End Sub

	''' <summary>
	''' The caller keeps ownership of this session; Dispose leaves it open.
	''' </summary>
	Public Sub New(ByVal oSession As DALSession)
		init(oSession)
	End Sub

	Protected Sub init(ByVal oSession As DALSession)
		m_oSession = oSession
		m_iContenuDetaille = ContenuDetaille.GetDAL(oSession)
	End Sub

	Public Property Convention() As Convention
		Get
			Return m_convention
		End Get
		Set(ByVal Value As Convention)
			m_convention = Value
		End Set
	End Property

	''' <summary>
	''' Obtenir la liste de contenu detaille par contenant
	''' </summary>
	''' <param name="idContenant">Identifiant du contenant recherche</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ObtenirListeContenuDetailleParContenant(ByVal idContenant As Long, ByVal loadReference As Boolean) As SortableBindingList(Of ContenuDetaille)
		Dim list As List(Of ContenuDetaille) = m_iContenuDetaille.ObtenirListeContenuDetailleParContenant(idContenant)

		Dim result As New SortableBindingList(Of ContenuDetaille)
		' When loadReference is set, each item gets its references loaded, meaning a file, unit and container lookup per
		' item.
		For Each cntnt As ContenuDetaille In list
			If loadReference Then
				cntnt.LoadReference(m_oSession)
			End If
			result.Add(cntnt)
		Next

		Return result
	End Function


	''' <summary>
	''' Obtenir la liste des dossiers physiques sans contenu detaille associe pour la convention courante
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ObtenirListeDossierPhysiqueSansAssocie() As DossierPhysiqueList
		' Convention must be set first; its ID selects the files.
		Return m_iContenuDetaille.ObtenirListeDossierPhysiqueSansAssocie(Me.m_convention.ID)
	End Function

	''' <summary>
	''' Methode pour obtenir un contenu detaille
	''' </summary>
	''' <param name="iddossierPhysique">Identifiant d'un dossier physique</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ObtenirContenuDetaillePar(ByVal iddossierPhysique As Long) As ContenuDetaille
		Dim dossierPhysique As DossierPhysique = DossierPhysique.ObtenirDossierPhysiqueSimple(iddossierPhysique, m_oSession)
		Return m_iContenuDetaille.ObtenirContenuDetaillePar(dossierPhysique)
	End Function

	Private Sub ObtenirListeDossierPhysique(ByVal dosphys As DossierPhysique, ByVal dossierphyslist As DossierPhysiqueList)
		dossierphyslist.Add(dosphys)
		Dim subDosPhys As DossierPhysiqueList = DossierPhysique.GetDossierPhysiqueListe(dosphys.ID)
		For Each subDosPhysInstance As DossierPhysique In subDosPhys
			ObtenirListeDossierPhysique(subDosPhysInstance, dossierphyslist)
		Next
	End Sub

	#Region " IDisposable Support "
	' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Supprimer.
	Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Only the first call closes the session, and only a session opened by this context.
		If Not Me.disposedValue Then
			If m_autoDetruit Then
				m_oSession.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Ne modifiez pas ce code. Mettez le code de suppression ci-dessus,
		' dans la procédure Supprimer(suppression).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	#End Region
End Class
