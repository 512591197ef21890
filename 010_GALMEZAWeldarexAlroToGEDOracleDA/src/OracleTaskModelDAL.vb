' Reads and writes task models and their parent links in an Oracle store for the ITaskModelDAL
' contract, taking the connection and any open transaction from the shared Session. Each command
' is bound to the Session's transaction before it runs. The write methods open, commit and roll
' back a transaction of their own only when the Session has none, so a caller can group several
' writes under one outer transaction. Query rows come in two column layouts, with or without the
' parent id from WOFL_TASKMODELPARENT, and each fetch method must pass its rows to the mapper that
' matches the SQL it built. Most failures are logged and rethrown as DALException, with the
' original exception kept as the inner one.
#Region "Imports Directives"

Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

#End Region

''' <summary>
''' Each method builds, runs and disposes its own command, so an instance keeps no per-call state
''' apart from what Session holds.
''' </summary>
Public Class OracleTaskModelDAL
    Inherits BaseDAL
    Implements ITaskModelDAL

#Region "Declarations"

    ''' <summary>
    ''' One logger is shared by all instances; each failure is logged here with the original
    ''' exception before it is wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = Commun.LoggingManager.GetLogger()

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' local (constant) variables
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' This column order fixes the ten-field layout that CreateTaskModelFromDataReaderSansParent
    ''' reads by index, from 0 = IdTaskModel to 9 = COURRIELMANDATAIRE. Adding or moving a column
    ''' means changing that mapper as well. Callers append their own WHERE clause.
    ''' </summary>
    Private Const SQLFETCHTASKMODEL As String = "SELECT IdTaskModel, Title, Description, IdTaskType, CreeLe, CreePar, ModifieLe, ModifiePar, InactiveDate, COURRIELMANDATAIRE " _
                                              & "FROM WOFL_TASKMODEL"

#End Region

#Region "Properties"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : DataSourceConnection
    ' Intent : return the typed connection
    ' Return Type : OracleConnection
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' CType throws InvalidCastException if the Session holds a connection that is not an
            ' OracleConnection, and every command in this class goes through this cast.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "FetchTaskModel Functions"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : FetchTaskModel
    ' Intent : returns an instance of TaskModel that
    ' matches the Id number given by the parameter
    ' Return Type : TaskModel
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Public Function FetchTaskModel(ByVal IdTaskModel As Long) As TaskModel Implements ITaskModelDAL.FetchTaskModel

        ' This placeholder is either replaced by the mapped row or abandoned when the method
        ' throws, so an empty TaskModel is never returned.
        Dim objTaskModel As New TaskModel
        Dim objReader As OracleDataReader = Nothing
        ' The id is sent as a bind variable appended to the shared column list, not concatenated
        ' into the text.
        Dim strSQL As String = SQLFETCHTASKMODEL & " WHERE IdTaskModel = :ID"

        ' Creates the command
        Dim objCommand As New OracleCommand
        With (objCommand)
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection

            ' Attaches the command to the Session's current transaction, so the read runs inside
            ' it when one is open.
            Session.BindToTransaction(objCommand)

            .CommandText = strSQL

            ' Adds the parameters
            OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, IdTaskModel)

            Try
                ' SingleRow asks for at most one row. IdTaskModel is looked up as a single key, so
                ' any further matching rows would be ignored rather than reported.
                objReader = .ExecuteReader(CommandBehavior.SingleRow)
                If objReader.Read Then
                    objTaskModel = CreateTaskModelFromDataReaderSansParent(objReader)

                Else
                    ' A missing id is its own outcome: it is raised as RecordInexistantException,
                    ' and the next Catch rethrows it untouched so callers can tell "not found"
                    ' from a database error.
                    Throw New RecordInexistantException("Aucun enregistrement ne correspond à la tâche-modèle ID #" & IdTaskModel)
                End If

            Catch ex As RecordInexistantException
                Throw

            Catch ex As Exception
                ' Any other failure, whether connection, SQL or mapping, is logged and wrapped.
                ' The DALException text holds both the command name and the inner message.
                m_logger.Error("Erreur FetchTacheModele", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FetchTacheModele") & ex.Message, ex)

            Finally
                ' The reader is closed only if it was opened; when ExecuteReader itself throws,
                ' objReader is still Nothing.
                If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If

                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If

            End Try

        End With

        Return objTaskModel

    End Function

#End Region

#Region "FetchTaskModelList Functions"

    ''' <summary>
    ''' Returns task models filtered by their parent link. idParent = -1 returns every row of
    ''' WOFL_TASKMODEL without parent data. idParent &gt; 0, or 0 with readFirstLevel True, joins
    ''' WOFL_TASKMODELPARENT and keeps only the models linked under that parent. Any other input,
    ''' such as 0 with readFirstLevel False or a negative value other than -1, falls back to the
    ''' unfiltered query. Example: (42, False) gives the children of 42, (0, False) gives all
    ''' models, and (0, True) gives the models linked to parent 0.
    ''' </summary>
    Public Function FetchTaskModelList(ByVal idParent As Long, ByVal readFirstLevel As Boolean) As TaskModelList Implements ITaskModelDAL.FetchTaskModelList
        Dim objTaskModelList As New TaskModelList
        Dim objReader As OracleDataReader = Nothing

        ' Creates the command
        Dim objCommand As New OracleCommand
        With (objCommand)
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
            Session.BindToTransaction(objCommand)
            ' The default query returns ten columns, the layout read by the SansParent mapper.
            .CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                         & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                         & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate  , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                         & "WOFL_TASKMODEL"
            If idParent <> -1 Then
                ' The read loop below repeats this test, and the two must stay identical. The test
                ' decides both the SQL, which then has eleven columns with IdParent at index 4,
                ' and the mapper that reads it.
                If idParent > 0 OrElse (idParent = 0 AndAlso readFirstLevel = True) Then
                    .CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                                 & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODELPARENT.IdParent, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                                 & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                                 & "WOFL_TASKMODEL, WOFL_TASKMODELPARENT " _
                                 & "where WOFL_TASKMODELPARENT.idtaskmodel = WOFL_TASKMODEL.IdTaskModel And WOFL_TASKMODELPARENT.idparent = :idParent"
                    ' Only the join query has a placeholder, so the parameter is added only in
                    ' this branch.
                    OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)
                End If
            End If

            Try
                objReader = .ExecuteReader()
                While objReader.Read
                    ' This is the same condition used to build the query. An eleven-column row
                    ' therefore goes to CreateTaskModelFromDataReader and a ten-column row to the
                    ' SansParent mapper. Mixing them up would shift every field by one index.
                    If idParent > 0 OrElse (idParent = 0 AndAlso readFirstLevel = True) Then
                        objTaskModelList.Add(CreateTaskModelFromDataReader(objReader))
                    Else
                        objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objReader))
                    End If
                End While

            Catch ex As Exception
                m_logger.Error("Erreur FetchTacheModeleList", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FetchTacheModeleList") & ex.Message, ex)

            Finally
                If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If

                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If

            End Try

        End With

        Return objTaskModelList
    End Function

#End Region

#Region "FetchtaskModelListByTitre Functions"

    ''' <summary>
    ''' Applies the same parent filtering as FetchTaskModelList and adds a case-insensitive match on
    ''' Title, lowering both sides: lower() in SQL and ToLower on the input. titre must not be
    ''' Nothing, because IndexOfAny is called on it before the Try.
    ''' </summary>
    Public Function FetchTaskModelListByTitre(ByVal titre As String, ByVal idParent As Long, ByVal readFirstLevel As Boolean) As TaskModelList Implements ITaskModelDAL.FetchTaskModelListByTitre
        Dim objTaskModelList As New TaskModelList
        Dim objReader As OracleDataReader = Nothing

        ' Creates the command
        Dim objCommand As New OracleCommand
        With (objCommand)
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
            Session.BindToTransaction(objCommand)

            .CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                         & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                         & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                         & "WOFL_TASKMODEL"

            ' The title filter is first appended to the base query. If the join branch below
            ' applies, the whole text and the parameter list are rebuilt.
            .CommandText &= " where lower(WOFL_TASKMODEL.Title) like :titre "
            ' When the input has no LIKE wildcard, the search becomes a prefix match: "Soud" is
            ' bound as "soud%". If the caller already put % or _ in it, the pattern is used as
            ' given, for example "%soud%" for a contains match.
            If titre.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre.ToLower)
            End If

            ' As in FetchTaskModelList, the join is used only for idParent > 0 or for 0 with
            ' readFirstLevel; -1 and other values keep the plain title search.
            If idParent <> -1 Then
                If idParent > 0 OrElse (idParent = 0 AndAlso readFirstLevel = True) Then
                    .CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                                 & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODELPARENT.IdParent, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                                 & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                                 & "WOFL_TASKMODEL, WOFL_TASKMODELPARENT " _
                                 & "where WOFL_TASKMODELPARENT.idtaskmodel = WOFL_TASKMODEL.IdTaskModel And WOFL_TASKMODELPARENT.idparent = :idParent"
                    .CommandText &= " and lower(WOFL_TASKMODEL.Title) like :titre "
                    ' Clearing drops the titre parameter added above, so the join query gets
                    ' exactly idParent and then titre, in the same order as their placeholders.
                    .Parameters.Clear()
                    OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)
                    If titre.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
                        OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre.ToLower & "%")
                    Else
                        OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre.ToLower)
                    End If
                End If
            End If

            Try
                objReader = .ExecuteReader()
                While objReader.Read
                    ' This must match the branch chosen above, for the same column-layout reason
                    ' as in FetchTaskModelList.
                    If idParent > 0 OrElse (idParent = 0 AndAlso readFirstLevel = True) Then
                        objTaskModelList.Add(CreateTaskModelFromDataReader(objReader))
                    Else
                        objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objReader))
                    End If
                End While

            Catch ex As Exception
                m_logger.Error("Erreur FetchTacheModeleListByTitre", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FetchTacheModeleList") & ex.Message, ex)

            Finally
                If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If

                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If

            End Try

        End With

        Return objTaskModelList
    End Function

#End Region

#Region "FetchTaskModelDDListAvailable Functions"

    ''' <summary>
    ''' Lists task models whose task type has LLevel equal to level, sorted by title. At level 0 it
    ''' returns the models that appear as a child in WOFL_TASKMODELPARENT, and idTaskModel is not
    ''' used. At any other level it excludes idTaskModel itself and every model already linked as
    ''' its child, so a model is never offered under itself or offered twice. Example: level 2 with
    ''' idTaskModel 7 lists the level-2 models other than 7 that are not yet under 7.
    ''' </summary>
    Public Function FetchTaskModelDDListAvailable(ByVal idTaskModel As Long, ByVal level As Integer) As TaskModelList Implements ITaskModelDAL.FetchTaskModelDDListAvailable
        Dim objTaskModelList As New TaskModelList
        Dim objreader As OracleDataReader = Nothing

        ' Creates the command
        Dim objCommand As New OracleCommand
        With (objCommand)
            .CommandType = CommandType.Text
            .Connection = DataSourceConnection
            Session.BindToTransaction(objCommand)

            If level = 0 Then
                ' Level 0 keeps only models that appear as idtaskmodel in at least one
                ' WOFL_TASKMODELPARENT row.
                .CommandText = "SELECT Distinct WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                            & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                            & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate  , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                            & "WOFL_TASKMODEL, WOFL_TASKTYPE " _
                            & "where WOFL_TASKTYPE.LLevel = :LLevel and WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASKMODEL.IdTaskType " _
                            & "and WOFL_TASKMODEL.IdTaskModel in (select distinct(WOFL_TASKMODELPARENT.idtaskmodel) from WOFL_TASKMODELPARENT) ORDER BY Title"
            Else
                ' For other levels, :IdTaskModel appears twice: once to exclude the model itself
                ' and once to exclude its existing children.
                .CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " _
                            & "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " _
                            & "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate  , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM " _
                            & "WOFL_TASKMODEL, WOFL_TASKTYPE " _
                            & "where WOFL_TASKTYPE.LLevel = :LLevel and WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASKMODEL.IdTaskType " _
                            & "and not WOFL_TASKMODEL.IdTaskModel = :IdTaskModel and not WOFL_TASKMODEL.IdTaskModel in (select WOFL_TASKMODELPARENT.idtaskmodel from WOFL_TASKMODELPARENT where WOFL_TASKMODELPARENT.idparent = :IdTaskModel) ORDER BY Title"
            End If

            ' :LLevel is used by both queries, so it is always bound, as Int64 even though level
            ' is an Integer.
            OracleCommon.AddParamToCommand(objCommand, "LLevel", OracleDbType.Int64, level)
            ' Only the non-zero query has an :IdTaskModel placeholder.
            If level <> 0 Then
                OracleCommon.AddParamToCommand(objCommand, "IdTaskModel", OracleDbType.Int64, idTaskModel)
            End If

            Try
                objreader = .ExecuteReader()
                While objreader.Read
                    ' Both queries return the ten-column layout, so only the SansParent mapper is
                    ' needed.
                    objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objreader))
                End While

            Catch ex As Exception
                m_logger.Error("Erreur FetchTaskModelDDListAvailable", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskModelDDListAvailable") & ex.Message, ex)

            Finally
                If objreader IsNot Nothing AndAlso Not objreader.IsClosed Then
                    objreader.Close()
                    objreader.Dispose()
                End If

                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If

            End Try

        End With

        Return objTaskModelList
    End Function

#End Region

#Region "InsertTaskModel Function"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : InsertTaskModel
    ' Intent : creates a new TaskModel entity in the 
    ' data store and returns the Id
    ' Return Type : Long
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Public Function InsertTaskModel(ByVal newTaskModel As TaskModel) As Long Implements ITaskModelDAL.InsertTaskModel
        ' True only when this call opened the transaction. It alone decides whether this method
        ' commits or rolls back, leaving an outer transaction to its owner.
        Dim blnPrivateTransaction As Boolean
        Dim intNewTaskModelId As Long = 0
        Dim objCommand As OracleCommand = Nothing
        ' An anonymous PL/SQL block is used so the RETURNING clause can hand the new IDTASKMODEL
        ' back through the output parameter :rID in the same round trip. IdTaskModel is not in the
        ' column list, so its value comes from the database.
        Dim strSQL As String = " DECLARE" _
                             & " id NUMBER(16);" _
                             & " BEGIN " _
                             & " INSERT INTO WOFL_TASKMODEL(Title, Description, IdTaskType, CreeLe, CreePar, modifiele, modifiepar, InactiveDate, COURRIELMANDATAIRE) VALUES (:Titre, :Description, :IdTaskType, :CreeLe, :CreePar, :Modifiele, :ModifiePar, :InactiveDate , :CourrielMandataire) returning IDTASKMODEL into :rID; END; "

        ' With no transaction in progress, this insert runs in its own. Otherwise it joins the
        ' caller's transaction and leaves commit or rollback to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With newTaskModel

                objCommand = New OracleCommand
                objCommand.CommandType = CommandType.Text
                objCommand.Connection = DataSourceConnection
                Session.BindToTransaction(objCommand)
                objCommand.CommandText = strSQL
                ' The parameters are added in another order than the placeholders (InactiveDate, CourrielMandataire).
                objCommand.BindByName = True

                ' Adds the parameters
                OracleCommon.AddParamToCommand(objCommand, "Titre", OracleDbType.Varchar2, .Titre)

                ' An empty or Nothing Description is stored as NULL, never as an empty string.
                If String.IsNullOrEmpty(.Description) Then
                    OracleCommon.AddParamToCommand(objCommand, "Description", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "Description", OracleDbType.Varchar2, .Description)
                End If

                ' An IdTaskType of 0 is stored as NULL. On read, a NULL type is not mapped and no
                ' TitreType lookup is made.
                If .IdTaskType = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IdTaskType", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IdTaskType", OracleDbType.Int64, .IdTaskType)
                End If


                ' This is called on the entity before CreerLe, CreerPar, ModifieLe and ModifiePar
                ' are read into parameters, so whatever it changes on them is what gets stored.
                ' Moving it below those lines would bind the earlier values.
                newTaskModel.ModifyDateCreeUserProperties()

                OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.TimeStamp, newTaskModel.CreerLe)
                OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, newTaskModel.CreerPar)
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, newTaskModel.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, newTaskModel.ModifiePar)
                ' The Boolean is stored as a character through GetCharFromBoolean; both mappers
                ' turn it back with SetBooleanFromChar.
                OracleCommon.AddParamToCommand(objCommand, "CourrielMandataire", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CourrielMandataire))

                ' Date.MinValue marks "no inactive date" and is stored as NULL. On read, a NULL
                ' column leaves InactiveDate unset.
                If .InactiveDate = Date.MinValue Then
                    OracleCommon.AddParamToCommand(objCommand, "InactiveDate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "InactiveDate", OracleDbType.TimeStamp, .InactiveDate)

                End If
            End With


            ' This output parameter receives the id from RETURNING ... INTO :rID. It is added
            ' last, after parameters whose order already differs from the SQL, which works because
            ' BindByName is set.
            Dim opCaseId As New OracleParameter
            opCaseId.OracleDbType = OracleDbType.Int64
            opCaseId.ParameterName = "rID"
            opCaseId.Direction = ParameterDirection.Output
            objCommand.Parameters.Add(opCaseId)

            objCommand.ExecuteNonQuery()

            ' The output value is converted to Long through its string form.
            intNewTaskModelId = Long.Parse(opCaseId.Value.ToString)

            ' The commit comes only after the id has been read, so a failure while reading it
            ' still rolls back a private transaction.
            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            ' Only a transaction opened here is rolled back; an outer one is left for its owner to
            ' handle after catching the DALException.
            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskModel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTaskModel") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return intNewTaskModelId

    End Function

#End Region

#Region "UpdateTaskModel Procedure"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : UpdateTaskModel
    ' Intent : updates an existing TaskModel in the 
    ' database
    ' Return Type : void
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Public Sub UpdateTaskModel(ByVal objTaskModel As TaskModel) Implements ITaskModelDAL.UpdateTaskModel
        Dim blnPrivateTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing
        ' The creation columns CreeLe and CreePar are left out, so an update never changes who
        ' created the row or when. The affected row count is not checked, so an IdTaskModel that
        ' matches nothing updates zero rows without error.
        Dim strSQL As String = "Update WOFL_TASKMODEL Set Title = :Titre, Description = :Description, IdTaskType = :IdTaskType, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, INACTIVEDATE=:InactiveDate, COURRIELMANDATAIRE=:CourrielMandataire where IdTaskModel = :IdTaskModel"

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' CreateOracleTextCommand builds the text command on the Session connection, but it
            ' still needs BindToTransaction on the next line to join the transaction.
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            With objTaskModel

                OracleCommon.AddParamToCommand(objCommand, "IdTaskModel", OracleDbType.Int64, .IdTaskModel)
                OracleCommon.AddParamToCommand(objCommand, "Titre", OracleDbType.Varchar2, .Titre)

                ' The NULL rules are the same as in InsertTaskModel: an empty Description, an
                ' IdTaskType of 0 and an InactiveDate of Date.MinValue are written as NULL, so
                ' clearing a value on the entity clears it in the row.
                If String.IsNullOrEmpty(.Description) Then
                    OracleCommon.AddParamToCommand(objCommand, "Description", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "Description", OracleDbType.Varchar2, .Description)
                End If

                If .IdTaskType = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IdTaskType", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IdTaskType", OracleDbType.Int64, .IdTaskType)
                End If

                ' Runs before ModifieLe and ModifiePar are read into parameters, so the values it
                ' sets on the entity are the ones written.
                objTaskModel.ModifyDateModifUserProperties()

                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, objTaskModel.ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, objTaskModel.ModifiePar)
                OracleCommon.AddParamToCommand(objCommand, "CourrielMandataire", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.CourrielMandataire))

                If .InactiveDate = Date.MinValue Then
                    OracleCommon.AddParamToCommand(objCommand, "InactiveDate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "InactiveDate", OracleDbType.TimeStamp, .InactiveDate)
                End If

            End With

            objCommand.ExecuteNonQuery()

            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskModel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTaskModel") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Sub

#End Region

#Region "DeleteTaskModel Procedure"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : DeleteTaskModel
    ' Intent : deletes a TaskModel record in the data
    ' store
    ' Return Type : void
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Public Sub DeleteTaskModel(ByVal IdTaskModel As Long) Implements ITaskModelDAL.DeleteTaskModel
        ' A delete goes ahead only after CanDeleteTaskModel accepts it. That check runs before any
        ' private transaction is opened, and its refusal reason becomes the CommandException
        ' message.
        Dim blnPrivateTransaction As Boolean

        ' validates if the object can be deleted
        Try

            ' CanDeleteTaskModel fills this ByRef with "SousTaches" or "Parent" when it refuses
            ' the delete; it stays empty otherwise.
            Dim TypeMsg As String = String.Empty

            If Not CanDeleteTaskModel(IdTaskModel, TypeMsg) Then
                Throw New Commun.Command.CommandException(TypeMsg)
            End If

        Catch ex As Exception
            ' A refusal is logged at Info level and rethrown as-is. Callers therefore get the
            ' CommandException, or whatever the check itself threw, rather than a new
            ' DALException.
            m_logger.Info("Destruction non valide d'une tâche modèle", ex)
            Throw

        End Try

        ' Verifie s'il y a une transaction privée
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' The private transaction starts only after validation has passed, so a refused delete
            ' never opens one.
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Dim objCommand As OracleCommand = Nothing

        Try

            ' Crée la commande
            objCommand = OracleCommon.CreateOracleTextCommand("DELETE WOFL_TASKMODEL WHERE IdTaskModel = :IdTaskModel", DataSourceConnection)

            ' Associe la commande à la transaction
            Session.BindToTransaction(objCommand)

            'add the parameters to the command object
            OracleCommon.AddParamToCommand(objCommand, "IdTaskModel", OracleDbType.Int64, IdTaskModel)

            ' Deletes only the WOFL_TASKMODEL row. The checks above find no link to a non-zero
            ' parent and no link where this model is the parent, but they do not look at a link
            ' from this model to parent 0.
            objCommand.ExecuteNonQuery()

            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If


        Catch ex As Exception

            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskModel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskModel") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Sub

#End Region

#Region "CanDeleteTaskModel Function"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : CanDeleteTaskModel
    ' Intent : validates if the data integrity is respected
    ' Return Type : Boolean
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Public Function CanDeleteTaskModel(ByVal IdTaskModel As Long, ByRef TypeMsg As String) As Boolean Implements ITaskModelDAL.CanDeleteTaskModel
        ' Runs two counts on WOFL_TASKMODELPARENT in order, and the second runs only if the first
        ' allowed the delete, so TypeMsg reports the first reason found. Example: a model linked
        ' under parent 5 gets "SousTaches", and the second count is never made.
        Dim canDelete As Boolean = True
        Dim objCommand As OracleCommand = Nothing

        If canDelete Then '  TaskModelParent
            ' Counts the links where this model is the child of a non-zero parent. Links to parent
            ' 0 are ignored, so they never block deletion.
            objCommand = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from WOFL_TASKMODELPARENT where idtaskmodel = :IdTaskModel and not idparent = 0", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "IdTaskModel", OracleDbType.Int64, IdTaskModel)
            ' count(*) always returns one row, so ExecuteScalar yields a number here. This first
            ' count is outside the Try below, so its errors reach the caller without the
            ' DALException wrapper.
            If CInt(objCommand.ExecuteScalar()) > 0 Then
                canDelete = False
                TypeMsg = "SousTaches"
            End If
            objCommand.Dispose()
        End If

        If canDelete Then '  TaskModelParent
            Try
                ' Counts the links where this model is the parent; any child at all blocks
                ' deletion.
                objCommand = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from WOFL_TASKMODELPARENT where IdParent = :IdTaskModel", DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "IdTaskModel", OracleDbType.Int64, IdTaskModel)
                If CInt(objCommand.ExecuteScalar()) > 0 Then
                    canDelete = False
                    TypeMsg = "Parent"
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteTaskModel'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteTaskModel") & ex.Message, ex)

            Finally
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If

            End Try
        End If
        ' True when neither count found a row; TypeMsg then keeps whatever value the caller passed
        ' in.
        Return canDelete
    End Function

#End Region


#Region "CreateTaskModelFromDataReader Function"

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : CreateTaskModelFromDataReader
    ' Return Type : TaskModel
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Private Function CreateTaskModelFromDataReader(ByRef objReader As OracleDataReader) As TaskModel
        ' Maps the eleven-column join layout: 0 IdTaskModel, 1 Title, 2 Description, 3 IdTaskType,
        ' 4 IdParent, 5 CreeLe, 6 CreePar, 7 ModifieLe, 8 ModifiePar, 9 InactiveDate, 10
        ' COURRIELMANDATAIRE. Index 0 is read without a NULL test, so the id column must hold a
        ' value. Any other NULL column leaves the property as the new TaskModel set it.
        Dim objTaskModel As New TaskModel

        With (objReader)

            objTaskModel.IdTaskModel = .GetInt64(0)

            If Not .IsDBNull(1) Then
                ' Text columns pass through EncodeString before reaching the entity; the flag at
                ' index 10 does too, before SetBooleanFromChar.
                objTaskModel.Titre = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objTaskModel.Description = EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objTaskModel.IdTaskType = .GetInt64(3)
            End If

            ' Index 4 is skipped here because it is the parent id, used only for TitreParent
            ' below.
            If Not .IsDBNull(5) Then
                objTaskModel.CreerLe = .GetDateTime(5)
            End If

            If Not .IsDBNull(6) Then
                objTaskModel.CreerPar = EncodeString(.GetString(6))
            End If

            If Not .IsDBNull(7) Then
                objTaskModel.ModifieLe = .GetDateTime(7)
            End If

            If Not .IsDBNull(8) Then
                objTaskModel.ModifiePar = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objTaskModel.InactiveDate = .GetDateTime(9)
            End If

            If Not .IsDBNull(10) Then
                objTaskModel.CourrielMandataire = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(10)))
            End If

        End With

        ' Each row with a type makes a TaskType.GetTaskType call on the same Session while this
        ' reader is still open, so a list of n typed rows means n extra lookups.
        If Not objReader.IsDBNull(3) Then
            objTaskModel.TitreType = TaskType.GetTaskType(Session, objTaskModel.IdTaskType).Titre
        End If

        If Not objReader.IsDBNull(4) Then
            ' A parent id of 0 gets no TitreParent; any other parent id is resolved through
            ' TaskModel.GetTaskModel, one call per row.
            If objReader.GetInt64(4) <> 0 Then objTaskModel.TitreParent = TaskModel.GetTaskModel(Session, objReader.GetInt64(4)).Titre
        End If

        Return objTaskModel

    End Function

    ' ----- ----- ----- ----- ----- ----- ----- -----
    ' Name : CreateTaskModelFromDataReaderSansParent
    ' Return Type : TaskModel
    ' ----- ----- ----- ----- ----- ----- ----- -----
    Private Function CreateTaskModelFromDataReaderSansParent(ByRef objReader As OracleDataReader) As TaskModel
        ' Maps the ten-column layout used by SQLFETCHTASKMODEL and every query without IdParent.
        ' Indices 4 to 9 sit one lower than in CreateTaskModelFromDataReader, and TitreParent is
        ' never set.
        Dim objTaskModel As New TaskModel

        With (objReader)

            objTaskModel.IdTaskModel = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objTaskModel.Titre = EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objTaskModel.Description = EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                objTaskModel.IdTaskType = .GetInt64(3)
            End If

            If Not .IsDBNull(4) Then
                objTaskModel.CreerLe = .GetDateTime(4)
            End If

            If Not .IsDBNull(5) Then
                objTaskModel.CreerPar = EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objTaskModel.ModifieLe = .GetDateTime(6)
            End If

            If Not .IsDBNull(7) Then
                objTaskModel.ModifiePar = EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                objTaskModel.InactiveDate = .GetDateTime(8)
            End If

            If Not .IsDBNull(9) Then
                objTaskModel.CourrielMandataire = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(9)))
            End If

        End With

        If Not objReader.IsDBNull(3) Then
            objTaskModel.TitreType = TaskType.GetTaskType(Session, objTaskModel.IdTaskType).Titre
        End If


        Return objTaskModel

    End Function

#End Region

    ''' <summary>
    ''' Adds one link row that makes IdTaskModel a child of IdParent, under the same
    ''' private-transaction rule as the other writes. This method does not check for an existing
    ''' identical pair.
    ''' </summary>
    Public Sub InsertTaskModelParent(ByVal newTaskModelParent As TaskModelParent) Implements ITaskModelDAL.InsertTaskModelParent
        Dim objCommand As OracleCommand = Nothing
        Dim blnPrivateTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Crée la commande
            objCommand = OracleCommon.CreateOracleTextCommand("INSERT INTO WOFL_TASKMODELPARENT (idtaskmodel, idparent) VALUES (:idtaskmodel, :idparent)", DataSourceConnection)
            ' Associe la commande à la transaction encours
            Session.BindToTransaction(objCommand)
            ' Ajoute les param
            OracleCommon.AddParamToCommand(objCommand, "idtaskmodel", OracleDbType.Int64, newTaskModelParent.IdTaskModel)
            OracleCommon.AddParamToCommand(objCommand, "idparent", OracleDbType.Int64, newTaskModelParent.IdParent)
            objCommand.ExecuteNonQuery()
            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskModelParent'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTaskModelParent") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Removes the one link identified by the pair (idTaskModel, idParent). If no row matches, the
    ''' delete affects nothing and no error is raised.
    ''' </summary>
    Public Sub DeleteTaskModelParent(ByVal idTaskModel As Long, ByVal idParent As Long) Implements ITaskModelDAL.DeleteTaskModelParent
        Dim objCommand As OracleCommand = Nothing
        Dim blnPrivateTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Crée la commande
            objCommand = OracleCommon.CreateOracleTextCommand("DELETE WOFL_TASKMODELPARENT WHERE idtaskmodel = :idtaskmodel and idparent = :idParent", DataSourceConnection)
            ' Associe la commande à la transaction encours
            Session.BindToTransaction(objCommand)
            ' Ajoute les param
            OracleCommon.AddParamToCommand(objCommand, "idtaskmodel", OracleDbType.Int64, idTaskModel)
            OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)

            objCommand.ExecuteNonQuery()


            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskModelParent'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskModelParent") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Returns the link rows whose parent is idParent, and an unknown parent gives an empty list.
    ''' Unlike the write methods, it opens no transaction of its own.
    ''' </summary>
    Public Function GetChildThisParent_TaskModelParent(ByVal idParent As Long) As Commun.SortableBindingList(Of TaskModelParent) Implements ITaskModelDAL.GetChildThisParent_TaskModelParent
        Dim objToReturn As New SortableBindingList(Of TaskModelParent)
        Dim obj As TaskModelParent = Nothing
        Dim cmd As OracleCommand = New OracleCommand
        Dim myReader As OracleDataReader = Nothing

        Try
            ' prepare command object
            cmd = OracleCommon.CreateOracleTextCommand("SELECT WOFL_TASKMODELPARENT.IdTaskModel, WOFL_TASKMODELPARENT.IdParent FROM WOFL_TASKMODELPARENT where WOFL_TASKMODELPARENT.IdParent = :IdParent", DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' add parameter
            OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, idParent)

            myReader = cmd.ExecuteReader
            While myReader.Read
                ' Columns are passed in select order, child id first and parent id second.
                obj = New TaskModelParent(myReader.GetInt64(0), myReader.GetInt64(1))
                objToReturn.Add(obj)
                obj.Dispose()
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetChildThisParent_TaskModelParent", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetChildThisParent_TaskModelParent") & ex.Message, ex)

        Finally
            If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                myReader.Close()
                myReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        Return objToReturn

    End Function

    ''' <summary>
    ''' Rewrites a link identified by its old pair (idTaskModel, idParent) to the new pair in one
    ''' statement. Parameters are added new pair first and then old pair, the same order as the
    ''' placeholders. Example: (7, 3, 7, 5) moves model 7 from parent 3 to parent 5. If no row
    ''' matches, nothing changes and no error is raised.
    ''' </summary>
    Public Sub UpdateTaskModelParent(ByVal idTaskModel As Long, ByVal idParent As Long, ByVal idTaskModelNew As Long, ByVal idParentNew As Long) Implements ITaskModelDAL.UpdateTaskModelParent
        Dim objCommand As OracleCommand = Nothing
        Dim blnPrivateTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnPrivateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Crée la commande
            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE WOFL_TASKMODELPARENT SET idtaskmodel = :idtaskmodelNew, idparent = :idParentNew WHERE idtaskmodel = :idtaskmodel and idparent = :idParent", DataSourceConnection)

            ' Associe la commande à la transaction encours
            Session.BindToTransaction(objCommand)

            ' Ajoute les param
            OracleCommon.AddParamToCommand(objCommand, "idTaskModelNew", OracleDbType.Int64, idTaskModelNew)
            OracleCommon.AddParamToCommand(objCommand, "idparentNew", OracleDbType.Int64, idParentNew)

            OracleCommon.AddParamToCommand(objCommand, "idTaskModel", OracleDbType.Int64, idTaskModel)
            OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)

            objCommand.ExecuteNonQuery()


            If blnPrivateTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception

            If blnPrivateTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskModelParent'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTaskModelParent") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Counts every link where idTaskModel is the child, including a link to parent 0, unlike the
    ''' first check in CanDeleteTaskModel.
    ''' </summary>
    Public Function GetTaskModelParentCount(ByVal idTaskModel As Long) As Long Implements ITaskModelDAL.GetTaskModelParentCount
        Dim result As Long
        Dim cmd As OracleCommand = New OracleCommand
        Dim myReader As OracleDataReader = Nothing

        Try
            ' prepare command object
            cmd = OracleCommon.CreateOracleTextCommand("SELECT Count(*) FROM WOFL_TASKMODELPARENT where IdTaskModel = :idTaskModel", DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' add parameter
            OracleCommon.AddParamToCommand(cmd, "idTaskModel", OracleDbType.Int64, idTaskModel)

            ' count(*) returns a single number even when nothing matches, so the result is 0
            ' rather than DBNull.
            result = CLng(cmd.ExecuteScalar)

        Catch ex As Exception
            m_logger.Error("Erreur GetTaskModelParentCount", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskModelParentCount") & ex.Message, ex)

        Finally
            If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                myReader.Close()
                myReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the parent id from one link row of idTaskModel, or 0 when it has none. If the model
    ''' has several parents, the query has no ORDER BY, so which parent is returned is not fixed.
    ''' </summary>
    Public Function GetTaskModelParentSingleLine(ByVal idTaskModel As Long) As Long Implements ITaskModelDAL.GetTaskModelParentSingleLine
        Dim result As Long
        Dim cmd As OracleCommand = New OracleCommand
        Dim myReader As OracleDataReader = Nothing

        Try
            ' prepare command object
            cmd = OracleCommon.CreateOracleTextCommand("SELECT idParent FROM WOFL_TASKMODELPARENT where idTaskModel = :idTaskModel", DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' add parameter
            OracleCommon.AddParamToCommand(cmd, "idTaskModel", OracleDbType.Int64, idTaskModel)
            myReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            ' With SingleRow the loop runs at most once, and result keeps its default of 0 when no
            ' row is read.
            While myReader.Read
                result = myReader.GetInt64(0)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetTaskModelParentSingleLine", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetTaskModelParentSingleLine") & ex.Message, ex)

        Finally
            If myReader IsNot Nothing AndAlso Not myReader.IsClosed Then
                myReader.Close()
                myReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        Return result
    End Function

End Class
