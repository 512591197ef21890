' Reads, upserts and deletes the in-progress JSON of a dynamic form in the CSP_DYNAMICFORMUNSAVED
' table, keyed by a user id and a form id. Each public method builds a text command on the
' session's SqlConnection and binds it through the session before running it. Any failure is
' logged and turned into a DALException that carries the original message. The single read path
' goes through one private mapper, which depends on the column order of the shared SELECT.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Form

Public Class MssqlUnsavedDynamicFormDAL
    Inherits BaseDAL
    Implements IUnsavedDynamicFormDAL

#Region " Constant(s) "
    ''' <summary>
    ''' String.Format fills in the failing method's name, and the inner exception's message is
    ''' appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region ' Constant(s)

#Region " Sql command(s) text "
    ''' <summary>
    ''' The column order here fixes the reader ordinals used by
    ''' CreateUnsavedDynamicFormFromDataReader; any WHERE clause is appended at run time.
    ''' </summary>
    Private Const SQLFETCHUNSAVEDDYNAMICFORM As String = "SELECT USERID, FORMID , JSONVALUE FROM CSP_DYNAMICFORMUNSAVED"
#End Region

#Region " Attribute(s) "
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region

#Region " Constructor(s) "
    Public Sub New()
        ' No special code is required at this time.
    End Sub
#End Region ' Constructor(s)

#Region " Properties "
    ''' <summary>
    ''' Fails with an invalid cast if the session's connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property
#End Region ' Properties

#Region "IUnsavedDynamicFormDAL Implementations"
    ''' <summary>
    ''' Returns the first row that matches the given ids, or Nothing when no row matches; any
    ''' further matching row is never read.
    ''' </summary>
    Function GetUnsavedDynamicForm(ByVal userID As Long, ByVal formID As Long) As UnsavedDynamicForm Implements IUnsavedDynamicFormDAL.GetUnsavedDynamicForm
        Dim myUnsavedDynamicForm As UnsavedDynamicForm = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim filterString As String = String.Empty
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHUNSAVEDDYNAMICFORM, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            ' An id of zero or less drops its filter, so userID 5 with formID 0 yields "... WHERE
            ' USERID = @USERID", which matches any form of that user.
            If (userID > 0) Then
                filterString = " USERID = @USERID"
                MssqlCommun.AddParamToCommand(objCmd, "USERID", System.Data.SqlDbType.BigInt, userID)
            End If
            If (formID > 0) Then
                ' " AND " is inserted only when the user filter was already added, so formID alone
                ' gives "WHERE  FORMID = @FORMID".
                If (Not String.IsNullOrEmpty(filterString)) Then
                    filterString &= " AND "
                End If
                filterString &= " FORMID = @FORMID"
                MssqlCommun.AddParamToCommand(objCmd, "FORMID", System.Data.SqlDbType.BigInt, formID)
            End If
            ' With both ids at zero or less, no WHERE is added and the first row of the whole
            ' table, in no set order, is returned.
            If (Not String.IsNullOrEmpty(filterString)) Then
                objCmd.CommandText &= " WHERE " & filterString
            End If
            myReader = objCmd.ExecuteReader()
            If (myReader.Read() = True) Then
                myUnsavedDynamicForm = CreateUnsavedDynamicFormFromDataReader(myReader)
            End If
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUnsavedDynamicForm'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUnsavedDynamicForm") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If ((Not myReader Is Nothing) AndAlso (myReader.IsClosed = False)) Then
                myReader.Close()
            End If
        End Try
        Return myUnsavedDynamicForm
    End Function

    ''' <summary>
    ''' Inserts a row for the user/form pair, or replaces its JSON if the row exists, then hands
    ''' back the same object it was given; nothing is read back from the table.
    ''' </summary>
    Function SaveUnsavedDynamicForm(newUnsavedDynamicForm As UnsavedDynamicForm) As UnsavedDynamicForm Implements IUnsavedDynamicFormDAL.SaveUnsavedDynamicForm
        ' The INSERT lists no columns, so it relies on the table's columns being USERID, FORMID
        ' and JSONVALUE in that order.
        Dim cmdtext As String = $"IF EXISTS (SELECT * FROM CSP_DYNAMICFORMUNSAVED WHERE USERID = @USERID AND FORMID = @FORMID) 
                                    BEGIN            
                                     UPDATE CSP_DYNAMICFORMUNSAVED set JSONVALUE =@JSONVALUE WHERE USERID = @USERID AND FORMID = @FORMID
                                    END                    
                                    ELSE            
                                    BEGIN  
                                    INSERT INTO CSP_DYNAMICFORMUNSAVED values(@USERID, @FORMID, @JSONVALUE)  
                                    END "
        Dim objCmd As SqlCommand = Nothing
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(cmdtext, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            MssqlCommun.AddParamToCommand(objCmd, "USERID", System.Data.SqlDbType.BigInt, newUnsavedDynamicForm.UserId)
            MssqlCommun.AddParamToCommand(objCmd, "FORMID", System.Data.SqlDbType.BigInt, newUnsavedDynamicForm.FormID)
            MssqlCommun.AddParamToCommand(objCmd, "JSONVALUE", System.Data.SqlDbType.VarChar, newUnsavedDynamicForm.JsonValue)
            objCmd.ExecuteNonQuery()
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUnsavedDynamicForm'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUnsavedDynamicForm") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return newUnsavedDynamicForm
    End Function

    ''' <summary>
    ''' Unlike GetUnsavedDynamicForm, both ids are always filtered on, with no check for zero; a
    ''' pair with no row affects nothing and raises no error.
    ''' </summary>
    Sub DeleteUnsavedDynamicForm(userID As Long, formID As Long) Implements IUnsavedDynamicFormDAL.DeleteUnsavedDynamicForm
        Dim cmdtext As String = "DELETE FROM CSP_DYNAMICFORMUNSAVED "
        Dim filterString As String = "USERID = @USERID AND FORMID = @FORMID"
        Dim objCmd As SqlCommand = Nothing
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(cmdtext, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            MssqlCommun.AddParamToCommand(objCmd, "USERID", System.Data.SqlDbType.BigInt, userId)
            MssqlCommun.AddParamToCommand(objCmd, "FORMID", System.Data.SqlDbType.BigInt, formId)
            objCmd.CommandText &= " WHERE " & filterString
            objCmd.ExecuteNonQuery()
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUnsavedDynamicForm'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUnsavedDynamicForm") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub
#End Region

#Region "Private method(s)"
    ''' <summary>
    ''' Ordinals 0 to 2 follow SQLFETCHUNSAVEDDYNAMICFORM, and GetInt64 expects both id columns to
    ''' be BIGINT.
    ''' </summary>
    Private Shared Function CreateUnsavedDynamicFormFromDataReader(ByRef objReader As SqlDataReader) As UnsavedDynamicForm
        Dim result As New UnsavedDynamicForm
        With objReader
            result.UserId = .GetInt64(0)
            result.FormID = .GetInt64(1)
            ' A NULL JSON column leaves JsonValue at whatever UnsavedDynamicForm sets by default.
            If Not .IsDBNull(2) Then
                result.JsonValue = .GetString(2)
            End If
        End With
        Return result
    End Function
#End Region

End Class

End Namespace
