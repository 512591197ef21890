' Stores user tokens in USER_TOKEN, keyed by IDUSAGER. SaveUserToken inserts a token,
' UpdateUserToken replaces it, GetUserToken reads it and DeleteUserToken removes it. Each method
' builds a text command with CreateMssqlTextCommand on the session connection and binds it to the
' session's current transaction, opening none itself. Each failure is logged and rethrown as a
' DALException that names the method.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data.SqlClient

Public Class MssqlUserTokenDAL
    Inherits BaseDAL
    Implements IUserTokenDAL

    ''' <summary>
    ''' Formatted with the failing method's name, followed by the inner exception's message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQLFETCHUSERTOKEN As String = "SELECT ID, IDUSAGER, TOKEN FROM USER_TOKEN"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#Region " IUserTokenDAL "

    Public Sub DeleteUserToken(IdUsager As System.Int64) Implements IUserTokenDAL.DeleteUserToken
        Dim requete As String = "DELETE FROM USER_TOKEN "
        Dim clauseHere As String = "IDUSAGER = @IDUSAGER"

        Dim command As SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(requete, Me.DataSourceConnection)

            ' Statements are only bound to the session transaction. Grouping them, for example a
            ' delete followed by a save, is up to the caller.
            Session.BindToTransaction(command)

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, IdUsager)

            command.CommandText += " WHERE " + clauseHere

            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUserToken") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only the first row read is mapped, and Nothing is returned when the user has no token. There
    ''' is no ORDER BY, so with several rows the server decides which one comes first.
    ''' </summary>
    Public Function GetUserToken(IdUsager As System.Int64) As UserToken Implements IUserTokenDAL.GetUserToken
        Dim returnObject As UserToken = Nothing
        Dim dr As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Dim clauseHere As String = String.Empty

        Try
            command = CreateMssqlTextCommand(SQLFETCHUSERTOKEN, Me.DataSourceConnection)
            Session.BindToTransaction(command)

            clauseHere = " IDUSAGER = @IDUSAGER"
            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, IdUsager)

            command.CommandText += " WHERE " + clauseHere

            dr = command.ExecuteReader()

            If dr.Read Then
                returnObject = CreateUserTokenFromDataReader(dr)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserToken") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            ' The reader is closed in Finally, so it is released on both success and failure.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return returnObject
    End Function

    ''' <summary>
    ''' Rewrites the token of every row belonging to the user. When the user has no row, nothing
    ''' changes and no error is raised, so a first token must go through SaveUserToken.
    ''' </summary>
    Public Function UpdateUserToken(newObject As UserToken) As UserToken Implements IUserTokenDAL.UpdateUserToken
        Dim command As SqlCommand = Nothing
        Dim requete As String = "Update USER_TOKEN SET TOKEN=@TOKEN Where IDUSAGER=@IDUSAGER"
        Try
            command = CreateMssqlTextCommand(requete, Me.DataSourceConnection)

            Session.BindToTransaction(command)
            AddParamToCommand(command, "TOKEN", SqlDbType.VarChar, newObject.Token)
            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, newObject.IdUsager)
            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateUserToken") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return newObject
    End Function

    ''' <summary>
    ''' Inserts a new row. The generated Id is not read back, and the same instance that was passed
    ''' in is returned.
    ''' </summary>
    Public Function SaveUserToken(newObject As UserToken) As UserToken Implements IUserTokenDAL.SaveUserToken
        Dim command As SqlCommand = Nothing
        Dim requete As String = "INSERT INTO USER_TOKEN (IDUSAGER, TOKEN) VALUES (@IDUSAGER, @TOKEN)"

        Try
            command = CreateMssqlTextCommand(requete, Me.DataSourceConnection)

            Session.BindToTransaction(command)

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, newObject.IdUsager)
            AddParamToCommand(command, "TOKEN", SqlDbType.VarChar, newObject.Token)
            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserToken'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserToken") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return newObject
    End Function

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Ordinals follow SQLFETCHUSERTOKEN. There are no IsDBNull checks, so a NULL token makes
    ''' GetString throw, and GetUserToken surfaces that as a DALException.
    ''' </summary>
    Private Shared Function CreateUserTokenFromDataReader(ByRef objReader As SqlDataReader) As UserToken
        Dim returnedObject As New UserToken

        With objReader
            returnedObject.Id = .GetInt64(0)
            returnedObject.IdUsager = .GetInt64(1)
            returnedObject.Token = .GetString(2)
        End With

        Return returnedObject
    End Function

#End Region

End Class
