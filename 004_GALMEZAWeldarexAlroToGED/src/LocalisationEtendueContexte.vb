''' <summary>
''' Gives callers a convention-scoped entry point to LocalisationEtendue data. Every read, search,
''' create, update and delete goes through one ILocalisationEtendueDAL, obtained from a DALSession
''' in Init. The list, search, free-list, create and update methods read m_convention.ID, so the
''' Convention property is set before them and decides which convention they query or stamp. List
''' methods copy the DAL result into a new SortableBindingList and, given a sort expression, split
''' it into a property name and a direction for SortList. Dispose closes the session only when the
''' parameterless constructor opened it; a session passed in stays the caller's.
''' </summary>
Public Class LocalisationEtendueContexte : Implements IDisposable
#Region "Variables Membres"
    ''' <summary>
    ''' Shared by the DAL and by LoadReferences in ObtenirLocalisationEtendue, so loaded references
    ''' come from the same session.
    ''' </summary>
    Private m_oSession As Commun.DAL.DALSession
    Private m_iDAL As DAL.ILocalisationEtendueDAL
    Private m_convention As Convention
    ''' <summary>
    ''' True only when this instance opened its own session; Dispose closes m_oSession only in that
    ''' case.
    ''' </summary>
    Private m_autoDestroy As Boolean = False
#End Region

#Region "Constructeurs"
    Public Sub New()
        ' Opens a new session from the factory singleton and marks it as owned, so Dispose will
        ' close it.
        Dim objFactory As Commun.DAL.DALFactory = Commun.DAL.DALFactory.GetInstance
        m_autoDestroy = True
        Me.Init(objFactory.OpenSession())
    End Sub

    ''' <summary>
    ''' The caller keeps ownership of oSession: m_autoDestroy stays False, so Dispose leaves it
    ''' open.
    ''' </summary>
    Public Sub New(ByVal oSession As Commun.DAL.DALSession)
        Init(oSession)
    End Sub
#End Region

    ''' <summary>
    ''' Public, so it can rebind the context to another session, with the DAL re-obtained from it.
    ''' m_autoDestroy keeps its value, so ownership follows the constructor used, not the session
    ''' passed here.
    ''' </summary>
    Public Sub Init(ByVal oSession As Commun.DAL.DALSession)
        m_oSession = oSession
        m_iDAL = LocalisationEtendue.GetDAL(m_oSession)
    End Sub

#Region "Proprietes"
    Public Property Convention() As Convention
        Get
            Return m_convention
        End Get
        Set(ByVal value As Convention)
            m_convention = value
        End Set
    End Property

    ''' <summary>
    ''' Passes an empty expression, so the result comes back sorted on Code ascending.
    ''' </summary>
    Public Function ObtenirListeLocalisationEtendue() As Commun.SortableBindingList(Of LocalisationEtendue)
        Return ObtenirListeLocalisationEtendue("")
    End Function

    ''' <summary>
    ''' Unlike the other queries, takes the convention as a parameter instead of reading the
    ''' Convention property.
    ''' </summary>
    Public Function IsExistLocalisationEtendue(ByVal idConvention As Long, ByVal codeLocalisation As String, ByVal idDepot As Long) As Boolean

        Return m_iDAL.IsExistLocalisationEtendue(idConvention, codeLocalisation, idDepot)

    End Function

#End Region


    ''' <summary>
    ''' SortExpression is "Property" or "Property DESC". Only an exact second word "DESC" gives
    ''' direction 1; anything else gives 0. For example, "Code DESC" calls SortList("Code", 1). An
    ''' empty expression sorts on Code with direction 0, ascending.
    ''' </summary>
    Public Function ObtenirListeLocalisationEtendue(ByVal SortExpression As String) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim ListObjet As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        ' Only rows of the current convention are fetched. The loop copies the List into a
        ' SortableBindingList so it can be sorted with SortList.
        Dim resultat As List(Of LocalisationEtendue) = m_iDAL.ObtenirListeLocalisationEtenduePar(m_convention.ID)

        For Each objLocalisationEtendue In resultat

            ListObjet.Add(objLocalisationEtendue)

        Next objLocalisationEtendue

        If SortExpression <> "" Then
            ' The split is on one space, so "Code  DESC" yields {"Code", "", "DESC"}, and the
            ' direction stays 0.
            Dim parties() As String = SortExpression.Split(CType(" ", Char))
            Dim oDirection As Integer = 0


            If (parties.Length > 1) Then
                oDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            ' Split always returns at least one element, so parties(0) exists for any non-empty
            ' expression.
            ListObjet.SortList(parties(0), oDirection)

        Else
            ListObjet.SortList("Code", 0)
        End If


        Return ListObjet
    End Function

    ''' <summary>
    ''' Searches by code within the current convention and reads the sort expression as in
    ''' ObtenirListeLocalisationEtendue. An empty expression, though, leaves the DAL's order as is
    ''' instead of sorting on Code.
    ''' </summary>
    Public Function GetLocalisationEtendueListByCode(ByVal code As String, ByVal SortExpression As String) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim objListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim listTemp As Commun.SortableBindingList(Of LocalisationEtendue) = m_iDAL.FindLocalisationEtendueByCode(code, Integer.MaxValue, 0, 0, m_convention.ID)

        For Each objLocalisationEtendue In listTemp
            objListLocalisationEtendue.Add(objLocalisationEtendue)
        Next

        If SortExpression <> "" Then
            Dim parties() As String = SortExpression.Split(CType(" ", Char))
            Dim oDirection As Integer = 0


            If (parties.Length > 1) Then
                oDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            objListLocalisationEtendue.SortList(parties(0), oDirection)

        End If


        Return objListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Same flow as the code search, filtered on description instead.
    ''' </summary>
    Public Function GetLocalisationEtendueListByDescription(ByVal description As String, ByVal SortExpression As String) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim objListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim listTemp As Commun.SortableBindingList(Of LocalisationEtendue) = m_iDAL.FindLocalisationEtendueByDescription(description, Integer.MaxValue, 0, 0, m_convention.ID)

        For Each objLocalisationEtendue In listTemp
            objListLocalisationEtendue.Add(objLocalisationEtendue)
        Next

        If SortExpression <> "" Then
            Dim parties() As String = SortExpression.Split(CType(" ", Char))
            Dim oDirection As Integer = 0


            If (parties.Length > 1) Then
                oDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            objListLocalisationEtendue.SortList(parties(0), oDirection)

        End If


        Return objListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Same flow again, filtered on etat; with an empty sort expression the DAL's order is kept.
    ''' </summary>
    Public Function GetLocalisationEtendueListByEtat(ByVal etat As String, ByVal SortExpression As String) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim objListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim listTemp As Commun.SortableBindingList(Of LocalisationEtendue) = m_iDAL.FindLocalisationEtendueByEtat(etat, Integer.MaxValue, 0, 0, m_convention.ID)

        For Each objLocalisationEtendue In listTemp
            objListLocalisationEtendue.Add(objLocalisationEtendue)
        Next

        If SortExpression <> "" Then
            Dim parties() As String = SortExpression.Split(CType(" ", Char))
            Dim oDirection As Integer = 0


            If (parties.Length > 1) Then
                oDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            objListLocalisationEtendue.SortList(parties(0), oDirection)

        End If


        Return objListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Same flow; depot is a String here, whereas ObtenirLocalisationEtendueLibreParDepot takes a
    ''' Long.
    ''' </summary>
    Public Function GetLocalisationEtendueListByDepot(ByVal depot As String, ByVal SortExpression As String) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim objListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim listTemp As Commun.SortableBindingList(Of LocalisationEtendue)
        listTemp = m_iDAL.FindLocalisationEtendueByDepot(depot, Integer.MaxValue, 0, 0, m_convention.ID)

        For Each objLocalisationEtendue In listTemp
            objListLocalisationEtendue.Add(objLocalisationEtendue)
        Next

        If SortExpression <> "" Then
            Dim parties() As String = SortExpression.Split(CType(" ", Char))
            Dim oDirection As Integer = 0


            If (parties.Length > 1) Then
                oDirection = CInt(IIf(parties(1) = "DESC", 1, 0))
            End If

            objListLocalisationEtendue.SortList(parties(0), oDirection)

        End If


        Return objListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Overwrites any IdConvention already on objet with the context's convention before the
    ''' insert, so the row is created under this convention whatever objet carried.
    ''' </summary>
    Public Sub Creer(ByVal objet As LocalisationEtendue)
        objet.IdConvention = m_convention.ID
        m_iDAL.CreerLocalisationEtendue(objet)
    End Sub

    ''' <summary>
    ''' Stamps IdConvention the same way as Creer before handing objet to the DAL update.
    ''' </summary>
    Public Sub MettreAJour(ByVal objet As LocalisationEtendue)
        objet.IdConvention = m_convention.ID
        m_iDAL.MettreAJourLocalisationEtendue(objet)
    End Sub

    ''' <summary>
    ''' Returns the rows in the DAL's order; no sort is applied.
    ''' </summary>
    Public Function ObtenirLocalisationEtendueLibre() As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim ListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim resultat As List(Of LocalisationEtendue) = m_iDAL.ObtenirLocalisationEtendueLibre(m_convention.ID)

        For Each objD As LocalisationEtendue In resultat

            ListLocalisationEtendue.Add(objD)

        Next objD

        Return ListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Filters on both the current convention and depot; the order is the DAL's.
    ''' </summary>
    Public Function ObtenirLocalisationEtendueLibreParDepot(ByVal depot As Long) As Commun.SortableBindingList(Of LocalisationEtendue)
        Dim ListLocalisationEtendue As Commun.SortableBindingList(Of LocalisationEtendue) = New Commun.SortableBindingList(Of LocalisationEtendue)

        Dim resultat As List(Of LocalisationEtendue) = m_iDAL.ObtenirLocalisationEtendueLibreParDepot(m_convention.ID, depot)

        For Each objD As LocalisationEtendue In resultat

            ListLocalisationEtendue.Add(objD)

        Next objD

        Return ListLocalisationEtendue
    End Function

    ''' <summary>
    ''' Returns Nothing when the DAL finds no record. References are loaded only for a found object
    ''' and only when loadReferences is True, using this context's session.
    ''' </summary>
    Public Function ObtenirLocalisationEtendue(ByVal id As Long, ByVal loadReferences As Boolean) As LocalisationEtendue
        Dim obj As LocalisationEtendue = m_iDAL.ObtenirLocalisationEtendue(id)
        If obj IsNot Nothing Then
            If (loadReferences) Then
                obj.LoadReferences(m_oSession)
            End If
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Does not stamp IdConvention, so objet reaches the DAL exactly as given.
    ''' </summary>
    Public Sub Supprimer(ByVal objet As LocalisationEtendue)
        m_iDAL.SupprimerLocalisationEtendue(objet)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call, so later calls skip the session disposal.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposing is not read; the owned session is disposed on the first call only.
        If Not Me.disposedValue Then
            If (Me.m_autoDestroy AndAlso Me.m_oSession IsNot Nothing) Then
                Me.m_oSession.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle IDisposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Ecrivez le code de nettoyage ci-dessus dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
