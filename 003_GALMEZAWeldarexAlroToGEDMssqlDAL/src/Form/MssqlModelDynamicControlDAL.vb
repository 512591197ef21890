' Reads and writes dynamic form control definitions in the CSP_MODELDYNAMICCONTROL table over the
' session's SQL Server connection. On save it also rewrites each control's list of values through
' MssqlModelDynamicControlValueDAL. Every command is bound to the session's transaction; Delete
' and Save open and finish their own transaction only when the session has none, and otherwise
' join the caller's. Reads build objects through CreateModelFromDataReader, whose column positions
' follow the SQL_SELECT column order. Errors are logged and rethrown as DALException naming the
' command, except the not-found case in Get.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Namespace Form

    Public Class MssqlModelDynamicControlDAL
        Inherits BaseDAL
        Implements IModelDynamicControlDAL

        ''' <summary>
        ''' The {0} slot receives the command name, and each catch block appends the caught
        ''' exception's message after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        '--- Requêtes SQL ---
        Private Const SQL_DELETE As String = "DELETE FROM CSP_MODELDYNAMICCONTROL WHERE IDMODELDYNAMICCONTROL = @Id"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_MODELDYNAMICCONTROL (CONTROLTYPE,CODE,CREERLE, CREERPAR,LABEL,MODIFIERLE,MODIFIERPAR) VALUES (@controltype, @code, @creerle,@creerpar,@label, @modifierle,@modifierpar ) SET  @Id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' CREERLE and CREERPAR are deliberately absent, so an update keeps the original creation
        ''' stamp and only refreshes the modification pair.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_MODELDYNAMICCONTROL SET CONTROLTYPE=@controltype, CODE=@code, LABEL=@label, MODIFIERLE=@modifierle, MODIFIERPAR=@modifierpar  WHERE IDMODELDYNAMICCONTROL = @id"
        ''' <summary>
        ''' CreateModelFromDataReader reads by ordinal, so the column order here must match it. The
        ''' trailing space lets a WHERE clause be appended directly.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT IDMODELDYNAMICCONTROL,CONTROLTYPE,CODE,CREERLE,CREERPAR,LABEL,MODIFIERLE,MODIFIERPAR FROM CSP_MODELDYNAMICCONTROL "

        Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' A session connection that is not a SqlConnection raises InvalidCastException; every
        ''' caller reaches this inside its Try, so the error surfaces as a DALException.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                Return CType(Me.Session.Connection, SqlConnection)
            End Get
        End Property

        ''' <summary>
        ''' Removes only the control row; its values in CSP_MODELDYNAMICCONTROLVALUE are not touched
        ''' here. Returns True whenever the command runs, even if no row matched, and signals
        ''' failure by throwing rather than by returning False.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements IModelDynamicControlDAL.Delete
            Dim objSqlCommand As SqlCommand = Nothing
            Dim hasBeginTransaction = False

            ' hasBeginTransaction records whether this call owns the transaction, so that only the
            ' owner commits or rolls back.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                hasBeginTransaction = True
                Me.Session.BeginTransaction()
            End If

            'Gestion de la transaction
            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                ' Binding must happen before execution: SqlClient refuses to run a command without
                ' the pending transaction on a connection that has a local transaction open.
                Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "Id", SqlDbType.BigInt, id)

                objSqlCommand.ExecuteNonQuery()

                If hasBeginTransaction Then Me.Session.CommitTransaction()
                Return True

            Catch ex As Exception
                ' A transaction begun by the caller is left alone; the caller learns of the
                ' failure through the DALException and decides.
                If hasBeginTransaction Then Me.Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                ' Runs on success and failure alike, so the command is released even when the
                ' DALException propagates.
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Loads a single control by key. Only the first row read is used, and the Values list is
        ''' not filled by this class.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As ModelDynamicControl Implements IModelDynamicControlDAL.Get
            Dim mdc As New ModelDynamicControl()
            Dim sql As String = SQL_SELECT & " WHERE IDMODELDYNAMICCONTROL = @id"
            Dim objSqlDataReader As SqlDataReader = Nothing
            Dim objSqlCommand As SqlCommand = Nothing
            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
                MyBase.Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "id", SqlDbType.BigInt, id)
                objSqlDataReader = objSqlCommand.ExecuteReader()
                If (objSqlDataReader.Read()) Then
                    mdc = CreateModelFromDataReader(objSqlDataReader)
                Else
                    ' Thrown inside the Try on purpose; the next catch lets it escape unlogged and
                    ' unwrapped, so callers can tell "not found" from a data source failure.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
                End If
            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed. An open reader would block
                ' further commands on the same connection unless multiple active result sets are
                ' enabled.
                If Not (objSqlDataReader Is Nothing OrElse objSqlDataReader.IsClosed) Then
                    objSqlDataReader.Close()
                End If
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try
            Return mdc
        End Function

        ''' <summary>
        ''' Delegates to the single-argument Get, so the result is the same plain control row.
        ''' </summary>
        Public Function [Get](ByVal id As Long, loadAllChild As Boolean) As ModelDynamicControl Implements IModelDynamicControlDAL.Get
            Return [Get](id)
        End Function

        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
            ' This overload and the ones below all forward to the three-argument GetAll.
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        Public Function GetAll(ByVal idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Runs SQL_SELECT unchanged, so it returns every row of the table in whatever order the
        ''' server yields, since there is no ORDER BY. An empty table gives an empty list, not
        ''' Nothing.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
            Dim mdcList As New SortableBindingList(Of ModelDynamicControl)
            Dim objSqlDataReader As SqlDataReader = Nothing
            Dim objSqlCommand As SqlCommand = Nothing
            Dim mVal As ModelDynamicControl
            Dim sSql As String = SQL_SELECT

            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(sSql, DataSourceConnection)
                MyBase.Session.BindToTransaction(objSqlCommand)

                objSqlDataReader = objSqlCommand.ExecuteReader

                While (objSqlDataReader.Read())
                    mVal = CreateModelFromDataReader(objSqlDataReader)
                    mdcList.Add(mVal)
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not (objSqlDataReader Is Nothing OrElse objSqlDataReader.IsClosed) Then
                    objSqlDataReader.Close()
                End If

                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try

            Return mdcList
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
            Return GetAll(Nothing, Nothing, idConvention)
        End Function

        ''' <summary>
        ''' Inserts or updates the control row, then replaces all of its value rows, all under one
        ''' transaction when none was open.
        ''' </summary>
        Public Function Save(model As ModelDynamicControl) As ModelDynamicControl Implements IModelDynamicControlDAL.Save
            Dim objSqlCommand As SqlCommand = Nothing

            Dim hasBeginTransaction = False

            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                hasBeginTransaction = True
                Me.Session.BeginTransaction()
            End If
            'Gestion de la transaction
            Try
                Dim mdc = model
                ' Id 0 marks an unsaved control. For example, a control created in memory with Id
                ' 0 is inserted and receives its identity, while one loaded with Id 12 updates row
                ' 12.
                If (mdc.Id = 0) Then
                    objSqlCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objSqlCommand)

                    MssqlCommun.AddParamToCommand(objSqlCommand, "controltype", SqlDbType.Int, CInt(mdc.ControlType))
                    MssqlCommun.AddParamToCommand(objSqlCommand, "code", SqlDbType.VarChar, mdc.Code)
                    ' Called before the audit parameters are read, so CreerLe, CreerPar, ModifieLe
                    ' and ModifiePar carry the values this call sets.
                    mdc.ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(objSqlCommand, "creerle", SqlDbType.DateTime, mdc.CreerLe)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "creerPar", SqlDbType.VarChar, mdc.CreerPar)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "modifierle", SqlDbType.DateTime, mdc.ModifieLe)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "modifierPar", SqlDbType.VarChar, mdc.ModifiePar)

                    MssqlCommun.AddParamToCommand(objSqlCommand, "label", SqlDbType.VarChar, mdc.Label)
                    Dim objIdSqlParameter As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                    objIdSqlParameter.Direction = ParameterDirection.Output
                    objSqlCommand.Parameters.Add(objIdSqlParameter)

                    objSqlCommand.ExecuteNonQuery()
                    ' The output value comes from SCOPE_IDENTITY in SQL_INSERT. For example, if
                    ' the identity generated is 57, mdc.Id becomes 57 before the values below are
                    ' linked to it.
                    mdc.Id = CLng(objIdSqlParameter.Value)
                Else
                    objSqlCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(objSqlCommand)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "controltype", SqlDbType.Int, CInt(mdc.ControlType))

                    MssqlCommun.AddParamToCommand(objSqlCommand, "code", SqlDbType.VarChar, mdc.Code)

                    MssqlCommun.AddParamToCommand(objSqlCommand, "label", SqlDbType.VarChar, mdc.Label)
                    ' Refreshes only the modification stamp, matching the columns SQL_UPDATE
                    ' writes.
                    mdc.ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(objSqlCommand, "modifierle", SqlDbType.DateTime, mdc.ModifieLe)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "modifierPar", SqlDbType.VarChar, mdc.ModifiePar)
                    MssqlCommun.AddParamToCommand(objSqlCommand, "id", SqlDbType.BigInt, mdc.Id)

                    objSqlCommand.ExecuteNonQuery()
                End If

                ' The value DAL is given this same Session, so its commands run on the same
                ' connection and inside the transaction that Save may have opened.
                Dim modelDynamicControlValueDal = New MssqlModelDynamicControlValueDAL(Me.Session)

                ' Values are replaced wholesale rather than diffed: every existing row for this
                ' control is deleted and each current value is inserted again, so value Ids change
                ' on every save. An empty Values list leaves the control with no value rows.
                modelDynamicControlValueDal.DeleteAll(mdc.Id)

                For Each value As ModelDynamicControlValue In mdc.Values
                    ' On the insert path this is the identity just read back, so new controls and
                    ' their values link correctly in a single call.
                    value.IdModel = mdc.Id
                    modelDynamicControlValueDal.Save(value)
                Next
                mdc = Nothing
                ' Committing only after the children are written means the control and its values
                ' succeed or fail together when Save owns the transaction.
                If (hasBeginTransaction) Then Me.Session.CommitTransaction()
            Catch ex As Exception
                If (hasBeginTransaction) Then Me.Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try

            Return model
        End Function

        ''' <summary>
        ''' Maps one reader row to a ModelDynamicControl by column ordinal. Ordinal n corresponds to
        ''' the nth column of SQL_SELECT, counting from 0.
        ''' </summary>
        Private Function CreateModelFromDataReader(ByRef objReader As SqlDataReader) As ModelDynamicControl
            Dim mdc As New ModelDynamicControl()

            With (objReader)
                mdc.Id = .GetInt64(0)
                ' The stored type is read as a decimal and narrowed with Convert.ToInt32, which
                ' rounds half to even (2.5 becomes 2) before the enum cast.
                mdc.ControlType = CType(Convert.ToInt32(.GetDecimal(1)), ControlTypeEnum)

                ' CODE is read without a DBNull check, so a NULL code makes GetString throw, and
                ' Get or GetAll report it as a DALException.
                mdc.Code = EncodeString(.GetString(2))
                ' Nullable columns are copied only when present; a NULL leaves the property at the
                ' value the new ModelDynamicControl starts with.
                If Not .IsDBNull(3) Then
                    mdc.CreerLe = .GetDateTime(3)
                End If
                If Not .IsDBNull(4) Then
                    mdc.CreerPar = EncodeString(.GetString(4))
                End If
                If Not .IsDBNull(5) Then
                    mdc.Label = EncodeString(.GetString(5))
                End If
                If Not .IsDBNull(6) Then
                    mdc.ModifieLe = .GetDateTime(6)
                End If
                If Not .IsDBNull(7) Then
                    mdc.ModifiePar = EncodeString(.GetString(7))
                End If

            End With
            Return mdc
        End Function

    End Class
End Namespace
