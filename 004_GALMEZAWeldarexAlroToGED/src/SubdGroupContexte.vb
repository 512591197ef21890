' Forwards subdivision-group operations to one ISubdGroupeDAL and adds the classification-code
' list step to insert and update. Every constructor ends in Init, which stores the session and the
' DAL; only the parameterless one opens the session itself and marks it for release in Dispose.
' The shared methods take an explicit session and resolve their own DAL through SubdGroup.GetIDAL,
' so they need no context instance.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Context over the subdivision group DAL. Dispose releases only the session the parameterless
''' constructor opened; a session passed in remains the caller's responsibility.
''' </summary>
Public Class SubdGroupContexte
  Implements IDisposable

#Region "Variables Membres"

  Private m_oSession As Commun.DAL.DALSession
  Private m_iSubdGroup As Weldarex.AlroTo.GED.DAL.ISubdGroupeDAL
  ''' <summary>
  ''' True only after the parameterless constructor runs; the other constructors leave it False.
  ''' </summary>
  Private m_autoDetruit As Boolean = False

#End Region

#Region "Construteur"

  ''' <summary>
  ''' This constructor opens its own session, and Dispose releases it.
  ''' </summary>
  Public Sub New()
    Dim dalFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance
    Dim oDalSession As Commun.DAL.DALSession = dalFactory.OpenSession()
    Dim iSubdGroup As DAL.ISubdGroupeDAL = CType((dalFactory.GetDAL(oDalSession, "subdGroupe")), DAL.ISubdGroupeDAL)
    Me.Init(oDalSession, iSubdGroup)
    ' Set after Init, which does not touch the flag; a later call to Init keeps it True, so
    ' Dispose would then release whichever session Init stored last.
    m_autoDetruit = True
  End Sub

  Public Sub New(ByVal oDalSession As Commun.DAL.DALSession)
    Dim iSubdGroup As Weldarex.AlroTo.GED.DAL.ISubdGroupeDAL = CType((Commun.DAL.DALFactory.GetInstance.GetDAL(oDalSession, "subdGroupe")), DAL.ISubdGroupeDAL)
    Me.Init(oDalSession, iSubdGroup)
  End Sub

  Public Sub New(ByVal oDalSession As Commun.DAL.DALSession, ByVal iSubdGroupe As Weldarex.AlroTo.GED.DAL.ISubdGroupeDAL)
    Me.Init(oDalSession, iSubdGroupe)
  End Sub

#End Region

  Public Sub Init(ByVal oDalSession As Commun.DAL.DALSession, ByVal iSubdGroupe As Weldarex.AlroTo.GED.DAL.ISubdGroupeDAL)
    m_oSession = oDalSession
    Me.m_iSubdGroup = iSubdGroupe
  End Sub

#Region "Fonctions Publiques"

  Public Function InsererUnSubdGroupe(ByVal unSubdGroupe As SubdGroup, ByVal ListIdCode As List(Of Long)) As Long
    ' The group must be inserted first because the id it returns is what the classification codes
    ' are attached to; that same id is returned.
    Dim id As Long = Me.m_iSubdGroup.InsererUnSubdGroupe(unSubdGroupe)
    'Mets a jour list Code 
    Me.m_iSubdGroup.MettreAJourListCodeClassification(id, ListIdCode)

    Return id
  End Function

  Public Function ObtenirUnSubdGroupe(ByVal id As Long) As SubdGroup
    Return Me.m_iSubdGroup.ObtenirUnSubdGroupe(id)
  End Function

  Public Function ObtenirSubdGroupeList(ByVal idconvention As Long) As SubdGroupList
    Return Me.m_iSubdGroup.ObtenirSubdGroupeList(idconvention)
  End Function

  Public Function ObtenirSubdGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As SubdGroupList
    Return Me.m_iSubdGroup.ObtenirSubdGroupeListBy(typeSearch, textSearch, idconvention)
  End Function

  Public Sub MettreAJourUnSubdGroupe(ByVal unSubdGroupe As SubdGroup, ByVal ListIdCode As List(Of Long))
    ' The code list is keyed on unSubdGroupe.IdSubdGroup, so the group must already carry its
    ' stored id when passed in.
    Me.m_iSubdGroup.MettreAJourUnSubdGroupe(unSubdGroupe)
    Me.m_iSubdGroup.MettreAJourListCodeClassification(unSubdGroupe.IdSubdGroup, ListIdCode)
  End Sub

  Public Sub SupprimerUnSubdGroupe(ByVal idSubdGroupe As SubdGroup)
    ' Only the group's IdSubdGroup reaches the DAL.
    Me.m_iSubdGroup.SupprimerUnSubdGroupe(idSubdGroupe.IdSubdGroup)
  End Sub

  Public Function GetCodeClassificationList(ByVal IdSubdGroup As Long) As CodeClassificationList
    Return m_iSubdGroup.ObtenirListeCodeClassification(IdSubdGroup)
  End Function

  ''' <summary>
  ''' Uses the DAL of the given session rather than this context's, and returns the DAL's list as a
  ''' SortableBindingList.
  ''' </summary>
  Public Shared Function ObtenirSubdGroupListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal session As Commun.DAL.DALSession) As Commun.SortableBindingList(Of SubdGroup)
    Return (SubdGroup.GetIDAL(session)).ObtenirSubdGroupeListBy(typeSearch, textSearch, idConvention)
  End Function

  Public Shared Function ObtenirSubdGroupList(ByVal idConvention As Long, ByVal session As Commun.DAL.DALSession) As Commun.SortableBindingList(Of SubdGroup)
    Return (SubdGroup.GetIDAL(session)).ObtenirSubdGroupeList(idConvention)
  End Function

  ''' <summary>
  ''' Forwards the group id and code id pair to the DAL and returns its answer unchanged.
  ''' </summary>
  Public Function IsCodeClassificationAssociateWithCalendrier(ByVal idGroupeSubdivision As Long, ByVal idCodeClassification As Long) As Boolean
    Return m_iSubdGroup.IsCodeClassificationAssociateWithCalendrier(idGroupeSubdivision, idCodeClassification)
  End Function

#End Region

  ''' <summary>
  ''' Releases the session opened by the parameterless constructor, once; a session passed in is
  ''' left open.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If m_autoDetruit Then
      m_autoDetruit = False
      m_oSession.Dispose()
    End If
    GC.SuppressFinalize(Me)
  End Sub

End Class
