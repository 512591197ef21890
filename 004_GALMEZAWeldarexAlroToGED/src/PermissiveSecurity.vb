' Represents one grant of read, write and delete rights to a user or group identity on a stored
' object, and keeps a journal event in step with the stored grant. Save and Delete get the
' "PermissiveSecurity" data-access object from the session's factory. Around each write they call
' the private AjouterEvenement and SupprimerEvenement, so the journal holds an event for the
' grant, with a history line listing its granted rights. The shared functions pass their arguments
' unchanged to the same data-access object and return its result.
Imports System.Text

Public Class PermissiveSecurity
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " Fields "
    ''' <summary>
    ''' Zero until the grant is stored; Save treats zero as "insert" and any other value as
    ''' "update".
    ''' </summary>
    Private m_id As Long
    Private m_objectid As Long
    Private m_iduser As Long
    Private m_idgroup As Long
    Private m_GrantRead As Boolean
    Private m_GrantWrite As Boolean
    Private m_GrantDelete As Boolean
    Private m_ObjectTitle As String
    ''' <summary>
    ''' Used as the event title when logging, and compared with each event's TitreEntite to find the
    ''' event to delete, so changing it between Save calls breaks the match.
    ''' </summary>
    Private m_Identite As String
    ''' <summary>
    ''' Kept as a plain Integer; nothing in this class limits it to the IdentiteType values.
    ''' </summary>
    Private m_IdentiteType As Integer
#End Region

#Region " Properties "
    Public Property ID() As Long
        Get
            Return m_id
        End Get
        Set(ByVal Value As Long)
            m_id = Value
        End Set
    End Property

    Public Property ObjectId() As Long
        Get
            Return m_objectid
        End Get
        Set(ByVal Value As Long)
            m_objectid = Value
        End Set
    End Property

    Public Property IdUser() As Long
        Get
            Return m_iduser
        End Get
        Set(ByVal Value As Long)
            m_iduser = Value
        End Set
    End Property

    Public Property IdGroup() As Long
        Get
            Return m_idgroup
        End Get
        Set(ByVal Value As Long)
            m_idgroup = Value
        End Set
    End Property

    Public Property IsGrantRead() As Boolean
        Get
            Return m_GrantRead
        End Get
        Set(ByVal Value As Boolean)
            m_GrantRead = Value
        End Set
    End Property

    Public Property IsGrantWrite() As Boolean
        Get
            Return m_GrantWrite
        End Get
        Set(ByVal Value As Boolean)
            m_GrantWrite = Value
        End Set
    End Property

    Public Property IsGrantDelete() As Boolean
        Get
            Return m_GrantDelete
        End Get
        Set(ByVal Value As Boolean)
            m_GrantDelete = Value
        End Set
    End Property

    Public Property ObjectTitle() As String
        Get
            Return m_ObjectTitle
        End Get
        Set(ByVal Value As String)
            m_ObjectTitle = Value
        End Set
    End Property

    Public Property Identite() As String
        Get
            Return m_Identite
        End Get
        Set(ByVal Value As String)
            m_Identite = Value
        End Set
    End Property

    Public Property TypeIdentite() As Integer
        Get
            Return m_IdentiteType
        End Get
        Set(ByVal Value As Integer)
            m_IdentiteType = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' For a new grant (ID 0) the row is inserted and one event logged. Otherwise the row is
    ''' updated, the matching event removed and a new one logged, so the history line shows the
    ''' rights as just saved.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)

        Dim objDAL As DAL.IPermissiveSecurityDAL
        objDAL = DirectCast(DALFactory.GetDAL(objSession, "PermissiveSecurity"), DAL.IPermissiveSecurityDAL)

        If Me.ID = 0 Then

            objDAL.SavePermissiveSecurity(Me)
            Me.AjouterEvenement(Me, objSession)

        Else

            objDAL.UpdatePermissiveSecurity(Me)
            Me.SupprimerEvenement(Me, objSession)
            Me.AjouterEvenement(Me, objSession)

        End If

    End Sub

    ''' <summary>
    ''' Removes the journal event first, then deletes the row by ID; the event lookup uses ObjectId
    ''' and Identite, so both must still be set.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)

        Me.SupprimerEvenement(Me, objSession)
        GetIDAL(objSession).DeletePermissiveSecurity(Me.ID)

    End Sub

    ''' <summary>
    ''' Gets the DAL through the session's factory; DirectCast throws InvalidCastException if the
    ''' factory returns an object that does not implement IPermissiveSecurityDAL.
    ''' </summary>
    Public Shared Function GetIDAL(ByVal objSession As Commun.DAL.DALSession) As DAL.IPermissiveSecurityDAL

        Return DirectCast(DALFactory.GetDAL(objSession, "PermissiveSecurity"), DAL.IPermissiveSecurityDAL)

    End Function

    ''' <summary>
    ''' loadAllInfos is passed on as is; the DAL decides what extra data it loads for each item.
    ''' </summary>
    Public Shared Function GetAllPermissiveSecurity(ByVal objSession As Commun.DAL.DALSession, ByVal idObject As Long, ByVal loadAllInfos As Boolean) As PermissiveSecurityList
        Return GetIDAL(objSession).GetAllPermissiveSecurity(idObject, loadAllInfos)
    End Function

    Public Shared Function GetPermissiveSecurity(ByVal objSession As Commun.DAL.DALSession, ByVal idSecurity As Long, ByVal loadAllInfos As Boolean) As PermissiveSecurity
        Return GetIDAL(objSession).GetPermissiveSecurity(idSecurity, loadAllInfos)
    End Function

    ''' <summary>
    ''' How idParent, groupIds and permission combine is decided entirely by the DAL.
    ''' </summary>
    Public Shared Function HasPermissiveSecurityPermission(ByVal objSession As Commun.DAL.DALSession, ByVal idObject As Long,
        ByVal idParent As Long, ByVal idUser As Long, ByVal groupIds As List(Of Long), ByVal permission As Long) As Boolean
        Return GetIDAL(objSession).HasPermissiveSecurityPermission(idObject, idParent, idUser, groupIds, permission)
    End Function

#Region " CONSULTATION "
    ''' <summary>
    ''' Logs a SecuritePermissive event on the grant's object, titled with the identity. It then
    ''' saves a History row linked to that event by its id, whose value lists the granted rights.
    ''' </summary>
    Private Sub AjouterEvenement(ByVal securite As PermissiveSecurity, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

        Dim oEvent As Evenement
        Dim idEvent As Long
        Dim valueHistory As String = String.Empty
        Dim historique As History

        oEvent = GestionnaireEvenements.LoguerEvenement(TypeEvenement.SecuritePermissive,
            securite.ObjectId, Commun.GEDEntiteTypes.GEDObjet, securite.Identite, objSession)
        idEvent = oEvent.IdEvenement

        ' Ajout des perms dans l'historique
        historique = New History
        historique.IdColumnName = History.HistoryColumnName.ModificationSecurite

        ' Each granted right adds its localized label plus a comma. For example, read and delete
        ' give "<read>,<delete>,", which the trim below turns into "<read>,<delete>".
        If securite.IsGrantRead Then
            valueHistory = My.Resources.PermissiveSecurity.ResourceManager.GetString("GrantRead") & ","
        End If

        If securite.IsGrantWrite Then valueHistory = valueHistory & My.Resources.PermissiveSecurity.ResourceManager.GetString("GrantWrite") & ","
        If securite.IsGrantDelete Then valueHistory = valueHistory & My.Resources.PermissiveSecurity.ResourceManager.GetString("GrantDelete") & ","

        ' With no right granted the value stays empty, and the length check keeps Substring from
        ' getting a length of -1, which would throw.
        If valueHistory.Length > 0 Then valueHistory = valueHistory.Substring(0, valueHistory.Length - 1)
        historique.ColumnValue = valueHistory
        historique.ColumnTitle = My.Resources.PermissiveSecurity.ResourceManager.GetString("HistoriqueColumnTitle")
        historique.IdEvenement = idEvent
        historique.Save(objSession)

    End Sub

    ''' <summary>
    ''' Deletes the first event whose TitreEntite equals the identity, among the object's events
    ''' fetched with the fixed arguments 26 and -1.
    ''' </summary>
    Private Sub SupprimerEvenement(ByVal securite As PermissiveSecurity, ByVal ObjSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)

        Dim evenement As Evenement
        Dim colevenements As New EvenementList
        Dim idEvent As Long = 0

        ' Rechercher l'evenement
        colevenements = GEDObjet.GetListeEvenement(securite.ObjectId, 26, -1)
        ' Only the first match is taken; any later event with the same title is kept.
        For Each evenement In colevenements
            If evenement.TitreEntite = securite.Identite Then
                idEvent = evenement.IdEvenement
                Exit For
            End If
        Next
        ' When nothing matched, idEvent still holds its starting value 0, and that 0 is passed to
        ' DeleteEvenement.
        DirectCast(DALFactory.GetDAL(ObjSession, "Evenement"), DAL.IEvenementDAL).DeleteEvenement(idEvent)

    End Sub
#End Region

#Region " Dispose "
    Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region " Enumeration "
    Public Enum IdentiteType As Integer
        USAGER = 0
        GROUPE = 1
    End Enum
#End Region

End Class

''' <summary>
''' Collection type returned by GetAllPermissiveSecurity; sorting and binding behavior come from
''' SortableBindingList.
''' </summary>
Public Class PermissiveSecurityList
    Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of PermissiveSecurity)
End Class
