' Reads and writes rows of CSP_COUNCILITEMNOTES, the notes attached to council session items, by
' running Oracle commands on the connection of the inherited DAL session. Save, Delete and
' DeleteAllNotesOfCouncil open a transaction only when the session has none, and only in that case
' commit on success or roll back on failure, so a caller that already holds a transaction keeps
' control of the commit. The two list readers append a WHERE clause to SQL_SELECT and turn each
' row into a note through CreateCouncilItemNoteFromDataReader, which depends on that shared column
' list. Errors are logged and then thrown as DALException, whose message is ERRORMESSAGE filled
' with the command name, followed by the original message.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports System.Text

Namespace Council
    ''' <summary>
    ''' Encapsule les fonction d’accès aux données des notes des points de réunion dans la base Oracle de GED.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OracleCouncilSessionItemNoteDAL
        Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
        Implements ICouncilSessionItemNoteDAL

#Region "Constantes"

        ''' <summary>
        ''' Template for DALException messages: {0} takes the method name and the inner exception's
        ''' message is appended after the colon. For example, a failure in Delete gives "...execute
        ''' the 'Delete' command on the Oracle data source: " followed by ex.Message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEMNOTES WHERE Id = :Id"
        ''' <summary>
        ''' The insert runs inside an anonymous PL/SQL block so that its RETURNING clause can pass
        ''' the new row's ID back through the :Id output bind, which Save reads after execution. ID
        ''' is not in the column list, so the database supplies the value rather than the caller.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE " & _
                                                "   IDRETURN NUMBER(16); " & _
                                                "BEGIN " & _
                                                "  INSERT INTO CSP_COUNCILITEMNOTES " & _
                                                "   (COUNCILITEMID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE, APPLYTO, NOTES_2) " & _
                                                "   VALUES (:councilitemid, :notes, :creele, :creepar, :modifiele, :modifiepar, :notetype, :applyto, :notes_2) " & _
                                                "   returning id into :Id; " & _
                                                "END;"
        ''' <summary>
        ''' CREELE and CREEPAR are left out of the SET list, so the creation audit values written by
        ''' the insert stay as they were on every later update.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEMNOTES " & _
                                                " SET COUNCILITEMID=:councilitemid, NOTES=:notes, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, NOTETYPE=:notetype, APPLYTO=:applyto, NOTES_2=:notes_2 " & _
                                                " WHERE Id = :id "

        ''' <summary>
        ''' Has no WHERE clause and ends in a space so callers can append their own filter. Its
        ''' column names must match the ones read by CreateCouncilItemNoteFromDataReader.
        ''' </summary>
        Private Const SQL_SELECT As String = "select ID, COUNCILITEMID, NOTES, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOTETYPE, APPLYTO, NOTES_2 FROM CSP_COUNCILITEMNOTES "

#End Region

        ''' <summary>
        ''' One logger is shared by all instances of this DAL.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                ' The session connection is cast to OracleConnection, so a session holding any
                ' other connection type makes CType throw InvalidCastException on first use.
                Return CType(MyBase.Session.Connection, OracleConnection)
            End Get
        End Property

#Region "Delete"

        ''' <summary>
        ''' Supprime une note existante dans Oracle de GED.
        ''' </summary>
        ''' <param name="id">Identifiant unique de la note à supprimer.</param>
        ''' <returns>True en cas de réussite, sinon False.</returns>
        ''' <remarks></remarks>
        Public Function Delete(ByVal id As Long) As Boolean Implements ICouncilSessionItemNoteDAL.Delete
            ' Set to True only after the delete runs. Because every failure is rethrown, any value
            ' that is returned is True, even when no row had the given id.
            Dim execResult As Boolean
            Dim bMustCommit As Boolean
            Dim oraCommand As OracleCommand = Nothing
            ' If no transaction is open, this method owns one for the single statement. If a
            ' transaction is already open, the statement joins it and the caller decides whether
            ' to commit.
            If (MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                bMustCommit = True
                MyBase.Session.BeginTransaction()
            End If

            Try
                oraCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                ' Enlists the command in the session's current transaction, so the delete commits
                ' or rolls back together with the other work in that transaction.
                MyBase.Session.BindToTransaction(oraCommand)
                OracleCommon.AddParamToCommand(oraCommand, "Id", OracleDbType.Int64, id)
                oraCommand.ExecuteNonQuery()
                If bMustCommit Then
                    MyBase.Session.CommitTransaction()
                End If
                execResult = True
            Catch ex As Exception
                ' Rolls back only a transaction this method began. A transaction opened by the
                ' caller is left open so the caller can handle it.
                If bMustCommit Then
                    MyBase.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                ' oraCommand is still Nothing if creating the command threw, so this check keeps
                ' Finally from raising a second exception.
                If oraCommand IsNot Nothing Then
                    oraCommand.Dispose()
                End If
            End Try

            Return execResult
        End Function

#End Region

#Region "Get"

#Region "Get"
        ''' <summary>
        ''' Retourne une note à partir de son identifiant unique.
        ''' </summary>
        ''' <param name="id">Identifiant unique de l'élément à retourner.</param>
        ''' <returns>La note chargée.</returns>
        ''' <remarks></remarks>
        Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_ItemNote).Get
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Retourne la note d'un point ayant l'idenfiant donné.
        ''' </summary>
        ''' <param name="id">Identifiant unique de la note recherchée.</param>
        ''' <param name="loadAllChild">N'a aucun effet.</param>
        ''' <returns>Une instance du type.</returns>
        ''' <remarks></remarks>
        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_ItemNote).Get
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Retourne les notes d'un point du sceance
        ''' </summary>
        ''' <param name="councilSessionItem">le point du sceance</param>
        ''' <param name="noteType">type de note</param>
        ''' <returns>Une liste de note</returns>
        ''' <remarks></remarks>
        Public Function [Get](ByVal councilSessionItem As CouncilSession_Item, ByVal noteType As NoteTypeEnum) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.Get
            ' The result list is created before the query runs, so an item with no matching notes
            ' yields an empty list rather than Nothing.
            Dim returnCollection As New SortableBindingList(Of CouncilSession_ItemNote)
            Dim oraReader As OracleDataReader = Nothing
            Dim oraCommand As OracleCommand = Nothing
            Dim sSQL As String = SQL_SELECT

            ' PersonalNote selects NOTETYPE 1, and any other enum value selects types 2 and 3. For
            ' example, PersonalNote produces "... WHERE COUNCILITEMID = :councilitemid AND
            ' NOTETYPE = 1". Type 4 rows are never returned here; GetNotesForMember reads those.
            If noteType = NoteTypeEnum.PersonalNote Then
                sSQL += " WHERE COUNCILITEMID = :councilitemid AND NOTETYPE = 1"
            Else
                sSQL += " WHERE COUNCILITEMID = :councilitemid AND NOTETYPE in (2,3)"
            End If

            Try
                oraCommand = OracleCommon.CreateOracleTextCommand(sSQL, DataSourceConnection)
                MyBase.Session.BindToTransaction(oraCommand)
                ' The item's Id is the only filter value. A Nothing item fails here with
                ' NullReferenceException, which the Catch below wraps in a DALException.
                OracleCommon.AddParamToCommand(oraCommand, "councilitemid", OracleDbType.Int64, councilSessionItem.Id)
                oraReader = oraCommand.ExecuteReader()
                If oraReader.HasRows Then
                    While oraReader.Read
                        ' Every note built here refers to the same councilSessionItem instance the
                        ' caller passed in. The item is not reloaded from the database.
                        returnCollection.Add(CreateCouncilItemNoteFromDataReader(oraReader, councilSessionItem))
                    End While
                End If
            Catch tdbEx As DALException
                ' A DALException raised inside the Try is logged and rethrown as it is, so it is
                ' not wrapped a second time by the general Catch.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", tdbEx)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is closed before its command is disposed. The IsClosed check skips a
                ' reader that is already closed.
                If oraReader IsNot Nothing AndAlso Not oraReader.IsClosed Then
                    oraReader.Close() : oraReader.Dispose()
                End If

                If oraCommand IsNot Nothing Then
                    oraCommand.Dispose()
                End If
            End Try

            Return returnCollection
        End Function

        ''' <summary>
        ''' Returns the type 4 notes whose CREEPAR equals user, limited to the given item IDs. The
        ''' method is Private, so callers reach it only through ICouncilSessionItemNoteDAL.
        ''' </summary>
        Private Function GetNotesForMember(ByVal user As String, ByVal councilSessionItemIDList As List(Of Long)) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetNotesForMember

            Dim returnCollection As New SortableBindingList(Of CouncilSession_ItemNote)
            Dim oraReader As OracleDataReader = Nothing
            Dim oraCommand As OracleCommand = Nothing
            Dim councilSessionItem As CouncilSession_Item = Nothing
            ' The type 4 filter and the :creepar bind are fixed here. The item-ID condition is
            ' appended later, once the ID list has been turned into SQL text.
            Dim sSQL As String = SQL_SELECT & " " &
                "WHERE NOTETYPE = 4 " &
                "AND CREEPAR = :creepar "

            Try
                Dim strListCouncilItemID As StringBuilder = New StringBuilder
                For Each councilSessionItemID As Long In councilSessionItemIDList
                    If (strListCouncilItemID.Length > 0) Then
                        strListCouncilItemID.Append(" OR ")
                    End If
                    strListCouncilItemID.Append("COUNCILITEMID = " & councilSessionItemID.ToString)
                Next
                ' An empty ID list returns the empty collection without querying. Finally still
                ' runs, and it finds both reader and command still Nothing.
                If (strListCouncilItemID.Length = 0) Then
                    Return returnCollection
                End If
                sSQL += " AND (" & strListCouncilItemID.ToString & ")"

                oraCommand = OracleCommon.CreateOracleTextCommand(sSQL, DataSourceConnection)
                MyBase.Session.BindToTransaction(oraCommand)
                ' The user string is compared with the CREEPAR value stored by Save.
                OracleCommon.AddParamToCommand(oraCommand, "creepar", OracleDbType.NVarchar2, user)
                oraReader = oraCommand.ExecuteReader()
                If oraReader.HasRows Then
                    While oraReader.Read
                        ' Rows can belong to several items, so each note gets a new
                        ' CouncilSession_Item that carries only the COUNCILITEMID. All its other
                        ' properties are left unset.
                        councilSessionItem = New CouncilSession_Item()
                        councilSessionItem.Id = oraReader.GetInt64(oraReader.GetOrdinal("COUNCILITEMID"))
                        returnCollection.Add(CreateCouncilItemNoteFromDataReader(oraReader, councilSessionItem))
                    End While
                End If
            Catch tdbEx As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", tdbEx)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetNotesForMember'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNotesForMember") & ex.Message, ex)
            Finally
                If oraReader IsNot Nothing AndAlso Not oraReader.IsClosed Then
                    oraReader.Close() : oraReader.Dispose()
                End If

                If oraCommand IsNot Nothing Then
                    oraCommand.Dispose()
                End If
            End Try

            Return returnCollection
        End Function

#End Region

#Region "GetAll"

        Public Function GetAll(ByVal idConvention As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.Council.ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Retourne toutes les instances valides.
        ''' </summary>
        ''' <param name="typeSearch">Type d’informations que l’on souhaite recevoir.</param>
        ''' <param name="textSearch">Chaîne de recherche.</param>
        ''' <param name="loadAllChild">N'a aucun effet.</param>
        ''' <param name="idConvention">N'a aucun effet.</param>
        ''' <returns>Une collection de notes.</returns>
        ''' <remarks></remarks>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Retourne toutes les instances valides.
        ''' </summary>
        ''' <param name="typeSearch">Type d’informations que l’on souhaite recevoir.</param>
        ''' <param name="textSearch">Chaîne de recherche.</param>
        ''' <param name="idConvention">N'a aucun effet.</param>
        ''' <returns>Une collection de notes.</returns>
        ''' <remarks></remarks>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_ItemNote) Implements ICouncilSessionItemNoteDAL.GetAll
            Throw New NotSupportedException
        End Function
#End Region

#End Region

#Region "Save"

        ''' <summary>
        ''' Enregistre une note, nouvelle ou existante.
        ''' </summary>
        ''' <param name="councilSessionItemNote">Instance à enregistrer dans la source.</param>
        ''' <returns>Note enregistrée.</returns>
        ''' <remarks></remarks>
        Public Function Save(ByVal councilSessionItemNote As CouncilSession_ItemNote) As CouncilSession_ItemNote Implements ICouncilSessionItemNoteDAL.Save
            ' A note whose Id is 0 is inserted, and any other Id updates the row with that ID.
            Dim oracleCmd As OracleCommand = Nothing
            Dim bMustCommit As Boolean

            If (MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                bMustCommit = True
                MyBase.Session.BeginTransaction()
            End If

            Try
                With councilSessionItemNote
                    If (.Id = 0) Then
                        oracleCmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                        MyBase.Session.BindToTransaction(oracleCmd)
                        ' Runs before the four audit properties are bound, so whatever it assigns
                        ' to them is what gets inserted.
                        .ModifyDateCreeUserProperties()

                        OracleCommon.AddParamToCommand(oracleCmd, "Creele", OracleDbType.Date, .CreerLe)
                        OracleCommon.AddParamToCommand(oracleCmd, "CreePar", OracleDbType.NVarchar2, .CreerPar)
                        OracleCommon.AddParamToCommand(oracleCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                        OracleCommon.AddParamToCommand(oracleCmd, "ModifiePar", OracleDbType.NVarchar2, .ModifiePar)

                        ' CouncilSession_Item must be set on the note, because its Id becomes
                        ' COUNCILITEMID.
                        OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="COUNCILITEMID", Type:=OracleDbType.Int64, value:=.CouncilSession_Item.Id)
                        ' An empty or Nothing note is replaced by a single space, on the caller's
                        ' object as well as in the row. CreateCouncilItemNoteFromDataReader trims
                        ' it, so the note reads back as "".
                        If (String.IsNullOrEmpty(.Note)) Then
                            .Note = " "
                        End If
                        OracleCommon.AddParamToCommand(oracleCmd, "NOTES", OracleDbType.NVarchar2, .Note)
                        OracleCommon.AddParamToCommand(oracleCmd, "NOTETYPE", OracleDbType.Int32, CType(.NoteType, Integer))
                        ' An ApplyTo of 0 is stored as NULL. When reading, NULL leaves ApplyTo
                        ' unassigned.
                        If .ApplyTo = 0 Then
                            OracleCommon.AddParamToCommand(oracleCmd, "APPLYTO", OracleDbType.Int32, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(oracleCmd, "APPLYTO", OracleDbType.Int32, .ApplyTo)
                        End If

                        ' An empty or Nothing Note2 is written as NULL instead of an empty string.
                        If String.IsNullOrEmpty(.Note2) Then
                            OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="notes_2", Type:=OracleDbType.NVarchar2, value:=DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="notes_2", Type:=OracleDbType.NVarchar2, value:=.Note2)
                        End If

                        ' Output parameter matching ":Id" in the PL/SQL block; it receives the ID
                        ' that the RETURNING clause produces.
                        Dim paramID As New OracleParameter(":Id", OracleDbType.Int64)
                        paramID.Direction = ParameterDirection.Output
                        oracleCmd.Parameters.Add(paramID)
                        oracleCmd.ExecuteNonQuery()
                        ' The returned value is converted through its string form. If the database
                        ' returns 42, the note's Id becomes 42, so the next Save of the same
                        ' instance updates that row.
                        .Id = Long.Parse(paramID.Value.ToString)
                    Else
                        oracleCmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                        MyBase.Session.BindToTransaction(oracleCmd)
                        ' The update repeats the insert's handling of the note's parent item and
                        ' of an empty note, so both paths write the same values.
                        OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="COUNCILITEMID", Type:=OracleDbType.Int64, value:=.CouncilSession_Item.Id)
                        If (String.IsNullOrEmpty(.Note)) Then
                            .Note = " "
                        End If
                        OracleCommon.AddParamToCommand(oracleCmd, "NOTES", OracleDbType.NVarchar2, .Note)

                        OracleCommon.AddParamToCommand(oracleCmd, "id", OracleDbType.Int64, .Id)
                        ' Refreshes only the modification audit fields before they are bound.
                        ' Creation fields are neither changed nor sent.
                        .ModifyDateModifUserProperties()
                        OracleCommon.AddParamToCommand(oracleCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                        OracleCommon.AddParamToCommand(oracleCmd, "ModifiePar", OracleDbType.NVarchar2, .ModifiePar)
                        OracleCommon.AddParamToCommand(oracleCmd, "NOTETYPE", OracleDbType.Int32, CType(.NoteType, Integer))
                        If .ApplyTo = 0 Then
                            OracleCommon.AddParamToCommand(oracleCmd, "APPLYTO", OracleDbType.Int32, DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(oracleCmd, "APPLYTO", OracleDbType.Int32, .ApplyTo)
                        End If

                        If String.IsNullOrEmpty(.Note2) Then
                            OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="notes_2", Type:=OracleDbType.NVarchar2, value:=DBNull.Value)
                        Else
                            OracleCommon.AddParamToCommand(objCommand:=oracleCmd, name:="notes_2", Type:=OracleDbType.NVarchar2, value:=.Note2)
                        End If

                        oracleCmd.ExecuteNonQuery()
                    End If
                End With

                If bMustCommit Then
                    MyBase.Session.CommitTransaction()
                End If
                ' Returns the same instance that was passed in, now holding any new Id, audit
                ' values and the space placeholder.
                Return councilSessionItemNote
            Catch ex As Exception
                If bMustCommit Then
                    MyBase.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If oracleCmd IsNot Nothing Then
                    oracleCmd.Dispose()
                End If
            End Try
        End Function

#End Region


        ''' <summary>
        ''' Returns True when the council has at least one type 4 note, either on one of its items
        ''' (through CSP_COUNCILITEM) or on the council itself in CSP_COUNCILNOTES. ROWNUM = 1
        ''' limits each branch to one row, so the reader holds at most two rows and only HasRows is
        ''' checked.
        ''' </summary>
        Private Function HasMembersNotes(councilID As Long) As Boolean Implements ICouncilSessionItemNoteDAL.HasMembersNotes
            Dim blRetour As Boolean
            Dim oraReader As OracleDataReader = Nothing
            Dim oraCommand As OracleCommand = Nothing
            Dim sSQL As String = "SELECT NOTES.ID FROM CSP_COUNCILITEM ITEM INNER JOIN CSP_COUNCILITEMNOTES NOTES ON ITEM.ID = NOTES.COUNCILITEMID " &
                "where NOTES.NOTETYPE = 4 AND ITEM.CSP_COUNCILID = :councilID and ROWNUM = 1 UNION ALL " &
                "SELECT ID FROM CSP_COUNCILNOTES where NOTETYPE = 4 AND COUNCILID = :councilID and ROWNUM = 1"

            ' This method opens no transaction, so a failure only logs and wraps the exception;
            ' there is nothing to roll back.
            Try
                oraCommand = OracleCommon.CreateOracleTextCommand(sSQL, DataSourceConnection)
                MyBase.Session.BindToTransaction(oraCommand)
                OracleCommon.AddParamToCommand(oraCommand, "councilID", OracleDbType.Int64, councilID)
                oraReader = oraCommand.ExecuteReader()
                If oraReader.HasRows Then
                    blRetour = True
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'HasMembersNotes'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "HasMembersNotes") & ex.Message, ex)
            Finally
                If oraReader IsNot Nothing AndAlso Not oraReader.IsClosed Then
                    oraReader.Close() : oraReader.Dispose()
                End If

                If oraCommand IsNot Nothing Then
                    oraCommand.Dispose()
                End If
            End Try

            Return blRetour
        End Function

        ''' <summary>
        ''' Crée une nouvelle instance de note à partir du lecteur de données.
        ''' </summary>
        ''' <param name="objReader">Lecteur de données Oracle.</param>
        ''' <returns>Une nouvelle instance créée à partir du lecteur de données.</returns>
        ''' <remarks></remarks>
        Private Function CreateCouncilItemNoteFromDataReader(ByRef objReader As OracleDataReader, ByVal councilSessionItem As CouncilSession_Item) As GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote
            ' Reads columns by name, so it works with any query that returns the SQL_SELECT
            ' columns, whatever their order. The caller supplies the owning item because the row
            ' holds only its ID.
            Dim councilSessionItemNote As New GALMEZA.Weldarex.AlroTo.GED.Council.CouncilSession_ItemNote()
            With objReader
                councilSessionItemNote.Id = .GetInt64(.GetOrdinal("Id"))
                councilSessionItemNote.CouncilSession_Item = councilSessionItem
                If Not .IsDBNull(.GetOrdinal("NOTES")) Then
                    councilSessionItemNote.Note = .GetString(.GetOrdinal("NOTES"))
                End If
                ' Trims surrounding spaces, which turns the single-space placeholder that Save
                ' writes for an empty note back into an empty string.
                councilSessionItemNote.Note = councilSessionItemNote.Note.Trim()
                If Not .IsDBNull(.GetOrdinal("Creele")) Then councilSessionItemNote.CreerLe = .GetDateTime(.GetOrdinal("Creele"))
                If Not .IsDBNull(.GetOrdinal("CreePar")) Then councilSessionItemNote.CreerPar = EncodeString(.GetString(.GetOrdinal("CreePar")))
                If Not .IsDBNull(.GetOrdinal("Modifiele")) Then councilSessionItemNote.ModifieLe = .GetDateTime(.GetOrdinal("Modifiele"))
                If Not .IsDBNull(.GetOrdinal("ModifiePar")) Then councilSessionItemNote.ModifiePar = EncodeString(.GetString(.GetOrdinal("ModifiePar")))
                ' The stored integer is cast straight to NoteTypeEnum. Each nullable column is
                ' checked with IsDBNull first, so NULL leaves the property as the constructor set
                ' it.
                If Not .IsDBNull(.GetOrdinal("NoteType")) Then councilSessionItemNote.NoteType = CType(.GetInt32(.GetOrdinal("NoteType")), NoteTypeEnum)
                If Not .IsDBNull(.GetOrdinal("ApplyTo")) Then councilSessionItemNote.ApplyTo = .GetInt32(.GetOrdinal("ApplyTo"))
                If Not .IsDBNull(.GetOrdinal("NOTES_2")) Then councilSessionItemNote.Note2 = .GetString(.GetOrdinal("NOTES_2"))

            End With
            Return councilSessionItemNote
        End Function

        ''' <summary>
        ''' Deletes rows from CSP_COUNCILITEMNOTES, the notes, of the items that belong to the council.
        ''' The items themselves are kept.
        ''' </summary>
        Public Sub DeleteAllNotesOfCouncil(councilID As Long) Implements ICouncilSessionItemNoteDAL.DeleteAllNotesOfCouncil
            ' The inner IN limits the items to those that have notes. Items without notes would
            ' match no rows anyway, so the set of deleted rows is the same as selecting on
            ' CSP_COUNCILID alone.
            Dim oraCommand As OracleCommand = Nothing
            Dim sSQL As String = "DELETE FROM CSP_COUNCILITEMNOTES WHERE COUNCILITEMID IN (" &
                "SELECT ITEM.ID FROM CSP_COUNCILITEM ITEM WHERE ITEM.CSP_COUNCILID =:councilID AND ITEM.ID IN " &
                "(SELECT NOTES.COUNCILITEMID FROM CSP_COUNCILITEMNOTES NOTES))"

            Dim bMustCommit As Boolean
            ' Same transaction ownership as Delete: commit or roll back happen here only when this
            ' call opened the transaction. Otherwise the deletion stays pending in the caller's
            ' transaction.
            If (MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
                bMustCommit = True
                MyBase.Session.BeginTransaction()
            End If

            Try
                oraCommand = OracleCommon.CreateOracleTextCommand(sSQL, DataSourceConnection)
                MyBase.Session.BindToTransaction(oraCommand)
                OracleCommon.AddParamToCommand(oraCommand, "councilID", OracleDbType.Int64, councilID)
                ' The number of deleted rows is not used, so a council with no item notes
                ' completes without error.
                oraCommand.ExecuteNonQuery()
                If bMustCommit Then
                    MyBase.Session.CommitTransaction()
                End If
            Catch ex As Exception
                If bMustCommit Then
                    MyBase.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllNotesOfCouncil'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllNotesOfCouncil") & ex.Message, ex)
            Finally
                If oraCommand IsNot Nothing Then
                    oraCommand.Dispose()
                End If
            End Try
        End Sub

    End Class
End Namespace
