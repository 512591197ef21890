' Reads and writes group rows in the PGDOC_Groupe table on SQL Server, and manages user membership
' through the PGDOC_GroupeUsager link table, using the connection and transaction held by the
' inherited Session. Every full Groupe row is built by GetGroupeFromReader, which depends on the
' fixed 26-column order shared by FETCH_SQL and the two inline Fetch queries. Each writing method
' opens its own transaction only when Session has none, and commits or rolls back only that one;
' otherwise the caller's transaction decides the outcome. Inserer and Update first run a history
' step through ProfileUserHistoUtils, switched by the ConserverHistoriqueDetaille setting, before
' touching the table. Failures inside each method's Try are logged and rethrown as DALException
' with the original error inside.
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Security.Principal
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports System.ComponentModel
Imports System.Configuration

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql
    ''' <summary>
    ''' Data access for groups: every command runs on Session.Connection and is passed to
    ''' Session.BindToTransaction before it executes, so reads and writes join whatever transaction
    ''' the session currently holds.
    ''' </summary>
    Public Class MssqlGroupeDAL
        Inherits BaseDAL
        Implements IGroupeDAL

#Region "Variables privées"

        Private Const INSERER_SQL As String = "insert into PGDOC_Groupe (Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread) values (@Nom, @Description, @EstPermanent, @Creele, @CreePar, @Modifiele, @ModifiePar, @extractionarchiving, @isexpdest, @tasksgrantread, @tasksgrantadd, @tasksgrantmodify, @tasksgrantdelete, @stateactivegrant, @statesemiactivegrant, @stateinactivegrant, @whenchangedad, @usertype, @sharedfoldername, @defaultconfidentiality, @adminallrepository, @connecttosygedsimplified, @syncwithazuread, @azureadgroupid, @syncsecurityazuread) set @id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Leaves creele and creepar untouched so the creation audit survives updates; every other
        ''' stored column is rewritten from the Groupe, so a property left at its default overwrites
        ''' the stored value.
        ''' </summary>
        Private Const UPDATE_SQL As String = "update PGDOC_Groupe set Nom=@Nom, Description=@Description, EstPermanent=@EstPermanent, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, extractionarchiving=@extractionarchiving, isexpdest=@isexpdest, tasksgrantread=@tasksgrantread, tasksgrantadd=@tasksgrantadd, tasksgrantmodify=@tasksgrantmodify, tasksgrantdelete=@tasksgrantdelete, stateactivegrant=@stateactivegrant, statesemiactivegrant=@statesemiactivegrant, stateinactivegrant=@stateinactivegrant, whenchangedad=@whenchangedad, usertype=@usertype, sharedfoldername=@sharedfoldername, defaultconfidentiality=@defaultconfidentiality, adminallrepository=@adminallrepository, connecttosygedsimplified=@connecttosygedsimplified, syncwithazuread=@syncwithazuread, azureadgroupid=@azureadgroupid, syncsecurityazuread=@syncsecurityazuread where Id = @Id"
        ''' <summary>
        ''' This column order fixes the ordinals read by GetGroupeFromReader (Id is 0,
        ''' syncsecurityazuread is 25); the inline queries in both Fetch overloads repeat this list
        ''' and must stay in step with it. There is no ORDER BY, so rows come back in whatever order
        ''' the server returns.
        ''' </summary>
        Private Const FETCH_SQL As String = "select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe"
        Private Const DETRUIRE_SQL As String = "delete from PGDOC_Groupe where Id = @Id"
        ''' <summary>
        ''' Joins group, user and link table on the link's IdUsager and IdGroupe; ordering by group
        ''' Id gives a stable order for the same user across calls.
        ''' </summary>
        Private Const FETCH_GROUP_LIST_FOR_USER_SQL As String = "select PGDOC_Groupe.Nom from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Usager.Username = @username order by PGDOC_Groupe.ID"
        ''' <summary>
        ''' Same join and order as FETCH_GROUP_LIST_FOR_USER_SQL, adding the group Id as column 1 so
        ''' names and ids can be returned side by side.
        ''' </summary>
        Private Const FETCH_GROUP_LIST_FOR_USER_SECURITY_SQL As String = "select PGDOC_Groupe.Nom, PGDOC_Groupe.Id from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Usager.Username = @username order by PGDOC_Groupe.ID"
        ''' <summary>
        ''' Matches on group name rather than Id and keeps only users whose HiddenUser is NULL or
        ''' '0'; any other HiddenUser value leaves the user out of the result.
        ''' </summary>
        Private Const FETCH_USERLIST_IN_GROUP_SQL As String = "select PGDOC_Usager.Username from PGDOC_Groupe, PGDOC_Usager, PGDOC_GroupeUsager where PGDOC_Usager.Id = PGDOC_GroupeUsager.IdUsager and PGDOC_Groupe.Id = PGDOC_GroupeUsager.IdGroupe and PGDOC_Groupe.Nom = @groupname and (PGDOC_Usager.HiddenUser is Null or PGDOC_Usager.HiddenUser = '0') "

        ''' <summary>
        ''' Shared by every instance; each method logs its failure here before throwing
        ''' DALException.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "IGroupeDAL members"

        ''' <summary>
        ''' No setup happens here; the session and connection used by every method come through the
        ''' inherited Session.
        ''' </summary>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' Runs the ASSIGN_USER_TO_GROUP_SQL stored procedure with the group and user names; what
        ''' happens for an unknown name or an existing membership is decided by the procedure on the
        ''' server.
        ''' </summary>
        Public Sub AssignUserToGroup(ByVal username As String, ByVal groupname As String) Implements IGroupeDAL.AssignUserToGroup
            Dim isLocalTransaction As Boolean
            Dim sqlCmd As SqlCommand = Nothing

            ' Transaction ownership: when Session has no open transaction this method starts one
            ' and becomes responsible for committing or rolling it back; inside a caller's
            ' transaction it only executes, and the caller decides the outcome.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            Try
                sqlCmd = New SqlCommand
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandText = "ASSIGN_USER_TO_GROUP_SQL"

                sqlCmd.Connection = Session.Connection
                Session.BindToTransaction(sqlCmd)

                AddParamToCommand(sqlCmd, "groupname", SqlDbType.NVarChar, groupname)
                AddParamToCommand(sqlCmd, "username", SqlDbType.NVarChar, username)

                sqlCmd.ExecuteNonQuery()

                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                ' Only a transaction opened by this method is rolled back; a caller's transaction
                ' is left for the caller to end after it catches the DALException.
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Impossible d'assigner l'usager au groupe (" & username & "," & groupname & ")", ex)
                Throw New DALException("Impossible d'assigner l'usager au groupe (" & username & "," & groupname & ")", ex)
            Finally
                ' Runs in every path, including a failure while the command was being built, since
                ' sqlCmd starts as Nothing.
                If (Not sqlCmd Is Nothing) Then sqlCmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the PGDOC_Groupe row with this Id. An Id with no row affects nothing and raises
        ''' no error, because the affected-row count from ExecuteNonQuery is not checked.
        ''' </summary>
        Public Sub Detruire(ByVal id As Long) Implements IGroupeDAL.Detruire
            Dim isLocalTransaction As Boolean
            If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = DETRUIRE_SQL
                cmd.Connection = Session.Connection
                Session.BindToTransaction(cmd)

                ' Same local-transaction rule as AssignUserToGroup: commit and rollback below
                ' apply only when this method opened the transaction.
                AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)

                cmd.ExecuteNonQuery()

                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("impossible de detruire le groupe id " & id.ToString(), ex)
                Throw New DALException("impossible de detruire le groupe id " & id.ToString(), ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Loads one group by primary key and returns Nothing when no row matches.
        ''' </summary>
        Public Function Fetch(ByVal id As Long) As Groupe Implements IGroupeDAL.Fetch
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As Groupe = Nothing
            Dim reader As SqlDataReader = Nothing
            Try
                ' Same columns in the same order as FETCH_SQL, filtered on Id; GetGroupeFromReader
                ' relies on that order.
                cmd = CreateMssqlTextCommand("select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe where Id = @Id", Session.Connection())
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)

                reader = cmd.ExecuteReader()
                ' An empty result skips this and leaves returnValue as Nothing.
                If reader.Read() Then
                    returnValue = GetGroupeFromReader(reader)
                End If

            Catch ex As Exception
                m_logger.Error("impossible de lire le groupe id " & id.ToString(), ex)
                Throw New DALException("impossible de lire le groupe id " & id.ToString(), ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Builds a Groupe from the reader's current row using fixed ordinals 0 to 25, so it only
        ''' works with queries that select the FETCH_SQL column list in that order. Columns 0 and 1
        ''' are read without a DBNull check; for every other column a NULL leaves the property at
        ''' whatever value a new Groupe holds.
        ''' </summary>
        Private Overloads Function GetGroupeFromReader(ByVal reader As SqlDataReader) As Groupe
            Dim inst As New Groupe
            With reader
                inst.Id = .GetInt64(0)
                inst.Nom = EncodeString(.GetString(1))
                If Not .IsDBNull(2) Then inst.Description = EncodeString(.GetString(2))

                ' Flag columns hold single characters that SetBooleanFromChar turns into Boolean;
                ' Inserer and Update write them back through GetCharFromBoolean, so the two
                ' conversions must stay consistent.
                If Not .IsDBNull(3) Then inst.EstPermanent = SetBooleanFromChar(EncodeString(.GetString(3)))
                If Not .IsDBNull(4) Then inst.CreerLe = .GetDateTime(4)
                If Not .IsDBNull(5) Then inst.CreerPar = EncodeString(.GetString(5))
                If Not .IsDBNull(6) Then inst.ModifieLe = .GetDateTime(6)
                If Not .IsDBNull(7) Then inst.ModifiePar = EncodeString(.GetString(7))
                If Not .IsDBNull(8) Then inst.CanExtractionArchiving = SetBooleanFromChar(EncodeString(.GetString(8)))
                If Not .IsDBNull(9) Then inst.IsExpDest = SetBooleanFromChar(EncodeString(.GetString(9)))
                If Not .IsDBNull(10) Then inst.IsTasksGrantRead = SetBooleanFromChar(EncodeString(.GetString(10)))
                If Not .IsDBNull(11) Then inst.IsTasksGrantAdd = SetBooleanFromChar(EncodeString(.GetString(11)))
                If Not .IsDBNull(12) Then inst.IsTasksGrantModify = SetBooleanFromChar(EncodeString(.GetString(12)))
                If Not .IsDBNull(13) Then inst.IsTasksGrantDelete = SetBooleanFromChar(EncodeString(.GetString(13)))
                If Not .IsDBNull(14) Then inst.IsStateActiveGrant = SetBooleanFromChar(EncodeString(.GetString(14)))
                If Not .IsDBNull(15) Then inst.IsStateSemiActiveGrant = SetBooleanFromChar(EncodeString(.GetString(15)))
                If Not .IsDBNull(16) Then inst.IsStateInactiveGrant = SetBooleanFromChar(EncodeString(.GetString(16)))
                If Not .IsDBNull(17) Then inst.WhenChangedAD = .GetDateTime(17)

                ' usertype holds the text of an integer: Inserer writes
                ' CInt(TypeOfUser).ToString(), so a type of 2 is stored as "2" and read back here
                ' as CInt("2") = 2. Text that is not a number makes CInt throw, and the calling
                ' method wraps that in DALException.
                If Not .IsDBNull(18) Then inst.TypeOfUser = CInt(EncodeString(.GetString(18)))
                If Not .IsDBNull(19) Then inst.SharedFolderName = EncodeString(.GetString(19))
                ' Read as a 64-bit integer. Inserer and Update store 0 and -1 as NULL, so those
                ' values come back as the new Groupe's default rather than as 0 or -1.
                If Not .IsDBNull(20) Then inst.DefaultConfidentiality = .GetInt64(20)
                If Not .IsDBNull(21) Then inst.AdminAllRepository = SetBooleanFromChar(EncodeString(.GetString(21)))
                If Not .IsDBNull(22) Then inst.ConnectToAlroToSimplified = SetBooleanFromChar(EncodeString(.GetString(22)))
                If Not .IsDBNull(23) Then inst.SyncWithAzureAD = SetBooleanFromChar(EncodeString(.GetString(23)))
                If Not .IsDBNull(24) Then inst.AzureADGroupID = EncodeString(.GetString(24))
                If Not .IsDBNull(25) Then inst.SyncSecurityAzureAD = SetBooleanFromChar(EncodeString(.GetString(25)))
            End With

            Return inst
        End Function

        ''' <summary>
        ''' Returns Nothing when no group has this name. If several rows share the name, only the
        ''' first one read is returned, and the query sets no order.
        ''' </summary>
        Public Function Fetch(ByVal nom As String) As Groupe Implements IGroupeDAL.Fetch
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As Groupe = Nothing
            Dim reader As SqlDataReader = Nothing
            Try
                ' Same column list as FETCH_SQL, filtered on Nom instead of Id.
                cmd = CreateMssqlTextCommand("select Id, Nom, Description, EstPermanent, creele, creepar, modifiele, modifiepar, extractionarchiving, isexpdest, tasksgrantread, tasksgrantadd, tasksgrantmodify, tasksgrantdelete, stateactivegrant, statesemiactivegrant, stateinactivegrant, whenchangedad, usertype, sharedfoldername, defaultconfidentiality, adminallrepository, connecttosygedsimplified, syncwithazuread, azureadgroupid, syncsecurityazuread from PGDOC_Groupe where Nom = @Nom", Session.Connection())
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "Nom", SqlDbType.NVarChar, nom)

                reader = cmd.ExecuteReader()
                If reader.Read() Then
                    returnValue = GetGroupeFromReader(reader)
                End If

            Catch ex As Exception
                m_logger.Error("impossible de lire le groupe Nom :" & nom.ToString(), ex)
                Throw New DALException("impossible de lire le groupe Nom :" & nom.ToString(), ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns only the names of the user's groups, ordered by group Id; an unknown user or one
        ''' with no groups gives an empty list, never Nothing.
        ''' </summary>
        Public Function FetchGroupListForUser(ByVal username As String) As List(Of String) Implements IGroupeDAL.FetchGroupListForUser
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As New List(Of String)
            Dim reader As SqlDataReader = Nothing
            Try
                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = FETCH_GROUP_LIST_FOR_USER_SQL
                cmd.Connection = Session.Connection()
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "username", SqlDbType.NVarChar, username)

                reader = cmd.ExecuteReader()
                ' Each name goes through EncodeString, the same treatment GetGroupeFromReader
                ' gives every text column.
                Do While (reader.Read())
                    returnValue.Add(EncodeString(reader.GetString(0)))
                Loop

            Catch ex As Exception
                m_logger.Error("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
                Throw New DALException("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Fills two parallel lists from one query: the returned list gets the group names, and the
        ''' caller's id list gets the matching group ids, in group-Id order. The id list must
        ''' already exist and is appended to, not cleared, so entries it already held shift the
        ''' pairing. Example: a user in groups 3 "A" and 7 "B" gets back ["A", "B"], with 3 and 7
        ''' appended to id.
        ''' </summary>
        Public Function FetchGroupListForUserSecurity(ByVal username As String, ByRef id As List(Of Long)) As List(Of String) Implements IGroupeDAL.FetchGroupListForUserSecurity
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As New List(Of String)
            Dim reader As SqlDataReader = Nothing
            Try
                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = FETCH_GROUP_LIST_FOR_USER_SECURITY_SQL
                cmd.Connection = Session.Connection()
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "username", SqlDbType.NVarChar, username)

                reader = cmd.ExecuteReader()
                Do While (reader.Read())
                    returnValue.Add(EncodeString(reader.GetString(0)))
                    ' Added in the same loop pass as the name, so index i in both lists refers to
                    ' the same group as long as id started empty.
                    id.Add(reader.GetInt64(1))
                Loop

            Catch ex As Exception
                m_logger.Error("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
                Throw New DALException("impossible d'obtenir la liste des groupes pour l'usager " & username, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the usernames of the visible members of the group with this name; an unknown
        ''' group name gives an empty list. The query sets no order.
        ''' </summary>
        Public Function FetchUserListInGroupe(ByVal groupe As String) As List(Of String) Implements IGroupeDAL.FetchUserListInGroupe
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As New List(Of String)
            Dim reader As SqlDataReader = Nothing
            Try
                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = FETCH_USERLIST_IN_GROUP_SQL
                cmd.Connection = Session.Connection()
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "groupname", SqlDbType.NVarChar, groupe)

                reader = cmd.ExecuteReader()
                Do While (reader.Read())
                    returnValue.Add(EncodeString(reader.GetString(0)))
                Loop

            Catch ex As Exception
                m_logger.Error("impossible d'obtenir la liste des usagers pour le groupe " & groupe, ex)
                Throw New DALException("impossible d'obtenir la liste des usagers pour le groupe " & groupe, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Inserts grp, gives it the new identity and returns the same instance. The history step
        ''' runs first, so a failure there stops the method before any SQL is sent for the group
        ''' row.
        ''' </summary>
        Public Function Inserer(ByVal grp As Groupe, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) As Groupe Implements IGroupeDAL.Inserer
            Dim isLocalTransaction As Boolean
            Dim cmd As SqlCommand = Nothing
            If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            ' History runs when ConserverHistoriqueDetaille is missing, empty or exactly "TRUE".
            ' Comparing a String with Nothing in VB treats Nothing as an empty string, so both a
            ' missing key and an empty value pass the first test; any other value, such as FALSE,
            ' skips history.
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                Try
                    ' Receives the session, so its own work can run in the same transaction; the
                    ' two verification flags are passed through unchanged.
                    objProfileUserHistoUtils.CreationGroupeUsager(Me.Session(), grp, verificationSecuriteEtat, verificationSecuriteTache)
                Catch
                    ' The history exception is rethrown as it is, without logging or DALException
                    ' wrapping; a transaction opened by this method is rolled back first.
                    If isLocalTransaction Then
                        Session.RollbackTransaction()
                    End If
                    Throw
                End Try
            End If

            Try
                cmd = New SqlCommand
                cmd.CommandText = INSERER_SQL
                cmd.CommandType = CommandType.Text

                cmd.Connection = Session.Connection()
                Session.BindToTransaction(cmd)

                With grp
                    AddParamToCommand(cmd, "Nom", SqlDbType.NVarChar, .Nom)
                    AddParamToCommand(cmd, "Description", SqlDbType.NVarChar, .Description)
                    AddParamToCommand(cmd, "EstPermanent", SqlDbType.Char, GetCharFromBoolean(.EstPermanent))
                    ' Called before the audit parameters below, so Creele, CreePar, Modifiele and
                    ' ModifiePar read the properties after this call has run.
                    .ModifyDateCreeUserProperties()
                    AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                    AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    AddParamToCommand(cmd, "extractionarchiving", SqlDbType.Char, GetCharFromBoolean(.CanExtractionArchiving))
                    AddParamToCommand(cmd, "isexpdest", SqlDbType.Char, GetCharFromBoolean(.IsExpDest))
                    AddParamToCommand(cmd, "tasksgrantread", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantRead))
                    AddParamToCommand(cmd, "tasksgrantadd", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantAdd))
                    AddParamToCommand(cmd, "tasksgrantmodify", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantModify))
                    AddParamToCommand(cmd, "tasksgrantdelete", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantDelete))
                    AddParamToCommand(cmd, "stateactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateActiveGrant))
                    AddParamToCommand(cmd, "statesemiactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateSemiActiveGrant))
                    AddParamToCommand(cmd, "stateinactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateInactiveGrant))
                    ' A WhenChangedAD equal to Nothing, the type's default value, is written as
                    ' NULL; reading NULL back leaves the property unset, so the default survives
                    ' the round trip.
                    If .WhenChangedAD = Nothing Then
                        AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, .WhenChangedAD)
                    End If
                    ' Stored as the text of the integer value, e.g. 2 as "2", matching the CInt
                    ' conversion in GetGroupeFromReader.
                    AddParamToCommand(cmd, "usertype", SqlDbType.Char, CInt(.TypeOfUser).ToString())
                    AddParamToCommand(cmd, "sharedfoldername", SqlDbType.VarChar, .SharedFolderName)
                    ' 0 and -1 are both written as NULL; any other value, e.g. 5, is stored as it
                    ' is.
                    If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                        AddParamToCommand(cmd, "defaultconfidentiality", SqlDbType.BigInt, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "defaultconfidentiality", SqlDbType.BigInt, .DefaultConfidentiality)
                    End If
                    AddParamToCommand(cmd, "adminallrepository", SqlDbType.Char, GetCharFromBoolean(.AdminAllRepository))
                    AddParamToCommand(cmd, "connecttosygedsimplified", SqlDbType.Char, GetCharFromBoolean(.ConnectToAlroToSimplified))
                    AddParamToCommand(cmd, "syncwithazuread", SqlDbType.Char, GetCharFromBoolean(.SyncWithAzureAD))
                    AddParamToCommand(cmd, "azureadgroupid", SqlDbType.VarChar, .AzureADGroupID)
                    AddParamToCommand(cmd, "syncsecurityazuread", SqlDbType.Char, GetCharFromBoolean(.SyncSecurityAzureAD))
                End With

                ' Receives SCOPE_IDENTITY() from the SET at the end of INSERER_SQL, which is the
                ' identity created in this statement's scope.
                Dim paramId As New SqlParameter("@Id", SqlDbType.BigInt)
                paramId.Direction = ParameterDirection.Output
                cmd.Parameters.Add(paramId)

                cmd.ExecuteNonQuery()
                ' Committed before grp.Id is assigned, so with a local transaction the id is set
                ' only after the commit has succeeded.
                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If

                ' grp is changed in place, so the caller's own object carries the new Id as well
                ' as the returned value.
                grp.Id = CType(paramId.Value, Long)

            Catch ex As Exception
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("impossible d'inserer le groupe ", ex)
                Throw New DALException("impossible d'inserer le groupe ", ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return grp
        End Function

        ''' <summary>
        ''' Runs the REMOVE_USER_FROM_GROUP_SQL stored procedure under the same transaction rules as
        ''' AssignUserToGroup; how an absent membership is handled is up to the procedure.
        ''' </summary>
        Public Sub RemoveUserFromGroup(ByVal username As String, ByVal groupname As String) Implements IGroupeDAL.RemoveUserFromGroup
            Dim isLocalTransaction As Boolean
            Dim sqlCmd As SqlCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            Try
                sqlCmd = New SqlCommand
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandText = "REMOVE_USER_FROM_GROUP_SQL"

                sqlCmd.Connection = Session.Connection
                Session.BindToTransaction(sqlCmd)

                AddParamToCommand(sqlCmd, "username", SqlDbType.NVarChar, username)
                AddParamToCommand(sqlCmd, "groupname", SqlDbType.NVarChar, groupname)

                sqlCmd.ExecuteNonQuery()

                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("impossible d'enlever l'usager " & username & " du groupe " & groupname, ex)
                Throw New DALException("impossible d'enlever l'usager " & username & " du groupe " & groupname, ex)
            Finally
                If Not sqlCmd Is Nothing Then sqlCmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites every non-creation column of the row whose Id is grp.Id. History validation
        ''' runs first, under the same ConserverHistoriqueDetaille rule as Inserer; an Id with no
        ''' row updates nothing and raises no error.
        ''' </summary>
        Public Sub Update(ByVal grp As Groupe, ByVal objProfileUserHistoUtils As ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) Implements IGroupeDAL.Update
            Dim isLocalTransaction As Boolean
            Dim cmd As SqlCommand = Nothing
            If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                Try
                    ' The validation step receives the session so its work shares the transaction;
                    ' its exception is rethrown unwrapped after any local rollback.
                    objProfileUserHistoUtils.ValiderModificationsGroupeUsager(Me.Session(), grp, verificationSecuriteEtat, verificationSecuriteTache)
                Catch
                    If isLocalTransaction Then
                        Session.RollbackTransaction()
                    End If
                    Throw
                End Try
            End If

            Try
                cmd = New SqlCommand
                cmd.CommandText = UPDATE_SQL
                cmd.CommandType = CommandType.Text
                cmd.Connection = Session.Connection()
                Session.BindToTransaction(cmd)

                With grp
                    AddParamToCommand(cmd, "Nom", SqlDbType.NVarChar, .Nom)
                    AddParamToCommand(cmd, "Description", SqlDbType.NVarChar, .Description)
                    AddParamToCommand(cmd, "EstPermanent", SqlDbType.Char, GetCharFromBoolean(.EstPermanent))
                    ' Must come before the Modifiele and ModifiePar parameters, which read the
                    ' properties after this call; no creation audit fields are sent because
                    ' UPDATE_SQL does not set them.
                    .ModifyDateModifUserProperties()
                    AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    AddParamToCommand(cmd, "extractionarchiving", SqlDbType.Char, GetCharFromBoolean(.CanExtractionArchiving))
                    AddParamToCommand(cmd, "isexpdest", SqlDbType.Char, GetCharFromBoolean(.IsExpDest))
                    AddParamToCommand(cmd, "tasksgrantread", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantRead))
                    AddParamToCommand(cmd, "tasksgrantadd", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantAdd))
                    AddParamToCommand(cmd, "tasksgrantmodify", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantModify))
                    AddParamToCommand(cmd, "tasksgrantdelete", SqlDbType.Char, GetCharFromBoolean(.IsTasksGrantDelete))
                    AddParamToCommand(cmd, "stateactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateActiveGrant))
                    AddParamToCommand(cmd, "statesemiactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateSemiActiveGrant))
                    AddParamToCommand(cmd, "stateinactivegrant", SqlDbType.Char, GetCharFromBoolean(.IsStateInactiveGrant))
                    ' Same NULL mapping as Inserer for WhenChangedAD, and below for
                    ' DefaultConfidentiality 0 and -1; both methods must apply identical rules, or
                    ' an update would store a different value than an insert.
                    If .WhenChangedAD = Nothing Then
                        AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, .WhenChangedAD)
                    End If
                    AddParamToCommand(cmd, "usertype", SqlDbType.Char, CInt(.TypeOfUser).ToString())
                    AddParamToCommand(cmd, "sharedfoldername", SqlDbType.VarChar, .SharedFolderName)
                    If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                        AddParamToCommand(cmd, "defaultconfidentiality", SqlDbType.BigInt, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "defaultconfidentiality", SqlDbType.BigInt, .DefaultConfidentiality)
                    End If
                    AddParamToCommand(cmd, "adminallrepository", SqlDbType.Char, GetCharFromBoolean(.AdminAllRepository))
                    AddParamToCommand(cmd, "connecttosygedsimplified", SqlDbType.Char, GetCharFromBoolean(.ConnectToAlroToSimplified))
                    AddParamToCommand(cmd, "syncwithazuread", SqlDbType.Char, GetCharFromBoolean(.SyncWithAzureAD))
                    AddParamToCommand(cmd, "azureadgroupid", SqlDbType.VarChar, .AzureADGroupID)
                    AddParamToCommand(cmd, "syncsecurityazuread", SqlDbType.Char, GetCharFromBoolean(.SyncSecurityAzureAD))

                    ' The only parameter used in the WHERE clause; all the others feed the SET
                    ' list.
                    AddParamToCommand(cmd, "Id", SqlDbType.BigInt, .Id)
                End With

                cmd.ExecuteNonQuery()

                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Impossible de mettre à jour le groupe " & grp.Nom, ex)
                Throw New DALException("Impossible de mettre à jour le groupe " & grp.Nom, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Returns every group, unfiltered and in no set order; an empty table gives an empty
        ''' GroupeList.
        ''' </summary>
        Public Function FetchGroupList() As GroupeList Implements IGroupeDAL.FetchGroupList
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As New GroupeList
            Dim reader As SqlDataReader = Nothing
            Try
                cmd = CreateMssqlTextCommand(FETCH_SQL, Session.Connection())
                Session.BindToTransaction(cmd)

                reader = cmd.ExecuteReader()
                Do While (reader.Read())
                    returnValue.Add(GetGroupeFromReader(reader))
                Loop

            Catch ex As Exception
                m_logger.Error("impossible de lire la liste des groupes ", ex)
                Throw New DALException("impossible de lire la liste des groupes ", ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Searches by name or description with a case- and accent-insensitive prefix match. The
        ''' command is built before the Try, so an exception there, for instance when textSearch is
        ''' Nothing, escapes without logging or DALException wrapping.
        ''' </summary>
        Public Function FindGroupsBy(ByVal typeSearch As String, ByVal textSearch As String) As GroupeList Implements IGroupeDAL.FindGroupsBy
            Dim cmd As SqlCommand = Nothing
            Dim returnValue As New GroupeList
            Dim reader As SqlDataReader = Nothing
            Dim filtres As String = String.Empty

            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Session.Connection()
            Session.BindToTransaction(cmd)

            cmd.CommandText = FETCH_SQL

            ' A blank or whitespace-only textSearch adds no filter, and the method returns every
            ' group.
            If Not String.IsNullOrEmpty(textSearch.Trim()) Then
                If Not String.IsNullOrEmpty(filtres) Then
                    filtres &= " AND "
                End If
                ' typeSearch is compared in lower case; a value other than nom or description
                ' leaves filtres empty, so no WHERE is added and every group is returned, although
                ' the parameter is still added.
                If typeSearch.ToLower() = "nom" Then
                    ' The French_CI_AI collation ignores case and accents, so a search for "ete"
                    ' also matches "Été".
                    filtres &= "lower(NOM) like @textSearch COLLATE French_CI_AI"
                ElseIf typeSearch.ToLower() = "description" Then
                    filtres &= "lower(DESCRIPTION) like @textSearch COLLATE French_CI_AI"
                End If

                ' Appends a trailing wildcard unless one is already there: "dup" becomes "dup%"
                ' and matches values starting with dup, while "%dup%" is kept and matches
                ' anywhere. A % typed in the middle also acts as a wildcard. The check uses the
                ' untrimmed text, so "dup " becomes "dup %".
                If Not textSearch(textSearch.Length - 1) = "%" Then
                    textSearch = textSearch & "%"
                End If

                ' Lower-cased to line up with lower(NOM) and lower(DESCRIPTION) in the filter.
                AddParamToCommand(cmd, "textSearch", SqlDbType.VarChar, textSearch.ToLower)
            End If

            ' The WHERE clause is appended to FETCH_SQL only when a filter was built.
            If Not String.IsNullOrEmpty(filtres) Then
                cmd.CommandText &= " WHERE " & filtres
            End If

            Try
                reader = cmd.ExecuteReader()
                Do While (reader.Read())
                    returnValue.Add(GetGroupeFromReader(reader))
                Loop
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FindGroupsBy'", ex)
                ' Unlike the other methods, this DALException message also carries the inner
                ' exception's text.
                Throw New DALException("Erreur à l'exécution de la fonction 'FindGroupsBy'" & ex.Message, ex)
            Finally
                ' Only an open reader is closed and disposed here; the command is disposed
                ' afterwards in every path.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return returnValue
        End Function
#End Region

    End Class
End Namespace
