' Reads and writes council session notes in the CSP_COUNCILNOTES Oracle table, using the
' connection and transaction held by the inherited Session. Save inserts a note when its Id is
' still 0 and updates it otherwise, and Delete removes a row by Id. GetNotesForMember lists one
' user's NOTETYPE 4 notes for a council and builds each item with
' CreateCouncilNotesFromDataReader. The writing methods open and settle their own transaction only
' when none is active; otherwise they join the caller's. The id-based Get and every GetAll
' overload throw NotSupportedException.
Imports System.ComponentModel
Imports Oracle.DataAccess.Types
Imports Oracle.DataAccess.Client

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
    ''' <summary>
    ''' Class for CouncilSessionNotes with oracle dataprovider 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OracleCouncilSessionNotesDAL
        Inherits BaseDAL
        Implements ICouncilSessionNotesDAL
        'Declare logger
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Formatted with the command name and then followed by the original exception message. For
        ''' example, a failing Save yields "...execute the 'Save' command on the Oracle data source:
        ''' " plus ex.Message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILNOTES WHERE Id = :Id"

        ''' <summary>
        ''' Runs as an anonymous PL/SQL block so the RETURNING clause can hand the database-assigned
        ''' id back through the output :Id bind, which Save reads after execution.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE " & _
                     "   IDRETURN NUMBER(16); " & _
                     " BEGIN " & _
                     "   INSERT INTO CSP_COUNCILNOTES " & _
                     "   (COUNCILID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE) " & _
                     "   VALUES (:councilid, :notes, :creele, :creepar, :modifiele, :modifiepar, :notetype) " & _
                     "   returning id into :Id; " & _
                " END;"

        ''' <summary>
        ''' CREELE and CREEPAR are not in the SET list, so an update keeps the creation audit values
        ''' stored at insert time.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILNOTES " & _
            " SET COUNCILID = :councilid, " & _
            " NOTES = :notes, " & _
            " MODIFIELE = :modifiele, " & _
            " MODIFIEPAR = :modifiepar, " & _
            " NOTETYPE = :notetype " & _
            " WHERE Id = :id "

        ''' <summary>
        ''' The trailing space lets callers append a WHERE clause directly.
        ''' CreateCouncilNotesFromDataReader reads exactly these columns, so both must change
        ''' together.
        ''' </summary>
        Private Const SQL_SELECT As String = "select ID, COUNCILID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE FROM CSP_COUNCILNOTES "


#Region "properties"
        ''' <summary>
        ''' The cast throws InvalidCastException if the session's connection is not an
        ''' OracleConnection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection

            Get
                Return DirectCast(Session.Connection, OracleConnection)
            End Get

        End Property
#End Region

#Region "Public"

#Region "Get"
        ''' <summary>
        ''' Lookup by id is not offered by this class; only GetNotesForMember, Save and Delete do
        ''' real work.
        ''' </summary>
        Public Function [Get](id As Long) As CouncilSessionNotes Implements IBaseDal(Of CouncilSessionNotes).Get
            Throw New NotSupportedException()
        End Function

        Public Function [Get](id As Long, loadAllChild As Boolean) As CouncilSessionNotes Implements IBaseDal(Of CouncilSessionNotes).Get
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Because it is Private, this method can only be reached through an
        ''' ICouncilSessionNotesDAL reference. When no row matches, it returns an empty list, not
        ''' Nothing.
        ''' </summary>
        Private Function GetNotesForMember(user As String, councilSessionID As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) Implements ICouncilSessionNotesDAL.GetNotesForMember
            Dim lst As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) = New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes)
            Dim dr As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Dim sql As String = SQL_SELECT + " WHERE NOTETYPE = 4 AND CREEPAR = :creepar AND COUNCILID = :councilid"
            Try
                cmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                Me.Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "creepar", OracleDbType.Varchar2, user)
                OracleCommon.AddParamToCommand(cmd, "councilid", OracleDbType.Int64, councilSessionID)

                dr = cmd.ExecuteReader()
                If dr.HasRows Then
                    While dr.Read()
                        lst.Add(CreateCouncilNotesFromDataReader(dr))
                    End While
                End If
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                ' Any other exception is wrapped so callers only need to catch DALException, and
                ' the original stays available as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") & ex.Message, ex)
            Finally
                ' The reader is closed before its command is disposed below.
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return lst
        End Function

        ''' <summary>
        ''' Every GetAll overload is refused in the same way, so listing notes goes only through
        ''' GetNotesForMember.
        ''' </summary>
        Public Function GetAll(idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) Implements IBaseDal(Of CouncilSessionNotes).GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) Implements IBaseDal(Of CouncilSessionNotes).GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) Implements IBaseDal(Of CouncilSessionNotes).GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSessionNotes) Implements IBaseDal(Of CouncilSessionNotes).GetAll
            Throw New NotSupportedException()
        End Function

#End Region

#Region "Save"

#Region "Delete"
        ''' <summary>
        ''' Returns True whenever the statement runs, including when no row has that Id. Failures
        ''' throw instead of returning False.
        ''' </summary>
        Public Function Delete(id As Long) As Boolean Implements ICouncilSessionNotesDAL.Delete
            Dim needCommit As Boolean = False
            Dim cmd As OracleCommand = Nothing

            ' When the caller has no transaction, this method owns one and commits or rolls it
            ' back itself. Otherwise the caller decides the outcome.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                needCommit = True
                Session.BeginTransaction()
            End If

            Try
                cmd = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                Me.Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, id)

                cmd.ExecuteNonQuery()

                If needCommit Then
                    Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                ' A transaction owned by the caller is left open for the caller to roll back.
                If needCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

        End Function
#End Region

        ''' <summary>
        ''' Mutates and returns the same instance that was passed in, updating its Id, Note and
        ''' audit fields. Changes made to the object before a failure are not undone.
        ''' </summary>
        Public Function Save(councilSessionItemNote As CouncilSessionNotes) As CouncilSessionNotes Implements IBaseDal(Of CouncilSessionNotes).Save
            Dim needCommit As Boolean = False
            Dim cmd As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                needCommit = True
                Session.BeginTransaction()
            End If

            Try
                Dim currentNote As CouncilSessionNotes = councilSessionItemNote
                ' An Id of 0 marks a note that is not yet stored; any other value is treated as an
                ' existing row to update.
                If currentNote.Id = 0 Then
                    cmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Me.Session.BindToTransaction(cmd)

                    ' Parameters are added in the order of the placeholders in SQL_INSERT, ending
                    ' with the output Id. Keep them aligned if the statement changes.
                    OracleCommon.AddParamToCommand(cmd, "COUNCILID", OracleDbType.Int64, currentNote.CouncilID)
                    ' Oracle stores an empty string as NULL, so a blank note is written as one
                    ' space. CreateCouncilNotesFromDataReader trims it back, so "" round-trips as
                    ' "".
                    If String.IsNullOrEmpty(currentNote.Note) Then
                        currentNote.Note = " "
                    End If
                    OracleCommon.AddParamToCommand(cmd, "NOTES", OracleDbType.Varchar2, currentNote.Note)

                    ' Must run before the four audit parameters below, since they take their
                    ' values from the note after this call.
                    currentNote.ModifyDateCreeUserProperties()

                    OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.Date, currentNote.CreerLe)
                    OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, currentNote.CreerPar)

                    OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, currentNote.ModifieLe)
                    OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, currentNote.ModifiePar)

                    OracleCommon.AddParamToCommand(cmd, "NOTETYPE", OracleDbType.Int32, CInt(currentNote.NoteType))

                    ' Added last to match the position of :Id in the block. Its value is filled in
                    ' by the RETURNING clause.
                    Dim objectIdentifierParam As New OracleParameter(":Id", OracleDbType.Int64)
                    objectIdentifierParam.Direction = System.Data.ParameterDirection.Output

                    cmd.Parameters.Add(objectIdentifierParam)
                    cmd.ExecuteNonQuery()
                    ' The output value is converted to text and parsed, so it becomes a Long
                    ' whatever provider type holds it. For example, an output of 1234 sets Id to
                    ' 1234, so the next Save of this object updates instead of inserting.
                    currentNote.Id = System.Int64.Parse(objectIdentifierParam.Value.ToString)

                Else
                    cmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                    Me.Session.BindToTransaction(cmd)

                    ' Parameters follow the placeholder order of SQL_UPDATE, with the id for the
                    ' WHERE clause last.
                    OracleCommon.AddParamToCommand(cmd, "COUNCILID", OracleDbType.Int64, currentNote.CouncilID)
                    If String.IsNullOrEmpty(currentNote.Note) Then
                        currentNote.Note = " "
                    End If
                    OracleCommon.AddParamToCommand(cmd, "NOTES", OracleDbType.Varchar2, currentNote.Note)

                    ' Only the modification audit fields are refreshed and bound; the creation
                    ' fields are never sent on update.
                    currentNote.ModifyDateModifUserProperties()
                    OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, currentNote.ModifieLe)
                    OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, currentNote.ModifiePar)

                    OracleCommon.AddParamToCommand(cmd, "NOTETYPE", OracleDbType.Int32, CInt(currentNote.NoteType))
                    OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, currentNote.Id)
                    cmd.ExecuteNonQuery()
                End If

                ' This clears only the local reference; the caller's object is still returned at
                ' the end.
                currentNote = Nothing

                ' The commit happens only after the insert or update has succeeded, so a failure
                ' rolls back a transaction this method opened.
                If needCommit Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If needCommit Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return councilSessionItemNote
        End Function

#End Region

#End Region

#Region "Private"

        ''' <summary>
        ''' Maps the current row of a reader positioned on a SQL_SELECT result. The caller advances
        ''' the reader; this function reads only one row.
        ''' </summary>
        Private Function CreateCouncilNotesFromDataReader(ByRef objReader As OracleDataReader) As CouncilSessionNotes
            Dim sessionNote As New CouncilSessionNotes

            With objReader
                sessionNote.Id = .GetInt64(.GetOrdinal("Id"))
                sessionNote.CouncilID = .GetInt64(objReader.GetOrdinal("COUNCILID"))
                If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                    sessionNote.Note = .GetString(.GetOrdinal("Notes"))
                End If
                ' Trimming removes the single space Save writes for blank notes, as well as any
                ' padding around stored text.
                sessionNote.Note = sessionNote.Note.Trim()
                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    sessionNote.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If

                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    ' The creator and modifier names are passed through BaseDAL.EncodeString
                    ' before being stored on the object, unlike the note text.
                    sessionNote.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If

                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    sessionNote.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If

                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    sessionNote.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If
                If Not .IsDBNull(.GetOrdinal("NoteType")) Then
                    ' NOTETYPE comes back as an Oracle NUMBER, so it is read as Decimal and
                    ' converted to Int32 before assignment.
                    sessionNote.NoteType = Convert.ToInt32(.GetDecimal(.GetOrdinal("NoteType")))
                End If
            End With
            Return sessionNote
        End Function
#End Region

    End Class
End Namespace
