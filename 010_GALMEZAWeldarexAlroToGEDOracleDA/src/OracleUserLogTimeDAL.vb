' Queries the USER_LOGTIME table, whose rows hold a user id, login time, user type, session id and
' user GUID, over the Oracle connection of the Session inherited through OracleObjetDAL. The
' public methods list all rows, fetch the row matching a user id and GUID, look up the user id for
' a GUID, count the rows of a user type and test whether a GUID has any row. Each builds a text
' command, passes it to Session.BindToTransaction, executes it and disposes it in Finally.
' Failures raised inside the Try are logged and rethrown as DALException. Row mapping is done by
' CreateObjetUserLogTimeFromDataReader, which reads columns by position in the order of
' SQLFETCHUSERLOGTIME.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleUserLogTimeDAL

    Inherits OracleObjetDAL
    Implements IUserLogTimeDAL

    Private Const ERRORMESSAGE As String = _
       "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Positions 0 to 5 of this column list are the ones CreateObjetUserLogTimeFromDataReader
    ''' reads; GetUserLogTime repeats the same list with its own WHERE clause, so both must keep
    ''' this order.
    ''' </summary>
    Private Const SQLFETCHUSERLOGTIME As String = _
        "SELECT ID, UserID, LogInTime, UserType, SessionID,UserGUID FROM User_LogTime"

    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' Returns every log row with no filter; an empty table gives an empty list.
    ''' </summary>
    Public Function GetUserLogTimeList() As UserLogTimeList Implements IUserLogTimeDAL.GetUserLogTimeList
        Dim listLogTime As New UserLogTimeList
        Dim cmd As New OracleCommand
        Dim odr As OracleDataReader = Nothing

        ' Command set-up runs before the Try, so an exception raised here or by
        ' Session.BindToTransaction is neither logged nor wrapped in a DALException.
        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHUSERLOGTIME
        Try
            odr = cmd.ExecuteReader()
            Do While odr.Read = True
                listLogTime.Add(CreateObjetUserLogTimeFromDataReader(odr))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTimeList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetUserLogTimeList") & ex.Message,
                ex)
        Finally
            If odr IsNot Nothing Then
                If Not odr.IsClosed Then
                    odr.Close()
                    odr.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return listLogTime
    End Function

    ''' <summary>
    ''' An empty or Nothing guid skips the query entirely and returns Nothing. If several rows
    ''' match, the loop keeps overwriting objLogTime, so the last row read is returned, and no
    ''' matching row also gives Nothing.
    ''' </summary>
    Public Function GetUserLogTime(ByVal userID As String, ByVal guid As String) As UserLogTime Implements IUserLogTimeDAL.GetUserLogTime
        Dim objLogTime As UserLogTime = Nothing
        Dim cmd As New OracleCommand
        Dim odr As OracleDataReader = Nothing

        If Not String.IsNullOrEmpty(guid) Then
            cmd.CommandType = Data.CommandType.Text
            cmd.Connection = Me.DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandText = "SELECT ID, UserID, LogInTime, UserType, SessionID,UserGUID FROM User_LogTime WHERE USERID = :userID AND USERGUID = :guid"

            ' Both values are bound as Varchar2 in the same order as their placeholders appear in
            ' the text, so the binding matches whether it is done by position or by name.
            OracleCommon.AddParamToCommand(cmd, "userID", OracleDbType.Varchar2, userID)
            OracleCommon.AddParamToCommand(cmd, "guid", OracleDbType.Varchar2, guid)

            Try
                odr = cmd.ExecuteReader()

                Do While odr.Read
                    objLogTime = CreateObjetUserLogTimeFromDataReader(odr)
                Loop
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogTime'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetUserLogTime") & ex.Message,
                    ex)
            Finally
                If odr IsNot Nothing Then
                    If Not odr.IsClosed Then
                        odr.Close()
                        odr.Dispose()
                    End If
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If

        Return objLogTime
    End Function

    ''' <summary>
    ''' Returns the USERID of the first row matching the GUID as ExecuteScalar reports it; with no
    ''' matching row ExecuteScalar yields Nothing, which replaces the empty-string default.
    ''' </summary>
    Public Function GetUserLogged(userGUID As String) As String Implements IUserLogTimeDAL.GetUserLogged
        Dim userID = String.Empty
        Dim cmd As OracleCommand = Nothing
        Dim sql = "select UserID  from USER_LOGTIME where userguid = :userGUID"

        Try
            cmd = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "userGUID", OracleDbType.Varchar2, userGUID)

            ' Réccupération de la valeur
            userID = cmd.ExecuteScalar()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUserLogged'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetUserLogged") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return userID
    End Function

    ''' <summary>
    ''' Counts rows whose USERTYPE matches without regard to case, since both sides are lowered;
    ''' "Admin" counts rows stored as "ADMIN" or "admin". typeOfUser must not be Nothing, because
    ''' ToLower runs before the Try and its exception would not be wrapped.
    ''' </summary>
    Public Function GetNbrUsersByType(ByVal typeOfUser As String) As Integer Implements IUserLogTimeDAL.GetNbrUsersByType
        Dim nbrOfUsers As Integer
        Dim cmd As New OracleCommand
        Dim sql = "SELECT COUNT(*) FROM USER_LOGTIME WHERE lower(USERTYPE) = :userType"

        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = sql
        OracleCommon.AddParamToCommand(cmd, "userType", OracleDbType.Varchar2, typeOfUser.ToLower)
        Try
            ' COUNT(*) always yields exactly one row, so the scalar is never Nothing; the Oracle
            ' number is converted implicitly to Integer.
            nbrOfUsers = cmd.ExecuteScalar()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrUsersByType'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetNbrUsersByType") & ex.Message,
                ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return nbrOfUsers
    End Function

    ''' <summary>
    ''' A GUID counts as connected as soon as one row carries it with an ID above zero; rownum = 1
    ''' limits the query to a single row.
    ''' </summary>
    Public Function isUserConnected(ByVal userGUID As String) As Boolean Implements IUserLogTimeDAL.isUserConnected
        Dim isConnected As Boolean = False
        Dim cmd As OracleCommand = Nothing
        Dim sql As String = "select ID as idUserLogTime from USER_LOGTIME where userguid = :userGUID and rownum = 1"

        Try
            cmd = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "userGUID", OracleDbType.Varchar2, userGUID)

            Dim idUserLogTime As Long
            ' Réccupération id lors du login
            idUserLogTime = CType(cmd.ExecuteScalar(), Long)
            If idUserLogTime > 0 Then
                isConnected = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'isUserConnected'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "isUserConnected") & ex.Message,
                ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return isConnected
    End Function

    ''' <summary>
    ''' Only ID is read without a null check; every other column is copied only when not NULL, and
    ''' the string columns pass through BaseDAL.EncodeString before being stored.
    ''' </summary>
    Private Function CreateObjetUserLogTimeFromDataReader(ByRef objReader As OracleDataReader) As UserLogTime
        Dim objLogTime As New UserLogTime
        With objReader
            objLogTime.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then
                objLogTime.UserID = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                objLogTime.LogInTime = .GetDateTime(2)
            End If
            If Not .IsDBNull(3) Then
                objLogTime.UserType = Commun.DAL.BaseDAL.EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                objLogTime.SessionID = Commun.DAL.BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                objLogTime.UserGUID = Commun.DAL.BaseDAL.EncodeString(.GetString(5))
            End If
        End With
        Return objLogTime
    End Function

    ''' <summary>
    ''' Reads column 0 of the current row as a Decimal and converts it to Int32, with NULL giving 0;
    ''' a count of 3 comes back as Decimal 3 and returns 3.
    ''' </summary>
    Private Function CreateNombreAdminFromDataReader(ByRef objReader As OracleDataReader) As Integer
        Dim nbrOfAdmins As Integer = 0
        With objReader
            If Not .IsDBNull(0) Then
                nbrOfAdmins = Convert.ToInt32(.GetDecimal(0))
            End If
        End With
        Return nbrOfAdmins
    End Function

    ''' <summary>
    ''' Same conversion as CreateNombreAdminFromDataReader: NULL gives 0, and a value beyond the
    ''' Int32 range makes Convert.ToInt32 throw an OverflowException.
    ''' </summary>
    Private Function CreateNombreUserFromDataReader(ByRef objReader As OracleDataReader) As Integer
        Dim nbrOfUsers As Integer = 0
        With objReader
            If Not .IsDBNull(0) Then
                nbrOfUsers = Convert.ToInt32(.GetDecimal(0))
            End If
        End With
        Return nbrOfUsers
    End Function

    ''' <summary>
    ''' Used by every method here; CType throws an InvalidCastException if the session's connection
    ''' is not an OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

End Class
