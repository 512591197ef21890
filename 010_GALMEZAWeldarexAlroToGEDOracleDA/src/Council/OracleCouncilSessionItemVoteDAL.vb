' Reads and writes the councillor vote rows of a council item in the CSP_COUNCILITEMVOTE table,
' using the Oracle connection held by the shared Session. Reads join CSP_COUNCILLOR to add the
' councillor's name, number, president flag and vote count, and turn each row into a
' CouncilSession_ItemVote through CreateCouncilSessionItemVoteFromDataReader. Writes go through
' Save, which inserts when Id is 0 and updates otherwise. SaveAll replaces an existing item's
' votes by deleting them, resetting each entity's Id to 0 and saving it again. Each write method
' opens its own transaction only when the session has none, and commits or rolls back only that
' one.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
    Public Class OracleCouncilSessionItemVoteDAL
        Inherits BaseDAL
        Implements ICouncilSessionItemVoteDAL
        ''' <summary>
        ''' Format text for DALException messages: {0} takes the failing method's name, and the
        ''' caught exception's message is appended after the whole string.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command " & _
                                               "on the Oracle data source: "

        ''' <summary>
        ''' A single shared logger for every instance; each failing method logs here before it
        ''' rethrows.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Removes every vote of one council item in one statement; DeleteAll runs it when SaveAll
        ''' replaces an item's votes.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = :councilItemID"

        ''' <summary>
        ''' An anonymous PL/SQL block so the INSERT can use RETURNING. ID is not in the column list,
        ''' so its value comes from the database side and is read back through the :Id output bind
        ''' that Save adds after the four inputs.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE " & _
                                            "   IDRETURN NUMBER(16); " & _
                                            "BEGIN " & _
                                            "    INSERT INTO CSP_COUNCILITEMVOTE " & _
                                            "(COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, ISFOR) " & _
                                            "VALUES " & _
                                            "(:councilitemid, :councillorid, :participatevote, :isfor) " & _
                                            "    returning id into :Id; " & _
                                            "END;"

        ''' <summary>
        ''' Rewrites all four data columns of the row whose Id is given, so Save sends every field
        ''' even when only one has changed.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEMVOTE SET " & _
                                            "COUNCILITEMID = :councilitemid, " & _
                                            "COUNCILLORID = :councillorid, " & _
                                            "PARTICIPATEVOTE = :participatevote, " & _
                                            "ISFOR = :isfor " & _
                                            "WHERE Id = :id "

        ''' <summary>
        ''' V.ID is aliased IDVOTE because both joined tables have an ID column, and the row mapper
        ''' reads the vote's key by that alias.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT V.ID AS IDVOTE, COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, ISFOR, " & _
                                                     "COUNCILLOR_NAME, COUNCILLOR_NUMBER, PRESIDENT, NUMBEROFVOTES " & _
                                                "FROM CSP_COUNCILITEMVOTE V LEFT OUTER JOIN CSP_COUNCILLOR C ON V.COUNCILLORID = C.ID"
#Region "Requete"

#Region "Define"

        ''' <summary>
        ''' Casts the session's connection to the ODP.NET type that the command helpers need; CType
        ''' throws InvalidCastException if the session holds another kind of connection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
            Get
                Return CType(Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
            End Get
        End Property

#End Region

#Region "Delete"
        ''' <summary>
        ''' Single-row delete by id is not offered here; votes are removed per councillor through
        ''' DeleteCouncillorFromVote or per item by SaveAll.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionItemVoteDAL.Delete
            Throw New NotSupportedException()
        End Function


#End Region

#Region "Select"
        ''' <summary>
        ''' The id-based and convention-based lookups all throw NotSupportedException; votes are
        ''' read only per council item through GetAllByCouncilItem and the two existence checks.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As CouncilSession_ItemVote Implements ICouncilSessionItemVoteDAL.Get
            Throw New NotSupportedException()
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_ItemVote Implements ICouncilSessionItemVoteDAL.Get
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ItemVote) Implements ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As Commun.SortableBindingList(Of CouncilSession_ItemVote) Implements ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ItemVote) Implements ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of CouncilSession_ItemVote) Implements ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Returns one entry per vote row of the item, in the order Oracle yields them, since the
        ''' query has no ORDER BY. When the item has no votes the result is an empty list, not
        ''' Nothing.
        ''' </summary>
        Public Function GetAllByCouncilItem(ByVal councilItemID As Long) As Commun.SortableBindingList(Of CouncilSession_ItemVote) Implements ICouncilSessionItemVoteDAL.GetAllByCouncilItem
            Dim listCouncilVote As New SortableBindingList(Of CouncilSession_ItemVote)

            ' The LEFT OUTER JOIN keeps a vote even when its councillor row is missing; the
            ' councillor columns then come back NULL and the mapper leaves those properties at
            ' their defaults.
            Dim sql As String = "SELECT V.ID AS IDVOTE, COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, ISFOR, " & _
                                       "COUNCILLOR_NAME, COUNCILLOR_NUMBER, PRESIDENT, NUMBEROFVOTES " & _
                                    "FROM CSP_COUNCILITEMVOTE V LEFT OUTER JOIN CSP_COUNCILLOR C ON V.COUNCILLORID = C.ID " & _
                                    "WHERE COUNCILITEMID = :councilitemid"

            Dim reader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Try
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                ' Binds the command to the session's transaction, as every command in this class
                ' does before running, so reads and writes share the transaction's view.
                Session.BindToTransaction(cmd)

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilitemid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councilItemID)

                reader = cmd.ExecuteReader
                ' With no rows the loop is skipped and the empty list created above is returned.
                If reader.HasRows Then
                    While reader.Read
                        listCouncilVote.Add(CreateCouncilSessionItemVoteFromDataReader(reader))
                    End While
                End If
            Catch recordEx As RecordInexistantException
                Throw
            Catch dalEx As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByCouncilItem'", dalEx)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByCouncilItem'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAllByCouncilItem") & ex.Message, ex)
            Finally
                ' The reader is closed only if it was opened, and the command is disposed even
                ' when ExecuteReader itself failed.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return listCouncilVote
        End Function

        ''' <summary>
        ''' An existence test only: ROWNUM = 1 lets Oracle stop at the first matching vote, and the
        ''' answer comes from HasRows without reading the row.
        ''' </summary>
        Public Function HasVoteByCouncilItem(ByVal councilItemID As Long) As Boolean Implements ICouncilSessionItemVoteDAL.HasVoteByCouncilItem
            Dim hasVote As Boolean = False
            Dim sql As String = "SELECT ID FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = :councilitemid AND ROWNUM = 1"

            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim reader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Try
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                Session.BindToTransaction(cmd)

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilitemid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councilItemID)
                reader = cmd.ExecuteReader
                If reader.HasRows Then
                    hasVote = True
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'HasVoteByCouncilItem'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "HasVoteByCouncilItem") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return hasVote
        End Function

        ''' <summary>
        ''' True when at least one vote row pairs the given item and councillor, for example item 5
        ''' with councillor 12; ROWNUM = 1 again limits the scan to the first match.
        ''' </summary>
        Public Function CouncillorPresentInVote(ByVal councilItemId As Long, ByVal councillorId As Long) As Boolean Implements ICouncilSessionItemVoteDAL.CouncillorPresentInVote
            Dim presentInVote As Boolean = False
            Dim sql As String = "SELECT ID FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = :councilitemid AND COUNCILLORID = :councillorId AND ROWNUM = 1"

            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim reader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
            Try
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                Session.BindToTransaction(cmd)

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilitemid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councilItemId)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councillorId", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councillorId)
                reader = cmd.ExecuteReader
                If reader.HasRows Then
                    presentInVote = True
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CouncillorPresentInVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CouncillorPresentInVote") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return presentInVote
        End Function


#End Region

#Region "Save"

        ''' <summary>
        ''' Inserts when entity.Id is 0 and updates the row with that Id otherwise, then returns the
        ''' same instance. For example, a new vote with Id 0 is inserted and the generated key, say
        ''' 431, is written into entity.Id, so a second Save of that instance updates row 431
        ''' instead of inserting again.
        ''' </summary>
        Public Function Save(ByVal entity As CouncilSession_ItemVote) As CouncilSession_ItemVote Implements ICouncilSessionItemVoteDAL.Save
            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

            ' newTransaction records whether this call owns the transaction, so commit and
            ' rollback below touch only a transaction begun here and leave a caller's transaction
            ' for the caller to finish.
            Dim newTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                newTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With entity
                    ' entity is new, Id = 0
                    If .Id = 0 Then
                        cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilitemid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .CouncilItemID)
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councillorid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .CouncillorID)
                        ' Booleans are stored as single characters through GetCharFromBoolean; the
                        ' mapper reverses this with SetBooleanFromChar, so both helpers must stay
                        ' paired.
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "participatevote", Global.Oracle.DataAccess.Client.OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ParticipateVote))
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "isfor", Global.Oracle.DataAccess.Client.OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsFor))

                        ' The output parameter receives the ID returned by the PL/SQL block; it is
                        ' added last, after the four inputs, matching the order of placeholders in
                        ' SQL_INSERT.
                        Dim paramId As Global.Oracle.DataAccess.Client.OracleParameter = New Global.Oracle.DataAccess.Client.OracleParameter(":Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64)
                        paramId.Direction = ParameterDirection.Output
                        cmd.Parameters.Add(paramId)

                        ' ODP.NET puts the output value in a provider type rather than a Long, so
                        ' it is converted through its string form before being stored in the
                        ' entity.
                        cmd.ExecuteNonQuery()

                        'Returning value in number 
                        .Id = Long.Parse(paramId.Value.ToString())

                        ' entity is an already existing one
                    Else
                        cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilitemid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .CouncilItemID)
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councillorid", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .CouncillorID)
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "participatevote", Global.Oracle.DataAccess.Client.OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.ParticipateVote))
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "isfor", Global.Oracle.DataAccess.Client.OracleDbType.Char, Commun.Oracle.OracleCommon.GetCharFromBoolean(.IsFor))

                        ' id is added last, like its placeholder at the end of SQL_UPDATE; all
                        ' parameters here follow the order in which they appear in the statement.
                        Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .Id)

                        cmd.ExecuteNonQuery()
                    End If
                End With

                If newTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If newTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return entity
        End Function

        ''' <summary>
        ''' newItem True means the item has no stored votes yet, so nothing is deleted and each
        ''' entity keeps its Id. With False, all votes of councilItemID are deleted and every Id is
        ''' reset to 0, so Save inserts them again; votes with Ids 7, 8 and 9 on item 5 come back as
        ''' three new rows with new Ids written into the entities.
        ''' </summary>
        Public Function SaveAll(ByVal list As Commun.SortableBindingList(Of CouncilSession_ItemVote), ByVal councilItemID As Long, ByVal newItem As Boolean) As Boolean Implements ICouncilSessionItemVoteDAL.SaveAll
            Dim result As Boolean = True

            Try
                ' councilItemID is used only to choose which rows to delete; the reinserted rows
                ' take each entity's own CouncilItemID. When the caller has no transaction open,
                ' the delete and each save commit separately, so the caller must begin a session
                ' transaction first for the replacement to be all or nothing.
                If Not newItem Then
                    DeleteAll(councilItemID)
                End If

                ' A Nothing or empty list is accepted; with newItem False this simply clears the
                ' item's votes.
                If Not list Is Nothing AndAlso list.Count > 0 Then
                    For Each itemToSave As CouncilSession_ItemVote In list
                        If Not newItem Then
                            itemToSave.Id = 0
                        End If
                        Me.Save(itemToSave)
                    Next
                End If
            Catch ex As Exception
                result = False
                Throw
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Removes this councillor's votes on the item; when no row matches, the delete affects
        ''' nothing and no error is raised.
        ''' </summary>
        Public Sub DeleteCouncillorFromVote(ByVal councilItemId As Long, ByVal councillorId As Long) Implements ICouncilSessionItemVoteDAL.DeleteCouncillorFromVote
            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim newTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                newTransaction = True
                Session.BeginTransaction()
            End If

            Try
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand("DELETE FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = :councilItemId AND COUNCILLORID = :councillorID", DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' Binds the item and councillor ids in the same order as their placeholders in the
                ' DELETE text.
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councilItemID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councilItemId)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "councillorID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councillorId)

                cmd.ExecuteNonQuery()

                If newTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If newTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCouncillorFromVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCouncillorFromVote") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Deletes all vote rows of one item through SQL_DELETE, with the same own-transaction rule
        ''' as Save, so inside a caller's transaction the deletion stays uncommitted until the
        ''' caller commits.
        ''' </summary>
        Private Function DeleteAll(ByVal councilItemID As Long) As Boolean
            Dim result As Boolean

            Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
            Dim newTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                newTransaction = True
                Session.BeginTransaction()
            End If

            Try
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                Session.BindToTransaction(cmd)

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "CouncilItemID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, councilItemID)

                cmd.ExecuteNonQuery()

                If newTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If newTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            Return result
        End Function

#End Region

        ''' <summary>
        ''' Builds one vote from the reader's current row without advancing it, so the caller owns
        ''' the Read loop. Only IDVOTE is read unchecked, since the vote table is the left side of
        ''' the join; every other column is checked for DBNull and a NULL leaves the property at its
        ''' default.
        ''' </summary>
        Private Function CreateCouncilSessionItemVoteFromDataReader(ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As CouncilSession_ItemVote
            Dim councilItemVote As New CouncilSession_ItemVote

            With objReader
                councilItemVote.Id = .GetInt64(.GetOrdinal("IDVOTE"))
                If Not .IsDBNull(.GetOrdinal("CouncilItemID")) Then
                    councilItemVote.CouncilItemID = .GetInt64(.GetOrdinal("CouncilItemID"))
                End If
                If Not .IsDBNull(.GetOrdinal("CouncillorID")) Then
                    councilItemVote.CouncillorID = .GetInt64(.GetOrdinal("CouncillorID"))
                End If
                If Not .IsDBNull(.GetOrdinal("ParticipateVote")) Then
                    ' Character flag columns pass through EncodeString before SetBooleanFromChar;
                    ' PRESIDENT below is decoded the same way.
                    councilItemVote.ParticipateVote = Commun.Oracle.OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ParticipateVote"))))
                End If
                If Not .IsDBNull(.GetOrdinal("IsFor")) Then
                    councilItemVote.IsFor = Commun.Oracle.OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("IsFor"))))
                End If
                If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NAME")) Then
                    councilItemVote.CouncillorName = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NAME")))
                End If
                If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NUMBER")) Then
                    councilItemVote.CouncillorNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NUMBER")))
                End If
                If Not .IsDBNull(.GetOrdinal("PRESIDENT")) Then
                    councilItemVote.CouncillorPresident = Commun.Oracle.OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("PRESIDENT"))))
                End If
                If Not .IsDBNull(.GetOrdinal("NUMBEROFVOTES")) Then
                    ' Oracle NUMBER arrives as Decimal; Convert.ToInt32 rounds to the nearest even
                    ' integer, so 2.5 gives 2, and it throws OverflowException outside the Int32
                    ' range.
                    councilItemVote.CouncillorNumberOfVotes = Convert.ToInt32(.GetDecimal(.GetOrdinal("NUMBEROFVOTES")))
                End If
            End With

            Return councilItemVote
        End Function

#End Region

    End Class
End Namespace
