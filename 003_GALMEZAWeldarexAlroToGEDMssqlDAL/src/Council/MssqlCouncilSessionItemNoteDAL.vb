' Reads and writes the rows of CSP_COUNCILITEMNOTES on SQL Server through the connection and
' transaction held by the inherited Session, and turns each row into a CouncilSession_ItemNote.
' Every command is created on DataSourceConnection and bound to the session's transaction before
' it runs. Delete and Save start, commit and roll back their own transaction only when the session
' has none open; otherwise they run inside the caller's. The query methods fill their lists
' through CreateCouncilItemNoteFromDataReader. Any failure is logged and rethrown as a
' DALException, apart from the cases noted on each method.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council

Namespace Council
    ''' <summary>
    ''' Class that represent the DAL of CSP_COUNCILITEMNOTES
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MssqlCouncilSessionItemNoteDAL
        Inherits BaseDAL
        Implements ICouncilSessionItemNoteDAL

#Region "Attributes"
        ''' <summary>
        ''' Composite format: {0} receives the command name, and each catch block appends the inner
        ''' exception's message after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEMNOTES WHERE Id = @Id"
        '----------------------------------------------------------------
        ' 13/05/2009 - Amélioration de performance - Insertion du Id tenant lieu d'Autonumber
        Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILITEMNOTES (COUNCILITEMID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE, APPLYTO, NOTES_2) VALUES (@councilitemid, @notes, @creele, @creepar, @modifiele, @modifiepar, @notetype, @applyto, @notes_2) SET  @Id = SCOPE_IDENTITY()"
        '----------------------------------------------------------------
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEMNOTES  SET COUNCILITEMID=@councilitemid, NOTES=@notes, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, NOTETYPE=@notetype, APPLYTO=@applyto, NOTES_2=@notes_2  WHERE Id = @id "
        ''' <summary>
        ''' Ends with a space so that callers can append a WHERE clause directly; the column list
        ''' must keep the names that CreateCouncilItemNoteFromDataReader looks up.
        ''' </summary>
        Private Const SQL_SELECT As String = "select ID, COUNCILITEMID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE, APPLYTO, NOTES_2 FROM CSP_COUNCILITEMNOTES "
        ''' <summary>
        ''' Shared, so every instance of this DAL writes to the same logger.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Properties"
        ''' <summary>
        ''' The cast throws InvalidCastException if the session's connection is not a SqlConnection,
        ''' so this DAL only works with a SQL Server session.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As System.Data.SqlClient.SqlConnection
            Get
                Return DirectCast(Me.Session.Connection, System.Data.SqlClient.SqlConnection)
            End Get
        End Property
#End Region

#Region "methods"
        ''' <summary>
        ''' Delete an [CouncilSessionItemNotes] record from the database.
        ''' </summary>
        ''' <param name="id">The identifier of the record to delete.</param>
        ''' <remarks></remarks>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionItemNoteDAL.Delete
            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing
            ' Records whether this call opened the transaction, so that only the opener commits or
            ' rolls back and a caller's transaction is left for the caller to end.
            Dim beginNewTransaction As Boolean

            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                beginNewTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try
                workingCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
                Me.Session.BindToTransaction(workingCommand)
                MssqlCommun.AddParamToCommand(workingCommand, "Id", System.Data.SqlDbType.BigInt, id)
                ' Deleting an Id that matches no row is not an error; the method still returns
                ' True, and the affected-row count is ignored.
                workingCommand.ExecuteNonQuery()

                If beginNewTransaction Then
                    Me.Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                ' When the caller owns the transaction it is not rolled back here; the caller
                ' decides after catching the DALException.
                If beginNewTransaction Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Single-note lookups are not supported; notes are fetched per council item through the
        ''' overload that takes a CouncilSession_Item and a NoteTypeEnum.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As CouncilSession_ItemNote Implements ICouncilSessionItemNoteDAL.Get
            Throw New NotSupportedException()
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As CouncilSession_ItemNote Implements ICouncilSessionItemNoteDAL.Get
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Get the <see cref="CouncilSession_ItemNote" /> of a given <c>CouncilSession_Item</c>:
        ''' <c>Note (NoteType = 1)</c> or, for any other type, the notes of type 2 and 3
        ''' </summary>
        ''' <returns>A SortableBindingList <see cref="CouncilSession_ItemNote" /></returns>
        ''' <remarks></remarks>
        Public Function [Get](ByVal councilSessionItem As CouncilSession_Item, ByVal noteType As NoteTypeEnum) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.Get
            Dim councilSessionItemNoteList = New SortableBindingList(Of CouncilSession_ItemNote)()
            Dim objReader As System.Data.SqlClient.SqlDataReader = Nothing

            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing
            Dim strSQLQuery = SQL_SELECT
            ' Any value other than NoteTypeEnum.PersonalNote selects types 2 and 3 together. Type 4 notes
            ' are never returned here.
            If (noteType = NoteTypeEnum.PersonalNote) Then
                strSQLQuery += " WHERE COUNCILITEMID = @councilitemid AND NOTETYPE = 1"
            Else
                strSQLQuery += " WHERE COUNCILITEMID = @councilitemid AND NOTETYPE in (2,3)"
            End If
            Try
                workingCommand = MssqlCommun.CreateMssqlTextCommand(strSQLQuery, Me.DataSourceConnection)
                Me.Session.BindToTransaction(workingCommand)
                MssqlCommun.AddParamToCommand(workingCommand, "councilitemid", System.Data.SqlDbType.BigInt, councilSessionItem.Id)

                objReader = workingCommand.ExecuteReader()

                ' No matching rows give an empty list, never Nothing.
                If (objReader.HasRows) Then
                    While (objReader.Read())
                        ' Create and Add the element in our collection
                        councilSessionItemNoteList.Add(CreateCouncilItemNoteFromDataReader(objReader, councilSessionItem))
                    End While
                End If

            Catch ex As RecordInexistantException
                ' Rethrown as is and without logging, so callers can still catch this type by
                ' name.
                Throw

            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' An existing DALException is logged and rethrown unchanged, so it is not wrapped
                ' twice.
                Throw

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

            Finally
                ' Closing the reader before the command is disposed frees the connection for the
                ' next command in the same session.
                If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try

            Return councilSessionItemNoteList

        End Function

        ''' <summary>
        ''' Private but implementing the interface, so it can only be called through
        ''' ICouncilSessionItemNoteDAL. Returns the type 4 notes created by user for the given
        ''' council items.
        ''' </summary>
        Private Function GetNotesForMember(user As String, councilSessionItemIDList As List(Of Long)) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetNotesForMember
            Dim councilSessionItemNoteList = New SortableBindingList(Of CouncilSession_ItemNote)()
            Dim objReader As System.Data.SqlClient.SqlDataReader = Nothing

            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing
            ' Type 4 is the only note type that the Get overload above never returns; here it is
            ' filtered on the creator as well.
            Dim strSQLQuery = "select ID, COUNCILITEMID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE, APPLYTO, NOTES_2 FROM CSP_COUNCILITEMNOTES  WHERE NOTETYPE = 4 AND CREEPAR = @creepar "
            Dim councilSessionItem As CouncilSession_Item = Nothing

            Try
                ' An empty ID list runs no query and returns an empty list.
                If councilSessionItemIDList.Count > 0 Then
                    Dim sql As New System.Text.StringBuilder
                    For Each item As Long In councilSessionItemIDList
                        If sql.Length > 0 Then
                            sql.Append(" OR ")
                        End If
                        ' The IDs are Long values written straight into the SQL text. For example,
                        ' the list {5, 9} produces " AND (COUNCILITEMID = 5 OR COUNCILITEMID =
                        ' 9)", so a longer list makes a longer statement.
                        sql.Append("COUNCILITEMID = " & item.ToString)
                    Next
                    strSQLQuery += " AND (" & sql.ToString & ")"

                    workingCommand = MssqlCommun.CreateMssqlTextCommand(strSQLQuery, Me.DataSourceConnection)
                    Me.Session.BindToTransaction(workingCommand)
                    MssqlCommun.AddParamToCommand(workingCommand, "creepar", System.Data.SqlDbType.VarChar, user)

                    objReader = workingCommand.ExecuteReader()

                    If (objReader.HasRows) Then
                        While (objReader.Read())
                            ' A new CouncilSession_Item is made for each row, carrying only the Id
                            ' read from that row, so notes on the same item do not share an item
                            ' instance.
                            councilSessionItem = New CouncilSession_Item
                            councilSessionItem.Id = objReader.GetInt64(objReader.GetOrdinal("COUNCILITEMID"))
                            councilSessionItemNoteList.Add(CreateCouncilItemNoteFromDataReader(objReader, councilSessionItem))
                        End While
                    End If
                End If


            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") & ex.Message, ex)

            Finally
                If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try

            Return councilSessionItemNoteList

        End Function

        ''' <summary>
        ''' None of the GetAll overloads are supported; each one throws as soon as it is called.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Save an <see cref="CouncilSession_ItemNote" /> object in the database.
        ''' </summary>
        ''' <param name="entity">The <see cref="CouncilSession_ItemNote" /> object.</param>
        ''' <returns>The <see cref="CouncilSession_ItemNote" /> with the Id attribute updated.</returns>
        ''' <remarks></remarks>
        Public Function Save(entity As CouncilSession_ItemNote) As CouncilSession_ItemNote Implements ICouncilSessionItemNoteDAL.Save
            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing
            Dim beginNewTransaction As Boolean

            ' Same transaction ownership rule as in Delete: only the call that opened the
            ' transaction ends it.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                beginNewTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try

                With entity
                    '----------------------
                    ' Code 13/05/2009 - Amélioration de performance - Insertion du Id tenant lieu d'autonumber
                    If .Id = 0 Then
                        ' An Id of 0 marks a note that has not been stored yet, so it is inserted;
                        ' any other Id updates the row with that Id.
                        workingCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)

                        Me.Session.BindToTransaction(workingCommand)
                        ' Called before the values are copied into parameters, so that the
                        ' creation and modification fields sent to the database are the ones this
                        ' call sets.
                        .ModifyDateCreeUserProperties()

                        MssqlCommun.AddParamToCommand(workingCommand, "Creele", System.Data.SqlDbType.DateTime, .CreerLe)
                        MssqlCommun.AddParamToCommand(workingCommand, "CreePar", System.Data.SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(workingCommand, "Modifiele", System.Data.SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(workingCommand, "ModifiePar", System.Data.SqlDbType.VarChar, .ModifiePar)
                        ' CouncilSession_Item must be set on the entity, otherwise this line
                        ' throws and the transaction is rolled back.
                        MssqlCommun.AddParamToCommand(workingCommand, "COUNCILITEMID", System.Data.SqlDbType.BigInt, .CouncilSession_Item.Id)
                        MssqlCommun.AddParamToCommand(workingCommand, "NOTES", System.Data.SqlDbType.VarChar, .Note)
                        ' The enum is stored as its integer value, which is how the NOTETYPE
                        ' filters in the queries above compare it.
                        MssqlCommun.AddParamToCommand(workingCommand, "NOTETYPE", System.Data.SqlDbType.Int, Convert.ToInt32(.NoteType))
                        ' An ApplyTo of 0 is stored as NULL. Reading it back leaves ApplyTo at the
                        ' new object's default instead of setting it.
                        If (.ApplyTo = 0) Then
                            MssqlCommun.AddParamToCommand(workingCommand, "APPLYTO", System.Data.SqlDbType.Int, System.DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(workingCommand, "APPLYTO", System.Data.SqlDbType.Int, .ApplyTo)
                        End If
                        ' Both Nothing and "" are stored as NULL, so an empty Note2 does not
                        ' round-trip as an empty string.
                        If String.IsNullOrEmpty(.Note2) Then
                            MssqlCommun.AddParamToCommand(workingCommand, "notes_2", System.Data.SqlDbType.VarChar, System.DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(workingCommand, "notes_2", System.Data.SqlDbType.VarChar, .Note2)
                        End If

                        ' This output parameter receives SCOPE_IDENTITY() from the SET at the end
                        ' of SQL_INSERT.
                        Dim id As New System.Data.SqlClient.SqlParameter("@Id", System.Data.SqlDbType.BigInt)
                        id.Direction = System.Data.ParameterDirection.Output

                        workingCommand.Parameters.Add(id)

                        workingCommand.ExecuteNonQuery()

                        ' id.Value can only be read after ExecuteNonQuery; the entity is changed
                        ' in place, and the same object is also returned.
                        .Id = CType(id.Value, Long)

                    Else
                        workingCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                        Me.Session.BindToTransaction(workingCommand)

                        MssqlCommun.AddParamToCommand(workingCommand, "COUNCILITEMID", System.Data.SqlDbType.BigInt, .CouncilSession_Item.Id)
                        MssqlCommun.AddParamToCommand(workingCommand, "NOTES", System.Data.SqlDbType.VarChar, .Note)
                        MssqlCommun.AddParamToCommand(workingCommand, "id", System.Data.SqlDbType.BigInt, .Id)
                        ' Only the modification fields are refreshed on update; the creation
                        ' fields are neither set nor sent.
                        .ModifyDateModifUserProperties()

                        MssqlCommun.AddParamToCommand(workingCommand, "Modifiele", System.Data.SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(workingCommand, "ModifiePar", System.Data.SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(workingCommand, "NOTETYPE", System.Data.SqlDbType.Int, Convert.ToInt32(.NoteType))
                        If (.ApplyTo = 0) Then
                            MssqlCommun.AddParamToCommand(workingCommand, "APPLYTO", System.Data.SqlDbType.Int, System.DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(workingCommand, "APPLYTO", System.Data.SqlDbType.Int, .ApplyTo)
                        End If
                        If String.IsNullOrEmpty(.Note2) Then
                            MssqlCommun.AddParamToCommand(workingCommand, "notes_2", System.Data.SqlDbType.VarChar, System.DBNull.Value)
                        Else
                            MssqlCommun.AddParamToCommand(workingCommand, "notes_2", System.Data.SqlDbType.VarChar, .Note2)
                        End If

                        workingCommand.ExecuteNonQuery()
                    End If


                End With

                ' On an insert, the entity already holds its new Id here even if the transaction
                ' belongs to the caller and is rolled back later.
                If beginNewTransaction Then
                    Me.Session.CommitTransaction()
                End If

            Catch ex As Exception
                If beginNewTransaction Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try
            Return entity

        End Function


        ''' <summary>
        ''' Private but implementing the interface. Returns True when the council has at least one
        ''' type 4 note, either on one of its items or on the council itself.
        ''' </summary>
        Private Function HasMembersNotes(councilID As Long) As Boolean Implements ICouncilSessionItemNoteDAL.HasMembersNotes
            Dim objReader As System.Data.SqlClient.SqlDataReader = Nothing
            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing
            ' Each half of the UNION ALL returns at most one row, so the result has zero to two
            ' rows, and only whether any row exists matters.
            Dim strSQLQuery As String = "SELECT TOP 1 NOTES.ID FROM CSP_COUNCILITEM ITEM INNER JOIN CSP_COUNCILITEMNOTES NOTES ON ITEM.ID = NOTES.COUNCILITEMID where NOTES.NOTETYPE = 4 AND ITEM.CSP_COUNCILID = @councilID UNION ALL SELECT TOP 1 ID FROM CSP_COUNCILNOTES where NOTETYPE = 4 AND COUNCILID = @councilID"

            Try
                workingCommand = MssqlCommun.CreateMssqlTextCommand(strSQLQuery, Me.DataSourceConnection)
                Me.Session.BindToTransaction(workingCommand)
                MssqlCommun.AddParamToCommand(workingCommand, "councilID", System.Data.SqlDbType.BigInt, councilID)

                objReader = workingCommand.ExecuteReader()

                ' The Finally block still closes the reader and disposes the command after this
                ' Return. If there are no rows, the function falls through and returns the default
                ' False.
                If (objReader.HasRows) Then
                    Return True
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'HasMembersNotes'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "HasMembersNotes") & ex.Message, ex)

            Finally
                If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try
        End Function


        ''' <summary>
        ''' Supprime toutes les notes pour un conseil donnée
        ''' </summary>
        ''' <param name="councilID"></param>
        Public Sub DeleteAllNotesOfCouncil(councilID As Long) Implements ICouncilSessionItemNoteDAL.DeleteAllNotesOfCouncil
            ' Unlike Delete, this opens no transaction of its own; it joins the session's
            ' transaction if there is one, and otherwise each statement commits on its own.
            Dim workingCommand As System.Data.SqlClient.SqlCommand = Nothing

            ' Removes the notes of every type attached to any item of the council. Notes in
            ' CSP_COUNCILNOTES and the items themselves are not touched.
            Dim strSQLQuery As String = "Delete NOTES FROM CSP_COUNCILITEM ITEM INNER JOIN CSP_COUNCILITEMNOTES NOTES ON ITEM.ID = NOTES.COUNCILITEMID where ITEM.CSP_COUNCILID = @councilID "

            Try
                workingCommand = MssqlCommun.CreateMssqlTextCommand(strSQLQuery, Me.DataSourceConnection)
                Me.Session.BindToTransaction(workingCommand)
                MssqlCommun.AddParamToCommand(workingCommand, "councilID", System.Data.SqlDbType.BigInt, councilID)

                workingCommand.ExecuteNonQuery()

                Return

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllNotesOfCouncil'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllNotesOfCouncil") & ex.Message, ex)
            Finally
                If workingCommand IsNot Nothing Then
                    workingCommand.Dispose()
                End If
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Créer un <c>CouncilSession_ItemNote</c> à partir d'un DataReader
        ''' </summary>
        ''' <param name="objReader">Le data reader avec les données correctement placées</param>
        ''' <returns>Une instance du <c>CouncilSession_ItemNote</c></returns>
        ''' <remarks></remarks>
        Private Function CreateCouncilItemNoteFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader, councilSessionItem As CouncilSession_Item) As CouncilSession_ItemNote
            ' Fields whose column is NULL are not assigned, so they keep the values the new object
            ' starts with.
            Dim objCouncilItemNote As New CouncilSession_ItemNote()

            With objReader
                ' GetOrdinal falls back to a case-insensitive match, so "Id" finds the ID column
                ' selected in upper case.
                objCouncilItemNote.Id = .GetInt64(.GetOrdinal("Id"))
                objCouncilItemNote.CouncilSession_Item = councilSessionItem
                If (Not (.IsDBNull(.GetOrdinal("NOTES")))) Then
                    objCouncilItemNote.Note = .GetString(.GetOrdinal("Notes"))
                End If
                If (Not (.IsDBNull(.GetOrdinal("Creele")))) Then
                    objCouncilItemNote.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                End If
                If (Not (.IsDBNull(.GetOrdinal("CreePar")))) Then
                    ' User names are passed through EncodeString when read; Save writes CreerPar
                    ' and ModifiePar back unchanged, so read and write are not symmetric.
                    objCouncilItemNote.CreerPar = EncodeString(.GetString(.GetOrdinal("CreePar")))
                End If
                If (Not (.IsDBNull(.GetOrdinal("Modifiele")))) Then
                    objCouncilItemNote.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                End If
                If Not (.IsDBNull(.GetOrdinal("ModifiePar"))) Then
                    objCouncilItemNote.ModifiePar = EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                End If

                If Not (.IsDBNull(.GetOrdinal("NoteType"))) Then
                    ' NOTETYPE is read with GetDecimal, which throws InvalidCastException unless
                    ' the column is returned as a decimal or numeric type; Convert.ToInt32 then
                    ' rounds, so for example 2.0 becomes 2 and maps to the matching NoteTypeEnum
                    ' value.
                    objCouncilItemNote.NoteType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("NoteType"))), NoteTypeEnum)
                End If
                If Not (.IsDBNull(.GetOrdinal("ApplyTo"))) Then
                    ' Read as a decimal for the same reason as NOTETYPE. A stored NULL, which Save
                    ' writes for 0, leaves ApplyTo unset.
                    objCouncilItemNote.ApplyTo = Convert.ToInt32(.GetDecimal(.GetOrdinal("ApplyTo")))
                End If
                If Not (.IsDBNull(.GetOrdinal("NOTES_2"))) Then
                    objCouncilItemNote.Note2 = .GetString(.GetOrdinal("Notes_2"))
                End If
            End With

            Return objCouncilItemNote

        End Function


    End Class
End Namespace
