' Wraps one database session and one kind-specific circulation DAL behind loan-level operations.
' The constructor opens the session, but Init must supply the ICirculationDAL before any other
' method runs, since every operation goes through it. InitialiserCirculation loads the previous
' loan and the latest active circulation into a unit, and ValidateEtats relies on these. It should
' therefore run before CreerUneCirculation or MettreAJourUneCirculation. Dispose closes the
' session.
Imports Microsoft.VisualBasic
Imports System
Imports System.Security.Principal
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Public Class CirculationContexte
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor and closed by Dispose; DBSession hands out this same session.
    ''' </summary>
    Private m_oSession As DALSession
    ''' <summary>
    ''' Nothing until Init runs.
    ''' </summary>
    Private m_icirculation As DAL.ICirculationDAL


#Region "Constructeur"
    Public Sub New()

        Dim ldalFactory As DALFactory = DALFactory.GetInstance()
        m_oSession = ldalFactory.OpenSession()
    End Sub
#End Region

    'Initialiser avec le bon type de circulation ( DossierPhysique,ContenuSommaire,DocumentPhyiqueCirculation)
    Public Sub Init(ByVal icircul As DAL.ICirculationDAL)
        m_icirculation = icircul
    End Sub
    Public ReadOnly Property DBSession() As DALSession

        Get
            Return m_oSession
        End Get

    End Property

#Region "Fonction libre"

    Public Sub InitialiserCirculation(ByVal unite As Circulation)
        ' Both lookups use IdType, so the unit's item id must be set first.
        unite.DernierEmprunt = m_icirculation.GetDernierEmprunt(unite.IdType)
        unite.DernierReservation = m_icirculation.GetDerniereActiveCirculation(unite.IdType)
    End Sub

    Public Function EstEmpruntable(ByVal unite As Circulation) As Boolean
        Dim ok As Boolean = True
        ' Only a borrow needs the DAL check; reservations, returns and cancellations are always
        ' allowed here.
        If unite.ReservationEmprunt = Circulation.ETATRESERVATION.EMPRUNTE Then
            ok = m_icirculation.EstEmpruntable(unite.IdType)
        End If
        Return ok
    End Function

    Public Function ObtenirListCirculation() As CirculationListe

        ' Copied into a CirculationListe so the result has the sortable binding list type.
        Dim lcirculations As IList(Of Circulation) = m_icirculation.GetListeCirculation()
        Dim lcirculationlist As New CirculationListe()
        For Each c As Circulation In lcirculations
            lcirculationlist.Add(c)
        Next c
        Return lcirculationlist
    End Function

    Public Function ObtenirListActiveCirculationBy(ByVal idType As Long) As List(Of Circulation)
        Return m_icirculation.ChercherListeActiveCirculationPar(idType)
    End Function
    Public Function ObtenirListCirculationBy(ByVal id As Long) As List(Of Circulation)
        Return m_icirculation.ChercherListeCirculationPar(id)
    End Function


    Public Sub MettreAJourUneCirculation(ByVal unite As Circulation)
        ' Validation runs here instead of through Save, and an invalid unit is silently not
        ' written; callers read IsValid to find out.
        unite.ValidateEtats()
        If unite.IsValid Then
            m_icirculation.MettreAJourUneCirculation(unite)
        End If
    End Sub

    Public Sub CreerUneCirculation(ByVal unite As Circulation)
        ' Same rule as the update: a closing state is stamped and moved to history before
        ' insertion, while an open one must pass every check.
        unite.ValidateEtats()
        If unite.IsValid Then
            m_icirculation.CreerUneCirculation(unite)
        End If
    End Sub

    Function ObtenirUneCirculation(ByVal idCirculation As Long) As Circulation
        Return m_icirculation.ObtenirUneCirculation(idCirculation)
    End Function

    Sub SupprimerUneCirculationId(ByVal id As Long)
        Dim unitCircul As Circulation
        unitCircul = m_icirculation.ObtenirUneCirculation(id)
        ' An unknown id is ignored instead of raising an error.
        If Not unitCircul Is Nothing Then
            m_icirculation.SupprimerUneCirculation(unitCircul)
        End If
    End Sub

    Function ChercherDerniereReservation(ByVal typeId As Long) As Circulation
        Return m_icirculation.GetDerniereActiveCirculation(typeId)
    End Function

    Function ChercherListeHistoriqueCirculationPar(ByVal idType As Long) As SortableBindingList(Of Circulation)

        Dim lSortableBindingList As New SortableBindingList(Of Circulation)

        ' Obtenir la liste d'activité
        Dim q As Generic.List(Of Circulation) = m_icirculation.ChercherListeHistoriqueCirculation(idType)
        For Each OActi As Circulation In q
            lSortableBindingList.Add(OActi)
        Next OActi
        Return lSortableBindingList

    End Function

#End Region

#Region "membre IDisposable"
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The session is disposed only on the first call; later calls just set the flag again.
            m_oSession.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Pour supprimer l'objet disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code.  Placez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

#End Region

End Class
