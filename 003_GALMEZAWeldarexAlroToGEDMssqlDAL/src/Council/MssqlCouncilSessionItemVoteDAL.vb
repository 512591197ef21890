' Reads and writes the council item vote rows stored in CSP_COUNCILITEMVOTE on SQL Server, through
' the connection and transaction held by the inherited Session. Each query method builds a text
' command, binds it to the session's current transaction and fills or checks entities through a
' shared mapper. The write methods open their own transaction only when the session has none, and
' otherwise leave commit and rollback to the caller's transaction. SaveAll drives the bulk path:
' it may first clear every vote of an item with DeleteAll, then passes each vote through Save,
' which inserts or updates according to the vote's Id. Failures are logged and, except for some
' exception types in GetAllByCouncilItem, rethrown wrapped in a DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace Council

    ''' <summary>
    ''' Only the item-based lookups and the write methods do any work; the id-based Get, GetAll and
    ''' Delete members throw NotSupportedException to every caller.
    ''' </summary>
    Public Class MssqlCouncilSessionItemVoteDAL
        Inherits BaseDAL
        Implements GED.DAL.Council.ICouncilSessionItemVoteDAL

#Region "Private Constants"
        ''' <summary>
        ''' The {0} placeholder receives the failing method name and the inner exception message is
        ''' appended after the colon, for example "...execute the 'Save' command on the Mssql data
        ''' source: " followed by that message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        ''' <summary>
        ''' Used by DeleteAll to remove every vote of one council item at once.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = @councilitemid"

        Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILITEMVOTE " & _
                                                    "(COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, ISFOR) " & _
                                                    "VALUES (@councilitemid, @councillorid, @participatevote, @isfor) " & _
                                                    "SET  @Id = SCOPE_IDENTITY()"

        ''' <summary>
        ''' Rewrites every column, including the item and councillor keys, of the row whose Id
        ''' matches; a missing row updates nothing and raises no error.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEMVOTE " & _
                                                    "SET COUNCILITEMID = @councilitemid, " & _
                                                    "COUNCILLORID = @councillorid, " & _
                                                    "PARTICIPATEVOTE = @participatevote, " & _
                                                    "ISFOR = @isfor " & _
                                                    "WHERE Id = @id "

        Private Const SQL_SELECT As String = "SELECT V.ID AS IDVOTE, COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, " & _
                                                    "ISFOR, COUNCILLOR_NAME, COUNCILLOR_NUMBER, PRESIDENT, NUMBEROFVOTES " & _
                                                    "FROM CSP_COUNCILITEMVOTE V " & _
                                                    "LEFT OUTER JOIN CSP_COUNCILLOR C ON V.COUNCILLORID = C.ID"

#End Region

#Region "Private members"
        ''' <summary>
        ''' Shared by every instance, so all methods of this class log through one logger.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()
#End Region

#Region "Private Properties"
        ''' <summary>
        ''' The DirectCast throws InvalidCastException when the session's connection is not a
        ''' SqlConnection, so this class works only against a SQL Server session.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
            Get
                Return DirectCast(Session.Connection, SqlClient.SqlConnection)
            End Get
        End Property
#End Region

#Region "Public Methods"

        Public Function Delete(ByVal id As Long) As Boolean Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.Delete
            Throw New NotSupportedException
        End Function

        Public Function [Get](ByVal id As Long) As CouncilSession_ItemVote Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.[Get]
            Throw New NotSupportedException
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_ItemVote Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.[Get]
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemVote) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_ItemVote) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemVote) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemVote) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' A vote whose councillor row is missing is still returned because of the LEFT OUTER JOIN;
        ''' its councillor fields then stay at their defaults in the mapper. An item with no votes
        ''' yields an empty list, never Nothing.
        ''' </summary>
        Public Function GetAllByCouncilItem(ByVal councilItemID As Long) As SortableBindingList(Of CouncilSession_ItemVote) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.GetAllByCouncilItem
            Dim result As New SortableBindingList(Of CouncilSession_ItemVote)
            Dim commandText As String = "SELECT V.ID AS IDVOTE, COUNCILITEMID, COUNCILLORID, PARTICIPATEVOTE, " & _
                                                "ISFOR, COUNCILLOR_NAME, COUNCILLOR_NUMBER, PRESIDENT, NUMBEROFVOTES " & _
                                                "FROM CSP_COUNCILITEMVOTE V " & _
                                                "LEFT OUTER JOIN CSP_COUNCILLOR C ON V.COUNCILLORID = C.ID " & _
                                                "WHERE COUNCILITEMID = @councilitemid"
            Dim myReader As SqlClient.SqlDataReader = Nothing
            Dim myCommand As SqlClient.SqlCommand = Nothing

            Try
                ' Binding to the session transaction lets this read see rows written earlier in
                ' the same uncommitted transaction.
                myCommand = MssqlCommun.CreateMssqlTextCommand(commandText, Me.DataSourceConnection)
                MyBase.Session.BindToTransaction(myCommand)
                MssqlCommun.AddParamToCommand(myCommand, "councilitemid", SqlDbType.BigInt, councilItemID)

                myReader = myCommand.ExecuteReader()

                If myReader.HasRows Then
                    While myReader.Read()
                        result.Add(CreateCouncilSessionItemVoteFromDataReader(myReader))
                    End While
                End If

            Catch ex As RecordInexistantException
                Throw

            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByCouncilItem'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByCouncilItem'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAllByCouncilItem") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed, and only when it was
                ' actually opened.
                If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                    myReader.Close()
                    myReader.Dispose()
                End If
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' TOP 1 stops the scan at the first matching row, so HasRows alone answers the question:
        ''' an item with three votes gives True, one with none gives False.
        ''' </summary>
        Public Function HasVoteByCouncilItem(ByVal councilItemID As Long) As Boolean Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.HasVoteByCouncilItem
            Dim result As Boolean = False
            Dim commandText As String = "SELECT TOP 1 ID FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = @councilitemid"
            Dim myCommand As SqlClient.SqlCommand = Nothing
            Dim myReader As SqlClient.SqlDataReader = Nothing
            Try
                myCommand = MssqlCommun.CreateMssqlTextCommand(commandText, Me.DataSourceConnection)

                MyBase.Session.BindToTransaction(myCommand)

                MssqlCommun.AddParamToCommand(myCommand, "councilitemid", SqlDbType.BigInt, councilItemID)
                myReader = myCommand.ExecuteReader()

                If myReader.HasRows Then
                    result = True
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'HasVoteByCouncilItem'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "HasVoteByCouncilItem") & ex.Message, ex)
            Finally
                If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                    myReader.Close()
                    myReader.Dispose()
                End If
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' True when any row exists for the item and councillor pair, whether or not that row's
        ''' ParticipateVote or IsFor is set.
        ''' </summary>
        Public Function CouncillorPresentInVote(ByVal councilItemId As Long, ByVal councillorId As Long) As Boolean Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.CouncillorPresentInVote
            Dim result As Boolean = False
            Dim commandText As String = "SELECT TOP 1 ID FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = @councilitemid AND COUNCILLORID = @councillorId"
            Dim myCommand As SqlClient.SqlCommand = Nothing
            Dim myReader As SqlClient.SqlDataReader = Nothing
            Try
                myCommand = MssqlCommun.CreateMssqlTextCommand(commandText, Me.DataSourceConnection)

                MyBase.Session.BindToTransaction(myCommand)

                MssqlCommun.AddParamToCommand(myCommand, "councilitemid", SqlDbType.BigInt, councilItemId)
                MssqlCommun.AddParamToCommand(myCommand, "councillorId", SqlDbType.BigInt, councillorId)
                myReader = myCommand.ExecuteReader()

                If myReader.HasRows Then
                    result = True
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CouncillorPresentInVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CouncillorPresentInVote") & ex.Message, ex)
            Finally
                If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                    myReader.Close()
                    myReader.Dispose()
                End If
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Id 0 marks a vote not yet stored and leads to an INSERT; any other Id updates the
        ''' existing row. The same entity object is returned, carrying the new Id after an insert.
        ''' </summary>
        Public Function Save(ByVal entity As CouncilSession_ItemVote) As CouncilSession_ItemVote Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.Save
            Dim isInTransaction As Boolean
            Dim myCommand As SqlClient.SqlCommand = Nothing

            ' The flag becomes True only when this call begins the transaction, and only then does
            ' Save commit or roll back; inside a caller's transaction both are left to the caller.
            If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                isInTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try
                Dim councilItemVote As CouncilSession_ItemVote = entity

                If councilItemVote.Id = 0 Then
                    myCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)

                    Session.BindToTransaction(myCommand)

                    MssqlCommun.AddParamToCommand(myCommand, "councilitemid", SqlDbType.BigInt, councilItemVote.CouncilItemID)
                    MssqlCommun.AddParamToCommand(myCommand, "councillorid", SqlDbType.BigInt, councilItemVote.CouncillorID)
                    ' Booleans are stored as single characters through GetCharFromBoolean, and the
                    ' mapper turns them back with SetBooleanFromChar.
                    MssqlCommun.AddParamToCommand(myCommand, "participatevote", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(councilItemVote.ParticipateVote))
                    MssqlCommun.AddParamToCommand(myCommand, "isfor", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(councilItemVote.IsFor))

                    ' Output parameter filled by the SET @Id statement at the end of SQL_INSERT.
                    Dim parm As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)

                    parm.Direction = ParameterDirection.Output
                    myCommand.Parameters.Add(parm)
                    myCommand.ExecuteNonQuery()
                    ' The identity comes back as an object and is converted through its string
                    ' form; for example an output value of 42 sets the entity's Id to 42, so a
                    ' later Save of the same object updates instead of inserting again.
                    councilItemVote.Id = Int64.Parse(parm.Value.ToString)
                Else

                    myCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)

                    Session.BindToTransaction(myCommand)

                    MssqlCommun.AddParamToCommand(myCommand, "councilitemid", SqlDbType.BigInt, councilItemVote.CouncilItemID)
                    MssqlCommun.AddParamToCommand(myCommand, "councillorid", SqlDbType.BigInt, councilItemVote.CouncillorID)
                    MssqlCommun.AddParamToCommand(myCommand, "participatevote", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(councilItemVote.ParticipateVote))
                    MssqlCommun.AddParamToCommand(myCommand, "isfor", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(councilItemVote.IsFor))

                    MssqlCommun.AddParamToCommand(myCommand, "id", SqlDbType.BigInt, councilItemVote.Id)
                    myCommand.ExecuteNonQuery()

                End If

                If isInTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isInTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try
            Return entity
        End Function

        ''' <summary>
        ''' When newItem is True nothing is deleted and each vote goes through Save as it is, so
        ''' votes with an Id are updated and those with Id 0 are inserted. The method returns True
        ''' whenever it completes; any failure propagates as an exception.
        ''' </summary>
        Public Function SaveAll(ByVal list As SortableBindingList(Of CouncilSession_ItemVote), ByVal councilItemID As Long, ByVal newItem As Boolean) As Boolean Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.SaveAll
            Dim success As Boolean = True
            Try
                ' When newItem is False, every existing vote for the item is deleted first and each
                ' vote of the list is then inserted anew. A Nothing or empty list therefore leaves the
                ' item with no votes. If the caller has no transaction open, the delete and each
                ' Save commit on their own, so a failure part way leaves the earlier steps
                ' committed.
                If Not newItem Then
                    DeleteAll(councilItemID)
                End If
                ' Example with newItem False and two votes with Ids 15 and 16: DeleteAll removes
                ' them and any other vote of the item, both Ids are reset to 0, and each Save
                ' inserts a new row and writes its fresh identity back onto the list item.
                If list IsNot Nothing AndAlso list.Count > 0 Then
                    For Each civote As CouncilSession_ItemVote In list
                        If Not newItem Then
                            ' Resetting the Id is needed because the rows it pointed at were just
                            ' deleted; an update on them would change nothing.
                            civote.Id = 0
                        End If
                        Save(civote)
                    Next
                End If

            Catch ex As Exception
                success = False
                Throw
            End Try

            Return success
        End Function

        ''' <summary>
        ''' Removes every row of the item and councillor pair; when no such row exists the command
        ''' affects nothing and no error is raised.
        ''' </summary>
        Public Sub DeleteCouncillorFromVote(ByVal councilItemId As Long, ByVal councillorId As Long) Implements GED.DAL.Council.ICouncilSessionItemVoteDAL.DeleteCouncillorFromVote
            Dim myCommand As SqlClient.SqlCommand = Nothing
            Dim isInTransaction As Boolean

            ' As in Save, a transaction is begun, committed and rolled back here only when the
            ' session had none open.
            If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                isInTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try

                myCommand = MssqlCommun.CreateMssqlTextCommand("DELETE FROM CSP_COUNCILITEMVOTE WHERE COUNCILITEMID = @councilItemId AND COUNCILLORID = @councillorId", Me.DataSourceConnection)

                MyBase.Session.BindToTransaction(myCommand)

                MssqlCommun.AddParamToCommand(myCommand, "councilItemID", SqlDbType.BigInt, councilItemId)
                MssqlCommun.AddParamToCommand(myCommand, "councillorID", SqlDbType.BigInt, councillorId)

                myCommand.ExecuteNonQuery()

                If isInTransaction Then
                    Me.Session.CommitTransaction()
                End If

            Catch ex As Exception

                If isInTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCouncillorFromVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCouncillorFromVote") & ex.Message, ex)

            Finally
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If

            End Try
        End Sub

        ''' <summary>
        ''' Used by SaveAll before reinserting votes. Joining the caller's transaction when one is
        ''' open lets the delete be rolled back together with the inserts that follow.
        ''' </summary>
        Private Function DeleteAll(ByVal councilItemID As Long) As Boolean
            Dim isInTransaction As Boolean
            Dim success As Boolean
            Dim myCommand As SqlClient.SqlCommand = Nothing

            If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                isInTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try
                myCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)

                MyBase.Session.BindToTransaction(myCommand)

                MssqlCommun.AddParamToCommand(myCommand, "CouncilItemID", SqlDbType.BigInt, councilItemID)

                myCommand.ExecuteNonQuery()

                If isInTransaction Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isInTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If myCommand IsNot Nothing Then
                    myCommand.Dispose()
                End If
            End Try

            Return success
        End Function

#End Region


#Region "Private Methods"
        ''' <summary>
        ''' Maps the current row of a reader built on the GetAllByCouncilItem column list; the
        ''' caller advances the reader. GetOrdinal falls back to a case-insensitive match, so names
        ''' such as CouncilItemID find the upper-case columns selected.
        ''' </summary>
        Private Function CreateCouncilSessionItemVoteFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As CouncilSession_ItemVote
            Dim civote As New CouncilSession_ItemVote
            With objReader
                ' IDVOTE is the alias given to V.ID in the query, which keeps the vote's id apart
                ' from the joined councillor table's ID column.
                civote.Id = .GetInt64(.GetOrdinal("IDVOTE"))

                ' Each nullable column is checked first, so a NULL leaves the entity property at
                ' its default instead of throwing.
                If Not .IsDBNull(.GetOrdinal("CouncilItemID")) Then
                    civote.CouncilItemID = .GetInt64(.GetOrdinal("CouncilItemID"))
                End If

                If Not .IsDBNull(.GetOrdinal("CouncillorID")) Then
                    civote.CouncillorID = .GetInt64(.GetOrdinal("CouncillorID"))
                End If

                If Not .IsDBNull(.GetOrdinal("ParticipateVote")) Then
                    ' The stored character goes through EncodeString before being converted back
                    ' to a Boolean, mirroring the GetCharFromBoolean conversion done in Save.
                    civote.ParticipateVote = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("ParticipateVote"))))
                End If

                If Not .IsDBNull(.GetOrdinal("IsFor")) Then
                    civote.IsFor = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("IsFor"))))
                End If

                ' The councillor columns come from the joined CSP_COUNCILLOR row and are all NULL
                ' when that row is missing.
                If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NAME")) Then
                    civote.CouncillorName = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NAME")))
                End If

                If Not .IsDBNull(.GetOrdinal("COUNCILLOR_NUMBER")) Then
                    civote.CouncillorNumber = BaseDAL.EncodeString(.GetString(.GetOrdinal("COUNCILLOR_NUMBER")))
                End If

                If Not .IsDBNull(.GetOrdinal("PRESIDENT")) Then
                    civote.CouncillorPresident = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("PRESIDENT"))))
                End If

                If Not .IsDBNull(.GetOrdinal("NUMBEROFVOTES")) Then
                    ' The column is read as a decimal, and Convert.ToInt32 rounds to the nearest
                    ' integer with ties going to the even value, for example 2.5 becomes 2 and 3.5
                    ' becomes 4; a value beyond the Int32 range throws OverflowException.
                    civote.CouncillorNumberOfVotes = Convert.ToInt32(.GetDecimal(.GetOrdinal("NUMBEROFVOTES")))
                End If
            End With
            Return civote
        End Function
#End Region

    End Class

End Namespace
