' Declares the data-access contract for Circulation records: fetch one by id, create, update and
' delete a whole Circulation, and list or single-record queries keyed by a convention id or a type
' id.
Imports System.Collections.Generic

Namespace DAL
  Public Interface ICirculationDAL

    Function ObtenirUneCirculation(ByVal id As Long) As Circulation
    Sub SupprimerUneCirculation(ByVal unite As Circulation)
    Sub CreerUneCirculation(ByVal unite As Circulation)
    Function GetListeCirculation() As List(Of Circulation)
    ''' <summary>
    ''' Overload of the parameterless list, narrowed to one convention id.
    ''' </summary>
    Function GetListeCirculation(ByVal idConvention As Long) As List(Of Circulation)
    Sub MettreAJourUneCirculation(ByVal unite As Circulation)
    Function ChercherListeCirculationPar(ByVal idType As Long) As List(Of Circulation)
    Function ChercherListeActiveCirculationPar(ByVal idType As Long) As List(Of Circulation)
    Function GetDernierEmprunt(ByVal idType As Long) As Circulation
    Function EstEmpruntable(ByVal idType As Long) As Boolean
    Function GetDerniereActiveCirculation(ByVal idType As Long) As Circulation
    Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As List(Of Circulation)
    ''' <summary>
    ''' These three share one signature and return an untyped ArrayList, so callers must cast each
    ''' element.
    ''' </summary>
    Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
    Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
    Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As System.Collections.ArrayList
  End Interface
End Namespace
