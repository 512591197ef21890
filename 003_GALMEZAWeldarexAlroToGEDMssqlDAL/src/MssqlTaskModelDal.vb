' Reads and writes task models and the parent links between them in a SQL Server database, and
' maps each result row to a GED.TaskModel or GED.TaskModelParent. Every command gets its
' connection from the session and is bound to the session's transaction. A write method opens its
' own transaction only when the session has none, and commits or rolls back only what it opened.
' Reads pick one of two private mappers, depending on whether the query joins WOFL_TASKMODELPARENT
' and adds the IdParent column. DeleteTaskModel runs CanDeleteTaskModel first and refuses the
' delete while any link still involves the model.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTaskModelDAL
    Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITaskModelDAL

#Region " Constantes "

    ''' <summary>
    ''' Shared prefix for every wrapped DAL error. {0} takes the method name and the inner
    ''' exception's message is appended after it. For example, "FetchTaskModel" gives "...execute
    ''' the 'FetchTaskModel' command on the Mssql data source: " followed by the message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute " & _
        "the '{0}' command on the Mssql data source: "

    Private Const SQLFETCHTASKMODEL As String = _
     "SELECT IdTaskModel, Title, Description, IdTaskType, CreeLe, CreePar, ModifieLe, ModifiePar, InactiveDate, COURRIELMANDATAIRE " & _
     "FROM WOFL_TASKMODEL"

#End Region

#Region " Champs "

    ''' <summary>
    ''' Shared by all instances of this class; each method logs its failure here before rethrowing.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

#End Region

#Region " Constructeur "

    Public Sub New()
        MyBase.new()
    End Sub

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Casts the session's connection to SqlConnection. DirectCast throws InvalidCastException if
    ''' the session holds any other connection type, so this DAL works only with a SQL Server
    ''' session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return DirectCast(Session.Connection, System.Data.SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region " ITaskModelDAL "


    ''' <summary>
    ''' Loads one task model by its id and throws RecordInexistantException when no row matches. The
    ''' row has no IdParent column, so it is mapped with the parent-less reader layout and
    ''' TitreParent stays unset.
    ''' </summary>
    Public Function FetchTaskModel(ByVal IdTaskModel As Long) As GED.TaskModel Implements ITaskModelDAL.FetchTaskModel

        Dim objTaskModel As New GED.TaskModel
        Dim objCmd As SqlClient.SqlCommand
        Dim objReader As SqlClient.SqlDataReader = Nothing


        Dim strSQL As String = _
            "SELECT IdTaskModel, Title, Description, IdTaskType, CreeLe, CreePar, ModifieLe, ModifiePar, InactiveDate, COURRIELMANDATAIRE " & _
            "FROM WOFL_TASKMODEL " & _
            "WHERE IdTaskModel = @ID"


        objCmd = New SqlClient.SqlCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection

        ' Binding must come after Connection is set, so the command joins any transaction already
        ' open on the session rather than running outside it.
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = strSQL

        'Définition des arguments de la requête
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "ID", SqlDbType.BigInt, IdTaskModel)

        ' Commands created before this Try raise errors unwrapped; only execution and mapping
        ' errors become DALException here.
        Try
            'Exécution de la requête
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

            ' SingleRow asks the provider for at most one row, so only the first match is ever
            ' mapped.
            If objReader.Read() Then
                objTaskModel = CreateTaskModelFromDataReaderSansParent(objReader)
            Else
                'Aucune info à retourner
                Throw New Commun.DAL.RecordInexistantException("Aucun enregistrement ne correspond à la tâche-modèle ID #" & CStr(IdTaskModel))
            End If

        Catch ex As Commun.DAL.RecordInexistantException
            ' Rethrown unwrapped so callers can tell a missing record apart from a database
            ' failure, which the next handler wraps in DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur FetchTaskModel", ex)
            Throw New Commun.DAL.DALException( _
              String.Format(ERRORMESSAGE, "FetchTaskModel") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        'Retour
        Return objTaskModel

    End Function

    ''' <summary>
    ''' Returns task models as a flat list. The parent filter applies only when idParent &gt; 0, or
    ''' when idParent = 0 and readFirstLevel is True; AndAlso binds tighter than OrElse, so the test
    ''' reads idParent &gt; 0 OrElse (idParent = 0 AndAlso readFirstLevel). In every other case,
    ''' including -1, 0 without readFirstLevel, and any value below -1, the whole table is returned.
    ''' </summary>
    Public Function FetchTaskModelList(ByVal idParent As Long, ByVal readFirstLevel As Boolean) As GED.TaskModelList Implements ITaskModelDAL.FetchTaskModelList
        Dim objTaskModelList As New GED.TaskModelList
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCmd As New SqlClient.SqlCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        ' Default query without IdParent; its columns match the layout
        ' CreateTaskModelFromDataReaderSansParent expects, with CreeLe at index 4.
        objCmd.CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " & _
                "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " & _
                "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE " & _
            "FROM WOFL_TASKMODEL"

        If idParent <> -1 Then
            ' Example: idParent = 5 swaps in the join below and returns only the children linked
            ' to parent 5. idParent = 0 with readFirstLevel = True returns the models linked to
            ' the top level through idparent 0.
            If idParent > 0 OrElse idParent = 0 AndAlso readFirstLevel Then
                ' This query inserts WOFL_TASKMODELPARENT.IdParent at column 4 and shifts the
                ' later columns by one, which is the layout CreateTaskModelFromDataReader reads.
                objCmd.CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " & _
                    "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODELPARENT.IdParent, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " & _
                    "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate, WOFL_TASKMODEL.COURRIELMANDATAIRE " & _
                    "FROM WOFL_TASKMODEL, WOFL_TASKMODELPARENT " & _
                    "where WOFL_TASKMODELPARENT.idtaskmodel = WOFL_TASKMODEL.IdTaskModel And WOFL_TASKMODELPARENT.idparent = " & idParent.ToString

            End If
        End If

        Try
            objReader = objCmd.ExecuteReader
            Do While objReader.Read
                ' -1 pour récupérer tous les enregistrements possible qui sont au premier niveau
                If idParent > 0 OrElse idParent = 0 AndAlso readFirstLevel Then
                    objTaskModelList.Add(CreateTaskModelFromDataReader(objReader))
                Else
                    objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objReader))
                End If

            Loop

        Catch ex As Exception
            m_logger.Error("Erreur FetchTaskModelList", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchTaskModelList") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then objCmd.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        ' An empty list is returned when nothing matches; this method never throws a not-found
        ' error.
        Return objTaskModelList
    End Function
    ' Methode qui recupere une liste de taskModels par leur titre
    Public Function FetchTaskModelListByTitre(titre As String, ByVal idParent As Long, ByVal readFirstLevel As Boolean) As GED.TaskModelList Implements ITaskModelDAL.FetchTaskModelListByTitre
        Dim objTaskModelList As New GED.TaskModelList
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCmd As New SqlClient.SqlCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " & _
                "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " & _
                "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate, WOFL_TASKMODEL.COURRIELMANDATAIRE " & _
            "FROM WOFL_TASKMODEL"
        objCmd.CommandText += " where lower(WOFL_TASKMODEL.Title) like @titre"
        ' Without wildcards, the search becomes a prefix match: "Weld" is sent as "weld%". If
        ' titre already contains % or _, it is sent as typed, so "a_c" matches any three-character
        ' title that starts with a and ends with c.
        If titre.IndexOfAny(New Char() {"%"c, "_"c}) = -1 Then
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "titre", SqlDbType.NVarChar, titre.ToLower() + "%")
        Else
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "titre", SqlDbType.NVarChar, titre.ToLower())
        End If
        If idParent <> -1 Then
            ' Same mapper rule as FetchTaskModelList; when true, the join query below adds the
            ' IdParent column at index 4.
            If idParent > 0 OrElse idParent = 0 AndAlso readFirstLevel Then
                ' This replaces the whole command text, dropping the title clause added above. The
                ' clause is appended again below; the @titre parameter bound above still serves it.
                objCmd.CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " & _
                    "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODELPARENT.IdParent, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " & _
                    "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE " & _
                    "FROM WOFL_TASKMODEL, WOFL_TASKMODELPARENT " & _
                    "where WOFL_TASKMODELPARENT.idtaskmodel = WOFL_TASKMODEL.IdTaskModel And WOFL_TASKMODELPARENT.idparent = " & idParent.ToString

                ' Re-applies the title filter to the join query, using the same @titre value bound
                ' above.
                objCmd.CommandText += " and lower(WOFL_TASKMODEL.Title) like @titre"
            End If
        End If

        Try
            objReader = objCmd.ExecuteReader
            Do While objReader.Read
                ' -1 pour récupérer tous les enregistrements possible qui sont au premier niveau
                If idParent > 0 OrElse idParent = 0 AndAlso readFirstLevel Then
                    objTaskModelList.Add(CreateTaskModelFromDataReader(objReader))
                Else
                    objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objReader))
                End If
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur FetchTaskModelListByTitre", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchTaskModelListByTitre") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then objCmd.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return objTaskModelList
    End Function

    ''' <summary>
    ''' Lists the task models of task-type level LLevel, ordered by title, that are available as
    ''' choices for idTaskModel. With idTaskModel = 0 the list keeps only models that appear as a
    ''' child in at least one link row. Otherwise it leaves out the model itself and its direct
    ''' children, so neither can be picked again under that model.
    ''' </summary>
    Public Function FetchTaskModelDDListAvailable(ByVal idTaskModel As Long, ByVal LLevel As Integer) As GED.TaskModelList Implements ITaskModelDAL.FetchTaskModelDDListAvailable
        Dim objTaskModelList As New GED.TaskModelList
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCmd As New SqlClient.SqlCommand

        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection

        Session.BindToTransaction(objCmd)
        ' This branch uses no @IdTaskModel parameter, so that parameter is added only in the Else
        ' branch; @LLevel is added after the If for both queries.
        If idTaskModel = 0 Then
            ' DISTINCT keeps a model from appearing twice through the join with WOFL_TASKTYPE. The
            ' IN subquery matches link rows with any parent, including 0.
            objCmd.CommandText = "SELECT Distinct WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate , WOFL_TASKMODEL.COURRIELMANDATAIRE FROM WOFL_TASKMODEL, WOFL_TASKTYPE where WOFL_TASKTYPE.LLevel = @LLevel and WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASKMODEL.IdTaskType and WOFL_TASKMODEL.IdTaskModel in (select distinct(WOFL_TASKMODELPARENT.idtaskmodel) from WOFL_TASKMODELPARENT) ORDER BY Title"
        Else
            ' Example: idTaskModel = 12 removes model 12 and every model linked with idparent 12.
            ' The same parameter feeds both the inequality test and the subquery.
            objCmd.CommandText = "SELECT WOFL_TASKMODEL.IdTaskModel, WOFL_TASKMODEL.Title, WOFL_TASKMODEL.Description, " & _
                "WOFL_TASKMODEL.IdTaskType, WOFL_TASKMODEL.CreeLe, WOFL_TASKMODEL.CreePar, WOFL_TASKMODEL.ModifieLe, " & _
                "WOFL_TASKMODEL.ModifiePar, WOFL_TASKMODEL.InactiveDate, WOFL_TASKMODEL.COURRIELMANDATAIRE " & _
                "FROM WOFL_TASKMODEL, WOFL_TASKTYPE where WOFL_TASKTYPE.LLevel = @LLevel and WOFL_TASKTYPE.IDTASKTYPE = WOFL_TASKMODEL.IdTaskType and not WOFL_TASKMODEL.IdTaskModel = @IdTaskModel and not WOFL_TASKMODEL.IdTaskModel in (select WOFL_TASKMODELPARENT.idtaskmodel from WOFL_TASKMODELPARENT where WOFL_TASKMODELPARENT.idparent = @IdTaskModel) ORDER BY Title"
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskModel", SqlDbType.BigInt, idTaskModel)
        End If

        Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "LLevel", SqlDbType.Int, LLevel)

        Try
            objReader = objCmd.ExecuteReader
            Do While objReader.Read
                ' Neither query selects IdParent, so every row uses the parent-less column layout.
                objTaskModelList.Add(CreateTaskModelFromDataReaderSansParent(objReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur FetchTaskModelDDListAvailable", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchTaskModelDDListAvailable") & ex.Message, ex)
        Finally
            If Not objCmd Is Nothing Then objCmd.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return objTaskModelList
    End Function

    Public Function InsertTaskModel(ByVal newTaskModel As GED.TaskModel) As Long Implements ITaskModelDAL.InsertTaskModel

        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean = False
        Dim newIdTaskModel As Long = 0
        Dim strSQL As String = _
        "INSERT INTO WOFL_TASKMODEL(Title, Description, IdTaskType, CreeLe, CreePar, modifiele, modifiepar, InactiveDate, COURRIELMANDATAIRE) " & _
        "VALUES (@Titre, @Description, @IdTaskType, @Creele, @CreePar, @Modifiele, @ModifiePar, @InactiveDate, @CourrielMandataire) " & _
        "SET @Id = SCOPE_IDENTITY()"

        ' Opens a local transaction only when the caller has none. createTransaction records
        ' ownership, so commit and rollback below touch only a transaction this method started.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        'Assignation des valeurs aux paramètres de la commandes
        'a partir des proprietes de l'objet
        Try

            objCmd = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)


            ' Declared as Output so the value set by SET @Id can be read back after
            ' ExecuteNonQuery.
            Dim outputParam As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
            outputParam.Direction = ParameterDirection.Output
            objCmd.Parameters.Add(outputParam)

            With newTaskModel

                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Titre", SqlDbType.VarChar, .Titre)

                ' Empty and Nothing descriptions are both stored as NULL, so on read-back
                ' Description stays at its default, not "".
                If String.IsNullOrEmpty(.Description) Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Description", SqlDbType.VarChar, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Description", SqlDbType.VarChar, .Description)
                End If
                ' 0 means no task type and is stored as NULL; the readers skip NULL, so IdTaskType
                ' reads back as 0.
                If .IdTaskType = 0 Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskType", SqlDbType.BigInt, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskType", SqlDbType.BigInt, .IdTaskType)
                End If
                ' Called before the creation and modification fields are read into parameters, so
                ' whatever it sets on the model is what gets written. Moving it below those lines
                ' would write the earlier values.
                .ModifyDateCreeUserProperties()
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Creele", SqlDbType.DateTime, .CreerLe)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Stored as a character through GetCharFromBoolean; the readers convert it back
                ' with SetBooleanFromChar.
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CourrielMandataire", SqlDbType.VarChar, Commun.Mssql.MssqlCommun.GetCharFromBoolean(.CourrielMandataire))

                ' Date.MinValue is the "no date" marker and is stored as NULL. The readers leave
                ' InactiveDate untouched on NULL, so the round trip keeps MinValue.
                If .InactiveDate = Date.MinValue Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, newTaskModel.InactiveDate)
                End If

            End With
            'Exécution de la commande
            objCmd.ExecuteNonQuery()

            ' Read only after execution, when the output value has been filled in. If the insert
            ' fails, this line is never reached and the error is wrapped below.
            newIdTaskModel = CLng(outputParam.Value)

            If createTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method opened; a caller's transaction is left for
            ' the caller to end.
            If createTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskModel'", ex)
            Throw New Commun.DAL.DALException( _
              String.Format(ERRORMESSAGE, "InsertTaskModel") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

        Return newIdTaskModel

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose IdTaskModel matches. CreeLe and CreePar are
    ''' not in the SET list, so the creation audit is kept. An id with no matching row changes
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub UpdateTaskModel(ByVal objTaskModel As GED.TaskModel) Implements ITaskModelDAL.UpdateTaskModel

        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean = False
        Dim strSQL As String = "Update WOFL_TASKMODEL Set " & _
        "Title = @Titre, " & _
        "Description = @Description, " & _
        "IdTaskType = @IdTaskType, " & _
        "MODIFIELE=@Modifiele, " & _
        "MODIFIEPAR=@ModifiePar, " & _
        "INACTIVEDATE=@InactiveDate , " & _
        "COURRIELMANDATAIRE=@CourrielMandataire " & _
        "where IdTaskModel = @IdTaskModel"

        ' Same ownership rule as InsertTaskModel: this method commits or rolls back only a
        ' transaction it started itself.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If


        'Assignation des valeurs aux paramètres de la commande
        'a partir des proprietes de l'objet
        Try

            objCmd = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            With objTaskModel
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskModel", SqlDbType.BigInt, .IdTaskModel)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Titre", SqlDbType.VarChar, .Titre)
                If String.IsNullOrEmpty(.Description) Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Description", SqlDbType.VarChar, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Description", SqlDbType.VarChar, .Description)
                End If
                If .IdTaskType = 0 Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskType", SqlDbType.BigInt, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskType", SqlDbType.BigInt, .IdTaskType)
                End If
                ' Runs before ModifieLe and ModifiePar are bound, so the values it sets are the
                ' ones written.
                .ModifyDateModifUserProperties()
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "CourrielMandataire", SqlDbType.VarChar, Commun.Mssql.MssqlCommun.GetCharFromBoolean(.CourrielMandataire))
                ' Date.MinValue clears the column to NULL, which is how a model is made active
                ' again.
                If .InactiveDate = Date.MinValue Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "InactiveDate", SqlDbType.DateTime, .InactiveDate)
                End If

            End With

            'Exécution de la commande
            objCmd.ExecuteNonQuery()


            If createTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If createTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskModel'", ex)
            Throw New Commun.DAL.DALException( _
              String.Format(ERRORMESSAGE, "UpdateTaskModel") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes one task model after CanDeleteTaskModel approves it. When refused, it throws
    ''' CommandException carrying "SousTaches" or "Parent", which the caller can use to choose a
    ''' message.
    ''' </summary>
    Public Sub DeleteTaskModel(ByVal IdTaskModel As Long) Implements ITaskModelDAL.DeleteTaskModel

        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean = False

        ' The check runs before this method opens any transaction, so a refusal leaves no
        ' transaction to roll back.
        Try
            'Vérifications préliminaires
            Dim strTypeMsg As String = String.Empty
            If Not CanDeleteTaskModel(IdTaskModel, strTypeMsg) Then
                Throw New Commun.Command.CommandException(strTypeMsg)
            End If
        Catch ex As Exception
            ' Logged at Info level and rethrown unwrapped, so a refusal or a check failure reaches
            ' the caller with its original type.
            m_logger.Info("Destruction non valide d'une tâche modèle", ex)
            Throw
        End Try

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If


        Try

            ' Only the WOFL_TASKMODEL row is deleted. A link row with idparent 0 passes the check
            ' and is not removed by this statement.
            objCmd = GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun.CreateMssqlTextCommand( _
                "DELETE WOFL_TASKMODEL WHERE IdTaskModel = @IdTaskModel", DataSourceConnection)
            Session.BindToTransaction(objCmd)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskModel", SqlDbType.BigInt, IdTaskModel)

            objCmd.ExecuteNonQuery()

            If createTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If createTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskModel'", ex)
            Throw New Commun.DAL.DALException( _
              String.Format(ERRORMESSAGE, "DeleteTaskModel") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when no link row ties the model to other models. On False, TypeMsg is set to
    ''' "SousTaches" when the model is linked as a child of a non-zero parent, or to "Parent" when
    ''' other models are linked under it. On True, TypeMsg is left as passed in.
    ''' </summary>
    Public Function CanDeleteTaskModel(ByVal IDTaskModel As Long, ByRef TypeMsg As String) As Boolean Implements ITaskModelDAL.CanDeleteTaskModel

        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim bEffacer As Boolean = True

        If bEffacer = True Then
            ' A link with idparent 0 is ignored here. Example: model 7 whose only link is (7, 0),
            ' and which is no one's parent, passes both checks and returns True.
            objCmd = GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun.CreateMssqlTextCommand( _
                "select count(*) as nbr from WOFL_TASKMODELPARENT where idtaskmodel = @IdTaskModel and not idparent = 0", DataSourceConnection)
            Session.BindToTransaction(objCmd)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskModel", SqlDbType.BigInt, IDTaskModel)
            ' This first query is outside any Try, so its failures reach the caller unwrapped;
            ' only the second query's failures become DALException.
            If CInt(objCmd.ExecuteScalar) > 0 Then
                bEffacer = False
                TypeMsg = "SousTaches"
            End If

            objCmd.Dispose()
        End If

        ' Runs only when the first check passed, so "SousTaches" takes precedence when both
        ' conditions hold.
        If bEffacer = True Then

            Try
                objCmd = GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun.CreateMssqlTextCommand( _
                "select count(*) as nbr from WOFL_TASKMODELPARENT where IdParent = @IdTaskModel", DataSourceConnection)
                Session.BindToTransaction(objCmd)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCmd, "IdTaskModel", SqlDbType.BigInt, IDTaskModel)
                If CInt(objCmd.ExecuteScalar) > 0 Then
                    bEffacer = False
                    TypeMsg = "Parent"
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteTaskModel'", ex)
                Throw New Commun.DAL.DALException( _
                  String.Format(ERRORMESSAGE, "CanDeleteTaskModel") & ex.Message, ex)
            Finally
                If objCmd IsNot Nothing Then objCmd.Dispose()
            End Try

        End If
        Return bEffacer
    End Function

#End Region

#Region " Méthodes privées "

    ''' <summary>
    ''' Maps a row from the join queries, where column 4 is IdParent and every later column sits one
    ''' index higher than in CreateTaskModelFromDataReaderSansParent. String columns go through
    ''' EncodeString from the base DAL. A NULL column leaves the model's default in place.
    ''' </summary>
    Private Function CreateTaskModelFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As GED.TaskModel
        Dim objTaskModel As New GED.TaskModel

        With objReader
            ' Read without a NULL check because the id column is expected on every row.
            objTaskModel.IdTaskModel = .GetInt64(0)
            If Not .IsDBNull(1) Then objTaskModel.Titre = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objTaskModel.Description = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objTaskModel.IdTaskType = .GetInt64(3)
            If Not .IsDBNull(5) Then objTaskModel.CreerLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then objTaskModel.CreerPar = EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objTaskModel.ModifieLe = .GetDateTime(7)
            If Not .IsDBNull(8) Then objTaskModel.ModifiePar = EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objTaskModel.InactiveDate = .GetDateTime(9)
            If Not .IsDBNull(10) Then objTaskModel.CourrielMandataire = Commun.Mssql.MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(10)))
        End With

        ' Makes one extra lookup per row through the session to fill the task type's title, and
        ' does so only when a type id is present.
        If Not objReader.IsDBNull(3) Then objTaskModel.TitreType = GED.TaskType.GetTaskType(Session, objTaskModel.IdTaskType).Titre
        ' Parent 0 marks the top level, so no parent title is looked up for it; any other parent
        ' costs one more load per row.
        If Not objReader.IsDBNull(4) AndAlso objReader.GetInt64(4) <> 0 Then objTaskModel.TitreParent = GED.TaskModel.GetTaskModel(Session, objReader.GetInt64(4)).Titre

        Return objTaskModel
    End Function

    ''' <summary>
    ''' Maps a row without the IdParent column. Index 4 is CreeLe and CourrielMandataire is at 9,
    ''' one index lower than in CreateTaskModelFromDataReader, and TitreParent is never filled.
    ''' </summary>
    Private Function CreateTaskModelFromDataReaderSansParent(ByRef objReader As SqlClient.SqlDataReader) As GED.TaskModel
        Dim objTaskModel As New GED.TaskModel

        With objReader
            objTaskModel.IdTaskModel = .GetInt64(0)
            If Not .IsDBNull(1) Then objTaskModel.Titre = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objTaskModel.Description = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objTaskModel.IdTaskType = .GetInt64(3)
            If Not .IsDBNull(4) Then objTaskModel.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then objTaskModel.CreerPar = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objTaskModel.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then objTaskModel.ModifiePar = EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objTaskModel.InactiveDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then objTaskModel.CourrielMandataire = Commun.Mssql.MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(9)))
        End With

        If Not objReader.IsDBNull(3) Then objTaskModel.TitreType = GED.TaskType.GetTaskType(Session, objTaskModel.IdTaskType).Titre

        Return objTaskModel
    End Function

#End Region

    ''' <summary>
    ''' Adds one link row, with IdParent 0 marking top level as elsewhere in this class. It follows
    ''' the same transaction ownership rule as the task model writes.
    ''' </summary>
    Public Sub InsertTaskModelParent(newTaskModelParent As GED.TaskModelParent) Implements ITaskModelDAL.InsertTaskModelParent
        Dim sqlcmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try

            sqlcmd = New SqlClient.SqlCommand
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Connection = DataSourceConnection

            Session.BindToTransaction(sqlcmd)

            sqlcmd.CommandText = "INSERT INTO WOFL_TASKMODELPARENT (idtaskmodel, idparent) VALUES (@idtaskmodel, @idparent)"

            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idtaskmodel", SqlDbType.BigInt, newTaskModelParent.IdTaskModel)
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idparent", SqlDbType.BigInt, newTaskModelParent.IdParent)

            sqlcmd.ExecuteNonQuery()
            If createTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If createTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskModelParent'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "InsertTaskModelParent") & ex.Message, ex)
        Finally
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the link only when both ids match, so other links of the same model or of the same
    ''' parent stay.
    ''' </summary>
    Public Sub DeleteTaskModelParent(idTaskModel As Long, idParent As Long) Implements ITaskModelDAL.DeleteTaskModelParent
        Dim sqlcmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If

        Try

            sqlcmd = New SqlClient.SqlCommand
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Connection = DataSourceConnection

            Session.BindToTransaction(sqlcmd)

            sqlcmd.CommandText = "DELETE WOFL_TASKMODELPARENT WHERE idtaskmodel = @idtaskmodel and idparent = @idParent"

            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idtaskmodel", SqlDbType.BigInt, idTaskModel)
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idparent", SqlDbType.BigInt, idParent)

            sqlcmd.ExecuteNonQuery()
            If createTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If createTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskModelParent'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteTaskModelParent") & ex.Message, ex)
        Finally
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns one TaskModelParent per link row whose parent is idParent, or an empty list when
    ''' there is none. Each row gives its child id first and its parent id second.
    ''' </summary>
    Public Function GetChildThisParent_TaskModelParent(ByVal idParent As Long) As Commun.SortableBindingList(Of GED.TaskModelParent) Implements ITaskModelDAL.GetChildThisParent_TaskModelParent
        Dim allChildTaskModelParents As New Commun.SortableBindingList(Of GED.TaskModelParent)
        Dim objChildTaskModelParent As GED.TaskModelParent = Nothing
        Dim objCommand As New SqlClient.SqlCommand
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Try
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = DataSourceConnection

            Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT WOFL_TASKMODELPARENT.IdTaskModel, WOFL_TASKMODELPARENT.IdParent " & _
                "FROM WOFL_TASKMODELPARENT " & _
                "where WOFL_TASKMODELPARENT.IdParent = @IdParent"
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idParent", SqlDbType.BigInt, idParent)

            objReader = objCommand.ExecuteReader
            Do While objReader.Read
                objChildTaskModelParent = New GED.TaskModelParent(objReader.GetInt64(0), objReader.GetInt64(1))
                allChildTaskModelParents.Add(objChildTaskModelParent)
                objChildTaskModelParent.Dispose()
            Loop

        Catch ex As System.Exception
            m_logger.Error("Erreur GetChildThisParent_TaskModelParent", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetChildThisParent_TaskModelParent") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return allChildTaskModelParents
    End Function

    ''' <summary>
    ''' Moves one link by rewriting both of its ids. The row is found by the old pair and given the
    ''' new pair. A pair with no matching row changes nothing.
    ''' </summary>
    Public Sub UpdateTaskModelParent(idTaskModel As Long, idParent As Long, idTaskModelNew As Long, idParentNew As Long) Implements ITaskModelDAL.UpdateTaskModelParent
        Dim sqlcmd As SqlClient.SqlCommand = Nothing
        Dim createTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            createTransaction = True
            Session.BeginTransaction()
        End If
        Try
            sqlcmd = New SqlClient.SqlCommand
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Connection = DataSourceConnection

            Session.BindToTransaction(sqlcmd)

            sqlcmd.CommandText = "UPDATE WOFL_TASKMODELPARENT SET idtaskmodel = @idtaskmodelNew, " & _
                                 "idparent = @idParentNew WHERE idtaskmodel = @idtaskmodel and idparent = @idParent"

            ' Bound by name, so the order in which these parameters are added does not have to
            ' follow their order in the SQL text.
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idTaskModelNew", SqlDbType.BigInt, idTaskModelNew)
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idparentNew", SqlDbType.BigInt, idParentNew)
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idTaskModel", SqlDbType.BigInt, idTaskModel)
            Commun.Mssql.MssqlCommun.AddParamToCommand(sqlcmd, "idParent", SqlDbType.BigInt, idParent)

            sqlcmd.ExecuteNonQuery()

            If createTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If createTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskModelParent'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateTaskModelParent") & ex.Message, ex)
        Finally
            If sqlcmd IsNot Nothing Then sqlcmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Counts every link row where the model is the child, including those with idparent 0. The
    ''' result is 0 when the model has no links.
    ''' </summary>
    Public Function GetTaskModelParentCount(ByVal idTaskModel As Long) As Long Implements ITaskModelDAL.GetTaskModelParentCount
        Dim objCommand As New SqlClient.SqlCommand
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim NbLignes As Long

        Try
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = DataSourceConnection

            Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT Count(*) FROM WOFL_TASKMODELPARENT where IdTaskModel = @idTaskModel"
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idTaskModel", SqlDbType.BigInt, idTaskModel)

            ' COUNT(*) always returns one row, so ExecuteScalar never gives Nothing here.
            NbLignes = CLng(objCommand.ExecuteScalar)

        Catch ex As System.Exception
            m_logger.Error("Erreur GetTaskModelParentCount", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetTaskModelParentCount") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return NbLignes
    End Function

    ''' <summary>
    ''' Returns the parent id of one link row for the model, or 0 when it has none. With several
    ''' links, which parent comes back depends on the row order the server returns, since the query
    ''' has no ORDER BY.
    ''' </summary>
    Public Function GetTaskModelParentSingleLine(ByVal idTaskModel As Long) As Long Implements ITaskModelDAL.GetTaskModelParentSingleLine
        Dim objCommand As New SqlClient.SqlCommand
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim idParent As Long

        Try
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = DataSourceConnection

            Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT idParent FROM WOFL_TASKMODELPARENT where idTaskModel = @idTaskModel"
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idTaskModel", SqlDbType.BigInt, idTaskModel)

            ' SingleRow limits the read to one row, so the loop below runs at most once and
            ' idParent keeps its default 0 when nothing matches.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)

            Do While objReader.Read
                idParent = objReader.GetInt64(0)
            Loop

        Catch ex As System.Exception
            m_logger.Error("Erreur GetTaskModelParentSingleLine", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetTaskModelParentSingleLine") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return idParent
    End Function

End Class
