Option Explicit On 

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Config holds one group, key and value setting; its shared methods do the reads and writes by
''' asking GEDEntite.DALFactory for the "Config" DAL bound to the given session and casting it to
''' IConfigDAL.
''' </summary>
Public Class Config
    Inherits GEDEntite

#Region "Champs"
    Private m_id As Long
    Private m_Groupe As String
    Private m_Cle As String
    Private m_Valeur As String
#End Region

#Region "Constructeurs et destructeurs"

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' ID has no setter, so callers can read the identifier through this property but never change
    ''' it.
    ''' </summary>
    Public ReadOnly Property ID() As Long
        Get
            Return m_id
        End Get
    End Property

    ''' <summary>
    ''' Groupe de l'information
    ''' </summary>
    Public Property Groupe() As String
        Get
            Return m_Groupe
        End Get
        Set(ByVal Value As String)
            m_Groupe = Value
        End Set
    End Property

    ''' <summary>
    ''' Cle de l'information
    ''' </summary>
    Public Property Cle() As String
        Get
            Return m_Cle
        End Get
        Set(ByVal Value As String)
            m_Cle = Value
        End Set
    End Property

    ''' <summary>
    ''' Valeur associe a la cle de l'information
    ''' </summary>
    Public Property Valeur() As String
        Get
            Return m_Valeur
        End Get
        Set(ByVal Value As String)
            m_Valeur = Value
        End Set
    End Property
#End Region

#Region "Méthodes"

    Public Overrides Sub Delete(ByVal objSession As DALSession)

    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)

    End Sub

    Public Shared Function ObtenirValeurParGroupeList(ByVal Groupe As String, ByVal objSession As DALSession) As List(Of String)
        ' Each call does a new factory lookup for the session, and the CType to IConfigDAL throws
        ' an InvalidCastException if the returned object does not implement that interface.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).ObtenirValeurParGroupeList(Groupe)
    End Function

    ''' <summary>
    ''' Unlike ObtenirValeurParGroupeList, this returns each entry as a string array; how the array
    ''' is filled is left to the DAL.
    ''' </summary>
    Public Shared Function ObtenirValeurParGroupeList2(ByVal Groupe As String, ByVal objSession As DALSession) As List(Of String())
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).ObtenirValeurParGroupeList2(Groupe)
    End Function

    Public Shared Function ObtenirValeurParGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal objSession As DALSession) As String
        ' This is the same single-value lookup that ObtenirNbrLicences makes, with group
        ' "Licences".
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).ObtenirValeurParGroupeCle(Groupe, Cle)
    End Function

    Public Shared Sub MettreAJourGroupeCle(ByVal groupe As String, ByVal cle As String, ByVal valeur As String, ByVal objSession As DALSession)
        ' The group, key and value go to the DAL unchanged, and the caller chooses between this
        ' update and InsererGroupeCle.
        CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).MettreAJourGroupeCle(groupe, cle, valeur)
    End Sub

    ''' <summary>
    ''' Reads the licence count for a user type from group "Licences". Administrator maps to
    ''' "ADMIN", both read-only types map to "CONSULTATION SEULEMENT", and every other type
    ''' falls back to "USAGER STANDARD". The value is returned as the stored string, not as a
    ''' number.
    ''' </summary>
    Public Shared Function ObtenirNbrLicences(ByVal TypeOfUser As Enums.UserType, ByRef objSession As DALSession) As String
        ' Because the key starts at the fallback, the Select below needs no Case Else: any user
        ' type not matched keeps "USAGER STANDARD".
        Dim SCle As String = "USAGER STANDARD"

        Select Case TypeOfUser
            Case Enums.UserType.Administrator
                SCle = "ADMIN"

            ' Both read-only types share one licence key, so for example RestrictedViewing and
            ' ViewingOnly both read ("Licences", "CONSULTATION SEULEMENT").
            Case Enums.UserType.ViewingOnly, Enums.UserType.RestrictedViewing
                SCle = "CONSULTATION SEULEMENT"

        End Select
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).ObtenirValeurParGroupeCle("Licences", SCle)

    End Function


    Public Shared Sub InsererGroupeCle(ByVal groupe As String, ByVal cle As String, ByVal valeur As String, ByVal objSession As DALSession)
        ' The triple goes to the DAL unchanged, so any check for an existing group and key is left
        ' to the DAL.
        CType(GEDEntite.DALFactory.GetDAL(objSession, "Config"), IConfigDAL).InsererGroupeCle(groupe, cle, valeur)
    End Sub

#End Region

End Class
