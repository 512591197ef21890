Imports GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace Form
    ''' <summary>
    ''' Data access for CSP_FICHIERTRUSTMODEL, where each row is one approver of one object, with a
    ''' NUMBERSORT position, an approval date, a delegate id and a rank flag. Save seeds an object's
    ''' chain from a trust model, Approve stamps one row, Disapprove clears stamps, and the query
    ''' methods read chains back. Writing methods share one transaction pattern built on Session.
    ''' The generic GetAll overloads and Save(entity) from the base interface throw
    ''' NotSupportedException, so rows are only written through the two-argument Save.
    ''' </summary>
    Public Class OracleFileObjectTrustModelDAL
        Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
        Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL

        ''' <summary>
        ''' Backing field for the TrustModelDAL property, which fills it on first use. Read it only
        ''' through that property, because the field stays Nothing until then.
        ''' </summary>
        Private m_TrustModelDAL As ITrustModelDAL
        ''' <summary>
        ''' Used by every catch block that wraps an error: {0} receives the method name, and the
        ''' caught exception's message is appended after the trailing space.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        ''' <summary>
        ''' Removes a single approver row by its row id, not by object id; only Delete uses it.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_FICHIERTRUSTMODEL WHERE CSP_FICHIERTRUSTMODEL.Id = :id"
        ''' <summary>
        ''' Removes every approver row of one object. Save runs it before inserting the new chain,
        ''' so that rows from an earlier model are not left behind.
        ''' </summary>
        Private Const SQL_DELETEALL As String = "DELETE FROM CSP_FICHIERTRUSTMODEL WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = :idobject"
        ''' <summary>
        ''' Delegate and rank are always inserted as 0; only Approve sets them.
        ''' </summary>
        Private Const SQL_INSERT As String = "INSERT INTO CSP_FICHIERTRUSTMODEL (IDOBJECT, IDMODEL, IDUSER, NUMBERSORT, APPROVALDATETIME, IDDELEGATEUSERAPPROVING, RANKLEVELAPPROVER) VALUES (:idobject, :idmodel, :iduser, :numbersort, :approvaldatetime, 0, 0)"
        ''' <summary>
        ''' Column order here is relied on by CreateTrustModelFromDataReader, which reads
        ''' RANKLEVELAPPROVER at index 7.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT     CSP_FICHIERTRUSTMODEL.ID, CSP_FICHIERTRUSTMODEL.IDOBJECT, " & _
                                    "    CSP_FICHIERTRUSTMODEL.IDMODEL, CSP_FICHIERTRUSTMODEL.IDUSER, " & _
                                    "    CSP_FICHIERTRUSTMODEL.NUMBERSORT, CSP_FICHIERTRUSTMODEL.APPROVALDATETIME, CSP_FICHIERTRUSTMODEL.IDDELEGATEUSERAPPROVING, CSP_FICHIERTRUSTMODEL.RANKLEVELAPPROVER " & _
                                    " FROM CSP_FICHIERTRUSTMODEL "
        ''' <summary>
        ''' Same columns and order as SQL_SELECT, joined to OBJET so callers can filter on object
        ''' fields.
        ''' </summary>
        Private Const SQL_SELECT_APPROVALS As String = "SELECT     CSP_FICHIERTRUSTMODEL.ID, CSP_FICHIERTRUSTMODEL.IDOBJECT, " & _
                                    "    CSP_FICHIERTRUSTMODEL.IDMODEL, CSP_FICHIERTRUSTMODEL.IDUSER, " & _
                                    "    CSP_FICHIERTRUSTMODEL.NUMBERSORT, CSP_FICHIERTRUSTMODEL.APPROVALDATETIME, CSP_FICHIERTRUSTMODEL.IDDELEGATEUSERAPPROVING, CSP_FICHIERTRUSTMODEL.RANKLEVELAPPROVER " & _
                                    "FROM CSP_FICHIERTRUSTMODEL JOIN OBJET on OBJET.ID = CSP_FICHIERTRUSTMODEL.IDOBJECT"

        ''' <summary>
        ''' Shared by all instances. Every catch block logs through it before rethrowing, so each
        ''' failure is logged once at the method that first catches it.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Each command in this class is created on this connection. Nothing here opens or closes
        ''' the connection, so the Session must already hold a usable one.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                ' Session.Connection must be an OracleConnection; any other type makes this cast
                ' throw.
                Return DirectCast(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Gives access to the trust model definitions, which Save needs to know which users to
        ''' insert and in what order.
        ''' </summary>
        Private ReadOnly Property TrustModelDAL() As ITrustModelDAL
            Get
                ' Resolved once through the factory under the "trustmodel" key, then reused for
                ' the life of this instance.
                If m_TrustModelDAL Is Nothing Then
                    ' Passing the same Session lets the model lookup share this instance's
                    ' connection state. If the factory returns an object that does not implement
                    ' ITrustModelDAL, the DirectCast throws.
                    m_TrustModelDAL = DirectCast(Factory.GetDAL(Session, "trustmodel"), ITrustModelDAL)
                End If
                Return m_TrustModelDAL
            End Get
        End Property

        ''' <summary>
        ''' Returns True whenever the statement runs, even if no row had that id, because the
        ''' affected-row count is not checked. It never returns False: every failure ends as a
        ''' DALException.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements IFileObjectTrustModelDAL.Delete
            Dim cmdToExecute As OracleCommand = Nothing
            ' This flag starts False. It is set only when this method opens the transaction
            ' itself, and both the commit and the rollback below depend on it.
            Dim performTransactionCommit As Boolean

            ' The transaction is committed or rolled back here only when this method opened it.
            ' Inside a caller's transaction, a failure is rethrown and the caller decides.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                performTransactionCommit = True
                Session.BeginTransaction()
            End If
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                ' This must come after the command is created and before it runs, so the delete
                ' takes part in the session's current transaction, whether that transaction was
                ' opened just above or by a caller.
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "Id", OracleDbType.Int64, id)
                ' The number of affected rows is ignored, so zero rows counts as success.
                cmdToExecute.ExecuteNonQuery()
                If performTransactionCommit Then Session.CommitTransaction()
                Return True
            Catch ex As Exception
                If performTransactionCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                ' The original exception is kept as the inner exception. The message becomes the
                ' ERRORMESSAGE prefix with "Delete" filled in, followed by the original text.
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                ' This runs after the commit or rollback, on both paths. It is skipped only if
                ' creating the command failed.
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Uses the same owned-or-joined transaction pattern as Delete. Its only caller, Save, has
        ''' a transaction open by then, so here the flag stays False and a failure is wrapped and
        ''' passed up to Save, which rolls back and wraps it again.
        ''' </summary>
        Private Function DeleteAll(ByVal idObject As Long) As Boolean
            Dim cmdToExecute As OracleCommand = Nothing
            Dim performTransactionCommit As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                performTransactionCommit = True
                Session.BeginTransaction()
            End If
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(SQL_DELETEALL, DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "idobject", OracleDbType.Int64, idObject)
                cmdToExecute.ExecuteNonQuery()
                If performTransactionCommit Then Session.CommitTransaction()
                Return True
            Catch ex As Exception
                If performTransactionCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
        End Function


        ''' <summary>
        ''' Maps the row the reader is currently on into a FileObjectTrustModel. The caller must
        ''' already have called Read and got True. Columns are found by name, except
        ''' RANKLEVELAPPROVER, which is read by position.
        ''' </summary>
        Private Function CreateTrustModelFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As FileObjectTrustModel
            Dim objTrustModel As New FileObjectTrustModel

            With objReader
                ' ID is read with no NULL check, so a NULL id would throw. The other columns are
                ' read only when they are not NULL, and a NULL column leaves its property at the
                ' type's default, for example 0 for IdUser.
                objTrustModel.Id = .GetInt64(.GetOrdinal("id"))
                If Not .IsDBNull(.GetOrdinal("idObject")) Then objTrustModel.IdObject = .GetInt64(.GetOrdinal("idObject"))
                If Not .IsDBNull(.GetOrdinal("idModel")) Then objTrustModel.IdModel = .GetInt64(.GetOrdinal("idModel"))
                If Not .IsDBNull(.GetOrdinal("idUser")) Then objTrustModel.IdUser = .GetInt64(.GetOrdinal("idUser"))
                If Not .IsDBNull(.GetOrdinal("NUMBERSORT")) Then objTrustModel.NumberSort = .GetInt64(.GetOrdinal("NUMBERSORT"))
                If Not .IsDBNull(.GetOrdinal("APPROVALDATETIME")) Then objTrustModel.ApprovalDateTime = .GetDateTime(.GetOrdinal("APPROVALDATETIME"))
                ' The column is read as a decimal and converted, so a value beyond the Int64 range
                ' throws here.
                If Not .IsDBNull(.GetOrdinal("IDDELEGATEUSERAPPROVING")) Then objTrustModel.iDDelegateuserApproving = Convert.ToInt64(.GetDecimal(.GetOrdinal("IDDELEGATEUSERAPPROVING")))
                ' RANKLEVELAPPROVER is read by position 7, not by name, so it must stay the eighth
                ' column in both SQL_SELECT and SQL_SELECT_APPROVALS. Adding or reordering columns
                ' ahead of it would make this read another field. The stored char is turned back
                ' into a Boolean here, the reverse of GetCharFromBoolean in Approve.
                If Not .IsDBNull(.GetOrdinal("RANKLEVELAPPROVER")) Then objTrustModel.RankLevelApprover = GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(7)))
            End With
            ' An IdUser of 0 or NULL skips the user lookup. If the user is not found, Username and
            ' CompleteName stay unset. The lookup runs once per row read.
            If objTrustModel.IdUser > 0 Then
                ' This lookup goes through the same Session. A GetGalleryUser that returns Nothing
                ' is tolerated by the check below rather than treated as an error.
                Dim objUser As UserData = UserData.GetUser(Session, String.Empty, objTrustModel.IdUser, 0, False)
                If objUser IsNot Nothing Then
                    objTrustModel.Username = objUser.UserName
                    objTrustModel.CompleteName = objUser.Nom
                End If
            End If
            ' A new object is built for each call, so list methods that call this in a loop get
            ' one instance per row.
            Return objTrustModel
        End Function

        ''' <summary>
        ''' Looks up one approver row by its primary key and reads at most the first result row. If
        ''' nothing matches, it throws RecordInexistantException instead of returning an empty
        ''' object.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).[Get]
            Dim sqlQuery As String = SQL_SELECT & _
                   " WHERE CSP_FICHIERTRUSTMODEL.ID = :id "
            Dim oraReader As OracleDataReader = Nothing
            Dim cmdToExecute As OracleCommand = Nothing
            ' Every path through the Try either replaces this instance with the mapped row or
            ' throws, so this empty default is never returned to the caller.
            Dim objTrustModel As New FileObjectTrustModel
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "id", OracleDbType.Int64, id)
                oraReader = cmdToExecute.ExecuteReader
                If (oraReader.Read) Then
                    objTrustModel = CreateTrustModelFromDataReader(oraReader, False)
                Else
                    ' This is thrown inside the Try, and the first Catch rethrows it unchanged. It
                    ' is therefore neither logged nor wrapped, and callers can catch this exact
                    ' type.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to trust model ID #" & id)
                End If

            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                ' A DALException raised by any call in the block is logged and rethrown as it is,
                ' so it is not wrapped a second time by the general Catch below.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' Any other failure, for example a type mismatch while mapping, is logged and
                ' wrapped with "[Get]" as the command name.
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is disposed only if it is still open. The command is disposed
                ' separately below, whatever state the reader was in.
                If oraReader IsNot Nothing AndAlso oraReader.IsClosed = False Then
                    oraReader.Close()
                    oraReader.Dispose()
                End If
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
            Return objTrustModel
        End Function

        ''' <summary>
        ''' loadAllChild is ignored; this returns the same as Get(id).
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).[Get]
            ' Both overloads share one implementation, so a change to lookup behavior only has to
            ' be made in the one-argument Get.
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Every GetAll overload refuses the call. Lists of rows come only from GetTrustList,
        ''' GetTrustListForUser and GetListIdFormsUsingTrustModel.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of FileObjectTrustModel) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Refused as well. The interface's Save(idObject, idTrustModel) is the only way this class
        ''' writes chain rows.
        ''' </summary>
        Public Function Save(ByVal entity As FileObjectTrustModel) As FileObjectTrustModel Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel).Save
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Id is the row id of one approver entry, not the object id. Only that single row is
        ''' stamped.
        ''' </summary>
        Public Sub Approve(ByVal Id As Long, ByVal iDDelegateuserApproving As Long, ByVal rankLevelApprover As Boolean) Implements IFileObjectTrustModelDAL.Approve
            ' Sets the approval time, the delegate id and the rank flag on one row in a single
            ' UPDATE. If no row has that Id, no row changes and no error is raised.
            Dim cmdToExecute As OracleCommand = Nothing
            Dim performTransactionCommit As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                performTransactionCommit = True
                Session.BeginTransaction()
            End If

            ' Uses the same transaction pattern as Delete: this method commits or rolls back only
            ' when it opened the transaction itself.
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand("UPDATE CSP_FICHIERTRUSTMODEL " & _
                                                                    "SET APPROVALDATETIME = :approvaldatetime , " & _
                                                                    "IDDELEGATEUSERAPPROVING = :iddelegateuserapproving , " & _
                                                                    "RANKLEVELAPPROVER = :ranklevelapprover " & _
                                                                    "WHERE CSP_FICHIERTRUSTMODEL.ID = :id", DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "iddelegateuserapproving", OracleDbType.Int64, iDDelegateuserApproving)
                ' The approval time comes from the application machine clock through Date.Now, not
                ' from the database clock.
                OracleCommon.AddParamToCommand(cmdToExecute, "approvaldatetime", OracleDbType.Date, Date.Now)
                OracleCommon.AddParamToCommand(cmdToExecute, "id", OracleDbType.Int64, Id)
                ' The rank flag is stored as a character produced by GetCharFromBoolean.
                ' CreateTrustModelFromDataReader turns it back into a Boolean from column index 7.
                OracleCommon.AddParamToCommand(cmdToExecute, "ranklevelapprover", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(rankLevelApprover))
                cmdToExecute.ExecuteNonQuery()

                If performTransactionCommit Then Session.CommitTransaction()
            Catch ex As Exception
                If performTransactionCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Approve'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Approve") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Clears approval dates for one object. A positive approverRank clears only part of the
        ''' chain, while zero or less clears the whole chain and also rewrites the object's events.
        ''' Only APPROVALDATETIME is cleared: IDDELEGATEUSERAPPROVING and RANKLEVELAPPROVER keep the
        ''' values from the last Approve.
        ''' </summary>
        Public Sub Disapprove(ByVal idObject As Long, ByVal approverRank As Long) Implements IFileObjectTrustModelDAL.Disapprove
            Dim cmdToExecute As OracleCommand = Nothing
            Dim cmdReset As OracleCommand = Nothing
            Dim performTransactionCommit As Boolean
            ' Both branches run inside this one transaction, so when this method owns it, a
            ' failure in the EVENEMENT update also undoes the approval reset.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                performTransactionCommit = True
                Session.BeginTransaction()
            End If
            Try
                ' With a positive rank, approvals from that rank onward are cleared and earlier
                ' ones are kept. For example, rank 3 clears NUMBERSORT 3, 4, 5 and keeps 1 and 2.
                If approverRank > 0 Then
                    ' Matching is on NUMBERSORT, not on row id, so approverRank has to be a
                    ' position in the chain as stored by Save.
                    cmdToExecute = OracleCommon.CreateOracleTextCommand("UPDATE CSP_FICHIERTRUSTMODEL " & _
                    "SET APPROVALDATETIME = NULL  WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = :idobject" & _
                    " AND NUMBERSORT >= :approverRank", DataSourceConnection)
                    Session.BindToTransaction(cmdToExecute)

                    OracleCommon.AddParamToCommand(cmdToExecute, "idobject", OracleDbType.Int64, idObject)
                    OracleCommon.AddParamToCommand(cmdToExecute, "approverRank", OracleDbType.Int64, approverRank)
                    cmdToExecute.ExecuteNonQuery()
                Else
                    ' Full reset: every row of the object becomes pending again, whatever its
                    ' NUMBERSORT.
                    cmdToExecute = OracleCommon.CreateOracleTextCommand("UPDATE CSP_FICHIERTRUSTMODEL " & _
                    "SET APPROVALDATETIME = NULL  WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = :idobject", DataSourceConnection)
                    Session.BindToTransaction(cmdToExecute)

                    OracleCommon.AddParamToCommand(cmdToExecute, "idobject", OracleDbType.Int64, idObject)
                    cmdToExecute.ExecuteNonQuery()

                    ' This runs in the same transaction as the update above, so both commit or
                    ' both roll back when this method owns the transaction.
                    cmdReset = OracleCommon.CreateOracleTextCommand("Update EVENEMENT SET TYPE = 30 where IDENTITE = :idobject AND TYPE = 23", DataSourceConnection)
                    Session.BindToTransaction(cmdReset)

                    OracleCommon.AddParamToCommand(cmdReset, "idobject", OracleDbType.Int64, idObject)
                    ' Only this full-reset branch touches EVENEMENT. The partial branch leaves the
                    ' object's type 23 events unchanged, so IsApproveProcessStarted still returns
                    ' True after a partial reset.
                    cmdReset.ExecuteNonQuery()

                End If

                ' In the partial branch cmdReset is never created, which is why it is checked for
                ' Nothing on its own in the Finally.
                If performTransactionCommit Then Session.CommitTransaction()
            Catch ex As Exception
                If performTransactionCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Disapprove'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Disapprove") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
                ' Each command is disposed separately, so a Nothing in one of them does not stop
                ' the other from being disposed.
                If cmdReset IsNot Nothing Then cmdReset.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Returns the whole chain of one object, both approved and pending rows, sorted by
        ''' NUMBERSORT ascending, which is the order Save inserted them in. An object with no rows
        ''' gives an empty list.
        ''' </summary>
        Public Function GetTrustList(ByVal IdObject As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IFileObjectTrustModelDAL.GetTrustList
            Dim lstUsers As New SortableBindingList(Of FileObjectTrustModel)
            Dim sqlQuery As String = SQL_SELECT & _
                " WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = :IDOBJECT" & _
                " ORDER BY CSP_FICHIERTRUSTMODEL.NUMBERSORT "
            Dim oraReader As OracleDataReader = Nothing
            Dim cmdToExecute As OracleCommand = Nothing
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "IDOBJECT", OracleDbType.Int64, IdObject)
                oraReader = cmdToExecute.ExecuteReader
                ' The While loop alone would also give an empty list when there are no rows. The
                ' HasRows check only skips the loop.
                If oraReader.HasRows Then
                    While oraReader.Read
                        ' Each row starts its own user lookup inside the mapping method, so a
                        ' chain of n approvers causes n extra lookups while this reader is still
                        ' open.
                        lstUsers.Add(CreateTrustModelFromDataReader(oraReader, False))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTrustList'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetTrustList") & ex.Message, ex)
            Finally
                If oraReader IsNot Nothing AndAlso oraReader.IsClosed = False Then
                    oraReader.Close()
                    oraReader.Dispose()
                End If
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
            ' The list is returned even when it is empty, so callers never get Nothing from this
            ' method.
            Return lstUsers
        End Function

        ''' <summary>
        ''' Lists the pending approval rows assigned to one user, optionally limited to one
        ''' convention. Only rows with a NULL approval date are included, so a row drops out of this
        ''' list once Approve stamps it.
        ''' </summary>
        Public Function GetTrustListForUser(ByVal IdConvention As Long, ByVal IdUser As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IFileObjectTrustModelDAL.GetTrustListForUser
            Dim lstUsers As New SortableBindingList(Of FileObjectTrustModel)
            Dim sqlQuery As String = SQL_SELECT_APPROVALS
            ' Only rows not yet approved, on objects whose OBJET.SUPPRIME is 'N', are returned to
            ' the user.
            Dim sqlWhere As String = " WHERE CSP_FICHIERTRUSTMODEL.IDUSER= :IDUSER AND APPROVALDATETIME IS NULL AND OBJET.SUPPRIME = 'N' "
            Dim oraReader As OracleDataReader = Nothing
            Dim cmdToExecute As OracleCommand = Nothing
            ' An IdConvention of zero or less lists pending approvals across all conventions.
            If IdConvention > 0 Then
                ' sqlWhere already ends with a space, which keeps this AND clause separated.
                sqlWhere = sqlWhere & "AND OBJET.IDCONVENTION = :IDCONVENTION "
            End If
            ' Results are grouped by object id, not by approval order.
            sqlQuery &= sqlWhere & " ORDER BY CSP_FICHIERTRUSTMODEL.IDOBJECT "
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                ' The IDCONVENTION parameter is added under the same condition that appended its
                ' placeholder above, so the two cannot drift apart. Change both together if that
                ' condition changes.
                If IdConvention > 0 Then OracleCommon.AddParamToCommand(cmdToExecute, "IDCONVENTION", OracleDbType.Int64, IdConvention)
                OracleCommon.AddParamToCommand(cmdToExecute, "IDUSER", OracleDbType.Int64, IdUser)
                ' Each returned row is mapped the same way as in GetTrustList, including a user
                ' lookup for every row.
                oraReader = cmdToExecute.ExecuteReader
                If oraReader.HasRows Then
                    While oraReader.Read
                        lstUsers.Add(CreateTrustModelFromDataReader(oraReader, False))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTrustListForUser'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetTrustListForUser") & ex.Message, ex)
            Finally
                If oraReader IsNot Nothing AndAlso oraReader.IsClosed = False Then
                    oraReader.Close()
                    oraReader.Dispose()
                End If
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
            Return lstUsers
        End Function


        ''' <summary>
        ''' Replaces the object's whole approver chain with the users of the given model. Passing a
        ''' model id of 0 simply clears the chain. Every insert shares the transaction with the
        ''' DeleteAll call, so a failure part-way leaves the old chain in place when this method
        ''' owns the transaction.
        ''' </summary>
        Public Function Save(ByVal idObject As Long, ByVal idTrustModel As Long) As GALMEZA.Weldarex.AlroTo.GED.Form.FileObjectTrustModel Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Form.IFileObjectTrustModelDAL.Save
            Dim cmdToExecute As OracleCommand = Nothing
            Dim performTransactionCommit As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                performTransactionCommit = True
                Session.BeginTransaction()
            End If
            Try
                ' The chain is cleared first, so a model id of zero or less, or a model with no
                ' users, leaves the object with no approvers at all. DeleteAll runs in the same
                ' transaction as the inserts, so the old chain and the new one commit or roll
                ' back together.
                DeleteAll(idObject)
                If idTrustModel > 0 Then
                    ' An exception from this model lookup falls into the Catch below, which rolls
                    ' back the delete that has already run.
                    Dim objTrustModel As TrustModel = TrustModelDAL.[Get](idTrustModel)
                    If objTrustModel.Users IsNot Nothing AndAlso objTrustModel.Users.Count > 0 Then
                        ' Each model user becomes one pending row, with NUMBERSORT taken from the
                        ' model. Approval date is NULL, and delegate and rank start at 0.
                        For Each objUser As TrustModelUser In objTrustModel.Users
                            ' Each pass builds a fresh command. The command from the previous pass
                            ' is disposed first, and the last one is disposed in the Finally.
                            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
                            cmdToExecute = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                            Session.BindToTransaction(cmdToExecute)
                            OracleCommon.AddParamToCommand(cmdToExecute, "idobject", OracleDbType.Int64, idObject)
                            ' The model id stored on each row is taken from the loaded model, not
                            ' from the idTrustModel argument. GetListIdFormsUsingTrustModel later
                            ' searches on this stored value.
                            OracleCommon.AddParamToCommand(cmdToExecute, "idmodel", OracleDbType.Int64, objTrustModel.IdModel)
                            OracleCommon.AddParamToCommand(cmdToExecute, "iduser", OracleDbType.Int64, objUser.IdUser)
                            ' NUMBERSORT is copied from the model user. This keeps the model's
                            ' ordering, which Disapprove's rank filter and GetTrustList's sort
                            ' both depend on.
                            OracleCommon.AddParamToCommand(cmdToExecute, "numbersort", OracleDbType.Int32, objUser.NumberSort)
                            ' An explicit DBNull makes the new row pending, so
                            ' IsFormInApproveProcess counts it and GetTrustListForUser lists it
                            ' for that user.
                            OracleCommon.AddParamToCommand(cmdToExecute, "approvaldatetime", OracleDbType.Date, DBNull.Value)
                            cmdToExecute.ExecuteNonQuery()

                        Next
                    End If
                End If
                If performTransactionCommit Then Session.CommitTransaction()
            Catch ex As Exception
                If performTransactionCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
            ' Always returns Nothing, whatever was inserted.
            Return Nothing
        End Function

        ''' <summary>
        ''' Read-only check that opens no transaction of its own; the command is only bound to the
        ''' session like the other reads. ExecuteScalar returns the count, which CLng converts
        ''' before the comparison.
        ''' </summary>
        Public Function IsFormInApproveProcess(ByVal objectID As Long) As Boolean Implements IFileObjectTrustModelDAL.IsFormInApproveProcess
            Dim cmdToExecute As OracleCommand = Nothing
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand("select count(*) FROM CSP_FICHIERTRUSTMODEL " & _
            "WHERE IDOBJECT = :objectID AND APPROVALDATETIME IS NULL", DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)
                OracleCommon.AddParamToCommand(cmdToExecute, "objectID", OracleDbType.Int64, objectID)
                ' True while at least one approver of the object has no approval date. An object
                ' with no chain returns False. A partial reset in Disapprove makes this True
                ' again.
                Return CLng(cmdToExecute.ExecuteScalar) > 0
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FormInApproveProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FormInApproveProcess") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Looks at EVENEMENT instead of the approval table, so it can disagree with
        ''' IsFormInApproveProcess. For example, after a partial Disapprove both return True, while
        ''' after a full one only the approval check returns True.
        ''' </summary>
        Public Function IsApproveProcessStarted(ByVal objectID As Long) As Boolean Implements IFileObjectTrustModelDAL.IsApproveProcessStarted
            Dim cmdToExecute As OracleCommand = Nothing
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand("select COUNT(*) from EVENEMENT where IDENTITE = :objectID AND TYPE = 23", DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)
                OracleCommon.AddParamToCommand(cmdToExecute, "objectID", OracleDbType.Int64, objectID)
                ' True when the object has at least one type 23 event. A full reset in Disapprove
                ' moves these to type 30.
                Return CLng(cmdToExecute.ExecuteScalar) > 0
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FormInApproveProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FormInApproveProcess") & ex.Message, ex)
            Finally
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns the ids of objects whose stored chain rows carry this model id. Because Save
        ''' replaces a chain, an object that is re-saved with another model no longer appears here.
        ''' No ORDER BY is given, so the order of the ids is not fixed.
        ''' </summary>
        Public Function GetListIdFormsUsingTrustModel(ByVal idModel As Long) As List(Of Long) Implements IFileObjectTrustModelDAL.GetListIdFormsUsingTrustModel
            Dim lstIdForms As New List(Of Long)
            ' DISTINCT returns each object once even though it has one row per approver.
            Dim sqlQuery As String = "select distinct IDOBJECT FROM CSP_FICHIERTRUSTMODEL where IDMODEL = :idModel"
            Dim oraReader As OracleDataReader = Nothing
            Dim cmdToExecute As OracleCommand = Nothing
            Try
                cmdToExecute = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
                Session.BindToTransaction(cmdToExecute)

                OracleCommon.AddParamToCommand(cmdToExecute, "idModel", OracleDbType.Int64, idModel)
                oraReader = cmdToExecute.ExecuteReader
                ' An object with no rows for this model gives an empty list, never Nothing.
                If oraReader.HasRows Then
                    While oraReader.Read
                        ' Rows with a NULL IDOBJECT are skipped.
                        If Not oraReader.IsDBNull(oraReader.GetOrdinal("IDOBJECT")) Then lstIdForms.Add(oraReader.GetInt64(oraReader.GetOrdinal("IDOBJECT")))

                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetListIdFormsUsingTrustModel'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetListIdFormsUsingTrustModel") & ex.Message, ex)
            Finally
                ' Here the command is disposed before the reader is closed, and the reader is
                ' closed but not explicitly disposed.
                If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
                If oraReader IsNot Nothing AndAlso oraReader.IsClosed = False Then
                    oraReader.Close()
                End If
            End Try
            ' Each id appears once because of the DISTINCT in the query, so callers can loop over
            ' the list without removing duplicates.
            Return lstIdForms
        End Function

    End Class
End Namespace
