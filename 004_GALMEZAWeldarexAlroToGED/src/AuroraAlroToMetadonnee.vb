' AuroraAlroToMetadonnee is a persisted entity that describes one metadata field tied to a link,
' with a title, a type, a size, a required flag and a model id. Its shared Fetch methods and its
' Save and Delete overrides all go through GetGroupeDAL, which resolves the data-access object
' from the caller's session, so every call needs an open DALSession. Save chooses between insert
' and update from Id. JsonAuroraAlroToMetadonnee carries the descriptive fields together with an
' entered value, in a flat public-field shape.
Imports System.Dynamic
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text.Json

Public Class AuroraAlroToMetadonnee
    Inherits GEDEntite
    Implements IDisposable

#Region " Attributes "
    ''' <summary>
    ''' Zero marks a record not yet stored, and Save relies on this to choose an insert.
    ''' </summary>
    Private m_id As Long = 0
    Private m_nolien As String = String.Empty
    Private m_idModeleMetadonnee As Long = 0
    Private m_obligatoire As Boolean = False
    Private m_idlien As Long = 0
    Private m_titreMetadonnee As String = String.Empty
    Private m_typeMetadonnee As String = String.Empty
    Private m_tailleMetadonnee As Integer = 0
#End Region

#Region " Properties "
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    Public Property NoLien() As String
        Get
            Return m_nolien
        End Get
        Set(ByVal value As String)
            m_nolien = value
        End Set
    End Property

    Public Property Obligatoire() As Boolean
        Get
            Return m_obligatoire
        End Get
        Set(ByVal value As Boolean)
            m_obligatoire = value
        End Set
    End Property

    Public Property IdModeleMetadonnee() As Long
        Get
            Return m_idModeleMetadonnee
        End Get
        Set(ByVal value As Long)
            m_idModeleMetadonnee = value
        End Set
    End Property

    Public Property IdLien() As Long
        Get
            Return m_idlien
        End Get
        Set(ByVal value As Long)
            m_idlien = value
        End Set
    End Property

    Public Property TitreMetadonnee() As String
        Get
            Return m_titreMetadonnee
        End Get
        Set(ByVal value As String)
            m_titreMetadonnee = value
        End Set
    End Property

    Public Property TypeMetadonnee() As String
        Get
            Return m_typeMetadonnee
        End Get
        Set(ByVal value As String)
            m_typeMetadonnee = value
        End Set
    End Property

    Public Property TailleMetadonnee() As Integer
        Get
            Return m_tailleMetadonnee
        End Get
        Set(ByVal value As Integer)
            m_tailleMetadonnee = value
        End Set
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' The caller owns the session and its lifetime; these shared methods neither open nor close
    ''' it.
    ''' </summary>
    Public Shared Function FetchAuroraAlroToMetadonneeList(ByVal session As DALSession) As SortableBindingList(Of AuroraAlroToMetadonnee)
        Return GetGroupeDAL(session).FetchAuroraAlroToMetadonneeList()
    End Function

    Public Shared Function FetchAuroraAlroToMetadonnee(ByVal session As DALSession, ByVal id As Long) As AuroraAlroToMetadonnee
        Return GetGroupeDAL(session).FetchAuroraAlroToMetadonnee(id)
    End Function

    ''' <summary>
    ''' Returns the metadata fields belonging to one link, selected by its numeric id rather than
    ''' NoLien.
    ''' </summary>
    Public Shared Function FetchAuroraAlroToMetadonneeListByLien(ByVal session As DALSession, ByVal idLien As Long) As SortableBindingList(Of AuroraAlroToMetadonnee)
        Return GetGroupeDAL(session).FetchAuroraAlroToMetadonneeListByLien(idLien)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " DB functions "
    ''' <summary>
    ''' Deletes by the current Id, so an unsaved record passes 0 to the DAL.
    ''' </summary>
    Public Overrides Sub Delete(ByVal session As DALSession)
        GetGroupeDAL(session).DeleteAuroraAlroToMetadonnee(Id)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        Dim dal As DAL.IAuroraAlroToMetadonneeDAL = GetGroupeDAL(session)

        ' Id 0 takes the insert path; any other value updates the existing row with that Id.
        If Id = 0 Then
            dal.SaveAuroraAlroToMetadonnee(Me)
        Else
            dal.UpdateAuroraAlroToMetadonnee(Me)
        End If
    End Sub

    ''' <summary>
    ''' The key string must match the name the factory registers, and DirectCast throws
    ''' InvalidCastException when the returned object does not implement IAuroraAlroToMetadonneeDAL.
    ''' </summary>
    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As DAL.IAuroraAlroToMetadonneeDAL
        Return DirectCast(DALFactory.GetDAL(session, "AuroraAlroToMetadonneee"), DAL.IAuroraAlroToMetadonneeDAL)
    End Function
#End Region
End Class

#Region "Class JsonAuroraAlroToMetadonnee"
''' <summary>
''' Holds the entity's title, type, size and required flag without its ids, plus ValeurMetadonnee
''' for the value entered for the field. Its members are public fields rather than properties.
''' </summary>
Public Class JsonAuroraAlroToMetadonnee
    Public Obligatoire As Boolean                 'boolean 
    Public TitreMetadonnee As String            'label
    Public TypeMetadonnee As String             'text, liste, date
    Public TailleMetadonnee As Integer
    Public ValeurMetadonnee As String

End Class
#End Region
