' Reads, upserts and deletes one JSON value for each user and form pair in CSP_DYNAMICFORMUNSAVED,
' using the Oracle connection held by the inherited Session. Each public method builds a text
' command, enlists it in the session's current transaction through BindToTransaction, binds its
' values as parameters, runs it and disposes the command in a Finally block. A failure is logged,
' then rethrown as a DALException whose message is the formatted ERRORMESSAGE followed by the
' original message; the original exception is kept as the inner exception. Rows become
' UnsavedDynamicForm objects through CreateUnsavedDynamicFormFromDataReader, which reads columns
' by position.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace Form
Public Class OracleUnsavedDynamicFormDAL
    Inherits BaseDAL
    Implements IUnsavedDynamicFormDAL

    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Casts the session's connection to OracleConnection. CType throws InvalidCastException if the
    ''' session holds another connection type, so every command here needs an Oracle-backed session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#Region "Constantes"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' CreateUnsavedDynamicFormFromDataReader reads these columns by index 0, 1 and 2, so their
    ''' order must stay USERID, FORMID, JSONVALUE. GetUnsavedDynamicForm appends any WHERE clause at
    ''' run time.
    ''' </summary>
    Private Const SQLFETCHUNSAVEDDYNAMICFORM As String = "SELECT USERID, FORMID , JSONVALUE FROM CSP_DYNAMICFORMUNSAVED"

#End Region

    ''' <summary>
    ''' A userID or formID of zero or less drops that filter, so if both are zero or less the whole
    ''' table is queried. Only the first row read is mapped, and Nothing is returned when the query
    ''' returns no row.
    ''' </summary>
    Public Function GetUnsavedDynamicForm(ByVal userID As Long, ByVal formID As Long) As UnsavedDynamicForm Implements IUnsavedDynamicFormDAL.GetUnsavedDynamicForm

        Dim objUnsavedForm As UnsavedDynamicForm = Nothing
        Dim dr As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Dim strWhere As String = String.Empty

        Try
            cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHUNSAVEDDYNAMICFORM, DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' With userID 5 and formID 0, the text becomes the base SELECT plus " WHERE  USERID =
            ' :USERID", and only USERID is bound. When both values are positive, the two
            ' conditions are joined by AND.
            If userID > 0 Then
                strWhere = " USERID = :USERID"
                OracleCommon.AddParamToCommand(cmd, "USERID", OracleDbType.Int64, userID)
            End If
            If formID > 0 Then
                If Not String.IsNullOrEmpty(strWhere) Then
                    strWhere = String.Concat(strWhere, " AND ")
                End If
                strWhere = String.Concat(strWhere, " FORMID = :FORMID")
                OracleCommon.AddParamToCommand(cmd, "FORMID", OracleDbType.Int64, formID)
            End If

            If Not String.IsNullOrEmpty(strWhere) Then
                cmd.CommandText &= " WHERE " & strWhere
            End If

            dr = cmd.ExecuteReader()

            If (dr.Read) Then
                objUnsavedForm = CreateUnsavedDynamicFormFromDataReader(dr)
            End If

            Return objUnsavedForm
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUnsavedDynamicForm'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUnsavedDynamicForm") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Upserts in one round trip. The anonymous PL/SQL block tests whether a row exists for the
    ''' user and form pair, then either updates its JSONVALUE or inserts a new row. The method
    ''' returns the same object it was given.
    ''' </summary>
    Public Function SaveUnsavedDynamicForm(ByVal newUnsavedDynamicForm As UnsavedDynamicForm) As UnsavedDynamicForm Implements IUnsavedDynamicFormDAL.SaveUnsavedDynamicForm

        Dim strSql As String = "declare
                                l_exst number;
                                begin
                                select case 
                                when exists( SELECT * FROM CSP_DYNAMICFORMUNSAVED WHERE USERID = :USERID AND FORMID = :FORMID)
                                then 1 else 0
                                end into l_exst from dual;
                                if l_exst = 1 then
                                UPDATE CSP_DYNAMICFORMUNSAVED set JSONVALUE =:JSONVALUE WHERE USERID = :USERID AND FORMID = :FORMID;
                                else
                                insert into CSP_DYNAMICFORMUNSAVED(USERID, FORMID, JSONVALUE) values(:USERID, :FORMID, :JSONVALUE);
                                end if;
                                end;"
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "USERID", OracleDbType.Int64, newUnsavedDynamicForm.UserId)
            OracleCommon.AddParamToCommand(cmd, "FORMID", OracleDbType.Int64, newUnsavedDynamicForm.FormID)
            OracleCommon.AddParamToCommand(cmd, "JSONVALUE", OracleDbType.Varchar2, newUnsavedDynamicForm.JsonValue)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUnsavedDynamicForm'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUnsavedDynamicForm") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return newUnsavedDynamicForm
    End Function

    ''' <summary>
    ''' Both identifiers are always bound and filtered on, and neither is treated as a wildcard as
    ''' in GetUnsavedDynamicForm. A pair with no row deletes nothing and raises no error.
    ''' </summary>
    Public Sub DeleteUnsavedDynamicForm(ByVal userID As Long, ByVal formID As Long) Implements IUnsavedDynamicFormDAL.DeleteUnsavedDynamicForm
        Dim strSql As String = "DELETE FROM CSP_DYNAMICFORMUNSAVED "
        Dim strWhere As String = "USERID = :USERID AND FORMID = :FORMID"
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand(strSql, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "USERID", OracleDbType.Int64, userID)
            OracleCommon.AddParamToCommand(cmd, "FORMID", OracleDbType.Int64, formID)

            ' The WHERE clause is appended after the parameters are added. This works because the
            ' command text is only sent to the database at ExecuteNonQuery.
            cmd.CommandText &= " WHERE " & strWhere
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteUnsavedDynamicForm'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteUnsavedDynamicForm") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' USERID and FORMID are read without a null check, so those columns must hold values. A null
    ''' JSONVALUE leaves JsonValue at the new object's initial value.
    ''' </summary>
    Private Shared Function CreateUnsavedDynamicFormFromDataReader(ByRef objReader As OracleDataReader) As UnsavedDynamicForm
        Dim objUnsavedDynamicForm As New UnsavedDynamicForm
        With objReader
            objUnsavedDynamicForm.UserId = .GetInt64(0)
            objUnsavedDynamicForm.FormID = .GetInt64(1)
            If Not .IsDBNull(2) Then objUnsavedDynamicForm.JsonValue = .GetString(2)
        End With
        Return objUnsavedDynamicForm
    End Function
End Class
End Namespace
