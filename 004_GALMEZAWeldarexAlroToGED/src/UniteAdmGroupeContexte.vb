Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
'''Objet permettant la gestion de la table Unite_adm_Groupe.
''' </summary>
''' <remarks></remarks>
Public Class UniteAdmGroupeContexte

#Region " Variables Membres "

    ''' <summary>
    ''' The class does not implement IDisposable, so a session opened by the parameterless
    ''' constructor is not closed by this class.
    ''' </summary>
    Private m_objSession As DALSession = Nothing
    Private m_iUniteAdmGroupe As IUniteAdmGroupeDAL = Nothing
#End Region

#Region " Methodes "

    ''' <summary>
    '''Initialise/Assignes l'interface de persistance
    ''' </summary>
    ''' <param name="oDalSession"></param>
    ''' <param name="iUniteAdmGroupe"></param>
    ''' <remarks></remarks>
    Public Sub init(ByVal oDalSession As DALSession, ByVal iUniteAdmGroupe As IUniteAdmGroupeDAL)
        m_objSession = oDalSession
        m_iUniteAdmGroupe = iUniteAdmGroupe
    End Sub

    ''' <summary>
    ''' Constructeur par défaut.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Opens a new session for this context alone.
        Dim objSession As DALSession = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALFactory.GetInstance().OpenSession()
        init(objSession, UniteAdmGroupe.GetIDAL(objSession))
    End Sub

    ''' <summary>
    ''' Constructeur prenant une session.
    ''' </summary>
    ''' <param name="oSession"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal oSession As DALSession)
        ' Uses the caller's session; the caller keeps responsibility for closing it.
        init(oSession, UniteAdmGroupe.GetIDAL(oSession))
    End Sub

#Region " Unite Adm Groupe "

    ''' <summary>
    ''' Créer une UniteAdmGroupe à partir d'un objet UniteAdmGroupe.
    ''' </summary>
    ''' <param name="NewUniteAdmGroupe"></param>
    ''' <remarks></remarks>
    Public Sub InsererUneUniteAdmGroupe(ByVal NewUniteAdmGroupe As UniteAdmGroupe)
        ' The group is inserted before its unit links are written, and the links use
        ' IdUniteAdmGroupe as it stands after the insert. Both steps run in one transaction, as in
        ' AssocierGroupeIdsARegle.
        Me.m_objSession.BeginTransaction()
        Try
            Me.m_iUniteAdmGroupe.InsererUneUniteAdmGroupe(NewUniteAdmGroupe)
            Me.m_iUniteAdmGroupe.MettreAdmGroupeAAdmUnit(NewUniteAdmGroupe.IdUniteAdmGroupe, NewUniteAdmGroupe.AdmUnitIds)
            Me.m_objSession.CommitTransaction()
        Catch ex As Exception
            Me.m_objSession.RollbackTransaction()
            Throw
        End Try
    End Sub
    ''' <summary>
    '''Obtenir un UniteAdmGroupe par son Id.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUneUniteAdmGroupe(ByVal id As Long) As UniteAdmGroupe

        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupe(id)

    End Function
    ''' <summary>
    '''Obtenir un UniteAdmGroupe par son Titre.
    ''' </summary>
    ''' <param name="titre">Sensible à la casse</param>
    ''' <param name="idconvention">Restreint la recherche seulement à cette convention.S'il est indiqué comme 0 alors cherche dans toutes les Conventions</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUneUniteAdmGroupeByTitre(ByVal titre As String, ByVal idconvention As Long) As UniteAdmGroupe

        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupeByTitre(titre, idconvention)

    End Function
    ''' <summary>
    '''Obtenir un UniteAdmGroupe par son Titre.
    ''' </summary>
    ''' <param name="titre">Non sensible à la casse</param>
    ''' <param name="idconvention">Restreint la recherche seulement à cette convention.S'il est indiqué comme 0 alors cherche dans toutes les Conventions</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUneUniteAdmGroupeByTitreMinuscule(ByVal titre As String, ByVal idconvention As Long) As UniteAdmGroupe

        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupeByTitreMinuscule(titre, idconvention)

    End Function


    ''' <summary>
    '''Obtenir une liste de UniteAdmGroupe.
    ''' </summary>
    ''' <param name="idConvention">Identifiant de la Convention avec laquelle trouver les UniteAdmGroupe</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUneUniteAdmGroupeList(ByVal idConvention As Long) As UniteAdmGroupeList
        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupeList(idConvention)

    End Function

    ''' <summary>
    '''Obtenir une liste de UniteAdmGroupe par votre typeSearch.
    ''' </summary>
    ''' <param name="idconvention">L'Id de la convention</param>
    ''' <param name="textSearch">Correspond à celui recherché</param>
    ''' <param name="typeSearch">
    '''Equal = Egal
    '''Contains= Contient
    '''StartsWith= Commence par
    '''EndsWith= Fini par
    '''</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUneUniteAdmGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As UniteAdmGroupeList

        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupeListBy(typeSearch, textSearch, idconvention)

    End Function

    ''' <summary>
    '''Obtenir une liste de UniteAdmGroupe.
    ''' </summary>
    ''' <param name="idConvention">Identifiant de la Convention avec laquelle trouver les UniteAdmGroupe</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirUniteAdmGroupeList(ByVal idConvention As Long) As SortableBindingList(Of UniteAdmGroupe)

        ' Same DAL call as ObtenirUneUniteAdmGroupeList, returned as the base SortableBindingList
        ' type.
        Return Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupeList(idConvention)

    End Function

    ''' <summary>
    '''Mettre à jour UniteAdmGroupe par un objet UniteAdmGroupe.
    ''' </summary>
    ''' <param name="oUniteAdmGroupe">UniteAdmGroupe à mettre à jour</param>
    ''' <remarks></remarks>
    Public Sub MettreAJourUneUniteAdmGroupe(ByVal oUniteAdmGroupe As UniteAdmGroupe)
        ' Same order as on insert: the row first, then the links rewritten from AdmUnitIds; again
        ' both steps run in one transaction.
        Me.m_objSession.BeginTransaction()
        Try
            Me.m_iUniteAdmGroupe.MettreAJourUneUniteAdmGroupe(oUniteAdmGroupe)
            Me.m_iUniteAdmGroupe.MettreAdmGroupeAAdmUnit(oUniteAdmGroupe.IdUniteAdmGroupe, oUniteAdmGroupe.AdmUnitIds)
            Me.m_objSession.CommitTransaction()
        Catch ex As Exception
            Me.m_objSession.RollbackTransaction()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Supprimer un UniteAdmGroupe par un objet UniteAdmGroupe.
    ''' </summary>
    ''' <param name="oUniteAdmGroupe">UniteAdmGroupe à supprimer</param>
    ''' <remarks></remarks>
    Public Sub SupprimerUneUniteAdmGroupe(ByVal oUniteAdmGroupe As UniteAdmGroupe)
        Me.m_iUniteAdmGroupe.SupprimerUneUniteAdmGroupe(oUniteAdmGroupe.IdUniteAdmGroupe)

    End Sub

    ''' <summary>
    ''' Supprimer carrement toutes les UniteAdmGroupe associé à cette idregle par la liste d'UniteAdmGroupe passée en paramètre.
    ''' Cette liste comprendra toutes les UniteAdmGroupes et elles deviendront associées à cette idregle.
    '''Si la liste est vide et que idregle est associé à d'autres groupes --> enlève leurs associations.
    ''' </summary>
    ''' <param name="idregle">idregle à associer</param>
    ''' <param name="ids">liste des UniteAdmGroupes que l'idregle aura.</param>
    ''' <remarks></remarks>
    Public Sub AssocierGroupeIdsARegle(ByVal idregle As Long, ByVal ids As List(Of Long))
        ' Each comparison object carries only its Id; all other fields keep their defaults. An
        ' empty ids list yields an empty list, which per the summary removes every group from the
        ' rule. Duplicate ids give duplicate entries.
        Dim uglist As New UniteAdmGroupeList

        'on converti notre liste de ids en une UniteAdmGroupeList qui servira de liste de comparaison.
        'seul l'id de chaque objet est remplie.
        For Each id As Long In ids
            Dim u As New UniteAdmGroupe
            u.IdUniteAdmGroupe = id

            uglist.Add(u)
        Next

        'Commence une transaction et la met un commit ou un rollback selon les exceptions 
        Me.m_objSession.BeginTransaction()

        ' The list is built before the transaction starts, so only the DAL call runs inside it. On
        ' any exception the transaction is rolled back and the original exception is rethrown with
        ' its stack trace.
        Try
            Me.m_iUniteAdmGroupe.MettreAdmGroupeListePour(idregle, uglist)

            Me.m_objSession.CommitTransaction()
        Catch ex As Exception
            Me.m_objSession.RollbackTransaction()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Retourne la liste de toutes les associations entre une idregle et un groupe.
    ''' </summary>
    ''' <param name="idRegle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenirListeAdmGroupeSelon(ByVal idRegle As Long) As UniteAdmGroupeList
        Return Me.m_iUniteAdmGroupe.ObtenirListeAdmGroupeSelon(idRegle)
    End Function

    ''' <summary>
    ''' Obtenir une liste d'AdmUnits associée au groupe
    ''' </summary>
    ''' <param name="idGroupe"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAdmUnitsListByIdGroupe(idGroupe As Long) As List(Of Long)
        Return Me.m_iUniteAdmGroupe.GetAdmUnitListByIdGroupe(idGroupe)
    End Function

    ''' <summary>
    ''' Obtenir une liste d'AdmUnits disponible par un groupe --> AdmGroup : AdmUnit.
    '''group ids --> all available AdmUnitIDs into an other group.
    ''' </summary>
    ''' <param name="idGroupe"></param>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAdmUnitsAvailableByIdGroupe(ByVal idGroupe As Long, ByVal idConvention As Long) As List(Of Long)
        Return Me.m_iUniteAdmGroupe.GetAdmUnitAvailableByIdGroupe(idGroupe, idConvention)
    End Function

    ''' <summary>
    ''' Determines if a group is active or not.
    ''' </summary>
    ''' <param name="Id">AdmGroup element's Id</param>
    ''' <returns>Return True if active. Otherwise (inactive), return False</returns>
    ''' <remarks></remarks>
    Public Function IsActive(ByVal Id As Long) As Boolean
        Dim oAdmGroup As UniteAdmGroupe

        oAdmGroup = Me.m_iUniteAdmGroupe.ObtenirUneUniteAdmGroupe(Id)
        ' Same rule as UniteAdministrative.IsActive: inactive from InactiveDate onward, that date
        ' included, and MinValue means never inactive. The group is reloaded from the DAL on each
        ' call. And evaluates both sides, which changes nothing here.
        If DateTime.Today >= oAdmGroup.InactiveDate And oAdmGroup.InactiveDate <> Nothing Then
            Return False
        End If
        Return True
    End Function

#End Region

#End Region

End Class
