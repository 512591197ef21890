' Reads, inserts and deletes rows of USER_DELEGATES, which link a user id to a delegate id with an
' optional rank, over the Oracle connection of the inherited Session. GetAllUserDelegate builds
' its WHERE clause from whichever of its two ids are positive, adding one bound parameter per
' condition. SaveUserDelegate inserts one row, and DeleteAllUserDelegate removes all rows owned by
' one user. Every command goes through Session.BindToTransaction and is disposed in a Finally
' block, and errors are logged and rethrown as DALException carrying the method name.
' CreateUserDelegateFromDataReader turns each row read into a UserDelegate, relying on the column
' order of SQLFETCHUSERDELEGATE.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleUserDelegateDAL

    Inherits Commun.DAL.BaseDAL
    Implements IUserDelegateDAL

    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Unfiltered select; positions 0 to 2 of these columns are the ones
    ''' CreateUserDelegateFromDataReader reads.
    ''' </summary>
    Private Const SQLFETCHUSERDELEGATE As String = _
        "SELECT USERID, DELEGATEID, RANK FROM USER_DELEGATES"

    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' CType throws an InvalidCastException if the session's connection is not an
            ' OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' A value of zero or less for either id turns that filter off, so passing 0 for both returns
    ''' every row of the table.
    ''' </summary>
    Public Function GetAllUserDelegate(ByVal userId As Long, ByVal delegateID As Long) As Commun.SortableBindingList(Of UserDelegate) Implements IUserDelegateDAL.GetAllUserDelegate
        Dim list As New Commun.SortableBindingList(Of UserDelegate)
        Dim oraReader As OracleDataReader = Nothing
        Dim oraCmd As OracleCommand = Nothing
        Dim whereCommand As String = String.Empty

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHUSERDELEGATE, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)

            If userId > 0 Then
                whereCommand = " USERID = :USERID"
                OracleCommon.AddParamToCommand(oraCmd, "USERID", OracleDbType.Int64, userId)
            End If

            ' Worked cases: userId 5 with delegateID 0 gives " WHERE  USERID = :USERID"; userId 5
            ' with delegateID 9 gives " WHERE  USERID = :USERID AND  DELEGATEID = :DELEGATEID",
            ' with the parameters added in the same order as their placeholders.
            If delegateID > 0 Then
                ' AND is only inserted when the user condition was already written, so a
                ' delegate-only filter starts cleanly without a leading AND.
                If Not String.IsNullOrEmpty(whereCommand) Then
                    whereCommand &= " AND "
                End If
                whereCommand &= " DELEGATEID = :DELEGATEID"
                OracleCommon.AddParamToCommand(oraCmd, "DELEGATEID", OracleDbType.Int64, delegateID)
            End If

            ' With neither id positive no WHERE keyword is appended, since WHERE followed by an
            ' empty condition would be invalid SQL.
            If Not String.IsNullOrEmpty(whereCommand) Then
                oraCmd.CommandText &= " WHERE " & whereCommand
            End If
            oraReader = oraCmd.ExecuteReader()

            While oraReader.Read()
                list.Add(CreateUserDelegateFromDataReader(oraReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUserDelegate'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllUserDelegate") & ex.Message, ex)
        Finally
            If oraReader IsNot Nothing Then
                ' Always close reader
                If Not oraReader.IsClosed Then
                    oraReader.Close()
                    oraReader.Dispose()
                End If
            End If

            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Inserts one row with all three values bound and returns the same instance that was passed
    ''' in; nothing is read back from the database.
    ''' </summary>
    Public Function SaveUserDelegate(ByVal newObject As UserDelegate) As UserDelegate Implements IUserDelegateDAL.SaveUserDelegate
        Dim sqlQuery As String = _
        "INSERT INTO USER_DELEGATES (USERID, DELEGATEID, RANK) VALUES (:USERID, :DELEGATEID, :RANK)"

        Dim oraCmd As OracleCommand = Nothing

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)

            OracleCommon.AddParamToCommand(oraCmd, "USERID", OracleDbType.Int64, newObject.UserId)
            OracleCommon.AddParamToCommand(oraCmd, "DELEGATEID", OracleDbType.Int64, newObject.DelegateID)
            OracleCommon.AddParamToCommand(oraCmd, "RANK", OracleDbType.Int64, newObject.Rank)
            oraCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserDelegate'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveUserDelegate") & ex.Message, ex)
        Finally
            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If
        End Try

        Return newObject
    End Function

    ''' <summary>
    ''' Removes every link where the user is the owner (USERID), not rows where that id appears as
    ''' DELEGATEID; Oracle accepts DELETE without FROM.
    ''' </summary>
    Public Sub DeleteAllUserDelegate(ByVal userId As Long) Implements IUserDelegateDAL.DeleteAllUserDelegate
        Dim sqlQuery As String = "DELETE USER_DELEGATES "
        Dim selectQuery As String = "USERID = :USERID"
        Dim oraCmd As OracleCommand = Nothing

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)
            OracleCommon.AddParamToCommand(oraCmd, "USERID", OracleDbType.Int64, userId)
            oraCmd.CommandText += " WHERE " & selectQuery
            oraCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUserDelegate'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllUserDelegate") & ex.Message, _
                ex)
        Finally
            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' USERID and DELEGATEID must be non-null or GetInt64 throws; a NULL RANK is skipped, leaving
    ''' Rank at the value a new UserDelegate starts with.
    ''' </summary>
    Private Shared Function CreateUserDelegateFromDataReader(ByRef objReader As OracleDataReader) As UserDelegate
        Dim userDeleg As New UserDelegate
        With objReader
            userDeleg.UserId = .GetInt64(0)
            userDeleg.DelegateID = .GetInt64(1)
            If Not .IsDBNull(2) Then
                userDeleg.Rank = .GetInt64(2)
            End If
        End With
        Return userDeleg
    End Function

End Class
