' Holds one unicity-group instance: a primary key, an owner id and ListIdsModeles, a
' comma-separated string of ids. GetListGroupeUniciteMetadonneeFromInstance turns that string into
' loaded GroupeUniciteMetadonnee objects. GroupeUniciteMetadonnee.Delete scans the same string of
' each instance from FetchInstancecGrpUniciteListByModel and refuses to delete a group still
' listed there. Persistence goes through the IGrpUniciteInstanceDAL resolved from the session,
' with Save choosing insert or update from ID.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class InstanceGrpUniciteMetadonnee
    Inherits GEDEntite
    Implements IDisposable

#Region "Variables"
    'locals
    Private m_id As Long
    Private m_idProprietaire As Long
    ''' <summary>
    ''' Comma-separated ids such as "3,7"; each piece must convert with CLng, or the parsing loops
    ''' here and in GroupeUniciteMetadonnee.Delete throw.
    ''' </summary>
    Private m_listIdsModeles As String
#End Region

#Region " Propriétés "


    ''' <summary>
    ''' Retourne ou assigne la clé primaire.
    ''' </summary>
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property IdProprietaire As Long
        Get
            Return m_idProprietaire
        End Get
        Set(ByVal value As Long)
            m_idProprietaire = value
        End Set
    End Property

    Public Property ListIdsModeles As String
        Get
            Return m_listIdsModeles
        End Get
        Set(ByVal value As String)
            m_listIdsModeles = value
        End Set
    End Property


#End Region
    Private Shared Function GetInstanceDAL(ByVal session As DALSession) As IGrpUniciteInstanceDAL
        Return CType(DALFactory.GetDAL(session, "GrpUniciteInstance"), IGrpUniciteInstanceDAL)
    End Function

    Public Shared Function GetUnicityInstance(ByVal ownerId As Long, ByVal session As DALSession) As InstanceGrpUniciteMetadonnee
        Return GetInstanceDAL(session).FetchInstanceGrpUnicite(ownerId)
    End Function


    ''' <summary>
    ''' Writes one History row tagged ModificationMétadonnées, carrying this instance's ID and the
    ''' given event id, through the caller's session.
    ''' </summary>
    Public Sub ConserverHistoriqueMetaDonneeCreation(ByVal objSession As DALSession, ByVal idEvenement As Long)
        Dim objHistorique As New History
        objHistorique.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
        objHistorique.ColumnTitle = Me.ID
        objHistorique.IdEvenement = idEvenement
        objHistorique.Save(objSession)

    End Sub

    ''' <summary>
    ''' 2016-04-20 OS.2039 GetListGroupeUniciteMetadonneeFromInstance
    ''' </summary>
    Public Shared Function GetListGroupeUniciteMetadonneeFromInstance(ByVal instance As InstanceGrpUniciteMetadonnee) As List(Of GroupeUniciteMetadonnee)
        Dim listGrp As New List(Of GroupeUniciteMetadonnee)
        ' A null or empty list returns an empty list without opening a session; "3,7" gives two
        ' lookups, ids 3 then 7, added in that order.
        If Not String.IsNullOrEmpty(instance.ListIdsModeles) Then
            Dim tabids As String() = instance.ListIdsModeles.Split(","c)
            ' Opens its own session instead of taking one; the Finally disposes it even when a
            ' CLng conversion or a fetch throws.
            Dim objSession As DALSession = DALFactory.OpenSession
            Try
                For Each idGrp In tabids
                    Dim grp As GroupeUniciteMetadonnee = GroupeUniciteMetadonnee.GetGroupeMetadonnee(objSession, CLng(idGrp))
                    listGrp.Add(grp)
                Next
            Finally
                If objSession IsNot Nothing Then
                    objSession.Dispose()
                End If
            End Try
        End If
        Return listGrp
    End Function

    Public Shared Function FetchInstancecGrpUniciteListByModel(ByVal session As DALSession, ByVal idModele As Long) As List(Of InstanceGrpUniciteMetadonnee)
        Return GetInstanceDAL(session).FetchInstancecGrpUniciteListByModel(idModele)
    End Function


    Public Overrides Sub Save(ByVal objSession As DALSession)

        Dim dal As IGrpUniciteInstanceDAL = GetInstanceDAL(objSession)
        ' ID 0 means not yet stored, so the instance is inserted; any other value updates the
        ' existing row.
        If Me.ID = 0 Then
            dal.SaveInstanceGrpUnicite(Me)
        Else
            dal.UpdatInstanceGrpUnicite(Me)
        End If

    End Sub

    Public Overrides Sub Delete(ByVal objSession As DALSession)
        GetInstanceDAL(objSession).DeleteInstanceGrpUnicite(Me.ID)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
