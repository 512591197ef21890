' Reads, inserts and deletes rows of USER_DELEGATES, where each row pairs a user id with a
' delegate id and an optional rank. The rows are accessed through the connection held by the
' inherited Session. Every public method builds a text command through MssqlCommun and binds it to
' the session's current transaction before executing it. Any exception is logged and rethrown as a
' DALException. The read path maps each row through CreateUserDelegateFromDataReader, whose column
' positions follow the SELECT constant. No method here begins or commits a transaction, so the
' caller decides where the work is committed.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.EntityLayer
Public Class MssqlUserDelegateDAL
    Inherits BaseDAL
    Implements IUserDelegateDAL

#Region "Declarations"

    ''' <summary>
    ''' Template for DALException messages: {0} receives the method name, and the inner exception's
    ''' message is appended after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String =
        "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' CreateUserDelegateFromDataReader reads columns by index in this order: 0 USERID, 1
    ''' DELEGATEID, 2 RANK. Reordering them breaks the mapping. GetAllUserDelegate may append a
    ''' WHERE clause to this text at run time.
    ''' </summary>
    Private Const SQLFETCHUSERDELEGATE As String = "SELECT USERID, DELEGATEID, RANK FROM USER_DELEGATES"

#End Region

#Region "Private Members"

    ''' <summary>
    ''' Logger.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()


    ''' <summary>
    ''' Connection owned by the inherited Session; commands in this class borrow it and never open
    ''' or close it.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlConnection
        Get
            Return Me.Session.Connection
        End Get
    End Property

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Return all UserDelegate object's from a data source. The objects are filtered by userId and delegateID if needed.
    ''' </summary>
    ''' <param name="userId">the userID to filter with</param>
    ''' <param name="delegateID">the delegateID to filter with</param>
    ''' <returns>A list containing every object</returns>
    ''' <remarks></remarks>
    Public Function GetAllUserDelegate(ByVal userId As Long, ByVal delegateID As Long) As SortableBindingList(Of UserDelegate) Implements IUserDelegateDAL.GetAllUserDelegate
        Dim returnCollection = New SortableBindingList(Of UserDelegate)()
        Dim objReader As SqlDataReader = Nothing
        Dim objCmd As SqlCommand = Nothing
        ' Collects the filter conditions and stays empty when neither id is positive, in which
        ' case no WHERE clause is appended and every row is returned.
        Dim strWhere As String = String.Empty

        Try

            objCmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHUSERDELEGATE, Me.DataSourceConnection)

            ' Binding comes before execution so the command joins whatever transaction the session
            ' currently has open.
            Me.Session.BindToTransaction(objCmd)

            ' A zero or negative id means no filter on that column. Example: GetAllUserDelegate(5,
            ' 0) gives the condition " USERID = @USERID" and returns every delegate of user 5.
            If (userId > 0) Then
                strWhere = " USERID = @USERID"
                MssqlCommun.AddParamToCommand(objCmd, "USERID", SqlDbType.BigInt, userId)
            End If

            If (delegateID > 0) Then
                ' AND is inserted only when the user condition already exists. For (5, 8) the
                ' clause becomes " USERID = @USERID AND  DELEGATEID = @DELEGATEID"; for (0, 8) it
                ' holds only the delegate condition.
                If Not String.IsNullOrEmpty(strWhere) Then strWhere += " AND "

                strWhere += " DELEGATEID = @DELEGATEID"
                MssqlCommun.AddParamToCommand(objCmd, "DELEGATEID", SqlDbType.BigInt, delegateID)
            End If

            If Not String.IsNullOrEmpty(strWhere) Then

                ' Parameters were attached before the text was extended; they are matched by name,
                ' so this order is harmless.
                objCmd.CommandText += " WHERE " + strWhere

            End If

            objReader = objCmd.ExecuteReader()

            ' Each row becomes one UserDelegate; when no row matches, the method returns an empty
            ' list rather than Nothing.
            While objReader.Read
                returnCollection.Add(CreateUserDelegateFromDataReader(objReader))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUserDelegate'", ex)
            ' The original exception is kept as the inner exception, and its message is appended
            ' to the formatted text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUserDelegate") & ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If

            ' Closes the reader only if ExecuteReader succeeded and the reader is still open; a
            ' failure before the query leaves objReader as Nothing.
            If (objReader IsNot Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return returnCollection
    End Function

    ''' <summary>
    ''' Persist the new UserDelegate in the data source.
    ''' </summary>
    ''' <param name="newObject">The structure to be persisted.</param>
    ''' <returns>The initial struture</returns>
    ''' <remarks></remarks>
    Public Function SaveUserDelegate(ByVal newObject As UserDelegate) As UserDelegate Implements IUserDelegateDAL.SaveUserDelegate
        ' Inserts the three entity values as given. No existence check is made here, so a repeated
        ' user/delegate pair is handled only by whatever constraints the table itself has.
        Dim Sql As String = "INSERT INTO USER_DELEGATES (USERID, DELEGATEID, RANK) VALUES (@USERID, @DELEGATEID, @RANK)"


        Dim objCmd As SqlCommand = Nothing

        Try

            objCmd = MssqlCommun.CreateMssqlTextCommand(Sql, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)

            'User
            MssqlCommun.AddParamToCommand(objCmd, "USERID", SqlDbType.BigInt, newObject.UserId)

            'Delegate
            MssqlCommun.AddParamToCommand(objCmd, "DELEGATEID", SqlDbType.BigInt, newObject.DelegateID)

            'Rank
            MssqlCommun.AddParamToCommand(objCmd, "RANK", SqlDbType.BigInt, newObject.Rank)

            ' The affected-row count is not examined; success is signalled simply by returning
            ' without an exception.
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserDelegate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserDelegate") & ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If

        End Try

        ' Returns the same object that was passed in, unchanged; nothing generated by the database
        ' is read back.
        Return newObject
    End Function

    ''' <summary>
    ''' Delete the userDelegate's specified. The ones that matched with the selected userId
    ''' </summary>
    ''' <param name="userId">A userId</param>
    ''' <remarks></remarks>
    Public Sub DeleteAllUserDelegate(ByVal userId As Long) Implements IUserDelegateDAL.DeleteAllUserDelegate
        ' Removes every delegate row of one user. Unlike the read, the id is always applied as a
        ' filter, so passing 0 deletes only rows whose USERID is 0.
        Dim Command As String = "DELETE FROM USER_DELEGATES "
        Dim conditionalStatement As String = "USERID = @USERID"

        Dim objCmd As SqlCommand = Nothing

        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(Command, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)

            MssqlCommun.AddParamToCommand(objCmd, "USERID", SqlDbType.BigInt, userId)
            objCmd.CommandText += " WHERE " + conditionalStatement
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUserDelegate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUserDelegate") & ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If
        End Try

    End Sub


#End Region

#Region "Private Methods"

    ''' <summary>
    '''  Create an object UserDeleagte from the data's of a datareader.
    ''' </summary>
    ''' <param name="objReader">The datareader containing the data</param>
    ''' <returns>New Object UserDeleagte</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateUserDelegateFromDataReader(ByRef objReader As SqlDataReader) As UserDelegate

        ' Columns 0 and 1 are read without null checks, so they must hold values. A NULL RANK
        ' leaves Rank as the new UserDelegate sets it.
        Dim userDelegate As New UserDelegate()


        With objReader

            userDelegate.UserId = .GetInt64(0)
            userDelegate.DelegateID = .GetInt64(1)

            If Not .IsDBNull(2) Then userDelegate.Rank = .GetInt64(2)

        End With

        Return userDelegate
    End Function

#End Region


End Class
