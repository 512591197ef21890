' Queries User_LogTime, whose rows record a user's logged session with its time, user type,
' session id and GUID. The methods return the full list, one entry matched by user id and GUID,
' the user id behind a GUID, a count per user type, or whether a GUID has any entry. Every command
' uses the inherited Session's connection and is bound to its current transaction. None of the
' methods writes, begins or commits anything. Row reads share
' CreateObjetUserLogTimeFromDataReader, which maps by column position and passes text through
' EncodeString. Failures inside each Try are logged and rethrown as DALException carrying the
' original exception.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.EntityLayer
Public Class MssqlUserLogTimeDAL
    Inherits MssqlObjetDAL
    Implements IUserLogTimeDAL


#Region "   Declarations"

    ''' <summary>
    ''' Template for DALException messages: {0} takes the method name, and the inner exception's
    ''' message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String =
        "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' CreateObjetUserLogTimeFromDataReader depends on this column order, from position 0 (ID)
    ''' through position 5 (UserGUID).
    ''' </summary>
    Private Const SQLFETCHUSERLOGTIME As String = "SELECT ID, UserID, LogInTime,UserType,SessionID,UserGUID FROM User_LogTime"

#End Region

#Region "   Private Members"

    ''' <summary>
    ''' Logger.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()


    ''' <summary>
    ''' Connection owned by the inherited Session; this class never opens or closes it.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlConnection
        Get
            Return Me.Session.Connection
        End Get
    End Property

#End Region

#Region "Publics Functions"

    Public Function GetUserLogTimeList() As UserLogTimeList Implements IUserLogTimeDAL.GetUserLogTimeList

        Dim returnCollection As New UserLogTimeList
        ' The command is prepared outside the Try, so an error while binding it to the transaction
        ' reaches the caller unwrapped rather than as a DALException.
        Dim objCmd As New SqlClient.SqlCommand
        Dim objReader As SqlDataReader = Nothing

        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Me.Session.BindToTransaction(objCmd)
        objCmd.CommandText = SQLFETCHUSERLOGTIME

        Try

            objReader = objCmd.ExecuteReader()

            ' One UserLogTime per row; an empty table yields an empty list.
            While objReader.Read()

                returnCollection.Add(CreateObjetUserLogTimeFromDataReader(objReader))

            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTimeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeList") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

            If (objReader IsNot Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return returnCollection
    End Function

    Public Function GetUserLogTime(ByVal userID As String, ByVal guid As String) As UserLogTime Implements IUserLogTimeDAL.GetUserLogTime
        Dim objLogTime As UserLogTime = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim objCmd As New SqlCommand

        ' A Nothing or empty GUID returns Nothing at once, without building or running a query.
        If String.IsNullOrEmpty(guid) Then
            Return objLogTime
        End If

        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Me.Session.BindToTransaction(objCmd)

        ' Selects the same columns in the same order as SQLFETCHUSERLOGTIME, so the shared
        ' positional mapper still applies. Both the user id and the GUID must match.
        objCmd.CommandText = "SELECT ID, UserID, LogInTime,UserType,SessionID,UserGUID FROM User_LogTime WHERE USERID = @userID AND USERGUID = @guid"
        MssqlCommun.AddParamToCommand(objCmd, "userID", SqlDbType.NVarChar, userID)
        MssqlCommun.AddParamToCommand(objCmd, "guid", SqlDbType.NVarChar, guid)

        Try

            objReader = objCmd.ExecuteReader()

            ' If several rows match, each one overwrites the previous, so the last row read is
            ' returned. With no match, the result stays Nothing.
            While objReader.Read
                objLogTime = CreateObjetUserLogTimeFromDataReader(objReader)
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTime'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogTime") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If


            If (objReader IsNot Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return objLogTime
    End Function

    Public Function GetUserLogged(ByVal userGUID As String) As String Implements IUserLogTimeDAL.GetUserLogged

        Dim idUserLogTime As String = String.Empty
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            ' ExecuteScalar yields the UserID of the first matching row, and CStr converts it to
            ' the returned string.
            objCmd = MssqlCommun.CreateMssqlTextCommand("select UserID from USER_LOGTIME where userguid = @userGUID", Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)

            MssqlCommun.AddParamToCommand(objCmd, "userGUID", SqlDbType.NVarChar, userGUID)

            idUserLogTime = CStr(objCmd.ExecuteScalar())


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogged'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUserLogged") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return idUserLogTime
    End Function

    Public Function GetNbrUsersByType(ByVal typeOfUser As String) As Integer Implements IUserLogTimeDAL.GetNbrUsersByType
        Dim objCmd As New SqlCommand
        Dim numberOfUsers As Integer

        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Me.Session.BindToTransaction(objCmd)

        ' Both sides are lowercased, so the match ignores case: a stored 'Admin' is counted for
        ' 'admin' or 'ADMIN'. typeOfUser must not be Nothing, because ToLower runs before the Try.
        objCmd.CommandText = "SELECT COUNT(*) FROM USER_LOGTIME WHERE lower(USERTYPE) = @userType"

        MssqlCommun.AddParamToCommand(objCmd, "userType", SqlDbType.VarChar, typeOfUser.ToLower)

        Try

            ' COUNT(*) always returns exactly one row, so the scalar is a number, and it is 0 when
            ' no entry matches.
            numberOfUsers = CInt(objCmd.ExecuteScalar())


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrUsersByType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNbrUsersByType") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return numberOfUsers
    End Function

    Public Function isUserConnected(ByVal userGUID As String) As Boolean Implements IUserLogTimeDAL.isUserConnected

        Dim isConnected As Boolean = False
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            ' TOP 1 returns at most one ID. With no match, ExecuteScalar gives Nothing, which CLng
            ' turns into 0, so the method returns False.
            objCmd = MssqlCommun.CreateMssqlTextCommand("select TOP 1 ID as idUserLogTime from USER_LOGTIME where userguid = @userGUID", Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)

            MssqlCommun.AddParamToCommand(objCmd, "userGUID", SqlDbType.NVarChar, userGUID)

            ' Only a positive ID counts as connected.
            If CLng(objCmd.ExecuteScalar()) > 0 Then

                isConnected = True

            End If


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'isUserConnected'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "isUserConnected") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return isConnected
    End Function

#End Region

#Region "   Private Functions"

    Private Function CreateObjetUserLogTimeFromDataReader(ByRef objReader As SqlDataReader) As UserLogTime
        Dim objLogTime As New UserLogTime()

        With objReader
            ' ID is read without a null check. The other five columns are optional, and when one
            ' is NULL its property stays as the new object sets it.
            objLogTime.ID = .GetInt64(0)
            ' Each text column passes through the inherited EncodeString before it is stored on
            ' the entity.
            If Not .IsDBNull(1) Then objLogTime.UserID = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objLogTime.LogInTime = .GetDateTime(2)
            If Not .IsDBNull(3) Then objLogTime.UserType = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objLogTime.SessionID = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objLogTime.UserGUID = EncodeString(.GetString(5))
        End With

        Return objLogTime
    End Function

    ''' <summary>
    ''' Reads an Int32 from the first column of the current row and returns 0 when that column is
    ''' NULL.
    ''' </summary>
    Private Function CreateNombreAdminFromDataReader(ByRef objReader As SqlDataReader) As Integer
        Dim NombreAdmin As Integer = 0

        With objReader
            If Not .IsDBNull(0) Then NombreAdmin = .GetInt32(0)
        End With

        Return NombreAdmin
    End Function

    ''' <summary>
    ''' Same logic as CreateNombreAdminFromDataReader: column 0 as Int32, or 0 for NULL.
    ''' </summary>
    Private Function CreateNombreUserFromDataReader(ByRef objReader As SqlDataReader) As Integer
        Dim nombreUsers As Integer = 0

        With objReader
            If Not .IsDBNull(0) Then nombreUsers = .GetInt32(0)
        End With

        Return nombreUsers
    End Function

#End Region

End Class
