Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' A retention schedule with its name, its number and the list of rules it holds. Saving it
''' also saves every rule in the list.
''' </summary>
Public Class RecueilConservation
	Inherits GEDEntite
	Implements IDisposable

#Region "Variables Privées"
	Private m_id As Long = 0
	Private m_nom As String = String.Empty
	Private m_noRecueil As String = String.Empty
	''' <summary>
	''' No list is created here. ListeRegles stays Nothing until it is assigned or loaded, and
	''' Save then saves no rules.
	''' </summary>
	Private m_listeContenu As SortableBindingList(Of RecueilConservationRegles)
#End Region

#Region "Properties Publiques"

	Public Property Id() As Long
		Get
			Return Me.m_id
		End Get
		Set(ByVal Value As Long)
			Me.m_id = Value
		End Set
	End Property

	Public Property Nom() As String
		Get
			Return Me.m_nom
		End Get
		Set(ByVal Value As String)
			Me.m_nom = Value
		End Set
	End Property

	Public Property NoRecueil() As String
		Get
			Return Me.m_noRecueil
		End Get
		Set(ByVal Value As String)
			Me.m_noRecueil = Value
		End Set
	End Property

	Public Property ListeRegles() As SortableBindingList(Of RecueilConservationRegles)
		Get
			Return Me.m_listeContenu
		End Get
		Set(ByVal Value As SortableBindingList(Of RecueilConservationRegles))
			Me.m_listeContenu = Value
		End Set
	End Property


#End Region


#Region "Fonctions Publiques"

	''' <summary>
	''' Only the schedule's own delete call is made here. The rules in ListeRegles are not
	''' deleted or saved by this method.
	''' </summary>
	Public Overrides Sub Delete(session As DALSession)
		'-- On supprime le recueil
		GetGroupeDAL(session).DeleteRecueilConservation(Me.Id)
	End Sub

	Public Overrides Sub Save(session As DALSession)

		Dim _GroupeDAL As IRecueilConservationDAL
		_GroupeDAL = GetGroupeDAL(session)
		' An Id of zero means the schedule is not stored yet, so it is inserted; any other
		' value updates the existing record.
		If Me.Id = 0 Then
			_GroupeDAL.SaveRecueilConservation(Me)
		Else
			_GroupeDAL.UpdateRecueilConservation(Me)
		End If
		' The rules are saved after the schedule so each one takes the Id the schedule holds
		' at that point. For a new schedule, that needs the Id to be set by the insert. A
		' ListeRegles of Nothing means there are no rules to save.
		If Me.ListeRegles IsNot Nothing Then
			For Each _agent As RecueilConservationRegles In Me.ListeRegles
				_agent.IdRecueil = Me.Id
				_agent.Save(session)
			Next
		End If
	End Sub

	Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IRecueilConservationDAL
		' "recueilconservation" is the key that selects the DAL. If the factory returns an
		' object not implementing IRecueilConservationDAL, CType throws an
		' InvalidCastException.
		Return CType(DALFactory.GetDAL(session, "recueilconservation"), IRecueilConservationDAL)
	End Function

	Public Sub Dispose() Implements System.IDisposable.Dispose
		' No resources are released here. The only effect is that the object will not be
		' finalized.
		GC.SuppressFinalize(Me)
	End Sub

	Public Shared Function FetchRecueilConservation(ByVal objSession As DALSession, ByVal recId As Long) As RecueilConservation

		Return GetGroupeDAL(objSession).FetchRecueilConservation(recId)

	End Function

	Public Shared Function FetchRecueilConservationList(ByVal objSession As DALSession) As SortableBindingList(Of RecueilConservation)

		Return GetGroupeDAL(objSession).FetchRecueilConservationList()

	End Function

#End Region

End Class
