' Reads user records from an Oracle database for the user-data interface, mostly from the view
' VUE_INT_LISTE_USAGERS and, for security searches, from a multi-table join. Each public method
' builds an OracleCommand on the session's connection and enlists it in the session's transaction.
' It then appends AND-joined filters and bound parameters to one of the SQL constants, reads the
' rows and turns each into a UserData through a private mapper. The mappers read columns by
' position, so the column order of each SQL constant, and of any column spliced in before " FROM",
' must match what they read. Every failure is logged, then rethrown as a DALException, and the
' reader and command are released in Finally.
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.Commun.Core
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client

#Region "Classe OracleUserDataDAL"

Public Class OracleUserDataDAL
    Inherits BaseDAL
    Implements IUserDataDAL

#Region "Constantes"

    ''' <summary>
    ''' Composite format whose {0} receives the calling method's name; each Catch block then appends
    ''' the original exception message to the result.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Columns 0 to 14 here are exactly the ones CreateUserDataFromDataReader reads by position.
    ''' The trailing space after the view name lets callers append "WHERE ..." directly. GetUser and
    ''' FindUsersBy swap the NOM_PRENOM token with String.Replace, so that token must stay unique in
    ''' this text.
    ''' </summary>
    Private Const SQLFETCHVIEWUSER As String = "select DISTINCT IDPROFIL, CODEUSAGER, NOM_PRENOM, EST_ADMINISTRATEUR, EST_USAGER_SYSTEME, EST_EXPEDITEUR_DESTINATAIRE, IDUSAGER, COURRIEL, COMMENTAIRE, ESTAPPROUVE, DATEDERNIERLOGIN, DATECREATION, DATEBARRE, LANGUE, SYNCHROSECURGRP " &
                                                " FROM VUE_INT_LISTE_USAGERS "
    ''' <summary>
    ''' Columns 0 to 14 match SQLFETCHVIEWUSER except that column 2 is INFOS_FORMAT_USERFONCTION;
    ''' columns 15 to 18 carry the function data read when readFunction is True. Callers insert
    ''' extra columns by replacing " FROM", which occurs once here, so those columns land at
    ''' positions 19 and 20.
    ''' </summary>
    Private Const SQLFETCHVIEWUSERFUNCTIONS As String = "select DISTINCT IDPROFIL, CODEUSAGER, INFOS_FORMAT_USERFONCTION, EST_ADMINISTRATEUR, EST_USAGER_SYSTEME, EST_EXPEDITEUR_DESTINATAIRE, IDUSAGER, COURRIEL, COMMENTAIRE, ESTAPPROUVE, DATEDERNIERLOGIN, DATECREATION, DATEBARRE, LANGUE, SYNCHROSECURGRP, " &
                                                        "IDUSAGERFONCTION, TITREFONCTION, COURRIEL_USAGERFONCTION, DATEINACTIVE_USAGERFONCTION FROM VUE_INT_LISTE_USAGERS "
    ''' <summary>
    ''' Four columns, read by position 0 to 3 in CreateUserListMetaFromDataReader; the trailing
    ''' space lets WHERE and ORDER BY be appended.
    ''' </summary>
    Private Const SQLFETCHViewUserMeta As String = "SELECT DISTINCT IDPROFIL, NOM_PRENOM, TITREFONCTION, UNITADM_USAGERFONCTION FROM VUE_INT_LISTE_USAGERS "

    ''' <summary>
    ''' Columns 0 to 26 follow the order read in CreateUserSecurityDataFromDataReader. :IdConvention
    ''' sits in the last join's ON clause, not in the WHERE clause. So unit-security rows of other
    ''' conventions are still returned, only with NULL unit code and description. A HIDDENUSER value
    ''' of NULL counts as visible. Because the text already ends in a WHERE clause, callers append
    ''' further conditions starting with " AND".
    ''' </summary>
    Private Const SQLFETCHUserSecurity As String = "SELECT PGDOC_USAGER.ID, " &
                                                        " PGDOC_USAGER.EMAIL, " &
                                                        " PGDOC_PROFILE.ID, " &
                                                        " PGDOC_PROFILE.USERNAME, " &
                                                        " PGDOC_PROFILE.PRENOM, " &
                                                        " PGDOC_PROFILE.NOM, " &
                                                        "       PGDOC_PROFILE.TASKSGRANTREAD, " &
                                                        " PGDOC_PROFILE.TASKSGRANTADD, " &
                                                        " PGDOC_PROFILE.TASKSGRANTMODIFY, " &
                                                        " PGDOC_PROFILE.TASKSGRANTDELETE, " &
                                                        "       PGDOC_GROUPE.NOM, PGDOC_PROFILE.NOSYNCHROSECURGRP, " &
                                                        "       PGDOC_PROFILESECURITE.TITRE, " &
                                                        "        PGDOC_PROFILE.STATEACTIVEGRANT, " &
                                                        " PGDOC_PROFILE.STATESEMIACTIVEGRANT, " &
                                                        " PGDOC_PROFILE.STATEINACTIVEGRANT, " &
                                                        "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                                                        "       SYGID_UNITADMSECURITY.GRANTREAD, " &
                                                        " SYGID_UNITADMSECURITY.GRANTADD, " &
                                                        " SYGID_UNITADMSECURITY.GRANTMODIFY, " &
                                                        " SYGID_UNITADMSECURITY.GRANTDELETE, " &
                                                        " SYGID_UNITADMSECURITY.DEFAULT_, " &
                                                        " CONFIDENTIALITY.DESCRIPTION, " &
                                                        "       CONVENTION.CODE, CONVENTIONSECURITY.GRANT_, CONVENTIONSECURITY.GRANTADMIN " &
                                                        "FROM   PGDOC_USAGER " &
                                                        "       RIGHT OUTER JOIN PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME " &
                                                        "       LEFT OUTER JOIN PGDOC_GROUPEUSAGER ON PGDOC_GROUPEUSAGER.IDUSAGER = PGDOC_USAGER.ID " &
                                                        "       LEFT OUTER JOIN PGDOC_GROUPE ON PGDOC_GROUPE.ID = PGDOC_GROUPEUSAGER.IDGROUPE " &
                                                        "       LEFT OUTER JOIN PGDOC_USAGERPROFILESECURITE on PGDOC_USAGERPROFILESECURITE.IDUSAGER = PGDOC_USAGER.ID " &
                                                        "       LEFT OUTER JOIN PGDOC_PROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE " &
                                                        "       LEFT OUTER JOIN CONVENTIONSECURITY ON CONVENTIONSECURITY.USERNAME = PGDOC_USAGER.USERNAME " &
                                                        "       LEFT OUTER JOIN CONVENTION ON CONVENTION.OBJETID = CONVENTIONSECURITY.IDCONVENTION " &
                                                        "       LEFT OUTER JOIN SYGID_UNITADMSECURITY ON SYGID_UNITADMSECURITY.USERNAME = PGDOC_PROFILE.USERNAME " &
                                                        "       LEFT OUTER JOIN CONFIDENTIALITY ON CONFIDENTIALITY.IDCONFIDENTIALITY = SYGID_UNITADMSECURITY.IDCONFIDENTIALITY " &
                                                        "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = SYGID_UNITADMSECURITY.IDUNITEADMINISTRATIVE AND SYGID_UNITEADMINISTRATIVE.IDCONVENTION = :IdConvention " &
                                                        "WHERE  (PGDOC_USAGER.HIDDENUSER <> '1' OR PGDOC_USAGER.HIDDENUSER IS NULL) " &
                                                        "AND (PGDOC_PROFILE.HIDDENUSER <> '1' OR PGDOC_PROFILE.HIDDENUSER IS NULL) "

#End Region

#Region "Variables"

    ''' <summary>
    ''' One logger shared by all instances; every Catch block in the class writes to it before
    ''' rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Casts the session's connection with CType, which throws InvalidCastException when the
    ''' session holds a connection of another type.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Méthodes Public"

    ''' <summary>
    ''' Rechercher des usagers
    ''' </summary>
    ''' <param name="typeSearch">Type de recherche</param>
    ''' <param name="textSearch">Texte de recherche</param>
    ''' <param name="showAbsentUsers">Si les usagers absents doivent être affichés</param>
    ''' <returns>Objet UserDataList</returns>
    ''' <remarks></remarks>
    Public Function FindUsersBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal showAbsentUsers As Boolean) As UserDataList Implements IUserDataDAL.FindUsersBy

        ' Returns an empty list, never Nothing, when no row matches.
        Dim objUserList As New UserDataList
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        Dim filters As String = String.Empty

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHVIEWUSER

        'Filtrer selon la recherche quick
        If Not String.IsNullOrEmpty(textSearch.Trim) Then
            ' At this point filters is still empty, so this separator branch never adds anything
            ' here; it keeps the same append pattern as the later filters.
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If

            ' Comparisons are on the lower-cased type. A type other than the four below adds no
            ' clause, yet the textSearch parameter is still bound further down.
            If typeSearch.ToLower = "username" Then
                'Pour la recherche seulement par username on Ajoute "%" a la fin pour faire une recherche de type "Like"
                filters &= "lower(CODEUSAGER) like :textSearch"
            ElseIf typeSearch.ToLower = "email" Then
                'Pour la recherche seulement par email on Ajoute "%" a la fin pour faire une recherche de type "Like"
                filters &= "lower(COURRIEL) like :textSearch"
            ElseIf typeSearch.ToLower = "nom" Then
                filters &= "lower(NOM_PRENOM) like :textSearch"
            ElseIf typeSearch.ToLower = "infosformat" Then
                ' For this type the selected name column becomes INFOS_FORMAT, so column 2, which
                ' the mapper stores in Nom, holds that value instead of NOM_PRENOM.
                cmd.CommandText = cmd.CommandText.Replace("NOM_PRENOM", "INFOS_FORMAT")
                filters &= "lower(INFOS_FORMAT) like :textSearch"
            End If

            ' Makes the search a prefix match. Example: "Trem" becomes "Trem%", then "trem%" after
            ' ToLower, which matches "tremblay". The untrimmed text is used here, so trailing
            ' spaces become part of the pattern.
            If textSearch(textSearch.Length() - 1).ToString <> "%" Then
                textSearch &= "%"
            End If

            ' The value is lower-cased to match the lower(...) applied to the column in the
            ' filter.
            Oracle.OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
        End If

        'Appliquer le paramétre d'affichage des usagers absent s'il y a lieu
        If showAbsentUsers = False Then
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            filters &= "ESTAPPROUVE > 0"
        End If

        'Condition where si nécessaire
        If Not String.IsNullOrEmpty(filters) Then
            ' This relies on the trailing space in SQLFETCHVIEWUSER, so no separator is added
            ' before WHERE.
            cmd.CommandText &= "WHERE " & filters
        End If

        'Exécuter la cmd
        Try
            ' Rows come back without ORDER BY, so list order is whatever Oracle returns.
            reader = cmd.ExecuteReader()

            While (reader.Read())
                ' Neither function nor unit columns are read here, so only columns 0 to 14 are
                ' mapped.
                objUserList.Add(CreateUserDataFromDataReader(reader, False, False))
            End While
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersBy'", exp)
            ' The original exception is kept as the inner exception of the DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersBy") & exp.Message, exp)
        Finally
            ' The reader is closed and disposed only when it is still open.
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Rechercher des usagers pour la sécurité.
    ''' </summary>
    ''' <param name="idConvention">Identifiant unique de la convention</param>
    ''' <param name="typeSearch">Type de recherche</param>
    ''' <param name="textSearch">Texte de recherche</param>
    ''' <returns>Objet UserDataList</returns>
    ''' <remarks></remarks>
    Public Function FindUsersSecurityBy(ByVal idConvention As Long, ByVal typeSearch As String, ByVal textSearch As String) As UserDataList Implements IUserDataDAL.FindUsersSecurityBy
        ' A user who matches several groups, profiles, conventions or unit-security rows produces
        ' one UserData per joined row.
        Dim objUserList As New UserDataList
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)

        ' Parameters are added in the order their placeholders appear: :IdConvention in the join,
        ' then :textSearch in the appended conditions. ODP.NET binds by position unless the
        ' command binds by name.
        cmd.CommandText = SQLFETCHUserSecurity
        ' Ties the unit-administration join to this convention.
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        'Filtrer selon la recherche quick
        If Not String.IsNullOrEmpty(textSearch.Trim) Then
            ' The base query already has a WHERE clause, so each clause starts with " AND". An
            ' unrecognized type adds no clause.
            If typeSearch.ToLower = "username" Then
                'Pour la recherche seulement par username on Ajoute "%" a la fin pour faire une recherche de type "Like"
                cmd.CommandText &= " AND lower(PGDOC_PROFILE.USERNAME) like :textSearch "
            ElseIf typeSearch.ToLower = "email" Then
                'Pour la recherche seulement par email on Ajoute "%" a la fin pour faire une recherche de type "Like"
                cmd.CommandText &= " AND lower(PGDOC_USAGER.EMAIL) like :textSearch "
            ElseIf typeSearch.ToLower = "nom" Then
                'Pour la recherche seulement par nom on Ajoute "%" a la fin pour faire une recherche de type "Like"
                cmd.CommandText &= " AND lower( PGDOC_PROFILE.NOM " & "|| ', ' || PGDOC_PROFILE.PRENOM) like :textSearch "
            End If

            ' Same prefix rule as in FindUsersBy. Example for type "nom": "tremblay, j" becomes
            ' "tremblay, j%", which matches the concatenation "Tremblay, Jean".
            If textSearch(textSearch.Length() - 1).ToString <> "%" Then
                textSearch &= "%"
            End If

            Oracle.OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
        End If

        ' Sorting by name and then by the joined detail columns keeps each person's fan-out rows
        ' next to one another.
        cmd.CommandText &= " ORDER BY PGDOC_PROFILE.NOM, " &
                             " PGDOC_PROFILE.PRENOM, " &
                             " PGDOC_PROFILE.USERNAME, PGDOC_GROUPE.NOM, PGDOC_PROFILESECURITE.TITRE, CONVENTION.CODE, CONFIDENTIALITY.DESCRIPTION  "

        'Exécuter la cmd
        Try
            reader = cmd.ExecuteReader()

            While (reader.Read())
                ' Maps all 27 columns; every column is null-checked because the outer joins can
                ' leave any of them empty.
                objUserList.Add(CreateUserSecurityDataFromDataReader(reader))
            End While
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersSecurityBy'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersSecurityBy") & exp.Message, exp)
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Rechercher des usagers et leurs fonctions
    ''' </summary>
    ''' <param name="typeSearch">Type de recherche</param>
    ''' <param name="textSearch">Texte de recherche</param>
    ''' <param name="idConvention">Identifiant unique de la convention</param>
    ''' <param name="isExpDestMode">Si c'est pour des expéditeurs ou destinataires</param>
    ''' <param name="isAddMode">Si c'est pour des ajouts de fiches</param>
    ''' <param name="showAbsentUsers">Si les usagers absents doivent être affichés</param>
    ''' <returns>Objet UserDataList</returns>
    ''' <remarks></remarks>
    Public Function FindUsersAndFunctionsBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal isExpDestMode As Boolean,
                                            ByVal isAddMode As Boolean, ByVal showAbsentUsers As Boolean) As UserDataList Implements IUserDataDAL.FindUsersAndFunctionsBy
        ' Returns one entry per kept row of the user-function view, ordered by user code and then
        ' formatted function text.
        Dim objUserList As New UserDataList
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        Dim filters As String = String.Empty
        ' Holds column 19 of the current row, reset to 0 for each row so a NULL cannot carry over
        ' from the previous row.
        Dim userIdConvention As Long
        Dim ufConvAssoc As Long
        Dim idUsager As String = String.Empty
        ' Last entry added to the list. Duplicate detection compares each row only with it, which
        ' works because ORDER BY puts rows with the same key next to each other.
        Dim currentUserData As UserData = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)
        ' When idConvention is positive, the text is then widened by replacing " FROM" with
        ' UNITADM_USAGFCT_IDCONV and UA_DEFAULT_IDCONV. These become columns 19 and 20, which the
        ' read loop inspects; without a convention those columns are absent and are never read.
        cmd.CommandText = SQLFETCHVIEWUSERFUNCTIONS

        'Éviter la duplication des usagers-fonctions
        If idConvention > 0 Then
            'La recherche se fait dans le contexte d'une convention. S'assurer de ne pas sélectionner des usagers-fonctions d'une autre convention
            cmd.CommandText = cmd.CommandText.Replace(" FROM", ",UNITADM_USAGFCT_IDCONV,UA_DEFAULT_IDCONV FROM")
        End If

        '*******************************************************
        'Module pour sélectionner les expéditeurs / destinataires
        '*******************************************************
        If isExpDestMode = True Then
            ' filters is always empty here, so this is the first condition whenever
            ' sender/recipient mode is on.
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            ' Keeps only users flagged with the string '1' as sender or recipient.
            filters &= "EST_EXPEDITEUR_DESTINATAIRE = '1'"
        End If
        '******************************************
        'Filtrer selon la recherche quick
        '******************************************
        If Not String.IsNullOrEmpty(textSearch.Trim) AndAlso (typeSearch.ToLower = "infosformat" OrElse typeSearch.ToLower = "codeusager") Then
            ' Only these two search types filter by text; for any other type the text is ignored
            ' and no textSearch parameter is bound.
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If

            If typeSearch.ToLower = "infosformat" Then
                filters &= "lower(infos_format_userfonction) like :textSearch"
            End If

            If typeSearch.ToLower = "codeusager" Then
                filters &= "lower(codeusager) like :textSearch"
            End If

            ' Example: "jdo" becomes "jdo%", a prefix match against the lower-cased column.
            If textSearch(textSearch.Length() - 1).ToString <> "%" Then
                textSearch &= "%"
            End If

            Oracle.OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
        End If
        '******************************************
        'Pour créer une fiche on restreint à l'usager-fonction actif
        '******************************************
        If isAddMode = True Then
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            ' An inactive date equal to or later than SYSDATE still counts as active. Because
            ' SYSDATE includes the time, a date set to midnight today has already passed.
            filters &= " (DATEINACTIVE_USAGERFONCTION IS NULL OR DATEINACTIVE_USAGERFONCTION >= SYSDATE)"
        End If

        '******************************************
        'Appliquer le paramétre d'affichage des usagers absent s'il y a lieu
        '******************************************
        If showAbsentUsers = False Then
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            filters &= "ESTAPPROUVE > 0"
        End If

        'Condition where si nécessaire
        If Not String.IsNullOrEmpty(filters) Then
            ' Conditions are added in the same order as their parameters, so a single :textSearch
            ' placeholder is always matched by its one bound value.
            cmd.CommandText &= "WHERE " & filters
        End If

        ' This ordering is what makes the duplicate check below work, since it only looks at the
        ' previous kept entry.
        cmd.CommandText &= " ORDER BY CODEUSAGER, INFOS_FORMAT_USERFONCTION"

        'Exécuter la cmd
        Try
            ' Columns 19 and 20 are read only in convention mode, because only then are they
            ' selected.
            reader = cmd.ExecuteReader()

            While (reader.Read())

                ' Rows are filtered in code here, not in SQL, using the two convention columns
                ' added to the select.
                If idConvention > 0 Then
                    'La recherche se fait dans le contexte d'une convention
                    'S'assurer de ne pas sélectionner des usagers-fonctions d'une autre convention
                    'S'assurer de ne pas sélectionner un usager et ses fonctions s'il n'est pas associé à la convention
                    userIdConvention = 0
                    ' Reset for each row so that a NULL column 20 counts as 0, not as the previous
                    ' row's value.
                    ufConvAssoc = 0
                    ' Column 19 is UNITADM_USAGFCT_IDCONV; NULL is kept as 0.
                    If Not reader.IsDBNull(19) Then
                        userIdConvention = reader.GetInt64(19)
                    End If
                    ' Column 20 is UA_DEFAULT_IDCONV; NULL is kept as 0.
                    If Not reader.IsDBNull(20) Then
                        ufConvAssoc = reader.GetInt64(20)
                    End If

                    'ignorer les usagers-fonctions sans la convention associée ou qui a une convention différente
                    If userIdConvention > 0 AndAlso userIdConvention <> idConvention Then
                        ' Drops rows whose column 19 names another convention. Rows where it is 0
                        ' or NULL pass. Example: with idConvention 5, a row whose column 19 is 7
                        ' is skipped, and one whose column 19 is 5 or NULL goes on.
                        Continue While
                    End If

                    'ignorer un usager si la convention associe ses fonctions ou si ce n'est pas la même convention (doublon)
                    idUsager = String.Empty
                    ' The key is user code plus formatted function text. It is encoded the same
                    ' way the mapper fills UserName and Nom, so it compares equal with the key of
                    ' the previous entry.
                    If Not reader.IsDBNull(1) Then
                        idUsager = BaseDAL.EncodeString(reader.GetString(1))
                    End If
                    If Not reader.IsDBNull(2) Then
                        idUsager &= BaseDAL.EncodeString(reader.GetString(2))
                    End If

                    ' In both branches a row is skipped only when its key equals the previously
                    ' added entry's UserName & Nom. Example: two adjacent rows "jdoe" / "Doe, J -
                    ' Agent" give one entry.
                    If ufConvAssoc > 0 AndAlso ufConvAssoc <> idConvention Then
                        If Not currentUserData Is Nothing AndAlso idUsager = (currentUserData.UserName & currentUserData.Nom) Then
                            Continue While
                        End If
                    Else
                        'éviter que l'usager ou ses fonctions s'affichent 2x pour certains cas, exemple l'usager affiche ses fonctions dans toutes les conventions (pour ceux qui peuvent accéder à la convention)
                        If Not currentUserData Is Nothing AndAlso idUsager = (currentUserData.UserName & currentUserData.Nom) Then
                            Continue While
                        End If
                    End If
                End If

                ' isGetUnitAdm is False, so columns 19 and 20, which are numeric convention ids
                ' here, are never read as unit codes.
                currentUserData = CreateUserDataFromDataReader(reader, True, False)

                ' Only kept rows become currentUserData, so a skipped duplicate does not replace
                ' the reference used for the next comparison.
                objUserList.Add(currentUserData)
            End While
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersAndFunctionsBy'", exp)
            ' Any failure in the loop, including a cast error on columns 19 or 20, ends here and
            ' the partial list is discarded.
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersAndFunctionsBy") & exp.Message, exp)
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Retourne un usager
    ''' </summary>
    ''' <param name="username">Login</param>
    ''' <param name="id">Identifiant unique d'un usager</param>
    ''' <param name="idFunction">Identifiant unique d'une fonction d'un usager</param>
    ''' <param name="isNomPrenom">Si on retourne le nom prénom ou prénom nom</param>
    ''' <param name="isGetUnitAdm">Si on charge aussi les unités administratives de l'usager et sa fonction</param>
    ''' <returns>Un objet UserData</returns>
    ''' <remarks></remarks>
    Public Function GetUser(ByVal username As String, ByVal id As Long, ByVal idFunction As Long, ByVal isNomPrenom As Boolean, ByVal isGetUnitAdm As Boolean) As UserData Implements IUserDataDAL.GetUser
        ' Stays Nothing when no row matches.
        Dim objUser As UserData = Nothing
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        Dim filters As String = String.Empty
        Dim isUserFunctionMode As Boolean = False
        ' The view exposes both name orders; isNomPrenom chooses which column is selected in place
        ' of the name or formatted-function column, and the mapper stores it in Nom.
        Dim nomPrenomField As String = "PRENOM_NOM"

        If isNomPrenom = True Then
            nomPrenomField = "NOM_PRENOM"
        End If

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)

        ' An idFunction of 0 means plain user lookup; any other value selects that specific user
        ' function.
        If idFunction = 0 Then
            ' Replace only swaps the column name; the selected column stays at position 2.
            cmd.CommandText = SQLFETCHVIEWUSER.Replace("NOM_PRENOM", nomPrenomField)
            If isGetUnitAdm = True Then
                ' UNITADM_DEFAULT lands at column 15, which the mapper reads as UnitAdminCode when
                ' readFunction is False.
                cmd.CommandText = cmd.CommandText.Replace(" FROM", ", UNITADM_DEFAULT FROM")
            End If
        Else
            ' The name column replaces the formatted function text at position 2, so Nom gets a
            ' person's name even in function mode.
            cmd.CommandText = SQLFETCHVIEWUSERFUNCTIONS.Replace("INFOS_FORMAT_USERFONCTION", nomPrenomField)

            ' filters is still empty here, so the function condition is always the first one.
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            filters &= "IDUSAGERFONCTION = :idfunction"

            ' Parameters are added in the same order as their placeholders in filters: idfunction,
            ' username, then id.
            Oracle.OracleCommon.AddParamToCommand(cmd, "idfunction", OracleDbType.Int64, idFunction)

            If isGetUnitAdm = True Then
                ' Adds UNITADM_DEFAULT at column 19 and UNITADM_USAGERFONCTION at column 20. The
                ' mapper takes 19 first and then lets a non-empty 20 override it, so the
                ' function's own unit wins.
                cmd.CommandText = cmd.CommandText.Replace(" FROM", ", UNITADM_DEFAULT, UNITADM_USAGERFONCTION FROM")
            End If

            ' Tells the mapper to read columns 15 to 18 as function data.
            isUserFunctionMode = True
        End If

        ' An exact, case-sensitive match on the code, unlike the lower-cased LIKE used by the
        ' search methods.
        If Not String.IsNullOrEmpty(username) Then
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            filters &= "CODEUSAGER = :username"

            Oracle.OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)
        End If

        ' Only positive ids filter; 0 or negative ids are ignored.
        If id > 0 Then
            If Not String.IsNullOrEmpty(filters) Then
                filters &= " AND "
            End If
            filters &= "IDUSAGER = :id"

            Oracle.OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, id)
        End If

        'Condition where si nécessaire
        If Not String.IsNullOrEmpty(filters) Then
            ' With no username, no positive id and idFunction 0, there is no WHERE clause, and the
            ' first row of the whole view is returned.
            cmd.CommandText &= "WHERE " & filters
        End If

        'Exécuter la cmd
        Try
            reader = cmd.ExecuteReader()

            ' Only the first row is mapped; any further matches, for example a user with several
            ' functions, are ignored, and with no ORDER BY which row comes first is not fixed.
            If reader.Read() Then
                objUser = CreateUserDataFromDataReader(reader, isUserFunctionMode, isGetUnitAdm)
            End If
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUser'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUser") & exp.Message, exp)
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objUser
    End Function

    ''' <summary>
    ''' Obtenir la liste des usagers pour les métadonnées
    ''' </summary>
    ''' <param name="isAddMode">Si c'est pour des ajouts de fiches</param>
    ''' <param name="insertBlankItem">Pour insérer un élément vide si vrai</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetListUserMeta(ByVal isAddMode As Boolean, ByVal insertBlankItem As Boolean) As UserDataList Implements IUserDataDAL.GetListUserMeta
        ' Rows can repeat per function and unit, since the view is queried without any grouping.
        Dim objUserList As New UserDataList
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHViewUserMeta

        'Pour créer une fiche on restreint à l'usager-fonction actif
        If isAddMode = True Then
            ' The WHERE keyword is added here directly, since this is the only condition this
            ' query can have.
            cmd.CommandText &= " WHERE (DATEINACTIVE_USAGERFONCTION IS NULL OR DATEINACTIVE_USAGERFONCTION >= SYSDATE)"
        End If

        ' Sorted by person, then function title, then unit code.
        cmd.CommandText &= " ORDER BY NOM_PRENOM, TITREFONCTION, UNITADM_USAGERFONCTION "

        'Exécuter la cmd
        Try
            ' The blank entry is added before the query runs, so it is always at index 0 and sorts
            ' ahead of real rows.
            If insertBlankItem Then
                objUserList.Add(New UserData)
            End If

            reader = cmd.ExecuteReader()

            While (reader.Read())
                ' Maps only ids, names, function titles and unit codes; other UserData members
                ' keep their defaults.
                objUserList.Add(CreateUserListMetaFromDataReader(reader))
            End While
        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListUserMeta'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListUserMeta") & exp.Message, exp)
        Finally
            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objUserList
    End Function

#End Region

#Region "Méthodes Private"

    ''' <summary>
    ''' Créer un objet UserData à partir d'un data reader
    ''' </summary>
    ''' <param name="objReader">objet DataReader</param>
    ''' <param name="readFunction">Si on lit aussi les informations de la fonction</param>
    ''' <param name="isGetUnitAdm">Si on charge aussi les unités administratives de l'usager et sa fonction</param>
    ''' <returns>Un objet UserData</returns>
    ''' <remarks></remarks>
    Private Function CreateUserDataFromDataReader(ByRef objReader As OracleDataReader, ByVal readFunction As Boolean, ByVal isGetUnitAdm As Boolean) As UserData
        ' Column 0 is read without a NULL check, so every query fed to this mapper must return a
        ' non-null IDPROFIL or GetInt64 throws.
        Dim objUser As New UserData

        With objReader
            objUser.IdProfil = .GetInt64(0)

            If Not .IsDBNull(1) Then objUser.UserName = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objUser.Nom = BaseDAL.EncodeString(.GetString(2))
            ' Flag columns are stored as encoded strings, not converted to Boolean, so callers see
            ' the raw database values.
            If Not .IsDBNull(3) Then objUser.IsAdministrator = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objUser.IsSystemUser = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objUser.IsExpDest = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objUser.IdUser = .GetInt64(6)
            If Not .IsDBNull(7) Then objUser.Email = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objUser.Comment = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objUser.IsApproved = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objUser.DateDernierLogin = .GetDateTime(10)
            If Not .IsDBNull(11) Then objUser.CreerLe = .GetDateTime(11)
            If Not .IsDBNull(12) Then objUser.DateBarre = .GetDateTime(12)
            If Not .IsDBNull(13) Then objUser.Language = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objUser.IsSynchroSecurGrp = BaseDAL.EncodeString(.GetString(14))

            ' Column 15 means different things by mode: the default unit code in user mode with
            ' units requested, the function id in function mode.
            If readFunction = False Then
                'Lecture d'un usager seulement
                If isGetUnitAdm = True Then
                    ' Read only when the caller put UNITADM_DEFAULT at column 15, as GetUser does.
                    If Not .IsDBNull(15) Then objUser.UnitAdminCode = BaseDAL.EncodeString(.GetString(15))
                End If
            Else
                'Lecture d'un usager et une fonction
                If Not .IsDBNull(15) Then objUser.FunctionId = .GetInt64(15)
                ' Columns 15 to 18 are the function id, title, e-mail and inactive date of
                ' SQLFETCHVIEWUSERFUNCTIONS.
                If Not .IsDBNull(16) Then objUser.FunctionTitle = BaseDAL.EncodeString(.GetString(16))
                ' The function's own e-mail replaces the user's e-mail from column 7 only when it
                ' is non-empty after encoding. Example: a user "a@x" with function e-mail "b@x"
                ' ends up with Email "b@x"; with an empty function e-mail it stays "a@x".
                If Not .IsDBNull(17) Then
                    If Not String.IsNullOrEmpty(BaseDAL.EncodeString(.GetString(17))) Then
                        objUser.Email = BaseDAL.EncodeString(.GetString(17))
                    End If

                End If

                ' Left at its default when NULL, which the add-mode filter treats as an active
                ' function.
                If Not .IsDBNull(18) Then objUser.FunctionInactiveDate = .GetDateTime(18)

                ' Columns 19 and 20 must be strings here; the convention-id columns added by
                ' FindUsersAndFunctionsBy are never read because that method passes False.
                If isGetUnitAdm = True Then
                    If Not .IsDBNull(19) Then
                        objUser.UnitAdminCode = BaseDAL.EncodeString(.GetString(19))
                    End If
                    If Not .IsDBNull(20) Then
                        ' The function's unit, column 20, overrides the default unit from column
                        ' 19 only when non-empty.
                        If Not String.IsNullOrEmpty(BaseDAL.EncodeString(.GetString(20))) Then
                            objUser.UnitAdminCode = BaseDAL.EncodeString(.GetString(20))
                        End If
                    End If
                End If
            End If
        End With

        Return objUser
    End Function

    ''' <summary>
    ''' Créer un objet UserData lors de rechercher des usagers et informations sur la sécurité
    ''' </summary>
    ''' <param name="objReader">objet DataReader</param>
    ''' <returns>Un objet UserData</returns>
    ''' <remarks></remarks>
    Private Function CreateUserSecurityDataFromDataReader(ByRef objReader As OracleDataReader) As UserData
        ' Positions 0 to 26 follow the select list of SQLFETCHUserSecurity. Because PGDOC_USAGER
        ' is right-joined, a profile with no usager row leaves IdUser and Email at their defaults.
        Dim objUser As New UserData

        With objReader
            If Not .IsDBNull(0) Then objUser.IdUser = .GetInt64(0)
            If Not .IsDBNull(1) Then objUser.Email = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objUser.IdProfil = .GetInt64(2)
            If Not .IsDBNull(3) Then objUser.UserName = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objUser.Prenom = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objUser.Nom = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objUser.TasksGrantRead = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objUser.TasksGrantAdd = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objUser.TasksGrantModify = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objUser.TasksGrantDelete = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objUser.GroupeNom = BaseDAL.EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then objUser.NoSynchroSecurGrp = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objUser.ProfileSecuriteTitre = BaseDAL.EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objUser.StateActiveGrant = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objUser.StateSemiActiveGrant = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objUser.StateInactiveGrant = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then objUser.UnitAdminCode = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objUser.UnitAdmDescription = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objUser.UAGrantRead = BaseDAL.EncodeString(.GetString(18))
            If Not .IsDBNull(19) Then objUser.UAGrantAdd = BaseDAL.EncodeString(.GetString(19))
            If Not .IsDBNull(20) Then objUser.UAGrantModify = BaseDAL.EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then objUser.UAGrantDelete = BaseDAL.EncodeString(.GetString(21))
            If Not .IsDBNull(22) Then objUser.UADefault = BaseDAL.EncodeString(.GetString(22))
            If Not .IsDBNull(23) Then objUser.ConfidentialityDescription = BaseDAL.EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then objUser.ConventionCode = BaseDAL.EncodeString(.GetString(24))
            If Not .IsDBNull(25) Then objUser.ConventionGrant = BaseDAL.EncodeString(.GetString(25))
            If Not .IsDBNull(26) Then objUser.ConventionGrantAdmin = BaseDAL.EncodeString(.GetString(26))

        End With

        Return objUser
    End Function

    ''' <summary>
    ''' Créer un objet UserData lors du remplissage de la liste des usagers pour les métadonnées
    ''' </summary>
    ''' <param name="objReader">objet DataReader</param>
    ''' <returns>Un objet UserData</returns>
    ''' <remarks></remarks>
    Private Function CreateUserListMetaFromDataReader(ByRef objReader As OracleDataReader) As UserData
        ' Positions follow SQLFETCHViewUserMeta. IDPROFIL at column 0 is read without a NULL
        ' check.
        Dim objUser As New UserData

        With objReader
            objUser.IdProfil = .GetInt64(0)

            If Not .IsDBNull(1) Then objUser.Nom = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objUser.FunctionTitle = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objUser.UnitAdminCode = BaseDAL.EncodeString(.GetString(3))
        End With

        Return objUser
    End Function

    ''' <summary>
    ''' Rechercher si un username existe via un mail dans la table des usagers
    ''' </summary>
    ''' <param name="mail">Email à rechercher</param>
    ''' <returns>Chaîne vide si le username n'existe pas</returns>
    ''' <remarks></remarks>
    Public Function GetUniqueUserNameViaMail(ByVal mail As String, ByVal onlyAzureADUsers As Boolean) As String Implements IUserDataDAL.GetUniqueUserNameViaMail
        ' Stays empty when no row matches, which is how callers detect an unknown e-mail.
        Dim username As String = String.Empty
        Dim cmd As New OracleCommand
        Dim reader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Session.BindToTransaction(cmd)

        ' ont peut les idProfil sont unique ont pourrait le faire aussi
        cmd.CommandText = "select USERNAME from PGDOC_USAGER where EMAIL = :email"

        ' Restricts the lookup to usager rows where ISAZUREADUSER equals 1.
        If onlyAzureADUsers Then
            cmd.CommandText &= " and ISAZUREADUSER = 1"
        End If

        ' The e-mail is bound as a parameter and compared exactly, with no lower-casing.
        OracleCommon.AddParamToCommand(cmd, "email", OracleDbType.Varchar2, mail)

        'Exécuter la cmd
        Try
            reader = cmd.ExecuteReader()

            ' Only the first row is used; if several usagers share the e-mail, which one is
            ' returned is not fixed because there is no ORDER BY.
            If reader.Read Then
                username = BaseDAL.EncodeString(reader.GetString(0))
            End If

        Catch exp As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUniqueUserNameViaMail'", exp)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUniqueUserNameViaMail") & exp.Message, exp)
        Finally
            ' The command is disposed before the reader is closed; the reader is closed only while
            ' still open.
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not reader Is Nothing Then
                If Not reader.IsClosed Then reader.Close()
            End If
        End Try

        Return username
    End Function

#End Region


End Class
#End Region
