' Reads and writes the role-based security tables of a SQL Server database: roles (PGDOC_Role),
' security profiles (PGDOC_PROFILESECURITE), the links from roles to profiles
' (PGDOC_ROLEPROFILESECURITE), and the links from users or groups to profiles
' (PGDOC_USAGERPROFILESECURITE). Every command runs on the inherited session's connection and is
' passed to Session.BindToTransaction. Most write methods start a transaction of their own when
' none is open, and commit or roll back only that one, so a caller can group several writes in a
' transaction it controls. A user's roles are never stored directly; they are derived by joining
' user, user-profile link, profile, role-profile link and role. Rows read back become objects
' through two private mappers that depend on the column order of each SELECT list.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Implements IRoleProviderDAL for SQL Server. It keeps no per-instance data, only constants and a
''' shared logger, so each call depends entirely on the Session inherited from BaseDAL for its
''' connection and transaction.
''' </summary>
Public Class MssqlRoleProviderDAL
  Inherits BaseDAL
  Implements IRoleProviderDAL

#Region "Member fields"

  ''' <summary>
  ''' Prefix for DALException messages: {0} receives the method name and the inner exception message
  ''' is appended. For example, "GetRole" with an inner message "Timeout expired" yields "...execute
  ''' the 'GetRole' command on the Mssql data source: Timeout expired".
  ''' </summary>
  Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

  ''' <summary>
  ''' The seven columns are listed in the exact order that CreateProfileSecuriteFromDataReader reads
  ''' by index (id, titre, description, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR). If this list is
  ''' reordered, the mapper assigns values to the wrong properties. GetAllProfileSecurite uses it
  ''' with no WHERE clause.
  ''' </summary>
  Private Const SQLFETCHPROFILESECURITE As String = "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE"

  ''' <summary>
  ''' Shared by all instances; every catch block logs through it before rethrowing, except that
  ''' DeleteRole logs and then returns False.
  ''' </summary>
  Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Ctor"

#End Region

#Region "Private/Internal properties"

  ''' <summary>
  ''' Every command in this class is built on this connection, so all of them share the session's
  ''' connection and can join its transaction.
  ''' </summary>
  Private ReadOnly Property DataSourceConnection As SqlConnection
    Get
      ' CType throws InvalidCastException if the session's connection is not a SqlConnection. In
      ' the read methods this property is read before the Try block, so such an error is neither
      ' logged nor wrapped in a DALException.
      Return CType(Me.Session.Connection, SqlConnection)
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Looks up one role by exact name and returns its id and name. A missing role raises
  ''' RecordInexistantException instead of returning Nothing.
  ''' </summary>
  Public Function GetRole(ByVal roleName As String) As RoleData Implements IRoleProviderDAL.GetRole
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objRole As RoleData

    ' The command is created and bound before the Try block, so failures here escape without being
    ' logged. Only the execution and the read are wrapped.
    objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT id, roleName from PGDOC_Role WHERE roleName = @pRoleName", DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)
    MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.NVarChar, roleName)
    Try
      'Execute SQL statement in Reader
      objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

      ' Only the first row is read. With SingleRow, any further rows with the same roleName are
      ' ignored.
      If objReader.Read() Then
        objRole = CreateRoleFromDataReader(objReader)
      Else
        ' This is thrown inside the Try block on purpose: the dedicated Catch below lets it pass
        ' through unchanged, so callers can tell "not found" apart from a database error.
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au roleName :" & roleName)
      End If

    Catch ex As RecordInexistantException
      ' The rethrow keeps the original exception type and stack, and it skips the logging and
      ' DALException wrapping done for other errors.
      Throw

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetRole'", exp)
      ' Any other failure, such as a connection or SQL error, is logged and wrapped. The original
      ' exception is kept as the inner exception.
      Throw New DALException(String.Format(ERRORMESSAGE, "GetRole") & exp.Message, exp)

    Finally
      ' Cleanup runs on success and on every exception path. The reader is closed only if it was
      ' opened and is still open.
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    ' objRole is always assigned here, because the only branch that does not assign it throws.
    Return objRole

  End Function

  ''' <summary>
  ''' Links a profile directly to a user. Passing 0 as the group makes AddProfileSecuriteTo store
  ''' NULL in idgroup.
  ''' </summary>
  Private Sub AddProfileSecuriteToUser(usagerID As Long, IdProfileSecurite As Long) Implements IRoleProviderDAL.AddProfileSecuriteToUser
    AddProfileSecuriteTo(usagerID, IdProfileSecurite, 0)
  End Sub

  ''' <summary>
  ''' Inserts one row into PGDOC_USAGERPROFILESECURITE. A zero user id or zero group id is stored as
  ''' NULL, so 0 works as "none". Duplicate calls insert duplicate rows unless the table rejects
  ''' them.
  ''' </summary>
  Private Sub AddProfileSecuriteTo(usagerID As Long, IdProfileSecurite As Long, idGroup As Long) Implements IRoleProviderDAL.AddProfileSecuriteTo

    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    ' If the caller has no transaction open, this method opens one and remembers that it owns it
    ' (localTran). It then commits or rolls back only that transaction. If a transaction is
    ' already open, the insert joins it, and committing is left to whoever started it.
    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      objCmd = New SqlCommand()
      objCmd.CommandType = CommandType.Text
      objCmd.Connection = DataSourceConnection
      ' Binding comes after BeginTransaction so that a locally started transaction is the one
      ' attached to the command.
      MyBase.Session.BindToTransaction(objCmd)

      objCmd.CommandText = "INSERT INTO PGDOC_UsagerProfileSecurite (IdUsager, IdProfileSecurite, idgroup) VALUES (@pIdUsager, @pIdProfileSecurite, @idgroup)"

      ' For example, usagerID = 0 with idGroup = 12 gives a group row (NULL, profile, 12), and
      ' usagerID = 42 with idGroup = 0 gives a user row (42, profile, NULL).
      If usagerID = 0 Then
        MssqlCommun.AddParamToCommand(objCmd, "pIdUsager", SqlDbType.BigInt, DBNull.Value)
      Else
        MssqlCommun.AddParamToCommand(objCmd, "pIdUsager", SqlDbType.BigInt, usagerID)
      End If
      MssqlCommun.AddParamToCommand(objCmd, "pIdProfileSecurite", SqlDbType.BigInt, IdProfileSecurite)

      ' The group rows written here are the ones that GetProfileSecuriteForGroup and
      ' DeleteAllProfileSecurityFromGroup later select by IDGROUP.
      If idGroup = 0 Then
        MssqlCommun.AddParamToCommand(objCmd, "idgroup", SqlDbType.BigInt, DBNull.Value)
      Else
        MssqlCommun.AddParamToCommand(objCmd, "idgroup", SqlDbType.BigInt, idGroup)
      End If

      ' The commit below is reached only if the insert succeeds. On failure, control jumps
      ' straight to the Catch block.
      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      ' A rollback happens only for a transaction this method began. An outer transaction is left
      ' for its owner to roll back after the DALException propagates.
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la méthode 'AddProfileSecuriteTo'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "AddProfileSecuriteTo") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then objCmd.Dispose()
    End Try

  End Sub


  ''' <summary>
  ''' Grants a role to a security profile by inserting one link row. Each user or group holding the
  ''' profile then gains the role through the joins in GetRolesForUser and IsUserInRole.
  ''' </summary>
  Public Sub AddRolesToProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long) Implements IRoleProviderDAL.AddRolesToProfileSecurite

    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    Dim strSQL As String

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction 
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'On crée la transaction d'insertion des données dans la base 
      objCmd = New SqlCommand()
      objCmd.CommandType = CommandType.Text
      objCmd.Connection = DataSourceConnection
      MyBase.Session.BindToTransaction(objCmd)

      ' No duplicate check is made here. Inserting an existing (role, profile) pair adds a second
      ' link unless the table rejects it, and GetRolesForUser's DISTINCT hides such duplicates
      ' when reading.
      strSQL = "INSERT INTO PGDOC_RoleProfileSecurite (IdRole, IdProfileSecurite) VALUES (@pIdRole, @pIdProfileSecurite)"
      objCmd.CommandText = strSQL

      MssqlCommun.AddParamToCommand(objCmd, "pIdRole", SqlDbType.BigInt, roleID)
      MssqlCommun.AddParamToCommand(objCmd, "pIdProfileSecurite", SqlDbType.BigInt, profileSecuriteID)

      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la méthode 'AddRolesToProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "AddRolesToProfileSecurite") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then objCmd.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Returns every profile linked to the user with this exact username. The result is an empty
  ''' list, never Nothing, when the user has no profiles or does not exist.
  ''' </summary>
  Public Function GetProfileSecuriteForUser(userName As String) As ProfileSecuriteList Implements IRoleProviderDAL.GetProfileSecuriteForUser
    Dim objListProfileSecurite As New ProfileSecuriteList
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' Because of the inner join on PGDOC_USAGER, link rows whose IDUSAGER is NULL (group-only
    ' rows) are excluded here.
    objCmd.CommandText = "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER WHERE (PGDOC_USAGER.USERNAME = @pUserName)"
    MssqlCommun.AddParamToCommand(objCmd, "pUserName", SqlDbType.NVarChar, userName)
    Try
      objReader = objCmd.ExecuteReader()

      ' Each row becomes a ProfileSecurite through the shared mapper. That is why the SELECT list
      ' repeats the column order of SQLFETCHPROFILESECURITE.
      Do While objReader.Read()
        objListProfileSecurite.Add(CreateProfileSecuriteFromDataReader(objReader))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecuriteForUser'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecuriteForUser") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If

      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    Return objListProfileSecurite

  End Function

  ''' <summary>
  ''' Returns the profiles linked to a group through link rows whose IDGROUP matches. The result is
  ''' an empty list when there are none.
  ''' </summary>
  Public Function GetProfileSecuriteForGroup(idGroup As Long) As ProfileSecuriteList Implements IRoleProviderDAL.GetProfileSecuriteForGroup
    Dim objListProfileSecurite As New ProfileSecuriteList
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' Passing 0 matches nothing, because AddProfileSecuriteTo stores a zero group as NULL, and
    ' NULL never equals a parameter value.
    objCmd.CommandText = "SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID WHERE IDGROUP = @idgroup"
    MssqlCommun.AddParamToCommand(objCmd, "idgroup", SqlDbType.BigInt, idGroup)
    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objListProfileSecurite.Add(CreateProfileSecuriteFromDataReader(objReader))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecuriteForUser'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecuriteForUser") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If

      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    Return objListProfileSecurite

  End Function

  ''' <summary>
  ''' Lists the names of roles granted to one profile by following the role-profile link table. Each
  ''' name goes through EncodeString before being added.
  ''' </summary>
  Public Function GetRolesForProfileSecurite(IdProfileSecurite As Long) As String() Implements IRoleProviderDAL.GetRolesForProfileSecurite
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objRoleList As New List(Of String)

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' The join to PGDOC_PROFILESECURITE means that link rows pointing to a profile id missing from
    ' that table return nothing.
    objCmd.CommandText = "SELECT PGDOC_ROLE.ROLENAME FROM PGDOC_ROLE INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_ROLE.ID = PGDOC_ROLEPROFILESECURITE.IDROLE INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID WHERE (PGDOC_PROFILESECURITE.ID = @pIdProfileSecurite)"
    MssqlCommun.AddParamToCommand(objCmd, "pIdProfileSecurite", SqlDbType.BigInt, IdProfileSecurite)
    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objRoleList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForProfileSecurite") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    ' Callers always receive an array, empty when the profile has no roles, so they can iterate
    ' without a null check.
    If objRoleList.Count > 0 Then
      Return objRoleList.ToArray()
    Else
      Return New String() {}
    End If

  End Function

  ''' <summary>
  ''' Removes every profile link for one user, whatever its group value. A row carrying both this
  ''' user id and a group id is removed too.
  ''' </summary>
  Private Sub DeleteAllProfileSecuriteFromUser(usagerID As Long) Implements IRoleProviderDAL.DeleteAllProfileSecuriteFromUser
    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    Dim strSQL As String

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction 
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'On crée la transaction d'insertion des données dans la base 
      strSQL = "DELETE PGDOC_USAGERPROFILESECURITE WHERE  PGDOC_USAGERPROFILESECURITE.IDUSAGER = @pIdUsager"
      ' The command is created inside the Try block here, so creation errors are logged and
      ' wrapped, unlike in the read methods.
      objCmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      MssqlCommun.AddParamToCommand(objCmd, "pIdUsager", SqlDbType.BigInt, usagerID)
      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllProfileSecuriteFromUser'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllProfileSecuriteFromUser") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Removes every link row carrying this group id. Rows whose IDGROUP is NULL, meaning user-only
  ''' links, are never matched.
  ''' </summary>
  Private Sub DeleteAllProfileSecurityFromGroup(idGroup As Long) Implements IRoleProviderDAL.DeleteAllProfileSecurityFromGroup
    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    Dim strSQL As String

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction 
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'On crée la transaction d'insertion des données dans la base 
      strSQL = "DELETE PGDOC_USAGERPROFILESECURITE WHERE PGDOC_USAGERPROFILESECURITE.IDGROUP = @idgroup"
      objCmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      MssqlCommun.AddParamToCommand(objCmd, "idgroup", SqlDbType.BigInt, idGroup)
      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllProfileSecurityFromGroup'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllProfileSecurityFromGroup") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Revokes one role from one profile by deleting the link rows that match both ids. If no such
  ''' row exists, nothing is deleted and no error is raised.
  ''' </summary>
  Public Sub RemoveRoleFromProfileSecurite(ByVal roleID As Long, ByVal profileSecuriteID As Long) Implements IRoleProviderDAL.RemoveRoleFromProfileSecurite

    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    Dim strSQL As String

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction 
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'On crée la transaction d'insertion des données dans la base 
      objCmd = New SqlCommand()
      objCmd.CommandType = CommandType.Text
      objCmd.Connection = DataSourceConnection
      MyBase.Session.BindToTransaction(objCmd)

      ' Both conditions are required. Dropping either one would remove the role from every
      ' profile, or every role from this profile.
      strSQL = "DELETE PGDOC_ROLEPROFILESECURITE WHERE (PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE = @pIdRoleProfileSecurite AND PGDOC_ROLEPROFILESECURITE.IDROLE = @pIdRole)"
      objCmd.CommandText = strSQL

      MssqlCommun.AddParamToCommand(objCmd, "pIdRoleProfileSecurite", SqlDbType.BigInt, profileSecuriteID)
      MssqlCommun.AddParamToCommand(objCmd, "pIdRole", SqlDbType.BigInt, roleID)

      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'RemoveUserFromRole'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "RemoveUserFromRole") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Deletes every link from this role to any profile. DeleteRole removes only the PGDOC_Role row,
  ''' so these links are removed through this method.
  ''' </summary>
  Public Sub RemoveRolesFromAllProfileSecurite(roleID As Long) Implements IRoleProviderDAL.RemoveRolesFromAllProfileSecurite

    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean
    Dim strSQL As String

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction 
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'On crée la transaction d'insertion des données dans la base
      objCmd = New SqlCommand()
      objCmd.CommandType = CommandType.Text
      objCmd.Connection = DataSourceConnection
      MyBase.Session.BindToTransaction(objCmd)

      ' No transaction-ownership check is needed on the rows. All links for the role go in one
      ' statement, inside whichever transaction is active.
      strSQL = "DELETE PGDOC_ROLEPROFILESECURITE WHERE PGDOC_ROLEPROFILESECURITE.IDROLE = @pIdRole"
      objCmd.CommandText = strSQL

      MssqlCommun.AddParamToCommand(objCmd, "pIdRole", SqlDbType.BigInt, roleID)

      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'RemoveRolesFromAllProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "RemoveRolesFromAllProfileSecurite") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Inserts a profile and writes the generated identity back into newProfile.ID, then returns the
  ''' same object. No local transaction is started; the insert runs in whatever transaction the
  ''' session has bound.
  ''' </summary>
  Public Function CreateProfileSecurite(ByVal newProfile As ProfileSecurite) As ProfileSecurite Implements IRoleProviderDAL.CreateProfileSecurite
    Dim objCmd As SqlCommand = Nothing

    ' The INSERT and the assignment from SCOPE_IDENTITY() run as one batch. This returns the
    ' identity generated by this insert in this scope, without a second round trip.
    Dim strSQL As String = "insert into PGDOC_PROFILESECURITE (titre, description, creele, creepar, modifiele, modifiepar) values (@pTitre, @pDescription, @Creele, @CreePar, @Modifiele, @ModifiePar) set @id = SCOPE_IDENTITY()"

    Try
      objCmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)

      With newProfile
        MssqlCommun.AddParamToCommand(objCmd, "pTitre", SqlDbType.NVarChar, .Titre)
        MssqlCommun.AddParamToCommand(objCmd, "pDescription", SqlDbType.NVarChar, .Description)
        ' Called before the audit fields are read, so CreerLe, CreerPar, ModifieLe and ModifiePar
        ' are bound with whatever values this call leaves on the object.
        .ModifyDateCreeUserProperties()
        MssqlCommun.AddParamToCommand(objCmd, "Creele", SqlDbType.DateTime, .CreerLe)
        MssqlCommun.AddParamToCommand(objCmd, "CreePar", SqlDbType.VarChar, .CreerPar)
        MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
        MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
      End With

      ' An output parameter carries the new identity back from the batch. Its value can be read
      ' only after ExecuteNonQuery has completed.
      Dim objParam As New SqlParameter("@Id", SqlDbType.BigInt)
      objParam.Direction = ParameterDirection.Output
      objCmd.Parameters.Add(objParam)

      objCmd.ExecuteNonQuery()
      ' CLng converts the returned value. If the batch did not set @id, the conversion fails and
      ' the error is wrapped below, so no ID is assigned.
      newProfile.ID = CLng(objParam.Value)
    Catch exp As Exception
      m_logger.Error("impossible de creer le profile de sécurité ", exp)
      ' This message is the raw inner message without the ERRORMESSAGE prefix that the other
      ' methods use.
      Throw New DALException(exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

    ' The same instance that was passed in is returned, now carrying its database ID.
    Return newProfile
  End Function

  ''' <summary>
  ''' Updates a profile's title, description and modification audit fields, identified by
  ''' profile.ID. The creation fields are left untouched.
  ''' </summary>
  Public Sub UpdateProfileSecurite(profile As ProfileSecurite) Implements IRoleProviderDAL.UpdateProfileSecurite
    Dim objCmd As SqlCommand = Nothing

    'Si aucune transaction n'est en cours, on doit gérer la transaction nous-mêmes
    Dim localTran As Boolean
    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      objCmd = New SqlCommand()
      objCmd.CommandType = CommandType.Text
      objCmd.Connection = DataSourceConnection
      MyBase.Session.BindToTransaction(objCmd)

      ' If profile.ID matches no row, the UPDATE affects zero rows and no exception is raised.
      objCmd.CommandText = "UPDATE PGDOC_PROFILESECURITE SET titre=@pTitre, description=@pDescription, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar WHERE id = @pID"

      With profile
        MssqlCommun.AddParamToCommand(objCmd, "pTitre", SqlDbType.NVarChar, .Titre)
        MssqlCommun.AddParamToCommand(objCmd, "pDescription", SqlDbType.NVarChar, .Description)

        ' Called before ModifieLe and ModifiePar are read, so the bound values are the ones this
        ' call leaves on the object.
        .ModifyDateModifUserProperties()
        MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
        MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

        ' The id is bound last. The order of AddParamToCommand calls does not have to follow the
        ' SQL text, because each value is tied to its parameter name.
        MssqlCommun.AddParamToCommand(objCmd, "pID", SqlDbType.BigInt, .ID)
      End With

      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "UpdateProfileSecurite") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Deletes a profile by id. It returns True whenever no exception occurs, even if no row matched;
  ''' failures throw DALException. CanDeleteProfilSecurity can be checked first to see whether users
  ''' or groups still reference the profile.
  ''' </summary>
  Public Function DeleteProfileSecurite(ByVal profileID As Long) As Boolean Implements IRoleProviderDAL.DeleteProfileSecurite
    Dim objCmd As SqlCommand = Nothing

    Dim localTran As Boolean
    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      '  On connecte à la base pour créer la transaction 
      localTran = True
      '  OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'Create Command
      objCmd = MssqlCommun.CreateMssqlTextCommand("DELETE PGDOC_ProfileSecurite WHERE Id = @pId", DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      ' The name "pID" is bound to the SQL's @pId, which relies on SQL Server treating the
      ' parameter names case-insensitively.
      MssqlCommun.AddParamToCommand(objCmd, "pID", SqlDbType.BigInt, profileID)

      'Execute SQL Statement
      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfileSecurite") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

    ' True is reached only when the delete ran without error. The Catch block always throws, so it
    ' never reaches this line.
    Return True

  End Function

  ''' <summary>
  ''' Returns every profile, in no guaranteed order, since the query has no ORDER BY. The result is
  ''' an empty list when the table is empty.
  ''' </summary>
  Public Function GetAllProfileSecurite() As ProfileSecuriteList Implements IRoleProviderDAL.GetAllProfileSecurite
    Dim objListProfileSecurite As New ProfileSecuriteList
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    ' The shared column list here is the one CreateProfileSecuriteFromDataReader expects.
    objCmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHPROFILESECURITE, DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)

    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objListProfileSecurite.Add(CreateProfileSecuriteFromDataReader(objReader))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetAllProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetAllProfileSecurite") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
        objReader.Close()
      End If
    End Try

    Return objListProfileSecurite

  End Function

  ''' <summary>
  ''' Fetches one profile by id and raises RecordInexistantException when none exists, so that
  ''' callers can handle "not found" separately from DALException.
  ''' </summary>
  Public Function GetProfileSecurite(profileID As Long) As ProfileSecurite Implements IRoleProviderDAL.GetProfileSecurite
    Dim objProfile As ProfileSecurite
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    ' The SELECT list is the same as SQLFETCHPROFILESECURITE plus a WHERE clause, which keeps the
    ' column order the mapper reads by index.
    objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE WHERE id = @pId", DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)
    MssqlCommun.AddParamToCommand(objCmd, "pId", SqlDbType.BigInt, profileID)
    Try
      'Execute SQL statement in Reader
      objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

      If objReader.Read() Then
        objProfile = CreateProfileSecuriteFromDataReader(objReader)
      Else
        ' The message includes the requested id, for example "...profile de sécurité ID #7" for
        ' profileID = 7.
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de sécurité ID #" & profileID)
      End If

    Catch ex As RecordInexistantException
      Throw

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecurite") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    Return objProfile

  End Function

  ''' <summary>
  ''' This overload looks a profile up by title instead of id. Only the first row is used if several
  ''' profiles share a title.
  ''' </summary>
  Public Function GetProfileSecurite(titre As String) As ProfileSecurite Implements IRoleProviderDAL.GetProfileSecurite
    Dim objProfile As ProfileSecurite
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT PGDOC_PROFILESECURITE.id, PGDOC_PROFILESECURITE.titre, PGDOC_PROFILESECURITE.description, PGDOC_PROFILESECURITE.CREELE, PGDOC_PROFILESECURITE.CREEPAR, PGDOC_PROFILESECURITE.MODIFIELE, PGDOC_PROFILESECURITE.MODIFIEPAR from PGDOC_PROFILESECURITE WHERE Titre = @Titre", DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)
    ' The title is bound as VarChar here, while the insert and update bind it as NVarChar.
    MssqlCommun.AddParamToCommand(objCmd, "Titre", SqlDbType.VarChar, titre)
    Try
      'Execute SQL statement in Reader
      objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

      If objReader.Read() Then
        objProfile = CreateProfileSecuriteFromDataReader(objReader)
      Else
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de sécurité Titre : " & titre)
      End If

    Catch ex As RecordInexistantException
      Throw

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileSecurite") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    Return objProfile

  End Function

  ''' <summary>
  ''' Adds a role with the given name; the id is produced by the database. This method does not
  ''' check for an existing name, and RoleExists is available for that.
  ''' </summary>
  Public Sub CreateRole(roleName As String) Implements IRoleProviderDAL.CreateRole
    Dim objCmd As SqlCommand = Nothing
    Dim localTran As Boolean

    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      'On connecte à la base pour créer la transaction
      localTran = True
      'OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      objCmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO PGDOC_Role (RoleName) VALUES (@pRoleName)", DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)

      MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)

      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la méthode 'CreateRole'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "CreateRole") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

  End Sub


  ''' <summary>
  ''' Deletes a role by name. Unlike the other writers, it reports failure by returning False after
  ''' logging, and does not throw.
  ''' </summary>
  Public Function DeleteRole(roleName As String) As Boolean Implements IRoleProviderDAL.DeleteRole
    Dim objCmd As SqlCommand = Nothing

    Dim localTran As Boolean
    If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      '  On connecte à la base pour créer la transaction 
      localTran = True
      '  OK, Create a new transaction
      MyBase.Session.BeginTransaction()
    End If

    Try
      'Create Command
      objCmd = MssqlCommun.CreateMssqlTextCommand("DELETE PGDOC_Role WHERE RoleName = @pRoleName", DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)

      'Execute SQL Statement
      objCmd.ExecuteNonQuery()

      'Si on a initié la transaction, on fait le commit
      If localTran Then Me.Session.CommitTransaction()

    Catch exp As Exception
      If localTran Then Me.Session.RollbackTransaction()
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRole'", exp)
      ' Returning from inside the Catch block still runs the Finally block, so the command is
      ' disposed. A local transaction has already been rolled back by this point.
      Return False
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Returns the distinct usernames that hold the named role through any profile and that also
  ''' match usernameToMatch with SQL LIKE.
  ''' </summary>
  Public Function FindUsersInRole(roleName As String, usernameToMatch As String) As String() Implements IRoleProviderDAL.FindUsersInRole
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objUserList As New List(Of String)

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' Because the comparison uses LIKE, the caller supplies any wildcards. For example, "ad%"
    ' matches usernames starting with "ad", while a value without % or _ behaves like an exact
    ' match.
    objCmd.CommandText = "SELECT DISTINCT PGDOC_USAGER.USERNAME FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID WHERE (PGDOC_ROLE.ROLENAME = @pRoleName AND PGDOC_USAGER.USERNAME like @pUserName)"
    MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)
    ' The pattern is passed as a parameter, so wildcard characters act as LIKE wildcards but
    ' cannot change the SQL text.
    MssqlCommun.AddParamToCommand(objCmd, "pUserName", SqlDbType.VarChar, usernameToMatch)
    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objUserList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'FindUsersInRole'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "FindUsersInRole") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    ' An empty array, never Nothing, is returned when no user matches.
    If objUserList.Count > 0 Then
      Return objUserList.ToArray()
    Else
      Return New String() {}
    End If

  End Function


  ''' <summary>
  ''' Lists role names. When onlyOptCSP is True, only roles whose CSPOPT column equals '1' are
  ''' returned.
  ''' </summary>
  Public Function GetAllRoles(onlyOptCSP As Boolean) As String() Implements IRoleProviderDAL.GetAllRoles
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objRoleList As New List(Of String)

    objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT RoleName FROM PGDOC_Role", DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)

    ' The filter is appended to the already-created command's text before execution. WHERE is used
    ' because the base query has no WHERE clause.
    If onlyOptCSP Then objCmd.CommandText += " WHERE PGDOC_ROLE.CSPOPT = '1'"

    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objRoleList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetAllRoles'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetAllRoles") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
        objReader.Close()
      End If
    End Try

    If objRoleList.Count > 0 Then
      Return objRoleList.ToArray()
    Else
      Return New String() {}
    End If

  End Function

  ''' <summary>
  ''' Derives the user's roles through the user, profile link, profile, role link and role joins.
  ''' DISTINCT collapses a role reached through several profiles: two profiles that both grant a
  ''' role yield one name.
  ''' </summary>
  Public Function GetRolesForUser(username As String, onlyOptCSP As Boolean) As String() Implements IRoleProviderDAL.GetRolesForUser
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objRoleList As New List(Of String)

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    objCmd.CommandText = "SELECT DISTINCT PGDOC_ROLE.ROLENAME FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID WHERE (PGDOC_USAGER.USERNAME = @pUserName)"
    ' AND is used here, not WHERE, because the base query already ends with a WHERE clause. The
    ' text must be appended before execution.
    If onlyOptCSP Then objCmd.CommandText += " AND PGDOC_ROLE.CSPOPT = '1'"
    MssqlCommun.AddParamToCommand(objCmd, "pUserName", SqlDbType.VarChar, username)
    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objRoleList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForUser'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForUser") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    If objRoleList.Count > 0 Then
      Return objRoleList.ToArray()
    Else
      Return New String() {}
    End If

  End Function


  ''' <summary>
  ''' Lists the distinct usernames that reach the named role through at least one profile. Users
  ''' linked only through group rows, whose IDUSAGER is NULL, are excluded by the inner join on
  ''' PGDOC_USAGER.
  ''' </summary>
  Public Function GetUsersInRole(roleName As String) As String() Implements IRoleProviderDAL.GetUsersInRole
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objUserList As New List(Of String)

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' This is the same join chain as GetRolesForUser, read in the opposite direction and filtered
    ' on role name instead of username.
    objCmd.CommandText = "SELECT DISTINCT PGDOC_USAGER.USERNAME FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID WHERE (PGDOC_ROLE.ROLENAME = @pRoleName)"
    MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)
    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objUserList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetUsersInRole'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetUsersInRole") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    If objUserList.Count > 0 Then
      Return objUserList.ToArray()
    Else
      Return New String() {}
    End If

  End Function

  ''' <summary>
  ''' Answers whether a user holds a role through any profile, without fetching any rows.
  ''' </summary>
  Public Function IsUserInRole(username As String, roleName As String) As Boolean Implements IRoleProviderDAL.IsUserInRole
    Dim objCmd As SqlCommand = Nothing
    Dim bResult As Boolean = False

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' USERNAME is compared exactly, with no wildcards. Any count above zero means the user is
    ' in the role.
    objCmd.CommandText = "SELECT Count(*) FROM PGDOC_USAGER INNER JOIN PGDOC_USAGERPROFILESECURITE ON PGDOC_USAGER.ID = PGDOC_USAGERPROFILESECURITE.IDUSAGER INNER JOIN PGDOC_PROFILESECURITE ON PGDOC_USAGERPROFILESECURITE.IDPROFILESECURITE = PGDOC_PROFILESECURITE.ID INNER JOIN PGDOC_ROLEPROFILESECURITE ON PGDOC_PROFILESECURITE.ID = PGDOC_ROLEPROFILESECURITE.IDPROFILESECURITE INNER JOIN PGDOC_ROLE ON PGDOC_ROLEPROFILESECURITE.IDROLE = PGDOC_ROLE.ID WHERE (PGDOC_ROLE.ROLENAME = @pRoleName AND PGDOC_USAGER.USERNAME = @pUserName)"
    MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)
    MssqlCommun.AddParamToCommand(objCmd, "pUserName", SqlDbType.VarChar, username)
    Try
      ' The count covers every join path. A user holding the role through two profiles gives 2,
      ' which is still True.
      If CInt(objCmd.ExecuteScalar()) > 0 Then bResult = True

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'IsUserInRole'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "IsUserInRole") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then objCmd.Dispose()
    End Try

    Return bResult

  End Function


  ''' <summary>
  ''' Checks whether at least one PGDOC_Role row carries this exact name, by counting matches
  ''' instead of reading rows.
  ''' </summary>
  Public Function RoleExists(roleName As String) As Boolean Implements IRoleProviderDAL.RoleExists
    Dim objCmd As SqlCommand = Nothing
    Dim bResult As Boolean = False

    Try
      objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT Count(*) FROM PGDOC_Role WHERE RoleName = @pRoleName", DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      MssqlCommun.AddParamToCommand(objCmd, "pRoleName", SqlDbType.VarChar, roleName)
      If CInt(objCmd.ExecuteScalar()) > 0 Then bResult = True

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'RoleExists'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "RoleExists") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

    Return bResult

  End Function

  ''' <summary>
  ''' Returns False when any user or group link row still references the profile, and True
  ''' otherwise. Role-profile links are not counted.
  ''' </summary>
  Private Function CanDeleteProfilSecurity(profileID As Long) As Boolean Implements IRoleProviderDAL.CanDeleteProfilSecurity
    Dim canDelete As Boolean = True
    Dim objCmd As SqlClient.SqlCommand = Nothing

    Try
      'Create Command
      objCmd = MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from PGDOC_USAGERPROFILESECURITE where IDPROFILESECURITE = @profileID", DataSourceConnection)
      MyBase.Session.BindToTransaction(objCmd)
      ' For example, if three link rows reference profileID 7, the count is 3 and the method
      ' returns False.
      MssqlCommun.AddParamToCommand(objCmd, "profileID", SqlDbType.BigInt, profileID)
      'Execute SQL Statement
      If CInt(objCmd.ExecuteScalar()) > 0 Then canDelete = False

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteProfilSecurity'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteProfilSecurity") & exp.Message, exp)
    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
    End Try

    Return canDelete

  End Function

  ''' <summary>
  ''' Returns the roles whose CSPOPT column equals the module's numeric value. If none match, it
  ''' raises RecordInexistantException instead of returning an empty list.
  ''' </summary>
  Public Function GetRoleByModule(applModule As ApplModule) As SortableBindingList(Of RoleData) Implements IRoleProviderDAL.GetRoleByModule
    Dim objListRole As New SortableBindingList(Of RoleData)
    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing

    objCmd = MssqlCommun.CreateMssqlTextCommand("SELECT id, roleName from PGDOC_Role WHERE CSPOPT = @pApplModule", DataSourceConnection)
    MyBase.Session.BindToTransaction(objCmd)
    ' The enum is converted to Int64 and then to text, because CSPOPT is compared as a string. An
    ' enum value of 1 becomes "1".
    MssqlCommun.AddParamToCommand(objCmd, "@pApplModule", SqlDbType.NVarChar, Convert.ToInt64(applModule).ToString())
    Try
      'Execute SQL statement in Reader
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objListRole.Add(CreateRoleFromDataReader(objReader))
      Loop

      ' This check comes after the read loop and throws inside the Try block, so the dedicated
      ' Catch rethrows it unwrapped.
      If objListRole.Count = 0 Then
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au applModule :" & applModule)
      End If

    Catch ex As RecordInexistantException
      Throw

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesByModule'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesByModule") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    Return objListRole

  End Function

  ''' <summary>
  ''' Returns the names of the roles whose CSPOPT column is '1', as a List. This is the same set
  ''' that GetAllRoles(True) returns as an array.
  ''' </summary>
  Public Function GetRolesCSP() As List(Of String) Implements IRoleProviderDAL.GetRolesCSP

    Dim objCmd As SqlCommand = Nothing
    Dim objReader As SqlDataReader = Nothing
    Dim objRoleList As New List(Of String)

    objCmd = New SqlCommand
    objCmd.CommandType = CommandType.Text
    objCmd.Connection = DataSourceConnection
    MyBase.Session.BindToTransaction(objCmd)

    ' This query takes no parameters, so the command runs with only its text and transaction
    ' binding.
    objCmd.CommandText = "SELECT ROLENAME FROM PGDOC_ROLE WHERE CSPOPT = '1'"

    Try
      objReader = objCmd.ExecuteReader()

      Do While objReader.Read()
        objRoleList.Add(EncodeString(objReader.GetString(0)))
      Loop

    Catch exp As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetRolesForProfileSecurite'", exp)
      Throw New DALException(String.Format(ERRORMESSAGE, "GetRolesForProfileSecurite") & exp.Message, exp)

    Finally
      If Not objCmd Is Nothing Then
        objCmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
    End Try

    ' Callers always get a list object, empty when no role matches.
    If objRoleList.Count > 0 Then
      Return objRoleList
    Else
      Return New List(Of String)
    End If

  End Function

#End Region

#Region "Private methods"

  ''' <summary>
  ''' Builds a ProfileSecurite from the reader's current row, by column position: 0 id, 1 titre, 2
  ''' description, 3 CREELE, 4 CREEPAR, 5 MODIFIELE, 6 MODIFIEPAR. Every query passed to this method
  ''' must select those seven columns in that order.
  ''' </summary>
  Private Function CreateProfileSecuriteFromDataReader(ByRef objReader As SqlDataReader) As ProfileSecurite
    Dim newProfilSecurite As New ProfileSecurite()

    With objReader
      ' set its properties  
      newProfilSecurite.ID = .GetInt64(0)
      ' Column 0 is read without a null check, so the id column must never be NULL. For the other
      ' columns, a NULL leaves the property at the value a new ProfileSecurite starts with.
      If Not .IsDBNull(1) Then newProfilSecurite.Titre = EncodeString(.GetString(1))
      If Not .IsDBNull(2) Then newProfilSecurite.Description = EncodeString(.GetString(2))
      If Not .IsDBNull(3) Then newProfilSecurite.CreerLe = .GetDateTime(3)
      If Not .IsDBNull(4) Then newProfilSecurite.CreerPar = EncodeString(.GetString(4))
      If Not .IsDBNull(5) Then newProfilSecurite.ModifieLe = .GetDateTime(5)
      If Not .IsDBNull(6) Then newProfilSecurite.ModifiePar = EncodeString(.GetString(6))
    End With

    Return newProfilSecurite

  End Function

  ''' <summary>
  ''' Builds a RoleData from the current row by position: column 0 is the Int64 id and column 1 is
  ''' the role name. GetRole and GetRoleByModule both select "id, roleName" to match this.
  ''' </summary>
  Private Function CreateRoleFromDataReader(ByRef objReader As SqlDataReader) As RoleData
    Dim objRole As New RoleData()

    With objReader
      ' set its properties  
      objRole.ID = .GetInt64(0)
      ' A NULL role name leaves RoleName at its initial value. Otherwise the name passes through
      ' EncodeString, as the names in the other role lists do.
      If Not .IsDBNull(1) Then objRole.RoleName = EncodeString(.GetString(1))
    End With

    Return objRole

  End Function

#End Region

End Class
