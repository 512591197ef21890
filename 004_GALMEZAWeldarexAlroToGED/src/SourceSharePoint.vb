' Represents one SharePoint source record and moves it to and from storage through a DAL object
' that the shared factory resolves under the key "SourceSharePoint". Every load, list, delete,
' save and user-list call first gets that DAL for the session passed in. Save picks insert or
' update from the Id alone, so the Id must stay 0 until the record has been stored. Two derived
' flags classify the source from its drive and folder identifiers.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class SourceSharePoint
	Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

#Region " Properties "
	Private m_id As Long
	Public Property Id() As Long
		Get
			Return m_id
		End Get
		Set(ByVal value As Long)
			m_id = value
		End Set
	End Property

	Private m_description As String = String.Empty
	Public Property Description() As String
		Get
			Return m_description
		End Get
		Set(ByVal value As String)
			m_description = value
		End Set
	End Property

	Private m_adresse As String = String.Empty
	Public Property Adresse() As String
		Get
			Return m_adresse
		End Get
		Set(ByVal value As String)
			m_adresse = value
		End Set
	End Property

	''' <summary>
	''' The getter hands out this same instance, so anything callers add to or remove from it stays
	''' on the object.
	''' </summary>
	Private m_listUsersInSource As List(Of String) = New List(Of String)
	Public ReadOnly Property UsersList() As List(Of String)
		Get
			Return m_listUsersInSource
		End Get
	End Property

	Private m_nomSite As String = String.Empty
	Public Property NomSite() As String
		Get
			Return m_nomSite
		End Get
		Set(ByVal value As String)
			m_nomSite = value
		End Set
	End Property

	Private m_nomDossier As String = String.Empty
	Public Property NomDossier() As String
		Get
			Return m_nomDossier
		End Get
		Set(ByVal value As String)
			m_nomDossier = value
		End Set
	End Property

	Private m_IdDossier As String = String.Empty
	Public Property IdDossier() As String
		Get
			Return m_IdDossier
		End Get
		Set(ByVal value As String)
			m_IdDossier = value
		End Set
	End Property

	Private m_IdDrive As String = String.Empty
	Public Property IdDrive() As String
		Get
			Return m_IdDrive
		End Get
		Set(ByVal value As String)
			m_IdDrive = value
		End Set
	End Property

	''' <summary>
	''' True as soon as IdDrive holds any text. For example, an object built with the three-argument
	''' constructor keeps IdDrive empty, so this returns False.
	''' </summary>
	Public ReadOnly Property IsSource365() As Boolean
		Get
			Return Not String.IsNullOrEmpty(Me.IdDrive)
		End Get
	End Property

	''' <summary>
	''' VB string comparison treats Nothing like "". So IdDossier "A" with IdDrive "" gives True,
	''' while two empty values give False.
	''' </summary>
	Public ReadOnly Property IsDriveItem() As Boolean
		Get
			Return Me.IdDossier <> Me.IdDrive
		End Get
	End Property


#End Region

#Region " Methods "

	Public Sub New()
	End Sub

	''' <summary>
	''' Site, folder and drive fields keep their empty defaults, so the object counts as neither a
	''' 365 source nor a drive item.
	''' </summary>
	Public Sub New(ByVal id As Long, ByVal description As String, ByVal adresse As String)
		Me.Id = id
		Me.Description = description
		Me.Adresse = adresse
	End Sub

	Public Sub New(ByVal id As Long, ByVal description As String, ByVal adresse As String, ByVal nomSite As String, ByVal nomDossier As String, ByVal idDossier As String, ByVal idDrive As String)
		Me.Id = id
		Me.Description = description
		Me.Adresse = adresse
		Me.NomDossier = nomDossier
		Me.NomSite = nomSite
		Me.IdDossier = idDossier
		Me.IdDrive = idDrive
	End Sub

	''' <summary>
	''' CType throws if the factory returns an object that does not implement ISourceSharePointDAL.
	''' </summary>
	Private Shared Function GetIDAL(ByVal objSession As DALSession) As GED.DAL.ISourceSharePointDAL
		Return CType(GEDEntite.DALFactory.GetDAL(objSession, "SourceSharePoint"), GED.DAL.ISourceSharePointDAL)
	End Function

	Public Shared Function GetSourceSharePoint(ByVal id As Long, ByVal objSession As DALSession) As GED.SourceSharePoint
		Return GetIDAL(objSession).FetchSourceSharePoint(id)
	End Function

	Public Shared Function GetSourceSharePointList(ByVal objSession As DALSession) As SortableBindingList(Of GED.SourceSharePoint)
		Return GetIDAL(objSession).FetchSourceSharePointList
	End Function
	''' <summary>
	''' Deletes by the current Id, so the object must have been loaded or saved first.
	''' </summary>
	Public Overrides Sub Delete(ByVal objSession As DALSession)
		GetIDAL(objSession).DeleteSourceSharePoint(Id)
	End Sub

	Public Shared Function FetchUserListInSource(ByVal idSource As Long, ByVal objSession As DALSession) As List(Of String)
		Return GetIDAL(objSession).FetchUserListInSource(idSource)
	End Function

	Public Overrides Sub Save(ByVal objSession As DALSession)
		' An Id of 0 marks a record not yet stored, so it is inserted. Any other value is treated
		' as existing and updated.
		If Me.Id = 0 Then
			GetIDAL(objSession).InsertSourceSharePoint(Me)
		Else
			GetIDAL(objSession).UpdateSourceSharePoint(Me)
		End If
	End Sub

#End Region

End Class
