' Reads and writes roles, security profiles and the link tables that join them in an Oracle
' database, behind the IRoleProviderDAL contract. A user never holds a role directly. The chain is
' user, then PGDOC_USAGERPROFILESECURITE, then profile, then PGDOC_ROLEPROFILESECURITE, then role,
' and every role-per-user query walks all four joins. Each method builds its own OracleCommand on
' the session connection, binds it to the session transaction, and maps profile and role rows
' through the two private reader helpers at the end. The insert, update and delete methods open
' and commit a transaction only when the session has none. Most failures are logged and wrapped in
' DALException, while "not found" results escape as RecordInexistantException.
Option Explicit On
Option Strict On

Imports System.Data
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Ged.Oracle
Imports GALMEZA.Weldarex.AlroTo.Ged

''' <summary>
''' Oracle implementation of the role provider data access. All state except the shared logger comes
''' from the inherited Session, which supplies both the connection and the transaction that every
''' command joins.
''' </summary>
Public Class OracleRoleProviderDAL
    Inherits BaseDAL
    Implements IRoleProviderDAL

    ''' <summary>
    ''' Prefix for most wrapped errors. The method name fills {0} and the inner exception's message
    ''' is appended, so a GetRole failure reads "...execute the 'GetRole' command on the Oracle data
    ''' source: " followed by the driver's text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The seven columns are listed in the exact order that CreateProfileSecuriteFromDataReader
    ''' reads by ordinal (id at 0 through MODIFIEPAR at 6). The other profile SELECTs in this class
    ''' repeat the same list, so reordering one of them silently shifts values into the wrong
    ''' properties.
    ''' </summary>
    Private Const SQLFETCHPROFILESECURITE As String =
        "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE"

    ''' <summary>
    ''' Shared by every instance, so all DAL objects of this type log through one logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region "Constructeur(s)"

    ''' <summary>
    ''' Initializes a new instance of the OracleRoleProviderDAL class.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

#End Region

#Region "Propiete(s)"

    ''' <summary>
    ''' Retourne un objet OracleConnection de la session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' CType on an object reference throws InvalidCastException if the session holds a
            ' connection of any other provider type. Every method here reaches the database only
            ' through this property.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Shadows hides any base member of the same name. Callers going through this class or the
    ''' interface reach this version, not a BaseDAL one. Looks up a single role by exact name and
    ''' returns its id and name.
    ''' </summary>
    Public Shadows Function GetRole(ByVal roleName As String) As RoleData Implements IRoleProviderDAL.GetRole
        Dim lret As RoleData
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim sqlText As String =
                "SELECT id, roleName from PGDOC_Role WHERE roleName = :pRoleName"

        cmd = OracleCommon.CreateOracleTextCommand(sqlText, Me.DataSourceConnection)
        ' Binding happens before any parameter is added. Without it, the command would run outside
        ' a transaction the caller may have opened, and the driver rejects a command on a
        ' connection that has an active transaction it is not enlisted in.
        Session.BindToTransaction(cmd)

        OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)

        Try
            ' SingleRow lets the driver fetch at most one row. If the name were duplicated, only
            ' the first row the database returns would be mapped.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                lret = CreateRoleFromDataReader(reader)
            Else
                ' A missing role is reported as RecordInexistantException, not as an empty
                ' RoleData, so callers can tell "absent" from "failed".
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au roleName :" & roleName)
            End If

        Catch ex As RecordInexistantException
            ' VB checks Catch clauses in order. This one rethrows the not-found exception
            ' untouched, so the general clause below never wraps it in a DALException or logs it
            ' as an error.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRole'", ex)
            ' Every other failure (connection, SQL, cast) is logged and rethrown as DALException,
            ' with the original kept as InnerException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRole") & ex.Message, ex)
        Finally
            ' The IsClosed guard skips closing a reader that is already closed. A Nothing reader
            ' occurs when ExecuteReader itself threw.
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' Reached only when a row was read. Every other path throws, so lret is never returned
        ' unassigned.
        Return lret
    End Function

    ''' <summary>
    ''' Grants a profile to a user alone. Passing 0 as the group makes AddProfileSecuriteTo store
    ''' NULL in idgroup.
    ''' </summary>
    Private Sub AddProfileSecuriteToUser(usagerID As Long, IdProfileSecurite As Long) Implements IRoleProviderDAL.AddProfileSecuriteToUser
        AddProfileSecuriteTo(usagerID, IdProfileSecurite, 0)
    End Sub

    ''' <summary>
    ''' Inserts one row linking a security profile to a user, a group, or both. A value of 0 in
    ''' either id means "none" and is written as NULL, so (15, 3, 0) stores IdUsager 15,
    ''' IdProfileSecurite 3 and idgroup NULL.
    ''' </summary>
    Private Sub AddProfileSecuriteTo(usagerID As Long, IdProfileSecurite As Long, idGroup As Long) Implements IRoleProviderDAL.AddProfileSecuriteTo

        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        ' Owns a transaction only when the session has none. If the caller already began one, this
        ' method neither commits nor rolls back, and the insert becomes part of the caller's unit
        ' of work. BeginTransaction sits outside the Try, so a failure there propagates raw and no
        ' rollback is attempted.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)

            ' Name binding ties each value to its :placeholder regardless of the order the
            ' parameters are added.
            cmd.BindByName = True
            cmd.CommandText = "INSERT INTO PGDOC_UsagerProfileSecurite (IdUsager, IdProfileSecurite, idgroup) VALUES (:pIdUsager, :pIdProfileSecurite, :idgroup)"

            ' Zero becomes DBNull rather than 0 so that no row points at a nonexistent user 0. The
            ' user queries join on IDUSAGER, and a NULL never matches that join, so group-only
            ' rows stay out of them.
            If usagerID = 0 Then
                OracleCommon.AddParamToCommand(cmd, "pIdUsager", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "pIdUsager", OracleDbType.Int64, usagerID)
            End If
            OracleCommon.AddParamToCommand(cmd, "pIdProfileSecurite", OracleDbType.Int64, IdProfileSecurite)
            If idGroup = 0 Then
                OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, idGroup)
            End If

            cmd.ExecuteNonQuery()

            ' The commit runs only after ExecuteNonQuery succeeded, so a failed insert never
            ' reaches it.
            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rolls back only the transaction this call started. A caller-owned transaction is
            ' left for the caller to roll back when it sees the DALException.
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddProfileSecuriteToUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddProfileSecuriteToUser") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Links a role to a security profile by inserting one row in PGDOC_ROLEPROFILESECURITE.
    ''' Duplicates are not checked here, so calling it twice for the same pair leaves whatever the
    ''' table's constraints allow.
    ''' </summary>
    Public Sub AddRolesToProfileSecurite(roleID As Long, profileSecuriteID As Long) Implements IRoleProviderDAL.AddRolesToProfileSecurite
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)

            cmd.BindByName = True
            ' ID is sent as an explicit NULL, so this method supplies no key for the link row.
            cmd.CommandText = "INSERT INTO PGDOC_RoleProfileSecurite (ID, IdRole, IdProfileSecurite) VALUES (NULL, :pIdRole, :pIdProfileSecurite)"

            OracleCommon.AddParamToCommand(cmd, "pIdRole", OracleDbType.Int64, roleID)
            OracleCommon.AddParamToCommand(cmd, "pIdProfileSecurite", OracleDbType.Int64, profileSecuriteID)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddRolesToProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddRolesToProfileSecurite") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns every profile linked directly to the named user, matched exactly on USERNAME. An
    ''' unknown user gives an empty list, not an exception.
    ''' </summary>
    Public Function GetProfileSecuriteForUser(ByVal userName As String) As ProfileSecuriteList Implements IRoleProviderDAL.GetProfileSecuriteForUser
        Dim lret As New ProfileSecuriteList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        ' BindByName is not set here. That makes no difference because the query has a single
        ' placeholder.
        Session.BindToTransaction(cmd)

        ' Only rows whose IDUSAGER matches the user are reached. Profiles granted through a group
        ' row, where IdUsager is NULL, are not returned by this query.
        cmd.CommandText = "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER WHERE (PGDOC_USAGER.USERNAME = :pUserName)"
        OracleCommon.AddParamToCommand(cmd, "pUserName", OracleDbType.Varchar2, userName)

        Try
            reader = cmd.ExecuteReader()

            ' Each row becomes a ProfileSecurite through the shared mapper. Zero rows leave lret
            ' as the empty list created above.
            While reader.Read
                lret.Add(CreateProfileSecuriteFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecuriteForUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecuriteForUser") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return lret
    End Function

    ''' <summary>
    ''' Returns the profiles linked to one group through PGDOC_USAGERPROFILESECURITE.IDGROUP. No
    ''' user table is joined, so any row carrying this group id counts, whatever its IdUsager.
    ''' </summary>
    Public Function GetProfileSecuriteForGroup(idGroup As Long) As ProfileSecuriteList Implements IRoleProviderDAL.GetProfileSecuriteForGroup
        Dim lret As New ProfileSecuriteList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID WHERE IDGROUP = :idgroup"
        ' With idGroup 0, the comparison IDGROUP = 0 does not match the NULL that
        ' AddProfileSecuriteTo stores for "no group", so the list comes back empty.
        OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, idGroup)

        Try
            reader = cmd.ExecuteReader()

            While reader.Read
                lret.Add(CreateProfileSecuriteFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecuriteForUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecuriteForUser") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return lret
    End Function

    ''' <summary>
    ''' Lists the names of the roles attached to one profile, passing each one through EncodeString
    ''' before returning it.
    ''' </summary>
    Public Function GetRolesForProfileSecurite(IdProfileSecurite As Long) As String() Implements IRoleProviderDAL.GetRolesForProfileSecurite
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim roles As New List(Of String)

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.BindByName = True
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        ' The join to PGDOC_PROFILESECURITE only confirms that the profile row exists. A link row
        ' whose profile was deleted yields nothing.
        cmd.CommandText = "SELECT PGDOC_ROLE.ROLENAME FROM PGDOC_ROLE INNER JOIN PGDOC_ROLEPROFILESECURITE " &
                          "ON PGDOC_ROLE.ID = PGDOC_ROLEPROFILESECURITE.IDROLE INNER JOIN PGDOC_PROFILESECURITE ON " &
                          "PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID WHERE (PGDOC_PROFILESECURITE.ID = :pIdProfileSecurite)"
        OracleCommon.AddParamToCommand(cmd, "pIdProfileSecurite", OracleDbType.Int64, IdProfileSecurite)

        Try
            rdr = cmd.ExecuteReader()

            While rdr.Read()
                roles.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForProfileSecurite") & ex.Message, ex)
        Finally
            If Not (rdr Is Nothing) AndAlso Not rdr.IsClosed Then
                rdr.Close()
                rdr.Dispose()
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        ' Both branches give a non-Nothing array, so callers can loop over the result without a
        ' null check.
        If roles.Count > 0 Then
            Return roles.ToArray()
        End If

        Return New String() {}
    End Function

    ''' <summary>
    ''' Removes every profile link held by one user, in one statement, under the same own-or-join
    ''' transaction rule as the inserts.
    ''' </summary>
    Private Sub DeleteAllProfileSecuriteFromUser(usagerID As Long) Implements IRoleProviderDAL.DeleteAllProfileSecuriteFromUser
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = OracleCommon.CreateOracleTextCommand("DELETE PGDOC_USAGERPROFILESECURITE WHERE  PGDOC_USAGERPROFILESECURITE.IDUSAGER = :pIdUsager", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' The id is bound as a number even when it is 0. The statement then compares IDUSAGER
            ' = 0, which never matches rows stored with a NULL user, so group-only rows survive.
            OracleCommon.AddParamToCommand(cmd, "pIdUsager", OracleDbType.Int64, usagerID)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            ' The log text and the wrapped message name 'RemoveUserFromRole', so errors from this
            ' method appear under that label.
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveUserFromRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RemoveUserFromRole") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes all profile links for a group. Rows that carry both this group and a user id are
    ''' deleted too, because only IDGROUP is tested.
    ''' </summary>
    Private Sub DeleteAllProfileSecurityFromGroup(idGroup As Long) Implements IRoleProviderDAL.DeleteAllProfileSecurityFromGroup
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = OracleCommon.CreateOracleTextCommand("DELETE PGDOC_USAGERPROFILESECURITE WHERE PGDOC_USAGERPROFILESECURITE.IDGROUP = :idgroup", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, idGroup)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllProfileSecurityFromGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllProfileSecurityFromGroup") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Detaches one role from one profile. Both ids must match for a row to be removed, and zero
    ''' matching rows is not an error.
    ''' </summary>
    Public Sub RemoveRoleFromProfileSecurite(roleID As Long, profileSecuriteID As Long) Implements IRoleProviderDAL.RemoveRoleFromProfileSecurite
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.BindByName = True
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)

            ' The placeholder named pIdRoleProfileSecurite receives the profile id, not a link-row
            ' id. Name binding pairs it with profileSecuriteID below.
            cmd.CommandText = "DELETE PGDOC_ROLEPROFILESECURITE WHERE  (PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE = :pIdRoleProfileSecurite AND PGDOC_ROLEPROFILESECURITE.IDROLE = :pIdRole)"

            OracleCommon.AddParamToCommand(cmd, "pIdRoleProfileSecurite", OracleDbType.Int64, profileSecuriteID)
            OracleCommon.AddParamToCommand(cmd, "pIdRole", OracleDbType.Int64, roleID)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            ' This method also reports itself as 'RemoveUserFromRole' in logs and wrapped
            ' messages.
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveUserFromRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RemoveUserFromRole") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Detaches a role from every profile that holds it. This is useful before removing the role
    ''' itself, since DeleteRole only touches PGDOC_Role.
    ''' </summary>
    Public Sub RemoveRolesFromAllProfileSecurite(roleID As Long) Implements IRoleProviderDAL.RemoveRolesFromAllProfileSecurite
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.BindByName = True
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)

            cmd.CommandText = "DELETE PGDOC_ROLEPROFILESECURITE WHERE PGDOC_ROLEPROFILESECURITE.IDROLE = :pIdRole"

            OracleCommon.AddParamToCommand(cmd, "pIdRole", OracleDbType.Int64, roleID)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveRolesFromAllProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RemoveRolesFromAllProfileSecurite") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new profile and returns the same object with ID filled from the database. It
    ''' begins no transaction of its own: the insert runs inside whatever transaction
    ''' BindToTransaction attaches, or without one if the session has none.
    ''' </summary>
    Public Function CreateProfileSecurite(newProfile As ProfileSecurite) As ProfileSecurite Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.CreateProfileSecurite
        Dim cmd As OracleCommand = Nothing
        ' An anonymous PL/SQL block is used so that RETURNING can hand back the generated Id.
        ' Inside it, ":profileid" is a host bind variable, filled through the output parameter
        ' added below.
        Dim sqlText As String = " DECLARE profileid NUMBER(16); BEGIN " & " insert into PGDOC_PROFILESECURITE " &
                                "(titre, description, creele, creepar, modifiele, modifiepar) " & " values " &
                                "(:pTitre, :pDescription, :Creele, :CreePar, :Modifiele, :ModifiePar)" &
                                " returning Id into :profileid;" & " END; "

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.BindByName = True
            cmd.CommandText = sqlText
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)

            With newProfile
                ' Titre and Description are sent as they stand. A Nothing value is passed on to
                ' the helper as is.
                OracleCommon.AddParamToCommand(cmd, "pTitre", OracleDbType.Varchar2, .Titre)
                OracleCommon.AddParamToCommand(cmd, "pDescription", OracleDbType.Varchar2, .Description)
                ' Must run before the four audit parameters are read. It sets the creation and
                ' modification stamps on the object, and calling it after the AddParamToCommand
                ' lines would send the previous values.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.Date, .CreerLe)
                OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
            End With

            ' Output parameter that receives the new Id. Its name must equal the :profileid
            ' placeholder, since BindByName is on. The value assigned before execution is replaced
            ' once the block runs.
            Dim p As New OracleParameter
            With p
                .OracleDbType = OracleDbType.Int64
                .Value = 34
                .ParameterName = "profileid"
                .Direction = ParameterDirection.Output
            End With
            cmd.Parameters.Add(p)

            cmd.ExecuteNonQuery()
            ' The driver's output value is turned to text and parsed. If the insert produced no
            ' Id, the parse throws and the catch below wraps it.
            newProfile.ID = Long.Parse(p.Value.ToString())

        Catch ex As Exception
            m_logger.Error("impossible de creer le profile de sécurité ", ex)
            ' Unlike the other methods, the wrapped message here is only the inner message,
            ' without the ERRORMESSAGE prefix.
            Throw New DALException(ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' The same instance the caller passed in, now carrying its ID and audit fields.
        Return newProfile
    End Function

    ''' <summary>
    ''' Overwrites title, description and the modification stamp of the profile whose ID matches.
    ''' The creation fields are left untouched, and an ID matching no row updates nothing without
    ''' raising an error.
    ''' </summary>
    Public Sub UpdateProfileSecurite(profile As ProfileSecurite) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.UpdateProfileSecurite
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.DataSourceConnection

            Session.BindToTransaction(cmd)
            cmd.BindByName = True
            cmd.CommandText =
                "UPDATE PGDOC_PROFILESECURITE SET titre=:pTitre, description=:pDescription, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar WHERE id = :pID"

            With profile
                OracleCommon.AddParamToCommand(cmd, "pTitre", OracleDbType.Varchar2, .Titre)
                OracleCommon.AddParamToCommand(cmd, "pDescription", OracleDbType.Varchar2, .Description)
                ' Refreshes ModifieLe and ModifiePar on the object before they are bound, so the
                ' caller's instance and the row agree after the call.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(cmd, "pID", OracleDbType.Int64, .ID)
            End With

            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateProfileSecurite") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one profile row by id and returns True whenever no exception occurs, including when
    ''' no row matched. It does not consult CanDeleteProfilSecurity or remove link rows itself, so
    ''' callers wanting that check must run it first.
    ''' </summary>
    Public Function DeleteProfileSecurite(profileID As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.DeleteProfileSecurite
        Dim cmd As OracleCommand = Nothing

        Dim mustCommitTrans As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            cmd = OracleCommon.CreateOracleTextCommand("DELETE PGDOC_ProfileSecurite WHERE Id = :pId", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' The parameter name differs in case from the :pId placeholder. The statement has a
            ' single placeholder, so the value still reaches it.
            OracleCommon.AddParamToCommand(cmd, "pID", OracleDbType.Int64, profileID)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfileSecurite") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Chercher toutes tous les profils de securite
    ''' </summary>
    ''' <returns>liste des profils de securite </returns>
    Public Function GetAllProfileSecurite() As ProfileSecuriteList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.GetAllProfileSecurite
        ' Reads every profile in the table, in the order the database returns them, since the SQL
        ' has no ORDER BY. An empty table gives an empty list.
        Dim lret As New ProfileSecuriteList
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHPROFILESECURITE, Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        Try
            reader = cmd.ExecuteReader()

            While reader.Read
                lret.Add(CreateProfileSecuriteFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllProfileSecurite") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return lret
    End Function

    ''' <summary>
    ''' retourne Un Profile Securite donne son ID
    ''' </summary>
    Public Function GetProfileSecurite(ByVal profileID As Long) As ProfileSecurite Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.GetProfileSecurite
        ' Fetches one profile by primary key, or throws RecordInexistantException when the id is
        ' unknown, letting that exception pass through unwrapped as in GetRole.
        Dim lret As ProfileSecurite
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = OracleCommon.CreateOracleTextCommand("SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE WHERE id = :pId", Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        OracleCommon.AddParamToCommand(cmd, "pId", OracleDbType.Int64, profileID)

        Try
            ' SingleRow is enough because id identifies at most one row.
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                lret = CreateProfileSecuriteFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de sécurité ID #" & profileID)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecurite") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return lret
    End Function

    ''' <summary>
    ''' retourne Un profile securite donne son titre
    ''' </summary>
    Public Function GetProfileSecurite(ByVal titre As String) As ProfileSecurite Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.GetProfileSecurite
        ' Same lookup keyed on the exact title. If titles repeat, only the first row the database
        ' yields is mapped, and with no ORDER BY that choice is not fixed.
        Dim lret As ProfileSecurite
        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = OracleCommon.CreateOracleTextCommand("SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE WHERE Titre = :Titre", Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        OracleCommon.AddParamToCommand(cmd, "Titre", OracleDbType.Varchar2, titre)

        Try
            reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If reader.Read Then
                lret = CreateProfileSecuriteFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de sécurité Titre : " & titre)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecurite") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed() Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return lret
    End Function

    ''' <summary>
    ''' Adds a role with only its name. Other columns, such as CSPOPT used by the CSP filters, are
    ''' left to the table defaults, so a new role may not show up in GetRolesCSP.
    ''' </summary>
    Public Shadows Sub CreateRole(ByVal roleName As String) Implements IRoleProviderDAL.CreateRole
        Dim cmd As OracleCommand = Nothing
        Dim sqlText As String =
                "INSERT INTO PGDOC_Role (RoleName) VALUES (:pRoleName)"
        Dim mustCommitTrans As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            ' The command is created inside the Try, so a failure while building it still triggers
            ' the rollback of an owned transaction.
            cmd = OracleCommon.CreateOracleTextCommand(sqlText, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'CreateRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CreateRole") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes roles by exact name and reports True whenever the statement ran, even if the name
    ''' did not exist. Links in PGDOC_ROLEPROFILESECURITE are not touched here, and
    ''' RemoveRolesFromAllProfileSecurite clears them by role id.
    ''' </summary>
    Public Shadows Function DeleteRole(ByVal roleName As String) As Boolean Implements IRoleProviderDAL.DeleteRole
        Dim cmd As OracleCommand = Nothing
        Dim sqlText As String
        Dim mustCommitTrans As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCommitTrans = True
            Session.BeginTransaction()
        End If

        Try
            sqlText = "DELETE PGDOC_Role WHERE RoleName = :pRoleName"
            cmd = OracleCommon.CreateOracleTextCommand(sqlText, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)
            cmd.ExecuteNonQuery()

            If mustCommitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCommitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRole") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Lists the users holding a role whose username matches a LIKE pattern, with each name run
    ''' through EncodeString.
    ''' </summary>
    Public Shadows Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String() Implements IRoleProviderDAL.FindUsersInRole
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim lret As New List(Of String)

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.BindByName = True
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        ' DISTINCT collapses repeats. A user reaching the role through two different profiles
        ' would otherwise be listed twice.
        cmd.CommandText =
            "SELECT DISTINCT PGDOC_USAGER.USERNAME " & "FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE " &
            "ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER " &
            "INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID " &
            "INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = " &
            "PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE " &
            "INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID " &
            "WHERE (PGDOC_ROLE.ROLENAME = :pRoleName AND PGDOC_USAGER.USERNAME like :pUserName)"
        OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)
        ' The pattern is bound unchanged, so the caller supplies any wildcards. "jo%" finds names
        ' starting with "jo", while "jo" with no % behaves like an exact match.
        OracleCommon.AddParamToCommand(cmd, "pUserName", OracleDbType.Varchar2, usernameToMatch)

        Try
            rdr = cmd.ExecuteReader()
            While rdr.Read()
                lret.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersInRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersInRole") & ex.Message, ex)
        Finally
            If Not (rdr Is Nothing) AndAlso Not rdr.IsClosed Then
                rdr.Close()
                rdr.Dispose()
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        If (lret.Count > 0) Then
            Return lret.ToArray()
        End If

        Return New String() {}
    End Function

    ''' <summary>
    ''' Returns every role name, or only the CSP-flagged ones when onlyOptCSP is True.
    ''' </summary>
    Public Shadows Function GetAllRoles(onlyOptCSP As Boolean) As String() Implements IRoleProviderDAL.GetAllRoles
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim lret As New List(Of String)

        cmd = OracleCommon.CreateOracleTextCommand("SELECT RoleName FROM PGDOC_Role", Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        ' Appending after BindToTransaction is harmless, since the text is only read at execution.
        ' With True the final SQL is "SELECT RoleName FROM PGDOC_Role WHERE PGDOC_ROLE.CSPOPT =
        ' '1'", where the qualifier still resolves because unquoted Oracle names ignore case.
        If onlyOptCSP Then
            cmd.CommandText &= " WHERE PGDOC_ROLE.CSPOPT = '1'"
        End If

        Try
            rdr = cmd.ExecuteReader()
            While rdr.Read()
                lret.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllRoles'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllRoles") & ex.Message, ex)
        Finally
            If Not rdr Is Nothing AndAlso Not rdr.IsClosed() Then
                rdr.Close()
                rdr.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        If (lret.Count > 0) Then
            Return lret.ToArray()
        End If

        Return New String() {}
    End Function

    ''' <summary>
    ''' Collects the distinct role names a user holds through any of the profiles linked to that
    ''' user, optionally limited to CSP-flagged roles.
    ''' </summary>
    Public Shadows Function GetRolesForUser(ByVal username As String, onlyOptCSP As Boolean) As String() Implements IRoleProviderDAL.GetRolesForUser
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim lret As New List(Of String)

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.BindByName = True
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        cmd.CommandText =
            "SELECT DISTINCT PGDOC_ROLE.ROLENAME " & "FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON " &
            "PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER " &
            "INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = " &
            "PGDOC_PROFILESECURITE.ID " &
            "INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE " &
            "INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID " &
            "WHERE (PGDOC_USAGER.USERNAME = :pUserName)"

        ' The extra condition lands after the closing parenthesis of the WHERE, giving "WHERE
        ' (USERNAME = :pUserName) AND PGDOC_ROLE.CSPOPT = '1'", so both filters apply.
        If onlyOptCSP Then
            cmd.CommandText &= " AND PGDOC_ROLE.CSPOPT = '1'"
        End If

        OracleCommon.AddParamToCommand(cmd, "pUserName", OracleDbType.Varchar2, username)

        Try
            rdr = cmd.ExecuteReader()
            While rdr.Read()
                lret.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForUser") & ex.Message, ex)
        Finally
            If Not (rdr Is Nothing) AndAlso Not (rdr.IsClosed) Then
                rdr.Close()
                rdr.Dispose()
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        If lret.Count > 0 Then
            Return lret.ToArray()
        End If

        Return New String() {}
    End Function

    ''' <summary>
    ''' Returns the distinct usernames reaching a role by exact name through any profile. Group-only
    ''' links carry no user and add nothing.
    ''' </summary>
    Public Shadows Function GetUsersInRole(ByVal roleName As String) As String() Implements IRoleProviderDAL.GetUsersInRole
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim lret As New List(Of String)

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.BindByName = True
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT DISTINCT PGDOC_USAGER.USERNAME " &
                          "FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER " &
                          "INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID " &
                          "INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE " &
                          "INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID " &
                          "WHERE (PGDOC_ROLE.ROLENAME = :pRoleName)"
        OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)

        Try
            rdr = cmd.ExecuteReader()
            While rdr.Read()
                lret.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUsersInRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUsersInRole") & ex.Message, ex)
        Finally
            If Not (rdr Is Nothing) AndAlso Not rdr.IsClosed Then
                rdr.Close()
                rdr.Dispose()
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        If lret.Count > 0 Then
            Return lret.ToArray()
        End If

        Return New String() {}
    End Function

    ''' <summary>
    ''' Tests one user against one role through the full profile chain, using the count query below.
    ''' </summary>
    Public Shadows Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean Implements IRoleProviderDAL.IsUserInRole
        Dim cmd As OracleCommand = Nothing
        Dim ret As Boolean = False

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.BindByName = True
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        ' Counts join rows, so a user who gets the role through two profiles gives a count of
        ' 2. Any count above 0 means True. The username is compared exactly, with no wildcards.
        cmd.CommandText = "SELECT Count(*) FROM PGDOC_USAGER " & "INNER JOIN PGDOC_USAGERPROFILESECURITE ON " &
                          "PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER " &
                          "INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = " &
                          "PGDOC_PROFILESECURITE.ID " &
                          "INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE " &
                          "INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID " &
                          "WHERE (PGDOC_ROLE.ROLENAME = :pRoleName " & "AND PGDOC_USAGER.USERNAME = :pUserName)"

        OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)
        OracleCommon.AddParamToCommand(cmd, "pUserName", OracleDbType.Varchar2, username)

        Try
            ' The COUNT(*) comes back from the driver as a boxed number, and CType converts it for
            ' the comparison. No matching row gives 0 and so False.
            If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                ret = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsUserInRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsUserInRole") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' True when at least one PGDOC_Role row carries this exact name. The comparison is
    ''' case-sensitive, as Oracle string equality is by default.
    ''' </summary>
    Public Shadows Function RoleExists(ByVal roleName As String) As Boolean Implements IRoleProviderDAL.RoleExists
        Dim cmd As OracleCommand = Nothing
        Dim ret As Boolean = False

        Try
            cmd = OracleCommon.CreateOracleTextCommand("SELECT Count(*) FROM PGDOC_Role WHERE RoleName = :pRoleName", Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "pRoleName", OracleDbType.Varchar2, roleName)

            If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                ret = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RoleExists'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RoleExists") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Answers whether a profile is still unlinked from every user and group. Any row in
    ''' PGDOC_USAGERPROFILESECURITE for the id makes it False, while role links in
    ''' PGDOC_ROLEPROFILESECURITE are not counted.
    ''' </summary>
    Private Function CanDeleteProfilSecurity(ByVal profileID As Long) As Boolean _
        Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRoleProviderDAL.CanDeleteProfilSecurity
        Dim ret = True
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(
                "select count(*) as nbr from PGDOC_USAGERPROFILESECURITE where IDPROFILESECURITE = :profileID",
                Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "profileID", OracleDbType.Int64, profileID)

            ' A count of 0 leaves ret at True. One or more links, whether through a user or a
            ' group, switch it to False.
            If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                ret = False
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteProfilSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteProfilSecurity") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the roles whose CSPOPT equals the numeric value of the given module, and throws
    ''' RecordInexistantException when none match instead of returning an empty list.
    ''' </summary>
    Public Function GetRoleByModule(ByVal applModule As Enums.ApplModule) As SortableBindingList(Of RoleData) _
        Implements IRoleProviderDAL.GetRoleByModule
        Dim lret As New SortableBindingList(Of RoleData)

        Dim cmd As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        cmd = OracleCommon.CreateOracleTextCommand("SELECT id, roleName from PGDOC_Role WHERE CSPOPT = :pApplModule", Me.DataSourceConnection)
        Session.BindToTransaction(cmd)

        ' CSPOPT is compared as text, so the enum is turned into its integer, then into a string.
        ' A member whose value is 1 becomes "1", the same flag that GetRolesCSP filters on.
        OracleCommon.AddParamToCommand(cmd, "pApplModule", OracleDbType.Varchar2, System.Convert.ToInt64(applModule).ToString())

        Try
            reader = cmd.ExecuteReader()

            While reader.Read
                lret.Add(CreateRoleFromDataReader(reader))
            End While

            If lret.Count = 0 Then
                ' The not-found exception is thrown inside the Try, so the clause below rethrows
                ' it as is and the general clause never wraps it.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au applModule :" & applModule)
            End If
        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesByModule'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesByModule") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return lret
    End Function

    ''' <summary>
    ''' Returns the names of CSP-flagged roles as a List rather than an array, empty when none
    ''' match.
    ''' </summary>
    Public Function GetRolesCSP() As List(Of String) Implements IRoleProviderDAL.GetRolesCSP
        Dim cmd As OracleCommand = Nothing
        Dim rdr As OracleDataReader = Nothing
        Dim roles As New List(Of String)

        cmd = New OracleCommand()
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT ROLENAME FROM PGDOC_ROLE WHERE CSPOPT = '1'"

        Try
            rdr = cmd.ExecuteReader()

            While rdr.Read()
                roles.Add(EncodeString(rdr.GetString(0)))
            End While
        Catch ex As Exception
            ' Failures here are logged and wrapped under the name 'GetRolesForProfileSecurite'.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForProfileSecurite'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForProfileSecurite") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
            If Not rdr Is Nothing AndAlso Not rdr.IsClosed Then
                rdr.Close()
            End If
        End Try

        ' Both branches return an empty or filled List, never Nothing.
        If roles.Count > 0 Then
            Return roles
        End If

        Return New List(Of String)
    End Function

#Region "Fonctions privées"

    ''' <summary>
    ''' Maps the current reader row to a ProfileSecurite by column position, so it needs the
    ''' seven-column order of SQLFETCHPROFILESECURITE. It reads only the row the caller has already
    ''' advanced to with Read.
    ''' </summary>
    Private Function CreateProfileSecuriteFromDataReader(ByRef objReader As OracleDataReader) As ProfileSecurite
        Dim newProfile As New ProfileSecurite()
        With objReader
            ' The id is read with no DBNull check. A NULL id would make GetInt64 throw, which the
            ' calling methods wrap as DALException.
            newProfile.ID = .GetInt64(0)

            ' Each nullable column is assigned only when present. A NULL leaves the property at
            ' the value the new ProfileSecurite starts with, and text columns pass through
            ' EncodeString while dates are copied as read.
            If Not .IsDBNull(1) Then
                newProfile.Titre = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                newProfile.Description = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                newProfile.CreerLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                newProfile.CreerPar = EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                newProfile.ModifieLe = .GetDateTime(5)
            End If
            If Not .IsDBNull(6) Then
                newProfile.ModifiePar = EncodeString(.GetString(6))
            End If
        End With

        Return newProfile
    End Function

    ''' <summary>
    ''' Maps a row whose column 0 is the numeric id and column 1 the role name. This is the shape
    ''' produced by both GetRole and GetRoleByModule.
    ''' </summary>
    Private Function CreateRoleFromDataReader(ByRef objReader As OracleDataReader) As RoleData
        Dim lret As New RoleData

        With objReader
            lret.ID = .GetInt64(0)

            ' A NULL role name leaves RoleName unset rather than failing, while a NULL id at
            ' column 0 would throw.
            If Not .IsDBNull(1) Then
                lret.RoleName = EncodeString(.GetString(1))
            End If
        End With

        Return lret
    End Function

#End Region

End Class
