' Reads and writes user tokens in the Oracle table USER_TOKEN, keyed by the user ID IDUSAGER.
' Unlike the object-based DAL classes, this one derives from BaseDAL and builds each command with
' OracleCommon.CreateOracleTextCommand before binding it to the session's current transaction.
' None of these methods begins, commits or rolls back a transaction, so combining several calls
' into one atomic unit is the caller's job. Failures are logged and rethrown as DALException with
' the method name and the inner message.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Classe d'accès à données permettant de persister un UserToken
''' </summary>
''' <remarks></remarks>
Public Class OracleUserTokenDAL
    Inherits BaseDAL
    Implements IUserTokenDAL


#Region "Declarations"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute " & _
                                   "the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order, ID then IDUSAGER then TOKEN, is what CreateUserTokenFromDataReader reads
    ''' by index.
    ''' </summary>
    Private Const SQLFETCHUSERTOKEN As String = "SELECT ID, IDUSAGER, TOKEN FROM USER_TOKEN"
    ''' <summary>
    ''' Shared by every instance of the class, so all token operations log through one logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Properties"

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The session's connection must be an OracleConnection, or this cast throws.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Supprimer un UserToken
    ''' </summary>
    ''' <param name="IdUsager"></param>
    ''' <remarks></remarks>
    Public Sub DeleteUserToken(ByVal IdUsager As Long) Implements IUserTokenDAL.DeleteUserToken

        ' The WHERE clause is appended at the point of execution, so the final text is "DELETE
        ' FROM USER_TOKEN  WHERE IDUSAGER = :IDUSAGER".
        Dim sql As String = "DELETE FROM USER_TOKEN "
        Dim whereClause As String = "IDUSAGER = :IDUSAGER"

        Dim cmd As OracleCommand = Nothing

        Try

            cmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, IdUsager)
            cmd.CommandText &= " WHERE " & whereClause

            ' Deletes every row for the user. When the user has no row, the statement affects
            ' nothing and no error is raised.
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUserToken") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Récupère le token associé à un usager
    ''' </summary>
    ''' <param name="IdUsager"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserToken(ByVal IdUsager As Long) As UserToken Implements IUserTokenDAL.GetUserToken

        Dim objUserToken As UserToken = Nothing

        Dim reader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Dim whereClause As String = String.Empty

        Try

            cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHUSERTOKEN, DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' Gives the final text "SELECT ID, IDUSAGER, TOKEN FROM USER_TOKEN WHERE  IDUSAGER =
            ' :IDUSAGER".
            whereClause = " IDUSAGER = :IDUSAGER"
            OracleCommon.AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, IdUsager)

            cmd.CommandText &= " WHERE " & whereClause

            reader = cmd.ExecuteReader()

            ' Only the first row read is mapped; when the user has no token, Nothing is returned.
            If reader.Read Then
                objUserToken = CreateUserTokenFromDataReader(reader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserToken") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            If reader IsNot Nothing Then If (reader.IsClosed = False) Then reader.Close()
        End Try

        Return objUserToken

    End Function

    ''' <summary>
    ''' Mettre à jour un UserToken
    ''' </summary>
    ''' <param name="newObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateUserToken(ByVal newObject As UserToken) As UserToken Implements IUserTokenDAL.UpdateUserToken
        ' Changes only TOKEN for every row of the user and never inserts, so a user with no row
        ' stays without one. SaveUserToken is the method that creates the row.
        Dim sql As String = "Update USER_TOKEN SET TOKEN=:TOKEN Where IDUSAGER=:IDUSAGER"
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' The parameters are added in the same order as their placeholders appear in the SQL
            ' text.
            OracleCommon.AddParamToCommand(cmd, "TOKEN", OracleDbType.Varchar2, newObject.Token)
            OracleCommon.AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, newObject.IdUsager)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateUserToken") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        ' Returns the same instance that was passed in; nothing is read back from the database.
        Return newObject
    End Function

    ''' <summary>
    ''' Sauvegarder un UserToken
    ''' </summary>
    ''' <param name="newObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveUserToken(ByVal newObject As UserToken) As UserToken Implements IUserTokenDAL.SaveUserToken
        ' The ID column is not in the INSERT, and the returned object's Id is left as the caller
        ' set it.
        Dim sql As String = "INSERT INTO USER_TOKEN (IDUSAGER, TOKEN) VALUES (:IDUSAGER, :TOKEN)"
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "IDUSAGER", OracleDbType.Int64, newObject.IdUsager)
            OracleCommon.AddParamToCommand(cmd, "TOKEN", OracleDbType.Varchar2, newObject.Token)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserToken") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return newObject

    End Function

    ''' <summary>
    ''' Every column is read without a DBNull check, so a null IDUSAGER or TOKEN makes the getter
    ''' throw. The token is not passed through EncodeString, unlike the strings read by the other
    ''' readers.
    ''' </summary>
    Private Shared Function CreateUserTokenFromDataReader(ByRef objReader As OracleDataReader) As UserToken
        Dim objUserToken As New UserToken
        With objReader
            objUserToken.Id = .GetInt64(0)
            objUserToken.IdUsager = .GetInt64(1)
            objUserToken.Token = .GetString(2)
        End With
        Return objUserToken
    End Function

#End Region

End Class
