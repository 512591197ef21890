' Stores and reads membership user records in the PGDOC_Usager table of a SQL Server database for
' callers going through IMembershipProviderDAL. Each public method builds its own SqlCommand on
' the connection taken from Session, passes it to Session.BindToTransaction, runs it and disposes
' it in a Finally block; any failure is logged and rethrown as a DALException wrapping the
' original. Every read of full user rows goes through GetUserDataFromReader, which maps the
' SQLFETCHUSER columns by position, so the column list and the index reads must change together.
' The listing methods run a count query first, then page through an ordered result on the client,
' skipping rows before the page and cancelling the command once the page is full. Usernames and
' emails are lowercased on write and lookup, booleans are stored as the characters '1' and '0',
' dates equal to Date.MinValue are written as NULL, and NULL dates are left unset when read.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlMembershipProviderDAL
    Inherits BaseDAL
    Implements IMembershipProviderDAL

    ''' <summary>
    ''' The column order here is what GetUserDataFromReader reads by index 0 to 24, so adding,
    ''' removing or reordering a column means changing those indexes too. The trailing space lets a
    ''' where clause be appended directly.
    ''' </summary>
    Private Const SQLFETCHUSER As String = "select Id, Username, Email, Commentaire, Password, PasswordQuestion, PasswordReponse, EstApprouve, DateDerniereActivite, DateDernierLogin, DatePassword, EstEnLigne, EstBarre, DateBarre, NombreEchecPassword, DateDebutEchecPassword, NombreEchecQuestion, DateDebutEchecQuestion, DateCreation, creepar, modifiele, modifiepar, whenchangedad, signaturejson, isazureaduser from PGDOC_Usager "
    ''' <summary>
    ''' Count prefix used by GetAllUsers, which appends its own where clause after the trailing
    ''' space.
    ''' </summary>
    Private Const SQLCOUNTUSER As String = "select count(*) from PGDOC_Usager "

    ''' <summary>
    ''' Shared by all instances; used to log each exception before it is wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Casts the session's connection to SqlConnection. Every method reads this inside its Try, so
    ''' a connection of another type surfaces as a DALException wrapping an InvalidCastException.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one row and writes the generated identity back into user.Id. SignatureJson is not
    ''' part of this insert; only UpdateUser writes that column.
    ''' </summary>
    Public Sub CreateUser(user As MembershipUserData) Implements IMembershipProviderDAL.CreateUser
        Dim sql As String
        ' The insert and "set @id = scope_identity()" run as one batch, so the output parameter
        ' gets the identity produced by this insert in the same scope rather than one generated by
        ' a trigger.
        sql =
            "insert into PGDOC_USAGER (Username, Email, Commentaire, Password ,PasswordQuestion ,PasswordReponse ,EstApprouve ,DateDerniereActivite ,DateDernierLogin ,DatePassword,EstEnLigne ,EstBarre ,DateBarre ,NombreEchecPassword ,DateDebutEchecPassword ,NombreEchecQuestion, DateDebutEchecQuestion, DateCreation, CREEPAR, MODIFIELE, MODIFIEPAR, HiddenUser, whenchangedad, isazureaduser) values (@user,@email,@commentaire,@password ,@passwordQuestion ,@passwordReponse ,@estApprouve ,@dateDerniereActivite ,@dateDernierLogin ,@datePassword ,@estEnLigne ,@estBarre ,@dateBarre ,@nombreEchecPassword ,@dateDebutEchecPassword ,@nombreEchecQuestion, @dateDebutEchecQuestion, @Creele, @CreePar, @Modifiele, @ModifiePar, @HiddenUser, @whenchangedad, @isazureaduser) " _
            & "set @id = scope_identity()"

        Dim cmd As SqlCommand
        Dim parameter As SqlParameter

        cmd = Nothing
        Try
            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            cmd.Connection = ConnexionMssql

            ' As in every method here, binding happens after the connection is set and before the
            ' command executes.
            Session.BindToTransaction(cmd)

            With user
                ' Username and Email are stored lowercase because GetUser, DeleteUser and
                ' GetUserNameByEmail lowercase their input before an exact comparison, so a stored
                ' mixed-case value would never match them. A Nothing Username or Email throws
                ' NullReferenceException here, which the Catch wraps as DALException.
                MssqlCommun.AddParamToCommand(cmd, "user", SqlDbType.NVarChar, .Username.ToLower())
                MssqlCommun.AddParamToCommand(cmd, "email", SqlDbType.NVarChar, .Email.ToLower())
                MssqlCommun.AddParamToCommand(cmd, "commentaire", SqlDbType.NVarChar, .Commentaire)
                MssqlCommun.AddParamToCommand(cmd, "password", SqlDbType.NVarChar, .Password)
                MssqlCommun.AddParamToCommand(cmd, "passwordQuestion", SqlDbType.NVarChar, .PasswordQuestion)
                MssqlCommun.AddParamToCommand(cmd, "passwordReponse", SqlDbType.NVarChar, .PasswordReponse)
                ' Flags go to Char columns as "1" or "0"; GetBoolValue reads back only "1" as
                ' True.
                If (.EstApprouve) Then
                    MssqlCommun.AddParamToCommand(cmd, "estApprouve", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estApprouve", SqlDbType.Char, "0")
                End If
                ' Date.MinValue means no date and is sent as NULL. For example, a new user whose
                ' DateDerniereActivite is still Date.MinValue gets NULL in the column, and
                ' GetUserDataFromReader then skips that NULL instead of assigning it.
                If (.DateDerniereActivite = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDerniereActivite", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDerniereActivite", SqlDbType.DateTime, .DateDerniereActivite)
                End If
                If (.DateDernierLogin = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDernierLogin", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDernierLogin", SqlDbType.DateTime, .DateDernierLogin)
                End If
                If (.DatePassword = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "datePassword", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "datePassword", SqlDbType.DateTime, .DatePassword)
                End If
                If (.EstEnLigne) Then
                    MssqlCommun.AddParamToCommand(cmd, "estEnLigne", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estEnLigne", SqlDbType.Char, "0")
                End If
                If (.EstBarre) Then
                    MssqlCommun.AddParamToCommand(cmd, "estBarre", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estBarre", SqlDbType.Char, "0")
                End If
                If (.DateBarre = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateBarre", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateBarre", SqlDbType.DateTime, .DateBarre)
                End If
                ' Sent as Int, while GetUserDataFromReader reads the same column back with
                ' GetDecimal.
                MssqlCommun.AddParamToCommand(cmd, "nombreEchecPassword", SqlDbType.Int, .NombreEchecPassword)
                If (.DateDebutEchecPassword = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecPassword", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecPassword", SqlDbType.DateTime, .DateDebutEchecPassword)
                End If
                MssqlCommun.AddParamToCommand(cmd, "nombreEchecQuestion", SqlDbType.Int, .NombreEchecQuestion)
                If (.DateDebutEchecQuestion = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecQuestion", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecQuestion", SqlDbType.DateTime, .DateDebutEchecQuestion)
                End If

                ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are read below, so
                ' whatever it sets on the user reaches the insert; moving it after those lines
                ' would send the earlier values.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Every new user is inserted with HiddenUser "0", so it shows up in GetAllUsers
                ' and FindUsersByName, which leave out only rows whose HiddenUser is neither NULL
                ' nor '0'.
                MssqlCommun.AddParamToCommand(cmd, "HiddenUser", SqlDbType.VarChar, "0")
                If (.WhenChangedAD = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, .WhenChangedAD)
                End If
                If (.IsAzureADUser) Then
                    MssqlCommun.AddParamToCommand(cmd, "isazureaduser", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "isazureaduser", SqlDbType.Char, "0")
                End If

            End With
            ' Filled by the set @id statement of the batch and read only after ExecuteNonQuery
            ' returns.
            parameter = New SqlParameter("@Id", SqlDbType.BigInt)
            parameter.Direction = ParameterDirection.Output
            cmd.Parameters.Add(parameter)
            cmd.ExecuteNonQuery()
            ' The caller's own object receives the new Id, which is what UpdateUser later uses to
            ' find the row.
            user.Id = CLng(parameter.Value)

        Catch ex As Exception
            ' The original exception is kept as the inner exception; the Finally disposes the
            ' command on both the success and failure paths.
            m_logger.Error("impossible de creer l'usager: ", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes by exact username after lowercasing the argument. A name that matches no row deletes
    ''' nothing and raises no error, because the affected-row count is not checked.
    ''' </summary>
    Public Sub DeleteUser(username As String) Implements IMembershipProviderDAL.DeleteUser
        Dim cmd As SqlCommand
        cmd = Nothing
        Try
            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = "delete from PGDOC_Usager where Username = @userKey"
            MssqlCommun.AddParamToCommand(cmd, "userKey", SqlDbType.NVarChar, username.ToLower())
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns one page of users whose email matches, and sets totalRecords to the number of all
    ''' matching rows, not just the rows on the page.
    ''' </summary>
    Public Function FindUsersByEmail(email As String, pageSize As Integer, pageIndex As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection Implements IMembershipProviderDAL.FindUsersByEmail
        Dim cmdCount As SqlCommand = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        Dim users As New MembershipUserDataCollection
        Dim user As MembershipUserData

        Try
            cmdCount = New SqlCommand
            cmdCount.Connection = ConnexionMssql
            cmdCount.CommandType = CommandType.Text

            Session.BindToTransaction(cmdCount)

            cmdCount.CommandText = "select count(*) from PGDOC_Usager " & " where lower(Email) like @userEmail"
            ' Input with no % or _ becomes a prefix match, so "Jo@x" is sent as "jo@x%". Input
            ' containing either wildcard is used as a full LIKE pattern and only lowercased, so
            ' "%@x.com" matches any address ending in "@x.com". The page query below repeats the
            ' same rule.
            If (email.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(cmdCount, "userEmail", SqlDbType.NVarChar, email.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmdCount, "userEmail", SqlDbType.NVarChar, email.ToLower())
            End If

            ' The count comes back as a boxed int and is converted for the ByRef result.
            totalRecords = CType(cmdCount.ExecuteScalar(), Integer)

            ' Nothing matched, so the page query is skipped. The Finally still runs on this early
            ' return; reader is still Nothing there and is passed over.
            If (totalRecords <= 0) Then
                Return users
            End If

            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            ' Ordering by Username keeps a given pageIndex pointing at the same rows between calls
            ' while the table is unchanged.
            cmd.CommandText = SQLFETCHUSER &
                " where Email like @userEmail order by Username asc"
            If (email.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(cmd, "userEmail", SqlDbType.NVarChar, email.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmd, "userEmail", SqlDbType.NVarChar, email.ToLower())
            End If

            reader = cmd.ExecuteReader
            ' Paging is done on the client and pageIndex is zero-based. With pageSize 10 and
            ' pageIndex 2, rows 0 to 19 are read and skipped, rows 20 to 29 are mapped, and after
            ' row 29 rows becomes 30, which exceeds lastRowToProcess 29 and ends the loop. A
            ' pageIndex past the last page reads every row and returns an empty collection.
            Dim startRowToProcess As Integer = pageSize * pageIndex
            Dim lastRowToProcess As Integer = startRowToProcess + pageSize - 1
            Dim rows As Integer = 0

            While reader.Read()
                If rows >= startRowToProcess Then
                    user = GetUserDataFromReader(reader)
                    users.Add(user)
                End If
                rows += 1
                If rows > lastRowToProcess Then
                    ' Cancelling before leaving the loop stops the server from sending the rows
                    ' after the page, which closing the reader would otherwise have to read
                    ' through.
                    cmd.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not cmdCount Is Nothing) Then cmdCount.Dispose()
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
        End Try
        Return users
    End Function

    ''' <summary>
    ''' Same count-then-page flow as FindUsersByEmail, but it matches Username and leaves out hidden
    ''' users, so totalRecords counts only visible matches.
    ''' </summary>
    Public Function FindUsersByName(username As String, pageSize As Integer, pageIndex As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection Implements IMembershipProviderDAL.FindUsersByName
        Dim cmdCount As SqlCommand = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim users As New MembershipUserDataCollection
        Dim user As MembershipUserData
        Try
            cmdCount = New SqlCommand
            cmdCount.Connection = ConnexionMssql
            cmdCount.CommandType = CommandType.Text

            Session.BindToTransaction(cmdCount)

            cmdCount.CommandText = "select count(*) from PGDOC_Usager " & " where username like @userPattern and  (HiddenUser is Null or HiddenUser = '0') "
            ' Same wildcard rule as for emails: "ad" is sent as "ad%", while "a_min" is used
            ' unchanged as a LIKE pattern in which _ matches any single character.
            If (username.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(cmdCount, "userPattern", SqlDbType.NVarChar, username.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmdCount, "userPattern", SqlDbType.NVarChar, username.ToLower())
            End If
            ' Counts only non-hidden matches, since the count text carries the same HiddenUser
            ' filter as the page query.
            totalRecords = CType(cmdCount.ExecuteScalar(), Integer)

            If (totalRecords <= 0) Then
                Return users
            End If

            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            ' Hidden users are left out of this listing. The count query above uses the
            ' same HiddenUser filter.
            cmd.CommandText = SQLFETCHUSER &
                " where username like @userPattern and  (HiddenUser is Null or HiddenUser = '0') " &
                 " order by Username asc "
            If (username.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(cmd, "userPattern", SqlDbType.NVarChar, username.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmd, "userPattern", SqlDbType.NVarChar, username.ToLower())
            End If

            reader = cmd.ExecuteReader
            ' Same zero-based client paging as FindUsersByEmail: page 0 of size 25 keeps rows 0 to
            ' 24 and cancels after the 25th.
            Dim startRowToProcess As Integer = pageSize * pageIndex
            Dim lastRowToProcess As Integer = startRowToProcess + pageSize - 1
            Dim rows As Integer = 0

            While reader.Read()
                If rows >= startRowToProcess Then
                    user = GetUserDataFromReader(reader)
                    users.Add(user)
                End If
                rows += 1
                If rows > lastRowToProcess Then
                    cmd.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not cmdCount Is Nothing) Then cmdCount.Dispose()
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
        End Try
        Return users
    End Function

    ''' <summary>
    ''' The parameter order here is pageIndex then pageSize, the reverse of the two Find methods, so
    ''' positional callers must follow this order. The method lists every non-hidden user one page
    ''' at a time.
    ''' </summary>
    Public Function GetAllUsers(pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserDataCollection Implements IMembershipProviderDAL.GetAllUsers
        Dim cmdCount As SqlCommand = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing

        Dim users As New MembershipUserDataCollection
        Dim user As MembershipUserData
        Try
            cmdCount = New SqlCommand
            cmdCount.Connection = ConnexionMssql
            cmdCount.CommandType = CommandType.Text

            Session.BindToTransaction(cmdCount)

            ' A user counts as hidden only when HiddenUser holds something other than '0'; NULL is
            ' treated as visible. The page query repeats this filter so totalRecords matches the
            ' rows being paged over.
            cmdCount.CommandText = SQLCOUNTUSER & " where HiddenUser is Null or HiddenUser = '0' "
            totalRecords = CType(cmdCount.ExecuteScalar(), Integer)

            If (totalRecords <= 0) Then
                Return users
            End If

            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = SQLFETCHUSER &
             " where HiddenUser is Null or HiddenUser = '0' " &
             " order by Username asc"
            reader = cmd.ExecuteReader
            ' Same paging arithmetic as the Find methods, for example pageIndex 1 with pageSize 50
            ' keeps rows 50 to 99.
            Dim startRowToProcess As Integer = pageSize * pageIndex
            Dim lastRowToProcess As Integer = startRowToProcess + pageSize - 1
            Dim rows As Integer = 0

            While reader.Read()
                If rows >= startRowToProcess Then
                    user = GetUserDataFromReader(reader)
                    users.Add(user)
                End If
                rows += 1
                If rows > lastRowToProcess Then
                    cmd.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            ' Here the reader is closed before the commands are disposed.
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not cmdCount Is Nothing) Then cmdCount.Dispose()
        End Try
        Return users
    End Function

    ''' <summary>
    ''' Counts users whose EstEnLigne is '1', the value CreateUser and UpdateUser write for True.
    ''' Hidden users are counted too, and count(username) skips any row whose Username is NULL.
    ''' </summary>
    Public Function GetNumberOfUserOnline() As Integer Implements IMembershipProviderDAL.GetNumberOfUserOnline
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = "select count(username) from PGDOC_Usager where EstEnLigne = '1'"
            ' Returning from inside the Try still runs the Finally, so the command is disposed.
            Return CType(cmd.ExecuteScalar, Integer)
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks a user up by numeric Id. providerKey is sent as BigInt, so a value that cannot convert
    ''' to a 64-bit integer fails at execution and surfaces as DALException. Returns Nothing when no
    ''' row matches.
    ''' </summary>
    Public Function GetUser(providerKey As Object) As MembershipUserData Implements IMembershipProviderDAL.GetUser
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim user As MembershipUserData = Nothing

        Try
            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = SQLFETCHUSER &
                " where id = @userKey"
            MssqlCommun.AddParamToCommand(cmd, "userKey", SqlDbType.BigInt, providerKey)

            reader = cmd.ExecuteReader
            ' Id selects at most one row, so only the first row is read.
            If (reader.HasRows) Then
                reader.Read()
                user = GetUserDataFromReader(reader)
            End If
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
        End Try
        Return user
    End Function

    ''' <summary>
    ''' Exact match on the lowercased username. Unlike the listing methods, this lookup also returns
    ''' hidden users. Returns Nothing when no row matches.
    ''' </summary>
    Public Function GetUser(username As String) As MembershipUserData Implements IMembershipProviderDAL.GetUser
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim user As MembershipUserData = Nothing

        Try
            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = SQLFETCHUSER &
                " where username = @name"
            ' A Nothing username throws NullReferenceException here, which is wrapped as
            ' DALException.
            MssqlCommun.AddParamToCommand(cmd, "name", SqlDbType.NVarChar, username.ToLower())

            reader = cmd.ExecuteReader
            If (reader.HasRows) Then
                reader.Read()
                user = GetUserDataFromReader(reader)
            End If
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
        End Try
        Return user
    End Function

    ''' <summary>
    ''' Returns String.Empty, not Nothing, when no user has this email. The comparison is exact
    ''' equality on the lowercased input, with no wildcard handling. If several users share the
    ''' email, the first row is returned; the query has no order by, so which row comes first is not
    ''' fixed.
    ''' </summary>
    Public Function GetUserNameByEmail(email As String) As String Implements IMembershipProviderDAL.GetUserNameByEmail
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim user As String = String.Empty
        Try
            cmd = New SqlCommand
            cmd.Connection = ConnexionMssql
            cmd.CommandType = CommandType.Text

            Session.BindToTransaction(cmd)

            cmd.CommandText = "select Username from PGDOC_Usager where Email = @email"
            MssqlCommun.AddParamToCommand(cmd, "email", SqlDbType.NVarChar, email.ToLower())

            reader = cmd.ExecuteReader
            If (reader.HasRows) Then
                reader.Read()
                ' The name goes through EncodeString, as the other text columns do in
                ' GetUserDataFromReader.
                user = EncodeString(reader.GetString(0))
            End If
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If (Not reader Is Nothing) Then
                If (Not reader.IsClosed) Then reader.Close()
            End If
        End Try
        Return user
    End Function

    ''' <summary>
    ''' Overwrites every listed column of the row whose Id matches, including Username and Email.
    ''' DateCreation, CREEPAR and HiddenUser are left untouched. An Id that matches no row updates
    ''' nothing and raises no error, because the affected-row count is ignored.
    ''' </summary>
    Public Sub UpdateUser(user As MembershipUserData) Implements IMembershipProviderDAL.UpdateUser
        Dim sql As String = "update PGDOC_USAGER set Username=@username, Email= @email, Commentaire=@commentaire, Password=@password, PasswordQuestion=@passwordQuestion, PasswordReponse=@passwordReponse, EstApprouve=@estApprouve, " &
            "DateDerniereActivite=@dateDerniereActivite, DateDernierLogin=@dateDernierLogin, DatePassword=@datePassword, EstEnLigne=@estEnLigne, EstBarre=@estBarre, DateBarre=@dateBarre, " &
            "NombreEchecPassword=@nombreEchecPassword ,DateDebutEchecPassword = @dateDebutEchecPassword, NombreEchecQuestion=@nombreEchecQuestion, DateDebutEchecQuestion=@DateDebutEchecQuestion, " &
            "MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, WHENCHANGEDAD=@whenchangedad, SIGNATUREJSON=@signaturejson, ISAZUREADUSER=@isazureaduser where Id = @id"
        Dim cmd As SqlCommand
        cmd = Nothing
        Try
            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            cmd.Connection = ConnexionMssql

            Session.BindToTransaction(cmd)

            With user
                ' Lowercased for the same reason as in CreateUser, so the exact-match lookups keep
                ' finding the user after a rename.
                MssqlCommun.AddParamToCommand(cmd, "username", SqlDbType.NVarChar, .Username.ToLower())
                MssqlCommun.AddParamToCommand(cmd, "email", SqlDbType.NVarChar, .Email.ToLower())
                MssqlCommun.AddParamToCommand(cmd, "commentaire", SqlDbType.NVarChar, .Commentaire)
                MssqlCommun.AddParamToCommand(cmd, "password", SqlDbType.NVarChar, .Password)
                MssqlCommun.AddParamToCommand(cmd, "passwordQuestion", SqlDbType.NVarChar, .PasswordQuestion)
                MssqlCommun.AddParamToCommand(cmd, "passwordReponse", SqlDbType.NVarChar, .PasswordReponse)
                If (.EstApprouve) Then
                    MssqlCommun.AddParamToCommand(cmd, "estApprouve", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estApprouve", SqlDbType.Char, "0")
                End If
                If (.DateDerniereActivite = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDerniereActivite", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDerniereActivite", SqlDbType.DateTime, .DateDerniereActivite)
                End If
                If (.DateDernierLogin = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDernierLogin", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDernierLogin", SqlDbType.DateTime, .DateDernierLogin)
                End If
                If (.DatePassword = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "datePassword", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "datePassword", SqlDbType.DateTime, .DatePassword)
                End If
                If (.EstEnLigne) Then
                    MssqlCommun.AddParamToCommand(cmd, "estEnLigne", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estEnLigne", SqlDbType.Char, "0")
                End If
                If (.EstBarre) Then
                    MssqlCommun.AddParamToCommand(cmd, "estBarre", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "estBarre", SqlDbType.Char, "0")
                End If
                If (.DateBarre = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateBarre", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateBarre", SqlDbType.DateTime, .DateBarre)
                End If
                MssqlCommun.AddParamToCommand(cmd, "nombreEchecPassword", SqlDbType.Int, .NombreEchecPassword)
                If (.DateDebutEchecPassword = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecPassword", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecPassword", SqlDbType.DateTime, .DateDebutEchecPassword)
                End If
                MssqlCommun.AddParamToCommand(cmd, "nombreEchecQuestion", SqlDbType.Int, .NombreEchecQuestion)
                If (.DateDebutEchecQuestion = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecQuestion", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "dateDebutEchecQuestion", SqlDbType.DateTime, .DateDebutEchecQuestion)
                End If
                ' As in CreateUser, this must run before ModifieLe and ModifiePar are read on the
                ' next lines, or the update would store the earlier audit values.
                .ModifyDateModifUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                If (.WhenChangedAD = Date.MinValue) Then
                    MssqlCommun.AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "whenchangedad", SqlDbType.DateTime, .WhenChangedAD)
                End If
                ' SignatureJson is written only here; CreateUser does not set it.
                MssqlCommun.AddParamToCommand(cmd, "signaturejson", SqlDbType.VarChar, .SignatureJson)
                If (.IsAzureADUser) Then
                    MssqlCommun.AddParamToCommand(cmd, "isazureaduser", SqlDbType.Char, "1")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "isazureaduser", SqlDbType.Char, "0")
                End If
                ' The Id assigned by CreateUser or read by GetUserDataFromReader selects the row
                ' to update.
                MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
            End With

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' NULL becomes "0" and so reads as False. Only the exact ordinal string "1" gives True; "0",
    ''' an empty string or "Y" all give False.
    ''' </summary>
    Private Function GetBoolValue(reader As SqlDataReader, index As Integer) As Boolean
        Dim val As String = "0"
        If (Not reader.IsDBNull(index)) Then val = EncodeString(reader.GetString(index))
        Return String.CompareOrdinal(val, "1") = 0
    End Function

    ''' <summary>
    ''' Maps the current row by position using the SQLFETCHUSER column order, so the caller must
    ''' already have called Read. A NULL column leaves its property as the new MembershipUserData
    ''' set it. Username, Email and Password are read with no NULL check, so a NULL there throws,
    ''' and the calling method wraps that as DALException.
    ''' </summary>
    Private Function GetUserDataFromReader(reader As SqlDataReader) As MembershipUserData
        Dim user As New MembershipUserData
        With reader
            ' Read as Int64, which matches the BigInt type used for the @Id output parameter and
            ' for the Id lookups.
            user.Id = .GetInt64(0)
            user.Username = EncodeString(.GetString(1))
            user.Email = EncodeString(.GetString(2))
            If (Not .IsDBNull(3)) Then user.Commentaire = EncodeString(.GetString(3))
            ' Password is kept exactly as stored, without EncodeString, unlike the other text
            ' columns.
            user.Password = .GetString(4)
            If (Not .IsDBNull(5)) Then user.PasswordQuestion = EncodeString(.GetString(5))
            If (Not .IsDBNull(6)) Then user.PasswordReponse = EncodeString(.GetString(6))
            user.EstApprouve = GetBoolValue(reader, 7)
            If (Not .IsDBNull(8)) Then user.DateDerniereActivite = .GetDateTime(8)
            If (Not .IsDBNull(9)) Then user.DateDernierLogin = .GetDateTime(9)
            If (Not .IsDBNull(10)) Then user.DatePassword = .GetDateTime(10)
            user.EstEnLigne = GetBoolValue(reader, 11)
            user.EstBarre = GetBoolValue(reader, 12)
            If (Not .IsDBNull(13)) Then user.DateBarre = .GetDateTime(13)
            ' The failure counters are read as decimal and then converted. GetDecimal throws
            ' InvalidCastException if the column is not a decimal type, so changing that column
            ' type means changing this read. Convert.ToInt32 rounds any fraction and throws
            ' OverflowException outside the Int32 range.
            If (Not .IsDBNull(14)) Then user.NombreEchecPassword = Convert.ToInt32(.GetDecimal(14))
            If (Not .IsDBNull(15)) Then user.DateDebutEchecPassword = .GetDateTime(15)
            If (Not .IsDBNull(16)) Then user.NombreEchecQuestion = Convert.ToInt32(.GetDecimal(16))
            If (Not .IsDBNull(17)) Then user.DateDebutEchecQuestion = .GetDateTime(17)

            ' The audit columns are optional; each one is assigned only when it is not NULL.
            If (Not .IsDBNull(18)) Then user.CreerLe = .GetDateTime(18)
            If (Not .IsDBNull(19)) Then user.CreerPar = EncodeString(.GetString(19))
            If (Not .IsDBNull(20)) Then user.ModifieLe = .GetDateTime(20)
            If (Not .IsDBNull(21)) Then user.ModifiePar = EncodeString(.GetString(21))
            If (Not .IsDBNull(22)) Then user.WhenChangedAD = .GetDateTime(22)
            ' The JSON text is kept exactly as stored, without EncodeString.
            If (Not .IsDBNull(23)) Then user.SignatureJson = .GetString(23)
            ' On NULL the property is left unset; GetBoolValue alone would also have given False
            ' for NULL.
            If (Not .IsDBNull(24)) Then user.IsAzureADUser = GetBoolValue(reader, 24)
        End With
        Return user
    End Function
End Class
