' Manages per-user and per-group access entries for conventions in the CONVENTIONSECURITY table,
' through the session's shared connection and transaction. Reads join each entry to CONVENTION to
' pick up the convention code, then map every row through CreateConventionSecurityFromDataReader.
' Writes store an empty user name or a zero group ID as NULL, and the reader maps NULL back to a
' default value, so an entry holds a user, a group, or both. None of these methods begins or
' commits a transaction; each only enlists its command in whatever transaction the session already
' has.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class OracleConventionSecurityDAL
    Inherits BaseDAL

    Implements IConventionSecurityDAL


#Region "Private Constants"

    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The WHERE clause is appended by GetAllConventionSecurity, which relies on the trailing space
    ''' here. The column order must match the ordinals used in
    ''' CreateConventionSecurityFromDataReader.
    ''' </summary>
    Private Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDCONVENTION, S.GRANT_, S.IDGROUP, C.CODE, S.GRANTADMIN FROM CONVENTIONSECURITY S " + _
                                               "INNER JOIN CONVENTION C ON C.OBJETID = S.IDCONVENTION "

#End Region

#Region " Private members "
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region


#Region " Private Properties "
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' An idGroup of zero filters by userName; any other value filters by group and ignores
    ''' userName.
    ''' </summary>
    Public Function GetAllConventionSecurity(ByVal userName As String, ByVal idGroup As Long) As SortableBindingList(Of ConventionSecurity) Implements Ged.DAL.IConventionSecurityDAL.GetAllConventionSecurity
        Dim objSecEntries As New SortableBindingList(Of ConventionSecurity)
        Dim objReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing

        Try
            objCmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQLFETCHSECURITY, DataSourceConnection)
            Session.BindToTransaction(objCmd)
            If idGroup = 0 Then
                objCmd.CommandText += " WHERE username=:username"
                If String.IsNullOrEmpty(userName) Then
                    ' A null or empty userName is bound as NULL. Because "username = NULL" is
                    ' never true in SQL, the call returns an empty list. For example, idGroup 0
                    ' with userName "" yields no entries.
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "username", OracleDbType.Varchar2, DBNull.Value)
                Else
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "username", OracleDbType.Varchar2, userName)
                End If
            Else
                objCmd.CommandText += " WHERE idgroup=" + idGroup.ToString
            End If
            objReader = objCmd.ExecuteReader()

            While (objReader.Read)
                objSecEntries.Add(CreateConventionSecurityFromDataReader(objReader))
            End While

        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllConventionSecurity'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllConventionSecurity") + objEx.Message, objEx)
        Finally
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If

        End Try

        Return objSecEntries
    End Function

    Public Function SaveConventionSecurity(ByVal newObject As ConventionSecurity) As ConventionSecurity Implements Ged.DAL.IConventionSecurityDAL.SaveConventionSecurity
        Dim someConventionSecurity As ConventionSecurity
        Dim objCmd As OracleCommand = Nothing

        Dim SQL As String = _
            "INSERT INTO CONVENTIONSECURITY (USERNAME, IDCONVENTION, GRANT_, IDGROUP, GRANTADMIN) VALUES (:username, :idconvention, :grant_, :idgroup, :grantadmin)"

        Try
            ' This is the same reference as newObject, not a copy. Setting it to Nothing later
            ' clears only this local variable.
            someConventionSecurity = newObject

            ' Create the Oracle command.
            objCmd = OracleCommon.CreateOracleTextCommand(SQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            ' Matches the reader: a NULL USERNAME is read back as an unset UserName.
            If (String.IsNullOrEmpty(someConventionSecurity.UserName)) Then
                Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "username", OracleDbType.Varchar2, DBNull.Value)
            Else
                Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "username", OracleDbType.Varchar2, someConventionSecurity.UserName)
            End If
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "idconvention", OracleDbType.Int64, someConventionSecurity.Idconvention)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "grant_", OracleDbType.Varchar2, someConventionSecurity.Grant_)
            ' A group ID of 0 means "no group" and is stored as NULL. On read, a NULL IDGROUP
            ' leaves IdGroup at its default value.
            If someConventionSecurity.IdGroup = 0 Then
                Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "idgroup", OracleDbType.Int64, DBNull.Value)
            Else
                Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "idgroup", OracleDbType.Int64, someConventionSecurity.IdGroup)
            End If
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "grantadmin", OracleDbType.Varchar2, someConventionSecurity.GrantAdmin)
            objCmd.ExecuteNonQuery()

            someConventionSecurity = Nothing
        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveConventionSecurity'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveConventionSecurity") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

        ' Returns the instance it received. Nothing is read back from the database.
        Return newObject
    End Function

    ''' <summary>
    ''' Removes every entry for one user name, across all conventions. Deleting zero rows is not an
    ''' error.
    ''' </summary>
    Public Sub DeleteAllConventionSecurity(ByVal userName As String) Implements Ged.DAL.IConventionSecurityDAL.DeleteAllConventionSecurity
        Dim objCmd As OracleCommand = Nothing

        Try
            objCmd = OracleCommon.CreateOracleTextCommand("DELETE FROM CONVENTIONSECURITY WHERE username = :userName", DataSourceConnection)
            Session.BindToTransaction(objCmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "userName", OracleDbType.Varchar2, userName)
            objCmd.ExecuteNonQuery()

        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllConventionSecurity'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllConventionSecurity") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This overload is chosen by argument type: a Long deletes every entry for that group, across
    ''' all conventions.
    ''' </summary>
    Public Sub DeleteAllConventionSecurity(ByVal idGroup As Long) Implements Ged.DAL.IConventionSecurityDAL.DeleteAllConventionSecurity
        Dim objCmd As OracleCommand = Nothing
        Dim SQL As String = "DELETE FROM CONVENTIONSECURITY WHERE idGroup = :idGroup"

        Try
            objCmd = OracleCommon.CreateOracleTextCommand(SQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "idGroup", OracleDbType.Int64, idGroup)
            objCmd.ExecuteNonQuery()

        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllConventionSecurity'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllConventionSecurity") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many rows give this user admin rights ('O' in GRANTADMIN) on the convention.
    ''' Zero means none, and callers can test the result for greater than zero.
    ''' </summary>
    Public Function GetConventionSecurityAdmin(ByVal idConvention As Long, ByVal username As String) As Integer Implements Ged.DAL.IConventionSecurityDAL.GetConventionSecurityAdmin
        Dim iRecordsNb As Integer
        Dim objCmd As OracleCommand = Nothing

        Try
            objCmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM CONVENTIONSECURITY WHERE IDCONVENTION=:idconvention AND USERNAME=:username AND GRANTADMIN = 'O'", DataSourceConnection)
            Session.BindToTransaction(objCmd)

            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "idconvention", OracleDbType.Int64, idConvention)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCmd, "username", OracleDbType.Varchar2, username)
            ' COUNT(*) always yields one row, so ExecuteScalar has a value to convert. The result
            ' is converted to Long first and then narrowed to Integer.
            iRecordsNb = CInt(CLng(objCmd.ExecuteScalar()))

        Catch objEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionSecurity'", objEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetConventionSecurity") + objEx.Message, objEx)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try

        Return iRecordsNb
    End Function
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Expects a row laid out like SQLFETCHSECURITY. IDCONVENTION, GRANT_ and GRANTADMIN are read
    ''' without a null check, so a NULL in any of them throws.
    ''' </summary>
    Private Shared Function CreateConventionSecurityFromDataReader(ByRef objReader As OracleDataReader) As ConventionSecurity
        Dim objSecEntry As New ConventionSecurity

        ' Fill the business object with the information obtains from the database.
        With objReader
            ' Only USERNAME, IDGROUP and the joined CODE are treated as nullable here. When they
            ' are NULL, the properties keep their defaults.
            If Not .IsDBNull(0) Then objSecEntry.UserName = BaseDAL.EncodeString(.GetString(0))
            objSecEntry.Idconvention = .GetInt64(1)
            objSecEntry.Grant_ = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objSecEntry.IdGroup = .GetInt64(3)
            If Not .IsDBNull(4) Then objSecEntry.CodeConvention = BaseDAL.EncodeString(.GetString(4))
            objSecEntry.GrantAdmin = BaseDAL.EncodeString(.GetString(5))
        End With

        Return objSecEntry
    End Function

#End Region

End Class
