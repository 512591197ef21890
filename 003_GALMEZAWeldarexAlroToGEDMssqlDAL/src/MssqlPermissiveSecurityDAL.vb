' Reads and writes PERMISSIVESECURITY rows against a SQL Server connection taken from the
' inherited session. Each row grants read, write and delete flags on one object to a user or a
' group. Save inserts a row and returns its new identity, Update rewrites every column by ID, and
' Delete removes a row by ID. The two Get methods map rows through one shared reader helper. The
' permission check asks whether any row on the object or its given parent matches the user or one
' of the user's groups for the requested flag, and every failure is logged and rethrown as a
' DALException.
Imports System.Collections.ObjectModel
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' The interface members are declared Private, so callers can reach them only through an
''' IPermissiveSecurityDAL reference, not through a variable typed as this class.
''' </summary>
Public Class MssqlPermissiveSecurityDAL
    Inherits BaseDAL
    Implements IPermissiveSecurityDAL
#Region "variables privées"
    ''' <summary>
    ''' Shared by all instances; every method logs the caught exception here before wrapping it.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    ''' <summary>
    ''' The {0} slot receives the method name and the inner exception's message is appended after
    ''' the colon, e.g. "...execute the 'DeletePermissiveSecurity' command on the Mssql data source:
    ''' " followed by the original text.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "constantes"

    Private Const SQLFETCHSECURITY As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE" &
                                                 " FROM PERMISSIVESECURITY "

#End Region

#Region "propriétés"
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' DirectCast throws InvalidCastException if the session holds a connection of another
            ' provider; every method reads this property inside its Try, so that surfaces as a
            ' DALException.
            Return DirectCast(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region "Méthodes publiques"
    ''' <summary>
    ''' Sauvegarde un sécurité permissive
    ''' </summary>
    ''' <param name="newObject">Sécurité permissive</param>
    ''' <returns>La sécurité permissive avec son Id</returns>
    ''' <remarks></remarks>
    Private Function SavePermissiveSecurity(ByVal newObject As PermissiveSecurity) As PermissiveSecurity Implements IPermissiveSecurityDAL.SavePermissiveSecurity
        ' SET @Id = SCOPE_IDENTITY() runs in the same batch, so the output parameter receives the
        ' identity generated by this INSERT and not one produced in another scope such as a
        ' trigger.
        Const sqlInsertSecurity As String = "INSERT INTO PERMISSIVESECURITY (OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE)" &
                                               " VALUES (@objectId, @idUser, @idGroup, @grantRead, @grantWrite, @grantdelete) SET @Id = SCOPE_IDENTITY()"

        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim result As Long = 0
        Try
            With newObject
                cmd = CreateMssqlTextCommand(sqlInsertSecurity, DataSourceConnection)
                ' The insert joins whatever transaction the session holds; unlike the update, this
                ' method never begins, commits or rolls back one itself.
                Session.BindToTransaction(cmd)
                ' Kept in prm so its value can be read after ExecuteNonQuery; without Output
                ' direction SQL Server would not send the identity back.
                Dim prm As SqlClient.SqlParameter = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                prm.Direction = ParameterDirection.Output
                cmd.Parameters.Add(prm)
                AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, .ObjectId)
                ' Zero is treated as absent and written as NULL; when read back, the helper skips
                ' NULL columns and leaves IdUser as the new object holds it.
                If .IdUser = 0 Then
                    AddParamToCommand(cmd, "iduser", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "iduser", SqlDbType.BigInt, .IdUser)
                End If
                If .IdGroup = 0 Then
                    AddParamToCommand(cmd, "idgroup", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "idgroup", SqlDbType.BigInt, .IdGroup)
                End If
                ' Flags are stored as characters, and HasPermissiveSecurityPermission compares
                ' them with '1', so GetCharFromBoolean and SetBooleanFromChar must stay consistent
                ' with that literal.
                AddParamToCommand(cmd, "grantread", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantRead))
                AddParamToCommand(cmd, "grantwrite", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantWrite))
                AddParamToCommand(cmd, "grantdelete", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantDelete))
                cmd.ExecuteNonQuery()
                ' The identity is written onto the caller's object, so the returned instance is
                ' the same reference that was passed in, now carrying its ID.
                result = CLng(prm.Value)
                newObject.ID = result
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SavePermissiveSecurity'", ex)
            ' The original exception is kept as InnerException while its message is also appended
            ' to the formatted prefix.
            Throw New DALException(String.Format(ERRORMESSAGE, "SavePermissiveSecurity") & ex.Message, ex)
        Finally
            ' cmd is still Nothing if command creation failed, hence the check before Dispose.
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return newObject
    End Function

    ''' <summary>
    ''' Met à jour un sécurité permissive
    ''' </summary>
    ''' <param name="newObject">Sécurité permissive</param>
    ''' <remarks></remarks>
    Private Sub UpdatePermissiveSecurity(ByVal newObject As PermissiveSecurity) Implements IPermissiveSecurityDAL.UpdatePermissiveSecurity
        ' Every column except ID is overwritten, so the caller must pass a fully populated object;
        ' zero user or group ids are written as NULL, exactly as in the insert.
        Const sqlUpdateSecurity As String = "UPDATE PERMISSIVESECURITY SET GRANTREAD = @grantread, GRANTWRITE = @grantwrite, GRANTDELETE = @grantdelete, OBJECTID=@objectid, IDUSER= @iduser, IDGROUP=@idgroup WHERE ID = @id"

        Dim cmd As SqlClient.SqlCommand = Nothing
        'Je teste la présence d'une transaction réelle
        Dim transactionStarted As Boolean = False
        ' The update opens its own transaction only when the session has none. It then commits
        ' after the UPDATE succeeds, and on any failure it rolls back before rethrowing. Inside a
        ' caller's transaction, commit and rollback are left to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If
        Try
            With newObject
                cmd = CreateMssqlTextCommand(sqlUpdateSecurity, DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "grantread", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantRead))
                AddParamToCommand(cmd, "grantwrite", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantWrite))
                AddParamToCommand(cmd, "grantdelete", SqlDbType.VarChar, GetCharFromBoolean(.IsGrantDelete))
                AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, .ObjectId)
                If .IdUser = 0 Then
                    AddParamToCommand(cmd, "iduser", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "iduser", SqlDbType.BigInt, .IdUser)
                End If
                If .IdGroup = 0 Then
                    AddParamToCommand(cmd, "idgroup", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "idgroup", SqlDbType.BigInt, .IdGroup)
                End If
                ' If no row has this ID the UPDATE affects nothing and no error is raised, because
                ' the row count from ExecuteNonQuery is not examined.
                AddParamToCommand(cmd, "id", SqlDbType.BigInt, .ID)
                cmd.ExecuteNonQuery()

                ' Only a transaction opened above is committed; a caller's transaction stays open
                ' for the caller to finish.
                If transactionStarted Then Session.CommitTransaction()
            End With
        Catch ex As Exception
            ' The rollback runs before logging and wrapping, so a transaction this method opened
            ' is ended before the DALException propagates.
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatePermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatePermissiveSecurity") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Supprime un sécurité permissive
    ''' </summary>
    ''' <param name="id">Id de la sécurité permissive</param>
    ''' <remarks></remarks>
    Private Sub DeletePermissiveSecurity(ByVal id As Long) Implements IPermissiveSecurityDAL.DeletePermissiveSecurity
        ' Deleting an ID that does not exist affects no rows and completes without error; the
        ' statement joins the session's transaction if it has one.
        Const sqlDeleteSecurity As String = "DELETE FROM PERMISSIVESECURITY WHERE ID = @id"

        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sqlDeleteSecurity, DataSourceConnection)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeletePermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeletePermissiveSecurity") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Retourne toutes les sécurités permissives associées à un objet GED
    ''' </summary>
    ''' <param name="idObject">Id de l'objet</param>
    ''' <param name="loadAllInfos">Si False seul l'ID, l'ObjectId, l'IdUser, l'IdGroup et les propriétés GrantRead, GrantWrite et GrantDelete sont chargés</param>
    ''' <returns>Collection</returns>
    ''' <remarks></remarks>
    Private Function GetAllPermissiveSecurity(ByVal idObject As Long, ByVal loadAllInfos As Boolean) As PermissiveSecurityList Implements IPermissiveSecurityDAL.GetAllPermissiveSecurity
        ' Starts empty, so an object with no permission rows yields an empty list, never Nothing.
        Dim result As PermissiveSecurityList = New PermissiveSecurityList
        Const sqlFetchAllSecurities As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE" &
                                                " FROM PERMISSIVESECURITY " &
                                                " WHERE OBJECTID = @idObject"

        Dim transactions As SqlClient.SqlDataReader = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            ' Binding must happen before execution, since SqlClient refuses to execute a command
            ' on a connection with a pending local transaction unless the command carries it.
            Session.BindToTransaction(cmd)
            cmd.CommandText = sqlFetchAllSecurities
            AddParamToCommand(cmd, "idObject", SqlDbType.BigInt, idObject)

            transactions = cmd.ExecuteReader()
            Do While transactions.Read()
                ' Each row is mapped with the same loadAllInfos flag; when True, every row
                ' triggers extra lookups for its user or group and its object, so cost grows with
                ' the row count.
                result.Add(CreatePermissiveSecurityFromDataReader(transactions, loadAllInfos))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllPermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllPermissiveSecurity") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            ' The reader is closed if still open, which frees the connection for the next command
            ' on the same session.
            If transactions IsNot Nothing AndAlso Not transactions.IsClosed Then transactions.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Retourne une sécurité permissive
    ''' </summary>
    ''' <param name="idSecurity">Id de la sécurité</param>
    ''' <param name="loadAllInfos">Si False seul l'ID, l'ObjectId, l'IdUser, l'IdGroup et les propriétés GrantRead, GrantWrite et GrantDelete sont chargés</param>
    ''' <returns>Une sécurité vide si aucune sécurité n'est trouvée</returns>
    ''' <remarks></remarks>
    Private Function GetPermissiveSecurity(ByVal idSecurity As Long, ByVal loadAllInfos As Boolean) As PermissiveSecurity Implements IPermissiveSecurityDAL.GetPermissiveSecurity
        ' This empty instance is returned when no row matches, so callers get an object rather
        ' than Nothing and must inspect its contents to detect a miss.
        Dim result As PermissiveSecurity = New PermissiveSecurity
        Const sqlFetchSecurity As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE" &
                                           " FROM PERMISSIVESECURITY " &
                                           " WHERE ID = @idSecurity"

        Dim transactions As SqlClient.SqlDataReader = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandText = sqlFetchSecurity
            AddParamToCommand(cmd, "idSecurity", SqlDbType.BigInt, idSecurity)

            transactions = cmd.ExecuteReader()
            ' Only the first row is mapped; any further rows are ignored.
            If transactions.Read() Then
                result = CreatePermissiveSecurityFromDataReader(transactions, loadAllInfos)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetPermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetPermissiveSecurity") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            If transactions IsNot Nothing AndAlso Not transactions.IsClosed Then transactions.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Retourne True si l'objet dispose de permissions
    ''' </summary>
    ''' <param name="idObjet">Id du GEDObjet</param>
    ''' <param name="idParent">Id du parent du GEDObjet</param>
    ''' <param name="idUser">Id de l'utilisateur</param>
    ''' <param name="groupIds">Tableau des Id des groupes de l'utilisateur</param>
    ''' <param name="permission">1 (lecture), 2 (écriture) ou 4 (suppression)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasPermissiveSecurityPermission(ByVal idObjet As Long, ByVal idParent As Long, ByVal idUser As Long, ByVal groupIds As List(Of Long),
                                             ByVal permission As Long) As Boolean Implements IPermissiveSecurityDAL.HasPermissiveSecurityPermission
        ' Defaults to False and becomes True only when the reader reports rows.
        Dim result As Boolean
        ' TOP 1 limits each half of the later UNION ALL to one row, since only existence matters.
        Const sqlFetchSecurity As String = "SELECT TOP 1 ID FROM PERMISSIVESECURITY WHERE OBJECTID=@idObjet "

        Const sqlFetchSecurityParent As String = "SELECT TOP 1 ID FROM PERMISSIVESECURITY WHERE OBJECTID=@idParent "

        Dim transactions As SqlClient.SqlDataReader = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandText = sqlFetchSecurity
            ' The clause is built once and appended to both the object query and the parent query,
            ' so both branches apply the same user, group and flag conditions.
            Dim sqlFetchPermission As String = "AND (IDUSER=@idUser "
            ' Example with groupIds {5, 7}: the text grows to "AND (IDUSER=@idUser OR IDGROUP=5 OR
            ' IDGROUP=7 OR ", then Remove cuts the last three characters "OR " and ")" closes it.
            ' A groupIds of Nothing throws here and is reported as a DALException.
            If groupIds.Count > 0 Then
                sqlFetchPermission &= "OR "
                For Each id As Long In groupIds
                    ' Group ids are Long values written into the SQL text rather than passed as
                    ' parameters, so each distinct group list gives a distinct command text.
                    sqlFetchPermission &= "IDGROUP=" & id & " OR "
                Next
                'suppression du dernier OR
                sqlFetchPermission = sqlFetchPermission.Remove(sqlFetchPermission.Length - 3, 3) & ")"
            Else
                ' With no groups the clause is just "AND (IDUSER=@idUser )", so only rows granted
                ' directly to the user can match.
                sqlFetchPermission &= ")"
            End If
            ' Only the three listed permission types add a flag test; any other value adds none,
            ' so any row for the user or a group on the object or parent makes the check pass.
            If permission = ACL.PermissionType.LECTURE Then
                'Read
                sqlFetchPermission &= " AND GRANTREAD = '1'"
            ElseIf permission = ACL.PermissionType.MODIFICATION Then
                'Write
                sqlFetchPermission &= " AND GRANTWRITE = '1'"
            ElseIf permission = ACL.PermissionType.DESTRUCTION Then
                'Delete
                sqlFetchPermission &= " AND GRANTDELETE = '1'"
            End If

            ' Result: object query, clause, UNION ALL, parent query, same clause. @idUser occurs
            ' twice but one parameter supplies both. A match on either branch returns True, and
            ' only the parent id passed in is consulted, not its ancestors.
            cmd.CommandText = sqlFetchSecurity & sqlFetchPermission & " UNION ALL " & sqlFetchSecurityParent & sqlFetchPermission
            AddParamToCommand(cmd, "idObjet", SqlDbType.BigInt, idObjet)
            AddParamToCommand(cmd, "idUser", SqlDbType.BigInt, idUser)
            AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, idParent)

            transactions = cmd.ExecuteReader()
            ' HasRows answers without reading any row; a row from either branch is enough.
            If transactions.HasRows() Then result = True
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasPermissiveSecurityPermission'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasPermissiveSecurityPermission") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            If transactions IsNot Nothing AndAlso Not transactions.IsClosed Then transactions.Close()
        End Try
        Return result
    End Function


#End Region

#Region "Methodes privées"

    ''' <summary>
    ''' Retourne le résultat de la requête SQLFETCHSECURITY
    ''' </summary>
    ''' <param name="objReader">Périphèrique de lecture seule et non déconnecté d'enregistrements d'une DB</param>
    ''' <param name="loadAllInfos">Si False seul l'ID, l'ObjectId, l'IdUser, l'IdGroup et les propriétés GrantRead, GrantWrite et GrantDelete sont chargés</param>
    ''' <returns>Sécurité permissive</returns>
    ''' <remarks></remarks>
    Private Shared Function CreatePermissiveSecurityFromDataReader(ByRef objReader As SqlClient.SqlDataReader, ByVal loadAllInfos As Boolean) As PermissiveSecurity
        ' Ordinals 0 to 6 follow the SELECT order ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD,
        ' GRANTWRITE, GRANTDELETE used by both Get methods; reordering those columns breaks this
        ' mapping.
        Dim security As PermissiveSecurity = New PermissiveSecurity
        With objReader
            security.ID = .GetInt64(0)
            security.ObjectId = .GetInt64(1)
            If Not .IsDBNull(2) Then security.IdUser = .GetInt64(2)
            If Not .IsDBNull(3) Then security.IdGroup = .GetInt64(3)
            ' GetString throws on NULL, so a row whose grant columns are NULL makes the calling
            ' method fail with a DALException.
            security.IsGrantRead = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(4)))
            security.IsGrantWrite = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(5)))
            security.IsGrantDelete = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(6)))
        End With
        If loadAllInfos Then
            ' The lookups below use a session obtained from GEDEntite.DALFactory rather than the
            ' Session of this DAL.
            Dim openedSession As DALSession = GEDEntite.DALFactory.OpenSession
            'Je charge les informations relatives à l'utilisateur
            If security.IdUser > 0 Then
                Dim user As UserData = UserData.GetUser(openedSession, String.Empty, security.IdUser, 0, False)
                If user IsNot Nothing Then
                    security.Identite = user.UserName
                    security.TypeIdentite = PermissiveSecurity.IdentiteType.USAGER
                End If
                'Je charge les informations relatives au groupe
            ElseIf security.IdGroup > 0 Then
                Dim group As Groupe = GALMEZA.Weldarex.AlroTo.GED.Groupe.GetGroupeSimple(security.IdGroup, openedSession)
                If group IsNot Nothing Then
                    security.Identite = group.Nom
                    security.TypeIdentite = PermissiveSecurity.IdentiteType.GROUPE
                End If
            End If
            ' The object is loaded for every row when loadAllInfos is True; because the title is
            ' lowercased first, an object titled root in any casing shows the title of the
            ' Convention referenced by its IdConvention instead.
            Dim objetGed As GEDObjet = ObjetSysteme.GetObjetSimple(security.ObjectId, openedSession)
            If objetGed.Titre.ToLower = "root" Then
                Dim conventionObjet As Convention = Convention.GetConvention(objetGed.IdConvention, openedSession)
                security.ObjectTitle = conventionObjet.Titre
            Else
                security.ObjectTitle = objetGed.Titre
            End If
        End If
        Return security
    End Function

#End Region
#Region "Fonctions Spécifiques"

#End Region
End Class
