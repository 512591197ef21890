' Reads and writes the approval chain rows of CSP_FICHIERTRUSTMODEL for stored objects on SQL
' Server, using the session's connection and transaction. Save replaces an object's chain: it
' deletes the old rows, then inserts one pending row per user of a trust model that it fetches
' through a lazily created trust model DAL. Approve stamps single rows, and Disapprove clears
' stamps and can reset event rows. The read methods turn result rows into entities through
' CreateTrustModelFromDataReader. Every method that writes opens and commits its own transaction
' only when the session has none; otherwise it joins the caller's transaction and leaves commit or
' rollback to the caller.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form

Namespace Form
    ''' <summary>
    ''' Implements the generic base DAL contract only for Delete and Get. Its other generic members
    ''' throw NotSupportedException, so callers must go through the IFileObjectTrustModelDAL members
    ''' to list or save chains.
    ''' </summary>
    Public Class MssqlFileObjectTrustModelDAL
        Inherits BaseDAL
        Implements IFileObjectTrustModelDAL

#Region "Variables Privées"
        ''' <summary>
        ''' Cached trust model DAL, filled on first use by the TrustModelDAL property and reused for
        ''' the life of this instance.
        ''' </summary>
        Private m_TrustModelDAL As GALMEZA.Weldarex.AlroTo.GED.DAL.Form.ITrustModelDAL
        ''' <summary>
        ''' Shared by all instances, so every instance logs through the same logger.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger
        ''' <summary>
        ''' The {0} placeholder receives the name of the failing method, and the inner exception
        ''' message is appended after the colon. For example, a failing Delete produces "...execute
        ''' the 'Delete' command on the Mssql data source: " followed by ex.Message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "Requêtes Sql"
        '--PERMET DE SUPPRIMER DES ENREGISTREMENTS
        Private Const SQL_DELETE As String = "DELETE FROM CSP_FICHIERTRUSTMODEL WHERE CSP_FICHIERTRUSTMODEL.Id = @id"
        ''' <summary>
        ''' Removes an object's whole chain in one statement. Save runs it before inserting a new
        ''' chain.
        ''' </summary>
        Private Const SQL_DELETEALL As String = "DELETE FROM CSP_FICHIERTRUSTMODEL WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = @idobject"
        '--PERMET DE CREER UN NOUVEL ENREGISTREMENT
        Private Const SQL_INSERT As String = "INSERT INTO CSP_FICHIERTRUSTMODEL (IDOBJECT, IDMODEL, IDUSER, NUMBERSORT, APPROVALDATETIME, IDDELEGATEUSERAPPROVING, RANKLEVELAPPROVER) VALUES (@idobject, @idmodel, @iduser, @numbersort, @approvaldatetime, 0, 0)"
        '--PERMET DE RETOURNER UN SET D'ENREGISTREMENTS
        Private Const SQL_SELECT As String = "SELECT     CSP_FICHIERTRUSTMODEL.ID, CSP_FICHIERTRUSTMODEL.IDOBJECT, " & _
                                                "    CSP_FICHIERTRUSTMODEL.IDMODEL, CSP_FICHIERTRUSTMODEL.IDUSER, " & _
                                                "    CSP_FICHIERTRUSTMODEL.NUMBERSORT, CSP_FICHIERTRUSTMODEL.APPROVALDATETIME, CSP_FICHIERTRUSTMODEL.IDDELEGATEUSERAPPROVING, CSP_FICHIERTRUSTMODEL.RANKLEVELAPPROVER " & _
                                                "FROM CSP_FICHIERTRUSTMODEL "

        ''' <summary>
        ''' Has the same column list, in the same order, as SQL_SELECT. The join to OBJET lets
        ''' GetTrustListForUser filter on the object's deleted flag and convention. The column order
        ''' matters because the reader mapping fetches RANKLEVELAPPROVER by position 7.
        ''' </summary>
        Private Const SQL_SELECT_APPROVALS As String = "SELECT     CSP_FICHIERTRUSTMODEL.ID, CSP_FICHIERTRUSTMODEL.IDOBJECT, " & _
                                                "    CSP_FICHIERTRUSTMODEL.IDMODEL, CSP_FICHIERTRUSTMODEL.IDUSER, " & _
                                                "    CSP_FICHIERTRUSTMODEL.NUMBERSORT, CSP_FICHIERTRUSTMODEL.APPROVALDATETIME, CSP_FICHIERTRUSTMODEL.IDDELEGATEUSERAPPROVING, CSP_FICHIERTRUSTMODEL.RANKLEVELAPPROVER " & _
                                                "FROM CSP_FICHIERTRUSTMODEL JOIN OBJET on OBJET.ID = CSP_FICHIERTRUSTMODEL.IDOBJECT"

#End Region


#Region "Fonctions Privées"
        ''' <summary>
        ''' DirectCast throws InvalidCastException if the session holds a connection that is not a
        ''' SqlConnection. Every command in this class is built on this connection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                Return DirectCast(Me.Session.Connection, SqlConnection)
            End Get
        End Property

        ''' <summary>
        ''' Lazy getter: the factory is asked for the "trustmodel" DAL of the current Session only
        ''' once, and later calls return the cached instance.
        ''' </summary>
        Private ReadOnly Property TrustModelDAL() As GALMEZA.Weldarex.AlroTo.GED.DAL.Form.ITrustModelDAL
            Get
                If m_TrustModelDAL Is Nothing Then
                    m_TrustModelDAL = CType(Factory.GetDAL(Session, "trustmodel"), ITrustModelDAL)
                End If
                Return m_TrustModelDAL
            End Get
        End Property

        ''' <summary>
        ''' Deletes one chain row by its primary key. It returns True when the statement runs, even
        ''' if no row matched the id.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements IBaseDal(Of FileObjectTrustModel).Delete
            Dim command As SqlCommand = Nothing
            Dim bCommit As Boolean

            ' When the session has no transaction, this method owns one: bCommit records that, so
            ' only this method commits or rolls back. Inside a caller's transaction, bCommit stays
            ' False and the outcome is left to the caller.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommit = True
                Me.Session.BeginTransaction()
            End If

            Try
                ' The command is bound to the session transaction right after creation. SqlClient
                ' refuses to run a command on a connection with a pending transaction unless the
                ' command is enlisted in it.
                command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                '------------------------
                MssqlCommun.AddParamToCommand(command, "Id", Data.SqlDbType.BigInt, id)
                '-----------------------------
                command.ExecuteNonQuery()
                '-----------------------
                '------------------------
                If bCommit Then
                    Me.Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                ' The rollback happens only for a transaction this method opened. A caller's
                ' transaction is left intact, and the caller sees the DALException.
                If bCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try

        End Function

        ''' <summary>
        ''' Deletes every chain row of one object. It is private and is called by Save. Save has
        ''' already opened a transaction at that point, so bCommit stays False here and the delete
        ''' is committed or rolled back together with the inserts that follow.
        ''' </summary>
        Private Function DeleteAll(ByVal idObject As Long) As Boolean
            Dim command As SqlCommand = Nothing
            Dim bCommit As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommit = True
                Me.Session.BeginTransaction()
            End If

            Try
                command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETEALL, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                ' The parameter name matches @idobject in SQL_DELETEALL.
                MssqlCommun.AddParamToCommand(command, "idobject", Data.SqlDbType.BigInt, idObject)
                command.ExecuteNonQuery()
                If bCommit Then
                    Me.Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                If bCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try

        End Function

        ''' <summary>
        ''' Builds one entity from the reader's current row. The reader must already be positioned
        ''' by Read(). ID is read without a null check and must be present, while every other column
        ''' keeps the entity's default when it is DBNull.
        ''' </summary>
        Private Function CreateTrustModelFromDataReader(ByRef objReader As SqlDataReader, _
                                                       ByVal loadAllInfos As Boolean) As FileObjectTrustModel
            Dim objTrustModel As New FileObjectTrustModel
            With objReader
                ' GetOrdinal first tries an exact match and then a case-insensitive one, so "id"
                ' resolves to the ID column of the select.
                objTrustModel.Id = .GetInt64(.GetOrdinal("id"))

                If Not .IsDBNull(.GetOrdinal("idObject")) Then objTrustModel.IdObject = .GetInt64(.GetOrdinal("idObject"))
                If Not .IsDBNull(.GetOrdinal("idModel")) Then objTrustModel.IdModel = .GetInt64(.GetOrdinal("idModel"))
                If Not .IsDBNull(.GetOrdinal("idUser")) Then objTrustModel.IdUser = .GetInt64(.GetOrdinal("idUser"))
                If Not .IsDBNull(.GetOrdinal("NUMBERSORT")) Then objTrustModel.NumberSort = .GetInt64(.GetOrdinal("NUMBERSORT"))

                If Not .IsDBNull(.GetOrdinal("APPROVALDATETIME")) Then objTrustModel.ApprovalDateTime = .GetDateTime(.GetOrdinal("APPROVALDATETIME"))

                If Not .IsDBNull(.GetOrdinal("IDDELEGATEUSERAPPROVING")) Then objTrustModel.iDDelegateuserApproving = .GetInt64(.GetOrdinal("IDDELEGATEUSERAPPROVING"))

                ' Fetched by position 7, which is RANKLEVELAPPROVER in both select constants. The
                ' stored character goes through EncodeString and then
                ' MssqlCommun.SetBooleanFromChar, the reverse of the GetCharFromBoolean conversion
                ' used in Approve.
                If Not .IsDBNull(.GetOrdinal("RANKLEVELAPPROVER")) Then objTrustModel.RankLevelApprover = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(7)))

                ' A user lookup runs only for rows with a positive user id, so a list of N such
                ' rows triggers up to N extra lookups. If the lookup returns Nothing, Username and
                ' CompleteName keep their defaults.
                If objTrustModel.IdUser > 0 Then
                    Dim objUser As UserData = UserData.GetUser(Session, String.Empty, objTrustModel.IdUser, 0L, False)
                    If Not objUser Is Nothing Then
                        objTrustModel.Username = objUser.UserName
                        objTrustModel.CompleteName = objUser.Nom
                    End If

                End If
            End With
            Return objTrustModel
        End Function
#End Region

#Region "Fonctions Publiques"

        ''' <summary>
        ''' Loads one chain row by id, or throws RecordInexistantException when no row matches.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As FileObjectTrustModel Implements IBaseDal(Of FileObjectTrustModel).Get
            Dim objTrustModel As New FileObjectTrustModel
            Dim command As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing
            Dim sRequest As String = SQL_SELECT & " WHERE CSP_FICHIERTRUSTMODEL.ID = @id "
            Try
                command = MssqlCommun.CreateMssqlTextCommand(sRequest, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "id", Data.SqlDbType.BigInt, id)
                '-----------------------------
                '--Execute Command SQL
                reader = command.ExecuteReader
                ' Only the first row is read. ID is the key, so at most one row can match.
                If reader.Read() Then
                    objTrustModel = Me.CreateTrustModelFromDataReader(reader, False)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to trust model ID #" & id)
                End If
            Catch ex As RecordInexistantException
                Throw
            Catch dalEx As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", dalEx)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
                '---------------------------------------------------------------------
            End Try
            Return objTrustModel
        End Function

        ''' <summary>
        ''' Delegates to Get(id). The loadAllChild flag has no effect in this class.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As FileObjectTrustModel Implements IBaseDal(Of FileObjectTrustModel).Get
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Not supported here. Listing is done through GetTrustList and GetTrustListForUser.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IBaseDal(Of FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of FileObjectTrustModel) Implements IBaseDal(Of FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IBaseDal(Of FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IBaseDal(Of FileObjectTrustModel).GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Not supported here. Chains are written through Save(idObject, idTrustModel).
        ''' </summary>
        Public Function Save(ByVal entity As FileObjectTrustModel) As FileObjectTrustModel Implements IBaseDal(Of FileObjectTrustModel).Save
            Throw New NotSupportedException()
        End Function

#Region "approve and disapprove"
        ''' <summary>
        ''' Marks one chain row as approved. It stamps the approval time with the server's local
        ''' DateTime.Now, records the delegate user id, and stores the rank flag as a character. An
        ''' Id that matches no row updates nothing and raises no error.
        ''' </summary>
        Public Sub Approve(ByVal Id As Long, _
                           ByVal iDDelegateuserApproving As Long, _
                           ByVal rankLevelApprover As Boolean) Implements IFileObjectTrustModelDAL.Approve

            Dim command As SqlCommand = Nothing
            Dim bCommit As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommit = True
                Me.Session.BeginTransaction()
            End If

            Try
                command = MssqlCommun.CreateMssqlTextCommand("UPDATE CSP_FICHIERTRUSTMODEL SET APPROVALDATETIME = @approvaldatetime , IDDELEGATEUSERAPPROVING = @iddelegateuserapproving, RANKLEVELAPPROVER = @ranklevelapprover WHERE CSP_FICHIERTRUSTMODEL.ID = @id", Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "iddelegateuserapproving", Data.SqlDbType.BigInt, iDDelegateuserApproving)
                MssqlCommun.AddParamToCommand(command, "approvaldatetime", Data.SqlDbType.DateTime, DateTime.Now)
                ' The Boolean goes through MssqlCommun.GetCharFromBoolean because the column holds
                ' a character value. The reader mapping converts it back.
                MssqlCommun.AddParamToCommand(command, "ranklevelapprover", Data.SqlDbType.Char, MssqlCommun.GetCharFromBoolean(rankLevelApprover))
                MssqlCommun.AddParamToCommand(command, "id", Data.SqlDbType.BigInt, Id)
                command.ExecuteNonQuery()
                If bCommit Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If bCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Approve'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Approve") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try

        End Sub

        ''' <summary>
        ''' Clears approvals for an object. With a positive approverRank, only rows whose NUMBERSORT
        ''' is at or after that rank are reset: for rows sorted 1, 2, 3 and rank 2, rows 2 and 3
        ''' lose their approval time and row 1 keeps its own. With a rank of zero or less, every row
        ''' is reset and the object's events are retyped as well.
        ''' </summary>
        Public Sub Disapprove(ByVal idobject As Long, _
                              ByVal approverRank As Long) Implements IFileObjectTrustModelDAL.Disapprove

            Dim command As SqlCommand = Nothing
            Dim command2 As SqlCommand = Nothing
            Dim bCommit As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommit = True
                Me.Session.BeginTransaction()
            End If

            Try

                ' The two branches are exclusive. Only the full reset touches EVENEMENT, and both
                ' of its updates share one transaction, so they succeed or fail together.
                If approverRank > 0 Then
                    command = MssqlCommun.CreateMssqlTextCommand("UPDATE CSP_FICHIERTRUSTMODEL SET APPROVALDATETIME = NULL WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = @idobject AND NUMBERSORT >= @approverRank", Me.DataSourceConnection)
                    Me.Session.BindToTransaction(command)
                    MssqlCommun.AddParamToCommand(command, "idobject", Data.SqlDbType.BigInt, idobject)
                    MssqlCommun.AddParamToCommand(command, "approverRank", Data.SqlDbType.BigInt, approverRank)
                    command.ExecuteNonQuery()
                Else
                    command = MssqlCommun.CreateMssqlTextCommand("UPDATE CSP_FICHIERTRUSTMODEL SET APPROVALDATETIME = NULL WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = @idobject", Me.DataSourceConnection)
                    Me.Session.BindToTransaction(command)
                    MssqlCommun.AddParamToCommand(command, "idobject", Data.SqlDbType.BigInt, idobject)
                    command.ExecuteNonQuery()

                    ' Turns the object's type 23 events into type 30. IsApproveProcessStarted
                    ' counts type 23 events for the object, so after a full reset it returns False
                    ' for that object.
                    command2 = MssqlCommun.CreateMssqlTextCommand("Update EVENEMENT SET TYPE = 30 where IDENTITE = @idobject AND TYPE = 23", Me.DataSourceConnection)
                    Me.Session.BindToTransaction(command2)
                    MssqlCommun.AddParamToCommand(command2, "idobject", Data.SqlDbType.BigInt, idobject)
                    command2.ExecuteNonQuery()

                End If


                If bCommit Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If bCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Disapprove'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Disapprove") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                ' Disposed separately because command2 is created only in the full-reset branch
                ' and stays Nothing otherwise.
                If Not command2 Is Nothing Then command2.Dispose()
                '---------------------------------------------------------------------
            End Try

        End Sub
#End Region

#Region "GetTrustListAndTrustListForUser"

        ''' <summary>
        ''' Returns an object's chain ordered by NUMBERSORT, so the list follows the approval order.
        ''' An object with no rows yields an empty list, never Nothing.
        ''' </summary>
        Public Function GetTrustList(ByVal IdObject As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IFileObjectTrustModelDAL.GetTrustList
            Dim oCol As New SortableBindingList(Of FileObjectTrustModel)
            Dim command As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing
            Dim sRequest As String = SQL_SELECT & " WHERE CSP_FICHIERTRUSTMODEL.IDOBJECT = @IDOBJECT ORDER BY CSP_FICHIERTRUSTMODEL.NUMBERSORT "
            Try
                command = MssqlCommun.CreateMssqlTextCommand(sRequest, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "IDOBJECT", Data.SqlDbType.BigInt, IdObject)
                '-----------------------------
                '--Execute Command SQL

                reader = command.ExecuteReader

                ' HasRows is checked before the loop. When there are no rows, Read() would also
                ' return False at once.
                If reader.HasRows Then
                    While reader.Read()
                        oCol.Add(Me.CreateTrustModelFromDataReader(reader, False))
                    End While
                End If
                '-----------------------
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTrustList'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetTrustList") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
                '---------------------------------------------------------------------
            End Try
            Return oCol
        End Function

        ''' <summary>
        ''' Returns the rows still waiting for this user's approval (approval time NULL) on objects
        ''' whose SUPPRIME flag is 'N', ordered by object id. A positive IdConvention also restricts
        ''' the result to that convention. Zero or less returns matches from every convention.
        ''' </summary>
        Public Function GetTrustListForUser(ByVal IdConvention As Long, _
                                            ByVal IdUser As Long) As SortableBindingList(Of FileObjectTrustModel) Implements IFileObjectTrustModelDAL.GetTrustListForUser
            Dim oCol As New SortableBindingList(Of FileObjectTrustModel)
            Dim command As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing
            Dim sRequest As String = SQL_SELECT_APPROVALS
            ' The condition begins with a space and ends with one, so it can be appended straight
            ' after the FROM ... JOIN text and followed by further AND clauses.
            Dim sCondition As String = " WHERE CSP_FICHIERTRUSTMODEL.IDUSER= @IDUSER AND APPROVALDATETIME IS NULL AND OBJET.SUPPRIME = 'N' "
            If IdConvention > 0 Then
                sCondition += "AND OBJET.IDCONVENTION = @IDCONVENTION "
            End If
            ' The ORDER BY is appended after any optional convention filter, so it always ends the
            ' statement.
            sRequest += sCondition & " ORDER BY CSP_FICHIERTRUSTMODEL.IDOBJECT "
            Try
                command = MssqlCommun.CreateMssqlTextCommand(sRequest, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "IDCONVENTION", Data.SqlDbType.BigInt, IdConvention)
                MssqlCommun.AddParamToCommand(command, "IDUSER", Data.SqlDbType.BigInt, IdUser)
                '-----------------------------
                '--Execute Command SQL

                reader = command.ExecuteReader

                If reader.HasRows Then
                    While reader.Read()
                        oCol.Add(Me.CreateTrustModelFromDataReader(reader, False))
                    End While
                End If
                '-----------------------
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetTrustListForUser'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetTrustListForUser") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try
            Return oCol
        End Function
#End Region

        ''' <summary>
        ''' Replaces the chain of idObject with the users of trust model idTrustModel. Each inserted
        ''' row is pending, with a NULL approval time and zeroed delegate and rank columns. An
        ''' idTrustModel of zero or less only clears the existing chain. For a model with three
        ''' users sorted 1, 2 and 3, three rows are written, and IsFormInApproveProcess then returns
        ''' True.
        ''' </summary>
        Public Function Save(ByVal idObject As Long, ByVal idTrustModel As Long) As FileObjectTrustModel Implements IFileObjectTrustModelDAL.Save
            Dim bCommit As Boolean
            Dim command As SqlCommand = Nothing
            ' With no transaction running, one is opened before DeleteAll, so removing the old
            ' chain and inserting the new one commit or roll back together.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommit = True
                Me.Session.BeginTransaction()
            End If
            Try
                'First we have to detete table
                DeleteAll(idObject)

                ' The model is loaded through the lazily created trust model DAL, and every
                ' inserted row takes the model's IdModel. A model with no users, or a Nothing
                ' Users collection, leaves the object with an empty chain.
                If idTrustModel > 0 Then
                    Dim trustmodel As TrustModel = Me.TrustModelDAL.Get(idTrustModel)
                    If Not trustmodel.Users Is Nothing AndAlso trustmodel.Users.Count > 0 Then
                        'loop on users
                        For Each trustmodeluser As TrustModelUser In trustmodel.Users
                            'command text
                            If Not command Is Nothing Then command.Dispose()
                            command = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                            Me.Session.BindToTransaction(command)
                            '------------------------------
                            'Lencnetrement des parametres
                            MssqlCommun.AddParamToCommand(command, "idobject", Data.SqlDbType.BigInt, idObject)
                            MssqlCommun.AddParamToCommand(command, "idmodel", Data.SqlDbType.BigInt, trustmodel.IdModel)
                            MssqlCommun.AddParamToCommand(command, "iduser", Data.SqlDbType.BigInt, trustmodeluser.IdUser)
                            ' Each row keeps the NumberSort of its model user. That order drives
                            ' GetTrustList's sorting and the rank cutoff in Disapprove.
                            MssqlCommun.AddParamToCommand(command, "numbersort", Data.SqlDbType.Int, trustmodeluser.NumberSort)
                            ' DBNull.Value puts NULL in the approval time, which is what makes the
                            ' new row count as pending in IsFormInApproveProcess and
                            ' GetTrustListForUser.
                            MssqlCommun.AddParamToCommand(command, "approvaldatetime", Data.SqlDbType.DateTime, DBNull.Value)
                            '------------------------------------
                            command.ExecuteNonQuery()
                            '-------------------------------
                        Next
                    End If
                End If
                ' The delete and all inserts are committed together only when this method opened
                ' the transaction. Inside a caller's transaction, the caller decides.
                If bCommit Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If bCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try
            ' The caller always gets Nothing back. The written rows have to be reloaded, for
            ' example through GetTrustList.
            Return Nothing
        End Function

        'this function return true if object have at least a person who have not approved
        Public Function IsFormInApproveProcess(ByVal objectID As Long) As Boolean Implements IFileObjectTrustModelDAL.IsFormInApproveProcess
            Dim count As Long
            Dim command As SqlCommand = Nothing
            Try
                ' Counts the object's rows that still have no approval time. An object with no
                ' chain at all counts 0, so it is not in the approval process.
                command = MssqlCommun.CreateMssqlTextCommand("select count(*) FROM CSP_FICHIERTRUSTMODEL WHERE IDOBJECT = @objectID AND APPROVALDATETIME IS NULL", Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                '------------------------
                MssqlCommun.AddParamToCommand(command, "objectID", Data.SqlDbType.BigInt, objectID)
                '-----------------------------
                count = CType(command.ExecuteScalar(), Long)
                '----------------
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FormInApproveProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FormInApproveProcess") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try
            Return (count > 0)
        End Function

        Public Function IsApproveProcessStarted(ByVal objectID As Long) As Boolean Implements IFileObjectTrustModelDAL.IsApproveProcessStarted
            Dim count As Long
            Dim command As SqlCommand = Nothing
            Try
                ' Counts the object's events of type 23 in EVENEMENT. A full reset in Disapprove
                ' retypes these events to 30, which brings the count back to 0.
                command = MssqlCommun.CreateMssqlTextCommand("select COUNT(*) from EVENEMENT where IDENTITE = @objectID AND TYPE = 23", Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                '------------------------
                MssqlCommun.AddParamToCommand(command, "objectID", Data.SqlDbType.BigInt, objectID)
                '-----------------------------
                count = CType(command.ExecuteScalar(), Long)
                '----------------
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'FormInApproveProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FormInApproveProcess") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                '---------------------------------------------------------------------
            End Try
            Return (count > 0)
        End Function

        ''' <summary>
        ''' Lists the distinct objects whose chain rows reference the given model id. It returns an
        ''' empty list when the model is used by none.
        ''' </summary>
        Public Function GetListIdFormsUsingTrustModel(ByVal idModel As Long) As System.Collections.Generic.List(Of Long) Implements IFileObjectTrustModelDAL.GetListIdFormsUsingTrustModel
            Dim list As New System.Collections.Generic.List(Of Long)
            Dim command As SqlCommand = Nothing
            Dim reader As SqlDataReader = Nothing
            ' DISTINCT collapses the one-row-per-user chain to a single id per object. For
            ' example, an object with three approvers from the model is listed once.
            Dim sRequest As String = "select distinct IDOBJECT FROM CSP_FICHIERTRUSTMODEL where IDMODEL = @idModel"
            Try
                command = MssqlCommun.CreateMssqlTextCommand(sRequest, Me.DataSourceConnection)
                Me.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "idModel", Data.SqlDbType.BigInt, idModel)
                '-----------------------------
                '--Execute Command SQL

                reader = command.ExecuteReader

                If reader.HasRows Then
                    While reader.Read()
                        ' A NULL IDOBJECT is skipped rather than read, so every element of the
                        ' list is a real id.
                        If Not reader.IsDBNull(reader.GetOrdinal("IDOBJECT")) Then
                            list.Add(reader.GetInt64(reader.GetOrdinal("IDOBJECT")))
                        End If
                    End While
                End If
                '-----------------------
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetListIdFormsUsingTrustModel'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetListIdFormsUsingTrustModel") & ex.Message, ex)
            Finally
                '--------------------------------------------------------------------
                ' TOUJOURS CONTROLER LE DISPOSE de l'OBJET COMMAND
                If Not command Is Nothing Then command.Dispose()
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
                '---------------------------------------------------------------------
            End Try
            Return list
        End Function

#End Region


    End Class
End Namespace
