' Manages administrative units through one data-access session and a unit data-access object: it
' loads units, saves them in a transaction, deletes them, and can filter by the assigned
' Convention. The parameterless constructor opens its own session and marks it as owned, so
' Dispose closes that session. Dispose also disposes the Convention assigned through the property.
' The shared ObtenirUnitAdmPaste works out which unit a pasted object belongs to by trying several
' sources in turn.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Public Class UniteAdministrativeContexte
    Implements IDisposable

#Region "#Attributs"
    Private m_objSession As DALSession = Nothing
    Private m_uniteAdmin As DAL.IUniteAdministrativeDAL = Nothing
    Private m_convention As Convention
#End Region
    ''' <summary>
    ''' True only when the constructor opened the session itself; Dispose closes the session only in
    ''' that case.
    ''' </summary>
    Private m_autoDetruit As Boolean = False

#Region "#Méthodes"
#Region "#Constructeurs"

    Public Sub New()
        Dim objsession As DALSession
        objsession = DALFactory.GetInstance().OpenSession()
        m_autoDetruit = True
        init(objsession)

    End Sub

#End Region
    ''' <summary>
    ''' Replaces the session and fetches a new unit data-access object bound to it; m_autoDetruit is
    ''' not reset, so a session passed here is closed by Dispose on an instance built by the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub init(ByVal oSession As DALSession)
        m_objsession = oSession
        ' The cast throws InvalidCastException if the factory returns an object that is not an
        ' IUniteAdministrativeDAL.
        m_uniteAdmin = CType(DALFactory.GetInstance().GetDAL(m_objsession, "UniteAdministrative"), IUniteAdministrativeDAL)

    End Sub

    Public ReadOnly Property Session() As DALSession
        Get
            Return m_objsession
        End Get
    End Property


    Public Sub SupprimerUniteAdministrative(ByVal unite As UniteAdministrative)


        unite.Delete(m_objsession, m_uniteAdmin)

    End Sub

    Public Property Convention() As Convention
        Get
            Return m_convention
        End Get
        Set(ByVal value As Convention)

            m_convention = value
        End Set
    End Property

    Private Sub EnregistrerTous(ByVal objSession As DALSession, ByVal iuniteAdmin As DAL.IUniteAdministrativeDAL)

        For Each oUap As UniteAdministrative In m_lstUniteAdmin
            oUap.Save(objSession, iuniteAdmin)

        Next

    End Sub

    Public Sub Enregistrer(ByVal oUniteAdm As UniteAdministrative)

        Try
            ' Commit runs only after Save returns. Any exception rolls the transaction back and is
            ' rethrown with its original stack.
            m_objsession.BeginTransaction()
            oUniteAdm.Save(m_objsession)
            m_objsession.CommitTransaction()

        Catch ex As Exception
            m_objsession.RollbackTransaction()
            Throw

        End Try

    End Sub

    Public Function ObtenirListeUniteAdministrative() As SortableBindingList(Of UniteAdministrative)

        Return m_uniteAdmin.ObtenirListeUniteAdministrative()

    End Function

    Public Function ObtenirUniteAdministrative(idUnite As Long) As UniteAdministrative

        If m_lstUniteAdmin Is Nothing Then

            m_lstUniteAdmin = New SortableBindingList(Of UniteAdministrative)

        End If

        Return m_uniteAdmin.ObtenirUniteAdministrative(idUnite)

    End Function


    Public Function ObtenirUniteAdministrativeParConvention() As SortableBindingList(Of UniteAdministrative)

        ' Convention must be set first, because its ID is read without a check.
        Return m_uniteAdmin.ObtenirListeUniteAdministrativePar(m_convention.ID)
    End Function

    ''' <summary>
    ''' Returns the first non-zero unit Id from these sources, in order: a unit with the same code
    ''' in the parent's convention, the parent's own unit if it is a DossierGID, then the user's
    ''' default unit. Example: the code is not found, the parent is a DossierGID with unit 12, so
    ''' the result is 12.
    ''' </summary>
    Public Shared Function ObtenirUnitAdmPaste(UniteAdmCopy As Long, ObjetParent As ObjetSysteme, usager As String, objSession As DALSession) As Long

        Dim IdUnite As Long = 0


        Dim uniteAdmObj As UniteAdministrative = UniteAdministrative.GetUniteAdministrative(objSession, UniteAdmCopy)

        Dim uniteAdmParentObj As UniteAdministrative = Nothing

        Try


        ' A missing source unit, or one with Id 0, skips every lookup and returns 0.
        If Not uniteAdmObj Is Nothing AndAlso uniteAdmObj.Id <> 0 Then

            uniteAdmParentObj = UniteAdministrative.GetUnitAdminByCode(objSession, Trim(uniteAdmObj.Code), ObjetParent.IdConvention)
            If uniteAdmParentObj IsNot Nothing Then
                IdUnite = uniteAdmParentObj.Id
            End If
            If IdUnite = 0 AndAlso ObjetParent.Type = GEDObjetTypes.DossierGID AndAlso ObjetParent.IdUniteAdministrative <> 0 Then
                IdUnite = ObjetParent.IdUniteAdministrative
            End If
            If IdUnite = 0 Then
                Dim uniteAdmSecurity As UniteAdministrativeSecurity
                uniteAdmSecurity = UniteAdministrativeSecurity.GetUniteAdmSecurityDefaultForUser(ObjetParent.IdConvention, usager, objSession)

                If uniteAdmSecurity.Iduniteadministrative <> 0 Then
                    IdUnite = uniteAdmSecurity.Iduniteadministrative
                End If
            End If
            ' If every source gave 0 and the convention requires security on units, an exception
            ' is thrown instead of returning 0.
            If IdUnite = 0 AndAlso Convention.GetConvention(ObjetParent.IdConvention, objSession).Params.IsGenSecurOnUniteAdm Then
                Throw New UnitAdmInexistantException(String.Empty)
            End If


        End If
        Finally
        ' The source unit is disposed even when the exception above is thrown.
        If uniteAdmObj IsNot Nothing Then
            uniteAdmObj.Dispose()
        End If
        End Try
        If uniteAdmParentObj IsNot Nothing Then
            uniteAdmParentObj = Nothing
        End If

        Return IdUnite

    End Function


#End Region

#Region "#IDisposable"
    Private disposedValue As Boolean = False        ' To detect redundant calls
    Private m_lstUniteAdmin As SortableBindingList(Of UniteAdministrative)
    ''' <summary>
    ''' The session is closed at most once, guarded by disposedValue. The disposing argument is not
    ''' consulted.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If Me.m_autoDetruit Then
                m_objsession.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The convention is disposed outside the disposedValue guard, so each call to Dispose
        ' reaches it.
        If Not m_convention Is Nothing Then
            m_convention.dispose()
        End If
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
