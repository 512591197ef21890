' Defines the container-series entity and a context that lists, reads, creates, updates and
' deletes such series for one Convention. SerieDeContenants persists itself through Save and
' Delete, creating when Id is 0 and updating otherwise, with its DAL coming from GEDEntite's
' factory under the key "SerieDeContenants". SerieDeContenantsContexte opens its own session when
' constructed and resolves the same DAL through SerieDeContenants.GetIDAL. Its Convention must be
' assigned before listing, creating or updating, because those calls read Convention.ID to filter
' the list or to stamp IdConvention on the object.
Imports System
Imports l=GALMEZA.Weldarex.AlroTo.Commun.Log
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
''' <summary>
''' A container series with an Id, code, description and owning convention id; the three-argument
''' constructor leaves IdConvention at 0.
''' </summary>
Public Class SerieDeContenants
	Inherits GEDEntite
#Region "Variables membres"

	Private m_id As Long
	Private m_description As String
	Private m_code As String
	Private m_idconvention As Long

#End Region
#Region "Constructeurs"

	Public Sub New()

	End Sub

	Public Sub New(ByVal id As Long, ByVal code As String, ByVal description As String)
		m_id = id
		m_code = code
		m_description = description
	End Sub

#End Region
#Region "Propriétés"

	Public Property Id() As Long
		Get
			Return Me.m_id
		End Get
		Set(ByVal value As Long)
			Me.m_id = value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return Me.m_description
		End Get
		Set(ByVal value As String)
			Me.m_description = value
		End Set
	End Property

	Public Property Code() As String
		Get
			Return Me.m_code
		End Get
		Set(ByVal value As String)
			Me.m_code = value
		End Set
	End Property

	Public Property IdConvention() As Long
		Get
			Return Me.m_idconvention
		End Get
		Set(ByVal value As Long)
			Me.m_idconvention = value
		End Set
	End Property

#End Region
	Public Overrides Sub Delete(objSession As Commun.DAL.DALSession)
		Try
			' Both catch clauses rethrow with a bare Throw, so any exception reaches the caller
			' unchanged, with its original stack trace.
			GetIDAL(objSession).DeleteSerieDeContenants(Me.Id)
		Catch ex As Commun.Command.CommandException
			Throw
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Public Overrides Sub Save(objSession As Commun.DAL.DALSession)
		' An Id of 0 marks a series not yet stored: one built with New() has Id 0 and is created,
		' while one loaded with Id 12 is updated.
		If Me.Id <> 0 Then
			GetIDAL(objSession).MettreAJourUneSerieDeContenants(Me)
		Else
			GetIDAL(objSession).CreerUneSerieDeContenants(Me)
		End If
	End Sub

#Region "Fonctions Partagées"

	''' <summary>
	''' The factory result is cast to ISerieDeContenantsDAL; if the object returned for this key
	''' does not implement it, CType throws InvalidCastException.
	''' </summary>
	Public Shared Function GetIDAL(objSession As Commun.DAL.DALSession) As GED.DAL.ISerieDeContenantsDAL
		Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "SerieDeContenants"), GED.DAL.ISerieDeContenantsDAL)
	End Function

	''' <summary>
	''' Same lookup as GetIDAL but through DALFactory.GetInstance, then returns whatever the DAL
	''' yields for id.
	''' </summary>
	Public Shared Function ChercherSerieDeContenants(ByVal objSession As DALSession, ByVal id As Long) As SerieDeContenants
		Dim dalFactory As DALFactory = DALFactory.GetInstance
		Dim serieDeContenantsDAL As GED.DAL.ISerieDeContenantsDAL = CType(dalFactory.GetDAL(objSession, "SerieDeContenants"), GED.DAL.ISerieDeContenantsDAL)
		Return serieDeContenantsDAL.ObtenirSerieDeContenants(id)
	End Function
#End Region

End Class
Public Class SerieDeContenantsContexte
#Region "Constantes"
#End Region

#Region "Variable membres"
	''' <summary>
	''' The session and DAL are set once in the constructor, and every method of this context goes
	''' through that one DAL.
	''' </summary>
	Dim m_objSession As Commun.DAL.DALSession = Nothing
	Dim m_serieDeContenantDAL As GED.DAL.ISerieDeContenantsDAL = Nothing
	''' <summary>
	''' Stays Nothing until the Convention property is set; ObtenirSerieDeContenantListe,
	''' MettreAJour and Creer read m_convention.ID, so they throw NullReferenceException before it
	''' is assigned.
	''' </summary>
	Dim m_convention As Convention
#End Region

#Region "Constructeurs"
	Public Sub New()
		Dim dalFactory As DALFactory = DALFactory.GetInstance
		m_objSession = dalFactory.OpenSession()
		m_serieDeContenantDAL = CType(SerieDeContenants.GetIDAL(m_objSession), GED.DAL.ISerieDeContenantsDAL)
	End Sub

#End Region

#Region "Propriétés"

	Public Property Convention As Convention
		Get
			Return Me.m_convention
		End Get
		Set(ByVal value As Convention)
			Me.m_convention = value
		End Set
	End Property

#End Region

#Region "Fonctions publiques"

	''' <summary>
	''' Passes an empty expression, so the sort step is skipped and the DAL order is kept.
	''' </summary>
	Public Function ObtenirSerieDeContenantListe() As Commun.SortableBindingList(Of SerieDeContenants)
		Return ObtenirSerieDeContenantListe("")
	End Function

	''' <summary>
	''' SortExpression is "Property" or "Property DESC". For example, "Code DESC" sorts on Code
	''' with direction 1, and "Code" or "Code ASC" gives direction 0. An empty string keeps the
	''' order returned by the DAL.
	''' </summary>
	Public Function ObtenirSerieDeContenantListe(ByVal SortExpression As String) As Commun.SortableBindingList(Of SerieDeContenants)
		Dim sbl As New Commun.SortableBindingList(Of SerieDeContenants)
		' Only series of the current convention are fetched; each one is copied into the bindable
		' list so the list can be sorted in place.
		Dim serieDeContenantsList As List(Of GED.SerieDeContenants) = m_serieDeContenantDAL.ObtenirSerieDeContenantsPar(m_convention.ID)
		For Each scBO As Ged.SerieDeContenants In serieDeContenantsList
			sbl.Add(scBO)
		Next

		If SortExpression <> "" Then
			' Split on single spaces: "Code DESC" gives two parts and direction 1, but "Code
			' DESC" with two spaces gives an empty second part and so direction 0.
			Dim parties() As String = SortExpression.Split(CChar(" "))
			Dim SortDirection As Integer = 0
			If (parties.Length > 1) Then SortDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
			sbl.SortList(parties(0), SortDirection)
		End If

		Return sbl
	End Function

	Public Function ObtenirSerieDeContenants(ByVal id As Long) As SerieDeContenants
		Return Me.m_serieDeContenantDAL.ObtenirSerieDeContenants(id)
	End Function

	''' <summary>
	''' IdConvention is overwritten with the context's Convention.ID before the DAL update, so the
	''' stored series always takes this context's convention.
	''' </summary>
	Public Sub MettreAJour(ByVal serieDeContenant As SerieDeContenants)
		'on ne touche pas à la convention qui reste inchangée
		serieDeContenant.IdConvention = m_convention.ID
		Me.m_serieDeContenantDAL.MettreAJourUneSerieDeContenants(serieDeContenant)
	End Sub

	''' <summary>
	''' Stamps the context's Convention.ID on the object and hands it to the DAL; no id is returned
	''' by this method.
	''' </summary>
	Public Sub Creer(ByVal objet As SerieDeContenants)
		'affectation automatique de la convention
		objet.IdConvention = m_convention.ID

		Me.m_serieDeContenantDAL.CreerUneSerieDeContenants(objet)
	End Sub

	Public Sub Supprimer(ByVal id As Long)
		Try
			' Any exception from the DAL propagates to the caller.
			Me.m_serieDeContenantDAL.DeleteSerieDeContenants(id)
		Catch ex As Commun.Command.CommandException
			Throw ex
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Deletes by the object's Id only; its other fields play no part.
	''' </summary>
	Public Sub Supprimer(ByVal objet As SerieDeContenants)
		Me.Supprimer(objet.Id)
	End Sub

#End Region

End Class
