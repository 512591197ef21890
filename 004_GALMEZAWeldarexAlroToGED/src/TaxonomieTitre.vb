' Represents a stored taxonomy title with a name and a JSON text kept as a raw string, never
' parsed in this class. The shared fetch methods load all titles or one by id. Save inserts when
' Id is 0 and updates otherwise, and Delete removes by Id. Each goes through the
' ITaxonomieTitreDAL resolved from the session under "taxonomietitre".
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class TaxonomieTitre
    Inherits GEDEntite
    Implements IDisposable


#Region " Variables "

    ' Locals
    Private m_id As Long = 0
    Private m_nom As String = String.Empty
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a new title reads back "" from JsonValue
    ''' until it is set.
    ''' </summary>
    Private m_jsonValue As String = String.Empty

#End Region

#Region " Propriétés "


    ''' <summary>
    ''' Retourne ou assigne la clé primaire.
    ''' </summary>
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property


    ''' <summary>
    ''' Retourne ou assigne la valeur du nom.
    ''' </summary>
    Public Property Nom() As String
        Get
            Return m_nom
        End Get
        Set(ByVal Value As String)
            m_nom = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur du JsonValue.
    ''' </summary>
    Public Property JsonValue() As String
        Get
            Return m_jsonValue
        End Get
        Set(ByVal Value As String)
            m_jsonValue = Value
        End Set
    End Property


#End Region


#Region "Méthodes Partagées"

    Public Shared Function FetchTaxonomieTitreList(ByVal session As DALSession) As SortableBindingList(Of TaxonomieTitre)
        Return GetGroupeDAL(session).FetchTaxonomieTitreList()
    End Function


    Public Shared Function FetchTaxonomieTitre(ByVal session As DALSession, ByVal id As Long) As TaxonomieTitre
        Return GetGroupeDAL(session).FetchTaxonomieTitre(id)
    End Function

#End Region


#Region " Méthodes D'accès au données "

    Public Overrides Sub Delete(ByVal session As DALSession)
        GetGroupeDAL(session).DeleteTaxonomieTitre(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dal As ITaxonomieTitreDAL = GetGroupeDAL(session)
        ' Id 0 marks a title not yet stored, so it is inserted; a nonzero Id updates that row.
        If Me.Id = 0 Then
            dal.SaveTaxonomieTitre(Me)
        Else
            dal.UpdateTaxonomieTitre(Me)
        End If
    End Sub

    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As ITaxonomieTitreDAL
        Return CType(DALFactory.GetDAL(session, "taxonomietitre"), ITaxonomieTitreDAL)
    End Function

#End Region

    ''' <summary>
    ''' Only suppresses finalization; it releases nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub
End Class
