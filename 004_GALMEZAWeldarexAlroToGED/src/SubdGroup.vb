' Subdivision-group entity holding an id, owning convention id, description and subdivision type,
' which defaults to Uniforme. Each setter assigns only when the new value differs, and TypeAffiche
' derives display text from the type on every read. Save inserts when IdSubdGroup is 0 and updates
' otherwise, and Delete removes by id, both through the DAL that GetIDAL resolves under
' "subdgroupe" for the given session.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class SubdGroup
  Inherits GEDEntite
  Implements IDisposable


#Region "Attributs"

  Private m_idSubdGroup As Long = 0
  Private m_idConvention As Long = 0
  Private m_description As String = String.Empty
  Private m_type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision = TypeSubdivisionEtSubdGroupe.TypeDeSubdivision.Uniforme

#End Region

#Region "Propriétés"

  Public Property IdSubdGroup As Long
    Get
      Return Me.m_idSubdGroup
    End Get
    Set(ByVal value As Long)
      If (m_idSubdGroup <> value) Then
        m_idSubdGroup = value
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

  Public Property Description As String
    Get
      Return Me.m_description
    End Get
    Set(ByVal value As String)
      ' VB string comparison treats Nothing as equal to "", so assigning Nothing while the
      ' description is String.Empty leaves it String.Empty.
      If (m_description <> value) Then
        m_description = value
      End If
    End Set
  End Property

  Public Property Type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision
    Get
      Return Me.m_type
    End Get
    Set(ByVal value As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision)
      If (m_type <> value) Then
        m_type = value
      End If
    End Set
  End Property

  Public ReadOnly Property TypeAffiche As String
    Get
      ' Computed from the current type on each read and never stored, so it follows any change to
      ' Type.
      Return TypeSubdivisionEtSubdGroupe.ChercherDescriptionTypeSubdivision(Me.m_type)
    End Get
  End Property

#End Region

  Public Shared Function GetIDAL(ByVal objSession As Commun.DAL.DALSession) As Weldarex.AlroTo.GED.DAL.ISubdGroupeDAL
    Return CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "subdgroupe"), DAL.ISubdGroupeDAL)
  End Function

  Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
    Me.GetIDAL(objSession).SupprimerUnSubdGroupe(Me.IdSubdGroup)
  End Sub

  Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
    If Me.IdSubdGroup <> 0 Then
      Me.GetIDAL(objSession).MettreAJourUnSubdGroupe(Me)
    Else
      Me.GetIDAL(objSession).InsererUnSubdGroupe(Me)
    End If
  End Sub

  ''' <summary>
  ''' The entity holds no resources; Dispose only suppresses finalization.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub
End Class
