' Reads, inserts, updates and deletes rows of the WOFL_TASKTYPE Oracle table and maps them to and
' from TaskType objects. Every command runs on the connection held by the inherited Session and is
' bound to that session's current transaction. Each writing method opens a transaction only when
' none is running, and commits or rolls back only a transaction it opened itself. Every read
' passes through CreateTaskTypeFromDataReader, which depends on the fixed column order shared by
' all the SELECT statements here. DeleteTaskType first reads the row's level and, for levels below
' 3, asks CanDeleteTaskType whether the row is the only one at its level while rows exist at the
' next level.
Imports System.Collections.ObjectModel
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess


Public Class OracleTaskTypeDAL
    Inherits BaseDAL
    Implements ITaskTypeDAL

#Region " Constants "

    ''' <summary>
    ''' Template for the DALException messages. {0} receives the method name, and the caught
    ''' exception's message is appended after the trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

#End Region

#Region " SQL Instructions & Commands "

    ''' <summary>
    ''' The column order here is the order CreateTaskTypeFromDataReader reads by index, from 0 =
    ''' IDTASKTYPE to 10 = ALLOWREFERENCE. The inline SELECTs in FetchTaskType and
    ''' FetchTaskTypeListLLevel repeat this list and must keep the same order.
    ''' </summary>
    Private Const SQLFETCHTASKTYPE As String = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE"

#End Region

#Region " Attributes & Properties "

    ''' <summary>
    ''' Shared, so one logger serves every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    'La propriété ci-dessous retourne la connexion à la base de donnée.
    Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
        Get
            ' CType throws InvalidCastException when the session holds a connection of any other
            ' type, so every method here needs a session opened on an ODP.NET OracleConnection.
            Return CType(Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Supprime le type de tâche dont l'identifiant est passé en paramètre
    ''' </summary>
    ''' <param name="IdTaskType">Identifiant du type de tâche à supprimer</param>
    ''' <remarks>Pour supprimer un type de tâche, il vous faut spécifier un identifiant (IdTaskType) valide</remarks>
    Public Sub DeleteTaskType(ByVal IdTaskType As Long) Implements ITaskTypeDAL.DeleteTaskType

        Dim transactionStartedHere As Boolean
        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        'Cette var servira lors du contrôle de suppression du dernier record d'un Level
        Dim LLevel As Integer = -1

        ' The level is read before any transaction is opened by this method. A missing row or a
        ' null LLEVEL leaves LLevel at -1, which skips the deletion check below.
        Try
        objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT LLEVEL FROM WOFL_TASKTYPE WHERE IDTASKTYPE = :ID"
        AddParamToCommand(objCmd, "ID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, IdTaskType)

        objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
        If objReader.Read() AndAlso Not objReader.IsDBNull(0) Then
            LLevel = objReader.GetInt32(0)
        End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskType") + ex.Message, ex)
        Finally
        ' This cleanup runs whether or not the read succeeded. objCmd is disposed here and then
        ' replaced by a new command for the DELETE.
        If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
            objReader.Close()
            objReader.Dispose()
        End If
        If Not objCmd Is Nothing Then
            objCmd.Dispose()
        End If
        End Try

        ' The check runs only for a found level below 3. For example, LLevel 2 makes
        ' CanDeleteTaskType count rows at level 3. A row at level 3 or higher is deleted without
        ' any check.
        If LLevel <> -1 AndAlso LLevel < 3 Then
            Try
                Dim TypMsg As String = String.Empty
                If Not Me.CanDeleteTaskType(LLevel, TypMsg) Then
                    ' CanDeleteTaskType returns False only after setting its message to "Unique",
                    ' so this CommandException always carries that text.
                    Throw New CommandException(TypMsg)
                End If
            Catch ex As Exception
                ' Logged at Info level and rethrown unchanged. The caller therefore receives the
                ' CommandException itself, or whatever exception the check raised, rather than a
                ' DALException.
                m_logger.Info("Destruction non valide d'un type de tâche", ex)
                Throw
            End Try
        End If

        ' Let's open a transaction if there's none running right now
        If Session.TransactionState() = DALSession.TransactionStates.NoTransaction Then
            ' transactionStartedHere is True only when this method began the transaction. Commit and
            ' rollback happen only then; otherwise the caller's transaction is left for the
            ' caller to end.
            transactionStartedHere = True
            ' This is opened outside the Try below, so a failure in BeginTransaction reaches the
            ' caller without being logged or wrapped.
            Session.BeginTransaction()
        End If

        Try
            objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.CommandText = "DELETE WOFL_TASKTYPE WHERE IDTASKTYPE = :ID"
            AddParamToCommand(objCmd, "ID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, IdTaskType)
            ' The affected row count is not checked. An Id with no matching row deletes nothing
            ' and the method returns normally.
            objCmd.ExecuteNonQuery()

            ' Let's commit our transaction if it has been opened by us
            If transactionStartedHere = True Then Session.CommitTransaction()

        Catch ex As Exception
            ' If we've opened a transaction and we are here, it is time to rollback
            If transactionStartedHere = True Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaskType") + ex.Message, ex)

        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Cette méthode retourne un objet TaskType
    ''' </summary>
    ''' <param name="IdTaskType">Identifiant du type de tâche à retourner</param>
    ''' <returns>Un objet TaskType</returns>
    ''' <remarks>
    ''' Pour retourner un objet TaskType, il vous faut spécifier un identifiant (IdTaskType) valide
    ''' </remarks>
    ''' <exception cref="RecordInexistantException">Lancée lorsqu'aucun enregistrement ne correspond
    ''' à l'identifiant renseigné</exception>
    Public Function FetchTaskType(ByVal IdTaskType As Long) As TaskType Implements ITaskTypeDAL.FetchTaskType

        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing

        ' The command is built before the Try. An exception while building it, such as the
        ' connection cast failing, propagates without being logged or wrapped in a DALException.
        objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE WHERE IDTASKTYPE = :ID"
        AddParamToCommand(objCmd, "ID", Global.Oracle.DataAccess.Client.OracleDbType.Int64, IdTaskType)

        Try
            ' With SingleRow, only the first matching row is read.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

            If objReader.Read() Then
                Return CreateTaskTypeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au type de tâche ID #" & IdTaskType)
            End If

        Catch ex As RecordInexistantException
            ' This Catch comes before the general one, so a missing id reaches the caller as
            ' RecordInexistantException, while data-source failures arrive as DALException.
            Throw

        Catch ex As Exception
            m_logger.Error(String.Format(ERRORMESSAGE, "FetchTaskType") + ex.Message, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskType") + ex.Message, ex)

        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
                objCmd = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Retourne une collection d'objet TaskType
    ''' </summary>
    ''' <returns>Un objet TaskTypeList</returns>
    Public Function FetchTaskTypeList() As TaskTypeList Implements ITaskTypeDAL.FetchTaskTypeList

        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        ' Created before the query, so an empty table yields an empty list rather than Nothing.
        Dim retVal As New TaskTypeList

        objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        ' The statement has no ORDER BY, so the list keeps whatever row order Oracle returns.
        objCmd.CommandText = SQLFETCHTASKTYPE

        Try
            objReader = objCmd.ExecuteReader()

            While objReader.Read()
                retVal.Add(CreateTaskTypeFromDataReader(objReader))
            End While

            Return retVal

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaskTypeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskTypeList") + ex.Message, ex)

        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
                objCmd = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Insère un nouveau type de tâche dans la collection
    ''' </summary>
    ''' <param name="NewTaskType">représente le nouveau type de tâche à insérer</param>
    Public Function InsertTaskType(ByVal NewTaskType As TaskType) As TaskType Implements ITaskTypeDAL.InsertTaskType

        Dim transactionStartedHere As Boolean
        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        ' An anonymous PL/SQL block whose INSERT ... RETURNING writes the generated IDTASKTYPE
        ' into the output parameter :rID, so the new key comes back in the same round trip. The
        ' parameters below are added in the same order as the placeholders, with rID added last.
        Const Sql As String = " DECLARE id NUMBER(16); " & _
        "BEGIN " & _
        " INSERT INTO WOFL_TASKTYPE (TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, " & _
        "REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE) VALUES (:Title, :Description, :Creele, :CreePar, :Modifiele, :ModifiePar, :LLevel, " & _
        ":RequisTransmitDate, :GenerCompletedDate, :AllowReference) returning IDTASKTYPE into :rID; END; "

        ' Let's open a transaction if there's none running right now
        If Session.TransactionState() = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            With NewTaskType
                objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection
                Session.BindToTransaction(objCmd)
                objCmd.CommandText = Sql
                AddParamToCommand(objCmd, "Title", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Titre)
                AddParamToCommand(objCmd, "Description", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description)
                ' This is called before CreerLe, CreerPar, ModifieLe and ModifiePar are read for
                ' binding. Whatever it sets on the object is therefore what gets stored. Moving it
                ' below those bindings would store the values the object held beforehand.
                .ModifyDateCreeUserProperties()
                AddParamToCommand(objCmd, "Creele", Global.Oracle.DataAccess.Client.OracleDbType.TimeStamp, .CreerLe)
                AddParamToCommand(objCmd, "CreePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .CreerPar)
                AddParamToCommand(objCmd, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.TimeStamp, .ModifieLe)
                AddParamToCommand(objCmd, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .ModifiePar)

                AddParamToCommand(objCmd, "LLevel", Global.Oracle.DataAccess.Client.OracleDbType.Int16, .LLevel)
                ' The three flag columns are bound as text. CreateTaskTypeFromDataReader reads
                ' each one back as a single character.
                AddParamToCommand(objCmd, "RequisTransmitDate", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .TransmittedDateRequired)
                AddParamToCommand(objCmd, "GenerCompletedDate", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .GenerateCompletedDate)
                AddParamToCommand(objCmd, "AllowReference", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .AllowReference)


            End With

            'Récupération de l'Id du TaskType inséré:
            Dim objOraParam As New Global.Oracle.DataAccess.Client.OracleParameter
            objOraParam.OracleDbType = Global.Oracle.DataAccess.Client.OracleDbType.Int64
            objOraParam.ParameterName = "rID"
            ' Output direction lets the provider fill Value after ExecuteNonQuery. ToString
            ' followed by Int64.Parse turns the returned number into a Long, for example 42
            ' becomes "42" and then 42L.
            objOraParam.Direction = ParameterDirection.Output
            objCmd.Parameters.Add(objOraParam)
            objCmd.ExecuteNonQuery()
            ' The Id is assigned before the commit. If the commit then throws, the object already
            ' carries the new Id while the transaction is rolled back and a DALException is
            ' raised.
            NewTaskType.Id = Int64.Parse(objOraParam.Value.ToString())

            ' Let's commit our transaction if it has been opened by us
            If transactionStartedHere = True Then Session.CommitTransaction()
        Catch ex As Exception
            ' If we've opened a transaction and we are here, it is time to rollback
            If transactionStartedHere = True Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertTaskType") + ex.Message, ex)

        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

        End Try
        ' The same instance that was passed in is returned, now carrying the generated Id.
        Return NewTaskType
    End Function

    ''' <summary>
    ''' Met à jour les propriétés d'un type de tâche
    ''' </summary>
    ''' <param name="ObjTaskType">objet TaskType à modifié</param>
    Public Sub UpdateTaskType(ByVal ObjTaskType As TaskType) Implements ITaskTypeDAL.UpdateTaskType
        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim transactionStartedHere As Boolean

        ' Let's open a transaction if there's none running right now
        If Session.TransactionState() = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            With ObjTaskType
                objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection
                Session.BindToTransaction(objCmd)
                ' CREELE and CREEPAR are not in the SET list, so the creation stamp written by
                ' InsertTaskType is kept. The row is matched on IDTASKTYPE, and a missing Id
                ' updates zero rows without raising any error.
                objCmd.CommandText = "UPDATE WOFL_TASKTYPE SET TITLE=:Titre, DESCRIPTION=:Description, " & _
                   "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, " & _
                   "LLEVEL=:LLevel, REQUISTRANSMITDATE=:RequisTransmitDate, GENERCOMPLETEDDATE=:GenerCompletedDate, ALLOWREFERENCE=:AllowReference WHERE IDTASKTYPE=:Id"
                AddParamToCommand(objCmd, "Title", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Titre)
                AddParamToCommand(objCmd, "Description", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .Description)
                ' This must run before ModifieLe and ModifiePar are bound, for the same reason
                ' ModifyDateCreeUserProperties runs first in InsertTaskType.
                .ModifyDateModifUserProperties()
                AddParamToCommand(objCmd, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.TimeStamp, .ModifieLe)
                AddParamToCommand(objCmd, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .ModifiePar)
                AddParamToCommand(objCmd, "LLevel", Global.Oracle.DataAccess.Client.OracleDbType.Int16, .LLevel)
                AddParamToCommand(objCmd, "RequisTransmitDate", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .TransmittedDateRequired)
                AddParamToCommand(objCmd, "GenerCompletedDate", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .GenerateCompletedDate)
                AddParamToCommand(objCmd, "AllowReference", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, .AllowReference)
                ' The Id is bound last, matching the position of its placeholder at the end of the
                ' statement.
                AddParamToCommand(objCmd, "Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, .Id)
                objCmd.ExecuteNonQuery()

            End With

            ' Let's commit our transaction if it has been opened by us
            If transactionStartedHere = True Then Session.CommitTransaction()
        Catch ex As Exception
            ' If we've opened a transaction and we are here, it is time to rollback
            If transactionStartedHere = True Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaskType'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTaskType") + ex.Message, ex)

        Finally
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Retourne une collection d'objet TaskType
    ''' </summary>
    ''' <returns>Un objet TaskTypeList</returns>
    Public Function FetchTaskTypeListLLevel(ByVal LLevel As Integer) As TaskTypeList Implements ITaskTypeDAL.FetchTaskTypeListLLevel

        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim objReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        ' Created before the query, so a level with no rows returns an empty list instead of
        ' throwing.
        Dim retVal As New TaskTypeList

        objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
        objCmd.CommandType = CommandType.Text
        m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel avant cmd.Connection")
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        ' Uses the same column list and order as SQLFETCHTASKTYPE, with a filter on the level.
        objCmd.CommandText = "SELECT IDTASKTYPE, TITLE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, LLEVEL, REQUISTRANSMITDATE, GENERCOMPLETEDDATE, ALLOWREFERENCE FROM WOFL_TASKTYPE WHERE LLevel = :LLevel"
        m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel cmd.CommandText = " & objCmd.CommandText.ToString())
        AddParamToCommand(objCmd, "LLevel", Global.Oracle.DataAccess.Client.OracleDbType.Int64, LLevel)

        Try
            m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel avant cmd.ExecuteReader()")
            ' The Debug lines around this call trace the progress of the query only when debug
            ' logging is enabled.
            objReader = objCmd.ExecuteReader()
            m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel après cmd.ExecuteReader()")

            While objReader.Read()
                m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel avant retVal.Add")
                retVal.Add(CreateTaskTypeFromDataReader(objReader))
                m_logger.Debug("OracleTaskTypetDAL.vb : Function FetchTaskTypeListLevel après retVal.Add")
            End While

            Return retVal

        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au Type de tâche LLevel #" & LLevel)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaskTypeListLLevel") + ex.Message, ex)


        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCmd Is Nothing Then
                objCmd.Dispose()
                objCmd = Nothing
            End If
        End Try

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Maps the reader's current row by column position, so the caller must already have called
    ''' Read and received True. Index 0 (the key) is read without a null check. Every other column
    ''' is assigned only when it is not null, so a null column leaves that property as a new
    ''' TaskType holds it.
    ''' </summary>
    Private Function CreateTaskTypeFromDataReader(ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As TaskType

        Dim retVal As New TaskType
        With objReader
            retVal.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then retVal.Titre = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then retVal.Description = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then retVal.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then retVal.CreerPar = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then retVal.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then retVal.ModifiePar = BaseDAL.EncodeString(.GetString(6))
            ' The NUMBER column is read as a Decimal and converted with CInt, for example 2D
            ' becomes 2.
            If Not .IsDBNull(7) Then retVal.LLevel = CInt(.GetDecimal(7))
            ' CChar keeps only the first character of the stored text, for example "YES" becomes
            ' "Y".
            If Not .IsDBNull(8) Then retVal.TransmittedDateRequired = CChar(BaseDAL.EncodeString(.GetString(8)))
            If Not .IsDBNull(9) Then retVal.GenerateCompletedDate = CChar(BaseDAL.EncodeString(.GetString(9)))
            If Not .IsDBNull(10) Then retVal.AllowReference = CChar(BaseDAL.EncodeString(.GetString(10)))
        End With
        Return retVal

    End Function

#End Region

#Region " CanDeleteTaskType "

    ''' <summary>
    ''' Returns False only when rows exist at level LLevel + 1 and this level holds at most one row.
    ''' For example, for LLevel 1 with three rows at level 2 and one at level 1, it returns False
    ''' with TypeMsg = "Unique". With two rows at level 1, it returns True.
    ''' </summary>
    Public Function CanDeleteTaskType(ByVal LLevel As Integer, ByRef TypeMsg As String) As Boolean Implements ITaskTypeDAL.CanDeleteTaskType
        ' Starts as True, so the first block always runs.
        Dim canDelete As Boolean = True
        Dim objCmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        If canDelete Then
            ' This block has no Catch, so an error in the first count reaches the caller unlogged
            ' and not wrapped in a DALException.
            Try
            objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.CommandText = "select count(*) as nbr from WOFL_TASKTYPE where LLevel = :LLevel"
            ' attention ! on vérifie aussi s'il y a des sous types de tâches
            AddParamToCommand(objCmd, "LLevel", Global.Oracle.DataAccess.Client.OracleDbType.Int64, LLevel + 1)
            ' COUNT(*) comes back from ExecuteScalar as an object and is converted with CInt. Any
            ' row at the next level makes deletion depend on the second count.
            If CInt(objCmd.ExecuteScalar) > 0 Then
                canDelete = False
            End If
            Finally
                If Not objCmd Is Nothing Then
                    objCmd.Dispose()
                End If
            End Try
        End If

        ' Reached only when the next level holds rows.
        If Not canDelete Then
            Try
                objCmd = New Global.Oracle.DataAccess.Client.OracleCommand
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection
                Session.BindToTransaction(objCmd)
                objCmd.CommandText = "select count(*) as nbr from WOFL_TASKTYPE where LLevel = :LLevel"
                AddParamToCommand(objCmd, "LLevel", Global.Oracle.DataAccess.Client.OracleDbType.Int64, LLevel)

                ' More than one row at this level means another row remains after the deletion, so
                ' deletion is allowed. A count of 1 (the row being deleted), or 0 if the level has
                ' no rows, refuses it.
                If CInt(objCmd.ExecuteScalar) > 1 Then
                    canDelete = True
                Else
                    canDelete = False
                    TypeMsg = "Unique"
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteTaskType'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteTaskType") + ex.Message, ex)
            Finally
                If Not objCmd Is Nothing Then
                    objCmd.Dispose()
                End If
            End Try
        End If
        ' TypeMsg is left exactly as the caller passed it whenever the result is True.
        Return canDelete

    End Function

#End Region

End Class
