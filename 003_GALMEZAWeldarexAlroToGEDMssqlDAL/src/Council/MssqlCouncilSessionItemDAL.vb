' Reads and writes council session items in the CSP_COUNCILITEM table over the session's SQL
' Server connection, turning each row into a CouncilSession_Item and back. Reads go through
' CreateCouncilItemFromDataReader, which fills the item from the row and then pulls its notes,
' comments and, on request, its votes through note and vote DALs. Those DALs are created lazily
' from the Factory on the same Session. Delete, Save and SaveInfosVote start a transaction only
' when none is active, and they commit or roll back only the one they started. Save writes the
' item row first and then brings its notes and comments in line, so they share that transaction.
#Region " Imports "

Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun

#End Region

Namespace Council

    ''' -----------------------------------------------------------------------------
    ''' Project	 : GALMEZA.Weldarex.AlroTo.GED.Mssql
    ''' Class	 : MssqlCouncilSessionItemDAL
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Data Access Layer for Weldarex Entity CouncilSessionItem against a MsSql datasource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class MssqlCouncilSessionItemDAL
        Inherits BaseDAL
        Implements ICouncilSessionItemDAL

#Region " Constante "

        ''' <summary>
        ''' Format text for every wrapped error: {0} takes the failing command's name and the inner
        ''' exception's message is appended after it, e.g. String.Format(ERRORMESSAGE, "Delete")
        ''' &amp; ex.Message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        ''' <summary>
        ''' Commande Sql permettant de supprimer un enregistrement.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEM WHERE Id = @Id"

        ''' <summary>
        ''' Commande Sql permettant d'insérer un enregistrement.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const SQL_INSERT As String = "INSERT INTO CSP_COUNCILITEM (CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, STARTTIME, MINUTESDURATION, ITEMTEXT_2) " & _
                                             "VALUES (@csp_councilid, @proposedbyid, @supportedbyid, @resolutionnumber, @ismastersection, @objectid, @numberline, @itemtext, @fromclassificationplan, @isnonerow, @idparent, @ordernumber, @starttime, @minutesduration, @itemtext_2) " & _
                                             "SET  @Id = SCOPE_IDENTITY()"

        ''' <summary>
        ''' Commande Sql permettant de mettre à jour un enregistrement.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEM SET CSP_COUNCILID=@csp_councilid, PROPOSEDBYID=@proposedbyId, SUPPORTEDBYID=@supportedbyId, RESOLUTIONNUMBER=@resolutionnumber, ISMASTERSECTION=@ismastersection, " & _
                                                      "OBJECTID=@objectid, NUMBERLINE=@numberline, ITEMTEXT=@itemtext, FROMCLASSIFICATIONPLAN=@fromclassificationplan, " & _
                                                      "ISNONEROW=@isnonerow, IDPARENT=@idparent, ORDERNUMBER=@ordernumber, STARTTIME=@starttime, MINUTESDURATION=@minutesduration, ITEMTEXT_2=@itemtext_2 WHERE Id = @id "

        ''' <summary>
        ''' Writes only the vote columns plus RESOLUTIONNUMBER and HIDENUMRESO. SQL_UPDATE never
        ''' touches RESULTVOTE, the three counts, HIDENUMRESO or RESULTVOTE_2, so vote data changes
        ''' only through SaveInfosVote, while RESOLUTIONNUMBER is written by both updates.
        ''' </summary>
        Private Const SQL_UPDATE_INFO_VOTE As String = "UPDATE CSP_COUNCILITEM SET RESULTVOTE=@resultvote, COUNTFOR=@countfor, COUNTAGAINST=@countagainst, COUNTABSTENTION=@countabstention, HIDENUMRESO=@hidenumreso, RESOLUTIONNUMBER=@resolutionnumber, RESULTVOTE_2=@resultvote_2 " & _
                                                                " WHERE Id = @id"

        ''' <summary>
        ''' Commande Sql de selection d'enregistrements
        ''' </summary>
        ''' <remarks></remarks>
        Private Const SQL_SELECT As String = "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 FROM CSP_COUNCILITEM "

#End Region

#Region " Attributs "

        ''' <summary>
        ''' Shared by every instance; each catch block logs here before rethrowing or wrapping.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Cached note DAL, filled on first use by the CouncilSessionItemNoteDAL property; access
        ''' it only through that property.
        ''' </summary>
        Private m_MssqlCouncilSessionItemNoteDAL As ICouncilSessionItemNoteDAL
        ''' <summary>
        ''' Cached vote DAL, filled on first use by the CouncilSessionItemVoteDAL property, which is
        ''' read only when an item is loaded with its votes.
        ''' </summary>
        Private m_MssqlCouncilSessionItemVoteDAL As ICouncilSessionItemVoteDAL

#End Region

#Region " Constructeurs "

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Nothing. Implicit call to MyBase.New before anything else is ok
        End Sub

#End Region

#Region " Propriétés "

        ''' -------------------------------------------------------------------------
        ''' <summary>
        ''' 	Represents a MsSql Connection.
        ''' </summary>
        ''' <remarks>
        '''   Shortcut to the DataSource connection so we have the benefit of
        '''   strongly-typed reference.
        ''' </remarks>
        ''' -------------------------------------------------------------------------
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' Every command in this class is built on this connection; CType raises
                ' InvalidCastException if the session holds any connection other than a
                ' SqlConnection.
                Return CType(Session.Connection, SqlConnection)
            End Get
        End Property


        ''' <summary>
        ''' Creates the note DAL on first access, passing this DAL's own Session so note reads and
        ''' writes use the same session as the item they belong to, then reuses it for the rest of
        ''' this instance's life.
        ''' </summary>
        Private ReadOnly Property CouncilSessionItemNoteDAL() As ICouncilSessionItemNoteDAL
            Get
                If m_MssqlCouncilSessionItemNoteDAL Is Nothing Then
                    m_MssqlCouncilSessionItemNoteDAL = CType(Factory.GetDAL(Session, "councilsessionitemnote"), ICouncilSessionItemNoteDAL)
                End If
                Return m_MssqlCouncilSessionItemNoteDAL
            End Get
        End Property

        ''' <summary>
        ''' Same lazy pattern as the note DAL, under the "councilsessionitemvote" key.
        ''' </summary>
        Private ReadOnly Property CouncilSessionItemVoteDAL() As ICouncilSessionItemVoteDAL
            Get
                If m_MssqlCouncilSessionItemVoteDAL Is Nothing Then
                    m_MssqlCouncilSessionItemVoteDAL = CType(Factory.GetDAL(Session, "councilsessionitemvote"), ICouncilSessionItemVoteDAL)
                End If
                Return m_MssqlCouncilSessionItemVoteDAL
            End Get
        End Property

#End Region

#Region " Méthodes Publiques "

        ''' <summary>
        ''' Supprime l'attribution à partir d'un numéro de classement.
        ''' </summary>
        ''' <param name="idCouncilItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Delete(ByVal idCouncilItem As Long) As Boolean Implements IBaseDal(Of CouncilSession_Item).Delete
            ' True only when this call began the transaction; a caller's outer transaction is left
            ' for that caller to commit or roll back.
            Dim TransactionOpened As Boolean = False
            Dim cmd As SqlCommand = Nothing

            ' Joining an already open transaction lets a caller group this delete with other work
            ' into one unit.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                TransactionOpened = True

                Session.BeginTransaction()
            End If

            Try
                cmd = CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                ' Called before the command runs, so that when a transaction is open the delete
                ' runs within it.
                Session.BindToTransaction(cmd)

                ' Deletes by primary key only; note and vote rows linked to the item are not
                ' removed here.
                AddParamToCommand(cmd, "Id", SqlDbType.BigInt, idCouncilItem)
                cmd.ExecuteNonQuery()

                If TransactionOpened Then Session.CommitTransaction()
                ' True is returned once the statement runs, whatever the row count, so deleting an
                ' Id that no longer exists still gives True.
                Return True
            Catch ex As Exception
                ' Rolls back only a transaction this call opened, then logs and rethrows as a
                ' DALException that keeps the original as its inner exception.
                If TransactionOpened Then Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                ' Runs on success and failure alike, so the command is always disposed.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' This overload carries no CouncilSession for the item to point to, so it is refused; use
        ''' the three-argument Get instead.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As CouncilSession_Item Implements IBaseDal(Of CouncilSession_Item).Get
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Refused for the same reason as the overload above.
        ''' </summary>
        Public Function [Get](ByVal id As Long, ByVal loadItems As Boolean) As CouncilSession_Item Implements IBaseDal(Of CouncilSession_Item).Get
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Loads one item by primary key. A missing row raises RecordInexistantException, unlike
        ''' GetByObjectId, which returns Nothing.
        ''' </summary>
        Public Function [Get](ByVal councilSession As CouncilSession, ByVal id As Long, ByVal loadListCouncilItemVote As Boolean) As CouncilSession_Item Implements ICouncilSessionItemDAL.Get
            Dim myCouncilSession_Item As New CouncilSession_Item
            ' The column list must contain every column CreateCouncilItemFromDataReader reads by
            ' name; a missing one makes GetOrdinal throw IndexOutOfRangeException.
            Dim Sql_Select As String = "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
                                        "FROM CSP_COUNCILITEM " & _
                                        " WHERE CSP_CouncilItem.Id = @id"

            Dim reader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = CreateMssqlTextCommand(Sql_Select, DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

                reader = cmd.ExecuteReader()

                ' Id is the key, so at most one row comes back and only that row is mapped.
                If reader.Read() Then
                    myCouncilSession_Item = CreateCouncilItemFromDataReader(reader, councilSession, loadListCouncilItemVote)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to CouncilSessionItem ID #" & id)
                End If
            Catch ex As RecordInexistantException
                ' Rethrown untouched, without logging or wrapping, so callers can catch the
                ' missing-record case by its own type.
                Throw
            Catch ex As DALException
                ' A DALException raised during the read is logged and rethrown as is, so it is not
                ' wrapped a second time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") + ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed, and the check skips a
                ' reader that was never opened or is already closed.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return myCouncilSession_Item
        End Function

        ''' <summary>
        ''' Retourne l'objet contenu dans une SP à partir d'un identifiant de l'objet du AlroTo.
        ''' </summary>
        ''' <param name="councilSession"></param>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetByObjectId(ByVal councilSession As CouncilSession, ByVal id As Long, ByVal loadListCouncilItemVote As Boolean) As CouncilSession_Item Implements ICouncilSessionItemDAL.GetByObjectId
            ' Stays Nothing when no item points to the object, so callers must test for Nothing
            ' rather than catch an exception.
            Dim ReturnValue As CouncilSession_Item = Nothing

            ' Sorting by id descending makes the newest item win when several reference the same
            ' object: with items 12 and 40 both on object 7, only item 40 is read and returned.
            Dim Sql_Select As String = "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
                             "FROM CSP_COUNCILITEM " & _
                             " WHERE CSP_CouncilItem.objectid = @objectid " & _
                             "order by CSP_CouncilItem.id desc"

            Dim reader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = CreateMssqlTextCommand(Sql_Select, DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, id)

                reader = cmd.ExecuteReader()
                ' Only the first row is read; older items for the same object are ignored.
                If reader.Read() Then
                    ReturnValue = CreateCouncilItemFromDataReader(reader, councilSession, loadListCouncilItemVote)
                End If

            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjectId'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjectId'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetByObjectId") + ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

        ''' <summary>
        ''' The four IBaseDal GetAll overloads are refused; items are listed only per council
        ''' session through the overload that takes a CouncilSession.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements IBaseDal(Of CouncilSession_Item).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_Item) Implements IBaseDal(Of CouncilSession_Item).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements IBaseDal(Of CouncilSession_Item).GetAll
            Throw New NotSupportedException
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements IBaseDal(Of CouncilSession_Item).GetAll
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Retourne la liste des sessions à partir d'une SP donnée.
        ''' </summary>
        ''' <param name="councilSession"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAll(ByVal councilSession As CouncilSession) As SortableBindingList(Of CouncilSession_Item) Implements ICouncilSessionItemDAL.GetAll
            ' An empty list, never Nothing, is returned when the session has no items.
            Dim ReturnValue As New SortableBindingList(Of CouncilSession_Item)
            Dim reader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            Dim sqlrequest As New System.Text.StringBuilder
            ' Rows come back ordered by ORDERNUMBER, so the list follows the agenda order stored
            ' on each item.
            sqlrequest.Append("select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
                              "FROM CSP_COUNCILITEM " & _
                              " where CSP_COUNCILITEM.CSP_COUNCILID = @csp_councilid " & _
                              " ORDER BY CSP_COUNCILITEM.ORDERNUMBER")

            Try
                cmd = CreateMssqlTextCommand(sqlrequest.ToString(), DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' A Nothing councilSession fails here with a NullReferenceException, which the
                ' catch below wraps in a DALException.
                AddParamToCommand(cmd, "csp_councilid", SqlDbType.BigInt, councilSession.Id)
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        ' Every item is loaded with its votes, and each one also triggers its own
                        ' note, comment and vote queries, so the database work grows with the
                        ' number of items.
                        ReturnValue.Add(CreateCouncilItemFromDataReader(reader, councilSession, True))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Enregistre une classe en base.
        ''' </summary>
        ''' <param name="CouncilSessionItem"></param>
        ''' <remarks></remarks>
        Public Function Save(ByVal CouncilSessionItem As CouncilSession_Item) As CouncilSession_Item Implements IBaseDal(Of CouncilSession_Item).Save
            ' Same transaction rule as Delete: the item row and all note and comment changes
            ' commit or roll back together only when this call opened the transaction.
            Dim TransactionOpened As Boolean = False
            Dim cmd As SqlCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                TransactionOpened = True

                Session.BeginTransaction()
            End If

            Try
                With CouncilSessionItem
                    ' An Id of 0 marks a new item and leads to an INSERT; any other Id updates the
                    ' existing row.
                    If CouncilSessionItem.Id = 0 Then
                        cmd = CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        ' CouncilSession must be set on the item; its Id fills CSP_COUNCILID, and
                        ' a Nothing session fails here and is wrapped as a DALException.
                        AddParamToCommand(cmd, "csp_councilid", SqlDbType.BigInt, .CouncilSession.Id)
                        ' Zero foreign keys are stored as NULL, and the reader leaves NULL as 0,
                        ' so 0 round-trips as "none".
                        AddParamToCommand(cmd, "proposedbyId", SqlDbType.BigInt, IIf(.ProposedById = 0, DBNull.Value, .ProposedById))
                        AddParamToCommand(cmd, "supportedbyID", SqlDbType.BigInt, IIf(.SupportedById = 0, DBNull.Value, .SupportedById))
                        AddParamToCommand(cmd, "resolutionnumber", SqlDbType.VarChar, IIf(String.IsNullOrEmpty(.ResolutionNumber), DBNull.Value, .ResolutionNumber))
                        AddParamToCommand(cmd, "ismastersection", SqlDbType.Bit, .IsMasterSection)
                        ' A zero ObjectId becomes NULL, matching the reader, which loads an object
                        ' form only when ObjectId is above 0.
                        If .ObjectId = 0 Then
                            AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, .ObjectId)
                        End If

                        ' Empty and Nothing strings are both stored as NULL, so an empty
                        ' NumberLine comes back as Nothing rather than "".
                        If String.IsNullOrEmpty(.NumberLine) Then
                            AddParamToCommand(cmd, "numberline", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "numberline", SqlDbType.VarChar, .NumberLine)
                        End If

                        If String.IsNullOrEmpty(.ItemText) Then
                            AddParamToCommand(cmd, "itemtext", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext", SqlDbType.VarChar, .ItemText)
                        End If

                        AddParamToCommand(cmd, "fromclassificationplan", SqlDbType.Bit, .FromClassificationPlan)
                        AddParamToCommand(cmd, "isnonerow", SqlDbType.Bit, .IsNoneRow)

                        If .IDParent = 0 Then
                            AddParamToCommand(cmd, "idparent", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "idparent", SqlDbType.BigInt, .IDParent)
                        End If
                        AddParamToCommand(cmd, "ordernumber", SqlDbType.Int, .OrderNumber)

                        ' Only the time of day is stored, as text: a StartTime of 2:30 PM on any
                        ' date is saved as "14:30:00" and the date part is lost.
                        If .StartTime.HasValue Then
                            AddParamToCommand(cmd, "starttime", SqlDbType.VarChar, .StartTime.Value.TimeOfDay.ToString())
                        Else
                            AddParamToCommand(cmd, "starttime", SqlDbType.VarChar, DBNull.Value)
                        End If

                        ' Zero or negative durations are stored as NULL; the reader then leaves
                        ' MinutesDuration at its default.
                        If .MinutesDuration > 0 Then
                            AddParamToCommand(cmd, "minutesduration", SqlDbType.BigInt, .MinutesDuration)
                        Else
                            AddParamToCommand(cmd, "minutesduration", SqlDbType.BigInt, DBNull.Value)
                        End If

                        If String.IsNullOrEmpty(.ItemText2) Then
                            AddParamToCommand(cmd, "itemtext_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext_2", SqlDbType.VarChar, .ItemText2)
                        End If

                        ' Added by hand rather than through AddParamToCommand because it must be
                        ' an Output parameter; SQL_INSERT fills it with SCOPE_IDENTITY().
                        Dim param As New SqlParameter("@Id", SqlDbType.BigInt)
                        param.Direction = ParameterDirection.Output
                        cmd.Parameters.Add(param)

                        cmd.ExecuteNonQuery()

                        ' The new identity is written back onto the caller's object, so the
                        ' returned item and the instance passed in both carry the database Id.
                        .Id = CLng(param.Value)
                    Else 'Modification, l'ID a une valeur > 0
                        ' This UPDATE leaves the vote columns alone, so saving an item never
                        ' overwrites a vote recorded through SaveInfosVote.
                        cmd = CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        AddParamToCommand(cmd, "csp_councilid", SqlDbType.BigInt, .CouncilSession.Id)
                        AddParamToCommand(cmd, "proposedbyId", SqlDbType.BigInt, IIf(.ProposedById = 0, DBNull.Value, .ProposedById))
                        AddParamToCommand(cmd, "supportedbyID", SqlDbType.BigInt, IIf(.SupportedById = 0, DBNull.Value, .SupportedById))
                        AddParamToCommand(cmd, "resolutionnumber", SqlDbType.VarChar, IIf(String.IsNullOrEmpty(.ResolutionNumber), DBNull.Value, .ResolutionNumber))
                        AddParamToCommand(cmd, "ismastersection", SqlDbType.Bit, .IsMasterSection)
                        If .ObjectId = 0 Then
                            AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, .ObjectId)
                        End If

                        If String.IsNullOrEmpty(.NumberLine) Then
                            AddParamToCommand(cmd, "numberline", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "numberline", SqlDbType.VarChar, .NumberLine)
                        End If

                        If String.IsNullOrEmpty(.ItemText) Then
                            AddParamToCommand(cmd, "itemtext", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext", SqlDbType.VarChar, .ItemText)
                        End If

                        AddParamToCommand(cmd, "fromclassificationplan", SqlDbType.Bit, .FromClassificationPlan)
                        AddParamToCommand(cmd, "isnonerow", SqlDbType.Bit, .IsNoneRow)

                        If .IDParent = 0 Then
                            AddParamToCommand(cmd, "idparent", SqlDbType.BigInt, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "idparent", SqlDbType.BigInt, .IDParent)
                        End If

                        AddParamToCommand(cmd, "ordernumber", SqlDbType.Int, .OrderNumber)

                        If .StartTime.HasValue Then
                            AddParamToCommand(cmd, "starttime", SqlDbType.VarChar, .StartTime.Value.TimeOfDay.ToString())
                        Else
                            AddParamToCommand(cmd, "starttime", SqlDbType.VarChar, DBNull.Value)
                        End If

                        If .MinutesDuration > 0 Then
                            AddParamToCommand(cmd, "minutesduration", SqlDbType.BigInt, .MinutesDuration)
                        Else
                            AddParamToCommand(cmd, "minutesduration", SqlDbType.BigInt, DBNull.Value)
                        End If

                        If String.IsNullOrEmpty(.ItemText2) Then
                            AddParamToCommand(cmd, "itemtext_2", SqlDbType.VarChar, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext_2", SqlDbType.VarChar, .ItemText2)
                        End If

                        ' If no row has this Id, nothing is updated and no error is raised.
                        AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
                        cmd.ExecuteNonQuery()
                    End If
                    ' A Nothing LstNotes leaves stored personal notes untouched, while an empty
                    ' list simply has nothing to process. By this point the item's Id is set,
                    ' including one just created by the insert.
                    If CouncilSessionItem.LstNotes IsNot Nothing Then
                        ' The stored personal notes are loaded once and used below to find which
                        ' incoming notes already exist.
                        Dim LstFromDB As SortableBindingList(Of CouncilSession_ItemNote) = Me.CouncilSessionItemNoteDAL.Get(CouncilSessionItem, NoteTypeEnum.PersonalNote)
                        For Each cp As CouncilSession_ItemNote In CouncilSessionItem.LstNotes
                            ' A note flagged Duplicate is deleted by its Id and is not saved.
                            If cp.Duplicate Then
                                CouncilSessionItemNoteDAL.Delete(cp.Id)
                            Else
                                Dim exist As Boolean = False
                                ' A note with text in Note or Note2 is matched against the stored
                                ' notes; a blank note skips the search, so exist stays False and
                                ' the blank-note branch below handles it.
                                If Not String.IsNullOrEmpty(cp.Note) OrElse Not String.IsNullOrEmpty(cp.Note2) Then
                                    For Each cpFromDB As CouncilSession_ItemNote In LstFromDB
                                        ' Only the stored note with the same Id takes this note's
                                        ' text. A note that matches no stored row is saved below
                                        ' as a new row.
                                        If cpFromDB.Id = cp.Id Then
                                            exist = True
                                            cpFromDB.Note = cp.Note
                                            cpFromDB.Note2 = cp.Note2
                                            ' The stored copy, not the incoming object, is updated
                                            ' and saved, so only its two text fields change.
                                            CouncilSessionItemNoteDAL.Save(cpFromDB)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Worked cases: Id 0 with text "abc" is linked to this item and
                                ' saved; Id 15 with both texts blank is deleted; Id 0 with both
                                ' texts blank is skipped.
                                If Not exist Then
                                    If Not String.IsNullOrEmpty(cp.Note) OrElse Not String.IsNullOrEmpty(cp.Note2) Then
                                        ' The note is tied to this item before saving so the note
                                        ' DAL gets the item, whose Id is known by now.
                                        cp.CouncilSession_Item = CouncilSessionItem
                                        Me.CouncilSessionItemNoteDAL.Save(cp)
                                    Else
                                        If cp.Id <> 0 Then
                                            CouncilSessionItemNoteDAL.Delete(cp.Id)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Comments follow the same rule without the stored-note lookup or the
                    ' Duplicate check: those with text are saved, and blank ones with a non-zero
                    ' Id are deleted.
                    If CouncilSessionItem.LstComments IsNot Nothing Then
                        For Each cp As CouncilSession_ItemNote In CouncilSessionItem.LstComments
                            If Not String.IsNullOrEmpty(cp.Note) OrElse Not String.IsNullOrEmpty(cp.Note2) Then
                                cp.CouncilSession_Item = CouncilSessionItem
                                Me.CouncilSessionItemNoteDAL.Save(cp)
                            Else
                                If cp.Id <> 0 Then
                                    CouncilSessionItemNoteDAL.Delete(cp.Id)
                                End If
                            End If
                        Next
                    End If
                End With

                ' Committed only after notes and comments, so a failure in any of them also undoes
                ' the item's insert or update when this call owns the transaction.
                If TransactionOpened Then Session.CommitTransaction()
            Catch ex As Exception
                If TransactionOpened Then Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            ' The same instance that was passed in is returned.
            Return CouncilSessionItem
        End Function


        ''' <summary>
        ''' Updates only the vote results, counts, resolution number and hide flag of an existing
        ''' item. It never inserts, so the item must already have its database Id, and notes and
        ''' comments are not touched.
        ''' </summary>
        Public Function SaveInfosVote(ByVal CouncilSessionItem As CouncilSession_Item) As CouncilSession_Item Implements ICouncilSessionItemDAL.SaveInfosVote
            Dim TransactionOpened As Boolean = False
            Dim cmd As SqlCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                TransactionOpened = True

                Session.BeginTransaction()
            End If

            Try
                With CouncilSessionItem

                    ' A command is built on every call, and the Finally block below disposes it.
                    cmd = CreateMssqlTextCommand(SQL_UPDATE_INFO_VOTE, DataSourceConnection)

                    Session.BindToTransaction(cmd)
                    ' Empty vote text is stored as NULL and reads back as Nothing.
                    If String.IsNullOrEmpty(.ResultVote) Then
                        AddParamToCommand(cmd, "resultvote", SqlDbType.VarChar, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "resultvote", SqlDbType.VarChar, .ResultVote)
                    End If

                    ' Counts are written as they are, zero included, unlike the id fields, where 0
                    ' becomes NULL.
                    AddParamToCommand(cmd, "countfor", SqlDbType.Int, .CountFor)
                    AddParamToCommand(cmd, "countagainst", SqlDbType.Int, .CountAgainst)
                    AddParamToCommand(cmd, "countabstention", SqlDbType.Int, .CountAbstention)
                    ' The Boolean is stored as a character string through GetCharFromBoolean, and
                    ' the reader converts it back with SetBooleanFromChar, so the two must stay
                    ' paired.
                    AddParamToCommand(cmd, "hidenumreso", SqlDbType.VarChar, GetCharFromBoolean(.HideNumReso))
                    AddParamToCommand(cmd, "resolutionnumber", SqlDbType.VarChar, IIf(String.IsNullOrEmpty(.ResolutionNumber), DBNull.Value, .ResolutionNumber))

                    If String.IsNullOrEmpty(.ResultVote2) Then
                        AddParamToCommand(cmd, "resultvote_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "resultvote_2", SqlDbType.VarChar, .ResultVote2)
                    End If

                    AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
                    cmd.ExecuteNonQuery()

                End With

                If TransactionOpened Then Session.CommitTransaction()
            Catch ex As Exception
                If TransactionOpened Then Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction SaveInfosVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveInfosVote") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return CouncilSessionItem
        End Function


        ''' <summary>
        ''' Private, yet still reachable through ICouncilSessionItemDAL, which it implements. TOP 1
        ''' stops the scan at the first matching row, since only existence matters.
        ''' </summary>
        Private Function ExistsInACouncilSessionProcess(ByVal idObject As Long) As Boolean Implements ICouncilSessionItemDAL.ExistsInACouncilSessionProcess
            Dim reader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim Sql_Select As String = "select TOP 1 CSP_COUNCILITEM.OBJECTID FROM CSP_COUNCILITEM WHERE CSP_COUNCILITEM.OBJECTID = @IDOBJECT"

            Try
                cmd = CreateMssqlTextCommand(Sql_Select, DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "IDOBJECT", SqlDbType.BigInt, idObject)
                reader = cmd.ExecuteReader()
                ' When there are no rows the function reaches its end with no Return, which gives
                ' the Boolean default False. The Finally block still closes the reader after
                ' Return True.
                If reader.HasRows Then
                    Return True
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'ExistsInACouncilSessionProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "ExistsInACouncilSessionProcess") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Function

#End Region

#Region " Méthodes Privées "

        ''' <summary>
        ''' 	Given a SqlDataReader, properly populates a CouncilSession_Item business
        ''' 	object and returns it to the caller.
        ''' </summary>
        ''' <param name="objReader">SqlDataReader to read the entity's data from.</param>
        ''' <param name="councilSession"></param>
        ''' <returns>
        ''' 	Returns a fully populated CouncilSession_Item business object to the caller.
        ''' </returns>
        Private Function CreateCouncilItemFromDataReader(ByRef objReader As SqlDataReader, ByVal councilSession As CouncilSession, ByVal loadListCouncilItemVote As Boolean) As CouncilSession_Item
            ' A fresh object is built for each row, so each call returns a new, unshared item.
            Dim myCouncilSession_Item As New CouncilSession_Item
            With objReader
                ' Id is read without a NULL check, so the query must return a non-null ID.
                myCouncilSession_Item.Id = .GetInt64(.GetOrdinal("Id"))
                ' The CouncilSession is the caller's object, not one loaded from CSP_COUNCILID;
                ' that column only fills IdCouncil below.
                myCouncilSession_Item.CouncilSession = councilSession
                ' A new Guid is made on every load, so two loads of the same row give different
                ' IdTemp values.
                myCouncilSession_Item.IdTemp = Guid.NewGuid
                ' For each optional column, a NULL leaves the property at its default (0, False or
                ' Nothing).
                If Not .IsDBNull(.GetOrdinal("CSP_COUNCILID")) Then myCouncilSession_Item.IdCouncil = .GetInt64(.GetOrdinal("CSP_COUNCILID"))
                If Not .IsDBNull(.GetOrdinal("PROPOSEDBYID")) Then myCouncilSession_Item.ProposedById = .GetInt64(.GetOrdinal("PROPOSEDBYID"))
                If Not .IsDBNull(.GetOrdinal("SUPPORTEDBYID")) Then myCouncilSession_Item.SupportedById = .GetInt64(.GetOrdinal("SUPPORTEDBYID"))
                If Not .IsDBNull(.GetOrdinal("RESOLUTIONNUMBER")) Then myCouncilSession_Item.ResolutionNumber = EncodeString(.GetString(.GetOrdinal("RESOLUTIONNUMBER")))
                If Not .IsDBNull(.GetOrdinal("ISMASTERSECTION")) Then myCouncilSession_Item.IsMasterSection = .GetBoolean(.GetOrdinal("ISMASTERSECTION"))
                If Not .IsDBNull(.GetOrdinal("OBJECTID")) Then myCouncilSession_Item.ObjectId = .GetInt64(.GetOrdinal("OBJECTID"))
                If Not .IsDBNull(.GetOrdinal("NUMBERLINE")) Then myCouncilSession_Item.NumberLine = EncodeString(.GetString(.GetOrdinal("NUMBERLINE")))
                ' ITEMTEXT and ITEMTEXT_2 are read as stored, while the other text columns pass
                ' through EncodeString.
                If Not .IsDBNull(.GetOrdinal("ITEMTEXT")) Then myCouncilSession_Item.ItemText = .GetString(.GetOrdinal("ITEMTEXT"))
                If Not .IsDBNull(.GetOrdinal("FROMCLASSIFICATIONPLAN")) Then myCouncilSession_Item.FromClassificationPlan = .GetBoolean(.GetOrdinal("FROMCLASSIFICATIONPLAN"))
                If Not .IsDBNull(.GetOrdinal("ISNONEROW")) Then myCouncilSession_Item.IsNoneRow = .GetBoolean(.GetOrdinal("ISNONEROW"))
                If Not .IsDBNull(.GetOrdinal("IDPARENT")) Then myCouncilSession_Item.IDParent = .GetInt64(.GetOrdinal("IDPARENT"))
                ' GetDecimal does no type conversion, so ORDERNUMBER and the count columns must be
                ' decimal or numeric in the database, or an InvalidCastException is raised.
                ' Convert.ToInt32 then rounds to the nearest integer.
                If Not .IsDBNull(.GetOrdinal("ORDERNUMBER")) Then myCouncilSession_Item.OrderNumber = Convert.ToInt32(.GetDecimal(.GetOrdinal("ORDERNUMBER")))
                If Not .IsDBNull(.GetOrdinal("RESULTVOTE")) Then myCouncilSession_Item.ResultVote = EncodeString(.GetString(.GetOrdinal("RESULTVOTE")))
                If Not .IsDBNull(.GetOrdinal("COUNTFOR")) Then myCouncilSession_Item.CountFor = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTFOR")))
                If Not .IsDBNull(.GetOrdinal("COUNTAGAINST")) Then myCouncilSession_Item.CountAgainst = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTAGAINST")))
                If Not .IsDBNull(.GetOrdinal("COUNTABSTENTION")) Then myCouncilSession_Item.CountAbstention = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTABSTENTION")))
                ' Reverses the GetCharFromBoolean conversion that SaveInfosVote applies when
                ' writing.
                If Not .IsDBNull(.GetOrdinal("HIDENUMRESO")) Then myCouncilSession_Item.HideNumReso = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HIDENUMRESO"))))

                ' Save stores only a time of day, such as "14:30:00", and CDate parses that text
                ' back, so only the time part is meaningful after reading.
                If Not .IsDBNull(.GetOrdinal("STARTTIME")) Then myCouncilSession_Item.StartTime = CDate(EncodeString(.GetString(.GetOrdinal("STARTTIME"))))
                ' The decimal goes through its text form: a stored 45 gives "45" and parses to 45,
                ' so the column must hold whole numbers with no fractional digits for Int32.Parse
                ' to accept the text.
                If Not .IsDBNull(.GetOrdinal("MINUTESDURATION")) Then myCouncilSession_Item.MinutesDuration = Int32.Parse(.GetDecimal(.GetOrdinal("MINUTESDURATION")).ToString())
                If Not .IsDBNull(.GetOrdinal("ITEMTEXT_2")) Then myCouncilSession_Item.ItemText2 = .GetString(.GetOrdinal("ITEMTEXT_2"))
                If Not .IsDBNull(.GetOrdinal("RESULTVOTE_2")) Then myCouncilSession_Item.ResultVote2 = EncodeString(.GetString(.GetOrdinal("RESULTVOTE_2")))

                ' For items that come from the classification plan, IDParent holds a
                ' classification code Id, and that code's remarks are copied onto the item.
                If myCouncilSession_Item.FromClassificationPlan Then
                    Dim idCodeClassification As Long = myCouncilSession_Item.IDParent
                    If idCodeClassification > 0 Then
                        Try
                            ' Any error in this lookup is caught and dropped, so a missing or
                            ' failing classification code leaves Remarque empty instead of failing
                            ' the whole read.
                            Dim codeClass As CodeClassification = CodeClassification.GetCodeClassification(Session, idCodeClassification)
                            If codeClass IsNot Nothing Then
                                If Not String.IsNullOrEmpty(codeClass.Remarque) Then
                                    myCouncilSession_Item.Remarque = codeClass.Remarque
                                End If
                                If Not String.IsNullOrEmpty(codeClass.Remarque2) Then
                                    myCouncilSession_Item.Remarque2 = codeClass.Remarque2
                                End If
                            End If
                        Catch ex As Exception
                            'Rien
                        End Try
                    End If
                End If


                ' The linked object is loaded only for a positive ObjectId, and the cast requires
                ' the result to be an ObjetSysteme. No error handling surrounds this call, so its
                ' exceptions reach the calling method.
                If myCouncilSession_Item.ObjectId > 0 Then
                    Dim ObjetSimple As GEDObjet = ObjetSysteme.GetObjetSimple(myCouncilSession_Item.ObjectId, Session)
                    myCouncilSession_Item.ObjectForm = CType(ObjetSimple, ObjetSysteme)
                End If

                ' Votes are loaded only on request; GetAll always asks for them, while Get and
                ' GetByObjectId pass the caller's choice through.
                If loadListCouncilItemVote = True Then
                    myCouncilSession_Item.LstItemVote = CouncilSessionItemVoteDAL.GetAllByCouncilItem(myCouncilSession_Item.Id)
                End If
                ' Notes and comments are always loaded, which costs two more note-DAL calls per
                ' item. Save later compares against the personal notes loaded here.
                myCouncilSession_Item.LstNotes = CouncilSessionItemNoteDAL.Get(myCouncilSession_Item, NoteTypeEnum.PersonalNote)
                myCouncilSession_Item.LstComments = CouncilSessionItemNoteDAL.Get(myCouncilSession_Item, NoteTypeEnum.ByItemBefore)
            End With

            Return myCouncilSession_Item
        End Function

#End Region

    End Class


End Namespace
