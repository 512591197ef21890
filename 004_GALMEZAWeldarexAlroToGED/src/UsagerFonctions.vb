' Represents a function held by a user, with its administrative unit and an optional inactive
' date, stored through the IUsagerFonctionsDAL that GEDEntite.DALFactory returns for the key
' "UsagerFonctions". The display properties look up the administrative unit through
' UniteAdministrative, in a session they open and dispose themselves. Each such read therefore
' goes to the data store, apart from any session the caller holds. Save runs its insert or update
' inside a transaction on the caller's session, and the shared functions fetch one record or a
' user's list.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class UsagerFonctions
    Inherits GEDEntite
    Implements IDisposable

    Dim _Id As Long
    Dim _UserName As String = String.Empty
    Dim _TitreFonction As String = String.Empty
    Dim _Email As String = String.Empty
    Dim _InactiveDate As Date = Date.MinValue
    ''' <summary>
    ''' -1 marks no administrative unit. ConventionUniteAdministrative only looks one up for values
    ''' above 0.
    ''' </summary>
    Dim _IDUniteAdministrative As Long = -1
    Dim _CodeIndividu As String = String.Empty

    Public Sub New()
        MyBase.New()
    End Sub


    Public Overloads Property Id() As Long
        Get
            Return _Id
        End Get
        Set(ByVal Value As Long)
            _Id = Value
        End Set
    End Property

    Public Overloads Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property

    Public Property TitreFonction() As String
        Get
            Return _TitreFonction
        End Get
        Set(ByVal Value As String)
            _TitreFonction = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property

    Public Property InactiveDate() As DateTime
        Get
            Return _InactiveDate
        End Get
        Set(ByVal Value As DateTime)
            _InactiveDate = Value
        End Set
    End Property

    Public Property IDUniteAdministrative() As Long
        Get
            Return _IDUniteAdministrative
        End Get
        Set(ByVal value As Long)
            _IDUniteAdministrative = value
        End Set
    End Property

    Public Property CodeIndividu() As String
        Get
            Return _CodeIndividu
        End Get
        Set(ByVal value As String)
            _CodeIndividu = value
        End Set
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Same rule as TaskModel.IsActive: active when no date is set, inactive from the
            ' InactiveDate day onward.
            If InactiveDate <> Date.MinValue AndAlso Date.Today >= InactiveDate Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property CodeUniteAdministrative() As String
        Get
            ' Opens its own session for each read. Using disposes it even though the value is
            ' returned from inside the block. There is no check of IDUniteAdministrative here, so
            ' the -1 default is passed to the lookup as is.
            Using dalSession As Commun.DAL.DALSession = DALFactory.OpenSession()
                Return UniteAdministrative.GetUniteAdministrative(dalSession, IDUniteAdministrative).Code
            End Using
        End Get
    End Property

    Public ReadOnly Property ConventionUniteAdministrative() As String
        Get
            Dim dalSession As Commun.DAL.DALSession = DALFactory.OpenSession()
            Try
                If IDUniteAdministrative > 0 Then
                    ' Uses the unit's Convention description. An id of 0 or -1 skips the lookup
                    ' and returns an empty string.
                    Return GED.UniteAdministrative.GetUniteAdministrative(dalSession, IDUniteAdministrative).Convention.description
                Else
                    Return String.Empty
                End If
            Finally
                dalSession.Dispose()
            End Try
        End Get
    End Property

    Public ReadOnly Property TitreFonctionAdmUnit() As String
        Get
            ' For example, title "Agent" and unit code "U1" give "Agent (U1) ", with a trailing
            ' space.
            Return TitreFonction & " (" & CodeUniteAdministrative & ") "
        End Get
    End Property

    Public ReadOnly Property TitreFonctionAdmUnitConv() As String
        Get
            ' ConventionUniteAdministrative is read up to twice here, and TitreFonctionAdmUnit
            ' reads CodeUniteAdministrative. One read of this property can therefore open up to
            ' three sessions.
            If ConventionUniteAdministrative = String.Empty Then
                Return TitreFonctionAdmUnit
            Else
                Return ConventionUniteAdministrative & ": " & TitreFonctionAdmUnit
            End If
        End Get
    End Property

    Public Overrides Sub Save(ByVal objSession As Commun.DAL.DALSession)
        ' The transaction belongs to the caller's session. If the create or update throws,
        ' CommitTransaction is not reached and the exception leaves the transaction to the caller.
        objSession.BeginTransaction()
        Dim dalObj As IUsagerFonctionsDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "UsagerFonctions"), DAL.IUsagerFonctionsDAL)

        ' An id of 0 selects creation. Any other id updates the existing record.
        If (Me.Id = 0) Then
            dalObj.CreerUsagerFonctions(Me)
        Else
            dalObj.MettreAJourUsagerFonctions(Me)
        End If

        objSession.CommitTransaction()

    End Sub

    Public Sub CanDeleteUsagerFonction(ByVal objSession As Commun.DAL.DALSession, ByRef canDelete As Boolean)
        ' The DAL writes its answer into canDelete through the ByRef parameter, so the caller
        ' reads the result from its own variable.
        CType(GEDEntite.DALFactory.GetDAL(objSession, "UsagerFonctions"), DAL.IUsagerFonctionsDAL).CanDeleteUsagerFonction(Me.Id, canDelete)
    End Sub

    Public Overrides Sub Delete(ByVal objSession As Commun.DAL.DALSession)
        CType(GEDEntite.DALFactory.GetDAL(objSession, "UsagerFonctions"), DAL.IUsagerFonctionsDAL).DeleteUsagerFonction(Me.Id)
    End Sub

    Public Shared Function FetchUsagerFonctionsList(ByVal userName As String, ByVal validInactiveDate As Boolean, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UsagerFonctions)
        ' userName and validInactiveDate are passed straight to the DAL, which decides how the
        ' list is filtered.
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "UsagerFonctions"), DAL.IUsagerFonctionsDAL).FetchUsagerFonctionsList(userName, validInactiveDate)
    End Function

    Public Shared Function FetchUsagerFonction(ByVal id As Long, ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession) As UsagerFonctions
        Return CType(GEDEntite.DALFactory.GetDAL(objSession, "UsagerFonctions"), DAL.IUsagerFonctionsDAL).FetchUsagerFonction(id)
    End Function

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub


End Class

''' <summary>
''' Typed list of user functions with no members of its own.
''' </summary>
Public Class UsagerFonctionsList
    Inherits GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of UsagerFonctions)

End Class
