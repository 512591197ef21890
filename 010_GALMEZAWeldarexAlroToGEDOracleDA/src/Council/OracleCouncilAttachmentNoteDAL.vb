' Reads and writes council attachment notes in the CSP_COUNCILATTACHMENTNOTES Oracle table for the
' note DAL interfaces it implements. Every command is created on the session connection and bound
' to the session transaction. Save and Delete start, commit and roll back their own transaction
' only when none is active, so inside a caller's transaction they leave the outcome to the caller.
' Both read methods turn each row into a note through CreateAttachmentNoteFromReader and differ
' only in how the owning attachment is supplied. Failures are logged through the shared logger and
' raised as DALException, with the command name placed into ERRORMESSAGE.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client

Namespace Council
    Public Class OracleCouncilAttachmentNoteDAL
        Inherits BaseDAL
        Implements GED.DAL.Council.ICouncilAttachmentNotesDAL

        ''' <summary>
        ''' Format template for wrapped errors; for example, "Save" fills the quoted slot, and the
        ''' inner exception message is appended after the trailing colon and space.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILATTACHMENTNOTES WHERE Id = :Id"

        ''' <summary>
        ''' Anonymous PL/SQL block whose RETURNING clause hands the database-generated key back
        ''' through the :Id bind, which Save reads as an output parameter.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); " +
                       "BEGIN   INSERT INTO CSP_COUNCILATTACHMENTNOTES   " +
                       " (ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR)  " +
                       " VALUES (:attachmentid, :notes, :creele, :creepar, :modifiele, :modifiepar)    returning id into :Id; END;"

        ''' <summary>
        ''' Rewrites the attachment link, the text and the modification audit pair only, so CREELE
        ''' and CREEPAR keep the values written at insert time.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILATTACHMENTNOTES " +
                                             " SET ATTACHMENTID=:attachmentid, NOTES=:notes, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar " +
                                             " WHERE Id = :id "

        ''' <summary>
        ''' Shared column list without a WHERE clause; the trailing space lets callers append their
        ''' own filter directly.
        ''' </summary>
        Private Const SQL_SELECT As String = "select ID, ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM CSP_COUNCILATTACHMENTNOTES "
        ''' <summary>
        ''' One logger shared by all instances of this class.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' All commands run on the session's connection, which keeps them on the same transaction
        ''' that Session.BindToTransaction attaches.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return Session.Connection
            End Get
        End Property

        ''' <summary>
        ''' Loads every note for one attachment; each returned note references the same
        ''' councilAttachment instance passed in, and an attachment with no notes yields an empty
        ''' list rather than an error.
        ''' </summary>
        Public Function [Get](councilAttachment As GED.Council.Council_Attachment) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.Get
            ' Create the collection that will hold the entities
            Dim objCollection As New SortableBindingList(Of GED.Council.CouncilAttachmentNote)

            ' Load the datareader with the entities
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            Dim sql As String = SQL_SELECT
            ' The filter is a bind variable, so the attachment Id is passed as a parameter and
            ' never becomes part of the SQL text.
            sql += " WHERE ATTACHMENTID = :attachmentid"
            Try
                objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                ' Binding is needed so the read sees rows written earlier in an open session
                ' transaction.
                Session.BindToTransaction(objCommand)

                ' Add each parameter that was passed to this method
                OracleCommon.AddParamToCommand(objCommand, "attachmentid", OracleDbType.Int64, councilAttachment.Id)
                objReader = objCommand.ExecuteReader()
                If objReader.HasRows Then
                    ' Build an entity from the current row in the datareader
                    While objReader.Read()
                        objCollection.Add(CreateAttachmentNoteFromReader(objReader, councilAttachment))
                    End While
                End If
            Catch ex As RecordInexistantException
                ' A missing-record exception is passed through unchanged and unlogged, so callers
                ' can tell it apart from general data errors.
                Throw
            Catch ex2 As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex2)
                ' An existing DALException is logged and rethrown as is, which avoids wrapping it
                ' twice.
                Throw
            Catch ex3 As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex3)
                ' Any other exception is logged, then wrapped with the formatted message and kept
                ' as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") + ex3.Message, ex3)
            Finally
                ' Ensure that data reader is closed and disposed
                If objReader IsNot Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                        objReader.Dispose()
                    End If
                End If

                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try

            Return objCollection
        End Function

        Public Function [Get](id As Long) As GED.Council.CouncilAttachmentNote Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GED.Council.CouncilAttachmentNote).Get
            Throw New NotSupportedException
        End Function

        Public Function [Get](id As Long, loadAllChild As Boolean) As GED.Council.CouncilAttachmentNote Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of GED.Council.CouncilAttachmentNote).Get
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Returns the notes created by one user on any of the listed attachments, filtering on
        ''' CREEPAR by bind variable and on the attachment Ids by an OR list.
        ''' </summary>
        Public Function GetNotesForMember(user As String, councilItemNotes As List(Of Long)) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.GetNotesForMember
            Dim objCollection As New SortableBindingList(Of GED.Council.CouncilAttachmentNote)
            Dim objReader As OracleDataReader = Nothing
            Dim objCommand As OracleCommand = Nothing
            ' Each row gets its own new attachment object carrying only the Id read from that row,
            ' unlike [Get], which reuses the caller's attachment.
            Dim attachment As GED.Council.Council_Attachment = Nothing
            Dim sql As String = "select ID, ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM CSP_COUNCILATTACHMENTNOTES " +
                                " WHERE CREEPAR = :creepar "
            Try
                ' An empty list runs no query at all and returns an empty collection, which also
                ' avoids producing an empty "AND ()" clause.
                If councilItemNotes.Count > 0 Then
                    Dim whereClause As New Text.StringBuilder
                    Dim itemNote As Long
                    For Each itemNote In councilItemNotes
                        ' The separator goes in only once text already exists, so the list never
                        ' starts with " OR ".
                        If whereClause.Length > 0 Then
                            whereClause.Append(" OR ")
                        End If
                        ' Ids are written into the SQL as literals; the list 5 then 9 yields
                        ' "attachmentid = 5 OR attachmentid = 9".
                        whereClause.Append("attachmentid = " + itemNote.ToString())
                    Next
                    ' Parentheses keep the OR list grouped under the CREEPAR test; with the
                    ' example list the tail becomes " AND (attachmentid = 5 OR attachmentid = 9)".
                    sql += " AND (" + whereClause.ToString + ")"
                    objCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                    Session.BindToTransaction(objCommand)
                    OracleCommon.AddParamToCommand(objCommand, "creepar", OracleDbType.Varchar2, user)
                    objReader = objCommand.ExecuteReader()
                    If objReader.HasRows Then
                        While objReader.Read
                            attachment = New GED.Council.Council_Attachment
                            ' The attachment Id is read from the current row, so every note is
                            ' linked to the attachment it actually belongs to.
                            attachment.Id = objReader.GetInt64(objReader.GetOrdinal("attachmentid"))
                            objCollection.Add(CreateAttachmentNoteFromReader(objReader, attachment))
                        End While
                    End If
                End If
            Catch ex2 As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex2)
                Throw
            Catch ex3 As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex3)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") + ex3.Message, ex3)
            Finally
                ' Ensure that data reader is closed and disposed
                If objReader IsNot Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                        objReader.Dispose()
                    End If
                End If
                ' Ensure that command is disposed
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try

            Return objCollection
        End Function

        ''' <summary>
        ''' Removes one note by Id inside a transaction, using the session's own transaction when
        ''' one is already open.
        ''' </summary>
        Public Function Delete(id As Long) As Boolean Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.Delete
            Dim objCommand As OracleCommand = Nothing
            Dim bStartTransaction As Boolean

            ' We want to delete all the records in a transaction.  If we're not already in a
            ' transaction, then create a transaction started.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' Remembers that this call owns the transaction, so only this call commits or
                ' rolls it back.
                bStartTransaction = True
                Session.BeginTransaction()
            End If

            Try
                objCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                Session.BindToTransaction(objCommand)

                ' Add each parameter that was passed to this method
                OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, id)
                ' The affected-row count is not checked, so an Id that matches no row still
                ' reaches the commit and returns True.
                objCommand.ExecuteNonQuery()

                ' If we are in the middle of our own transaction, commit it
                If bStartTransaction Then
                    Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception

                ' There was an error during the delete.  Rollback the transaction, if one is open.
                If bStartTransaction Then
                    ' Rollback happens only for a transaction this call opened; an outer
                    ' transaction is left for its owner to settle.
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                ' Every failure, whatever its type, is logged and raised as DALException naming
                ' the "Delete" command.
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") + ex.Message, ex)
            Finally
                ' Ensure that objCommand is disposed
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try
        End Function

        Public Function GetAll(idConvention As Long) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Inserts when Id is 0 and updates otherwise, then returns the same entity instance, which
        ''' now carries the generated Id after an insert.
        ''' </summary>
        Public Function Save(entity As GED.Council.CouncilAttachmentNote) As GED.Council.CouncilAttachmentNote Implements GED.DAL.Council.ICouncilAttachmentNotesDAL.Save
            Dim objCommand As OracleCommand = Nothing

            Dim bStartTransaction As Boolean

            ' We want to save all the information in a transaction.  If we're not already in a
            ' transaction, then create a transaction started.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                ' As in Delete, this flag limits commit and rollback to a transaction this call
                ' opened.
                bStartTransaction = True
                Session.BeginTransaction()
            End If

            Try
                Dim objToSave As GED.Council.CouncilAttachmentNote = entity

                ' An Id of 0 marks a note that has never been stored; any other value is treated
                ' as an existing row key.
                If (objToSave.Id = 0) Then
                    ' Insert the record
                    objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objCommand)

                    ' Must run before the audit parameters are added, because their values are
                    ' read from the entity right afterwards.
                    objToSave.ModifyDateCreeUserProperties()

                    ' Add each parameter that was passed to this method
                    OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.Date, objToSave.CreerLe)
                    OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, objToSave.CreerPar)
                    OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objToSave.ModifieLe)
                    OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objToSave.ModifiePar)
                    ' The note must already be linked to an attachment, since its Id is read here
                    ' for both insert and update.
                    OracleCommon.AddParamToCommand(objCommand, "attachmentid", OracleDbType.Int64, objToSave.CouncilAttachment.Id)
                    OracleCommon.AddParamToCommand(objCommand, "NOTES", OracleDbType.Varchar2, objToSave.Note)

                    ' Add the output parameter.
                    Dim oOutputID As New OracleParameter(":Id", OracleDbType.Int64)
                    ' Output direction lets the value from the RETURNING clause be read back after
                    ' execution.
                    oOutputID.Direction = ParameterDirection.Output
                    objCommand.Parameters.Add(oOutputID)

                    ' After execution the output value is converted through its string form; a
                    ' returned key of 42 becomes the Long 42 and is stored on the entity.
                    objCommand.ExecuteNonQuery()

                    ' Save the changes to the object (assign the Id)
                    objToSave.Id = Long.Parse(oOutputID.Value.ToString())
                Else
                    ' Update the record
                    objCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                    ' The update path also binds to the session transaction so it commits or rolls
                    ' back together with any outer work.
                    Session.BindToTransaction(objCommand)

                    ' Add each parameter that was passed to this method
                    OracleCommon.AddParamToCommand(objCommand, "attachmentid", OracleDbType.Int64, objToSave.CouncilAttachment.Id)
                    OracleCommon.AddParamToCommand(objCommand, "NOTES", OracleDbType.Varchar2, objToSave.Note)
                    OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, objToSave.Id)

                    ' Refreshes the modification date and user before those two parameters are
                    ' read, leaving the creation audit values untouched.
                    objToSave.ModifyDateModifUserProperties()

                    OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.Date, objToSave.ModifieLe)
                    OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objToSave.ModifiePar)
                    objCommand.ExecuteNonQuery()
                End If
                objToSave = Nothing

                ' If we are in the middle of our own transaction, commit it
                If bStartTransaction Then
                    ' A commit here covers only a transaction started by this call; within an
                    ' outer transaction the write stays pending until the caller commits.
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' There was an error during the save.  Rollback the transaction, if one is open.
                If bStartTransaction Then
                    ' On any failure a self-started transaction is rolled back before the error is
                    ' logged and wrapped.
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            Finally
                ' Ensure that objCommand is disposed
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try

            ' The caller's object is returned; a failed save throws before this point, so a
            ' returned entity always reflects a statement that ran.
            Return entity
        End Function

        ''' <summary>
        '''  Creates an entity instance from an Oracle.DataAccess.Client.OracleDataReader.
        ''' </summary>
        '''<param name="objReader">The data reader.</param>
        '''<returns>An entity instance.</returns>
        '''------------------------------------------------------------------------------
        Private Function CreateAttachmentNoteFromReader(ByRef objReader As OracleDataReader,
                                                           councilAttachment As GED.Council.Council_Attachment) As GED.Council.CouncilAttachmentNote
            ' Builds one note from the reader's current row; the caller must already have advanced
            ' the reader with Read.
            Dim objItem As New GED.Council.CouncilAttachmentNote
            With objReader
                ' Assign the properties of the object, checking for
                ' NULL values if necessary
                objItem.Id = .GetInt64(.GetOrdinal("Id"))
                ' The attachment reference comes from the caller rather than from the row, which
                ' lets [Get] and GetNotesForMember supply it differently.
                objItem.CouncilAttachment = councilAttachment
                ' Each nullable column is checked first, so a database NULL leaves that property
                ' at the default set by the note's constructor.
                If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                    objItem.Note = .GetString(.GetOrdinal("Notes"))
                End If
                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    objItem.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    ' User names from both audit columns pass through BaseDAL.EncodeString before
                    ' being stored on the note.
                    objItem.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    objItem.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    objItem.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If
            End With
            Return objItem
        End Function
    End Class
End Namespace
