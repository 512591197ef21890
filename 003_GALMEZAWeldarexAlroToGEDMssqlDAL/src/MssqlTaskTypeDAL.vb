' Reads and writes rows of the WOFL_TASKTYPE table as TaskType objects over the SQL Server
' connection held by the inherited Session, implementing ITaskTypeDAL. Every command goes through
' Session.BindToTransaction. The write methods open their own transaction only when the session
' has none, and commit or roll it back themselves, so they can also join a caller's wider
' transaction. The three SELECT statements list the same eleven columns in the same order because
' CreateTaskTypeFromDataReader maps them by ordinal. DeleteTaskType reads the row's level and, for
' levels below 3, asks CanDeleteTaskType whether removal is allowed before issuing the DELETE.
' Failures in the try blocks are logged and rethrown as DALException built from ERRORMESSAGE,
' while a missing record in FetchTaskType and a refused delete surface as their own exception
' types.
Imports System.Text
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTaskTypeDAL
    Inherits BaseDAL
    Implements ITaskTypeDAL

    ''' <summary>
    ''' Message template for DALException: {0} receives the method name, and each caller appends the
    ''' inner exception's message after the trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#Region "Member variables - Private methods"
    ''' <summary>
    ''' Shared by all instances; it records Error entries for failures and an Info entry when a
    ''' delete is refused.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region " ITaskTypeDAL Interface Members"

    ''' <summary>
    ''' Deletes one task type in three steps: read its LLEVEL, check deletability for levels below
    ''' 3, then delete. If no row matches or LLEVEL is NULL, ILLevel stays -1, the check is skipped
    ''' and the DELETE runs, affects no row and raises no error.
    ''' </summary>
    Public Sub DeleteTaskType(ByVal IdTaskType As Long) Implements ITaskTypeDAL.DeleteTaskType
        Dim beginTransaction As Boolean
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim dr As SqlDataReader = Nothing
        ' -1 means "level unknown"; real levels come from a decimal column converted with CInt.
        Dim ILLevel As Integer = -1

        Try
        cmd.CommandType = System.Data.CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT LLEVEL FROM WOFL_TASKTYPE WHERE IDTASKTYPE = @ID"
        MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, IdTaskType)
        dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
        If dr.Read Then
            If Not dr.IsDBNull(0) Then
                ILLevel = CInt(dr.GetDecimal(0))
            End If
        End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskType") & ex.Message, ex)
        Finally
        ' The reader must be closed here, before CanDeleteTaskType and the DELETE issue more
        ' commands on the same session connection, which cannot run another command while a reader
        ' is still open unless multiple active result sets are enabled.
        If Not cmd Is Nothing Then cmd.Dispose()
        If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        ' Example: a row at level 1 triggers CanDeleteTaskType(1, ...); a row at level 3 or higher
        ' is deleted with no check.
        If ILLevel <> -1 AndAlso ILLevel < 3 Then
            Try
                Dim TypeMsg As String = String.Empty
                ' TypeMsg stays empty unless CanDeleteTaskType sets it to "Unique", so the
                ' CommandException message can be empty.
                If Not CanDeleteTaskType(ILLevel, TypeMsg) Then
                    Throw New Commun.Command.CommandException(TypeMsg)
                End If
            Catch ex As Exception
                ' Both a refusal and any DALException from the check are logged at Info level and
                ' rethrown unchanged, so the DELETE below does not run.
                m_logger.Info("Destruction non valide d'un type de tâche", ex)
                Throw
            End Try
        End If

        ' A transaction is committed or rolled back here only if it was started here. When the
        ' caller already holds one, the delete joins it and the caller decides its outcome.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            beginTransaction = True
            Session.BeginTransaction()
        End If
        Try
            cmd = New System.Data.SqlClient.SqlCommand
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandText = "DELETE WOFL_TASKTYPE WHERE IDTASKTYPE = @ID"
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, IdTaskType)
            cmd.ExecuteNonQuery()

            If beginTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If beginTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskType") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the single row for IdTaskType as a TaskType. A missing row raises
    ''' RecordInexistantException, and the dedicated Catch rethrows it as is so the general Catch
    ''' does not wrap it in a DALException.
    ''' </summary>
    Public Function FetchTaskType(ByVal IdTaskType As Long) As TaskType Implements ITaskTypeDAL.FetchTaskType
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = System.Data.CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE WHERE IDTASKTYPE = @ID"
        MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, IdTaskType)
        Try
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If dr.Read Then
                Return CreateTaskTypeFromDataReader(dr)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au type de tâche ID #" & IdTaskType)
            End If
        Catch exRecordInexistant As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error(String.Format(ERRORMESSAGE, "FetchTaskType") & ex.Message, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskType") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns every row of WOFL_TASKTYPE in the order the reader yields them, since the query has
    ''' no ORDER BY. An empty table yields an empty list rather than an error.
    ''' </summary>
    Public Function FetchTaskTypeList() As TaskTypeList Implements ITaskTypeDAL.FetchTaskTypeList
        Dim ObjList As New TaskTypeList
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHTASKTYPE
        Try
            dr = cmd.ExecuteReader()
            While dr.Read()
                ObjList.Add(CreateTaskTypeFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaskTypeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSTaskTypeList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try

        Return ObjList
    End Function

    ''' <summary>
    ''' Inserts the task type and writes the new identity back into NewTaskType.Id. The returned
    ''' object is the same instance that was passed in.
    ''' </summary>
    Public Function InsertTaskType(ByVal NewTaskType As TaskType) As TaskType Implements ITaskTypeDAL.InsertTaskType
        Dim cmd As New SqlCommand
        Dim beginTransaction As Boolean
        Dim param As SqlParameter

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            beginTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With NewTaskType
                cmd.CommandType = System.Data.CommandType.Text
                cmd.Connection = DataSourceConnection
                Session.BindToTransaction(cmd)
                ' SCOPE_IDENTITY() runs in the same batch as the INSERT, so it returns the
                ' identity generated by this INSERT rather than one produced in another scope. The
                ' value comes back through the output parameter added below.
                cmd.CommandText = "INSERT INTO WOFL_TASKTYPE " & _
                "(TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE) " & _
               "VALUES (@Titre, @Description, @Creele, @CreePar, @Modifiele, @ModifiePar, @LLevel, @RequisTransmitDate, @GenerCompletedDate, @AllowReference) SET @IdTaskType = SCOPE_IDENTITY()"
                MssqlCommun.AddParamToCommand(cmd, "Titre", SqlDbType.VarChar, .Titre)
                MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, .Description)
                ' Called before the creation and modification fields are read into parameters, so
                ' any values it assigns to them are the ones stored.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(cmd, "LLevel", SqlDbType.Int, .LLevel)
                ' The three flag fields are sent as VarChar; CreateTaskTypeFromDataReader reads
                ' them back as single characters.
                MssqlCommun.AddParamToCommand(cmd, "RequisTransmitDate", SqlDbType.VarChar, .TransmittedDateRequired)
                MssqlCommun.AddParamToCommand(cmd, "GenerCompletedDate", SqlDbType.VarChar, .GenerateCompletedDate)
                MssqlCommun.AddParamToCommand(cmd, "AllowReference", SqlDbType.VarChar, .AllowReference)
                param = New SqlParameter("@IdTaskType", SqlDbType.BigInt)
                param.Direction = ParameterDirection.Output
                cmd.Parameters.Add(param)
                cmd.ExecuteNonQuery()
                ' The output parameter holds its value only once ExecuteNonQuery has completed.
                NewTaskType.Id = CLng(param.Value)
            End With
            If beginTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If beginTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTaskType") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return NewTaskType
    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row matching ObjTaskType.Id, leaving CREELE and
    ''' CREEPAR untouched. The affected row count is not checked, so an Id with no row completes
    ''' without error.
    ''' </summary>
    Public Sub UpdateTaskType(ByVal ObjTaskType As GED.TaskType) Implements ITaskTypeDAL.UpdateTaskType
        Dim cmd As SqlCommand = Nothing
        Dim beginTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            beginTransaction = True
            Session.BeginTransaction()
        End If
        Try
            cmd = New SqlCommand
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Connection = DataSourceConnection
            Session.BindToTransaction(cmd)
            cmd.CommandText = "UPDATE WOFL_TASKTYPE " & _
                " SET TITLE = @Titre, " & _
                "DESCRIPTION = @Description, " & _
                "MODIFIELE=@Modifiele, " & _
                "MODIFIEPAR=@ModifiePar, " & _
                "LLEVEL=@LLevel, " & _
                "REQUISTRANSMITDATE=@RequisTransmitDate, " & _
                "GENERCOMPLETEDDATE=@GenerCompletedDate, " & _
                "ALLOWREFERENCE=@AllowReference " & _
                "WHERE IDTASKTYPE = @Id"
            MssqlCommun.AddParamToCommand(cmd, "Titre", SqlDbType.VarChar, ObjTaskType.Titre)
            MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, ObjTaskType.Description)
            ' Runs before the Modifiele and ModifiePar parameters are built, so any values it sets
            ' are the ones written.
            ObjTaskType.ModifyDateModifUserProperties()
            MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, ObjTaskType.ModifieLe)
            MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, ObjTaskType.ModifiePar)
            MssqlCommun.AddParamToCommand(cmd, "LLevel", SqlDbType.Int, ObjTaskType.LLevel)
            MssqlCommun.AddParamToCommand(cmd, "RequisTransmitDate", SqlDbType.VarChar, ObjTaskType.TransmittedDateRequired)
            MssqlCommun.AddParamToCommand(cmd, "GenerCompletedDate", SqlDbType.VarChar, ObjTaskType.GenerateCompletedDate)
            MssqlCommun.AddParamToCommand(cmd, "AllowReference", SqlDbType.VarChar, ObjTaskType.AllowReference)

            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, ObjTaskType.Id)
            cmd.ExecuteNonQuery()

            If beginTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If beginTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTaskType") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the task types whose LLEVEL equals LLevel, or an empty list when none match. The
    ''' level is passed as a BigInt parameter.
    ''' </summary>
    Public Function FetchTaskTypeListLLevel(ByVal LLevel As Integer) As GED.TaskTypeList Implements ITaskTypeDAL.FetchTaskTypeListLLevel
        Dim ObjList As New TaskTypeList
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE WHERE LLEVEL = @LLevel"

        MssqlCommun.AddParamToCommand(cmd, "LLevel", SqlDbType.BigInt, LLevel)
        Try
            dr = cmd.ExecuteReader()
            While dr.Read
                ObjList.Add(CreateTaskTypeFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au Type de tâche LLevel #" & LLevel)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskTypeListLLevel") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return ObjList
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Maps the current reader row to a new TaskType using fixed ordinals 0 to 10, which must
    ''' follow the column order of every SELECT in this class. IDTASKTYPE is read unconditionally as
    ''' a 64-bit integer. Every other column is copied only when it is not NULL, so NULL columns
    ''' leave the TaskType's default values.
    ''' </summary>
    Private Function CreateTaskTypeFromDataReader(ByRef objReader As SqlDataReader) As TaskType
        Dim objTaskType As New TaskType
        With objReader
            objTaskType.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then
                objTaskType.Titre = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                objTaskType.Description = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                objTaskType.CreerLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                objTaskType.CreerPar = EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                objTaskType.ModifieLe = .GetDateTime(5)
            End If
            If Not .IsDBNull(6) Then
                objTaskType.ModifiePar = EncodeString(.GetString(6))
            End If
            If Not .IsDBNull(7) Then
                ' LLEVEL is read as decimal and converted with CInt, which rounds halves to even:
                ' a stored 2.5 becomes 2.
                objTaskType.LLevel = CInt(.GetDecimal(7))

            End If
            If Not .IsDBNull(8) Then
                ' CChar keeps only the first character of the string, so a stored "YES" becomes
                ' 'Y'.
                objTaskType.TransmittedDateRequired = CChar(EncodeString(.GetString(8)))
            End If
            If Not .IsDBNull(9) Then
                objTaskType.GenerateCompletedDate = CChar(EncodeString(.GetString(9)))
            End If
            If Not .IsDBNull(10) Then
                ' Unlike the other text columns, ALLOWREFERENCE is not passed through
                ' EncodeString.
                objTaskType.AllowReference = CChar(CStr(.GetSqlString(10)))
            End If
        End With
        Return objTaskType
    End Function
#End Region

#Region "Constantes"
    Private Const SQLFETCHTASKTYPE As String = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Casts the session's connection to SqlConnection; every command in this class runs on this
    ''' shared connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Decides whether a task type at level LLevel may be deleted. It is allowed when no task type
    ''' exists at LLevel + 1, or, when some do, when more than one task type exists at LLevel.
    ''' Example: LLevel = 1 with two rows at level 2 and one at level 1 gives False and TypeMsg =
    ''' "Unique"; with three rows at level 1 it gives True. TypeMsg is assigned only in that
    ''' refusing case.
    ''' </summary>
    Public Function CanDeleteTaskType(ByVal LLevel As Integer, ByRef TypeMsg As String) As Boolean Implements ITaskTypeDAL.CanDeleteTaskType
        Dim IsOk As Boolean = True
        Dim cmd As SqlCommand = Nothing

        ' IsOk is always True at this point, so the child count always runs.
        If IsOk Then
            Try
            'check if childs
            cmd = MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from WOFL_TASKTYPE where LLevel = @LLevel", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "LLevel", SqlDbType.Int, LLevel + 1)
            ' This first count has no Catch, so a failure here reaches the caller unwrapped
            ' rather than as a DALException.
            If CInt(cmd.ExecuteScalar()) > 0 Then IsOk = False
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If

        If IsOk = False Then
            Try
                cmd = MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from WOFL_TASKTYPE where LLevel = @LLevel", DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "LLevel", SqlDbType.BigInt, LLevel)
                ' When called from DeleteTaskType, the row about to be deleted is still counted,
                ' so a count above one means another task type remains at this level.
                If CInt(cmd.ExecuteScalar()) > 1 Then
                    IsOk = True
                Else
                    'Reste 0 or 1
                    IsOk = False
                    TypeMsg = "Unique"
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteTaskType'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteTaskType") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If

        Return IsOk
    End Function
End Class
