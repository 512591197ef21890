' Reads user, user-function and user-security rows from a SQL Server database and turns each row
' into a UserData, either collected in a UserDataList or returned singly. Every public method
' creates a SqlCommand on the session's connection and binds it with Session.BindToTransaction. It
' then builds the SELECT text by appending WHERE conditions and ORDER BY clauses to a query
' constant, executes a reader and hands each row to a private mapping function. The mapping
' functions read by column position, so the constants' select lists, and any columns inserted
' before FROM, must keep the order those functions expect. Failures are logged and rethrown as
' DALException, and Finally blocks dispose the command and close any open reader.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Implements IUserDataDAL for SQL Server; every string read from a reader goes through the shared
''' BaseDAL.EncodeString before it reaches a UserData.
''' </summary>
Public Class MssqlUserDataDAL
    Inherits BaseDAL
    Implements IUserDataDAL

#Region " Membres privés "

    'Déclaration des variables
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Positions 0 to 14 of this select list are read by position in CreateUserDataFromDataReader.
    ''' GetUser and FindUsersBy rename NOM_PRENOM by string replacement, and GetUser may insert
    ''' UNITADM_DEFAULT before FROM as position 15. The trailing space lets callers append WHERE
    ''' directly, and DISTINCT collapses identical view rows.
    ''' </summary>
    Const SQLFETCHVIEWUSER As String = "select DISTINCT IDPROFIL, CODEUSAGER, NOM_PRENOM, EST_ADMINISTRATEUR, EST_USAGER_SYSTEME, EST_EXPEDITEUR_DESTINATAIRE, IDUSAGER, COURRIEL, COMMENTAIRE, ESTAPPROUVE, DATEDERNIERLOGIN, DATECREATION, DATEBARRE, LANGUE, SYNCHROSECURGRP FROM VUE_INT_LISTE_USAGERS "
    ''' <summary>
    ''' Same first 15 positions as SQLFETCHVIEWUSER except that position 2 is
    ''' INFOS_FORMAT_USERFONCTION, followed by four function columns at positions 15 to 18 that the
    ''' mapper reads when readFunction is True. Columns inserted before FROM land at positions 19
    ''' and 20: the convention IDs in FindUsersAndFunctionsBy, or UNITADM_DEFAULT and
    ''' UNITADM_USAGERFONCTION in GetUser.
    ''' </summary>
    Const SQLFETCHVIEWUSERFUNCTIONS As String = "select DISTINCT IDPROFIL, CODEUSAGER, INFOS_FORMAT_USERFONCTION, EST_ADMINISTRATEUR, EST_USAGER_SYSTEME, EST_EXPEDITEUR_DESTINATAIRE, IDUSAGER, COURRIEL, COMMENTAIRE, ESTAPPROUVE, DATEDERNIERLOGIN, DATECREATION, DATEBARRE, LANGUE, SYNCHROSECURGRP, IDUSAGERFONCTION, TITREFONCTION, COURRIEL_USAGERFONCTION, DATEINACTIVE_USAGERFONCTION FROM VUE_INT_LISTE_USAGERS "
    ''' <summary>
    ''' Four columns read in this order by CreateUserListMetaFromDataReader, which stores
    ''' UNITADM_USAGERFONCTION in UnitAdminCode.
    ''' </summary>
    Const SQLFETCHViewUserMeta As String = "SELECT DISTINCT IDPROFIL, NOM_PRENOM, TITREFONCTION, UNITADM_USAGERFONCTION FROM VUE_INT_LISTE_USAGERS "

    'Fonctionnalité sécuritaire
    Const SQLFETCHUserSecurity As String = _
    "SELECT PGDOC_USAGER.ID, " & _
    " PGDOC_USAGER.EMAIL, " & _
    " PGDOC_PROFILE.ID, " & _
    " PGDOC_PROFILE.USERNAME, " & _
    " PGDOC_PROFILE.PRENOM, " & _
    " PGDOC_PROFILE.NOM, " & _
    "       PGDOC_PROFILE.TASKSGRANTREAD, " & _
    " PGDOC_PROFILE.TASKSGRANTADD, " & _
    " PGDOC_PROFILE.TASKSGRANTMODIFY, " & _
    " PGDOC_PROFILE.TASKSGRANTDELETE, " & _
    "       PGDOC_GROUPE.NOM, PGDOC_PROFILE.NOSYNCHROSECURGRP, " & _
    "       PGDOC_PROFILESECURITE.TITRE, " & _
    "        PGDOC_PROFILE.STATEACTIVEGRANT, " & _
    " PGDOC_PROFILE.STATESEMIACTIVEGRANT, " & _
    " PGDOC_PROFILE.STATEINACTIVEGRANT, " & _
    "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " & _
    "       SYGID_UNITADMSECURITY.GRANTREAD, " & _
    " SYGID_UNITADMSECURITY.GRANTADD, " & _
    " SYGID_UNITADMSECURITY.GRANTMODIFY, " & _
    " SYGID_UNITADMSECURITY.GRANTDELETE, " & _
    " SYGID_UNITADMSECURITY.DEFAULT_, " & _
    " CONFIDENTIALITY.DESCRIPTION, " & _
    "       CONVENTION.CODE, CONVENTIONSECURITY.GRANT_, CONVENTIONSECURITY.GRANTADMIN " & _
    "FROM   PGDOC_USAGER " & _
    "       RIGHT OUTER JOIN PGDOC_PROFILE ON PGDOC_PROFILE.USERNAME = PGDOC_USAGER.USERNAME " & _
    "       LEFT OUTER JOIN PGDOC_GROUPEUSAGER ON PGDOC_GROUPEUSAGER.IDUSAGER = PGDOC_USAGER.ID " & _
    "       LEFT OUTER JOIN PGDOC_GROUPE ON PGDOC_GROUPE.ID = PGDOC_GROUPEUSAGER.IDGROUPE " & _
    "       LEFT OUTER JOIN PGDOC_USAGERPROFILESECURITE on PGDOC_USAGERPROFILESECURITE.IDUSAGER = PGDOC_USAGER.ID " & _
    "       LEFT OUTER JOIN PGDOC_PROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE " & _
    "       LEFT OUTER JOIN CONVENTIONSECURITY ON CONVENTIONSECURITY.USERNAME = PGDOC_USAGER.USERNAME " & _
    "       LEFT OUTER JOIN CONVENTION ON CONVENTION.OBJETID = CONVENTIONSECURITY.IDCONVENTION " & _
    "       LEFT OUTER JOIN SYGID_UNITADMSECURITY ON SYGID_UNITADMSECURITY.USERNAME = PGDOC_PROFILE.USERNAME " & _
    "       LEFT OUTER JOIN CONFIDENTIALITY ON CONFIDENTIALITY.IDCONFIDENTIALITY = SYGID_UNITADMSECURITY.IDCONFIDENTIALITY " & _
    "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = SYGID_UNITADMSECURITY.IDUNITEADMINISTRATIVE AND SYGID_UNITEADMINISTRATIVE.IDCONVENTION = @IdConvention " & _
    "WHERE  (PGDOC_USAGER.HIDDENUSER <> '1' OR PGDOC_USAGER.HIDDENUSER IS NULL) AND (PGDOC_PROFILE.HIDDENUSER <> '1' OR PGDOC_PROFILE.HIDDENUSER IS NULL) "

    ''' <summary>
    ''' Shared by all instances; each public method logs its failure here before wrapping it in
    ''' DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Constructeurs "
#End Region

#Region " Méthodes et fonctions privées "

    ''' <summary>
    ''' Retourne une connexion à la base de données Mssql
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection of another type,
            ' so these methods need a SqlConnection session; each command reads the property again
            ' rather than keeping the connection.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Maps one row of SQLFETCHVIEWUSER or SQLFETCHVIEWUSERFUNCTIONS by position. readFunction
    ''' tells which shape the reader has: False means position 15 can only be the optional
    ''' UNITADM_DEFAULT, True means positions 15 to 18 hold function columns and 19 and 20 the
    ''' optional unit columns. isGetUnitAdm must match whether the caller inserted those unit
    ''' columns, since reading a position beyond the select list throws IndexOutOfRangeException.
    ''' </summary>
    Private Function CreateUserDataFromDataReader(ByRef objReader As SqlDataReader, readFunction As Boolean, isGetUnitAdm As Boolean) As UserData
        Dim objUser As UserData
        objUser = New UserData

        With objReader
            ' IDPROFIL is read without a null check, so a row with a null profile ID throws
            ' SqlNullValueException, which the callers wrap in DALException.
            objUser.IdProfil = .GetInt64(0)

            ' Each nullable column is copied only when present, so a NULL leaves the property at
            ' whatever value a new UserData starts with.
            If Not .IsDBNull(1) Then
                objUser.UserName = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objUser.Nom = EncodeString(.GetString(2))
            End If

            ' Flag columns arrive as text and are converted with CBool: 'True'/'False' or numeric
            ' text convert, non-zero meaning True, and any other text throws InvalidCastException.
            If Not .IsDBNull(3) Then
                objUser.IsAdministrator = CBool(EncodeString(.GetString(3)))
            End If

            If Not .IsDBNull(4) Then
                objUser.IsSystemUser = CBool(EncodeString(.GetString(4)))
            End If

            If Not .IsDBNull(5) Then
                objUser.IsExpDest = CBool(EncodeString(.GetString(5)))
            End If

            If Not .IsDBNull(6) Then
                objUser.IdUser = .GetInt64(6)
            End If

            If Not .IsDBNull(7) Then
                objUser.Email = EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                objUser.Comment = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objUser.IsApproved = CBool(EncodeString(.GetString(9)))
            End If


            If Not .IsDBNull(10) Then
                objUser.DateDernierLogin = .GetDateTime(10)
            End If

            If Not .IsDBNull(11) Then
                objUser.CreerLe = .GetDateTime(11)
            End If

            If Not .IsDBNull(12) Then
                objUser.DateBarre = .GetDateTime(12)
            End If

            If Not .IsDBNull(13) Then
                objUser.Language = EncodeString(.GetString(13))
            End If

            If Not .IsDBNull(14) Then
                objUser.IsSynchroSecurGrp = CBool(EncodeString(.GetString(14)))
            End If

            ' Without function columns, position 15 exists only when GetUser inserted
            ' UNITADM_DEFAULT, which is why isGetUnitAdm guards this read.
            If Not readFunction Then
                If isGetUnitAdm AndAlso Not .IsDBNull(15) Then
                    objUser.UnitAdminCode = EncodeString(.GetString(15))
                End If
            Else
                ' Positions 15 to 18 exist only in the SQLFETCHVIEWUSERFUNCTIONS shape, hence this
                ' branch depends on readFunction.
                If Not .IsDBNull(15) Then
                    objUser.FunctionId = .GetInt64(15)
                End If

                If Not .IsDBNull(16) Then
                    objUser.FunctionTitle = EncodeString(.GetString(16))
                End If

                ' The function email replaces the account email only when present and
                ' non-empty; otherwise COURRIEL is kept.
                If Not .IsDBNull(17) AndAlso Not String.IsNullOrEmpty(EncodeString(.GetString(17))) Then
                    objUser.Email = EncodeString(.GetString(17))
                End If

                If Not .IsDBNull(18) Then
                    objUser.FunctionInactiveDate = .GetDateTime(18)
                End If

                'si on n'a pas pris 'unitAdmin du profil alors c'est l'unit admin de la fonction qui est à prendre
                If isGetUnitAdm Then
                    ' The profile default unit at position 19 is stored first, and the function
                    ' unit at position 20 overwrites it only when present and non-empty after
                    ' encoding; an empty or null function unit leaves the default in place.
                    If Not .IsDBNull(19) Then
                        objUser.UnitAdminCode = EncodeString(.GetString(19))
                    End If

                    If Not .IsDBNull(20) AndAlso Not String.IsNullOrEmpty(EncodeString(.GetString(20))) Then
                        objUser.UnitAdminCode = EncodeString(.GetString(20))
                    End If
                End If
            End If
        End With

        Return objUser
    End Function

    ''' <summary>
    ''' Maps one row of SQLFETCHUserSecurity, whose 27 select columns match positions 0 to 26 here.
    ''' Every column is null-checked because the outer joins can leave any part of the row empty,
    ''' including all PGDOC_USAGER columns when a profile has no matching user. Grant and state
    ''' columns are kept as text, with no CBool conversion.
    ''' </summary>
    Private Function CreateUserSecurityDataFromDataReader(ByRef objReader As SqlDataReader) As UserData
        Dim objUser As UserData
        objUser = New UserData
        With objReader

            If Not .IsDBNull(0) Then
                objUser.IdUser = .GetInt64(0)
            End If

            If Not .IsDBNull(1) Then
                objUser.Email = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objUser.IdProfil = .GetInt64(2)
            End If

            If Not .IsDBNull(3) Then
                objUser.UserName = EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objUser.Prenom = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objUser.Nom = EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objUser.TasksGrantRead = EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                objUser.TasksGrantAdd = EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                objUser.TasksGrantModify = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objUser.TasksGrantDelete = EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                objUser.GroupeNom = EncodeString(.GetString(10))
            End If

            If Not .IsDBNull(11) Then
                objUser.NoSynchroSecurGrp = EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                objUser.ProfileSecuriteTitre = EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                objUser.StateActiveGrant = EncodeString(.GetString(13))
            End If

            If Not .IsDBNull(14) Then
                objUser.StateSemiActiveGrant = EncodeString(.GetString(14))
            End If

            If Not .IsDBNull(15) Then
                objUser.StateInactiveGrant = EncodeString(.GetString(15))
            End If

            If Not .IsDBNull(16) Then
                objUser.UnitAdminCode = EncodeString(.GetString(16))
            End If

            If Not .IsDBNull(17) Then
                objUser.UnitAdmDescription = EncodeString(.GetString(17))
            End If

            If Not .IsDBNull(18) Then
                objUser.UAGrantRead = EncodeString(.GetString(18))
            End If

            If Not .IsDBNull(19) Then
                objUser.UAGrantAdd = EncodeString(.GetString(19))
            End If

            If Not .IsDBNull(20) Then
                objUser.UAGrantModify = EncodeString(.GetString(20))
            End If

            If Not .IsDBNull(21) Then
                objUser.UAGrantDelete = EncodeString(.GetString(21))
            End If

            If Not .IsDBNull(22) Then
                objUser.UADefault = EncodeString(.GetString(22))
            End If

            If Not .IsDBNull(23) Then
                objUser.ConfidentialityDescription = EncodeString(.GetString(23))
            End If

            If Not .IsDBNull(24) Then
                objUser.ConventionCode = EncodeString(.GetString(24))
            End If

            If Not .IsDBNull(25) Then
                objUser.ConventionGrant = EncodeString(.GetString(25))
            End If

            If Not .IsDBNull(26) Then
                objUser.ConventionGrantAdmin = EncodeString(.GetString(26))
            End If
        End With

        Return objUser
    End Function

    ''' <summary>
    ''' Sets only IdProfil, Nom, FunctionTitle and UnitAdminCode; IdProfil is read without a null
    ''' check, as in CreateUserDataFromDataReader.
    ''' </summary>
    Private Function CreateUserListMetaFromDataReader(ByRef objReader As SqlDataReader) As UserData
        Dim objUser As UserData
        objUser = New UserData

        With objReader
            objUser.IdProfil = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objUser.Nom = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objUser.FunctionTitle = EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objUser.UnitAdminCode = EncodeString(.GetString(3))
            End If
        End With

        Return objUser
    End Function

#End Region

#Region " Méthodes et fonctions Publiques "

#Region " GetList "

    ''' <summary>
    ''' Cette fonction permet de chercher des usagers par type de recherche ( codeusager ou nom )
    ''' </summary>
    ''' <param name="typeSearch">type de recherche ( codeusager ou nom )</param>
    ''' <param name="textSearch">texte à rechercher</param>
    ''' <returns>liste d'usager sous forme de liste d'objets UsersData</returns>
    ''' <remarks>ici on ne pourra pas venir chercher ni la fonction associée (IdFonctionUsager), ni l'unité administrative, ni les groupes... </remarks>
    Public Function FindUsersBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal showAbsentUsers As Boolean) As UserDataList Implements IUserDataDAL.FindUsersBy
        Dim objUserList As UserDataList = New UserDataList()

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        ' Conditions collect here and are joined with AND; WHERE is added only when at least one
        ' exists, so blank text with showAbsentUsers True returns the whole view.
        Dim filters As String = String.Empty

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHVIEWUSER

        ' Trim runs outside the Try, so a Nothing textSearch raises NullReferenceException rather
        ' than DALException; whitespace-only text adds no condition and no parameter.
        If Not String.IsNullOrEmpty(textSearch.Trim()) Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            ' typeSearch is compared in lower case; an unrecognised value adds the parameter but
            ' no condition, so the text is then ignored. The LIKE uses the French_CI_AI collation,
            ' which ignores case and accents.
            If typeSearch.ToLower() = "username" Then
                filters += "lower(CODEUSAGER) like @textSearch COLLATE French_CI_AI"
            ElseIf typeSearch.ToLower() = "email" Then
                filters += "lower(COURRIEL) like @textSearch COLLATE French_CI_AI"
            ElseIf typeSearch.ToLower() = "nom" Then
                filters += "lower(NOM_PRENOM) like @textSearch COLLATE French_CI_AI"
            ElseIf typeSearch.ToLower() = "infosformat" Then ' lui on prend le infos_format
                ' For infosformat the select list itself changes, so position 2, which the mapper
                ' stores in Nom, carries INFOS_FORMAT instead of NOM_PRENOM.
                cmd.CommandText = cmd.CommandText.Replace("NOM_PRENOM", "INFOS_FORMAT")
                filters += "lower(infos_format) like @textSearch COLLATE French_CI_AI"
            End If

            ' Appending % makes a prefix match: 'ab' becomes 'ab%' and matches 'abc', while 'ab%'
            ' is left alone. Trailing spaces survive because only the emptiness check trims, so
            ' 'ab ' becomes 'ab %'.
            If textSearch(textSearch.Length - 1) <> "%" Then
                textSearch += "%"
            End If

            ' The value is lowered to match the lower() applied to the column.
            MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.VarChar, textSearch.ToLower())
        End If

        If Not showAbsentUsers Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            ' Unless absent users are requested, only rows with a positive ESTAPPROUVE are listed.
            filters += "ESTAPPROUVE > 0"
        End If

        If Not String.IsNullOrEmpty(filters) Then
            ' The base query ends with a space, so WHERE can be appended without a separator.
            cmd.CommandText += "WHERE " & filters
        End If

        Try
            objReader = cmd.ExecuteReader()

            While objReader.Read()
                ' Mapped with readFunction and isGetUnitAdm both False, matching the plain
                ' SQLFETCHVIEWUSER shape of 15 columns.
                objUserList.Add(CreateUserDataFromDataReader(objReader, False, False))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersBy'", ex)
            ' The message is ERRORMESSAGE with the method name substituted for {0}, followed by
            ' the original message; the original exception is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersBy") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            ' objReader is still Nothing when ExecuteReader threw, hence the check before closing.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Returns one UserData per joined row, so a user with several groups, security profiles,
    ''' conventions or unit securities appears several times. The ORDER BY on NOM, PRENOM and
    ''' USERNAME first keeps each user's rows adjacent.
    ''' </summary>
    Public Function FindUsersSecurityBy(idConvention As Int64, typeSearch As String, textSearch As String) As UserDataList Implements IUserDataDAL.FindUsersSecurityBy
        Dim objUserList As UserDataList = New UserDataList()

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        ' The base query already has a WHERE clause that drops users whose HIDDENUSER is '1' in
        ' either table while keeping NULLs, so search conditions are appended with AND.
        ' @IdConvention appears only in the join to SYGID_UNITEADMINISTRATIVE, so unit securities
        ' of other conventions still produce rows, with empty unit code and description.
        cmd.CommandText = SQLFETCHUserSecurity
        MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idConvention)

        ' As in FindUsersBy, whitespace-only text skips the search and an unrecognised typeSearch
        ' adds the parameter without a condition.
        If Not String.IsNullOrEmpty(textSearch.Trim()) Then
            If typeSearch.ToLower() = "username" Then
                cmd.CommandText += " AND lower(PGDOC_PROFILE.USERNAME) like @textSearch "
            ElseIf typeSearch.ToLower() = "email" Then
                cmd.CommandText += " AND lower(PGDOC_USAGER.EMAIL) like @textSearch "
            ElseIf typeSearch.ToLower() = "nom" Then
                ' The name search matches 'NOM, PRENOM' under French_CI_AS, which ignores case but
                ' not accents, unlike the French_CI_AI searches on the view.
                cmd.CommandText += " AND lower( PGDOC_PROFILE.NOM + ', ' + PGDOC_PROFILE.PRENOM collate French_CI_AS) like @textSearch "
            End If
            If textSearch(textSearch.Length - 1) <> "%" Then
                textSearch += "%"
            End If

            MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.VarChar, textSearch.ToLower())
        End If

        'tri de retour
        cmd.CommandText += " ORDER BY PGDOC_PROFILE.NOM, " & _
        " PGDOC_PROFILE.PRENOM, " & _
        " PGDOC_PROFILE.USERNAME, PGDOC_GROUPE.NOM, PGDOC_PROFILESECURITE.TITRE, CONVENTION.CODE, CONFIDENTIALITY.DESCRIPTION  "

        Try
            objReader = cmd.ExecuteReader()

            While objReader.Read()
                objUserList.Add(CreateUserSecurityDataFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersSecurityBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersSecurityBy") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Cette fonction permet de chercher des usagers par fonction par type de recherche ( infosformat ou codeusager )
    ''' </summary>
    ''' <param name="typeSearch">type de recherche ( infosformat ou codeusager )</param>
    ''' <param name="textSearch">texte à rechercher</param>
    ''' <param name="isExpDestMode">retourne seulement les usagers fonction qui sont aussi Exp Dest</param>
    ''' <param name="isAddMode">si on est en mode 'addMode' alors on prend seulement les fonctions qui sont actives</param>
    ''' <returns>liste d'usager sous forme de liste d'objets UsersData</returns>
    ''' <remarks>ici on a les infos de la fonction (IdFonctionUsager) et pas l'unité administrative, car c'est plus loin qu'on viendra le prendre </remarks>
    Public Function FindUsersAndFunctionsBy(ByVal typeSearch As String, ByVal textSearch As String,
                    idConvention As Int64,
                    ByVal isExpDestMode As Boolean, isAddMode As Boolean, ByVal showAbsentUsers As Boolean) As UserDataList Implements IUserDataDAL.FindUsersAndFunctionsBy
        Dim objUserList As UserDataList = New UserDataList()

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        Dim filters As String = String.Empty

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHVIEWUSERFUNCTIONS

        'si gestion par convention
        If idConvention > 0 Then
            ' With a convention filter two columns are inserted before FROM and become positions
            ' 19 and 20; the read loop uses them, and the mapper never reads them because
            ' isGetUnitAdm is False.
            cmd.CommandText = cmd.CommandText.Replace(" FROM", ",UNITADM_USAGFCT_IDCONV,UA_DEFAULT_IDCONV FROM")
        End If

        If isExpDestMode Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            filters += "EST_EXPEDITEUR_DESTINATAIRE = '1'"
        End If

        ' Only infosformat and codeusager trigger a text search here; any other typeSearch ignores
        ' textSearch and adds no parameter.
        If Not String.IsNullOrEmpty(textSearch.Trim()) AndAlso (typeSearch.ToLower() = "infosformat" OrElse typeSearch.ToLower() = "codeusager") Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            If typeSearch.ToLower() = "infosformat" Then
                filters += "lower(infos_format_userfonction) like @textSearch COLLATE French_CI_AI"
            End If

            If typeSearch.ToLower() = "codeusager" Then
                filters += "lower(codeusager) like @textSearch COLLATE French_CI_AI"
            End If

            If textSearch(textSearch.Length - 1) <> "%" Then
                textSearch += "%"
            End If

            MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.VarChar, textSearch.ToLower())
        End If

        If Not showAbsentUsers Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            filters += "ESTAPPROUVE > 0"
        End If

        ' In add mode only functions with no inactive date, or one not yet passed compared with
        ' the server's GetDate, are kept.
        If isAddMode Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If

            filters += " (DATEINACTIVE_USAGERFONCTION IS NULL OR DATEINACTIVE_USAGERFONCTION >= GetDate())"
        End If

        If Not String.IsNullOrEmpty(filters) Then
            cmd.CommandText += "WHERE " & filters
        End If

        'tri de retour 
        cmd.CommandText += " ORDER BY CODEUSAGER, INFOS_FORMAT_USERFONCTION"

        Try
            ' Per-row convention IDs plus the last added row, used below to drop rows of other
            ' conventions and consecutive repeats of the same user and function.
            Dim idConventionProfil As Long
            Dim idConventionFonction As Long
            Dim objUserPrec As UserData = Nothing
            Dim strNomPrenomUserName As String = String.Empty

            objReader = cmd.ExecuteReader()
            While objReader.Read()
                'si on a la convention séléctionnée
                If idConvention > 0 Then
                    ' Reset for every row so a NULL column counts as no convention (0) instead of
                    ' keeping the previous row's value.
                    idConventionProfil = 0
                    idConventionFonction = 0

                    'on vient chercher l'ID_CONVENTION du profil (de l'usager)
                    If Not objReader.IsDBNull(19) Then
                        idConventionProfil = objReader.GetInt64(19)
                    End If

                    'on vient chercher l'ID_CONVENTION de la fonction de l'usager
                    If Not objReader.IsDBNull(20) Then
                        idConventionFonction = objReader.GetInt64(20)
                    End If

                    'si s'il y a une convention dans UA_DEFAULT_IDCONV ET qu'elle est différente de la convention filtrée
                    If idConventionProfil > 0 AndAlso idConventionProfil <> idConvention Then
                        ' A profile tied to another convention drops the row outright; a profile
                        ' convention of 0, or one equal to the filter, lets the row continue.
                        Continue While
                    End If

                    ' The key is CODEUSAGER followed by INFOS_FORMAT_USERFONCTION, the same two
                    ' values the previous UserData holds in UserName and Nom. Because the query is
                    ' ordered by those two columns, repeats of one user and function arrive
                    ' consecutively.
                    strNomPrenomUserName = String.Empty
                    If Not objReader.IsDBNull(1) Then
                        strNomPrenomUserName = BaseDAL.EncodeString(objReader.GetString(1))
                    End If
                    If Not objReader.IsDBNull(2) Then
                        strNomPrenomUserName += BaseDAL.EncodeString(objReader.GetString(2))
                    End If

                    'si s'il y a une convention dans UNITADM_USAGFCT_IDCONV (de la fonction usager) ET qu'elle est différente de la convention
                    If idConventionFonction > 0 AndAlso idConventionFonction <> idConvention Then

                        'On ne saute que si ce NOM_PRENOM est pareil que le précédent . 
                        ' si c'est un nouveau NOM_PRENOM avec une première convention qui est 'idConvention du filtre' 
                        ' alors on peut afficher le NOM_PRENOM et éviter cette 'idConventionFonction > 0 AndAlso idConventionFonction <> idConvention' qui reste dans le dernier panel 
                        If objUserPrec IsNot Nothing AndAlso strNomPrenomUserName = objUserPrec.UserName & objUserPrec.Nom Then
                            Continue While
                        End If
                    End If

                    'si c'est un autre nom_prenom( et donc avec une première convention qui est 'idConvention du filtre') alors on doit vérifier s'il y a aussi une 
                    'fonctionConvention qui égale celle de la première convention, on saute alors et on évite ainsi un doublon 
                    If objUserPrec IsNot Nothing AndAlso strNomPrenomUserName = objUserPrec.UserName & objUserPrec.Nom Then
                        ' Whatever the function convention is, a row whose key equals the last
                        ' added row is skipped, so with a convention filter each user and function
                        ' appears once. Example with filter 5 and no profile convention: (u1, F,
                        ' function conv 5) is added, (u1, F, function conv 7) is skipped, and (u2,
                        ' G, function conv 7) is still added because its key is new.
                        Continue While
                    End If

                End If

                ' objUserPrec changes only when a row is added, so comparisons are against the
                ' last kept row, not the last row read; without a convention filter no row is
                ' skipped.
                objUserPrec = CreateUserDataFromDataReader(objReader, True, False)
                objUserList.Add(objUserPrec)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersAndFunctionsBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersAndFunctionsBy") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Cette fonction permet de rechercher un usager
    ''' </summary>
    ''' <param name="username">nom d'usager</param>
    ''' <param name="id">identifiant</param>
    ''' <param name="idFunction">identifiant de la fonction</param>
    ''' <param name="isNomPrenom">retourne le champ NomPrenom(True) ou le champ PrenomNom(False), pour la combo des usagers</param>
    ''' <param name="isGetUnitAdm">si on va chercher l'unit administrative</param>
    ''' <returns>un objet UsersData</returns>
    Public Function GetUser(ByVal username As String, ByVal id As Long, ByVal idFunction As Long, ByVal isNomPrenom As Boolean, ByVal isGetUnitAdm As Boolean) As UserData Implements IUserDataDAL.GetUser
        ' Returns Nothing when no row matches; when several match, only the first row is mapped.
        Dim objUser As UserData = Nothing

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        Dim filters As String = String.Empty

        Dim readFunction As Boolean
        ' The name column is picked by text replacement: PRENOM_NOM by default, NOM_PRENOM when
        ' isNomPrenom is True.
        Dim nomPrenomField As String = "PRENOM_NOM"
        If isNomPrenom Then
            nomPrenomField = "NOM_PRENOM"
        End If

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        ' Both branches put the chosen name field at position 2, replacing NOM_PRENOM in the user
        ' query or INFOS_FORMAT_USERFONCTION in the function query, so Nom carries it either way.
        If idFunction = 0 Then
            cmd.CommandText = SQLFETCHVIEWUSER.Replace("NOM_PRENOM", nomPrenomField)
            'si on va chercher l'unit admin
            If isGetUnitAdm Then
                ' UNITADM_DEFAULT becomes position 15, which the mapper reads only because
                ' isGetUnitAdm is passed along with readFunction False.
                cmd.CommandText = cmd.CommandText.Replace(" FROM", ", UNITADM_DEFAULT FROM")
            End If
        Else ' ici avec l'ID dela fonction
            cmd.CommandText = SQLFETCHVIEWUSERFUNCTIONS.Replace("INFOS_FORMAT_USERFONCTION", nomPrenomField)

            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If
            filters += "IDUSAGERFONCTION = @idfunction"

            MssqlCommun.AddParamToCommand(cmd, "idfunction", SqlDbType.BigInt, idFunction)

            'si on va chercher l'unit admin
            If isGetUnitAdm Then
                ' These become positions 19 and 20, the profile default and the function unit that
                ' the mapper reads when readFunction and isGetUnitAdm are both True.
                cmd.CommandText = cmd.CommandText.Replace(" FROM", ", UNITADM_DEFAULT, UNITADM_USAGERFONCTION FROM")
            End If

            ' Tells the mapper that positions 15 to 18 hold function columns.
            readFunction = True
        End If

        ' The username, id and idFunction conditions combine with AND; with no username, id 0 and
        ' idFunction 0 there is no WHERE and the first row the view returns is used.
        If Not String.IsNullOrEmpty(username) Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If
            filters += "CODEUSAGER = @username"

            MssqlCommun.AddParamToCommand(cmd, "username", SqlDbType.VarChar, username)
        End If

        ' Only a positive id filters; 0 or a negative value leaves the id out of the query.
        If id > 0 Then
            If Not String.IsNullOrEmpty(filters) Then
                filters += " AND "
            End If
            filters += "IDUSAGER = @id"

            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
        End If

        If Not String.IsNullOrEmpty(filters) Then
            cmd.CommandText += "WHERE " & filters
        End If

        Try
            objReader = cmd.ExecuteReader()

            If objReader.Read() Then
                objUser = CreateUserDataFromDataReader(objReader, readFunction, isGetUnitAdm)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUser") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objUser
    End Function

    ''' <summary>
    ''' Retourne la liste des metas d'usager , c'est à dire, les usagers avec une fonction valide
    ''' </summary>
    ''' <param name="insertBlankItem">pour insérer un item vide</param>
    ''' <param name="isAddMode">fonction active</param>
    ''' <returns>Une liste d'usagers</returns>
    Public Function GetListUserMeta(ByVal isAddMode As Boolean, ByVal insertBlankItem As Boolean) As UserDataList Implements IUserDataDAL.GetListUserMeta
        Dim objUserList As UserDataList = New UserDataList()

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHViewUserMeta

        ' The meta query has no WHERE of its own, so add mode supplies the whole clause, keeping
        ' functions with no inactive date or one not yet passed.
        If isAddMode Then
            cmd.CommandText += " WHERE (DATEINACTIVE_USAGERFONCTION IS NULL OR DATEINACTIVE_USAGERFONCTION >= GetDate())"
        End If
        cmd.CommandText += " ORDER BY NOM_PRENOM, TITREFONCTION, UNITADM_USAGERFONCTION "

        Try
            ' The blank item is added before the query so it stays first in the list; if the query
            ' fails, the exception propagates and the list is not returned.
            If insertBlankItem Then
                objUserList.Add(New UserData())
            End If

            objReader = cmd.ExecuteReader()

            While objReader.Read()
                objUserList.Add(CreateUserListMetaFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListUserMeta'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListUserMeta") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objUserList
    End Function

    ''' <summary>
    ''' Retourne un CODEUSAGER unique pour un email donné
    ''' </summary>
    ''' <param name="mail">email de l'usager</param>
    ''' <param name="onlyAzureADUsers">si on veut un usager synchronisé via Azure AD</param>
    ''' <returns>CODEUSAGER de l'usager souhaité</returns>
    Public Function GetUniqueUserNameViaMail(ByVal mail As String, ByVal onlyAzureADUsers As Boolean) As String Implements IUserDataDAL.GetUniqueUserNameViaMail
        ' Stays empty when no user has that email, so callers get an empty string rather than
        ' Nothing.
        Dim codeUsager As String = String.Empty

        Dim cmd As SqlCommand = New SqlCommand()
        Dim objReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        ' Reads PGDOC_USAGER directly rather than the view, comparing the email as given with no
        ' lower() or collation override.
        cmd.CommandText = "select USERNAME from PGDOC_USAGER where EMAIL = @email"
        If onlyAzureADUsers Then
            cmd.CommandText += " and ISAZUREADUSER = 1"
        End If

        MssqlCommun.AddParamToCommand(cmd, "email", SqlDbType.VarChar, mail)

        Try
            objReader = cmd.ExecuteReader()

            ' Only the first matching row is read; with several users sharing the email, which
            ' USERNAME is returned depends on the database's row order, since there is no ORDER
            ' BY.
            If objReader.Read() Then
                codeUsager = EncodeString(objReader.GetString(0))
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUniqueUserNameViaMail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUniqueUserNameViaMail") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return codeUsager
    End Function

#End Region

#End Region

End Class
