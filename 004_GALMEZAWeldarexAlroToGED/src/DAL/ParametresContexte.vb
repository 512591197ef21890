' Reads, inserts and updates the settings record of a convention through a parameters data-access
' object bound to a DAL session, and keeps an audit trail of those settings. Inserting can log
' every setting under an Ajouter event, depending on the ConserverHistoriqueDetaille app setting.
' Updating first reads the stored record for the same convention. It then renders both records
' into the same ordered list of title/value rows and logs only the rows that differ, under one
' Modifier event. Rendering turns flags into localized yes/no text, enums into labels, and stored
' ids into titles or folder paths, using lookups on the shared session that Dispose later closes.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Configuration

Namespace DAL

    Partial Public Class ParametresContexte
        Implements IDisposable

        ''' <summary>
        ''' Shared by every lookup made while rendering history (objects, conventions,
        ''' confidentiality levels, folder paths) and by History.Save. Dispose closes it no matter
        ''' which constructor supplied it.
        ''' </summary>
        Private m_oSession As DALSession
        ''' <summary>
        ''' Every read, insert, update and delete is forwarded to this object; only Init assigns it.
        ''' </summary>
        Private m_iParametres As IParametresDAL

        ''' <summary>
        ''' Read by ObtenirUnSeulParametre instead of an argument; it stays 0 until IdConvention is
        ''' assigned, so that property must be set before calling ObtenirUnSeulParametre.
        ''' </summary>
        Private conventionId As Long

        ''' <summary>
        ''' Opens a new session from the factory singleton and asks the same factory for the DAL
        ''' registered under the key Parametres, bound to that session; the session opened here is
        ''' the one Dispose later closes.
        ''' </summary>
        Public Sub New()
            Dim oFactory As DALFactory = DALFactory.GetInstance()
            Dim session As DALSession = oFactory.OpenSession
            Dim iParamEx As IParametresDAL = oFactory.GetDAL(session, "Parametres")
            Init(session, iParamEx)
        End Sub

        ''' <summary>
        ''' Reuses the caller's session and only resolves the Parametres DAL on it. Dispose still
        ''' disposes this session, so a caller that keeps working with the session afterwards must
        ''' not dispose this context first.
        ''' </summary>
        Public Sub New(ByVal oDalSession As DALSession)
            Dim iParamEx As IParametresDAL = DALFactory.GetInstance.GetDAL(oDalSession, "Parametres")
            Init(oDalSession, iParamEx)
        End Sub

        ''' <summary>
        ''' Takes both collaborators as given, so a caller can supply any IParametresDAL
        ''' implementation; no factory call is made on this path.
        ''' </summary>
        Public Sub New(ByVal oDalSession As DALSession, ByVal iParametres As IParametresDAL)
            Init(oDalSession, iParametres)
        End Sub

        ''' <summary>
        ''' Overwrites both fields. Because it is public it can also be called after construction;
        ''' the session held until then is replaced without being disposed, and only the newly
        ''' assigned one is disposed by Dispose.
        ''' </summary>
        Public Sub Init(ByVal oDalSession As DALSession, ByVal iParametres As IParametresDAL)
            m_oSession = oDalSession
            Me.m_iParametres = iParametres
        End Sub

        ''' <summary>
        ''' Lookup by record id, passed straight to the DAL; the update methods use the
        ''' by-convention lookup instead.
        ''' </summary>
        Public Function ObtenirUnParametre(ByVal id As Long) As Parametres
            Return Me.m_iParametres.ObtenirUnParametre(id)
        End Function

        ''' <summary>
        ''' The DAL's list is returned unchanged; no filtering by IdConvention is applied here.
        ''' </summary>
        Public Function ObtenirParametreList() As SortableBindingList(Of Parametres)
            Return Me.m_iParametres.ObtenirParametreList
        End Function

        ''' <summary>
        ''' Lookup by convention id; MettreAJourUnParametre and
        ''' MettreAJourUnParametreModuleManagement use this same call to fetch the stored version
        ''' they compare against.
        ''' </summary>
        Public Function ObtenirParametreSelonConvention(ByVal id As Long) As Parametres
            Return Me.m_iParametres.ObtenirParametreSelonConvention(id)
        End Function

        ''' <summary>
        ''' The conventionId field is passed rather than an argument; if IdConvention was never
        ''' assigned, the DAL receives 0.
        ''' </summary>
        Public Function ObtenirUnSeulParametre() As Parametres
            Return Me.m_iParametres.ObtenirUnSeulParametre(Me.conventionId)
        End Function

        ''' <summary>
        ''' Plain accessor for conventionId with no validation: any Long, including 0 or a negative
        ''' value, is stored as given.
        ''' </summary>
        Public Property IdConvention() As Long
            Get
                Return conventionId
            End Get
            Set(ByVal value As Long)
                conventionId = value
            End Set
        End Property

        ''' <summary>
        ''' The delete is forwarded as is; unlike insert and update, no history row or event is
        ''' written for it.
        ''' </summary>
        Public Sub SupprimerUnParametre(ByVal unParametre As Parametres)
            Me.m_iParametres.SupprimerUnParametre(unParametre)
        End Sub

        ''' <summary>
        ''' The insert comes before the history step, so the event is logged with
        ''' unParametre.IdParametres and IdConvention as they stand once the DAL insert has
        ''' returned.
        ''' </summary>
        Public Sub InsererUnNouveauParametre(ByVal unParametre As Parametres)
            Me.m_iParametres.InsererUnParametre(unParametre)
            ' VB string equality treats Nothing and an empty string as equal, so a missing or
            ' empty ConserverHistoriqueDetaille key turns logging on, as does the value TRUE; any
            ' other value, for example FALSE, skips the history for inserts only.
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                AjoutParametresHistorique(unParametre)
            End If

        End Sub

        ''' <summary>
        ''' The stored record is read before the write because the comparison needs the old values;
        ''' running the DAL update first would make both sides equal and log nothing. The
        ''' ConserverHistoriqueDetaille setting is not consulted on this path. An empty user name is
        ''' passed on, so the event goes through the LoguerEvenement overload without a user.
        ''' </summary>
        Public Sub MettreAJourUnParametre(ByVal unParametre As Parametres)
            Dim unParametreAnc As Parametres = m_iParametres.ObtenirParametreSelonConvention(unParametre.IdConvention)
            ' With no stored record for this convention, nothing is compared or logged, and the
            ' update below still runs.
            If unParametreAnc IsNot Nothing Then
                VerificationModifParamsHistorique(unParametre, unParametreAnc, "")
            End If
            ' History rows, if any, are already saved when this update is called.
            Me.m_iParametres.MettreAJourUnParametre(unParametre)

        End Sub

        ''' <summary>
        ''' Same read-compare-log-update sequence as MettreAJourUnParametre, but userName is passed
        ''' through, so the Modifier event is logged with that name; an empty or Nothing userName
        ''' falls back to the overload without a user.
        ''' </summary>
        Public Sub MettreAJourUnParametreModuleManagement(ByVal unParametre As Parametres, ByVal userName As String)
            Dim unParametreAnc As Parametres = m_iParametres.ObtenirParametreSelonConvention(unParametre.IdConvention)
            If unParametreAnc IsNot Nothing Then
                VerificationModifParamsHistorique(unParametre, unParametreAnc, userName)
            End If
            Me.m_iParametres.MettreAJourUnParametre(unParametre)
        End Sub

        ''' <summary>
        ''' Gives a list of zero or one element: empty when the convention has no record, otherwise
        ''' just that record.
        ''' </summary>
        Public Function ObtenirListParametre(ByVal id As Long) As ArrayList

            Dim listeParamSelonConvList As ArrayList = New ArrayList()
            Dim unParam As Parametres = m_iParametres.ObtenirParametreSelonConvention(id)


            If unParam IsNot Nothing Then

                listeParamSelonConvList.Add(unParam)
            End If

            Return listeParamSelonConvList
        End Function


        ''' <summary>
        ''' Pure pass-through; the count is computed entirely by the DAL.
        ''' </summary>
        Function CountIsSecurityOnConvention() As Long

            Return Me.m_iParametres.CountIsSecurityOnConvention()

        End Function
        ''' <summary>
        ''' Only the session is disposed; the DAL object gets no separate cleanup. SuppressFinalize
        ''' runs even when no session was ever assigned.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose

            If m_oSession IsNot Nothing Then
                m_oSession.Dispose()
            End If

            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' Builds the full row list for a new record and logs all of it under one Ajouter event
        ''' with no user name, so every setting appears in the first history entry.
        ''' </summary>
        Public Sub AjoutParametresHistorique(ByVal unParametre As Parametres)
            Dim listHistoryParams As HistoryList = ConstruireHistoriqueParametres(unParametre)

            ' Both guards skip the event entirely rather than logging an event that has no detail
            ' rows.
            If listHistoryParams IsNot Nothing AndAlso listHistoryParams.Count > 0 Then
                EnregistrerHistoriqueParametres(listHistoryParams, TypeEvenement.Ajouter, unParametre, String.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Builds one History row per setting of unParametre (title and readable value), in a fixed
        ''' order; nothing is saved.
        ''' </summary>
        Private Function ConstruireHistoriqueParametres(ByVal unParametre As Parametres) As HistoryList

            ' Rows are appended in a fixed order, and VerificationModifParamsHistorique pairs the
            ' rows of two builds by position. Inserting, removing or reordering a block here
            ' therefore changes which old row each new row is compared with; append new settings
            ' consistently in both builds, which this single method guarantees as long as no row
            ' is skipped.
            Dim listHistoryParams As HistoryList = New HistoryList()

            ' Every row gets the same IdColumnName, ModificationParametres; rows are told apart
            ' only by ColumnTitle and by their position in the list.
            Dim paramH As History = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            ' Boolean settings are stored as the localized yes or no resource text, not as
            ' True/False. For example, IsGenSecurOnUniteAdm = False gives the SelectionNon string,
            ' and changing it to True changes the row's text, which is what the update comparison
            ' detects.
            If unParametre.IsGenSecurOnUniteAdm = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            ' Titles and yes/no values come from My.Resources, which resolves strings for the
            ' current UI culture. The stored history text therefore follows the culture active
            ' during the build, and both builds of one update use the same culture, so their
            ' values compare consistently.
            paramH.ColumnTitle = My.Resources.Parametres.GenSecurOnUniteAdm
            listHistoryParams.Add(paramH)

            ' A fresh History is created before each row. Reusing the previous instance would put
            ' the same object in the list several times, and every entry would end up showing the
            ' last value written.
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsGenSecurWithConfidentiality = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenSecurWithConfidentiality
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsGenSecurOnObject = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.GenSecurOnObject
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsGenSecurOnConvention = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.GenSecurOnConvention
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsGenSecurOnState = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenSecurOnState
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsSynchroWithAD = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.SynchroWithAD
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsGenSecurOnWorkflow = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenSecurOnWorkflow
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsManagePermissiveSecurity = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ManagePermissiveSecurity
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.PropagatePermissiveSecurity = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.PropagatePermissiveSecurity
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The MFA group is three consecutive rows: the activation flag, the remember flag, and
            ' the expiry period rendered below.
            If unParametre.ActivateMFA = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ActivateMFA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.RememberMFA = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.RememberMFA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Each of the seven parametresDelaisMFA members maps to its own resource label. A
            ' value matching none of them leaves ColumnValue as History's constructor set it, and
            ' the row is still added, so the position count stays the same.
            Select Case unParametre.ExpirationMFA
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.UnJour
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais1
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.SeptJours
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais7
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.QuatorzeJours
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais14
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.TrenteJours
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais30
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.SoixanteJours
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais60
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.QuatreVingDixJours
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais90
                Case GALMEZA.Weldarex.AlroTo.Commun.parametresDelaisMFA.TroisCentSoixanteCinq
                    paramH.ColumnValue = My.Resources.Parametres.MFA_delais365
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.ExpirationMFA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AzureADAlrotoAccountLogin = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.AzureADAlrotoAccountLogin
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.HideDeniedObjects = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.HideDeniedObjects
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.HideIMDFolderHomePage = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.HideIMDFolderHomePage
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.HideIMDFolderAlrotoIS = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.HideIMDFolderAlrotoIS
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            ' The flag IsGenAffichageDuVolume is logged under the AffichageVolume title; each
            ' block pairs its property and title by hand, so both must be kept in step when a
            ' block is edited.
            If unParametre.IsGenAffichageDuVolume = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.AffichageVolume
            listHistoryParams.Add(paramH)

            'Ajout de ValidGIDUnitAdm dans l'historique des paramètres 
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsValidateGIDUnitAdm = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ValidateGIDUnitAdm
            listHistoryParams.Add(paramH)

            'Ajout de l'option "Verrou d'édition"
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsVerrouEdition = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.VerrouEdition
            listHistoryParams.Add(paramH)

            'Ajout de l'option "Verrouillage automatique"
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.AutoLockModifyFile = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.AutoLockModifyFile
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.AffichageMiniatures = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.AffichageMiniatures
            listHistoryParams.Add(paramH)

            ' Numeric settings go through ToString, so the row holds the number as text. For
            ' example, MaxObjSuppr = 50 gives "50", and a change from 50 to 60 is detected as a
            ' text difference.
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.MaxObjSuppr.ToString
            paramH.ColumnTitle = My.Resources.Parametres.MaxObjSuppr
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.NombreEtiquettesDefaut.ToString
            paramH.ColumnTitle = My.Resources.Parametres.NombreEtiquettesDefaut
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsUpdateDateDocument = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.UpdateDateDocument
            listHistoryParams.Add(paramH)

            'Ajout de deux parametres dans le bordereau d'archivage physique - Ajout des parametres dans HISTORY
            paramH = New History()
            ' From here, string settings are assigned directly to ColumnValue, without a yes/no
            ' mapping or ToString call, so the exact stored text is what gets compared and logged.
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.NumeroCalendrier
            paramH.ColumnTitle = My.Resources.Parametres.BordereauNoCalendrier
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.NumeroOrganismePublic
            paramH.ColumnTitle = My.Resources.Parametres.BordereauNoOrganismePublic
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.DescriptionOrganismePublic
            paramH.ColumnTitle = My.Resources.Parametres.BordereauDescripOrganismePub
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ReponseCourrielPredefini
            paramH.ColumnTitle = My.Resources.Parametres.ReponseCourrielPredefini
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.EnvoieCourrielPredefini
            paramH.ColumnTitle = My.Resources.Parametres.EnvoieCourrielPredefini
            listHistoryParams.Add(paramH)
            'Fin des deux parametres du bordereau d'archivage physique

            'ajout FS
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.CreateFactSheet = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.CreateFactSheet
            listHistoryParams.Add(paramH)
            'fin ajout fs

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.PdfPreviewFolderBookmark = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.FolderBookmark
            listHistoryParams.Add(paramH)

            ' Ordre de fonction des copies physiques
            ' Ajout de ManageNumericCopy
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.ManageNumericCopy = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ManageNumericCopy
            listHistoryParams.Add(paramH)

            'Ajout d'un parametre dans Maximiser la longueur des titres du dossier physique
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.MaxLengthTitleDocPhysique.ToString
            paramH.ColumnTitle = My.Resources.Parametres.MaxLengthTitleDocPhysique
            listHistoryParams.Add(paramH)


            ' This row is built inside Try. If any id conversion or object lookup throws, the
            ' exception is discarded and the row is not added, which moves every later row one
            ' position earlier in this build's list.
            Try
                paramH = New History
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                'Split avec un separateur propre à chaque parametre lors de la sauvegarde des parametres
                'Les ids sont donc separés par une virgule et ont êtes inseré dans la table IDsHiddenInFolderMangtView
                If Not String.IsNullOrEmpty(unParametre.HideIMDFolderGM) Then
                    ' HideIMDFolderGM holds object ids separated by commas. Each part is converted
                    ' with CLng and resolved to its object's title, and the titles are joined with
                    ' a comma and a space, so "12,40" gives the title of 12, then ", ", then the
                    ' title of 40. A part that is not a number makes CLng throw, and the row is
                    ' dropped.
                    Dim ids As String() = unParametre.HideIMDFolderGM.Split(Char.Parse(","))
                    Dim objet As GEDObjet
                    For i As Integer = 0 To ids.Length - 1 Step 1
                        objet = ObjetSysteme.GetObjetSimple(CLng(ids(i)), m_oSession)
                        If String.IsNullOrEmpty(paramH.ColumnValue) Then
                            paramH.ColumnValue = objet.Titre
                        Else
                            paramH.ColumnValue += ", " & objet.Titre
                        End If
                    Next
                Else
                    ' An empty or Nothing setting gives an empty value without any lookup.
                    paramH.ColumnValue = String.Empty
                End If
                paramH.ColumnTitle = My.Resources.Parametres.HideIMDFolderGM
                listHistoryParams.Add(paramH)
            Catch ex As Exception
                'empty
            End Try

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.ActivateFileViewer = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ActivateFileViewer
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' This row has the same title and value source as the MaxLengthTitleDocPhysique row
            ' added earlier, so that setting appears twice in each build; each copy is compared at
            ' its own position, and a change to it yields two changed rows.
            paramH.ColumnValue = unParametre.MaxLengthTitleDocPhysique.ToString
            paramH.ColumnTitle = My.Resources.Parametres.MaxLengthTitleDocPhysique
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.DisableFileAddOnTask = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DisableFileAddOnTask
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            'Parametre generé automatiquement lors de la creation de la convention/ possibilité désactivé dans la recherche avancé - besoin masqué le code de classification pour la securité
            paramH.ColumnValue = unParametre.ClasMasqueCodeClassification.ToString
            paramH.ColumnTitle = My.Resources.Parametres.MasqueCodeClass

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.SequenceSeparator
            paramH.ColumnTitle = My.Resources.Parametres.SequenceSeparator
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.MasqueSequence
            paramH.ColumnTitle = My.Resources.Parametres.MasqueSequence
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsActivationNoSeqDossierPhysique = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ActivationNoSeqDossierPhysique
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsActivationNoSeqDossierGID = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ActivationNoSeqDossierGID
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsActivationNoSeqFichier = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.ActivationNoSeqFichier
            listHistoryParams.Add(paramH)

            'Validation du ClasCodeAvecPlan - Ajout d'un parametre dans la creation de la convention- Activer le controle du code par rapport au plan de classification
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsClasValidCodeAvecPlan = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ValidationCodePlanClass
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsClasModifPeriodesConservation = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ModifPeriodesCons
            listHistoryParams.Add(paramH)

            'Début - Validation de la durée avec calendrier - charger paramètre dans Parametres - on charge le paramètre dans parametres ModuleManagement.vb
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsClasValidDureeAvecCalendrier = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ValidationDureeCal
            listHistoryParams.Add(paramH)
            'Fin - Validation de la durée avec calendrier

            ' Paramètres pour generer titre automatique pour le plan de classif
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsClasGenererTitrePlanNiv1 = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenererTitreAutoNiv1
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsClasGenererTitrePlanNiv2 = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenererTitreAutoNiv2
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.IsClasGenererTitrePlan = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.GenererTitreAuto
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsSubdUniforme = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.SubdUniforme
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsSubdNominative = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.SubdNominative
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsSubdSpecifique = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.SubdSpecifique
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The three mask strings are logged whether or not their matching subdivision flag
            ' above is on, so a mask change counts as a change even while its flag is off.
            paramH.ColumnValue = unParametre.SubUniformeMasque
            paramH.ColumnTitle = My.Resources.Parametres.SubUniformeMasque
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.SubdNominativeMasque
            paramH.ColumnTitle = My.Resources.Parametres.SubdNominativeMasque
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.SubdSpecifiqueMasque
            paramH.ColumnTitle = My.Resources.Parametres.SubdSpecifiqueMasque
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Logged as the number text, not a month name; for example, 4 gives "4".
            paramH.ColumnValue = unParametre.CalMoisDebutAnnneeFinanciere.ToString
            paramH.ColumnTitle = My.Resources.Parametres.CalMoisDebutAnnneeFinanciere
            listHistoryParams.Add(paramH)

            'Annee tampon
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The value is read from GenDureeConservation and titled
            ' DureeConservationNbanneeTampon; it is stored as number text.
            paramH.ColumnValue = unParametre.GenDureeConservation.ToString
            paramH.ColumnTitle = My.Resources.Parametres.DureeConservationNbanneeTampon
            listHistoryParams.Add(paramH)
            'Fin annnee tampon

            'Ajout de ManualRuleOnObject dans l'historique des paramètres
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres

            If unParametre.ManualRuleOnObject = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.ManualRuleOnObject
            listHistoryParams.Add(paramH)


            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Blanc maps explicitly to empty text, so an unset choice is stored as empty rather
            ' than left at History's default. The other three members of
            ' parametresdateValidationDossierPhysique each map to their own label.
            Select Case unParametre.CalCalDatPhyASA
                Case parametresdateValidationDossierPhysique.Blanc
                    paramH.ColumnValue = String.Empty
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    paramH.ColumnValue = My.Resources.Parametres.AnneeFinanciere
                Case parametresdateValidationDossierPhysique.DateOuverture
                    paramH.ColumnValue = My.Resources.Parametres.DateOuverture
                Case parametresdateValidationDossierPhysique.DateFermeture
                    paramH.ColumnValue = My.Resources.Parametres.DateFermeture
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatPhyASA
            listHistoryParams.Add(paramH)


            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Same mapping as the row above, applied to CalCalDatPhySAI.
            Select Case unParametre.CalCalDatPhySAI
                Case parametresdateValidationDossierPhysique.Blanc
                    paramH.ColumnValue = String.Empty
                Case parametresdateValidationDossierPhysique.AnneFinanciere
                    paramH.ColumnValue = My.Resources.Parametres.AnneeFinanciere
                Case parametresdateValidationDossierPhysique.DateOuverture
                    paramH.ColumnValue = My.Resources.Parametres.DateOuverture
                Case parametresdateValidationDossierPhysique.DateFermeture
                    paramH.ColumnValue = My.Resources.Parametres.DateFermeture
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatPhySAI
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsMustHaveOpenCloseDate = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.MustHaveOpenCloseDate
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.ValidateClosingDateOpenPeriod = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.ValidateClosingDateOpenPeriod
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' These rows use ParametresDateValidationTypes, a different enum from the
            ' physical-folder rows above. Blanc again gives empty text, and creation, modification
            ' and document date each give their own label.
            Select Case unParametre.CalCalDatElectASA
                Case ParametresDateValidationTypes.Blanc
                    paramH.ColumnValue = String.Empty
                Case ParametresDateValidationTypes.DateDeCreation
                    paramH.ColumnValue = My.Resources.Parametres.DateDeCreation
                Case ParametresDateValidationTypes.DateDeModification
                    paramH.ColumnValue = My.Resources.Parametres.DateDeModification
                Case ParametresDateValidationTypes.DateDuDocument
                    paramH.ColumnValue = My.Resources.Parametres.DateDuDocument
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatElectASA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            Select Case unParametre.CalCalDatElectSAI
                Case ParametresDateValidationTypes.Blanc
                    paramH.ColumnValue = String.Empty
                Case ParametresDateValidationTypes.DateDeCreation
                    paramH.ColumnValue = My.Resources.Parametres.DateDeCreation
                Case ParametresDateValidationTypes.DateDeModification
                    paramH.ColumnValue = My.Resources.Parametres.DateDeModification
                Case ParametresDateValidationTypes.DateDuDocument
                    paramH.ColumnValue = My.Resources.Parametres.DateDuDocument
            End Select

            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatElectSAI
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' A value of -1 or lower means no level is set and gives NotDefined without a lookup.
            ' From 0 up, the level is fetched on the shared session, and an id with no matching
            ' level also gives NotDefined. For example, 3 with a stored level logs that level's
            ' LevelDescription.
            If unParametre.DeclasConfidentASA > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentASA)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription

                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined

                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If

            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentASA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Same rule as the row above; the six declassification rows differ only in the
            ' property read and the title.
            If unParametre.DeclasConfidentAINA > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentAINA)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription
                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined
                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentAINA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.DeclasConfidentSAINA > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentSAINA)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription
                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined
                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentSAINA
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.DeclasConfidentASA_ELEC > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentASA_ELEC)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription
                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined
                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentASA_ELEC
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.DeclasConfidentAINA_ELEC > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentAINA_ELEC)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription
                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined
                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentAINA_ELEC
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.DeclasConfidentSAINA_ELEC > -1 Then
                Dim Confid As Confidentiality = Confidentiality.GetConfidentiality(m_oSession, unParametre.DeclasConfidentSAINA_ELEC)
                If Confid IsNot Nothing Then
                    paramH.ColumnValue = Confid.LevelDescription
                Else
                    paramH.ColumnValue = My.Resources.Parametres.NotDefined
                End If
            Else
                paramH.ColumnValue = My.Resources.Parametres.NotDefined
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DeclasConfidentSAINA_ELEC
            listHistoryParams.Add(paramH)

            ' Ajout de ManageContainer
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsManageContainer = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ManageContainer
            listHistoryParams.Add(paramH)

            ' Ajout de DepDelaiEmprunt
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Only the raw number is logged as text; no unit is added.
            paramH.ColumnValue = unParametre.DepDelaiEmprunt.ToString
            paramH.ColumnTitle = My.Resources.Parametres.DepDelaiEmprunt
            listHistoryParams.Add(paramH)

            ' Ajout de DepValiderLocalisation
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsDepValiderLocalisation = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DepValiderLocalisation
            listHistoryParams.Add(paramH)

            ' Ajout de DepNbreSegments
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.DepNbreSegments.ToString
            paramH.ColumnTitle = My.Resources.Parametres.DepNbreSegments
            listHistoryParams.Add(paramH)

            ' Ajout de InformationsParDepot
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsInformationsParDepot = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.InformationsParDepot
            listHistoryParams.Add(paramH)

            ' Ajout de DepMasqueLocalisation
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.DepMasquelocalisation
            paramH.ColumnTitle = My.Resources.Parametres.DepMasqueLocalisation
            listHistoryParams.Add(paramH)

            ' Ajout de DepMasqueNoContenant
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.DepMasqueNoContenant
            paramH.ColumnTitle = My.Resources.Parametres.DepMasqueNoContenant
            listHistoryParams.Add(paramH)

            ' Ajout de DepGenererNoContenant
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsDepGenererNoContenant = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DepGenererNoContenant
            listHistoryParams.Add(paramH)

            'Ajout de ModelTask
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsModelTask = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ModelTask

            listHistoryParams.Add(paramH)

            'Bloquer l'ajout manuel de tache sur un objet
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.CantAddTaskOnObjet = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.CantAddTaskOnObjet

            listHistoryParams.Add(paramH)

            'Possibilité du verrouillage de la tache
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsAutoLockTask = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.AutoLockTask
            listHistoryParams.Add(paramH)

            'Valider que le document principal est présent avant de completer une tache
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsValidMainDocTask = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.ValidMainDocTask

            listHistoryParams.Add(paramH)

            'Capacité du système à créer un courriel lorsque l'on demande une signature électronique
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.IsAutoBuildSendEmail = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.AutoBuildSendEmail

            listHistoryParams.Add(paramH)

            'Champ "Numéro de la tâche" dans la tâche
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.TaskNumberActivate = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.TaskNumberActivate

            listHistoryParams.Add(paramH)

            'Possibilité aux administrateurs d'éditer le label "Tache"
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Free text copied as is, so any edit to the label wording, including case, counts as
            ' a change.
            paramH.ColumnValue = unParametre.LabelForFirstLevelTask
            paramH.ColumnTitle = My.Resources.Parametres.LabelForFirstLevelTask

            listHistoryParams.Add(paramH)

            'Sécurisation sur une action d'une tache
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.SecurityOnTaskDates = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.SecurityOnTaskDates

            listHistoryParams.Add(paramH)
            'Permettre le regroupement des taches et surtout de permettre une sous-tache après la date d'échéance
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AddChildTaskAfterDueDate = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.AddChildTaskAfterDueDate

            listHistoryParams.Add(paramH)
            'Permettre de completer une tache parent meme si toutes ses sous taches ne sont pas complétés
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.CloseTaskAnytime = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.CloseTaskAnytime

            listHistoryParams.Add(paramH)
            'CSP INBOX ID
            ' Ajout du parametre pour voir si la piece jointe dupliquer de la tache doit être recopier dans un dossier des formulaire cspfolder
            Try
                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' A positive folder id is turned into a readable path by BuildPathParent. Only its
                ' ByRef PathText output is used, and the returned id string is ignored. For
                ' example, folder B under A under a convention root gives the convention title,
                ' then " -> A -> B". An id of 0 or less gives empty text, and any exception drops
                ' the row.
                Dim lCspInboxID As Long = unParametre.CspInboxID

                If lCspInboxID > 0 Then
                    Dim pathtextInboxID As String = String.Empty
                    BuildPathParent(lCspInboxID, GEDObjetTypes.Dossier, m_oSession, pathtextInboxID)
                    paramH.ColumnValue = pathtextInboxID
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.CspInboxID
                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try
            'END CSP INBOX ID

            'CSP FORMS ID
            ' Ajout du parametre pour voir si la piece jointe dupliquer de la tache doit être recopier dans un dossier des formulaire cspfolder
            Try
                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' Rendered exactly like the inbox folder row above, for CspFormsID.
                Dim lCspFormsID As Long = unParametre.CspFormsID

                If lCspFormsID > 0 Then
                    Dim pathtextFormsID As String = String.Empty
                    BuildPathParent(lCspFormsID, GEDObjetTypes.Dossier, m_oSession, pathtextFormsID)
                    paramH.ColumnValue = pathtextFormsID
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.CspFormsID

                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try
            'END CSP FORMS ID

            ' Ajout du parametre pour voir si la piece jointe dupliquer de la tache doit être recopier dans un dossier des formulaire cspfolder
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' A plain flag built outside any Try, so it is added even if one or both folder rows
            ' above were dropped.
            If unParametre.CspInboxAfterNewFomSave = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.CspInboxAfterNewFomSave
            listHistoryParams.Add(paramH)

            'fin pièce jointe tache

            Try
                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' A positive id is resolved to the stored object's title; 0 or less gives empty
                ' text. If anything in the lookup throws, the Catch discards it and no row is
                ' added for the schedule template.
                Dim templateScheduleId As Long = unParametre.TemplateScheduleId
                Dim templateScheduleTitle As String
                If templateScheduleId > 0 Then
                    Dim templateSchedule As GEDObjet = ObjetSysteme.GetObjetSimple(templateScheduleId, m_oSession)
                    templateScheduleTitle = templateSchedule.Titre
                    paramH.ColumnValue = templateScheduleTitle
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.TemplateScheduleID
                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try


            ' Nine style flags follow, in bold, underline, italic order for three groups:
            ' sections, sections with form, and other items; NewLineBeforeMasterSection comes
            ' after them.
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionBold = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionBold
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionUnderline = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionUnderline
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionItalic = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionItalic
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionWithFormBold = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionWithFormBold
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionWithFormUnderline = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionWithFormUnderline
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleSectionWithFormItalic = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleSectionWithFormItalic
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleOtherItemBold = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleOtherItemBold
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleOtherItemUnderline = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleOtherItemUnderline
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StyleOtherItemItalic = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.StyleOtherItemItalic
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.NewLineBeforeMasterSection = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.NewLineBeforeMasterSection
            listHistoryParams.Add(paramH)

            'Resolution
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The resolution numbering settings come next: the auto flag, the static part text,
            ' its position, the digit count, the next number and the wording.
            If unParametre.AutoGenerateResolutionNumber = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If

            paramH.ColumnTitle = My.Resources.Parametres.AutoGenerateResolutionNumber
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ResolutionNumberStaticPart
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionNumberStaticPart

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Unlike the other flags, this one is rendered as a prefix or suffix label, not
            ' yes/no, under the ResolutionNumberStaticPartPosition title.
            If unParametre.ResolutionNumberStaticPartIsPrefix = True Then
                paramH.ColumnValue = My.Resources.Parametres.ResolutionNumberStaticPartIsPrefix
            Else
                paramH.ColumnValue = My.Resources.Parametres.ResolutionNumberStaticPartIsSuffix
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionNumberStaticPartPosition

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ResolutionNumberNbrCharacter.ToString
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionNumberNbrCharacter

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Logged as number text, so any difference in the counter between the stored and the
            ' new record shows up as a changed row.
            paramH.ColumnValue = unParametre.ResolutionNumberNextNumber.ToString
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionNumberNextNumber

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ResolutionWording
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionWording

            listHistoryParams.Add(paramH)

            Try
                Dim templateResolution As GEDObjet
                Dim templateResolutionTitle As String

                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' Resolved like the other template ids: a positive id becomes the object's title,
                ' otherwise empty text, and any exception drops the row.
                Dim templateResolutionID As Long = unParametre.TemplateResolutionID
                If templateResolutionID > 0 Then
                    templateResolution = ObjetSysteme.GetObjetSimple(templateResolutionID, m_oSession)
                    templateResolutionTitle = templateResolution.Titre
                    paramH.ColumnValue = templateResolutionTitle
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.TemplateResolutionID

                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try

            'Resolution minute

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ListMembersFormatResolution
            paramH.ColumnTitle = My.Resources.Parametres.ListMembersFormatResolution

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.NextNumPageMinutes.ToString
            paramH.ColumnTitle = My.Resources.Parametres.NextNumPageMinutes

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.ResolutionNumberProposedBy = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.ResolutionNumberProposedBy

            listHistoryParams.Add(paramH)

            ' Minutes
            Try
                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' Same template rule for the minutes template: title for a positive id, empty text
                ' otherwise, row dropped if the lookup throws.
                Dim templateMinutesID As Long = unParametre.TemplateMinutesID
                If templateMinutesID > 0 Then
                    Dim templateMinutes As GEDObjet = ObjetSysteme.GetObjetSimple(templateMinutesID, m_oSession)
                    paramH.ColumnValue = templateMinutes.Titre
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.TemplateMinutesID

                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ListMembersFormat
            paramH.ColumnTitle = My.Resources.Parametres.ListMembersFormat

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ResolutionWordingMinutes
            paramH.ColumnTitle = My.Resources.Parametres.ResolutionWordingForMinutes

            listHistoryParams.Add(paramH)

            'Heure de debut des reunions
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.StartTimeAndDuration = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.StartTimeAndDuration

            listHistoryParams.Add(paramH)

            'Conseil Municipal
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.MunicipalCouncil = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.MunicipalCouncil

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.ExtractContentForm = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If


            paramH.ColumnTitle = My.Resources.Parametres.ExtractContentForm

            listHistoryParams.Add(paramH)

            'Ajout d'un parametre a l'interface AdminGED
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.GenerateSubSectionBookmark = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.GenerateSubSectionBookmark

            listHistoryParams.Add(paramH)

            'Ajout d'un parametre de tache Agenda a l'interface AdminGED
            Try
                paramH = New History()
                paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
                ' Same template rule for the diary template id.
                Dim templateDiaryID As Long = unParametre.TemplateDiaryID
                Dim templateDiaryTitle As String
                If templateDiaryID > 0 Then
                    Dim templateDiary As GEDObjet = ObjetSysteme.GetObjetSimple(templateDiaryID, m_oSession)
                    templateDiaryTitle = templateDiary.Titre
                    paramH.ColumnValue = templateDiaryTitle
                Else
                    paramH.ColumnValue = String.Empty
                End If

                paramH.ColumnTitle = My.Resources.Parametres.TemplateDiaryID
                listHistoryParams.Add(paramH)
            Catch ex As Exception
            End Try

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The CSP model title and the four meta-value strings below are copied as is.
            paramH.ColumnValue = unParametre.TitleModelMetaCSP
            paramH.ColumnTitle = My.Resources.Parametres.TitleModelMetaCSP
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ScheduleMetaValue
            paramH.ColumnTitle = My.Resources.Parametres.ScheduleMetaValue
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.DiaryMetaValue
            paramH.ColumnTitle = My.Resources.Parametres.DiaryMetaValue
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.ResoMetaValue
            paramH.ColumnTitle = My.Resources.Parametres.ResoMetaValue
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.PVMetaValue
            paramH.ColumnTitle = My.Resources.Parametres.PVMetaValue
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.LineReturnCommentReso = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.LineReturnCommentReso
            listHistoryParams.Add(paramH)

            'Ajout du parametre de securité - Transfer de document a l'extérieur de la convention par le CSP
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            Dim transferDocConvention As Convention

            ' A positive ConvIdGD is resolved to its convention's title outside any Try, so an
            ' exception here propagates to the caller and stops the whole build, unlike the
            ' template rows; 0 or less gives empty text.
            If unParametre.ConvIdGD > 0 Then
                transferDocConvention = Convention.GetConvention(unParametre.ConvIdGD, m_oSession)
                paramH.ColumnValue = transferDocConvention.Titre
            Else
                paramH.ColumnValue = String.Empty
            End If
            paramH.ColumnTitle = My.Resources.Parametres.TransferDocumentConvention
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            Dim transferConvCSP As Convention

            ' Same handling for ConvIdCSP: convention title for a positive id, empty otherwise,
            ' and exceptions are not caught.
            If unParametre.ConvIdCSP > 0 Then
                transferConvCSP = Convention.GetConvention(unParametre.ConvIdCSP, m_oSession)
                paramH.ColumnValue = transferConvCSP.Titre
            Else
                paramH.ColumnValue = String.Empty
            End If
            paramH.ColumnTitle = My.Resources.Parametres.TransferConventionCSP
            listHistoryParams.Add(paramH)

            'CSP - META CERTIF CODE
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The certificate code, next number and wording are three separate rows; the number is
            ' stored as text.
            paramH.ColumnValue = unParametre.CreditCertifCode
            paramH.ColumnTitle = My.Resources.Parametres.CreditCertificatCode
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.CreditCertifNextNumber.ToString
            paramH.ColumnTitle = My.Resources.Parametres.CreditCertifNextNumber
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.CreditCertificateWording
            paramH.ColumnTitle = My.Resources.Parametres.CreditCertifWordingInTemplates
            listHistoryParams.Add(paramH)

            'CSP - SelectionDesLangues de signature

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Both signature language values are copied as is, first then second.
            paramH.ColumnValue = unParametre.CSP_Language_1
            paramH.ColumnTitle = My.Resources.Parametres.FirstLanguageUsed
            listHistoryParams.Add(paramH)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            paramH.ColumnValue = unParametre.CSP_Language_2
            paramH.ColumnTitle = My.Resources.Parametres.SecondLanguageUsed
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.ShowFormPreview = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ShowFormPreview
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.GeneratePrincipalPoints = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.GeneratePrincipalPoints
            listHistoryParams.Add(paramH)


            ' Gid Contenant Parametre Visionneuse
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.ActivateFileViewerGC = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ActivateFileViewerGC
            listHistoryParams.Add(paramH)

            'Ajout du parametre activer/desactiver dans CSP
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.ActivateTaskModelMetadata = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.ActivateTaskModelMetadata
            listHistoryParams.Add(paramH)

            'Deux fonctionnalites de Delegation
            'Ajout des paramétres de regle sur la delegation
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The four delegation rules and the grant-permissions flag are five separate yes/no
            ' rows, in that order.
            If (unParametre.RegleDelegation1 = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DelegateRule1
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.RegleDelegation2 = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DelegateRule2
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.RegleDelegation3 = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DelegateRule3
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.RegleDelegation4 = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DelegateRule4
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.DelegationGrantPermissions = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.DelegationGrantPermissions
            listHistoryParams.Add(paramH)
            'Fin des paramétres de regle sur la delegation

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If (unParametre.AddAttachmentsInMergePreview = True) Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.AddAttachmentsInMergePreview
            listHistoryParams.Add(paramH)

            'Ajout du paramètre pour l'option de nb par séquence et nb global
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' The per-classification and global sequence options are logged as two independent
            ' flags; nothing here prevents both from reading yes.
            If unParametre.OpNoSequenceClassification = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.OptionNbSequence

            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.OpNoSequenceGlobal = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.OptionNbGlobal

            listHistoryParams.Add(paramH)

            'CSP - Forcer l'affichage des meta-options de sélection de signataires avant l'approbation d'un formulaire
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.CspForceViewingBeforeApproval = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.CspForceViewingBeforeApproval

            listHistoryParams.Add(paramH)


            '*** Signature automatique **********

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Automatic signature and its display options form five consecutive yes/no rows.
            If unParametre.SignatureAutomatique = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.Signatureautomatique
            listHistoryParams.Add(paramH)


            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AfficherDate = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.Afficherdate
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AfficherNomTexte = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.Affichernomtexte
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AffichageSignature1 = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.Affichagesignature1
            listHistoryParams.Add(paramH)

            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.AffichageSignature2 = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.Affichagesignature2
            listHistoryParams.Add(paramH)
            '********************

            '*** Ajout de la fermeture des sous taches lors de la complétion d'une tache ***
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.CloseSubTasksOnComplete = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.CloseSubTasksOnComplete
            listHistoryParams.Add(paramH)
            '********************

            'Ajout du paramètre BlockEditFormInApproval pour verrouiller le formulaire lors de la circulation
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            If unParametre.BlockEditFormInApproval = True Then
                paramH.ColumnValue = My.Resources.Parametres.SelectionOui
            Else
                paramH.ColumnValue = My.Resources.Parametres.SelectionNon
            End If
            paramH.ColumnTitle = My.Resources.Parametres.BlockEditFormInApproval
            listHistoryParams.Add(paramH)

            'Ajout du paramètre CalCalDatObj365ASA Date de référence pour Obj365 lors de la création (DateCreation / DateModification)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            ' Only DateDeCreation and DateDeModification have a case. Blanc, DateDuDocument or any
            ' other value leaves ColumnValue as History's constructor set it, and the row is still
            ' added.
            Select Case unParametre.CalCalDatObj365ASA
                Case ParametresDateValidationTypes.DateDeCreation
                    paramH.ColumnValue = My.Resources.Parametres.DateDeCreation
                Case ParametresDateValidationTypes.DateDeModification
                    paramH.ColumnValue = My.Resources.Parametres.DateDeModification
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatObj365ASA
            listHistoryParams.Add(paramH)

            'Ajout du paramètre CalCalDatObj365SAI Date de référence pour Obj365 lors de la modification (DateCreation / DateModification)
            paramH = New History()
            paramH.IdColumnName = History.HistoryColumnName.ModificationParametres
            Select Case unParametre.CalCalDatObj365SAI
                Case ParametresDateValidationTypes.DateDeCreation
                    paramH.ColumnValue = My.Resources.Parametres.DateDeCreation
                Case ParametresDateValidationTypes.DateDeModification
                    paramH.ColumnValue = My.Resources.Parametres.DateDeModification
            End Select
            paramH.ColumnTitle = My.Resources.Parametres.CalCalDatObj365SAI
            listHistoryParams.Add(paramH)

            ' The list is returned unsaved; rows get their event id and are persisted only in
            ' EnregistrerHistoriqueParametres.
            Return listHistoryParams
        End Function

        ''' <summary>
        ''' Compares the new settings with the stored ones, row by row as ConstruireHistoriqueParametres
        ''' builds them, and records only the rows whose value changed, under one Modifier event. No
        ''' change, no event. An empty userName logs the event under the thread principal's name.
        ''' </summary>
        Private Sub VerificationModifParamsHistorique(ByVal unParametre As Parametres, ByVal unParametreAnc As Parametres, ByVal userName As String)
            ' Both records go through the same builder, so row i carries the same title in both
            ' lists whenever both builds add the same rows. A Try block that drops a row in only
            ' one build shifts the pairing for every row after it.
            Dim nouvelles As HistoryList = ConstruireHistoriqueParametres(unParametre)
            Dim anciennes As HistoryList = ConstruireHistoriqueParametres(unParametreAnc)
            Dim modifiees As New HistoryList()
            For i As Integer = 0 To nouvelles.Count - 1
                ' A new row with no counterpart at the same index counts as changed, and old rows
                ' beyond the new count are ignored. String.Equals compares ordinally and is
                ' case-sensitive, and Nothing equals only Nothing, so a value going from Nothing
                ' to empty text is a change. For example, IsVerrouEdition stored False and now
                ' True gives SelectionNon versus SelectionOui, so that row is kept.
                If i >= anciennes.Count OrElse Not String.Equals(nouvelles(i).ColumnValue, anciennes(i).ColumnValue) Then
                    modifiees.Add(nouvelles(i))
                End If
            Next
            If modifiees.Count > 0 Then
                EnregistrerHistoriqueParametres(modifiees, TypeEvenement.Modifier, unParametre, userName)
            End If
        End Sub

        ''' <summary>
        ''' One event is logged for the whole batch, and every row passed in is linked to it and
        ''' saved.
        ''' </summary>
        Private Sub EnregistrerHistoriqueParametres(ByVal listHistoryParams As HistoryList, ByVal typeEve As TypeEvenement, ByVal unParametre As Parametres, ByVal userName As String)
            'Ajouter dans l'historique
            Dim laConvention As Convention = Convention.GetConvention(unParametre.IdConvention, m_oSession)
            ' The event description is the parameters title resource, then " - ", then the
            ' convention's CodeFormat; the convention is fetched with unParametre.IdConvention on
            ' the shared session.
            Dim description As String = My.Resources.Parametres.TitreParametres & " - " & laConvention.CodeFormat
            Dim evt As Evenement
            ' An empty or Nothing userName selects the LoguerEvenement overload without a user;
            ' otherwise the name is passed as the last argument.
            If String.IsNullOrEmpty(userName) Then
                evt = GestionnaireEvenements.LoguerEvenement(typeEve, unParametre.IdParametres, GEDEntiteTypes.Parametres, description, m_oSession)
            Else
                evt = GestionnaireEvenements.LoguerEvenement(typeEve, unParametre.IdParametres, GEDEntiteTypes.Parametres, description, m_oSession, userName)
            End If
            ' Rows are saved only after the event exists, because each one needs evt.IdEvenement;
            ' they are saved one at a time in list order.
            For Each unEvt As History In listHistoryParams
                unEvt.IdEvenement = evt.IdEvenement
                unEvt.Save(m_oSession)
            Next
        End Sub

        ''' <summary>
        ''' For a folder or a physical document, returns the ids from the top folder down as
        ''' "/top/.../folder" and writes the titles joined by " -&gt; " into PathText. For example,
        ''' folder 9 titled B under 5 titled A under 1 titled root returns "/1/5/9" and sets
        ''' PathText to the convention title, then " -&gt; A -&gt; B".
        ''' </summary>
        Public Shared Function BuildPathParent(ByVal idParent As Long, _
                                       ByVal objType As GEDObjetTypes, _
                                       ByVal objSession As DALSession, _
                                       ByRef PathText As String) As String

            Dim strReturn As String = String.Empty

            Dim gedObj As GEDObjet = Nothing

            Dim objctxt As New ContenantContexte(objSession)

            ' PathText is reset so the loop's first-title test starts from an empty path whatever
            ' the caller passed in.
            PathText = String.Empty

            ' For a physical document the walk starts at the document's parent folder, and the
            ' document's own title is appended at the end; the document's id is not part of the
            ' returned id path.
            If objType = GEDObjetTypes.DocumentPhysique Then
                gedObj = ObjetSysteme.GetObjetSimple(idParent, objSession)
                idParent = gedObj.IDParent
            End If
            ' The list runs from the starting folder at index 0 up to the topmost folder at the
            ' last index, so the loop walks it backwards to print the path top-down.
            Dim DossierParentList As DossierList = GetDossierParentList(idParent, objSession)
            For c As Integer = DossierParentList.Count - 1 To 0 Step -1
                ' A folder titled exactly root is shown under the title of the object whose id is
                ' the folder's IdConvention; the title is overwritten on the fetched Dossier
                ' object itself.
                If DossierParentList.Item(c).Titre = "root" Then
                    DossierParentList.Item(c).Titre = ObjetSysteme.GetObjetSimple(DossierParentList.Item(c).IdConvention, objSession).Titre
                End If
                ' Only paths with more than four folders are shortened. There, each title longer
                ' than 20 characters becomes its first 20 characters plus "...", except index 0,
                ' the starting folder, which keeps its full title. For example, a 25-character
                ' middle title in a five-folder path shows 20 characters and "...".
                If DossierParentList.Count > 4 Then
                    If DossierParentList.Item(c).Titre.Length > 20 AndAlso c > 0 Then
                        DossierParentList.Item(c).Titre = DossierParentList.Item(c).Titre.Substring(0, 20) & "..."
                    End If
                End If


                ' The first title printed starts the path; each later one is appended after " ->
                ' ".
                If PathText = String.Empty Then
                    PathText = DossierParentList.Item(c).Titre
                Else
                    PathText &= " -> " & DossierParentList.Item(c).Titre
                End If


                ' The id path follows the same top-down order, with one leading slash per folder
                ' and no trailing slash.
                strReturn &= "/" & DossierParentList.Item(c).ID

            Next

            ' gedObj is set only in the physical-document branch above, so this append happens
            ' only for that type.
            If objType = GEDObjetTypes.DocumentPhysique Then
                PathText &= " -> " & gedObj.Titre
            End If


            Return strReturn

        End Function

        ''' <summary>
        ''' Obtient la liste des dossiers parents pour un dossier donné.
        ''' </summary>
        ''' <param name="idParent">L'identifiant pour lequel on veut créer le chemin des parents.</param>
        ''' <returns>Une liste de dossiers parents.</returns>
        ''' <remarks>
        '''    Cycle: Get
        '''    Description: Méthode Statique - Crée le chemin des parents pour le dossier id. </remarks>
        Public Shared Function GetDossierParentList(ByVal idParent As Long, ByVal objSession As DALSession) As DossierList

            Dim oReturn As DossierList = New DossierList()

            'Boucle pour recPrendvoir le chemin jusqu'à la racine du général
            While idParent <> 0

                'Recherche du directory name
                Dim objDossier As Dossier = Dossier.GetDossierSimple(idParent, objSession)

                ' Each fetched folder is added before the Nothing check, so a folder id with no
                ' result adds a Nothing entry and then ends the walk.
                oReturn.Add(objDossier)


                If objDossier IsNot Nothing Then
                    ' The walk climbs through IDParent until it reaches 0, so the list holds one
                    ' entry per level, starting with idParent itself and ending with the folder
                    ' whose parent is 0. An idParent of 0 returns an empty list.
                    idParent = objDossier.IDParent
                Else
                    idParent = 0
                End If

            End While

            Return oReturn

        End Function

    End Class


End Namespace
