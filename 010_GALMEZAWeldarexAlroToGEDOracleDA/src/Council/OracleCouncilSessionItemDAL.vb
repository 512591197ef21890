' Reads and writes council agenda items in the CSP_COUNCILITEM table over an Oracle connection
' taken from the shared Session, and turns each row into a CouncilSession_Item. Reads run through
' CreateCouncilItemFromDataReader, which fills the scalar fields and then issues further lookups
' per row: a classification remark, the linked system object, optionally the votes, and the
' personal notes and comments. Save inserts or updates the row first, then syncs notes and
' comments through the note DAL using the Id that now exists. SaveInfosVote writes only the vote
' columns. Each writing method opens its own transaction only when the Session has none, so
' callers can group several calls under one transaction.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Metier

Imports GALMEZA.Weldarex.AlroTo.GED.Council
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client

Namespace Council
    ''' <summary>
    ''' Implements ICouncilSessionItemDAL on top of BaseDAL, which supplies Session, Factory and the
    ''' command, parameter and encoding helpers used throughout.
    ''' </summary>
    Public Class OracleCouncilSessionItemDAL
        Inherits BaseDAL
        Implements ICouncilSessionItemDAL

        ''' <summary>
        ''' The {0} placeholder takes the method name, and each catch block appends the inner
        ''' exception's message after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        ''' <summary>
        ''' The item Id is bound as Int64. The row count is not checked, so deleting an Id with no
        ''' row still counts as success.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_COUNCILITEM WHERE Id = :Id"
        ''' <summary>
        ''' A PL/SQL block rather than a plain INSERT, so the generated Id can be handed back
        ''' through the :Id output bind. Save adds the parameters in the same order as these
        ''' placeholders, with Id last, and the two must be kept in step when a column is added.
        ''' </summary>
        Private Const SQL_INSERT As String = _
       " DECLARE " & _
       "   IDRETURN NUMBER(16); " & _
       "BEGIN " & _
       "  INSERT INTO CSP_COUNCILITEM " & _
       "   (CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, STARTTIME, MINUTESDURATION, ITEMTEXT_2) " & _
       "   VALUES (:csp_councilid, :proposedbyId, :supportedbyId, :resolutionnumber, :ismastersection, :objectid, :numberline, :itemtext, :fromclassificationplan, :isnonerow, :idparent, :ordernumber, :starttime, :minutesduration, :itemtext_2) " & _
       "   returning id into :Id; END;"

        ''' <summary>
        ''' Rewrites every editable column of the item by Id, leaving the vote columns alone, since
        ''' those belong to SQL_UPDATE_INFO_VOTE. Parameters are added in placeholder order, with id
        ''' last.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_COUNCILITEM SET CSP_COUNCILID=:csp_councilid, PROPOSEDBYID=:proposedbyId, SUPPORTEDBYID=:supportedbyId, RESOLUTIONNUMBER=:resolutionnumber, ISMASTERSECTION=:ismastersection, OBJECTID=:objectid, NUMBERLINE=:numberline, ITEMTEXT=:itemtext, FROMCLASSIFICATIONPLAN=:fromclassificationplan, ISNONEROW=:isnonerow, IDPARENT=:idparent, ORDERNUMBER=:ordernumber, STARTTIME=:starttime, MINUTESDURATION=:minutesduration, ITEMTEXT_2=:itemtext_2 WHERE Id = :id "
        ''' <summary>
        ''' Touches only the vote results, the counts, the hide flag and the resolution number. The
        ''' rest of the row is kept as stored.
        ''' </summary>
        Private Const SQL_UPDATE_INFO_VOTE As String = "UPDATE CSP_COUNCILITEM SET RESULTVOTE=:resultvote, COUNTFOR=:countfor, COUNTAGAINST=:countagainst, COUNTABSTENTION=:countabstention, HIDENUMRESO=:hidenumreso, RESOLUTIONNUMBER=:resolutionnumber, RESULTVOTE_2=:resultvote_2 WHERE Id = :id"
        Private Const SQL_SELECT As String = "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 FROM CSP_COUNCILITEM "

        ''' <summary>
        ''' One logger shared by all instances; every failure path logs here before rethrowing.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger

        ''' <summary>
        ''' Casts whatever connection the Session holds, so the Session must carry an
        ''' OracleConnection or every command fails with a cast error that is wrapped into a
        ''' DALException.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Cached note DAL, created on first use with this DAL's Session and reused for every later
        ''' read and save on this instance.
        ''' </summary>
        Private m_OracleCouncilSessionItemNoteDAL As ICouncilSessionItemNoteDAL
        Private ReadOnly Property CouncilSessionItemNoteDAL() As ICouncilSessionItemNoteDAL
            Get
                ' Lazy creation keeps the factory lookup out of the constructor and runs it at
                ' most once per instance.
                If m_OracleCouncilSessionItemNoteDAL Is Nothing Then
                    m_OracleCouncilSessionItemNoteDAL = CType(Factory.GetDAL(Session, "councilsessionitemnote"), ICouncilSessionItemNoteDAL)
                End If
                Return m_OracleCouncilSessionItemNoteDAL
            End Get
        End Property

        ''' <summary>
        ''' Cached vote DAL, created from the same Session and used only when a read asks for the
        ''' vote list.
        ''' </summary>
        Private m_OracleCouncilSessionItemVoteDAL As ICouncilSessionItemVoteDAL
        Private ReadOnly Property CouncilSessionItemVoteDAL() As ICouncilSessionItemVoteDAL
            Get
                ' Same lazy pattern as the note DAL: the factory is asked once and the result is
                ' kept.
                If m_OracleCouncilSessionItemVoteDAL Is Nothing Then
                    m_OracleCouncilSessionItemVoteDAL = CType(Factory.GetDAL(Session, "councilsessionitemvote"), ICouncilSessionItemVoteDAL)
                End If
                Return m_OracleCouncilSessionItemVoteDAL
            End Get
        End Property

        ''' <summary>
        ''' Deletes one item row by Id and returns True whenever no exception was raised. Any
        ''' failure is logged and rethrown as a DALException.
        ''' </summary>
        Public Function Delete(idCouncilItem As Long) As Boolean Implements ICouncilSessionItemDAL.Delete
            Dim cmd As OracleCommand = Nothing

            ' isTransaction records whether this call opened the transaction, so only that case
            ' commits or rolls back. A caller's transaction is left for the caller to finish.
            Dim isTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isTransaction = True
                Session.BeginTransaction()
            End If

            Try
                cmd = CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)

                ' Enlisting the command matters even when the transaction belongs to an outer
                ' caller, so the delete commits or rolls back together with that caller's other
                ' work.
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "Id", OracleDbType.Int64, idCouncilItem)

                cmd.ExecuteNonQuery()

                If isTransaction Then Session.CommitTransaction()
                Return True

            Catch ex As Exception
                ' The rollback runs before logging, so a failed delete leaves nothing half done in
                ' a transaction this call owns.
                If isTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If

            End Try
        End Function

        ''' <summary>
        ''' Both Id-only overloads from the generic base interface throw. An item is read only with
        ''' its owning CouncilSession supplied, through the overload below.
        ''' </summary>
        Public Function [Get](id As Long) As CouncilSession_Item Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).Get
            Throw New System.NotSupportedException
        End Function

        Public Function [Get](id As Long, loadAllChild As Boolean) As CouncilSession_Item Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).Get
            Throw New System.NotSupportedException
        End Function

        ''' <summary>
        ''' Loads one item by primary key. Votes are loaded only when asked for, while notes and
        ''' comments are always loaded by the row mapper. A missing row raises
        ''' RecordInexistantException instead of returning Nothing.
        ''' </summary>
        Public Function [Get](councilSession As CouncilSession, id As Long, loadListCouncilItemVote As Boolean) As CouncilSession_Item Implements ICouncilSessionItemDAL.Get
            ' The fresh instance is always replaced on success, because the no-row case throws, so
            ' callers never see this empty object.
            Dim item As New CouncilSession_Item
            Dim selectText As String = _
             "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, " & _
             "OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, " & _
             "ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
             "FROM CSP_COUNCILITEM " & _
             " WHERE CSP_CouncilItem.Id = :id"

            Dim dataReader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing

            Try
                cmd = CreateOracleTextCommand(selectText, DataSourceConnection)

                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "id", OracleDbType.Int64, id)

                dataReader = cmd.ExecuteReader()

                ' Only the first row is mapped; the primary key filter allows at most one.
                If dataReader.Read() Then
                    item = CreateCouncilItemFromDataReader(dataReader, councilSession, loadListCouncilItemVote)
                Else
                    ' Thrown inside the Try but caught by the first handler below, which rethrows
                    ' it unchanged and unlogged, so callers can tell a missing row apart from a
                    ' data source error.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to CouncilSessionItem ID #" & id)
                End If

            Catch e1 As RecordInexistantException
                Throw
            Catch e As DALException
                ' A DALException raised by the nested note or vote DALs during mapping is logged
                ' and passed on as is, rather than wrapped a second time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", e)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' Closing the reader before disposing the command matters here because the mapper
                ' issued further commands while the reader was still open.
                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                    dataReader.Dispose()
                End If

                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return item
        End Function

        ''' <summary>
        ''' Finds the item linked to a given system object id and returns Nothing when there is
        ''' none. Nothing here raises RecordInexistantException.
        ''' </summary>
        Public Function GetByObjectId(councilSession As CouncilSession, id As Long, loadListCouncilItemVote As Boolean) As CouncilSession_Item Implements ICouncilSessionItemDAL.GetByObjectId
            Dim item As CouncilSession_Item = Nothing

            ' Ordering by id descending makes the first row the most recently inserted item. For
            ' example, with items 12 and 40 on object 7, item 40 is returned.
            Dim selectText As String = _
             "select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, " & _
             "OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, " & _
             "ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
             "FROM CSP_COUNCILITEM " & _
             " WHERE CSP_CouncilItem.objectid = :objectid order by CSP_CouncilItem.id desc"

            Dim dataReader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing

            Try
                cmd = CreateOracleTextCommand(selectText, DataSourceConnection)

                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "objectid", OracleDbType.Int64, id)

                dataReader = cmd.ExecuteReader()

                ' Only one row is read, even when several items point at the same object.
                If dataReader.Read() Then
                    item = CreateCouncilItemFromDataReader(dataReader, councilSession, loadListCouncilItemVote)
                End If


            Catch e As DALException
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjectId'", e)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjectId'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetByObjectId") & ex.Message, ex)
            Finally
                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                    dataReader.Dispose()
                End If

                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return item
        End Function

        ''' <summary>
        ''' The convention-based and search-based listing overloads from the base interface are not
        ''' supported for items and always throw NotSupportedException.
        ''' </summary>
        Public Function GetAll(idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).GetAll
            Throw New System.NotSupportedException
        End Function

        Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of CouncilSession_Item) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).GetAll
            Throw New System.NotSupportedException
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).GetAll
            Throw New System.NotSupportedException
        End Function

        Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of CouncilSession_Item) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of CouncilSession_Item).GetAll
            Throw New System.NotSupportedException
        End Function

        ''' <summary>
        ''' Lists every item of one council session in ORDERNUMBER order, each mapped with its
        ''' votes, notes and comments. A session with no items yields an empty list.
        ''' </summary>
        Public Function GetAll(councilSession As CouncilSession) As SortableBindingList(Of CouncilSession_Item) Implements ICouncilSessionItemDAL.GetAll
            Dim list As New SortableBindingList(Of CouncilSession_Item)

            Dim dataReader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing

            Try
                cmd = CreateOracleTextCommand("select ID, CSP_COUNCILID, PROPOSEDBYID, SUPPORTEDBYID, RESOLUTIONNUMBER, ISMASTERSECTION, " & _
                                              "OBJECTID, NUMBERLINE, ITEMTEXT, FROMCLASSIFICATIONPLAN, ISNONEROW, IDPARENT, " & _
                                              "ORDERNUMBER, RESULTVOTE, COUNTFOR, COUNTAGAINST, COUNTABSTENTION, HIDENUMRESO, STARTTIME, MINUTESDURATION, ITEMTEXT_2, RESULTVOTE_2 " & _
                                              "FROM CSP_COUNCILITEM " & _
                                              " where CSP_COUNCILITEM.CSP_COUNCILID = :csp_councilid " & _
                                              "  ORDER BY CSP_COUNCILITEM.ORDERNUMBER", DataSourceConnection)

                Session.BindToTransaction(cmd)

                ' councilSession must not be Nothing. Its Id is read here, and a null reference
                ' would surface as a wrapped DALException.
                AddParamToCommand(cmd, "csp_councilid", OracleDbType.Int64, councilSession.Id)

                dataReader = cmd.ExecuteReader()

                If dataReader.HasRows Then
                    While dataReader.Read()
                        ' Votes are always requested here (True), and every row also triggers
                        ' note, comment and possibly object and classification lookups. A session
                        ' of N items therefore runs several extra queries per item.
                        list.Add(CreateCouncilItemFromDataReader(dataReader, councilSession, True))
                    End While
                End If
            Catch ex As Exception
                ' Unlike the single-item Get, this handler wraps every exception, including a
                ' DALException from a nested DAL, into a new DALException.
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                    dataReader.Dispose()
                End If

                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return list
        End Function

        ''' <summary>
        ''' Inserts the item when its Id is 0 and updates it otherwise, then syncs notes and
        ''' comments. The same instance is returned, carrying the new Id after an insert. Everything
        ''' runs in one transaction when none was open.
        ''' </summary>
        Public Function Save(CouncilSessionItem As CouncilSession_Item) As CouncilSession_Item Implements ICouncilSessionItemDAL.Save

            Dim cmd As OracleCommand = Nothing

            Dim isTransaction As Boolean
            ' When this call opens the transaction, the row write and all note and comment saves
            ' and deletes it makes commit or roll back together.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With CouncilSessionItem

                    ' For a Long Id, Nothing and 0 are the same value, so either test means the
                    ' item has no row yet.
                    If ( .Id = Nothing) OrElse (.Id = 0) Then
                        cmd = CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)

                        Session.BindToTransaction(cmd)

                        ' Champs de la table

                        AddParamToCommand(cmd, "CSP_COUNCILID", OracleDbType.Int64, CouncilSessionItem.CouncilSession.Id)

                        ' A zero member id is stored as NULL rather than 0. Reading it back leaves
                        ' the property unset, so 0 round-trips as "nobody".
                        If .ProposedById = 0 Then
                            AddParamToCommand(cmd, "PROPOSEDBYID", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "PROPOSEDBYID", OracleDbType.Int64, .ProposedById)
                        End If


                        If .SupportedById = 0 Then
                            AddParamToCommand(cmd, "SUPPORTEDBYID", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "SUPPORTEDBYID", OracleDbType.Int64, .SupportedById)
                        End If

                        ' Empty and Nothing strings both become NULL, so an empty resolution
                        ' number is read back as whatever the item's default is, not as an empty
                        ' string.
                        If String.IsNullOrEmpty(.ResolutionNumber) Then
                            AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, .ResolutionNumber)
                        End If


                        ' Boolean flags go out as Byte parameters. On the way back the mapper
                        ' reads these columns as text and converts them with SetBooleanFromChar.
                        AddParamToCommand(cmd, "ISMASTERSECTION", OracleDbType.Byte, .IsMasterSection)

                        If .ObjectId = 0 Then
                            AddParamToCommand(cmd, "objectid", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "objectid", OracleDbType.Int64, .ObjectId)
                        End If

                        If String.IsNullOrEmpty(.NumberLine) Then
                            AddParamToCommand(cmd, "numberline", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "numberline", OracleDbType.Varchar2, .NumberLine)
                        End If

                        If String.IsNullOrEmpty(.ItemText) Then
                            AddParamToCommand(cmd, "itemtext", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext", OracleDbType.Varchar2, .ItemText)
                        End If

                        AddParamToCommand(cmd, "fromclassificationplan", OracleDbType.Byte, .FromClassificationPlan)

                        AddParamToCommand(cmd, "isnonerow", OracleDbType.Byte, .IsNoneRow)

                        If .IDParent = 0 Then
                            AddParamToCommand(cmd, "idparent", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "idparent", OracleDbType.Int64, .IDParent)
                        End If

                        AddParamToCommand(cmd, "ordernumber", OracleDbType.Int32, .OrderNumber)

                        ' Only the time of day is kept. A StartTime of 14:30 on any date is stored
                        ' as the text "14:30:00", and the date part is dropped.
                        If .StartTime.HasValue Then
                            AddParamToCommand(cmd, "starttime", OracleDbType.Varchar2, .StartTime.Value.TimeOfDay.ToString())
                        Else
                            AddParamToCommand(cmd, "starttime", OracleDbType.Varchar2, DBNull.Value)
                        End If

                        ' A duration of 0 or less is stored as NULL. For example, 0 minutes is
                        ' read back as the item's default instead of as a stored 0.
                        If .MinutesDuration > 0 Then
                            AddParamToCommand(cmd, "minutesduration", OracleDbType.Int64, .MinutesDuration)
                        Else
                            AddParamToCommand(cmd, "minutesduration", OracleDbType.Int64, DBNull.Value)
                        End If

                        If String.IsNullOrEmpty(.ItemText2) Then
                            AddParamToCommand(cmd, "itemtext_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext_2", OracleDbType.Varchar2, .ItemText2)
                        End If

                        ' The output parameter receives the Id produced by "returning id into :Id"
                        ' in SQL_INSERT. It is added last to match the placeholder order.
                        Dim paramId As New OracleParameter("Id", OracleDbType.Int64)
                        paramId.Direction = ParameterDirection.Output
                        cmd.Parameters.Add(paramId)

                        cmd.ExecuteNonQuery()

                        ' The output value is parsed from its text form into a Long and written
                        ' onto the caller's object. The note sync below relies on that Id to link
                        ' the notes.
                        .Id = Long.Parse(paramId.Value.ToString)

                    Else
                        ' The update path binds the same columns with the same null rules as the
                        ' insert, then adds the key last for the WHERE clause.
                        cmd = CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)

                        Session.BindToTransaction(cmd)

                        ' Champs de la table

                        AddParamToCommand(cmd, "CSP_COUNCILID", OracleDbType.Int64, CouncilSessionItem.CouncilSession.Id)


                        If .ProposedById = 0 Then
                            AddParamToCommand(cmd, "PROPOSEDBYID", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "PROPOSEDBYID", OracleDbType.Int64, .ProposedById)
                        End If


                        If .SupportedById = 0 Then
                            AddParamToCommand(cmd, "SUPPORTEDBYID", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "SUPPORTEDBYID", OracleDbType.Int64, .SupportedById)
                        End If

                        If String.IsNullOrEmpty(.ResolutionNumber) Then
                            AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, .ResolutionNumber)
                        End If

                        AddParamToCommand(cmd, "ISMASTERSECTION", OracleDbType.Byte, .IsMasterSection)

                        If .ObjectId = 0 Then
                            AddParamToCommand(cmd, "objectid", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "objectid", OracleDbType.Int64, .ObjectId)
                        End If

                        If String.IsNullOrEmpty(.NumberLine) Then
                            AddParamToCommand(cmd, "numberline", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "numberline", OracleDbType.Varchar2, .NumberLine)
                        End If

                        If String.IsNullOrEmpty(.ItemText) Then
                            AddParamToCommand(cmd, "itemtext", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext", OracleDbType.Varchar2, .ItemText)
                        End If

                        AddParamToCommand(cmd, "fromclassificationplan", OracleDbType.Byte, .FromClassificationPlan)

                        AddParamToCommand(cmd, "isnonerow", OracleDbType.Byte, .IsNoneRow)

                        If .IDParent = 0 Then
                            AddParamToCommand(cmd, "idparent", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "idparent", OracleDbType.Int64, .IDParent)
                        End If

                        AddParamToCommand(cmd, "ordernumber", OracleDbType.Int32, .OrderNumber)

                        If .StartTime.HasValue Then
                            AddParamToCommand(cmd, "starttime", OracleDbType.Varchar2, .StartTime.Value.TimeOfDay.ToString())
                        Else
                            AddParamToCommand(cmd, "starttime", OracleDbType.Varchar2, DBNull.Value)
                        End If

                        If .MinutesDuration > 0 Then
                            AddParamToCommand(cmd, "minutesduration", OracleDbType.Int64, .MinutesDuration)
                        Else
                            AddParamToCommand(cmd, "minutesduration", OracleDbType.Int64, DBNull.Value)
                        End If

                        If String.IsNullOrEmpty(.ItemText2) Then
                            AddParamToCommand(cmd, "itemtext_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(cmd, "itemtext_2", OracleDbType.Varchar2, .ItemText2)
                        End If

                        ' The key is bound after all SET values, matching the order of
                        ' placeholders in SQL_UPDATE.
                        AddParamToCommand(cmd, "id", OracleDbType.Int64, .Id)

                        cmd.ExecuteNonQuery()

                    End If

                    ' Notes are synced only after the row insert or update, so that the item has
                    ' an Id to link to. When LstNotes is Nothing, stored notes are left untouched.
                    ' Notes flagged Duplicate are deleted by Id. A note with text in Note or Note2
                    ' is copied onto the stored note with the same Id, and that stored note is
                    ' saved. If none matches, the note itself is linked and
                    ' saved. A blank note is deleted if it has an Id and ignored if its Id is 0.
                    If CouncilSessionItem.LstNotes IsNot Nothing Then
                        Dim lstNotesDb As SortableBindingList(Of CouncilSession_ItemNote) = CouncilSessionItemNoteDAL.Get(CouncilSessionItem, Enums.NoteTypeEnum.PersonalNote)
                        For Each itemNote As CouncilSession_ItemNote In CouncilSessionItem.LstNotes
                            If itemNote.Duplicate Then
                                CouncilSessionItemNoteDAL.Delete(itemNote.Id)
                            Else
                                Dim bExists As Boolean = False
                                If Not String.IsNullOrEmpty(itemNote.Note) OrElse Not String.IsNullOrEmpty(itemNote.Note2) Then
                                    For Each itemNoteDb As CouncilSession_ItemNote In lstNotesDb
                                        If itemNoteDb.Id = itemNote.Id Then
                                            bExists = True
                                            itemNoteDb.Note = itemNote.Note
                                            itemNoteDb.Note2 = itemNote.Note2
                                            CouncilSessionItemNoteDAL.Save(itemNoteDb)
                                            Exit For
                                        End If
                                    Next
                                End If

                                If Not bExists Then
                                    If Not String.IsNullOrEmpty(itemNote.Note) OrElse Not String.IsNullOrEmpty(itemNote.Note2) Then
                                        itemNote.CouncilSession_Item = CouncilSessionItem
                                        CouncilSessionItemNoteDAL.Save(itemNote)
                                    Else
                                        If itemNote.Id <> 0 Then
                                            CouncilSessionItemNoteDAL.Delete(itemNote.Id)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' Comments are not matched against stored rows. Each comment with text is
                    ' linked to this item and saved, each blank one with an Id is deleted, and
                    ' blank ones with Id 0 are skipped. The Duplicate flag is not checked here.
                    If CouncilSessionItem.LstComments IsNot Nothing Then
                        For Each itemComment As CouncilSession_ItemNote In CouncilSessionItem.LstComments
                            If Not String.IsNullOrEmpty(itemComment.Note) OrElse Not String.IsNullOrEmpty(itemComment.Note2) Then
                                itemComment.CouncilSession_Item = CouncilSessionItem
                                CouncilSessionItemNoteDAL.Save(itemComment)
                            Else
                                If itemComment.Id <> 0 Then
                                    CouncilSessionItemNoteDAL.Delete(itemComment.Id)
                                End If
                            End If
                        Next
                    End If

                End With

                ' Commit happens only after the row and every note and comment operation
                ' succeeded. A failure in any of them rolls back all of it when this call owns the
                ' transaction.
                If isTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                If isTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return CouncilSessionItem
        End Function
        ''' <summary>
        ''' Writes only the vote outcome fields of an existing item, identified by its Id. An Id
        ''' with no row updates nothing and raises no error. Transaction handling follows the same
        ''' rule as Save.
        ''' </summary>
        Public Function SaveInfosVote(CouncilSessionItem As CouncilSession_Item) As CouncilSession_Item Implements ICouncilSessionItemDAL.SaveInfosVote

            Dim cmd As OracleCommand = Nothing
            Dim isTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With CouncilSessionItem


                    cmd = CreateOracleTextCommand(SQL_UPDATE_INFO_VOTE, DataSourceConnection)

                    Session.BindToTransaction(cmd)

                    ' Champs de la table

                    If String.IsNullOrEmpty(.ResultVote) Then
                        AddParamToCommand(cmd, "resultvote", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "resultvote", OracleDbType.Varchar2, .ResultVote)
                    End If

                    ' Counts are written as given, so 0 is stored as 0, unlike the id and duration
                    ' fields in Save, which turn 0 into NULL.
                    AddParamToCommand(cmd, "countfor", OracleDbType.Int32, .CountFor)

                    AddParamToCommand(cmd, "countagainst", OracleDbType.Int32, .CountAgainst)

                    AddParamToCommand(cmd, "countabstention", OracleDbType.Int32, .CountAbstention)

                    ' The hide flag goes out as a character produced by GetCharFromBoolean. The
                    ' mapper turns it back with SetBooleanFromChar.
                    AddParamToCommand(cmd, "hidenumreso", OracleDbType.Varchar2, GetCharFromBoolean(.HideNumReso))

                    ' The resolution number is also written by Save, so whichever of Save or
                    ' SaveInfosVote runs last decides the stored value.
                    If String.IsNullOrEmpty(.ResolutionNumber) Then
                        AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "RESOLUTIONNUMBER", OracleDbType.Varchar2, .ResolutionNumber)
                    End If

                    If String.IsNullOrEmpty(.ResultVote2) Then
                        AddParamToCommand(cmd, "resultvote_2", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        AddParamToCommand(cmd, "resultvote_2", OracleDbType.Varchar2, .ResultVote2)
                    End If


                    AddParamToCommand(cmd, "id", OracleDbType.Int64, .Id)

                    cmd.ExecuteNonQuery()

                End With

                If isTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                If isTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction SaveInfosVote'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveInfosVote") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return CouncilSessionItem
        End Function

        ''' <summary>
        ''' Private name with an explicit Implements clause, so it is reachable only through the
        ''' ICouncilSessionItemDAL interface.
        ''' </summary>
        Private Function ICouncilSessionItemDAL_ExistsInACouncilSessionProcess(idObject As Long) As Boolean Implements ICouncilSessionItemDAL.ExistsInACouncilSessionProcess
            Dim exists As Boolean
            Dim dataReader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            ' ROWNUM = 1 stops Oracle after the first match, so the check costs the same however
            ' many items reference the object.
            Dim sQuery As String = "select CSP_COUNCILITEM.OBJECTID FROM CSP_COUNCILITEM WHERE CSP_COUNCILITEM.OBJECTID = :IDOBJECT AND ROWNUM = 1"
            Try
                cmd = CreateOracleTextCommand(sQuery, DataSourceConnection)

                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "IDOBJECT", OracleDbType.Int64, idObject)

                dataReader = cmd.ExecuteReader()

                ' Existence is taken from HasRows alone, without reading the row. A missing object
                ' id leaves exists at its default of False.
                If dataReader.HasRows Then
                    exists = True
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'ExistsInACouncilSessionProcess'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "ExistsInACouncilSessionProcess") & ex.Message, ex)
            Finally
                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                    dataReader.Dispose()
                End If

                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return exists
        End Function

        ''' <summary>
        ''' Builds one item from the reader's current row, then loads its related data through other
        ''' DALs and shared lookups on the same Session. Every column is found with GetOrdinal, so
        ''' the SELECT must list each name used here, in any order.
        ''' </summary>
        Private Function CreateCouncilItemFromDataReader(ByRef objReader As OracleDataReader, ownerSession As CouncilSession, loadListCouncilItemVote As Boolean) As CouncilSession_Item
            Dim CouncilSessionItem As New CouncilSession_Item

            With objReader

                ' ID is read without a null check, so the row must carry a non-null ID.
                CouncilSessionItem.Id = .GetInt64(.GetOrdinal("Id"))

                ' The owner is taken from the caller rather than looked up, while IdCouncil below
                ' comes from the row. The two are set independently.
                CouncilSessionItem.CouncilSession = ownerSession
                ' A new Guid is issued on every load, so the same stored row read twice gets two
                ' different IdTemp values.
                CouncilSessionItem.IdTemp = Guid.NewGuid()

                If Not .IsDBNull(.GetOrdinal("CSP_COUNCILID")) Then
                    CouncilSessionItem.IdCouncil = .GetInt64(.GetOrdinal("CSP_COUNCILID"))
                End If

                If Not .IsDBNull(.GetOrdinal("PROPOSEDBYID")) Then
                    CouncilSessionItem.ProposedById = .GetInt64(.GetOrdinal("PROPOSEDBYID"))
                End If

                If Not .IsDBNull(.GetOrdinal("SUPPORTEDBYID")) Then
                    CouncilSessionItem.SupportedById = .GetInt64(.GetOrdinal("SUPPORTEDBYID"))
                End If

                If Not .IsDBNull(.GetOrdinal("RESOLUTIONNUMBER")) Then
                    ' Text columns pass through EncodeString before reaching the item. ITEMTEXT
                    ' and ITEMTEXT_2 below are copied raw instead.
                    CouncilSessionItem.ResolutionNumber = EncodeString(.GetString(.GetOrdinal("RESOLUTIONNUMBER")))
                End If

                If Not .IsDBNull(.GetOrdinal("ISMASTERSECTION")) Then
                    CouncilSessionItem.IsMasterSection = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISMASTERSECTION"))))
                End If

                If Not .IsDBNull(.GetOrdinal("OBJECTID")) Then
                    CouncilSessionItem.ObjectId = .GetInt64(.GetOrdinal("OBJECTID"))
                End If

                If Not .IsDBNull(.GetOrdinal("NUMBERLINE")) Then
                    CouncilSessionItem.NumberLine = EncodeString(.GetString(.GetOrdinal("NUMBERLINE")))
                End If

                If Not .IsDBNull(.GetOrdinal("ITEMTEXT")) Then
                    CouncilSessionItem.ItemText = .GetString(.GetOrdinal("ITEMTEXT"))
                End If

                If Not .IsDBNull(.GetOrdinal("FROMCLASSIFICATIONPLAN")) Then
                    CouncilSessionItem.FromClassificationPlan = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("FROMCLASSIFICATIONPLAN"))))
                End If

                If Not .IsDBNull(.GetOrdinal("ISNONEROW")) Then
                    CouncilSessionItem.IsNoneRow = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("ISNONEROW"))))
                End If

                If Not .IsDBNull(.GetOrdinal("IDPARENT")) Then
                    CouncilSessionItem.IDParent = .GetInt64(.GetOrdinal("IDPARENT"))
                End If

                If Not .IsDBNull(.GetOrdinal("ORDERNUMBER")) Then
                    ' NUMBER columns come back as Decimal. Convert.ToInt32 rounds any fraction to
                    ' the nearest even integer, so 2.5 becomes 2.
                    CouncilSessionItem.OrderNumber = Convert.ToInt32(.GetDecimal(.GetOrdinal("ORDERNUMBER")))
                End If

                If Not .IsDBNull(.GetOrdinal("RESULTVOTE")) Then
                    CouncilSessionItem.ResultVote = EncodeString(.GetString(.GetOrdinal("RESULTVOTE")))
                End If

                If Not .IsDBNull(.GetOrdinal("COUNTFOR")) Then
                    CouncilSessionItem.CountFor = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTFOR")))
                End If

                If Not .IsDBNull(.GetOrdinal("COUNTAGAINST")) Then
                    CouncilSessionItem.CountAgainst = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTAGAINST")))
                End If

                If Not .IsDBNull(.GetOrdinal("COUNTABSTENTION")) Then
                    CouncilSessionItem.CountAbstention = Convert.ToInt32(.GetDecimal(.GetOrdinal("COUNTABSTENTION")))
                End If

                If Not .IsDBNull(.GetOrdinal("HIDENUMRESO")) Then
                    CouncilSessionItem.HideNumReso = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HIDENUMRESO"))))
                End If


                If Not .IsDBNull(.GetOrdinal("STARTTIME")) Then
                    ' Reverses the time-only format written by Save. CDate on "14:30:00" gives
                    ' 14:30 on the default date, because the date was never stored.
                    CouncilSessionItem.StartTime = CDate(EncodeString(.GetString(.GetOrdinal("STARTTIME"))))
                End If

                If Not .IsDBNull(.GetOrdinal("MINUTESDURATION")) Then
                    ' The duration goes through the decimal's text before Integer.Parse, so 45
                    ' becomes "45" and then 45. The stored value must be a whole number for the
                    ' parse to succeed.
                    CouncilSessionItem.MinutesDuration = Integer.Parse(.GetDecimal(.GetOrdinal("MINUTESDURATION")).ToString)
                End If

                If Not .IsDBNull(.GetOrdinal("ITEMTEXT_2")) Then
                    CouncilSessionItem.ItemText2 = .GetString(.GetOrdinal("ITEMTEXT_2"))
                End If


                If Not .IsDBNull(.GetOrdinal("RESULTVOTE_2")) Then
                    CouncilSessionItem.ResultVote2 = EncodeString(.GetString(.GetOrdinal("RESULTVOTE_2")))
                End If

                ' For items taken from the classification plan, IDParent is treated as a
                ' classification code id, and that code's remarks are copied onto the item.
                If CouncilSessionItem.FromClassificationPlan Then
                    Dim idCodeClassification As Long = CouncilSessionItem.IDParent
                    If idCodeClassification > 0 Then
                        Try
                            ' Any exception from this lookup is caught and discarded, so a bad
                            ' code id only leaves Remarque and Remarque2 unset. Empty remarks are
                            ' skipped, so existing values are not replaced with blanks.
                            Dim codeClass As CodeClassification = GED.CodeClassification.GetCodeClassification(Session, idCodeClassification)
                            If (codeClass IsNot Nothing) Then
                                If Not String.IsNullOrEmpty(codeClass.Remarque) Then
                                    CouncilSessionItem.Remarque = codeClass.Remarque
                                End If
                                If Not String.IsNullOrEmpty(codeClass.Remarque2) Then
                                    CouncilSessionItem.Remarque2 = codeClass.Remarque2
                                End If
                            End If
                        Catch e As Exception

                        End Try
                    End If
                End If

                ' The linked system object is loaded only for a positive ObjectId. Its result is
                ' cast to ObjetSysteme, so it must be of that type or the cast fails.
                If (CouncilSessionItem.ObjectId > 0) Then
                    Dim objetSimple As GEDObjet = GED.ObjetSysteme.GetObjetSimple(CouncilSessionItem.ObjectId, Session)
                    CouncilSessionItem.ObjectForm = CType(objetSimple, ObjetSysteme)
                End If

                ' Votes are optional because they cost an extra query per item. Get and
                ' GetByObjectId leave the choice to the caller, and GetAll always asks for them.
                If (loadListCouncilItemVote) Then
                    CouncilSessionItem.LstItemVote = CouncilSessionItemVoteDAL.GetAllByCouncilItem(CouncilSessionItem.Id)
                End If
                ' Personal notes load here, and Save later compares against this same note type
                ' when it syncs LstNotes.
                CouncilSessionItem.LstNotes = CouncilSessionItemNoteDAL.Get(CouncilSessionItem, Enums.NoteTypeEnum.PersonalNote)
                ' Comments use the ByItemBefore note type. Save writes LstComments back through
                ' the same note DAL without matching them against the stored rows.
                CouncilSessionItem.LstComments = CouncilSessionItemNoteDAL.Get(CouncilSessionItem, Enums.NoteTypeEnum.ByItemBefore)

            End With

            Return CouncilSessionItem
        End Function

    End Class

End Namespace
