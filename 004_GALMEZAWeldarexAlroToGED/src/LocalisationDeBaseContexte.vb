Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Errors

''' <summary>
''' Read access to base locations through the DAL, on a session chosen at construction or
''' through init.
''' </summary>
Public Class LocalisationDeBaseContexte
    Implements IDisposable

#Region " Attributs "

    Private m_oSession As DALSession
    Private m_oSessionOuverte As DALSession
    Private m_iLocalisationDeBase As GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationDeBaseDAL

#End Region

#Region " Constructeurs "

    '''<summary>Constructeur</summary>
    ''' <remarks>Choisi la fabrique standard </remarks>
    Public Sub New()
        ' Opens a new session from the factory, so reads do not share the caller's session.
        Dim dSession As DALSession = DALFactory.GetInstance().OpenSession()
        m_oSessionOuverte = dSession
        init(dSession, LocalisationDeBase.GetIDAL(dSession))
    End Sub

#End Region

#Region " Methodes "

    ''' <summary>
    ''' Lets a caller pass an existing session and DAL, replacing those set by the constructor.
    ''' </summary>
    Public Sub init(ByVal oDalSession As DALSession, ByVal iLocalisationDeBase As GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationDeBaseDAL)
        m_oSession = oDalSession
        m_iLocalisationDeBase = iLocalisationDeBase
    End Sub

    Public Function ObtenirUneLocalisationDeBase(ByVal id As Int64) As LocalisationDeBase
        Return m_iLocalisationDeBase.ObtenirUneLocalisationDeBase(id)
    End Function

    Public Function ObtenirUneLocalisationDeBaseList() As LocalisationDeBaseList
        Return m_iLocalisationDeBase.ObtenirUneLocalisationDeBaseList()
    End Function

    ''' <summary>
    ''' The id here is a physical file id, not a location id.
    ''' </summary>
    Public Function ObtenirUneLocalisationDeBaseSelonDosPhys(ByVal id As Int64) As LocalisationDeBase
        Return m_iLocalisationDeBase.ObtenirUneLocalisationDeBaseSelonDosPhys(id)
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If m_oSessionOuverte IsNot Nothing Then m_oSessionOuverte.Dispose()
                m_oSessionOuverte = Nothing
            End If
        End If
        ' Releases the session opened by the constructor; a session passed through init is
        ' left to its caller.
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour permettre d'implémenter correctement le modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
