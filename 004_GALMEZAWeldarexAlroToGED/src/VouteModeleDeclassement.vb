' An entity holding an Id and a Modele text. Its shared fetch methods and its Save and Delete
' overrides all delegate to the IVouteModeleDeclassementDAL that the factory returns for the key
' "voutemodeledeclassement". Save chooses between insert and update by Id, where zero means the
' record is not stored yet.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class VouteModeleDeclassement
    Inherits Commun.GEDEntite
    Implements IDisposable

#Region "Properties"

    ''' <summary>
    ''' Identifiant du modele 
    ''' </summary>
    Private m_id As Long = 0
    Public Property Id() As Long
        Get
            Return m_id
        End Get
        Set(ByVal value As Long)
            m_id = value
        End Set
    End Property

    ''' <summary>
    ''' Modele
    ''' </summary>
    Private m_modele As String = String.Empty
    Public Property Modele() As String
        Get
            Return m_modele
        End Get
        Set(ByVal value As String)
            m_modele = value
        End Set
    End Property

#End Region

#Region "Constructor & Dispose"

    ''' <summary>
    ''' No resources are released; the call only suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Methods"

    Public Shared Function FetchVouteModeleDeclassementList(ByVal session As DALSession) As SortableBindingList(Of VouteModeleDeclassement)
        Return GetGroupeDAL(session).FetchVouteModeleDeclassementList
    End Function

    Public Shared Function FetchVouteModeleDeclassement(ByVal session As DALSession, ByVal idModele As Long) As VouteModeleDeclassement
        Return GetGroupeDAL(session).FetchVouteModeleDeclassement(idModele)
    End Function

    Public Overrides Sub Delete(ByVal session As DALSession)
        ' Deletes by the current Id; for an unsaved instance with Id 0, the DAL receives 0.
        GetGroupeDAL(session).DeleteVouteModeleDeclassement(Me.Id)
    End Sub

    Public Overrides Sub Save(ByVal session As DALSession)
        With GetGroupeDAL(session)
            ' For example, Id 0 calls SaveVouteModeleDeclassement, while Id 42 calls
            ' UpdateVouteModeleDeclassement.
            If Me.Id = 0 Then
                .SaveVouteModeleDeclassement(Me)
            Else
                .UpdateVouteModeleDeclassement(Me)
            End If
        End With
    End Sub

    Private Shared Function GetGroupeDAL(ByVal session As DALSession) As IVouteModeleDeclassementDAL
        ' DirectCast throws InvalidCastException if the factory returns an object that does not
        ' implement this interface.
        Return DirectCast(DALFactory.GetDAL(session, "voutemodeledeclassement"), IVouteModeleDeclassementDAL)
    End Function

#End Region

End Class
