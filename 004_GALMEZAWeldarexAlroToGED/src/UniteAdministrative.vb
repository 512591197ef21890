Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text

''' <summary>
''' Business object for an administrative unit. All persistence goes through
''' IUniteAdministrativeDAL, resolved from the session under the key "UniteAdministrative"; the
''' shared lookup functions only forward to that DAL.
''' </summary>
Public Class UniteAdministrative
	Inherits GedEntite
    Implements IDisposable

#Region " Attributs "

    Private _Id As Long
    Private _Description As String
    Private _Code As String
    Private _Emplacement As Emplacement
    Private _Convention As Convention
    ''' <summary>
    ''' Nothing, which is DateTime.MinValue, means the unit has no inactivation date; IsActive
    ''' relies on that.
    ''' </summary>
    Private _InactiveDate As DateTime
    Private _Remarque As String
    Private _AncienNom As String
    ' La Description2 contient le chemin complet vers cette Unite Administrative.
    Private _EmplacementDescr As String
    Private _Description2 As String
#End Region

#Region " Properties "
    ''' <summary>
    ''' Obtenir ou définir Id.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Id As Long
        Get
            Return (_Id)
        End Get
        Set(ByVal Value As Long)
            _Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir Description.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Description As String
        Get
            Return (_Description)
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir Code.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Code As String
        Get
            Return (_Code)
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir Emplacement.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Emplacement As Emplacement
        Get
            Return (_Emplacement)
        End Get
        Set(ByVal Value As Emplacement)
            _Emplacement = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir Convention.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Convention As Convention
        Get
            Return (_Convention)
        End Get
        Set(ByVal Value As Convention)
            _Convention = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir InactiveDate.  Ce champ est obligatoire.
    ''' </summary>
    Public Property InactiveDate As DateTime
        Get
            Return (_InactiveDate)
        End Get
        Set(ByVal Value As DateTime)
            _InactiveDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Obtenir ou définir Remarque.  Ce champ est obligatoire.
    ''' </summary>
    Public Property Remarque As String
        Get
            Return (_Remarque)
        End Get
        Set(ByVal Value As String)
            _Remarque = Value
        End Set
    End Property
    ''' <summary>
    ''' Retourne l'ancien nom s'il y en a.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AncienNom As String
        Get
            Return _AncienNom
        End Get
        Set(ByVal value As String)
            _AncienNom = value
        End Set
    End Property
    ''' <summary>
    ''' La Description2 contient le chemin complet vers cette Unite Administrative.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EmplacementDescr As String
        Get
            Return _EmplacementDescr
        End Get
        Set(ByVal value As String)
            _EmplacementDescr = value
        End Set
    End Property
    ''' <summary>
    ''' Old Name (don't change)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Description2 As String
        Get
            Return _Description2
        End Get
        Set(ByVal value As String)
            _Description2 = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient le contenu au format du champ code
    ''' </summary>
    Public ReadOnly Property CodeFormat As String
        Get
            ' Example: Code "A12" and Description "Finance" give "A12 - Finance"; a Description
            ' that is empty or only spaces gives "A12". Description must not be Nothing here,
            ' since Trim is called on it.
            Dim currentStringBuild As StringBuilder = New StringBuilder
            currentStringBuild.Append(Code)

            'Si la description n'est pas vide et qu'elle contient autre chose que des espaces
            If Not String.IsNullOrEmpty(Description.Trim) Then
                'Concatenne description seulement si elle contient des caractères
                currentStringBuild.Append(" - " + Description)
            End If

            Return currentStringBuild.ToString

        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Id 0 marks a unit not yet stored, so Save creates it instead of updating it.
    ''' </summary>
    Public Sub New()
        Me.Id = 0
        Me.Description = String.Empty
        Me.Code = String.Empty
        Me.InactiveDate = Nothing
        Me.Remarque = String.Empty
        Me.AncienNom = String.Empty
        Me.EmplacementDescr = String.Empty
        Me.Description2 = String.Empty
    End Sub

    ''' <summary>
    ''' All fields are reset to their defaults first, then Id, Description and Code are overwritten
    ''' with the arguments; InactiveDate stays Nothing, so the unit starts active.
    ''' </summary>
    Public Sub New(ByVal id As Long, ByVal code As String, ByVal description As String)
        Me.Id = 0
        Me.Description = String.Empty
        Me.Code = String.Empty
        Me.InactiveDate = Nothing
        Me.Remarque = String.Empty
        Me.AncienNom = String.Empty
        Me.EmplacementDescr = String.Empty
        Me.Description2 = String.Empty
        Me.Id = id
        Me.Description = description
        Me.Code = code
    End Sub

    ''' <summary>
    ''' Same defaults as the other constructors, plus Remarque and AncienNom taken from the
    ''' arguments.
    ''' </summary>
    Public Sub New(ByVal id As Long, ByVal code As String, ByVal description As String, ByVal remarque As String _
                   , ByVal anciennom As String)
        Me.Id = 0
        Me.Description = String.Empty
        Me.Code = String.Empty
        Me.InactiveDate = Nothing
        Me.Remarque = String.Empty
        Me.AncienNom = String.Empty
        Me.EmplacementDescr = String.Empty
        Me.Description2 = String.Empty
        Me.Id = id
        Me.Description = description
        Me.Code = code
        Me.Remarque = remarque
        Me.AncienNom = anciennom
    End Sub

    ''' <summary>
    ''' Resolves the DAL from the session, then uses the overload that also logs the deletion.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        Dim iuniteadmin As IUniteAdministrativeDAL
        iuniteadmin = DALFactory.GetDAL(objSession, "UniteAdministrative")

        Delete(objSession, iuniteadmin)
    End Sub

	Public Overrides Sub Save(ByVal objSession As DALSession)
		Dim iuniteadmin As IUniteAdministrativeDAL
		iuniteadmin = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Save(objSession, iuniteadmin)
	End Sub

    ''' <summary>
    ''' The event is logged only after the DAL delete returns; if the delete throws, nothing is
    ''' logged. The log uses this instance's Id and Code as they stand after the delete call.
    ''' </summary>
    Public Overloads Sub Delete(ByVal objSession As DALSession, ByVal iuniteAdmin As IUniteAdministrativeDAL)
        iuniteAdmin.SupprimerUniteAdmininistrative(Me)

        GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, Me.Id, GEDEntiteTypes.UniteAdmin, Me.Code, objSession)
    End Sub

	''' <summary>
	''' Id 0 means never stored: the unit is created and the dirty check is skipped. A stored unit
	''' is sent to the DAL only when IsDirty is set; an unchanged one causes no call. Unlike Delete,
	''' no event is logged here.
	''' </summary>
	Public Overloads Sub Save(ByVal objSession As DALSession, ByVal iuniteADmin As IUniteAdministrativeDAL)
		If Me.Id = 0 Then
			iuniteADmin.CreerUniteAdmininistrative(Me)
			Return
		End If

		If Me.IsDirty Then
			iuniteADmin.MettreAJourUniteAdmininistrative(Me)
		End If
	End Sub

	''' <summary>
	''' Obtenir une unite administrative
	''' </summary>
	''' <param name="objSession"></param>
	''' <param name="idUnite"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetUniteAdministrative(ByVal objSession As DALSession, ByVal idUnite As Long) As UniteAdministrative
		Dim iuniteadmin As IUniteAdministrativeDAL
		iuniteadmin = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iuniteadmin.ObtenirUniteAdministrative(idUnite)
	End Function


	''' <summary>
	''' Ontenir les unités administratives pour un règle.
	''' </summary>
	''' <param name="idregle"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ObtenirListeUniteAdministrativesPourRegle(ByVal idregle As Long) As List(Of UniteAdministrative)
		' Opens and disposes its own session through Using, so the list is fetched outside any
		' caller's session or transaction. It reads no state of this instance.
		Using session As DALSession = DALFactory.OpenSession()
			Dim dal As IUniteAdministrativeDAL = DALFactory.GetDAL(session, "UniteAdministrative")
			Return dal.ObtenirListeUniteAdministrativesPourRegle(idregle)
		End Using
	End Function

	''' <summary>
	''' Ontenir les unités administratives pour un emplacement.
	''' </summary>
	''' <param name="idEmplacement"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ObtenirListeUniteAdministrativePourEmplacement(ByVal idEmplacement As Long) As List(Of UniteAdministrative)
		' Same pattern as ObtenirListeUniteAdministrativesPourRegle: a private session, closed
		' when the function returns.
		Using session As DALSession = DALFactory.OpenSession()
			Dim dal As IUniteAdministrativeDAL = DALFactory.GetDAL(session, "UniteAdministrative")
			Return dal.ObtenirListeUniteAdministrativesPourEmplacement(idEmplacement)
		End Using
	End Function

	''' <summary>
	''' Indique si une unité est actif ou non.
	''' </summary>
	''' <returns>Return True if active. Otherwise (inactive), return False.</returns>
	''' <remarks></remarks>
	Public Function IsActive() As Boolean
		' Inactive from InactiveDate onward, that date included. Example: with InactiveDate at
		' today it returns False, at tomorrow True. Nothing means never inactive. DateTime.Today
		' has no time part, so an InactiveDate of today at 14:00 still counts as active until
		' tomorrow.
		If DateTime.Today >= Me.InactiveDate AndAlso Me.InactiveDate <> Nothing Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Returns the interval of unitAdm selon la convention.
	''' </summary>
	Public Shared Function GetIntervalCodeUnitAdm(ByVal objSession As DALSession, ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String)
		' The bounds and the convention list are handed unchanged to the DAL; no check is made
		' here on their order or on an empty list.
		Dim iuniteadmin As IUniteAdministrativeDAL
		iuniteadmin = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iuniteadmin.GetIntervalCodeUnitAdm(fromCode, toCode, idConvList)
	End Function

	''' <summary>
	''' Obtient une liste d'unités administratives dans une Convention.
	''' </summary>
	''' <param name="objSession"></param>
	''' <param name="idconvention"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetUnitesAdminByConvention(ByVal objSession As DALSession, ByVal idconvention As Long) As SortableBindingList(Of UniteAdministrative)
		Dim iunite As IUniteAdministrativeDAL
		iunite = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iunite.ObtenirListeUniteAdministrativePar(idconvention)
	End Function

	''' <summary>
	''' Recherche une liste d'unites administratives selon un texte et le type de recherche compris dans la convention.
	''' </summary>
	''' <param name="objSession">Session du Data Access Layer</param>
	''' <param name="typeSearch">Type de recherche soit 1 = contient, 2 = sans le reste, 3 = commence par, 4 = commence par le reste, 5 = se termine par, 6 = se termine par le reste.  
	''' les cibles de rechercher sont le code de l'unité administrative et sa description</param>
	''' <param name="textSearch">Élément sur lequel porte la recherche</param>
	''' <param name="idconvention">Identifiant de la convention</param>
	''' <returns></returns>
	''' <remarks>La liste d'unites administratives est triée sur le code de l'unité administrative.</remarks>
	Public Shared Function GetUnitesAdminBy(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As SortableBindingList(Of UniteAdministrative)
		' typeSearch is passed through as a string; its values (1 to 6 above) are not checked
		' here.
		Dim iunite As IUniteAdministrativeDAL
		iunite = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iunite.FindUnitesAdminBy(typeSearch, textSearch, idconvention)
	End Function

	''' <summary>
	''' Obtenir une liste d'unites administratives sous la forme Code
	''' </summary>
	''' <param name="objSession">Session du Data Access Layer</param>
	''' <param name="idList">Liste d'identifiants des unites adminstratives à chercher</param>
	''' <returns>Une liste des codes</returns>
	''' <remarks>La liste retournée est triée dans l'ordre de la liste d'entrée</remarks>
	Public Shared Function GetUnitAdmCodesList(ByVal objSession As DALSession, ByVal idList As List(Of Long)) As List(Of String)
		Dim iunite As IUniteAdministrativeDAL
		iunite = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iunite.GetUnitAdmCodesList(idList)
	End Function

	''' <summary>
	''' Disposing the unit also disposes the Emplacement and Convention it references, so they must
	''' not be shared with objects still in use. Either may be Nothing.
	''' </summary>
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		If Not (Me.Emplacement Is Nothing) Then
			Me.Emplacement.Dispose()
		End If
		If Not (Me.Convention Is Nothing) Then
			Me.Convention.Dispose()
		End If

		GC.SuppressFinalize(Me)

	End Sub

	''' <summary>
	''' The lookup is scoped to one convention through idConvention.
	''' </summary>
	Public Shared Function GetUnitAdminByCode(ByVal objSession As DALSession, ByVal code As String, ByVal idConvention As Long) As UniteAdministrative
		Dim iunite As IUniteAdministrativeDAL
		iunite = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iunite.GetUnitAdminByCode(code, idConvention)
	End Function

	''' <summary>
	''' Controle la validité du code d'unité administrative
	''' </summary>
	''' <param name="ObjSession"></param>
	''' <param name="Code"></param>
	''' <param name="idConvention"></param>
	''' <remarks></remarks>
	Public Shared Function IsUnitAdmCodeExist(ByVal objSession As DALSession, ByVal code As String, ByVal idConvention As Long) As Boolean
		Dim iunite As IUniteAdministrativeDAL
		iunite = DALFactory.GetDAL(objSession, "UniteAdministrative")
		Return iunite.IsUnitAdmCodeExist(code, idConvention)
	End Function

    ''' <summary>
    ''' Permet d'obtenir la liste des identifiants d'éléments utilisant cette unité administrative
    ''' </summary>
    ''' <param name="ObjSession"></param>
    ''' <param name="idUniteAdmin"></param>
    ''' <returns></returns>
    Public Shared Function GetListeIDUsingUnitAdm(ByVal objSession As DALSession, ByVal idUniteAdmin As Long) As List(Of Long)
        Dim iuniteadmin As IUniteAdministrativeDAL
        iuniteadmin = DALFactory.GetDAL(objSession, "UniteAdministrative")
        Return iuniteadmin.GetListeIDUsingUnitAdm(idUniteAdmin)
    End Function


#End Region

End Class
