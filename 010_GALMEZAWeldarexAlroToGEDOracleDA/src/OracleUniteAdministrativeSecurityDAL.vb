' Reads and writes per-user and per-group access rights on administrative units. The rights are
' stored in SYGID_UNITADMSECURITY and joined to SYGID_UNITEADMINISTRATIVE for the unit description
' or code. Every operation takes its connection from the inherited Session, passes its command to
' Session.BindToTransaction, and builds its SQL from the shared select or a local statement plus
' optional filters. Fetches map rows through CreateUniteAdministrativeSecurityFromDataReader,
' whose column ordinals follow the SQLFETCHSECURITY select list. Any failure is logged and
' rethrown as a DALException wrapping the original, and commands and readers are released in
' Finally blocks. Only the update opens and closes its own transaction, and only when none is
' active.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades

Public Class OracleUniteAdministrativeSecurityDAL
       Inherits BaseDAL
       Implements IUniteAdministrativeSecurityDAL
       ''' <summary>
       ''' Format template for the DALException messages: {0} receives the operation name and the
       ''' caught exception's message is appended after the colon. For example, "...execute the
       ''' 'SaveUniteAdmSecurity' command on the Oracle data source: " is followed by the Oracle
       ''' error text.
       ''' </summary>
       Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
       ''' <summary>
       ''' Shared by all instances; each catch block logs through it before wrapping and rethrowing.
       ''' </summary>
       Private Shared m_logger As Logger = LoggingManager.GetLogger()

       ''' <summary>
       ''' Base select used by the fetch methods, which append their own WHERE clause. Its column
       ''' order, USERNAME at 0 through DESCRIPTION at 9, is what the two reader-mapping functions
       ''' read by ordinal, so reordering or inserting columns here must be matched there. Because
       ''' of the inner join, a security row whose unit is absent from SYGID_UNITEADMINISTRATIVE is
       ''' not returned.
       ''' </summary>
       Private Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDUNITEADMINISTRATIVE, S.GRANTREAD, S.GRANTADD, S.GRANTMODIFY, S.GRANTDELETE, S.DEFAULT_, S.IDCONFIDENTIALITY, S.IDGROUP, U.DESCRIPTION" & _
                                                " FROM SYGID_UNITADMSECURITY S" & _
                                                " INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE "

       ''' <summary>
       ''' The session exposes its connection untyped. CType throws InvalidCastException if it is
       ''' not an OracleConnection, and since every caller reads this inside its Try, that surfaces
       ''' as a DALException.
       ''' </summary>
       Private ReadOnly Property DataSourceConnection As OracleConnection
           Get
               Return CType(Session.Connection, OracleConnection)
           End Get
       End Property

       ''' <summary>
       ''' Looks up the row for one user on one unit. When no row matches, the freshly constructed,
       ''' unfilled UniteAdministrativeSecurity is returned rather than Nothing, so callers must
       ''' tell "not found" apart by its property values.
       ''' </summary>
       Private Function GetUniteAdmSecurity(userName As String, idUniteAdministrative As Long) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.GetUniteAdmSecurity
           Dim objUniteAdministrativeSecurity As UniteAdministrativeSecurity = New UniteAdministrativeSecurity
           Dim sQuery As String =
               SQLFETCHSECURITY & _
               " WHERE userName = :userName AND S.idUniteAdministrative= :idUniteAdministrative"
           Dim objReader As OracleDataReader = Nothing
           Dim cmdFetch As OracleCommand = Nothing

           Try
               cmdFetch = New OracleCommand
               With cmdFetch
                   .CommandType = CommandType.Text
                   .Connection = DataSourceConnection
                   Session.BindToTransaction(cmdFetch)
                   .CommandText = sQuery
                   ' Parameters are added in the order their placeholders appear in the text,
                   ' :userName then :idUniteAdministrative, as every method in this class does.
                   OracleCommon.AddParamToCommand(cmdFetch, "userName", OracleDbType.Varchar2, userName)
                   OracleCommon.AddParamToCommand(cmdFetch, "idUniteAdministrative", OracleDbType.Int64, idUniteAdministrative)

                   ' SingleRow asks the provider for one row only; if several rows matched, only
                   ' the first is mapped.
                   objReader = .ExecuteReader(CommandBehavior.SingleRow)
                   If objReader.Read Then
                       objUniteAdministrativeSecurity = CreateUniteAdministrativeSecurityFromDataReader(objReader)
                   End If
               End With
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdministrativeSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdministrativeSecurity") & ex.Message, ex)
           Finally
               ' Both variables start as Nothing, so this cleanup also works when the failure
               ' happened before the command or reader existed. The reader is closed before its
               ' command is disposed.
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If
               If Not cmdFetch Is Nothing Then
                   cmdFetch.Dispose()
               End If
           End Try
           Return objUniteAdministrativeSecurity
       End Function

       ''' <summary>
       ''' Returns every security row for either a user or a group, optionally limited to one
       ''' convention, with the unit code filled in per row on request. An empty list, not Nothing,
       ''' comes back when nothing matches.
       ''' </summary>
       Private Function GetAllUniteAdmSecurity(userName As String, idGroup As Long, idConvention As Long, getInfosUnitAdm As Boolean) As UniteAdministrativeSecurityList Implements IUniteAdministrativeSecurityDAL.GetAllUniteAdmSecurity
           Dim objUniteAdmSecurityList As UniteAdministrativeSecurityList = New UniteAdministrativeSecurityList()
           Dim objReader As OracleDataReader = Nothing
           Dim cmdFetch As OracleCommand = Nothing
           ' The filter is built clause by clause. Each clause's parameter is added right when its
           ' text is appended, so parameter order follows placeholder order whatever combination
           ' of arguments is given.
           Dim where As String = String.Empty
           Try
               cmdFetch = OracleCommon.CreateOracleTextCommand(SQLFETCHSECURITY, DataSourceConnection)
               Session.BindToTransaction(cmdFetch)
               ' A convention id of 0 or less means no convention filter.
               If idConvention > 0 Then
                   where &= " idConvention = :idConvention "
                   OracleCommon.AddParamToCommand(cmdFetch, "idConvention", OracleDbType.Varchar2, idConvention.ToString())
               End If
               ' idGroup = 0 selects by user name; any other value, including a negative one,
               ' selects by group and ignores userName. Example: idConvention 5 with idGroup 0
               ' gives " idConvention = :idConvention  AND  username = :username ".
               If idGroup = 0 Then
                   If Not String.IsNullOrEmpty(where) Then
                       where &= " AND "
                   End If
                   where &= " username = :username "
                   OracleCommon.AddParamToCommand(cmdFetch, "username", OracleDbType.Varchar2, userName)
               Else
                   If Not String.IsNullOrEmpty(where) Then
                       where &= " AND "
                   End If
                   where &= "idgroup = :idgroup "
                   OracleCommon.AddParamToCommand(cmdFetch, "idgroup", OracleDbType.Varchar2, idGroup.ToString())
               End If
               ' Both branches above append a clause, so a WHERE is always added here.
               If Not String.IsNullOrEmpty(where) Then
                   cmdFetch.CommandText &= " WHERE " & where
               End If
               objReader = cmdFetch.ExecuteReader
               Dim uaSec As UniteAdministrativeSecurity = Nothing
               While objReader.Read()
                   uaSec = CreateUniteAdministrativeSecurityFromDataReader(objReader)
                   ' When requested, each row makes one extra
                   ' UniteAdministrative.GetUniteAdministrative call on the same session while
                   ' this reader is still open, so N rows mean N further calls. Its Code is copied
                   ' into CodeUnitAdm.
                   If getInfosUnitAdm Then
                       'Récupération des informations de l'Unité administrative pour détail
                       uaSec.CodeUnitAdm = UniteAdministrative.GetUniteAdministrative(Me.Session, uaSec.Iduniteadministrative).Code
                   End If
                   objUniteAdmSecurityList.Add(uaSec)
               End While
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUniteAdmSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If
               If Not cmdFetch Is Nothing Then
                   cmdFetch.Dispose()
               End If
           End Try
           Return objUniteAdmSecurityList
       End Function

       ''' <summary>
       ''' Inserts one security row and returns the same instance it was given; nothing is read back
       ''' from the database. Sentinel values become NULL: an empty or Nothing UserName,
       ''' IdConfidentiality of -1 and IdGroup of 0. A group row is thus stored with USERNAME NULL
       ''' and its IDGROUP set, and a user row with IDGROUP NULL. Unlike UpdateUniteAdmSecurity, it
       ''' opens no transaction of its own.
       ''' </summary>
       Private Function SaveUniteAdmSecurity(newObject As UniteAdministrativeSecurity) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.SaveUniteAdmSecurity
           Dim sQuery As String = "INSERT INTO SYGID_UNITADMSECURITY (USERNAME, IDUNITEADMINISTRATIVE, GRANTREAD, GRANTADD, GRANTMODIFY, GRANTDELETE, DEFAULT_, IDCONFIDENTIALITY, IDGROUP) VALUES (:username, :iduniteadministrative, :grantread, :grantadd, :grantmodify, :grantdelete, :default_, :idconfidentiality, :idgroup)"
           Dim cmdInsert As OracleCommand = Nothing

           Try
               With newObject
                   cmdInsert = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
                   Session.BindToTransaction(cmdInsert)
                   If String.IsNullOrEmpty(.UserName) Then
                       OracleCommon.AddParamToCommand(cmdInsert, "username", OracleDbType.Varchar2, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdInsert, "username", OracleDbType.Varchar2, .UserName)
                   End If
                   ' Parameters follow the column order of the VALUES list.
                   OracleCommon.AddParamToCommand(cmdInsert, "iduniteadministrative", OracleDbType.Int64, .Iduniteadministrative)
                   OracleCommon.AddParamToCommand(cmdInsert, "grantread", OracleDbType.Varchar2, .GrantRead)
                   OracleCommon.AddParamToCommand(cmdInsert, "grantadd", OracleDbType.Varchar2, .GrantAdd)
                   OracleCommon.AddParamToCommand(cmdInsert, "grantmodify", OracleDbType.Varchar2, .GrantModify)
                   OracleCommon.AddParamToCommand(cmdInsert, "grantdelete", OracleDbType.Varchar2, .GrantDelete)
                   OracleCommon.AddParamToCommand(cmdInsert, "default_", OracleDbType.Varchar2, .Default_)
                   ' -1 is the marker for no confidentiality level; any other value, including 0,
                   ' is stored as given.
                   If .IdConfidentiality = -1 Then
                       OracleCommon.AddParamToCommand(cmdInsert, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdInsert, "idconfidentiality", OracleDbType.Int64, .IdConfidentiality)
                   End If
                   ' Here 0 is the no-group marker, the same value GetAllUniteAdmSecurity treats
                   ' as "select by user".
                   If .IdGroup = 0 Then
                       OracleCommon.AddParamToCommand(cmdInsert, "idgroup", OracleDbType.Int64, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdInsert, "idgroup", OracleDbType.Int64, .IdGroup)
                   End If

                   cmdInsert.ExecuteNonQuery()
               End With
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'SaveUniteAdmSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "SaveUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not cmdInsert Is Nothing Then
                   cmdInsert.Dispose()
               End If
           End Try
           Return newObject
       End Function

       ''' <summary>
       ''' Updates the row keyed by username (for group rows, the group) and unit. When the session
       ''' has no transaction, this method opens one and commits or rolls back only that one.
       ''' Otherwise the caller's transaction owns the outcome. Matching zero rows is not treated as an error.
       ''' </summary>
       Private Sub UpdateUniteAdmSecurity(newObject As UniteAdministrativeSecurity) Implements IUniteAdministrativeSecurityDAL.UpdateUniteAdmSecurity
           ' NULL never equals NULL in SQL, so the first alternative cannot match rows without a
           ' user name; the second finds such a row by its group instead. Example: UserName "" and
           ' IdGroup 4 bind :username as NULL and match the row with USERNAME NULL and IDGROUP 4
           ' on the given unit. The SET writes idgroup from the same value, so a group row keeps
           ' its group while a user row can have its group changed or cleared.
           Dim sQuery As String = "UPDATE SYGID_UNITADMSECURITY SET GRANTREAD = :grantread, GRANTADD = :grantadd, GRANTMODIFY = :grantmodify, GRANTDELETE = :grantdelete, DEFAULT_ = :default_, IDCONFIDENTIALITY = :idconfidentiality, idgroup=:idgroup WHERE (USERNAME = :username OR (USERNAME IS NULL AND :username IS NULL AND IDGROUP = :idgroup)) and IDUNITEADMINISTRATIVE = :iduniteadministrative"
           Dim cmdUpdate As OracleCommand = Nothing
           Dim bUsedTransaction As Boolean

           ' The transaction is begun before the Try, so a failure inside BeginTransaction itself
           ' propagates unwrapped and with no rollback attempt.
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bUsedTransaction = True
               Session.BeginTransaction()
           Else
               bUsedTransaction = False
           End If

           Try
               With newObject
                   cmdUpdate = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
                   Session.BindToTransaction(cmdUpdate)
                   OracleCommon.AddParamToCommand(cmdUpdate, "grantread", OracleDbType.Varchar2, .GrantRead)
                   OracleCommon.AddParamToCommand(cmdUpdate, "grantadd", OracleDbType.Varchar2, .GrantAdd)
                   OracleCommon.AddParamToCommand(cmdUpdate, "grantmodify", OracleDbType.Varchar2, .GrantModify)
                   OracleCommon.AddParamToCommand(cmdUpdate, "grantdelete", OracleDbType.Varchar2, .GrantDelete)
                   OracleCommon.AddParamToCommand(cmdUpdate, "default_", OracleDbType.Varchar2, .Default_)
                   ' Same NULL markers as SaveUniteAdmSecurity: -1 for confidentiality and 0 for
                   ' group.
                   If .IdConfidentiality = -1 Then
                       OracleCommon.AddParamToCommand(cmdUpdate, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdUpdate, "idconfidentiality", OracleDbType.Int64, .IdConfidentiality)
                   End If
                   If .IdGroup = 0 Then
                       OracleCommon.AddParamToCommand(cmdUpdate, "idgroup", OracleDbType.Int64, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdUpdate, "idgroup", OracleDbType.Int64, .IdGroup)
                   End If
                   ' The key parameters are added last because :username and
                   ' :iduniteadministrative come after the SET list in the text. Keep this order
                   ' in step with the SQL. As in the insert, an empty or Nothing username is
                   ' bound as NULL.
                   If String.IsNullOrEmpty(.UserName) Then
                       OracleCommon.AddParamToCommand(cmdUpdate, "username", OracleDbType.Varchar2, DBNull.Value)
                   Else
                       OracleCommon.AddParamToCommand(cmdUpdate, "username", OracleDbType.Varchar2, .UserName)
                   End If
                   OracleCommon.AddParamToCommand(cmdUpdate, "iduniteadministrative", OracleDbType.Int64, .Iduniteadministrative)
                   cmdUpdate.ExecuteNonQuery()
                   ' The commit sits inside the Try, so a failing commit also reaches the rollback
                   ' path below.
                   If bUsedTransaction Then
                       Session.CommitTransaction()
                   End If
               End With
           Catch ex As Exception
               ' When the caller owns the transaction, nothing is rolled back here, and the
               ' wrapped exception leaves that decision to the caller.
               If bUsedTransaction Then
                   Session.RollbackTransaction()
               End If
               m_logger.Error("Erreur à l'exécution de la fonction 'UpdateUniteAdmSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "UpdateUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not cmdUpdate Is Nothing Then
                   cmdUpdate.Dispose()
               End If
           End Try
       End Sub

       ''' <summary>
       ''' Removes all rows of one user, or, when idConvention is above 0, only those whose unit
       ''' belongs to that convention. Example: idConvention 0 deletes every unit right of the user,
       ''' while idConvention 3 leaves rows for units of other conventions untouched. It runs under
       ''' whatever transaction the session already has and opens none.
       ''' </summary>
       Private Sub DeleteAllUniteAdmSecurity(userName As String, idConvention As Long) Implements IUniteAdministrativeSecurityDAL.DeleteAllUniteAdmSecurity
           Dim sQuery As String = "DELETE FROM SYGID_UNITADMSECURITY WHERE username = :userName"
           Dim cmdDelete As OracleCommand = Nothing

           Try
               cmdDelete = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
               Session.BindToTransaction(cmdDelete)
               ' The user parameter is added before the optional convention clause is appended,
               ' which keeps parameter order equal to placeholder order.
               OracleCommon.AddParamToCommand(cmdDelete, "userName", OracleDbType.Varchar2, userName)
               If idConvention > 0 Then
                   ' Rows are tied to a convention through their unit in
                   ' SYGID_UNITEADMINISTRATIVE, using the unit id held on each security row.
                   cmdDelete.CommandText &= " and iduniteadministrative in (select iduniteadministrative from sygid_uniteadministrative where idconvention = :idConvention)"
                   OracleCommon.AddParamToCommand(cmdDelete, "idConvention", OracleDbType.Int64, idConvention)
               End If
               cmdDelete.ExecuteNonQuery()
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUniteAdmSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not cmdDelete Is Nothing Then
                   cmdDelete.Dispose()
               End If
           End Try
       End Sub

       ''' <summary>
       ''' Overload keyed by group id instead of user name, with the same optional convention
       ''' narrowing. The Long first argument is what selects this version over the String one.
       ''' </summary>
       Private Sub DeleteAllUniteAdmSecurity(idGroup As Long, idConvention As Long) Implements IUniteAdministrativeSecurityDAL.DeleteAllUniteAdmSecurity
           Dim sQuery As String = "DELETE FROM SYGID_UNITADMSECURITY WHERE idGroup = :idGroup"
           Dim cmdDelete As OracleCommand = Nothing

           Try
               cmdDelete = OracleCommon.CreateOracleTextCommand(sQuery, DataSourceConnection)
               Session.BindToTransaction(cmdDelete)
               OracleCommon.AddParamToCommand(cmdDelete, "idGroup", OracleDbType.Int64, idGroup)
               If idConvention > 0 Then
                   cmdDelete.CommandText &= " and iduniteadministrative in (select iduniteadministrative from sygid_uniteadministrative where idconvention = :idConvention)"
                   OracleCommon.AddParamToCommand(cmdDelete, "idConvention", OracleDbType.Int64, idConvention)
               End If
               cmdDelete.ExecuteNonQuery()
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUniteAdmSecurity'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not cmdDelete Is Nothing Then
                   cmdDelete.Dispose()
               End If
           End Try
       End Sub

       ''' <summary>
       ''' Collects the unit ids of every row marked Default_ = 'O' in a convention, across all
       ''' users and groups. No DISTINCT is applied, so a unit that is the default for several users
       ''' appears once per matching row. Ids are read as Int64 and returned as Double.
       ''' </summary>
       Private Function GetAllUniteAdmSecurityDefault(idConvention As Long) As SortableBindingList(Of Double) Implements IUniteAdministrativeSecurityDAL.GetAllUniteAdmSecurityDefault
           Dim collIDUniteAdmSecurity As SortableBindingList(Of Double) = New SortableBindingList(Of Double)
           Dim sQuery As String =
               SQLFETCHSECURITY & _
               " WHERE idConvention = :idConvention" & _
               " AND Default_ = 'O'"
           Dim objReader As OracleDataReader = Nothing
           Dim cmdFetch As OracleCommand = Nothing

           Try
               cmdFetch = New OracleCommand
               With cmdFetch
                   .CommandType = CommandType.Text
                   .Connection = DataSourceConnection
                   Session.BindToTransaction(cmdFetch)
                   .CommandText = sQuery
                   OracleCommon.AddParamToCommand(cmdFetch, "idConvention", OracleDbType.Int64, idConvention)
                   objReader = .ExecuteReader

                   ' Each matching row adds one entry; a convention with no defaults gives an
                   ' empty list.
                   While objReader.Read()
                       collIDUniteAdmSecurity.Add(CreateIDUniteAdministrativeSecurityFromDataReader(objReader))
                   End While
               End With
           Catch ex As Exception
               m_logger.Error("Erreur à l'excéution de la fonction 'GetAllUniteAdmSecurityDefault'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUniteAdmSecurity") & ex.Message, ex)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If
               If Not cmdFetch Is Nothing Then
                   cmdFetch.Dispose()
               End If
           End Try
           Return collIDUniteAdmSecurity
       End Function

       ''' <summary>
       ''' Returns the default ('O') row for one user in one convention. SingleRow keeps only the
       ''' first row if several are flagged, and a blank object is returned when none is.
       ''' </summary>
       Private Function GetUniteAdmSecurityDefaultForUser(idConvention As Long, userName As String) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.GetUniteAdmSecurityDefaultForUser
           Dim objUniteAdministrativeSecurity As UniteAdministrativeSecurity = New UniteAdministrativeSecurity
           Dim sQuery As String =
               SQLFETCHSECURITY & _
               " WHERE idConvention = :idConvention" & _
               " AND userName = :userName" & _
               " AND Default_ = 'O' "
           Dim objReader As OracleDataReader = Nothing
           Dim cmdFetch As OracleCommand = Nothing

           Try
               cmdFetch = New OracleCommand
               With cmdFetch
                   .CommandType = CommandType.Text
                   .Connection = DataSourceConnection
                   Session.BindToTransaction(cmdFetch)
                   .CommandText = sQuery
                   OracleCommon.AddParamToCommand(cmdFetch, "idConvention", OracleDbType.Int64, idConvention)
                   OracleCommon.AddParamToCommand(cmdFetch, "userName", OracleDbType.Varchar2, userName)
                   objReader = .ExecuteReader(CommandBehavior.SingleRow)

                   If objReader.Read Then
                       objUniteAdministrativeSecurity = CreateUniteAdministrativeSecurityFromDataReader(objReader)
                   End If
               End With
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdmSecurityDefaultForUser'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdmSecurityDefaultForUser") & ex.Message, ex)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If
               If Not cmdFetch Is Nothing Then
                   cmdFetch.Dispose()
               End If
           End Try
           Return objUniteAdministrativeSecurity
       End Function

       ''' <summary>
       ''' Returns the distinct codes of units the user may read (GRANTREAD = 'O'), optionally
       ''' limited to a set of conventions. The convention ids are written into the SQL text as
       ''' numbers, while the user name stays a bound parameter. An empty list means every
       ''' convention; a Nothing list fails at Count and comes back as a DALException.
       ''' </summary>
       Private Function GetUniteAdmCodeGrantReadForUser(idConventionList As List(Of Long), userName As String) As List(Of String) Implements IUniteAdministrativeSecurityDAL.GetUniteAdmCodeGrantReadForUser
           Dim colCodeUniteAdm As List(Of String) = New List(Of String)
           Dim sQuery As String =
               "SELECT DISTINCT U.CODE" &
               " FROM SYGID_UNITADMSECURITY S" & _
               " INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE " & _
               " WHERE userName = :userName" & _
               " AND GRANTREAD = 'O'"
           Dim objReader As OracleDataReader = Nothing
           Dim cmdFetch As OracleCommand = Nothing

           Try
               cmdFetch = New OracleCommand
               With cmdFetch
                   .CommandType = CommandType.Text
                   .Connection = DataSourceConnection
                   Session.BindToTransaction(cmdFetch)
                   .CommandText = sQuery
                   If idConventionList.Count > 0 Then
                       Dim sbList As System.Text.StringBuilder = New System.Text.StringBuilder()
                       Dim idConvention As Long
                       ' Example: ids {3, 7} build ",3,7"; removing the first character gives
                       ' "3,7", so the filter reads " AND idConvention in (3,7)". The Count check
                       ' above guarantees there is a leading comma to remove.
                       For Each idConvention In idConventionList
                           sbList.Append("," + idConvention.ToString())
                       Next
                       sbList.Remove(0, 1)
                       cmdFetch.CommandText &= " AND idConvention in (" + sbList.ToString() + ")"
                   End If
                   OracleCommon.AddParamToCommand(cmdFetch, "userName", OracleDbType.Varchar2, userName)
                   objReader = .ExecuteReader
                   While objReader.Read()
                       ' Column 0 is U.CODE, read without a null check, so a NULL code makes
                       ' GetString throw and ends as a DALException.
                       colCodeUniteAdm.Add(EncodeString(objReader.GetString(0)))
                   End While
               End With
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdmCodeGrantReadForUser'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdmCodeGrantReadForUser") & ex.Message, ex)
           Finally
               If Not objReader Is Nothing Then
                   If Not objReader.IsClosed Then
                       objReader.Close()
                       objReader.Dispose()
                   End If
               End If
               If Not cmdFetch Is Nothing Then
                   cmdFetch.Dispose()
               End If
           End Try
           Return colCodeUniteAdm
       End Function

       ''' <summary>
       ''' Maps the reader's current row by ordinal to a new UniteAdministrativeSecurity, in
       ''' SQLFETCHSECURITY column order, without advancing the reader. Columns 0, 7, 8 and 9 may be
       ''' NULL and then leave their properties at the new object's defaults. Columns 1 to 6 are
       ''' read unchecked, so they must hold values or the Get call throws. Each string passes
       ''' through EncodeString.
       ''' </summary>
       Private Shared Function CreateUniteAdministrativeSecurityFromDataReader(ByRef objReader As OracleDataReader) As UniteAdministrativeSecurity
           Dim objUniteAdministrativeSecurity As UniteAdministrativeSecurity = New UniteAdministrativeSecurity
           With objReader
               If Not objReader.IsDBNull(0) Then
                   objUniteAdministrativeSecurity.UserName = EncodeString(objReader.GetString(0))
               End If
               objUniteAdministrativeSecurity.Iduniteadministrative = objReader.GetInt64(1)
               objUniteAdministrativeSecurity.GrantRead = EncodeString(objReader.GetString(2))
               objUniteAdministrativeSecurity.GrantAdd = EncodeString(objReader.GetString(3))
               objUniteAdministrativeSecurity.GrantModify = EncodeString(objReader.GetString(4))
               objUniteAdministrativeSecurity.GrantDelete = EncodeString(objReader.GetString(5))
               objUniteAdministrativeSecurity.Default_ = EncodeString(objReader.GetString(6))
               If Not objReader.IsDBNull(7) Then
                   objUniteAdministrativeSecurity.IdConfidentiality = objReader.GetInt64(7)
               End If
               If Not objReader.IsDBNull(8) Then
                   objUniteAdministrativeSecurity.IdGroup = objReader.GetInt64(8)
               End If
               If Not objReader.IsDBNull(9) Then
                   objUniteAdministrativeSecurity.Description = EncodeString(objReader.GetString(9))
               End If
           End With
           Return objUniteAdministrativeSecurity
       End Function

       ''' <summary>
       ''' Reads only column 1, IDUNITEADMINISTRATIVE, and widens the Int64 to Double for the list
       ''' built by GetAllUniteAdmSecurityDefault.
       ''' </summary>
       Private Shared Function CreateIDUniteAdministrativeSecurityFromDataReader(ByRef objReader As OracleDataReader) As Double
           Return objReader.GetInt64(1)
       End Function
   End Class
