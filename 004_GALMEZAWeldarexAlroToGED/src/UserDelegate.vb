' UserAbsence holds a period between two dates for a user id, and UserDelegate links a user id to
' a delegate id with a rank and a name. Each resolves its DAL from the factory, under
' "UserAbsence" or "UserDelegate", on a session the caller supplies, and never opens a session
' itself. The SaveAll methods replace a user's whole set in three steps: they optionally read the
' stored set for history, delete every stored row for that user, and then save each item of the
' new list stamped with the user id. IsUserAbsent builds on GetAllUserAbsence to tell whether the
' current day falls inside any stored period.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration

Public Class UserAbsence
    Inherits GEDEntite

#Region " Champs semistatiques "

    Private m_id As Long
    Private m_idUsager As Long
    ''' <summary>
    ''' Both dates keep their time of day, but IsUserAbsent compares only their Date parts, so the
    ''' bounds act as whole days and both ends are included.
    ''' </summary>
    Private m_dateDebut As DateTime
    Private m_dateFin As DateTime

#End Region

#Region "Proprietés"


#Region "Identifiant"
    Public Property Id() As Long
        Get
            Return Me.m_id
        End Get
        Set(ByVal value As Long)
            Me.m_id = value
        End Set
    End Property
#End Region

#Region "ID User"
    Public Property IdUsager() As Long
        Get
            Return Me.m_idUsager
        End Get
        Set(ByVal value As Long)
            Me.m_idUsager = value
        End Set
    End Property
#End Region

#Region "Date debut"
    Public Property DateDebut() As DateTime
        Get
            Return Me.m_dateDebut
        End Get
        Set(ByVal value As DateTime)
            Me.m_dateDebut = value
        End Set
    End Property
#End Region

#Region "Date de fin"
    Public Property DateFin() As DateTime
        Get
            Return Me.m_dateFin
        End Get
        Set(ByVal value As DateTime)
            Me.m_dateFin = value
        End Set
    End Property
#End Region


#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' A default absence starts and ends at the moment of construction, so IsUserAbsent treats it
    ''' as covering that day only.
    ''' </summary>
    Public Sub New()
        Me.Id = 0
        Me.IdUsager = 0
        Me.DateDebut = DateTime.Now
        Me.DateFin = DateTime.Now
    End Sub

    Public Sub New(ByVal ID As Long, ByVal IdUsager As Long, ByVal dateDebut As DateTime, ByVal dateFin As DateTime)
        Me.Id = ID
        Me.IdUsager = IdUsager
        Me.DateDebut = dateDebut
        Me.DateFin = dateFin
    End Sub

#End Region

#Region "Méthodes"
    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IUserAbsenceDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserAbsence"), IUserAbsenceDAL)

        ' SaveUserAbsence receives the whole object, including Id; SaveAllUserAbsence calls this
        ' after deleting all the user's rows, with IdUsager already overwritten.
        idal.SaveUserAbsence(Me)
    End Sub

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' The DAL's list is returned as is; IsUserAbsent reads Count on it directly.
    ''' </summary>
    Public Shared Function GetAllUserAbsence(ByVal IdUsager As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of UserAbsence)
        Dim idal As IUserAbsenceDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserAbsence"), IUserAbsenceDAL)
        Return idal.GetAllUserAbsence(IdUsager)
    End Function

    Public Shared Sub DeleteAllUserAbsence(ByVal IdUsager As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IUserAbsenceDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserAbsence"), IUserAbsenceDAL)
        idal.DeleteAllUserAbsence(IdUsager)
    End Sub

    'méthode pour sauvegarder les périodes d'absence d'un utilisateur
    Public Shared Sub SaveAllUserAbsence(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal IdUsager As Long, ByVal list As SortableBindingList(Of UserAbsence), ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)
        'obtenir toutes les absences de cet utilisateur
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            Dim oListSortableOUD As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UserAbsence) = GetAllUserAbsence(IdUsager, objSession)
        End If

        'effacer toutes les absences de cet utilisateur
        DeleteAllUserAbsence(IdUsager, objSession)

        'sauvegarder
        For Each d As UserAbsence In list
            ' IdUsager is overwritten on every item, so the whole list is saved under the user
            ' being edited whatever each item held; for example, an item created with IdUsager 0
            ' is saved with the caller's id.
            d.IdUsager = IdUsager
            d.Save(objSession)
        Next

    End Sub

    Public Shared Function IsUserAbsent(idUser As Long, objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As Boolean
        Dim absences As SortableBindingList(Of UserAbsence)
        absences = GetAllUserAbsence(idUser, objSession)
        Dim result As Boolean = False

        ' An empty list returns False at once; otherwise the loop stops at the first period that
        ' matches.
        If absences.Count > 0 Then
            For Each curUserAbsence As UserAbsence In absences
                ' The comparison is inclusive and uses dates only. For a period from day D at
                ' 10:00 to day D+2 at 08:00, the user counts as absent at any hour of D, D+1 and
                ' D+2, but not on D+3.
                If DateTime.Now.Date >= curUserAbsence.DateDebut.Date AndAlso DateTime.Now.Date <= curUserAbsence.DateFin.Date Then
                    result = True
                    Exit For
                End If
            Next
        Else
            Return False
        End If


        Return result
    End Function

#End Region

End Class
Public Class UserDelegate
    Inherits GEDEntite

#Region " Champs semistatiques "

    Private m_userid As Long
    Private m_delegateID As Long
    Private m_delegateName As String
    Private m_rank As Long

#End Region

#Region "Proprietés"


    Public Property UserId() As Long
        Get
            Return Me.m_userid
        End Get
        Set(ByVal value As Long)
            Me.m_userid = value
        End Set
    End Property

#Region "NoField"

    Public Property DelegateID() As Long
        Get
            Return Me.m_delegateID
        End Get
        Set(ByVal value As Long)
            Me.m_delegateID = value
        End Set
    End Property

#End Region

#Region "Name"
    Public Property DelegateName() As String
        Get
            Return Me.m_delegateName
        End Get
        Set(ByVal value As String)
            ' This is the only setter that marks the entity dirty, and only when the text actually
            ' changes. VB string comparison treats Nothing as an empty string, so replacing
            ' Nothing with "" does not mark it.
            If Me.m_delegateName <> value Then
                Me.m_delegateName = value
                Me.MarkDirty(True)
            End If
        End Set
    End Property
#End Region

#Region "position"
    Public Property Rank() As Long
        Get
            Return Me.m_rank
        End Get
        Set(ByVal value As Long)
            Me.m_rank = value
        End Set
    End Property
#End Region
#End Region

#Region "Constructeurs"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The name and UserId stay unset; SaveAllUserDelegate fills UserId before saving.
    ''' </summary>
    Public Sub New(ByVal delegateID As Long, ByVal rank As Long)
        Me.DelegateID = delegateID
        Me.Rank = rank
    End Sub

#End Region

#Region "Méthodes"
    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IUserDelegateDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserDelegate"), IUserDelegateDAL)

        idal.SaveUserDelegate(Me)
    End Sub

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Throw New NotImplementedException
    End Sub

    Public Shared Function GetAllUserDelegate(ByVal userId As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of UserDelegate)
        Dim idal As IUserDelegateDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserDelegate"), IUserDelegateDAL)
        ' Makes the same DAL call as the three-argument overload, with 0 as the delegate id;
        ' GetAllDelegate instead passes 0 as the user id.
        Return idal.GetAllUserDelegate(userId, 0)
    End Function

    Public Shared Function GetAllUserDelegate(ByVal userId As Long, ByVal delegateID As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of UserDelegate)
        Dim idal As IUserDelegateDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserDelegate"), IUserDelegateDAL)
        Return idal.GetAllUserDelegate(userId, delegateID)
    End Function

    Public Shared Sub DeleteAllUserDelegate(ByVal userId As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim idal As IUserDelegateDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserDelegate"), IUserDelegateDAL)
        idal.DeleteAllUserDelegate(userId)
    End Sub

    'gestion historique profil
    Public Shared Sub SaveAllUserDelegate(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal userId As Long, ByVal list As SortableBindingList(Of UserDelegate), ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)
        'obtenir tous les délégués de cet utilisateur
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Runs when the ConserverHistoriqueDetaille setting is absent, empty (VB's = Nothing
            ' also matches an empty string) or exactly "TRUE"; a value of "true" or "FALSE" skips
            ' it. The stored delegates must be read here, before DeleteAllUserDelegate below, so
            ' the history check can still see them.
            Dim oListSortableOUD As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UserDelegate) = GetAllUserDelegate(userId, objSession)
            ' VerificationModificationUserDelegate receives the stored list first and the incoming
            ' list second.
            objProfileUserHistoUtils.VerificationModificationUserDelegate(objSession, oListSortableOUD, list)
        End If

        'effacer tous les délégués de cet utilisateur
        DeleteAllUserDelegate(userId, objSession)
        'sauvegarder
        For Each d As UserDelegate In list
            ' Each delegate is saved under userId whatever it held before; if the list is empty,
            ' the user ends with no delegates, since the delete above has already run.
            d.UserId = userId
            d.Save(objSession)
        Next

    End Sub

    Public Shared Function GetAllDelegate(ByVal delegateID As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As SortableBindingList(Of UserDelegate)
        Dim idal As IUserDelegateDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UserDelegate"), IUserDelegateDAL)
        Return idal.GetAllUserDelegate(0, delegateID)
    End Function
#End Region

End Class
