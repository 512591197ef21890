' Reads and writes rows of the PGDOC_Groupe table and its PGDOC_GroupeUsager membership links for
' the IGroupeDAL contract, using ODP.NET commands on the connection held by the inherited Session.
' Every command joins the session transaction through BindToTransaction. The write methods begin,
' commit and roll back a transaction themselves only when the session has none, and otherwise
' leave that to the caller. Every reader method maps rows through GetGroupeFromReader, whose
' column indexes depend on the column order of FETCH_SQL and of the two inline selects in Fetch.
' Inserer and Update first hand the group to the supplied ProfileUserHistoUtils, unless the
' ConserverHistoriqueDetaille setting turns that off, and then run their SQL.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Configuration

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle
''' <summary>
''' Session, which carries the connection and the transaction state, comes from BaseDAL. The class
''' itself holds only the shared logger and SQL constants, so all transactional context lives in
''' that session.
''' </summary>
Public Class OracleGroupeDAL : Inherits BaseDAL : Implements IGroupeDAL

    ''' <summary>
    ''' One logger for all instances; the database-call catch blocks log here before wrapping the
    ''' exception in a DALException with the original as inner exception.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Anonymous PL/SQL block so the RETURNING clause can hand the generated Id back through the
    ''' :groupeid output bind, which Inserer adds after the data parameters. Id is not in the column
    ''' list, so the database supplies it and the block reports it.
    ''' </summary>
    Private Const INSERER_SQL As String = " DECLARE    groupeid NUMBER(16); " & _
                                    "BEGIN   insert into PGDOC_Groupe (Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread)    " & _
                                    "values (:Nom, :Description, :EstPermanent, :Creele, :CreePar, :Modifiele, :ModifiePar, :extractionarchiving, :isexpdest, :tasksgrantread, :tasksgrantadd, :tasksgrantmodify, :tasksgrantdelete, :stateactivegrant, :statesemiactivegrant, :stateinactivegrant, :whenchangedad, :usertype, :sharedfoldername, :defaultconfidentiality, :adminallrepository, :connecttosygedsimplified, :syncwithazuread, :azureadgroupid, :syncsecurityazuread)    " & _
                                    "returning Id into :groupeid; END;"
    ''' <summary>
    ''' Sets every column read by FETCH_SQL except Id, creele and creepar, so the creation values
    ''' written by Inserer are kept. The row is chosen by :Id.
    ''' </summary>
    Private Const UPDATE_SQL As String = " update PGDOC_Groupe set " & _
                                            "Nom=:Nom, " & _
                                            "Description=:Description, " & _
                                            "EstPermanent=:EstPermanent, " & _
                                            "MODIFIELE=:Modifiele, " & _
                                            "MODIFIEPAR=:ModifiePar, " & _
                                            "extractionarchiving=:extractionarchiving, " & _
                                            "isexpdest=:isexpdest, " & _
                                            "tasksgrantread=:tasksgrantread, " & _
                                            "tasksgrantadd=:tasksgrantadd, " & _
                                            "tasksgrantmodify=:tasksgrantmodify, " & _
                                            "tasksgrantdelete=:tasksgrantdelete, " & _
                                            "stateactivegrant=:stateactivegrant, " & _
                                            "statesemiactivegrant=:statesemiactivegrant, " & _
                                            "stateinactivegrant=:stateinactivegrant, " & _
                                            "whenchangedad=:whenchangedad, " & _
                                            "usertype=:usertype, " & _
                                            "sharedfoldername=:sharedfoldername, " & _
                                            "defaultconfidentiality=:defaultconfidentiality, " & _
                                            "adminallrepository=:adminallrepository, " & _
                                            "connecttosygedsimplified=:connecttosygedsimplified, " & _
                                            "syncwithazuread=:syncwithazuread, " & _
                                            "azureadgroupid=:azureadgroupid, " & _
                                            "syncsecurityazuread=:syncsecurityazuread " & _
                                        " where Id = :Id"
    ''' <summary>
    ''' This column order is the contract with GetGroupeFromReader, which reads by index 0 to 25.
    ''' Adding or reordering a column means changing that method and the two inline selects in Fetch
    ''' as well. There is no WHERE clause, so FindGroupsBy can append one.
    ''' </summary>
    Private Const FETCH_SQL As String = " select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe"

    ''' <summary>
    ''' Removes only the PGDOC_Groupe row. An Id that matches nothing deletes zero rows and raises
    ''' no error.
    ''' </summary>
    Private Const DETRUIRE_SQL As String = " delete from PGDOC_Groupe where Id = :Id"
    ''' <summary>
    ''' Resolves both ids by name inside one PL/SQL block, so the link needs a single round trip.
    ''' SELECT INTO raises NO_DATA_FOUND when the username or group name has no match and
    ''' TOO_MANY_ROWS when it has several, and the block then stops before the insert.
    ''' </summary>
    Private Const ASSIGN_USER_TO_GROUP_SQL As String = " DECLARE    userId NUMBER(16); " & _
                                                        "   groupId NUMBER(16);  BEGIN    select Id into userId from PGDOC_Usager where Username = :username;    " & _
                                                        "select Id into groupId from PGDOC_Groupe where Nom = :groupname;    insert into PGDOC_GroupeUsager (IdUsager, IdGroupe) values (userId, groupId); END;"
    ''' <summary>
    ''' Names of the groups the user belongs to, found through the PGDOC_GroupeUsager join and
    ''' ordered by group Id so callers get a stable order.
    ''' </summary>
    Private Const FETCH_GROUP_LIST_FOR_USER_SQL As String = " select PGDOC_Groupe.Nom from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager " & _
                                                             " where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Usager.Username = :username order by PGDOC_Groupe.ID"

    ''' <summary>
    ''' Same join and ordering as FETCH_GROUP_LIST_FOR_USER_SQL, but it also returns the group Id as
    ''' column 1 for FetchGroupListForUserSecurity.
    ''' </summary>
    Private Const FETCH_GROUP_LIST_FOR_USER_SECURITY_SQL As String = "select PGDOC_Groupe.Nom, PGDOC_Groupe.Id from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager" & _
" where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Usager.Username = :username order by PGDOC_Groupe.ID"

    ''' <summary>
    ''' Usernames of a group's members. Users whose HiddenUser holds anything other than NULL or '0'
    ''' are left out. There is no ORDER BY, so the row order is whatever Oracle returns.
    ''' </summary>
    Private Const FETCH_USERLIST_IN_GROUP_SQL As String = " select PGDOC_Usager.Username from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager " & _
                                                                " where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Groupe.Nom = :groupname and (PGDOC_Usager.HiddenUser is Null or PGDOC_Usager.HiddenUser = '0') "
    ''' <summary>
    ''' Same name lookups and the same SELECT INTO errors as ASSIGN_USER_TO_GROUP_SQL. A user and
    ''' group that both exist but are not linked simply delete zero rows.
    ''' </summary>
    Private Const REMOVE_USER_FROM_GROUP_SQL As String = " DECLARE    usagerId NUMBER(16);    groupeId NUMBER(16);  BEGIN    " & _
                                                                 "select Id into usagerId from PGDOC_Usager where username = :username;    " & _
                                                                 "select Id into groupeId from PGDOC_Groupe where Nom = :groupname;    delete from PGDOC_GroupeUsager where IdGroupe = groupeId and IdUsager = usagerId; END;"
    ''' <summary>
    ''' Links a user to a group by their names. When the session has no active transaction, this
    ''' method begins one and commits or rolls it back itself. Inside a caller's transaction it only
    ''' executes, and the caller decides whether the link is kept.
    ''' </summary>
    Public Sub AssignUserToGroup(ByVal username As String, ByVal groupname As String) Implements IGroupeDAL.AssignUserToGroup
        Dim transacLocale As Boolean

        ' transacLocale records whether this call owns the transaction. It starts as False, which
        ' keeps the commit and rollback below away from a caller's transaction.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transacLocale = True
            Me.Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing
        Try
            cmd = New OracleCommand()
            cmd.CommandText = ASSIGN_USER_TO_GROUP_SQL
            ' The parameters are added groupname first, the reverse of their order in the SQL, so
            ' binding by name is what pairs them correctly.
            cmd.BindByName = True
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            ' Without this the command would run outside the transaction opened above or by the
            ' caller.
            Me.Session.BindToTransaction(cmd)
            cmd.CommandType = CommandType.Text

            OracleCommon.AddParamToCommand(cmd, "groupname", OracleDbType.Varchar2, groupname)
            OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)

            ' Any Oracle error raised inside the block, such as NO_DATA_FOUND for an unknown name,
            ' surfaces here as an exception and goes to the Catch.
            cmd.ExecuteNonQuery()
            If transacLocale Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rolls back only a transaction this method began. A caller's transaction is left for
            ' the caller to roll back after catching the DALException.
            If transacLocale Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Impossible d'assigner l'usager au groupe (" & username & "," & groupname & ")", ex)
            Throw New DALException("Impossible d'assigner l'usager au groupe (" & username & "," & groupname & ")", ex)

        Finally
            ' cmd is still Nothing if the constructor failed, hence the check before Dispose.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one group by primary key, using the same transaction ownership as AssignUserToGroup.
    ''' </summary>
    Public Sub Detruire(ByVal id As Long) Implements IGroupeDAL.Detruire
        Dim transacLocale As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transacLocale = True
            Me.Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing
        Try
            cmd = New OracleCommand()
            cmd.BindByName = True
            cmd.CommandType = CommandType.Text
            cmd.CommandText = DETRUIRE_SQL
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            ' Id is bound as Int64 to match the numeric key column.
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, id)

            cmd.ExecuteNonQuery()
            If transacLocale Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transacLocale Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("impossible de detruire le groupe id " & id.ToString, ex)
            Throw New DALException("impossible de detruire le groupe id " & id.ToString, ex)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the group whose Id matches, or Nothing when no row is found. It opens no
    ''' transaction; it only joins one the session already has.
    ''' </summary>
    Public Function Fetch(ByVal id As Long) As Groupe Implements IGroupeDAL.Fetch
        Dim reader As OracleDataReader = Nothing
        Dim grp As Groupe = Nothing
        Dim cmd As OracleCommand = Nothing
        Try

            ' Same columns in the same order as FETCH_SQL, plus a WHERE on Id, so
            ' GetGroupeFromReader's indexes still apply.
            cmd = OracleCommon.CreateOracleTextCommand(" select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe where Id = :Id", CType(Me.Session.Connection, OracleConnection))
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, id)

            reader = cmd.ExecuteReader()
            ' Read returns False when nothing matches, which leaves grp as Nothing. Callers get
            ' that instead of an exception. Only the first row is mapped.
            If reader.Read() Then
                grp = GetGroupeFromReader(reader)
            End If

            Return grp
        Catch ex As Exception
            m_logger.Error("impossible de lire le groupe id " & id.ToString, ex)
            Throw New DALException("impossible de lire le groupe id " & id.ToString, ex)
        Finally
            ' The Finally runs after the Return value is taken. Closing the reader here does not
            ' affect the returned Groupe, whose properties were already filled from the row.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same as Fetch by Id but matches Nom exactly. If several rows share the name, only the first
    ''' row returned is mapped; no match returns Nothing.
    ''' </summary>
    Public Function Fetch(ByVal nom As String) As Groupe Implements IGroupeDAL.Fetch
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim grp As Groupe = Nothing

        Try
            ' Same column list as FETCH_SQL, filtered on Nom instead of Id, so the index mapping
            ' in GetGroupeFromReader stays valid.
            cmd = OracleCommon.CreateOracleTextCommand(" select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe where Nom = :Nom", CType(Me.Session.Connection, OracleConnection))
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "Nom", OracleDbType.Varchar2, nom)

            reader = cmd.ExecuteReader()
            If reader.Read() Then
                grp = GetGroupeFromReader(reader)
            End If

            Return grp
        Catch ex As Exception
            m_logger.Error("impossible de lire le groupe Nom :" & nom.ToString, ex)
            Throw New DALException("impossible de lire le groupe Nom :" & nom.ToString, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a Groupe from the current reader row by column index, in FETCH_SQL order. Id (0) and
    ''' Nom (1) are read without a null check, so those columns must hold values. Every other column
    ''' is guarded by IsDBNull, and a NULL leaves the property at the value a new Groupe starts
    ''' with.
    ''' </summary>
    Private Function GetGroupeFromReader(ByVal reader As OracleDataReader) As Groupe
        Dim grp As Groupe = New Groupe()
        With reader
            grp.Id = .GetInt64(0)
            grp.Nom = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then
                grp.Description = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                ' Flag columns go through SetBooleanFromChar, the read-side partner of the
                ' GetCharFromBoolean calls in Inserer and Update.
                grp.EstPermanent = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(3)))
            End If
            If Not .IsDBNull(4) Then
                grp.CreerLe = .GetDateTime(4)
            End If
            If Not .IsDBNull(5) Then
                grp.CreerPar = EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                grp.ModifieLe = .GetDateTime(6)
            End If
            If Not .IsDBNull(7) Then
                grp.ModifiePar = EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                grp.CanExtractionArchiving = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(8)))
            End If
            If Not .IsDBNull(9) Then
                grp.IsExpDest = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(9)))
            End If
            If Not .IsDBNull(10) Then
                grp.IsTasksGrantRead = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(10)))
            End If
            If Not .IsDBNull(11) Then
                grp.IsTasksGrantAdd = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(11)))
            End If
            If Not .IsDBNull(12) Then
                grp.IsTasksGrantModify = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(12)))
            End If
            If Not .IsDBNull(13) Then
                grp.IsTasksGrantDelete = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(13)))
            End If
            If Not .IsDBNull(14) Then
                grp.IsStateActiveGrant = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(14)))
            End If
            If Not .IsDBNull(15) Then
                grp.IsStateSemiActiveGrant = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(15)))
            End If
            If Not .IsDBNull(16) Then
                grp.IsStateInactiveGrant = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(16)))
            End If
            If Not .IsDBNull(17) Then
                ' Inserer and Update store Date.MinValue as NULL. Such a value therefore comes
                ' back through this skipped branch rather than as a date.
                grp.WhenChangedAD = .GetDateTime(17)
            End If
            If Not .IsDBNull(18) Then
                ' usertype is a text column holding an integer, as written by
                ' CInt(.TypeOfUser).ToString(). For example, '3' reads back as 3. Non-numeric text
                ' makes CInt throw, and the calling method wraps that in a DALException.
                grp.TypeOfUser = CInt(EncodeString(.GetString(18)))
            End If
            If Not .IsDBNull(19) Then
                grp.SharedFolderName = EncodeString(.GetString(19))
            End If
            If Not .IsDBNull(20) Then
                ' Inserer and Update store a DefaultConfidentiality of 0 or -1 as NULL. Either
                ' value therefore returns through the IsDBNull skip, not as itself.
                grp.DefaultConfidentiality = .GetInt64(20)
            End If
            If Not .IsDBNull(21) Then
                grp.AdminAllRepository = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(21)))
            End If
            If Not .IsDBNull(22) Then
                grp.ConnectToAlroToSimplified = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(22)))
            End If

            If Not .IsDBNull(23) Then
                grp.SyncWithAzureAD = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(23)))
            End If

            If Not .IsDBNull(24) Then
                grp.AzureADGroupID = EncodeString(.GetString(24))
            End If

            If Not .IsDBNull(25) Then
                grp.SyncSecurityAzureAD = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(25)))
            End If

        End With

        Return grp
    End Function

    ''' <summary>
    ''' Returns the names of every group the user belongs to, ordered by group Id. An unknown
    ''' username yields an empty list, not an error.
    ''' </summary>
    Public Function FetchGroupListForUser(ByVal username As String) As List(Of String) Implements IGroupeDAL.FetchGroupListForUser
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Try
            Dim retour As List(Of String) = New List(Of String)()
            cmd = New OracleCommand()
            cmd.BindByName = True
            cmd.CommandType = CommandType.Text
            cmd.CommandText = FETCH_GROUP_LIST_FOR_USER_SQL
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)

            reader = cmd.ExecuteReader()
            While reader.Read()
                ' Each name passes through EncodeString before being added, as in
                ' GetGroupeFromReader.
                retour.Add(EncodeString(reader.GetString(0)))
            End While

            Return retour
        Catch ex As Exception
            m_logger.Error("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
            Throw New DALException("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the group names and, in the same loop, appends each matching group Id to the
    ''' caller's id list, so index i of both lists describes the same group. The caller must supply
    ''' a non-null id list. The list is not cleared first, so Ids already in it stay in front of the
    ''' new ones.
    ''' </summary>
    Public Function FetchGroupListForUserSecurity(ByVal username As String, ByRef id As List(Of Long)) As List(Of String) Implements IGroupeDAL.FetchGroupListForUserSecurity
        Dim cmd As OracleCommand = Nothing
        Dim retour As List(Of String) = New List(Of String)()
        Dim reader As OracleDataReader = Nothing
        Try
            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            ' This method never sets BindByName, so the parameter binds by position. The query has
            ' only one bind variable, :username.
            cmd.CommandText = FETCH_GROUP_LIST_FOR_USER_SECURITY_SQL
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)

            reader = cmd.ExecuteReader()
            While reader.Read()
                retour.Add(EncodeString(reader.GetString(0)))
                id.Add(reader.GetInt64(1))
            End While

        Catch ex As Exception
            m_logger.Error("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
            Throw New DALException("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
        End Try

        ' Reached only after a successful read, because the Catch always throws. The list is
        ' complete at this point.
        Return retour
    End Function

    ''' <summary>
    ''' Lists the usernames of the visible members of the named group. An unknown group name gives
    ''' an empty list.
    ''' </summary>
    Public Function FetchUserListInGroupe(ByVal groupe As String) As List(Of String) Implements IGroupeDAL.FetchUserListInGroupe
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        Try
            Dim retour As List(Of String) = New List(Of String)()
            cmd = New OracleCommand()
            cmd.BindByName = True
            cmd.CommandType = CommandType.Text
            cmd.CommandText = FETCH_USERLIST_IN_GROUP_SQL
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "groupname", OracleDbType.Varchar2, groupe)

            reader = cmd.ExecuteReader()
            While reader.Read()
                retour.Add(EncodeString(reader.GetString(0)))
            End While

            Return retour
        Catch ex As Exception
            m_logger.Error("impossible d'obtenir la liste des usagers pour le groupe " & groupe, ex)
            Throw New DALException("impossible d'obtenir la liste des usagers pour le groupe " & groupe, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a group and returns the same grp instance with Id set to the generated key. The
    ''' detailed history call runs before the insert and receives the same session. If it fails
    ''' while this method owns the transaction, the transaction is rolled back before anything is
    ''' inserted.
    ''' </summary>
    Public Function Inserer(ByVal grp As Groupe, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) As Groupe Implements IGroupeDAL.Inserer
        Dim transacLocale As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transacLocale = True
            Me.Session.BeginTransaction()
        End If

        'Determiner si on doit creer un historique detaille
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            'Insertion dans l'historique detaille

            Try
                ' Runs only when the ConserverHistoriqueDetaille app setting is missing, empty or
                ' exactly "TRUE". In VB, comparing a String with = to Nothing also counts an empty
                ' string as equal, so a missing or blank key keeps history on, while "true" in
                ' lower case or "FALSE" turns it off.
                objProfileUserHistoUtils.CreationGroupeUsager(Me.Session, grp, verificationSecuriteEtat, verificationSecuriteTache)
            Catch
                ' The bare Throw keeps the original exception and its stack. Unlike the database
                ' step, a history failure is not logged here or wrapped in a DALException.
                If transacLocale Then
                    Me.Session.RollbackTransaction()
                End If
                Throw
            End Try

        End If

        Dim cmd As OracleCommand = Nothing
        Try
            cmd = New OracleCommand()
            cmd.CommandText = INSERER_SQL
            cmd.CommandType = CommandType.Text
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            ' BindByName only has to be set before ExecuteNonQuery; it pairs each Add below with
            ' the colon name of the same spelling in INSERER_SQL.
            cmd.BindByName = True
            Dim groupeIdParam As OracleParameter
            With grp
                OracleCommon.AddParamToCommand(cmd, "Nom", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(cmd, "Description", OracleDbType.Varchar2, .Description)
                OracleCommon.AddParamToCommand(cmd, "EstPermanent", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.EstPermanent))
                ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are bound, so whatever
                ' it sets on those properties is what gets inserted. The parameters take the
                ' values present when they are added, so moving this call below the binds would
                ' insert the earlier values.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
                OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(cmd, "extractionarchiving", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.CanExtractionArchiving))
                OracleCommon.AddParamToCommand(cmd, "isexpdest", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsExpDest))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantread", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantRead))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantadd", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantAdd))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantmodify", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantModify))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantdelete", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantDelete))
                OracleCommon.AddParamToCommand(cmd, "stateactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateActiveGrant))
                OracleCommon.AddParamToCommand(cmd, "statesemiactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateSemiActiveGrant))
                OracleCommon.AddParamToCommand(cmd, "stateinactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateInactiveGrant))
                ' Date.MinValue is treated as no date and stored as NULL rather than as a year-one
                ' timestamp.
                If .WhenChangedAD = Date.MinValue Then
                    OracleCommon.AddParamToCommand(cmd, "whenchangedad", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "whenchangedad", OracleDbType.TimeStamp, .WhenChangedAD)
                End If
                ' TypeOfUser is stored as the text of its integer value; for example, 3 becomes
                ' '3'. GetGroupeFromReader turns it back with CInt.
                OracleCommon.AddParamToCommand(cmd, "usertype", OracleDbType.Varchar2, CInt(.TypeOfUser).ToString())
                OracleCommon.AddParamToCommand(cmd, "sharedfoldername", OracleDbType.Varchar2, .SharedFolderName)
                ' Both 0 and -1 are stored as NULL. For example, 5 is written as 5, while -1
                ' becomes NULL and later reads back as the Groupe default.
                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    OracleCommon.AddParamToCommand(cmd, "defaultconfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "defaultconfidentiality", OracleDbType.Int64, .DefaultConfidentiality)
                End If
                OracleCommon.AddParamToCommand(cmd, "adminallrepository", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.AdminAllRepository))
                OracleCommon.AddParamToCommand(cmd, "connecttosygedsimplified", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ConnectToAlroToSimplified))
                OracleCommon.AddParamToCommand(cmd, "syncwithazuread", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.SyncWithAzureAD))
                OracleCommon.AddParamToCommand(cmd, "azureadgroupid", OracleDbType.Varchar2, .AzureADGroupID)
                OracleCommon.AddParamToCommand(cmd, "SyncSecurityAzureAD", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.SyncSecurityAzureAD))
            End With

            ' Output bind that receives the Id from the block's RETURNING clause. It must be on
            ' the command before ExecuteNonQuery, or the block has nowhere to write :groupeid.
            groupeIdParam = New OracleParameter()
            groupeIdParam.ParameterName = "groupeid"
            groupeIdParam.Direction = ParameterDirection.Output
            groupeIdParam.OracleDbType = OracleDbType.Int64
            cmd.Parameters.Add(groupeIdParam)
            cmd.ExecuteNonQuery()

            ' The output value is already in groupeIdParam once ExecuteNonQuery returns, so
            ' reading it after the commit still gives the generated Id.
            If transacLocale Then
                Me.Session.CommitTransaction()
            End If

            ' The output Value is converted through its text form, so whatever numeric object
            ' ODP.NET puts there parses into a Long.
            grp.Id = Long.Parse(groupeIdParam.Value.ToString())

            Return grp
        Catch ex As Exception
            If transacLocale Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("impossible d'inserer le groupe ", ex)
            Throw New DALException("impossible d'inserer le groupe ", ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlinks a user from a group by their names, with the same transaction ownership as
    ''' AssignUserToGroup. An existing but unlinked pair completes without error.
    ''' </summary>
    Public Sub RemoveUserFromGroup(ByVal username As String, ByVal groupname As String) Implements IGroupeDAL.RemoveUserFromGroup
        Dim transacLocale As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transacLocale = True
            Me.Session.BeginTransaction()
        End If

        Dim cmd As OracleCommand = Nothing
        Try
            cmd = New OracleCommand()
            cmd.CommandText = REMOVE_USER_FROM_GROUP_SQL
            cmd.CommandType = CommandType.Text
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            cmd.BindByName = True
            OracleCommon.AddParamToCommand(cmd, "username", OracleDbType.Varchar2, username)
            OracleCommon.AddParamToCommand(cmd, "groupname", OracleDbType.Varchar2, groupname)

            cmd.ExecuteNonQuery()
            If transacLocale Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If transacLocale Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("impossible d'enlever l'usager " & username & " du groupe " & groupname, ex)
            Throw New DALException("impossible d'enlever l'usager " & username & " du groupe " & groupname, ex)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Rewrites every editable column of the row whose Id equals grp.Id. Beforehand it calls
    ''' ValiderModificationsGroupeUsager, gated by the same setting as in Inserer. An Id with no row
    ''' updates nothing and raises no error.
    ''' </summary>
    Public Sub Update(ByVal grp As Groupe, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) Implements IGroupeDAL.Update
        Dim cmd As OracleCommand = Nothing
        Dim transacLocale As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transacLocale = True
            Me.Session.BeginTransaction()
        End If

        'Determiner si on doit creer un historique detaille
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

            'Insertion dans l'historique detaille
            Try
                ' Runs when ConserverHistoriqueDetaille is missing, empty or exactly "TRUE".
                ' Because it runs before the update, grp already holds the new values while the
                ' database row still holds the old ones.
                objProfileUserHistoUtils.ValiderModificationsGroupeUsager(Me.Session, grp, verificationSecuriteEtat, verificationSecuriteTache)
            Catch
                If transacLocale Then
                    Me.Session.RollbackTransaction()
                End If
                Throw
            End Try

        End If

        Try
            cmd = New OracleCommand()
            cmd.CommandText = UPDATE_SQL
            cmd.CommandType = CommandType.Text
            cmd.Connection = CType(Me.Session.Connection, OracleConnection)
            Me.Session.BindToTransaction(cmd)
            cmd.BindByName = True
            With grp
                OracleCommon.AddParamToCommand(cmd, "Nom", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(cmd, "Description", OracleDbType.Varchar2, .Description)
                OracleCommon.AddParamToCommand(cmd, "EstPermanent", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.EstPermanent))
                ' Called before ModifieLe and ModifiePar are bound, so their refreshed values are
                ' the ones written. The creation fields are not affected because UPDATE_SQL does
                ' not set them.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(cmd, "extractionarchiving", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.CanExtractionArchiving))
                OracleCommon.AddParamToCommand(cmd, "isexpdest", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsExpDest))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantread", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantRead))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantadd", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantAdd))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantmodify", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantModify))
                OracleCommon.AddParamToCommand(cmd, "tasksgrantdelete", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsTasksGrantDelete))
                OracleCommon.AddParamToCommand(cmd, "stateactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateActiveGrant))
                OracleCommon.AddParamToCommand(cmd, "statesemiactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateSemiActiveGrant))
                OracleCommon.AddParamToCommand(cmd, "stateinactivegrant", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.IsStateInactiveGrant))
                If .WhenChangedAD = Date.MinValue Then
                    OracleCommon.AddParamToCommand(cmd, "whenchangedad", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "whenchangedad", OracleDbType.TimeStamp, .WhenChangedAD)
                End If
                OracleCommon.AddParamToCommand(cmd, "usertype", OracleDbType.Varchar2, CInt(.TypeOfUser).ToString())
                OracleCommon.AddParamToCommand(cmd, "sharedfoldername", OracleDbType.Varchar2, .SharedFolderName)
                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    OracleCommon.AddParamToCommand(cmd, "defaultconfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "defaultconfidentiality", OracleDbType.Int64, .DefaultConfidentiality)
                End If
                OracleCommon.AddParamToCommand(cmd, "adminallrepository", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.AdminAllRepository))
                OracleCommon.AddParamToCommand(cmd, "connecttosygedsimplified", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ConnectToAlroToSimplified))
                OracleCommon.AddParamToCommand(cmd, "syncwithazuread", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.SyncWithAzureAD))
                OracleCommon.AddParamToCommand(cmd, "azureadgroupid", OracleDbType.Varchar2, .AzureADGroupID)
                OracleCommon.AddParamToCommand(cmd, "SyncSecurityAzureAD", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.SyncSecurityAzureAD))
                ' Binds the WHERE key. With BindByName, adding it after the SET values does not
                ' change how it matches :Id.
                OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, .Id)
            End With
            cmd.ExecuteNonQuery()

            If transacLocale Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If transacLocale Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Impossible de mettre à jour le groupe " & grp.Nom, ex)
            Throw New DALException("Impossible de mettre à jour le groupe " & grp.Nom, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads every group row, with no filter and no ORDER BY. An empty table yields an empty
    ''' GroupeList.
    ''' </summary>
    Public Function FetchGroupList() As GroupeList Implements IGroupeDAL.FetchGroupList
        Dim listeGroupe As GroupeList = New GroupeList()
        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            ' Reuses FETCH_SQL as is, so the rows have the column layout GetGroupeFromReader
            ' expects.
            cmd = OracleCommon.CreateOracleTextCommand(FETCH_SQL, CType(Me.Session.Connection, OracleConnection))
            Me.Session.BindToTransaction(cmd)

            reader = cmd.ExecuteReader()
            While reader.Read()
                listeGroupe.Add(GetGroupeFromReader(reader))
            End While

            Return listeGroupe
        Catch ex As Exception
            m_logger.Error("impossible de lire la liste des groupes ", ex)
            Throw New DALException("impossible de lire la liste des groupes ", ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Searches groups with a case-insensitive prefix match on Nom or Description. For example,
    ''' typeSearch "Nom" with textSearch "Adm" binds "adm%" against lower(NOM). A typeSearch other
    ''' than nom or description (any case), or blank text, returns every group.
    ''' </summary>
    Public Function FindGroupsBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeList Implements IGroupeDAL.FindGroupsBy
        Dim cmd As OracleCommand = Nothing
        Dim listeGroupe As GroupeList = New GroupeList()
        Dim reader As OracleDataReader = Nothing

        Dim queryWhere As String = String.Empty

        ' The command is built outside the Try. Errors here and in the clause building below, such
        ' as a Nothing textSearch reaching Trim, escape as their original exceptions rather than
        ' as a DALException.
        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Me.Session.Connection, OracleConnection)
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = FETCH_SQL

        ' Blank or whitespace-only text skips filtering. The Trim is used only for this test, so
        ' "ab " keeps its trailing space and is searched as "ab %".
        If Not String.IsNullOrEmpty(textSearch.Trim()) Then
            If Not String.IsNullOrEmpty(queryWhere) Then
                queryWhere &= " AND "
            End If

            If typeSearch.ToLower() = "nom" Then
                queryWhere &= "lower(NOM) like :textSearch"
            ElseIf typeSearch.ToLower() = "description" Then
                queryWhere &= "lower(DESCRIPTION) like :textSearch"
            End If

            ' Appends % unless it is already the last character. So "adm" matches any value
            ' starting with "adm", and "%adm%" is kept as a contains search.
            If Not textSearch(textSearch.Length - 1) = "%" Then
                textSearch &= "%"
            End If
            ' The parameter is bound only when a clause was built. An unknown typeSearch leaves
            ' the SQL without :textSearch and the command without a parameter.
            If Not String.IsNullOrEmpty(queryWhere) Then
                OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())
            End If
        End If

        If Not String.IsNullOrEmpty(queryWhere) Then
            ' Appending WHERE directly works because FETCH_SQL ends at the table name.
            cmd.CommandText &= " WHERE " & queryWhere
        End If

        Try
            reader = cmd.ExecuteReader()
            While reader.Read()
                listeGroupe.Add(GetGroupeFromReader(reader))
            End While

            Return listeGroupe
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindGroupsBy'", ex)
            ' Unlike the other methods, this DALException message also carries ex.Message after
            ' the method name.
            Throw New DALException("Erreur à l'exécution de la fonction 'FindGroupsBy'" & ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

End Class
End Namespace
