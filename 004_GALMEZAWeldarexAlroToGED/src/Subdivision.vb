' Subdivision entity holding ids for itself, its convention and its group, plus code, description,
' title, group description and a type that defaults to Uniforme. Every setter assigns only when
' the new value differs, and TypeAffiche computes display text from the type on each read. Save
' inserts when IdSubdivision is 0 and updates otherwise, Delete removes by id, and the shared
' lookups GetSubdivision and ObtenirSubdivisionListByCode use the same DAL, which GetIDAL resolves
' under "subdivision" for the given session.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class Subdivision
  Inherits GEDEntite
  Implements IDisposable

#Region "Attributs"
  Private m_idSubdivision As Long = 0
  Private m_idConvention As Long = 0
  Private m_code As String = String.Empty
  Private m_description As String = String.Empty
  Private m_idSubdgroupe As Long = 0
  Private m_type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Uniforme
  Private m_titre As String = String.Empty
  ''' <summary>
  ''' Titre and SubdGroupeDesc are plain stored strings; nothing in this class fills them from the
  ''' group.
  ''' </summary>
  Private m_SubdGroupeDesc As String = String.Empty
#End Region

#Region "Propriétés"

  Public Property IdSubdivision As Long
    Get
      Return Me.m_idSubdivision
    End Get
    Set(ByVal value As Long)
      If (m_idSubdivision <> value) Then
        m_idSubdivision = value
      End If
    End Set
  End Property

  Public Property IdConvention As Long
    Get
      Return Me.m_idConvention
    End Get
    Set(ByVal value As Long)
      If (m_idConvention <> value) Then
        m_idConvention = value
      End If
    End Set
  End Property

  Public Property Code As String
    Get
      Return Me.m_code
    End Get
    Set(ByVal value As String)
      ' Because VB compares Nothing equal to "", setting Code to Nothing when it is String.Empty
      ' keeps String.Empty, while the same assignment when Code is "A1" stores Nothing.
      If (m_code <> value) Then
        m_code = value
      End If
    End Set
  End Property

  Public Property Description As String
    Get
      Return Me.m_description
    End Get
    Set(ByVal value As String)
      If (m_description <> value) Then
        m_description = value
      End If
    End Set
  End Property

  Public Property IdSubdGroupe As Long
    Get
      Return Me.m_idSubdgroupe
    End Get
    Set(ByVal value As Long)
      If (Me.m_idSubdgroupe <> value) Then
        Me.m_idSubdgroupe = value
      End If
    End Set
  End Property

  Public Property Type As Weldarex.AlroTo.GED.TypeSubdivisionEtSubdGroupe.TypeDeSubdivision
    Get
      Return Me.m_type
    End Get
    Set(ByVal value As Weldarex.AlroTo.GED.TypeSubdivisionEtSubdGroupe.TypeDeSubdivision)
      If (Me.m_type <> value) Then
        Me.m_type = value
      End If
    End Set
  End Property

  Public ReadOnly Property TypeAffiche As String
    Get
      ' Computed from m_type on every read and never cached.
      Return Weldarex.AlroTo.GED.TypeSubdivisionEtSubdGroupe.ChercherDescriptionTypeSubdivision(Me.m_type)
    End Get
  End Property

  Public Property Titre As String
    Get
      Return m_titre
    End Get
    Set(ByVal value As String)
      If (m_titre <> value) Then
        m_titre = value
      End If
    End Set
  End Property

  Public Property SubdGroupeDesc As String
    Get
      Return m_SubdGroupeDesc
    End Get
    Set(ByVal value As String)
      If (m_SubdGroupeDesc <> value) Then
        m_SubdGroupeDesc = value
      End If
    End Set
  End Property
#End Region

  Public Shared Function GetIDAL(ByVal objSession As Commun.DAL.DALSession) As Weldarex.AlroTo.GED.DAL.ISubdivisionDAL
    Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "subdivision"), DAL.ISubdivisionDAL)
  End Function

  Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
    GetIDAL(objSession).SupprimerUneSubdivision(Me.IdSubdivision)
  End Sub

  Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
    ' Id 0 means not yet stored: a new Subdivision() is inserted, while one with IdSubdivision 7
    ' is updated.
    If Me.IdSubdivision <> 0 Then
      GetIDAL(objSession).MettreAJourUneSubdivision(Me)
    Else
      GetIDAL(objSession).InsererUneSubdivision(Me)
    End If
  End Sub

  ''' <summary>
  ''' Returns whatever the DAL of the given session yields for id.
  ''' </summary>
  Public Shared Function GetSubdivision(ByVal id As Long, ByVal objSession As Commun.DAL.DALSession) As Subdivision
    Return GetIDAL(objSession).ObtenirUneSubdivision(id)
  End Function

  ''' <summary>
  ''' Filters on the subdivision code, the agreement and the type together.
  ''' </summary>
  Public Shared Function ObtenirSubdivisionListByCode(ByVal codeSubdivision As String, ByVal idConvention As Long, ByVal type As GED.TypeSubdivisionEtSubdGroupe.TypeDeSubdivision, ByVal session As Commun.DAL.DALSession) As SubdivisionList
    Return GetIDAL(session).ObtenirSubdivisionListByCode(codeSubdivision, idConvention, type)
  End Function

  ''' <summary>
  ''' The entity holds no resources; Dispose only suppresses finalization.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub
End Class
