' Reads, inserts and bulk-deletes rows of CSP_MODELDYNAMICCONTROLVALUE through the Oracle
' connection held by a DALSession. Each data method builds an OracleCommand on that connection and
' binds it to the session transaction. Rows become ModelDynamicControlValue objects through one
' private mapper, so each SELECT's column order must match the ordinals it reads. Writes open and
' commit their own transaction only when the session has none; otherwise commit and rollback are
' left to the caller. Failures are logged and rethrown as DALException, except that a missing row
' in Get surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace Form
    Public Class OracleModelDynamicControlValueDAL

        Inherits BaseDAL
        Implements IModelDynamicControlValueDAL

        ''' <summary>
        ''' Format string for DALException messages: {0} receives the method name, and the original
        ''' exception message is appended after the formatted text.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
        ''' <summary>
        ''' Shared by all instances, so every object of this class logs through the same logger.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "SQL orders"
        Private Const SQL_DELETE As String = "DELETE FROM CSP_MODELDYNAMICCONTROLVALUE WHERE IDMODELDYNAMICCONTROL = :idModele"
        ''' <summary>
        ''' An anonymous PL/SQL block lets the RETURNING clause pass the database-generated
        ''' IDMODELDYNAMICCONTROLVALUE back through the :IDRETURN output bind, which Save reads
        ''' after execution.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE   IDRETURN NUMBER(16); BEGIN  INSERT INTO CSP_MODELDYNAMICCONTROLVALUE (IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE) VALUES (:idmodeldynamiccontrol, :shortdescription, :shortdescription2, :value, :value2, :disabledate)    returning IDMODELDYNAMICCONTROLVALUE into :IDRETURN; END;"
        Private Const SQL_SELECT As String = "SELECT IDMODELDYNAMICCONTROLVALUE,IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE FROM CSP_MODELDYNAMICCONTROLVALUE"
#End Region

        ''' <summary>
        ''' Every command runs on the session's connection, so commands share its open connection
        ''' and transaction. The cast throws if the session holds a connection of another provider
        ''' type.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Leaves Session unassigned. It must be set before any data method runs, because all of
        ''' them read Session.Connection.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The DAL keeps the caller's session, so a transaction the caller begins also covers this
        ''' DAL's commands.
        ''' </summary>
        Public Sub New(ByRef objSession As DALSession)
            Session = objSession
        End Sub

        Public Function Delete(ByVal id As Long) As Boolean Implements IBaseDal(Of ModelDynamicControlValue).Delete

        End Function

        ''' <summary>
        ''' Removes every value row attached to one model control id. Zero matching rows is not an
        ''' error.
        ''' </summary>
        Public Sub DeleteAll(ByVal idModele As Long) Implements IModelDynamicControlValueDAL.DeleteAll
            Dim objComm As OracleCommand = Nothing
            Dim isLocalTransaction As Boolean
            ' The method starts and owns a transaction only when none is open. For example, when
            ' called inside a caller's transaction, isLocalTransaction stays False and the caller
            ' decides whether to commit or roll back.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            Try
                ' Set the SQL command to execute.
                objComm = CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)

                ' Take account of the transaction if applicable.
                Session.BindToTransaction(objComm)

                ' Add the parameters to the command object.
                AddParamToCommand(objComm, "idModele", OracleDbType.Decimal, idModele)

                objComm.ExecuteNonQuery()
                'Si aucune exception, commit de la transaction
                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' Rollback the transation.
                If isLocalTransaction Then
                    ' Rolled back only when this method opened the transaction. The exception is
                    ' still rethrown, so callers always see the failure.
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                ' Release the resources held by the command.
                If Not objComm Is Nothing Then
                    objComm.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Looks up one row by its primary key. Unlike GetAll, finding no match raises
        ''' RecordInexistantException instead of returning an empty result.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Get
            Dim modelValeur As New ModelDynamicControlValue
            Dim sqlGet As String = "SELECT IDMODELDYNAMICCONTROLVALUE,IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE" & _
                                          " FROM CSP_MODELDYNAMICCONTROLVALUE WHERE IDMODELDYNAMICCONTROLVALUE = :id"
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(sqlGet, DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "id", OracleDbType.Decimal, id)
                reader = cmd.ExecuteReader()
                If reader.Read() Then
                    modelValeur = CreateModelValueFromDataReader(reader)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
                End If
            Catch rie As RecordInexistantException
                ' This handler sits before the generic one, so the not-found exception passes
                ' through unwrapped and unlogged instead of becoming a DALException.
                Throw
            Catch de As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", de)
                ' A DALException from lower layers is logged and rethrown as is, so it is not
                ' wrapped a second time.
                Throw
            Catch e As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", e)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & e.Message, e)
            Finally
                ' The reader is closed before the command is disposed, on both the success and the
                ' failure paths.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
            Return modelValeur
        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Get
            ' loadAllChild is ignored, so this overload returns exactly what Get(id) returns.
            Return [Get](id)
        End Function

        Public Function GetAll(ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            ' Delegates to the three-argument overload and passes Nothing for both search
            ' arguments.
            Return GetAll(Nothing, Nothing, idModel)
        End Function

        Public Function GetAll(ByVal idModel As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            Return GetAll(Nothing, Nothing, idModel)
        End Function

        ''' <summary>
        ''' Returns the value rows of one model control in whatever order Oracle yields them, since
        ''' the query has no ORDER BY. typeSearch and textSearch are not used in the query, and no
        ''' match yields an empty list.
        ''' </summary>
        Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            Dim valueModelCollection As New SortableBindingList(Of ModelDynamicControlValue)
            Dim sqlGet As String = "SELECT IDMODELDYNAMICCONTROLVALUE,IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE" & _
                                          " FROM CSP_MODELDYNAMICCONTROLVALUE WHERE IDMODELDYNAMICCONTROL = :idModel"
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(sqlGet, DataSourceConnection)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "idModel", OracleDbType.Decimal, idModel)
                reader = cmd.ExecuteReader()
                While reader.Read()
                    valueModelCollection.Add(CreateModelValueFromDataReader(reader))
                End While
            Catch e As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", e)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & e.Message, e)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                End If
                If Not (cmd Is Nothing) Then
                    cmd.Dispose()
                End If
            End Try
            Return valueModelCollection
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            ' typeSearch, textSearch and loadAllChild are all discarded, so idModel is the only
            ' filter.
            Return GetAll(Nothing, Nothing, idModel)
        End Function

        ''' <summary>
        ''' Every call executes SQL_INSERT, whatever Id is already set on modelValue. The generated
        ''' key is then written back into that same object, which is returned.
        ''' </summary>
        Public Function Save(ByVal modelValue As ModelDynamicControlValue) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Save
            Dim command As OracleCommand = Nothing
            Dim isLocalTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                isLocalTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With modelValue
                    command = CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(command)
                    'Insertion du nom
                    AddParamToCommand(command, "idmodeldynamiccontrol", OracleDbType.Decimal, .IdModel)
                    AddParamToCommand(command, "shortdescription", OracleDbType.Varchar2, .ShortDescription)
                    AddParamToCommand(command, "shortdescription2", OracleDbType.Varchar2, .ShortDescription2)
                    AddParamToCommand(command, "value", OracleDbType.Varchar2, .Value)
                    AddParamToCommand(command, "value2", OracleDbType.Varchar2, .Value2)

                    ' A DisableDate of Nothing is bound as DBNull, so the column is stored as
                    ' NULL.
                    If .DisableDate Is Nothing OrElse .DisableDate = Nothing Then
                        AddParamToCommand(command, "disabledate", OracleDbType.Date, DBNull.Value)
                    Else
                        AddParamToCommand(command, "disabledate", OracleDbType.Date, .DisableDate)
                    End If

                    ' This output bind matches :IDRETURN in SQL_INSERT. It is added before
                    ' ExecuteNonQuery so the RETURNING value has a target.
                    Dim outputParamOracle As New OracleParameter
                    outputParamOracle.OracleDbType = OracleDbType.Decimal
                    outputParamOracle.ParameterName = "IDRETURN"
                    outputParamOracle.Direction = ParameterDirection.Output
                    command.Parameters.Add(outputParamOracle)
                    command.ExecuteNonQuery()
                    ' The returned number is parsed through its string form; for example, a
                    ' generated key of 42 gives "42" and sets Id to 42. If parsing fails after the
                    ' insert has run, the catch below still rolls back a local transaction.
                    .Id = Long.Parse(outputParamOracle.Value.ToString())
                End With
                If isLocalTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                If isLocalTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataModeleValeur'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModeleValeur") & ex.Message, ex)
            Finally
                ' Release the resources held by the command.
                If Not command Is Nothing Then
                    command.Dispose()
                End If
            End Try
            Return modelValue
        End Function

        ''' <summary>
        ''' Maps the current reader row by ordinal, so it depends on the SELECT column order
        ''' IDMODELDYNAMICCONTROLVALUE, IDMODELDYNAMICCONTROL, SHORTDESCRIPTION, SHORTDESCRIPTION2,
        ''' VALUE, VALUE2, DISABLEDATE. The first two columns are read without a DBNull check, so
        ''' they must be non-null.
        ''' </summary>
        Private Function CreateModelValueFromDataReader(ByRef objReader As OracleDataReader) As ModelDynamicControlValue
            Dim modelValeurDetail As ModelDynamicControlValue = New ModelDynamicControlValue
            With objReader
                modelValeurDetail.Id = .GetInt64(0)
                modelValeurDetail.IdModel = .GetInt64(1)
                ' Nullable columns are assigned only when present, so a NULL leaves the property
                ' at the value the new object starts with.
                If Not .IsDBNull(2) Then modelValeurDetail.ShortDescription = BaseDAL.EncodeString(.GetString(2))
                If Not .IsDBNull(3) Then modelValeurDetail.ShortDescription2 = BaseDAL.EncodeString(.GetString(3))
                If Not .IsDBNull(4) Then modelValeurDetail.Value = BaseDAL.EncodeString(.GetString(4))
                If Not .IsDBNull(5) Then modelValeurDetail.Value2 = BaseDAL.EncodeString(.GetString(5))
                If Not .IsDBNull(6) Then modelValeurDetail.DisableDate = .GetDateTime(6)

                ' A fresh Guid is generated on every read, so loading the same row twice gives two
                ' objects with different IdTemp values.
                modelValeurDetail.IdTemp = Guid.NewGuid()

            End With
            Return modelValeurDetail
        End Function

    End Class
End Namespace
