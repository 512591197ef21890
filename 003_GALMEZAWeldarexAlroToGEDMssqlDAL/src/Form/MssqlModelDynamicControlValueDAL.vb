' Stores and reads the value rows of a dynamic control in CSP_MODELDYNAMICCONTROLVALUE, each
' linked to its parent through IDMODELDYNAMICCONTROL. Writes follow a replace pattern: DeleteAll
' clears a parent's rows and Save inserts one row per call. MssqlModelDynamicControlDAL.Save
' drives this by passing its own session through the second constructor. Like the parent DAL,
' DeleteAll and Save begin and end a transaction only when the session has none, otherwise they
' join the open one. Rows are mapped by ordinal through CreateModelValueFromDataReader.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Namespace Form

    Public Class MssqlModelDynamicControlValueDAL
        Inherits BaseDAL
        Implements IModelDynamicControlValueDAL

        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        '--- Requêtes SQL ---
        Private Const SQL_DELETE As String = "DELETE FROM CSP_MODELDYNAMICCONTROLVALUE WHERE IDMODELDYNAMICCONTROL = @idModele"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_MODELDYNAMICCONTROLVALUE (IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE) VALUES (@idmodeldynamiccontrol, @shortdescription, @shortdescription2, @value, @value2, @disabledate) SET  @Id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Column order here fixes the ordinals used by CreateModelValueFromDataReader. The
        ''' trailing space allows a WHERE clause to be appended.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT IDMODELDYNAMICCONTROLVALUE,IDMODELDYNAMICCONTROL,SHORTDESCRIPTION,SHORTDESCRIPTION2,VALUE,VALUE2,DISABLEDATE FROM CSP_MODELDYNAMICCONTROLVALUE "

        Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Sets no session; every data method reads Me.Session, so one must be assigned before any
        ''' of them runs.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Lets another DAL hand over its session, so both classes share one connection and
        ''' transaction state.
        ''' </summary>
        Public Sub New(ByRef objSession As DALSession)
            Me.Session = objSession
        End Sub

        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' A non-SqlConnection session raises InvalidCastException inside the callers' Try
                ' blocks, where it is wrapped as DALException.
                Return CType(Me.Session.Connection, SqlConnection)
            End Get
        End Property

        Public Function Delete(ByVal id As Long) As Boolean Implements IModelDynamicControlValueDAL.Delete

        End Function

        ''' <summary>
        ''' Deletes every value row of one parent control. A parent with no values simply affects
        ''' zero rows without error.
        ''' </summary>
        Public Sub DeleteAll(ByVal idModele As Long) Implements IModelDynamicControlValueDAL.DeleteAll
            Dim objSqlCommand As SqlCommand = Nothing
            Dim hasBeginTransaction As Boolean
            ' When called from the parent Save, a transaction is usually already open, so this
            ' call joins it and leaves commit or rollback to the parent.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                hasBeginTransaction = True
                Me.Session.BeginTransaction()
            End If

            'Gestion de la transaction
            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                Me.Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "idModele", SqlDbType.BigInt, idModele)
                objSqlCommand.ExecuteNonQuery()
                If hasBeginTransaction Then Me.Session.CommitTransaction()
            Catch ex As Exception
                If hasBeginTransaction Then Me.Session.RollbackTransaction()

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Loads one value row by its own key, not by the parent key.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Get
            Dim model As New ModelDynamicControlValue
            Dim sql As String = SQL_SELECT & " WHERE IDMODELDYNAMICCONTROLVALUE = @id"
            Dim objSqlDataReader As SqlDataReader = Nothing
            Dim objSqlCommand As SqlCommand = Nothing
            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
                MyBase.Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "id", SqlDbType.BigInt, id)
                objSqlDataReader = objSqlCommand.ExecuteReader()
                If (objSqlDataReader.Read()) Then
                    model = CreateModelValueFromDataReader(objSqlDataReader)
                Else
                    ' Thrown inside the Try so the following catch can pass it through unlogged,
                    ' keeping "not found" distinct from data source errors.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
                End If
            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' Already a DALException, so it is logged and rethrown without another wrap.
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' Closes the reader before disposing the command, freeing the connection for later
                ' commands.
                If Not (objSqlDataReader Is Nothing OrElse objSqlDataReader.IsClosed) Then
                    objSqlDataReader.Close()
                End If
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try
            Return model
        End Function

        Public Function [Get](ByVal id As Long, loadAllChild As Boolean) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Get
            Return [Get](id)
        End Function

        Public Function GetAll(ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            ' Each shorter overload forwards to the three-argument GetAll with the same parent id.
            Return GetAll(Nothing, Nothing, idModel)
        End Function

        Public Function GetAll(ByVal idModel As Long, loadAllChild As Boolean) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            Return GetAll(Nothing, Nothing, idModel)
        End Function
        ''' <summary>
        ''' Returns all value rows of the given parent in server order, since there is no ORDER BY.
        ''' A parent without values yields an empty list.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            Dim models As SortableBindingList(Of ModelDynamicControlValue) = New SortableBindingList(Of ModelDynamicControlValue)
            Dim sql As String = SQL_SELECT & " WHERE IDMODELDYNAMICCONTROL = @idModel"
            Dim objSqlDataReader As SqlDataReader = Nothing
            Dim objSqlCommand As SqlCommand = Nothing
            Try
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
                MyBase.Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "idModel", SqlDbType.BigInt, idModel)
                objSqlDataReader = objSqlCommand.ExecuteReader()
                While (objSqlDataReader.Read())
                    models.Add(CreateModelValueFromDataReader(objSqlDataReader))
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
            Return models
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean,
                               ByVal idModel As Long) As SortableBindingList(Of ModelDynamicControlValue) Implements IModelDynamicControlValueDAL.GetAll
            Return GetAll(Nothing, Nothing, idModel)
        End Function
        ''' <summary>
        ''' Always inserts; any Id already on modelValue is ignored and replaced, so calling it
        ''' twice with the same object creates two rows. The parent Save relies on this after
        ''' DeleteAll.
        ''' </summary>
        Public Function Save(modelValue As ModelDynamicControlValue) As ModelDynamicControlValue Implements IModelDynamicControlValueDAL.Save
            Dim objSqlCommand As SqlCommand = Nothing
            Dim hasBeginTransaction As Boolean
            ' hasBeginTransaction marks ownership: this call commits or rolls back only a
            ' transaction it began itself.
            If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                hasBeginTransaction = True
                Me.Session.BeginTransaction()
            End If
            'Gestion de la transaction
            Try
                Dim mdcv = modelValue
                objSqlCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                Me.Session.BindToTransaction(objSqlCommand)
                MssqlCommun.AddParamToCommand(objSqlCommand, "idmodeldynamiccontrol", SqlDbType.BigInt, mdcv.IdModel)
                MssqlCommun.AddParamToCommand(objSqlCommand, "shortdescription", SqlDbType.VarChar, mdcv.ShortDescription)
                MssqlCommun.AddParamToCommand(objSqlCommand, "shortdescription2", SqlDbType.VarChar, mdcv.ShortDescription2)
                MssqlCommun.AddParamToCommand(objSqlCommand, "value", SqlDbType.VarChar, mdcv.Value)
                MssqlCommun.AddParamToCommand(objSqlCommand, "value2", SqlDbType.VarChar, mdcv.Value2)
                ' Both an unset date and DateTime.MinValue are stored as NULL. For example, a
                ' value whose DisableDate is MinValue is written as NULL and, when read back, its
                ' DisableDate is left unassigned.
                If (mdcv.DisableDate Is Nothing OrElse mdcv.DisableDate = DateTime.MinValue) Then
                    MssqlCommun.AddParamToCommand(objSqlCommand, "disabledate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objSqlCommand, "disabledate", SqlDbType.DateTime, mdcv.DisableDate)
                End If
                Dim objIdSqlParameter As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                objIdSqlParameter.Direction = ParameterDirection.Output
                objSqlCommand.Parameters.Add(objIdSqlParameter)
                objSqlCommand.ExecuteNonQuery()
                ' The generated identity from SCOPE_IDENTITY becomes the value's Id.
                mdcv.Id = CLng(objIdSqlParameter.Value)
                mdcv = Nothing
                If hasBeginTransaction Then Me.Session.CommitTransaction()
            Catch ex As Exception
                ' Rolls back only a transaction this call began; an enclosing transaction is left
                ' for its owner to handle after the DALException.
                If hasBeginTransaction Then Me.Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataModeleValeur'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModeleValeur") & ex.Message, ex)
            Finally
                If Not (objSqlCommand Is Nothing) Then
                    objSqlCommand.Dispose()
                End If
            End Try
            Return modelValue
        End Function

        ''' <summary>
        ''' Maps one reader row to a ModelDynamicControlValue. Only the two key columns are read
        ''' without a DBNull check.
        ''' </summary>
        Private Function CreateModelValueFromDataReader(ByRef objReader As SqlDataReader) As ModelDynamicControlValue
            Dim model As New ModelDynamicControlValue
            With (objReader)
                model.Id = .GetInt64(0)
                model.IdModel = .GetInt64(1)
                ' The descriptions pass through EncodeString, while Value and Value2 below are
                ' copied from the reader as read.
                If Not .IsDBNull(2) Then model.ShortDescription = EncodeString(.GetString(2))
                If Not .IsDBNull(3) Then model.ShortDescription2 = EncodeString(.GetString(3))
                If Not .IsDBNull(4) Then model.Value = .GetString(4)
                If Not .IsDBNull(5) Then model.Value2 = .GetString(5)
                ' A NULL date leaves DisableDate unassigned, which Save again writes back as NULL.
                If Not .IsDBNull(6) Then model.DisableDate = .GetDateTime(6)
                ' A fresh Guid is generated on every read, so loading the same row twice yields
                ' two different IdTemp values.
                model.IdTemp = Guid.NewGuid()
            End With
            Return model
        End Function

    End Class
End Namespace
