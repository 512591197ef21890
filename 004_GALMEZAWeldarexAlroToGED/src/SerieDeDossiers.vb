' Folder-series entity holding an id, owning convention id, code and description, whose string
' fields start as String.Empty rather than Nothing. Save inserts when IdSerieDeDossiers is 0 and
' updates otherwise, and Delete removes by id; both go through the DAL that GetIDAL resolves under
' the key "SerieDeDossier", the same key SerieDeDossiersContexte uses.
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class SerieDeDossiers
  Inherits GEDEntite
  Implements IDisposable
#Region "Constructeur"

  Public Sub New()

  End Sub
#End Region
#Region "Variable membres"

  Private m_idSerieDeDossiers As Long = 0
  Private m_idConvention As Long = 0
  Private m_code As String = String.Empty
  Private m_description As String = String.Empty

#End Region
#Region "Accesseurs en lecture ecriture "

  Public Property [IdSerieDeDossiers]() As Long
    Get
      Return Me.m_idSerieDeDossiers
    End Get
    Set(ByVal value As Long)
      Me.m_idSerieDeDossiers = value
    End Set
  End Property

  Public Property [IdConvention]() As Long
    Get
      Return Me.m_idConvention
    End Get
    Set(ByVal value As Long)
      Me.m_idConvention = value
    End Set
  End Property

  Public Property [Code]() As String
    Get
      Return Me.m_code
    End Get
    Set(ByVal value As String)
      Me.m_code = value
    End Set
  End Property

  Public Property [Description]() As String
    Get
      Return Me.m_description
    End Get
    Set(ByVal value As String)
      Me.m_description = value
    End Set
  End Property
#End Region

  Public Shared Function GetIDAL([objSession] As Commun.DAL.DALSession) As GED.DAL.ISerieDeDossiersDAL
    Return CType(Commun.GEDEntite.DALFactory.GetDAL([objSession], "SerieDeDossier"), GED.DAL.ISerieDeDossiersDAL)
  End Function

  Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
    SerieDeDossiers.GetIDAL(objSession).SupprimerUneSerieDeDossiers(Me.IdSerieDeDossiers)
  End Sub

  Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
    If Me.IdSerieDeDossiers <> 0 Then
      GetIDAL(objSession).MettreAJourUneSerieDeDossiers(Me)
    Else
      GetIDAL(objSession).InsererUneSerieDeDossiers(Me)
    End If
  End Sub

  ''' <summary>
  ''' The entity holds no resources; Dispose only suppresses finalization.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub

End Class
