' Reads and writes PERMISSIVESECURITY rows through the Oracle connection of the inherited DAL
' session. Each row grants read, write and delete flags on one object to a user or to a group.
' Every command is bound through the session before it runs, and every failure is logged and
' rethrown as a DALException that names the command. A user or group id of zero is written as
' NULL, and a NULL is read back by leaving the field unassigned, so the two directions agree. All
' reads share one row mapper, which can also resolve display names through a separately opened
' session, and the permission check looks for matching rows on an object or on its parent.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports System.Runtime.InteropServices

Public Class OraclePermissiveSecurityDAL
    Inherits BaseDAL
    Implements IPermissiveSecurityDAL

#Region "Variables"

    ''' <summary>
    ''' Format template whose {0} receives the command name; each catch block appends the caught
    ''' exception's message to the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Shared by all instances, so each logged error goes to the same logger whichever DAL instance
    ''' raised it.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' The fetch methods declare local constants with this same name, and inside those methods the
    ''' local constant takes precedence over this one.
    ''' </summary>
    Private Const SQLFETCHSECURITY As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE FROM PERMISSIVESECURITY "
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' DirectCast raises InvalidCastException if the session's connection is not an
    ''' OracleConnection, so this class only works with sessions opened on Oracle.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Fonctions dba"

    ''' <summary>
    ''' Inserts a new row and copies the generated ID back onto the object it was given, which it
    ''' then returns. Unlike the update, it never opens or commits a transaction itself.
    ''' </summary>
    Private Function SavePermissiveSecurity(newObject As PermissiveSecurity) As PermissiveSecurity Implements IPermissiveSecurityDAL.SavePermissiveSecurity
        ' Written as an anonymous PL/SQL block so that RETURNING ... INTO can hand the generated
        ' ID back through the output parameter :rID.
        Const SQLINSERTNEWSECURITY As String = " DECLARE id NUMBER(16); BEGIN  INSERT INTO PERMISSIVESECURITY (OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE) " &
            "VALUES (:objectId, :idUser, :idGroup, :grantRead, :grantWrite, :grantdelete) returning ID into :rID; END; "

        Dim cmd As OracleCommand = Nothing

        Dim newId As Long = 0

        Try
            With newObject

                cmd = OracleCommon.CreateOracleTextCommand(SQLINSERTNEWSECURITY, DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' Parameters are bound by position here because BindByName is left at its default.
                ' The calls must therefore follow the placeholder order: objectId, idUser,
                ' idGroup, the three grants and then rID.
                OracleCommon.AddParamToCommand(cmd, "objectid", OracleDbType.Int64, .ObjectId)
                ' A zero id means "no user" and is stored as NULL, so a group-only grant is saved
                ' with IDUSER NULL.
                If .IdUser = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "iduser", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "iduser", OracleDbType.Int64, .IdUser)
                End If
                If .IdGroup = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, .IdGroup)
                End If
                ' The grant columns are text flags; the permission query later compares them with
                ' '1'.
                OracleCommon.AddParamToCommand(cmd, "grantread", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantRead))
                OracleCommon.AddParamToCommand(cmd, "grantwrite", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantWrite))
                OracleCommon.AddParamToCommand(cmd, "grantdelete", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantDelete))

                Dim outparam As New OracleParameter
                outparam.OracleDbType = OracleDbType.Int64
                outparam.ParameterName = "rID"
                outparam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(outparam)

                cmd.ExecuteNonQuery()

                ' The output value is parsed through its string form into a Long. For example, a
                ' generated ID of 42 becomes newObject.ID = 42.
                newId = Long.Parse(outparam.Value.ToString)
                newObject.ID = newId

            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SavePermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SavePermissiveSecurity") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return newObject
    End Function

    ''' <summary>
    ''' Rewrites every column of the row with the given ID. When the session has no transaction
    ''' it opens its own, commits on success and rolls back on failure; inside a caller's
    ''' transaction, commit and rollback are left to the caller.
    ''' </summary>
    Private Sub UpdatePermissiveSecurity(ByVal newObject As PermissiveSecurity) Implements IPermissiveSecurityDAL.UpdatePermissiveSecurity
        ' The constant's name says insert, but the statement is an UPDATE that rewrites all six
        ' data columns of the row matched by ID.
        Const SQLINSERTNEWSECURITY As String = "UPDATE PERMISSIVESECURITY SET " &
            "GRANTREAD = :grantread, " &
            "GRANTWRITE = :grantwrite, " &
            "GRANTDELETE = :grantdelete, " &
            "OBJECTID=:objectid, " &
            "IDUSER=:iduser, " &
            "IDGROUP=:idgroup " &
            "WHERE ID=:id"

        Dim cmd As OracleCommand = Nothing

        Dim deleteLocalTransaction As Boolean = False
        ' The transaction is begun before the Try block, so an error raised by BeginTransaction
        ' itself is not wrapped in a DALException.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            deleteLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With newObject
                cmd = OracleCommon.CreateOracleTextCommand(SQLINSERTNEWSECURITY, DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' Bound by position as well, so the order must match the SET clause: the three
                ' grants, objectid, iduser, idgroup and finally the id of the WHERE clause.
                OracleCommon.AddParamToCommand(cmd, "grantread", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantRead))
                OracleCommon.AddParamToCommand(cmd, "grantwrite", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantWrite))
                OracleCommon.AddParamToCommand(cmd, "grantdelete", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsGrantDelete))
                OracleCommon.AddParamToCommand(cmd, "objectid", OracleDbType.Int64, .ObjectId)
                If .IdUser = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "iduser", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "iduser", OracleDbType.Int64, .IdUser)
                End If
                If .IdGroup = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "idgroup", OracleDbType.Int64, .IdGroup)
                End If
                OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, .ID)

                ' If no row has this ID, no error is raised; the command simply changes nothing.
                cmd.ExecuteNonQuery()

                If deleteLocalTransaction = True Then
                    Session.CommitTransaction()
                End If
            End With

        Catch ex As Exception

            If deleteLocalTransaction = True Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatePermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatePermissiveSecurity") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes by primary key inside whatever transaction the session holds, and opens none of its
    ''' own. An unknown ID deletes nothing and raises no error.
    ''' </summary>
    Private Sub DeletePermissiveSecurity(ByVal id As Long) Implements IPermissiveSecurityDAL.DeletePermissiveSecurity
        Const SQLDELETESECURITY As String = "DELETE FROM PERMISSIVESECURITY WHERE ID = :id"
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(SQLDELETESECURITY, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, id)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeletePermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeletePermissiveSecurity") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns every grant attached to one object, in the order the database yields them. The list
    ''' is empty, not Nothing, when the object has no rows.
    ''' </summary>
    Private Function GetAllPermissiveSecurity(idObject As Long, loadAllInfos As Boolean) As PermissiveSecurityList Implements IPermissiveSecurityDAL.GetAllPermissiveSecurity
        Dim OracleCommand As OracleCommand = Nothing
        Dim OracleCmdReader As OracleDataReader = Nothing

        Dim securities As New PermissiveSecurityList

        Const SQLFETCHSECURITY As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE FROM PERMISSIVESECURITY " &
            " WHERE OBJECTID = :idObject"

        Try
            OracleCommand = New OracleCommand()
            OracleCommand.CommandType = CommandType.Text
            OracleCommand.Connection = DataSourceConnection
            ' The command is bound through the session before it executes, so the read runs under
            ' the same session state as any write made on it.
            Session.BindToTransaction(OracleCommand)

            OracleCommand.CommandText = SQLFETCHSECURITY

            'parametres
            OracleCommon.AddParamToCommand(OracleCommand, "idObject", OracleDbType.Int64, idObject)

            'recuperation des donnees
            OracleCmdReader = OracleCommand.ExecuteReader()

            'inscription des donnees dans la liste
            While OracleCmdReader.Read
                ' With loadAllInfos set, the mapper makes extra lookups for each row, so the cost
                ' grows with the number of grants.
                securities.Add(CreatePermissiveSecurityFromDataReader(OracleCmdReader, loadAllInfos))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllPermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllPermissiveSecurity") + ex.Message, ex)
        Finally
            If OracleCommand IsNot Nothing Then
                OracleCommand.Dispose()
            End If
            ' The reader is closed only if it is still open; the check protects against closing it
            ' twice.
            If OracleCmdReader IsNot Nothing AndAlso OracleCmdReader.IsClosed = False Then
                OracleCmdReader.Close()
                OracleCmdReader.Dispose()
            End If
        End Try
        Return securities
    End Function


    ''' <summary>
    ''' Looks up a single row by its ID. When no row matches, the method returns the freshly
    ''' constructed empty PermissiveSecurity rather than Nothing, so callers cannot tell "not found"
    ''' from the object alone.
    ''' </summary>
    Private Function GetPermissiveSecurity(idSecurity As Long, loadAllInfos As Boolean) As PermissiveSecurity Implements IPermissiveSecurityDAL.GetPermissiveSecurity
        Dim OracleCommand As OracleCommand = Nothing
        Dim OracleCmdReader As OracleDataReader = Nothing

        Dim security As New PermissiveSecurity

        Const SQLFETCHSECURITY As String = "SELECT ID, OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE FROM PERMISSIVESECURITY " &
            " WHERE ID = :idSecurity"

        Try
            OracleCommand = New OracleCommand()
            OracleCommand.CommandType = CommandType.Text
            OracleCommand.Connection = DataSourceConnection
            Session.BindToTransaction(OracleCommand)

            OracleCommand.CommandText = SQLFETCHSECURITY

            'parametres
            OracleCommon.AddParamToCommand(OracleCommand, "idSecurity", OracleDbType.Int64, idSecurity)

            'recuperation des donnees
            OracleCmdReader = OracleCommand.ExecuteReader()

            'lecture de la ligne trouvée
            If OracleCmdReader.Read Then
                security = CreatePermissiveSecurityFromDataReader(OracleCmdReader, loadAllInfos)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllPermissiveSecurity'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllPermissiveSecurity") + ex.Message, ex)
        Finally
            If OracleCommand IsNot Nothing Then
                OracleCommand.Dispose()
            End If
            If OracleCmdReader IsNot Nothing AndAlso OracleCmdReader.IsClosed = False Then
                OracleCmdReader.Close()
                OracleCmdReader.Dispose()
            End If
        End Try
        Return security
    End Function

    ''' <summary>
    ''' Returns True when the user, or any of the given groups, holds the requested flag on the
    ''' object or on its parent. The permission codes are 1 for read, 2 for write and 4 for delete;
    ''' any other value adds no flag test, so any row for the identity counts.
    ''' </summary>
    Private Function HasPermissiveSecurityPermission(idObjet As Long, idParent As Long, idUser As Long, groupIds As List(Of Long), permission As Long) As Boolean Implements IPermissiveSecurityDAL.HasPermissiveSecurityPermission
        Dim OracleCmdReader As OracleDataReader = Nothing
        Dim OracleCommand As OracleCommand = Nothing

        Const SQLFETCHSECURITY As String = "SELECT ID FROM PERMISSIVESECURITY WHERE OBJECTID=:idObjet "
        Const SQLFETCHSECURITY2 As String = "SELECT ID FROM PERMISSIVESECURITY WHERE OBJECTID=:idParent "
        Try
            OracleCommand = New OracleCommand()
            OracleCommand.CommandType = CommandType.Text
            ' :idUser appears once in each half of the union, so the parameters are bound by name.
            OracleCommand.BindByName = True
            OracleCommand.Connection = DataSourceConnection
            Session.BindToTransaction(OracleCommand)

            OracleCommand.CommandText = SQLFETCHSECURITY
            Dim filter As String = "AND (IDUSER=:idUser "

            If groupIds.Count > 0 Then
                filter += "OR "
                For Each groupId As Long In groupIds
                    ' Group ids are Long values written straight into the SQL text, while the
                    ' object, parent and user ids go through bind parameters.
                    filter &= "IDGROUP=" & groupId & " OR "
                Next
                ' Strips the trailing "OR " left by the loop. With groups 5 and 7 the text "AND
                ' (IDUSER=:idUser OR IDGROUP=5 OR IDGROUP=7 OR " becomes "... IDGROUP=7 )".
                filter = filter.Remove(filter.Length - 3, 3) + ")"
            Else
                filter += ")"
            End If

            If permission = 1 Then
                filter += " AND GRANTREAD = '1'"
            ElseIf permission = 2 Then
                filter += " AND GRANTWRITE = '1'"
            ElseIf permission = 4 Then
                filter += " AND GRANTDELETE = '1'"
            End If

            'on ne veut qu'une ligne, car il suffit que l'user ait
            'la permission dans une condition pour avoir la permission
            filter += " AND ROWNUM = 1"

            ' The same filter, including ROWNUM = 1, is applied to each half of the union. The
            ' result therefore holds at most one row for the object and one for the parent.
            OracleCommand.CommandText = SQLFETCHSECURITY & filter & " UNION ALL " & SQLFETCHSECURITY2 & filter

            'parametres
            OracleCommon.AddParamToCommand(OracleCommand, "idObjet", OracleDbType.Int64, idObjet)
            OracleCommon.AddParamToCommand(OracleCommand, "idUser", OracleDbType.Int64, idUser)
            OracleCommon.AddParamToCommand(OracleCommand, "idParent", OracleDbType.Int64, idParent)

            'recuperation des donnees
            OracleCmdReader = OracleCommand.ExecuteReader()
            ' HasRows is enough here, since the row contents are never read; any single match in
            ' either half grants the permission.
            If OracleCmdReader.HasRows Then
                Return True
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasPermissiveSecurityPermission'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasPermissiveSecurityPermission") + ex.Message, ex)
        Finally
            If OracleCommand IsNot Nothing Then
                OracleCommand.Dispose()
            End If
            If OracleCmdReader IsNot Nothing AndAlso OracleCmdReader.IsClosed = False Then
                OracleCmdReader.Close()
                OracleCmdReader.Dispose()
            End If
        End Try
        ' This is reached only when neither half matched. The Finally block above also runs on the
        ' early Return True.
        Return False
    End Function

    ''' <summary>
    ''' Maps the current reader row by column position. Ordinals 0 to 6 must stay in the order ID,
    ''' OBJECTID, IDUSER, IDGROUP, GRANTREAD, GRANTWRITE, GRANTDELETE used by both fetch queries.
    ''' </summary>
    Private Shared Function CreatePermissiveSecurityFromDataReader(ByRef objReader As OracleDataReader, loadAllInfos As Boolean) As PermissiveSecurity
        Dim security As New PermissiveSecurity

        With objReader
            security.ID = .GetInt64(0)
            security.ObjectId = .GetInt64(1)
            ' A NULL IDUSER or IDGROUP is skipped, so the field keeps whatever value a new
            ' PermissiveSecurity starts with.
            If Not .IsDBNull(2) Then
                security.IdUser = .GetInt64(2)
            End If
            If Not .IsDBNull(3) Then
                security.IdGroup = .GetInt64(3)
            End If

            ' Each grant column is read as a string, passed through BaseDAL.EncodeString and then
            ' converted to a Boolean.
            security.IsGrantRead = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(4)))
            security.IsGrantWrite = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(5)))
            security.IsGrantDelete = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(6)))

        End With

        If loadAllInfos Then
            ' The lookups run on a new session from the DAL factory, not on this instance's
            ' session, and one such session is opened for each row mapped with loadAllInfos.
            Dim tempSession As DALSession = GEDEntite.DALFactory.OpenSession()

            'récupérer le nom de l'identité
            If security.IdUser > 0 Then
                Dim user As UserData = UserData.GetUser(tempSession, String.Empty, security.IdUser, 0, False)
                If user IsNot Nothing Then
                    security.Identite = user.UserName
                    security.TypeIdentite = PermissiveSecurity.IdentiteType.USAGER
                End If
            ElseIf security.IdGroup > 0 Then
                Dim group As Groupe = Groupe.GetGroupeSimple(security.IdGroup, tempSession)

                If group IsNot Nothing Then
                    security.Identite = group.Nom
                    security.TypeIdentite = PermissiveSecurity.IdentiteType.GROUPE
                End If
            End If

            'récupérer le titre de l'objet associé
            Dim obj As GEDObjet = ObjetSysteme.GetObjetSimple(security.ObjectId, tempSession)

            'Contournement du bug sur les objet de type "root"
            If obj.Titre.ToLower = "root" Then
                ' When the object's title is "root" in any letter case, the displayed title comes
                ' from the object's Convention rather than from the object itself.
                Dim root As Convention = Convention.GetConvention(obj.IdConvention, tempSession)
                security.ObjectTitle = root.Titre
            Else
                security.ObjectTitle = obj.Titre
            End If

        End If


        Return security
    End Function


#End Region

End Class
