' Represents one selectable value of a list-type metadata model, tied to it by IdModele. An
' optional disable date marks the value inactive from that point onward. Save inserts when Id is 0
' and updates otherwise. IsActiveValue looks a value up by model and text to decide whether it is
' still usable.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Public Class ModeleMetadonneeValeur
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " Membres "
    ''' <summary>
    ''' No value means the entry is never disabled.
    ''' </summary>
    Private m_DisableDate As Nullable(Of Date)
    Private m_id As Int64
    ''' <summary>
    ''' Id of the ModeleMetadonnee this value belongs to.
    ''' </summary>
    Private m_idModele As Int64
    Private m_valeur As String


#End Region

#Region " Propriétés "

    Public Property DisableDate() As Nullable(Of Date)
        Get
            Return m_DisableDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            m_DisableDate = value
        End Set
    End Property

    Public Property Id() As Int64
        Get
            Return m_id
        End Get
        Set(ByVal value As Int64)
            m_id = value
        End Set
    End Property

    Public Property IdModele() As Int64
        Get
            Return m_idModele
        End Get
        Set(ByVal value As Int64)
            m_idModele = value
        End Set
    End Property

    Public Property Valeur() As String
        Get
            Return m_valeur
        End Get
        Set(ByVal value As String)
            m_valeur = value
        End Set
    End Property

    ''' <summary>
    ''' A null DisableDate makes the comparison Nothing, which If treats as False, so only the plain
    ''' value is returned. A value "Rouge" disabled an hour ago shows as "Rouge (" plus the
    ''' "Disable" resource text plus ")".
    ''' </summary>
    Public ReadOnly Property DisplayValueWithDisableString() As String
        Get
            If DisableDate <= Date.Now Then
                Return Valeur & " (" & DisableString & ")"
            End If
            Return Valeur
        End Get
    End Property

    Private ReadOnly Property DisableString As String
        Get
            ' ResourceManager.GetString returns Nothing for a missing key, which would leave empty
            ' parentheses.
            Return My.Resources.ModeleMetadonneeValeur.ResourceManager.GetString("Disable")
        End Get
    End Property

#End Region

#Region " Constructeurs "

    Public Sub New()

    End Sub

    Public Sub New(ByVal value As String)
        Me.Valeur = value
    End Sub

    ''' <summary>
    ''' The Date argument is widened to a Nullable that has a value.
    ''' </summary>
    Public Sub New(ByVal value As String, ByVal disableDate As Date)
        Me.Valeur = value
        Me.DisableDate = disableDate
    End Sub

    Public Sub New(ByVal id As Int64, ByVal value As String)
        Me.Id = id
        Me.Valeur = value
    End Sub

    Public Sub New(ByVal id As Int64, ByVal value As String, ByVal disableDate As Date)
        Me.Id = id
        Me.Valeur = value
        Me.DisableDate = disableDate
    End Sub

#End Region

#Region " BL "
    Public Shared Function GetModeleMetadonneeValeur(ByVal session As DALSession, ByVal id As Int64) As ModeleMetadonneeValeur
        Return GetModèleValeurDAL(session).FetchModeleMetadonneeValeur(id)
    End Function

    Public Shared Function GetModèleValeurDAL(ByVal session As DALSession) As IMetadataModeleValeurDAL
        Return DirectCast(DALFactory.GetDAL(session, "MetadataModeleValeur"), IMetadataModeleValeurDAL)
    End Function

#End Region

#Region "Implements"

    Public Overrides Sub Delete(ByVal Session As Commun.DAL.DALSession)
        Dim oDAL As IMetadataModeleValeurDAL = GetModèleValeurDAL(Session)
        oDAL.DeleteMetadataModeleValeur(Id)
    End Sub

    ''' <summary>
    ''' Id = 0 selects an insert; any other Id selects an update.
    ''' </summary>
    Public Overrides Sub Save(ByVal Session As Commun.DAL.DALSession)
        Dim oDAL As IMetadataModeleValeurDAL = GetModèleValeurDAL(Session)
        If Me.Id = 0 Then
            oDAL.SaveMetadataModeleValeur(Me)
        Else
            oDAL.UpdateMetadataModeleValeur(Me)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Holds no resources of its own; it only suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Compares against Date.Today, which is midnight. A DisableDate of today at 00:00 is already
    ''' inactive, while today at 15:00 stays active until tomorrow.
    ''' </summary>
    Public Function IsActive() As Boolean
        If m_DisableDate.HasValue AndAlso Date.Today >= m_DisableDate.Value Then
            Return False
        End If
        Return True
    End Function

#Region " Methodes "
    Public Shared Function GetModeleMetadonneValeurDependValeur(ByVal session As DALSession, ByVal IdModele As Int64, ByVal valeur As String) As ModeleMetadonneeValeur
        Return GetModèleValeurDAL(session).GetModeleMetadonneValeurDependValeur(IdModele, valeur)

    End Function
#End Region

    ''' <summary>
    ''' Returns True when no matching value exists, when it has no disable date, or when the disable
    ''' date is still ahead of Date.Now. This uses Date.Now, so a value disabled today at 15:00 is
    ''' inactive here at 16:00 while IsActive still returns True for it.
    ''' </summary>
    Public Shared Function IsActiveValue(ByVal session As DALSession, ByVal IdModele As Int64, ByVal valeur As String) As Boolean
        Dim oModeleMetadonneeValeur As ModeleMetadonneeValeur = GetModèleValeurDAL(session).GetModeleMetadonneValeurDependValeur(IdModele, valeur)
        If oModeleMetadonneeValeur Is Nothing Then
            Return True
        ElseIf Not oModeleMetadonneeValeur.DisableDate.HasValue Then
            'la date de disablement est no spécifiée
            Return True
        ElseIf oModeleMetadonneeValeur.DisableDate > Date.Now Then
            'la date de disablement est plus grand que la date du jour la configuration est active
            Return True
        End If
        ' Reached only when the disable date is at or before the current moment.
        Return False
    End Function
End Class
