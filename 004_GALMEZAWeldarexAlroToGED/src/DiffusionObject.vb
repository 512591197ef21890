' Represents one object (a file or folder) attached to a diffusion destination, with display
' helpers for folder icons and shared methods that load and store such objects. All data access
' goes through a DAL that GetIDAL fetches from the GEDEntite factory under the key "Diffusion" and
' casts to IDiffusionDAL, so each call needs a DALSession. Save treats an Id of zero as unsaved,
' so objects built by either constructor are inserted on their first save.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class DiffusionObject
	Inherits GEDEntite

	''' <summary>
	''' Members have explicit values starting at 1, so a field left at its default of 0 matches none
	''' of them.
	''' </summary>
	Public Enum DiffusionFormatPic
		[Original] = 1
		[Web] = 2
		[Print] = 3
	End Enum

       Private m_id As Long
	Public Property Id() As Long
		Get
			Return m_id
		End Get
		Set(ByVal Value As Long)
			m_id = Value
		End Set
       End Property

       Private m_idObject As Long
       Public Property IdObject() As Long
           Get
               Return m_idObject
           End Get
           Set(ByVal Value As Long)
               m_idObject = Value
           End Set
       End Property

       Private m_idDiffDest As Long
       Public Property IdDiffDest() As Long
           Get
               Return m_idDiffDest
           End Get
           Set(ByVal Value As Long)
               m_idDiffDest = Value
           End Set
       End Property

       Private m_lastDiffusion As Date
       Public Property LastDiffusion() As Date
           Get
               Return m_lastDiffusion
           End Get
           Set(ByVal Value As Date)
               m_lastDiffusion = Value
           End Set
       End Property


       Private m_titleObj As String = String.Empty
	Public Property TitleObj() As String
		Get
			Return m_titleObj
		End Get
		Set(ByVal Value As String)
			m_titleObj = Value
		End Set
       End Property

       ''' <summary>
       ''' Assigning Nothing to a Date gives Date.MinValue, not a null.
       ''' </summary>
       Private m_modifiedOnObj As Date = Nothing
	Public Property ModifiedOnObj() As Date
		Get
			Return m_modifiedOnObj
		End Get
		Set(ByVal Value As Date)
			m_modifiedOnObj = Value
		End Set
       End Property

       ''' <summary>
       ''' A default-constructed object counts as a file until TypeObj is set.
       ''' </summary>
       Private m_typeObj As GEDObjetTypes = GEDObjetTypes.Fichier
	Public Property TypeObj() As GEDObjetTypes
		Get
			Return m_typeObj
		End Get
		Set(ByVal Value As GEDObjetTypes)
			m_typeObj = Value
		End Set
	End Property

       Private m_checked As Boolean
	Public Property Checked() As Boolean
		Get
			Return m_checked
		End Get
		Set(ByVal Value As Boolean)
			m_checked = Value
		End Set
	End Property

	''' <summary>
	''' Returns an application-relative icon path only for the two folder types, and Nothing
	''' otherwise; ImageObjVisible is true for exactly the same two types.
	''' </summary>
	Public ReadOnly Property PathObjImage() As String
		Get
			If TypeObj = GEDObjetTypes.Dossier Then
				Return "~/Images/objects/dossier.gif"
			ElseIf TypeObj = GEDObjetTypes.DossierGID Then
				Return "~/Images/objects/dossiervert.gif"
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public ReadOnly Property ImageObjVisible() As Boolean
		Get
			If TypeObj = GEDObjetTypes.Dossier OrElse TypeObj = GEDObjetTypes.DossierGID Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	Private m_IsADraft As Boolean
       Public Property IsADraft() As Boolean
           Get
               Return m_IsADraft
           End Get
           Set(ByVal Value As Boolean)
               m_IsADraft = Value
           End Set
       End Property

	''' <summary>
	''' Never set by the constructors, so it stays 0 (no named member) until assigned.
	''' </summary>
	Private m_diffusionFormatPic As DiffusionFormatPic
	Public Property DiffusionFormatPicObj() As DiffusionFormatPic
		Get
			Return m_diffusionFormatPic
		End Get
		Set(ByVal Value As DiffusionFormatPic)
			m_diffusionFormatPic = Value
		End Set
	End Property

	Public Sub New()

	End Sub

	''' <summary>
	''' Sets IdObject, not Id, so Id stays 0 and a later Save inserts.
	''' </summary>
	Public Sub New(ByVal idObj As Long, ByVal titleObj As String, ByVal typeObj As GEDObjetTypes, ByVal modifiedOnObj As Date)
		IdObject = idObj
		Me.TitleObj = titleObj
		Me.TypeObj = typeObj
		Me.ModifiedOnObj = modifiedOnObj
	End Sub

       ''' <summary>
       ''' CType throws InvalidCastException if the factory's object does not implement
       ''' IDiffusionDAL.
       ''' </summary>
       Private Shared Function GetIDAL(ByVal objSession As DALSession) As IDiffusionDAL
           Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Diffusion"), IDiffusionDAL)
       End Function

       Public Shared Function FetchDiffusionObjectList(ByVal objSession As DALSession, ByVal idDiffDest As Long, ByVal conventionID As Long) As SortableBindingList(Of DiffusionObject)
           Return GetIDAL(objSession).FetchDiffusionObjectList(idDiffDest, conventionID)
       End Function

       Public Shared Function FetchDiffObjectListByIdObject(ByVal objSession As DALSession, ByVal idObject As Long) As SortableBindingList(Of DiffusionObject)
           Return GetIDAL(objSession).FetchDiffObjectListByIdObject(idObject)
       End Function

       ''' <summary>
       ''' Deletes by the row Id, not by IdObject.
       ''' </summary>
       Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
           GetIDAL(objSession).DeleteDiffusionObject(Me.Id)
       End Sub

       Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
           ' Only an Id of exactly 0 inserts; any other value, negative included, is sent as an
           ' update.
           If Me.Id = 0 Then
               'Ajout
               GetIDAL(objSession).InsertDiffusionObject(Me)
           Else
               'Edit
               GetIDAL(objSession).UpdateDiffusionObject(Me)
           End If
       End Sub

	''' <summary>
	''' Folders of either type count as pictures without any lookup, and types other than file or
	''' folder return False. For a file, the answer comes from its current version, loaded through
	''' the session on every call.
	''' </summary>
	Public Shared Function CheckIsPicture(ByVal idObj As Long, ByVal typeObjet As GEDObjetTypes, ByVal objSession As DALSession) As Boolean
		If typeObjet = GEDObjetTypes.Fichier Then
			Return Fichier.GetFichier(idObj, objSession).VersionCourrante.IsPicture
		ElseIf typeObjet = GEDObjetTypes.Dossier OrElse typeObjet = GEDObjetTypes.DossierGID Then
			Return True
		End If
		Return False
	End Function
   End Class
