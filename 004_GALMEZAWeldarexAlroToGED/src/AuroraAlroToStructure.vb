Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' One line of a link structure: a Niveau with a fixed text and a variable, attached to its link
''' through IdLien.
''' </summary>
Public Class AuroraAlroToStructure
    Inherits GEDEntite
    Implements IDisposable


#Region " Variables "

    ' Locals
    Private m_id As Long = 0
    Private m_nolien As String = String.Empty
    Private m_niveau As Integer = 0
    Private m_texteFixe As String = String.Empty
    Private m_variable As String = String.Empty
    Private m_structure As String = String.Empty
    ''' <summary>
    ''' This is the value FetchAuroraAlroToStructureListByLien filters on.
    ''' </summary>
    Private m_idlien As Long = 0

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
    ''' Retourne ou assigne la valeur du nolien.
    ''' </summary>
    Public Property NoLien() As String
        Get
            Return m_nolien
        End Get
        Set(ByVal Value As String)
            m_nolien = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur du niveau.
    ''' </summary>
    Public Property Niveau() As Integer
        Get
            Return m_niveau
        End Get
        Set(ByVal value As Integer)
            ' The check only skips assigning the same value again. The stored result is the same
            ' either way.
            If value <> m_niveau Then
                m_niveau = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur du TexteFixe.
    ''' </summary>
    Public Property TexteFixe() As String
        Get
            Return m_texteFixe
        End Get
        Set(ByVal Value As String)
            m_texteFixe = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne la valeur de la Variable.
    ''' </summary>
    Public Property Variable() As String
        Get
            Return m_variable
        End Get
        Set(ByVal Value As String)
            m_variable = Value
        End Set
    End Property

    ''' <summary>
    ''' Retourne ou assigne l'id du lien.
    ''' </summary>
    Public Property IdLien() As Long
        Get
            Return m_idlien
        End Get
        Set(ByVal Value As Long)
            m_idlien = Value
        End Set
    End Property

#End Region


#Region "Méthodes Partagées"

    Public Shared Function FetchAuroraAlroToStructureList(ByVal session As DALSession) As SortableBindingList(Of AuroraAlroToStructure)
        Return GetGroupeDAL(session).FetchAuroraAlroToStructureList()
    End Function


    Public Shared Function FetchAuroraAlroToStructure(ByVal session As DALSession, ByVal id As Long) As AuroraAlroToStructure
        Return GetGroupeDAL(session).FetchAuroraAlroToStructure(id)
    End Function

    ''' <summary>
    ''' Returns the rows whose IdLien equals idLien, in the order the data layer returns them.
    ''' </summary>
    Public Shared Function FetchAuroraAlroToStructureListByLien(ByVal session As DALSession, ByVal idLien As Long) As SortableBindingList(Of AuroraAlroToStructure)
        Return GetGroupeDAL(session).FetchAuroraAlroToStructureListByLien(idLien)
    End Function


#End Region


#Region " Méthodes D'accès au données "
    ''' <summary>
    ''' Nothing is released here. Finalization is only suppressed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

    Public Overrides Sub Delete(ByVal session As DALSession)
        GetGroupeDAL(session).DeleteAuroraAlroToStructure(Me.Id)
    End Sub

    ''' <summary>
    ''' Id 0 inserts a new row, and any other Id updates the existing one.
    ''' </summary>
    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dal As IAuroraAlroToStructureDAL = GetGroupeDAL(session)
        If Me.Id = 0 Then
            dal.SaveAuroraAlroToStructure(Me)
        Else
            dal.UpdateAuroraAlroToStructure(Me)
        End If
    End Sub

    ''' <summary>
    ''' The key must resolve to an IAuroraAlroToStructureDAL, or the cast throws.
    ''' </summary>
    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IAuroraAlroToStructureDAL
        Return CType(DALFactory.GetDAL(session, "AuroraAlroToStructure"), IAuroraAlroToStructureDAL)
    End Function

#End Region

End Class
