' Reads, inserts, updates and deletes rows of the CSP_COUNCILATTACHMENTNOTES table on SQL Server
' and maps them to CouncilAttachmentNote objects. Every command runs on the connection held by the
' inherited Session and is bound to its transaction. Both reading methods pass each row through
' CreateAttachmentNoteFromReader. Save and Delete open and commit a transaction of their own only
' when the session has none; otherwise they leave commit or rollback to the caller. Failures are
' logged and rethrown as DALException.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Namespace Council
    ''' <summary>
    ''' Several interface members (Get by id, every GetAll overload) only throw
    ''' NotSupportedException, so callers reach notes through an attachment or a member, not by note
    ''' id.
    ''' </summary>
    Public Class MssqlCouncilAttachmentNoteDAL
        Inherits Commun.DAL.BaseDAL
        Implements ICouncilAttachmentNotesDAL


#Region "CONSTANTS"
        ''' <summary>
        ''' Format pattern whose {0} takes the command name, e.g. "Delete" gives "...execute the
        ''' 'Delete' command on the Mssql data source: " followed by the inner exception message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        Private Const SQL_DELETE As String =
        "DELETE FROM CSP_COUNCILATTACHMENTNOTES WHERE Id = @Id"

        Private Const SQL_INSERT As String =
            "INSERT INTO CSP_COUNCILATTACHMENTNOTES " +
            "(ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " +
            "VALUES (@attachmentid, @notes, @creele, @creepar, @modifiele, @modifiepar) " +
            "SET  @Id = SCOPE_IDENTITY()"

        ''' <summary>
        ''' CREELE and CREEPAR are left out, so an update keeps the original creation date and user.
        ''' </summary>
        Private Const SQL_UPDATE As String =
            "UPDATE CSP_COUNCILATTACHMENTNOTES  " +
            "SET ATTACHMENTID=@attachmentid, NOTES=@notes, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar  " +
            "WHERE Id = @id "

        ''' <summary>
        ''' Base query without a WHERE clause; callers append their own filter.
        ''' </summary>
        Private Const SQL_SELECT As String =
            "select ID, ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR " +
            "FROM CSP_COUNCILATTACHMENTNOTES "


#End Region


#Region "ATTRIBUTES"
        ''' <summary>
        ''' Shared by all instances of this class.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

#Region "PROPERTIES"
        ''' <summary>
        ''' Casts the session connection; any connection that is not a SqlConnection makes this
        ''' throw InvalidCastException.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                Return CType(MyBase.Session.Connection, SqlConnection)
            End Get
        End Property

#End Region


#Region "PUBLIC METHODS"

        ''' <summary>
        ''' Returns all notes of one attachment; every returned note references the same
        ''' councilAttachment instance passed in, and no matching rows gives an empty list. A
        ''' Nothing argument fails on .Id and comes back wrapped in DALException.
        ''' </summary>
        Public Function [Get](ByVal councilAttachment As GED.Council.Council_Attachment) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.Get
            Dim objCollection As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote)
            objCollection = New Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote)

            Dim oDr As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim sqlStatement As String = SQL_SELECT
            sqlStatement += " WHERE ATTACHMENTID = @attachmentid"

            Try
                cmd = MssqlCommun.CreateMssqlTextCommand(sqlStatement, Me.DataSourceConnection)
                ' Binding enlists the command in any open session transaction, so it can see rows
                ' written earlier in that transaction.
                MyBase.Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "attachmentid", SqlDbType.BigInt, councilAttachment.Id)

                oDr = cmd.ExecuteReader()

                If oDr.HasRows Then
                    While oDr.Read()
                        objCollection.Add(CreateAttachmentNoteFromReader(oDr, councilAttachment))
                    End While
                End If

            Catch ex As Commun.DAL.RecordInexistantException
                ' Rethrown as is, without logging or wrapping.
                Throw

            Catch ex As Commun.DAL.DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") + ex.Message, ex)

            Finally
                ' The reader is closed and disposed only when still open; the command is always
                ' disposed when created.
                If Not (oDr Is Nothing) Then
                    If Not (oDr.IsClosed) Then
                        oDr.Close()
                        oDr.Dispose()
                    End If
                End If
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
            Return objCollection
        End Function

        ''' <summary>
        ''' Not supported: notes are only loaded through their attachment or their creator.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As GED.Council.CouncilAttachmentNote Implements ICouncilAttachmentNotesDAL.Get
            Throw New NotSupportedException
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GED.Council.CouncilAttachmentNote Implements ICouncilAttachmentNotesDAL.Get
            Throw New NotSupportedException
        End Function


        ''' <summary>
        ''' Returns the notes created by user whose ATTACHMENTID is in councilItemNotes. An empty
        ''' list skips the query and returns an empty collection; a Nothing list throws inside the
        ''' Try and is wrapped in DALException.
        ''' </summary>
        Public Function GetNotesForMember(user As String, councilItemNotes As List(Of Long)) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.GetNotesForMember
            Dim objCollection As New Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote)

            Dim oDr As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            ' Reused for each row; a new instance is assigned per row so notes never share an
            ' attachment object.
            Dim elem As GED.Council.Council_Attachment = Nothing

            Dim sqlstr = "select ID, ATTACHMENTID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR " +
                                "FROM CSP_COUNCILATTACHMENTNOTES  WHERE CREEPAR = @creepar "

            Try

                If councilItemNotes.Count > 0 Then
                    Dim select_itemIds As New StringBuilder
                    For Each noteId As Long In councilItemNotes
                        If select_itemIds.Length > 0 Then
                            select_itemIds.Append(" OR ")
                        End If
                        ' Ids are Long, so they are written straight into the SQL text; for {5, 9}
                        ' this builds "attachmentid = 5 OR attachmentid = 9".
                        select_itemIds.Append("attachmentid = " + noteId.ToString())
                    Next

                    ' Parentheses keep the OR chain from escaping the CREEPAR filter: WHERE
                    ' CREEPAR = @creepar AND (attachmentid = 5 OR attachmentid = 9).
                    sqlstr += " AND (" + select_itemIds.ToString() + ")"
                    cmd = MssqlCommun.CreateMssqlTextCommand(sqlstr, Me.DataSourceConnection)
                    MyBase.Session.BindToTransaction(cmd)
                    MssqlCommun.AddParamToCommand(cmd, "creepar", SqlDbType.VarChar, user)
                    oDr = cmd.ExecuteReader()

                    If oDr.HasRows Then
                        While oDr.Read()

                            ' The attachment is a bare object holding only its Id, taken from the
                            ' row; no other attachment data is loaded.
                            elem = New GED.Council.Council_Attachment

                            elem.Id = oDr.GetInt64(oDr.GetOrdinal("attachmentid"))
                            objCollection.Add(CreateAttachmentNoteFromReader(oDr, elem))
                        End While
                    End If
                End If
            Catch ex As Commun.DAL.DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") + ex.Message, ex)

            Finally
                If Not (oDr Is Nothing) Then
                    If Not (oDr.IsClosed) Then
                        oDr.Close()
                        oDr.Dispose()
                    End If
                End If
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
            Return objCollection
        End Function


        ''' <summary>
        ''' Deletes one note by Id and returns True on success, even when no row matched, since the
        ''' affected-row count is ignored.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilAttachmentNotesDAL.Delete
            Dim bTransacOpen As Boolean

            Dim cmd As SqlCommand = Nothing
            ' Tracks whether this call owns the transaction, so only the owner commits or rolls
            ' back.
            If MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                bTransacOpen = True
                MyBase.Session.BeginTransaction()
            End If

            Try
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
                MyBase.Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)

                cmd.ExecuteNonQuery()

                If bTransacOpen Then
                    MyBase.Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                ' A caller's transaction is not rolled back here; the wrapped exception tells the
                ' caller to decide.
                If bTransacOpen Then
                    MyBase.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") + ex.Message, ex)
            Finally
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Not supported; all GetAll overloads only throw.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, loadAllChild As Boolean) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of GED.Council.CouncilAttachmentNote) Implements ICouncilAttachmentNotesDAL.GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Inserts when entity.Id is 0, otherwise updates, and returns the same entity instance
        ''' with Id and audit fields set.
        ''' </summary>
        Public Function Save(ByVal entity As GED.Council.CouncilAttachmentNote) As GED.Council.CouncilAttachmentNote Implements ICouncilAttachmentNotesDAL.Save
            Dim bTransacOpen As Boolean
            Dim cmd As SqlCommand = Nothing

            If MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                bTransacOpen = True
                MyBase.Session.BeginTransaction()
            End If

            Try
                Dim objToSave As GED.Council.CouncilAttachmentNote = entity

                ' Id 0 marks a note not yet stored.
                If objToSave.Id = 0 Then

                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                    MyBase.Session.BindToTransaction(cmd)

                    ' Audit properties must be filled before they are read into parameters below.
                    objToSave.ModifyDateCreeUserProperties()

                    MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, objToSave.CreerLe)
                    MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, objToSave.CreerPar)

                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, objToSave.ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, objToSave.ModifiePar)

                    ' CouncilAttachment must be set; Nothing throws here and rolls back an owned
                    ' transaction.
                    MssqlCommun.AddParamToCommand(cmd, "attachmentid", SqlDbType.BigInt, objToSave.CouncilAttachment.Id)

                    MssqlCommun.AddParamToCommand(cmd, "NOTES", SqlDbType.VarChar, objToSave.Note)

                    ' Added by hand because it is an output parameter; its name matches the @Id in
                    ' the SET of SQL_INSERT.
                    Dim oOutputID As New SqlParameter("@Id", SqlDbType.BigInt)
                    oOutputID.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(oOutputID)

                    cmd.ExecuteNonQuery()

                    ' objToSave refers to entity, so the new key is visible on the returned
                    ' object.
                    objToSave.Id = CLng(oOutputID.Value)
                Else
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                    MyBase.Session.BindToTransaction(cmd)

                    MssqlCommun.AddParamToCommand(cmd, "attachmentid", SqlDbType.BigInt, objToSave.CouncilAttachment.Id)

                    MssqlCommun.AddParamToCommand(cmd, "NOTES", SqlDbType.VarChar, objToSave.Note)

                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, objToSave.Id)

                    ' Only the modification fields are refreshed; creation fields stay as loaded.
                    objToSave.ModifyDateModifUserProperties()

                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, objToSave.ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, objToSave.ModifiePar)

                    cmd.ExecuteNonQuery()
                End If
                ' Clears only the local reference; entity itself is still returned.
                objToSave = Nothing

                If bTransacOpen Then
                    MyBase.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If bTransacOpen Then
                    MyBase.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            Finally
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
            Return entity
        End Function

#End Region

#Region "PRIVATE Methods"
        ''' <summary>
        ''' Maps the current reader row to a new note; the caller must already have called Read and
        ''' supplies the attachment to attach.
        ''' </summary>
        Private Function CreateAttachmentNoteFromReader(ByRef objReader As SqlDataReader, councilAttachment As GED.Council.Council_Attachment) As GED.Council.CouncilAttachmentNote

            Dim oItem As New GED.Council.CouncilAttachmentNote()

            With objReader
                ' Id is read without a null check because it is the key column.
                oItem.Id = .GetInt64(.GetOrdinal("Id"))
                oItem.CouncilAttachment = councilAttachment

                ' GetOrdinal falls back to a case-insensitive match, so "NOTES", "Notes" and
                ' "Creele" all resolve against the selected columns.
                If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                    oItem.Note = .GetString(.GetOrdinal("Notes"))
                End If

                If Not .IsDBNull(.GetOrdinal("Creele")) Then
                    oItem.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If

                If Not .IsDBNull(.GetOrdinal("CreePar")) Then
                    ' Nullable columns are assigned only when not DBNull, so a null column leaves
                    ' the property at its default.
                    oItem.CreerPar = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If

                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then
                    oItem.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If

                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then
                    oItem.ModifiePar = Commun.DAL.BaseDAL.EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If
            End With

            Return oItem

        End Function
#End Region
    End Class
End Namespace
