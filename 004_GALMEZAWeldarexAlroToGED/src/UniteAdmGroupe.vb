' Holds one group of administrative units, with its convention, title, description, inactive date,
' an open flag and the ids of its member units. Save and Delete get the data-access interface
' through GetIDAL, which asks the shared factory for the "UniteAdmGroupe" implementation. Save
' picks insert or update from whether the id is still zero.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Objet métier correspondant à la table UniteAdmGroupe.
''' </summary>
''' <remarks></remarks>
Public Class UniteAdmGroupe
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite
    Implements IDisposable

#Region " Variables Membres "

    Private m_IdUniteAdmGroupe As Long = 0
    Private m_IdConvention As Long = 0
    Private m_Titre As String = String.Empty
    Private m_Description As String = String.Empty
    ''' <summary>
    ''' DateTime.MinValue is the default here, which also equals Nothing for a DateTime.
    ''' </summary>
    Private m_InactiveDate As DateTime = DateTime.MinValue
    ''' <summary>
    ''' CStr(0) gives "0", which becomes the character '0', so a new group reads as not open.
    ''' </summary>
    Private m_DetOuvert As Char = CStr(0)
    Private m_admunitlst As List(Of Long) = New List(Of Long)

#End Region

#Region " Propriétés "
    Public Property IdUniteAdmGroupe() As Long
        Get
            Return (m_IdUniteAdmGroupe)
        End Get
        Set(ByVal Value As Long)
            m_IdUniteAdmGroupe = Value
        End Set
    End Property

    Public Property IdConvention() As Long
        Get
            Return (m_IdConvention)
        End Get
        Set(ByVal Value As Long)
            m_IdConvention = Value
        End Set
    End Property

    Public Property Titre() As String
        Get
            Return (m_Titre)
        End Get
        Set(ByVal Value As String)
            m_Titre = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return (m_Description)
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    Public Property InactiveDate() As DateTime
        Get
            Return (m_InactiveDate)
        End Get
        Set(ByVal Value As DateTime)
            ' This is the only setter here that calls MarkDirty, and it does so only when the date
            ' actually changes.
            If Value <> m_InactiveDate Then
                m_InactiveDate = Value
                MyBase.MarkDirty(True)
            End If

        End Set
    End Property

    Public Property DetOuvert() As Char
        Get
            Return (m_DetOuvert)
        End Get
        Set(ByVal Value As Char)
            m_DetOuvert = Value
        End Set
    End Property

    Public Property IsDetOuvert() As Boolean
        Get
            Try
                ' The flag character is parsed as an integer: '1' gives 1 > 0, so True; '0' gives
                ' False; a non-digit such as 'x' makes Parse throw, and the catch returns False.
                Return CBool(IIf(Integer.Parse(Me.DetOuvert.ToString) > 0, True, False))
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' IIf returns the string "1" or "0", which is converted to the matching Char.
            Me.DetOuvert = IIf(Value, "1", "0")
        End Set
    End Property

    Public ReadOnly Property AdmUnitIds() As List(Of Long)
        Get
            ' The list itself is returned, not a copy, so callers fill the member ids by adding to
            ' it directly.
            Return m_admunitlst
        End Get
    End Property
#End Region

#Region " Methodes "
    ''' <summary>
    ''' Permet d'obtenir l'interface d'accès aux données
    ''' </summary>
    ''' <param name="objSession">Session de BD</param>
    ''' <returns>IUniteAdmGroupeDAL</returns>
    ''' <remarks></remarks>
    Public Shared Function GetIDAL(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As GALMEZA.Weldarex.AlroTo.GED.DAL.IUniteAdmGroupeDAL
        ' DirectCast throws InvalidCastException if the factory returns an object that does not
        ' implement IUniteAdmGroupeDAL.
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "UniteAdmGroupe"), GALMEZA.Weldarex.AlroTo.GED.DAL.IUniteAdmGroupeDAL)

    End Function

    ''' <summary>
    ''' Supprimer un Groupe
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <remarks></remarks>
    Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        GetIDAL(objSession).SupprimerUneUniteAdmGroupe(Me.IdUniteAdmGroupe)
    End Sub
    ''' <summary>
    ''' Sauvegarder un Groupe
    ''' </summary>
    ''' <param name="objSession"></param>
    ''' <remarks></remarks>
    Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' A zero id means the group has no row yet, so it is inserted; any other id is updated,
        ' with no check of the dirty flag.
        If Me.IdUniteAdmGroupe <> 0 Then
            GetIDAL(objSession).MettreAJourUneUniteAdmGroupe(Me)
        Else
            GetIDAL(objSession).InsererUneUniteAdmGroupe(Me)
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing is released here; the call only suppresses finalization.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
