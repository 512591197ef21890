' Reads and writes council session note rows in the CSP_COUNCILNOTES table of a SQL Server
' database, using the connection held by the inherited session. Save uses the entity's Id to
' choose between an insert and an update. It stamps the audit fields on the entity before binding
' them, and after an insert it writes the generated identity back. Delete removes a row by Id.
' GetNotesForMember loads one creator's rows for one council and maps each through
' CreateCouncilNotesFromDataReader. Each writing method opens and commits its own transaction only
' when the session has none; otherwise it joins the caller's transaction and leaves commit or
' rollback to the caller.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports System.Data.SqlClient

Namespace Council
    Public Class MssqlCouncilSessionNotesDAL
        Inherits BaseDAL
        Implements ICouncilSessionNotesDAL

        ''' <summary>
        ''' Format string whose {0} receives the command name; the caught exception's message is
        ''' appended after it when building the DALException text.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
        ''' <summary>
        ''' Shared by every instance of this class, so all DAL calls log through one logger.
        ''' </summary>
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' DirectCast throws an InvalidCastException if the session's connection is not a
                ' SqlConnection, so this DAL only works with sessions opened on SQL Server.
                Return DirectCast(Me.Session.Connection, SqlConnection)
            End Get
        End Property

        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILNOTES WHERE Id = @Id"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILNOTES (COUNCILID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE) VALUES (@councilid, @notes, @creele, @creepar, @modifiele, @modifiepar, @notetype) SET  @Id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Leaves CREELE and CREEPAR untouched, so an update never overwrites the original creation
        ''' stamp.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILNOTES  " &
                             "SET COUNCILID = @councilid, NOTES = @notes, MODIFIELE = @modifiele, MODIFIEPAR = @modifiepar, NOTETYPE = @notetype " &
                             " WHERE Id = @id "
        Private Const SQL_SELECT As String = "select ID, COUNCILID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE FROM CSP_COUNCILNOTES "

        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionNotesDAL.Delete
            Dim command As SqlCommand = Nothing
            Dim needCommit As Boolean

            ' needCommit records whether this call owns the transaction; when an outer transaction
            ' is already active, the method neither commits nor rolls back.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                needCommit = True
                Me.Session.BeginTransaction()
            End If

            Try
                command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
                ' The command is bound before execution so that it runs inside the session's
                ' current transaction, whether that transaction was started here or by the caller.
                Me.Session.BindToTransaction(command)

                MssqlCommun.AddParamToCommand(command, "Id", SqlDbType.BigInt, id)

                ' The affected row count is ignored, so deleting an Id that does not exist still
                ' reaches the Return True below.
                command.ExecuteNonQuery()
                If needCommit Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' A rollback happens only for a transaction begun here; a caller's transaction is
                ' left for the caller to roll back after catching the DALException.
                If needCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If Not command Is Nothing Then
                    command.Dispose()
                End If
            End Try

            ' True is returned whenever no exception occurred; failures surface as a DALException
            ' rather than as False.
            Return True
        End Function

        Public Function [Get](ByVal id As Long) As CouncilSessionNotes Implements ICouncilSessionNotesDAL.Get
            Throw New NotSupportedException
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSessionNotes Implements ICouncilSessionNotesDAL.Get
            Throw New NotSupportedException
        End Function

        Private Function GetNotesForMember(ByVal user As String, ByVal councilSessionID As Long) As SortableBindingList(Of CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetNotesForMember
            Dim reader As SqlDataReader = Nothing
            Dim command As SqlCommand = Nothing
            Dim commandText As String
            Dim result As New SortableBindingList(Of CouncilSessionNotes)()

            ' Rows are restricted to NOTETYPE 4 and matched on both the creator name and the
            ' council id, so one user's notes in one session are returned.
            commandText = "select ID, COUNCILID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE FROM CSP_COUNCILNOTES " &
                " WHERE NOTETYPE = 4 AND CREEPAR = @creepar AND COUNCILID = @councilid"
            Try
                command = MssqlCommun.CreateMssqlTextCommand(commandText, Me.DataSourceConnection)
                Session.BindToTransaction(command)

                MssqlCommun.AddParamToCommand(command, "creepar", SqlDbType.VarChar, user)
                MssqlCommun.AddParamToCommand(command, "councilid", SqlDbType.BigInt, councilSessionID)

                reader = command.ExecuteReader

                ' When nothing matches, the loop is skipped and an empty list is returned, never
                ' Nothing.
                If reader.HasRows Then
                    While reader.Read()
                        result.Add(CreateCouncilNotesFromDataReader(reader))
                    End While
                End If
            Catch ex1 As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex1)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed, which frees the shared
                ' connection for the next command on the same session.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
                If Not command Is Nothing Then
                    command.Dispose()
                End If
            End Try

            Return result
        End Function

        Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function Save(ByVal entity As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) As CouncilSessionNotes Implements ICouncilSessionNotesDAL.Save
            Dim command As SqlCommand = Nothing
            Dim needCommit As Boolean

            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                needCommit = True
                Me.Session.BeginTransaction()
            End If

            Try
                With entity
                    ' An Id of 0 marks a new entity. For example, a note with Id 0 is inserted; if
                    ' the identity comes back as 57, .Id becomes 57 and the next Save on the same
                    ' object issues the UPDATE WHERE Id = 57.
                    If .Id = 0 Then
                        command = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(command)

                        MssqlCommun.AddParamToCommand(command, "COUNCILID", SqlDbType.BigInt, .CouncilID)
                        MssqlCommun.AddParamToCommand(command, "NOTES", SqlDbType.VarChar, .Note)
                        ' The creation and modification stamps must be set on the entity before
                        ' the four audit parameters below read them.
                        .ModifyDateCreeUserProperties()

                        MssqlCommun.AddParamToCommand(command, "Creele", SqlDbType.DateTime, .CreerLe)
                        MssqlCommun.AddParamToCommand(command, "CreePar", SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(command, "NOTETYPE", SqlDbType.Int, CInt(.NoteType))

                        ' This output parameter is added by hand rather than through
                        ' AddParamToCommand because its direction must be Output to receive
                        ' SCOPE_IDENTITY().
                        Dim param As New SqlParameter("@Id", SqlDbType.BigInt)
                        param.Direction = ParameterDirection.Output
                        command.Parameters.Add(param)
                        command.ExecuteNonQuery()
                        ' The identity is written onto the entity itself, so the returned object
                        ' and the caller's reference both carry the new Id.
                        .Id = CType(param.Value, Long)
                    Else
                        command = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(command)

                        MssqlCommun.AddParamToCommand(command, "COUNCILID", SqlDbType.BigInt, .CouncilID)
                        MssqlCommun.AddParamToCommand(command, "NOTES", SqlDbType.VarChar, .Note)
                        ' Only the modification stamps are refreshed on update, matching
                        ' SQL_UPDATE, which never writes the creation columns.
                        .ModifyDateModifUserProperties()

                        MssqlCommun.AddParamToCommand(command, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(command, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(command, "NOTETYPE", SqlDbType.Int, CInt(.NoteType))

                        MssqlCommun.AddParamToCommand(command, "id", SqlDbType.BigInt, .Id)

                        ' As in Delete, the affected row count is not checked, so an update for an
                        ' Id with no matching row completes without error.
                        command.ExecuteNonQuery()
                    End If
                End With

                If needCommit Then
                    Me.Session.CommitTransaction()
                End If

            Catch ex As Exception
                ' On failure after an insert has executed, the rollback undoes the insert, but .Id
                ' may already hold the identity assigned to the discarded row.
                If needCommit Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not command Is Nothing Then
                    command.Dispose()
                End If
            End Try

            Return entity
        End Function


        ''' <summary>
        ''' Expects the reader to be positioned on a row that contains every column listed in
        ''' SQL_SELECT. Id and COUNCILID are read without a null check, so a null in either one
        ''' throws.
        ''' </summary>
        Private Function CreateCouncilNotesFromDataReader(ByRef objReader As SqlDataReader) As CouncilSessionNotes
            Dim result As New CouncilSessionNotes

            With objReader
                result.Id = .GetInt64(.GetOrdinal("Id"))
                result.CouncilID = .GetInt64(objReader.GetOrdinal("COUNCILID"))
                ' Each nullable column is checked before it is read, and a NULL leaves the
                ' entity's property at its default value.
                If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                    result.Note = .GetString(.GetOrdinal("Notes"))
                End If
                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    result.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    ' Creator and modifier names pass through BaseDAL.EncodeString before they are
                    ' stored on the entity.
                    result.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    result.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    result.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If
                If Not .IsDBNull(.GetOrdinal("NoteType")) Then
                    ' NOTETYPE is read as a decimal, converted to Int32 and then cast to
                    ' NoteTypeEnum. Convert.ToInt32 rounds fractional values, and no check is made
                    ' that the result is a defined enum member.
                    result.NoteType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("NoteType"))), Commun.Enums.NoteTypeEnum)
                End If

            End With

            Return result
        End Function
    End Class
End Namespace
