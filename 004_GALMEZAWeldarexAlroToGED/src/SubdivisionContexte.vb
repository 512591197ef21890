' Forwards subdivision operations, including retention-rule associations, to one ISubdivisionDAL
' bound to a session. Both constructors call init with the session and the DAL from
' Subdivision.GetIDAL; the parameterless one opens the session itself. The shared methods take
' their own session and resolve a fresh DAL, so they never touch the context's state. Dispose
' releases whatever session the context holds, including one handed in by the caller.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class SubdivisionContexte
  Implements IDisposable

#Region "Variables Membres"
  Dim m_oSession As Commun.DAL.DALSession
  Dim m_iSubdivision As Weldarex.AlroTo.GED.DAL.ISubdivisionDAL
#End Region

#Region "Construteurs"

  Public Sub New()
    Dim oDalSession As Commun.DAL.DALSession = Commun.DAL.DALFactory.GetInstance.OpenSession()
    Me.init(oDalSession, Subdivision.GetIDAL(oDalSession))
  End Sub

  ''' <summary>
  ''' A session passed here is disposed by this context's Dispose, so the caller cannot keep using
  ''' it after disposing the context.
  ''' </summary>
  Public Sub New(ByVal oDalSession As Commun.DAL.DALSession)
    Me.init(oDalSession, Subdivision.GetIDAL(oDalSession))
  End Sub

#End Region

  ''' <summary>
  ''' Public, so a caller can rebind the context to another session and DAL; Dispose then releases
  ''' the session bound last.
  ''' </summary>
  Public Sub init(ByVal oDalSession As Commun.DAL.DALSession, ByVal iSubdivision As Weldarex.AlroTo.GED.DAL.ISubdivisionDAL)
    m_oSession = oDalSession
    m_iSubdivision = iSubdivision
  End Sub

#Region "Fonctions Publiques"
  ''' <summary>
  ''' Returns the id the DAL reports for the inserted subdivision.
  ''' </summary>
  Public Function insererUneSubdivision(ByVal NewSubdivision As Subdivision) As Long
    Return m_iSubdivision.InsererUneSubdivision(NewSubdivision)
  End Function

  Public Function ObtenirUneSubdivision(ByVal id As Long) As Subdivision
    Return m_iSubdivision.ObtenirUneSubdivision(id)
  End Function

  Public Function ObtenirUneSubdivisionList(ByVal idConvention As Long) As SubdivisionList
    Return m_iSubdivision.ObtenirUneSubdivisionList(idConvention)
  End Function

  Public Function ObtenirUneSubdivisionListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As SubdivisionList
    Return m_iSubdivision.ObtenirUneSubdivisionListBy(typeSearch, textSearch, idconvention)
  End Function

#End Region

#Region "Fonctions partagées"
  Public Shared Function ObtenirUneSubdivisionList(ByVal idConvention As Long, ByVal session As Commun.DAL.DALSession) As SubdivisionList
    Return (Subdivision.GetIDAL(session)).ObtenirUneSubdivisionList(idConvention)
  End Function

  ''' <summary>
  ''' This overload and the next differ only in argument order: here the Long after the type is a
  ''' classification-code id, while in the next the Long before the type is a convention id.
  ''' </summary>
  Public Shared Function ObtenirSubDivisionListPar(ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision, ByVal codeClassifID As Long, ByVal session As Commun.DAL.DALSession) As SubdivisionList
    Return (Subdivision.GetIDAL(session)).ObtenirSubdivisionListPar(type, codeClassifID)
  End Function

  Public Shared Function ObtenirSubDivisionListPar(ByVal idconvention As Long, ByVal type As TypeSubdivisionEtSubdGroupe.TypeDeSubdivision, ByVal session As Commun.DAL.DALSession) As SubdivisionList
    Return (Subdivision.GetIDAL(session)).ObtenirSubdivisionListPar(idconvention, type)
  End Function

  Public Sub MettreAJourUneSubdivision(ByVal oSubdivision As Subdivision)
    Me.m_iSubdivision.MettreAJourUneSubdivision(oSubdivision)
  End Sub

  Public Sub SupprimerUneSubdivision(ByVal oSubdivision As Subdivision)
    Me.m_iSubdivision.SupprimerUneSubdivision(oSubdivision.IdSubdivision)
  End Sub

  Public Shared Function ObtenirSubdvisionList(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal session As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Subdivision)
    Return (Subdivision.GetIDAL(session)).ObtenirUneSubdivisionListBy(typeSearch, textSearch, idConvention)
  End Function

  Public Shared Function GetIntervalSubdivisions(ByVal objSession As Commun.DAL.DALSession, ByVal fromSubd As String, ByVal toSubd As String, ByVal typeSubd As String, ByVal idConvList As List(Of Long)) As Generic.List(Of String)
    ' Resolves the DAL through GEDEntite's factory under "Subdivision" rather than through
    ' GetIDAL, then forwards the from and to bounds, the type string and the convention ids
    ' unchanged.
    Return (CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Subdivision"), Weldarex.AlroTo.GED.DAL.ISubdivisionDAL)).GetIntervalSubdivisions(fromSubd, toSubd, typeSubd, idConvList)
  End Function

  Public Shared Function GetRegleConservationList(ByVal IdSubdivision As Long, ByVal session As Commun.DAL.DALSession) As RegleConservationList
    Return (Subdivision.GetIDAL(session)).ObtenirRegleConservationList(IdSubdivision)
  End Function

  Public Sub MettreAjourRegleConservationList(ByVal IdSubdivision As Long, ByVal listIdRegle As List(Of Long))
    ' The whole list of rule ids for the subdivision goes to the DAL in one call.
    m_iSubdivision.MettreAjourRegleConservationList(IdSubdivision, listIdRegle)
  End Sub

  Public Function IsRegleConservationAssociateWithCalendrier(ByVal idSubdivision As Long, ByVal idregle As Long) As Boolean
    Return m_iSubdivision.IsRegleConservationAssociateWithCalendrier(idSubdivision, idregle)
  End Function


#End Region

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The guard means a context with no session only suppresses finalization.
    If (Not m_oSession Is Nothing) Then
      m_oSession.Dispose()
    End If

    GC.SuppressFinalize(Me)
  End Sub
End Class
