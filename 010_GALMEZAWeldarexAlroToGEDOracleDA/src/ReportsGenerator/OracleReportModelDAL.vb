' Stores and reads report models in the Oracle table GED_REPORTMODEL. Save chooses between insert
' and update by Id, Delete and DeleteAll remove rows, and Get and the GetAll overloads read rows
' back. Every command is created on the session connection and bound to the session transaction
' before it runs, so commit and rollback belong to the caller's session. Rows become ReportModel
' objects in CreateReportModelFromDataReader, which exposes the template bytes as a MemoryStream;
' Save turns that stream back into bytes with ConvertStreamToByte. Errors are logged and wrapped
' in DALException, except a missing record in Get.
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business

Namespace ReportsGenerator
	Public Class OracleReportModelDAL
		Inherits BaseDAL
		Implements IReportModelDAL

		''' <summary>
		''' {0} receives the name of the failing method, and the inner exception's message is
		''' appended after the colon.
		''' </summary>
		Private Const ERRORMESSAGE As String = _
		"The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

		''' <summary>
		''' Shared by all instances, so every instance writes to the same logger.
		''' </summary>
		Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#Region "sql statement"
		''' <summary>
		''' Columns are read by name through GetOrdinal in CreateReportModelFromDataReader, so each
		''' SELECT must keep these five column names, but their order does not matter.
		''' </summary>
		Private Const SQL_SELECT_BY_ID As String = _
			"select Id, Description, ModelFile, ModelType, Type " + _
			"from GED_REPORTMODEL where Id = :Id ORDER BY Description"

		Private Const SQL_SELECT_ALL As String = _
			"select Id, Description, ModelFile, ModelType, Type " + _
			"from GED_REPORTMODEL ORDER BY Description"
		Private Const SQL_SELECT_ALL_BY_MODELTYPE As String = _
			"select Id, Description, ModelFile, ModelType, Type " + _
			"from GED_REPORTMODEL where ModelType = :ModelType ORDER BY Description"
		''' <summary>
		''' Unlike the other listings, this one sorts by ModelType first and then by Description.
		''' </summary>
		Private Const SQL_SELECT_ALL_BY_TYPE As String = _
			"select Id, Description, ModelFile, ModelType, Type " + _
			"from GED_REPORTMODEL where Type = :Type ORDER BY ModelType, Description"

		''' <summary>
		''' An anonymous PL/SQL block is used so that RETURNING INTO can pass the new row's id back
		''' through the :Id output bind. Save reads it after execution.
		''' </summary>
		Private Const SQL_INSERT As String = _
			" DECLARE " + _
			"   IDRETURN NUMBER(16); " + _
			"BEGIN " + _
			"    INSERT INTO GED_REPORTMODEL (Description, Type, ModelType, ModelFile, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (:description, :type, :ModelType, :modelfile, :creele, :creepar, :modifiele, :modifiepar) " + _
			"     returning id into :Id; " + _
			"END;"

		''' <summary>
		''' Only the description, the file and the modification stamp change here. Type, ModelType
		''' and the creation columns keep the values they were given at insert.
		''' </summary>
		Private Const SQL_UPDATE As String = _
			"UPDATE GED_REPORTMODEL SET Description = :description, ModelFile = :ModelFile, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar " + _
			" WHERE Id = :Id"

#End Region

		''' <summary>
		''' The session connection must be an OracleConnection, or CType throws an
		''' InvalidCastException on first use.
		''' </summary>
		Private ReadOnly Property DataSourceConnection() As OracleConnection
			Get
				Return CType(MyBase.Session.Connection, OracleConnection)
			End Get
		End Property

#Region "Methods DAL"

#Region "Insert, Update (Public)"

		'---------------------------------
		'Classe : OracleReportModelDAL
		'Methode : Save public
		'Objet : Ajouter / modifier un modèle d'état
		'Param Input: reportModel : représente un objet ReportModel
		'Param Output : ReportModel
		'---------------------------------
		Public Function Save(ByVal reportModel As GED.ReportsGenerator.ReportModel) As ReportModel Implements IReportModelDAL.Save
			' Declared outside the Try so that Finally can dispose whatever command was created.
			Dim cmd As OracleCommand = Nothing
			Try
				With reportModel
					' An Id of 0 marks a model that was never saved and triggers an insert. Any
					' other Id updates that row. If no row matches, the update changes nothing and
					' raises no error, because the affected-row count is not checked.
					If (.Id = 0) Then
						cmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
						MyBase.Session.BindToTransaction(cmd)

						OracleCommon.AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
						OracleCommon.AddParamToCommand(cmd, "type", OracleDbType.Int32, .Type)
						OracleCommon.AddParamToCommand(cmd, "modeltype", OracleDbType.Int32, .ModelType)
						' ReportFile must not be Nothing. ConvertStreamToByte would throw an
						' ArgumentNullException, and the Catch below would wrap it in a
						' DALException.
						OracleCommon.AddParamToCommand(cmd, "modelfile", OracleDbType.Blob, ConvertStreamToByte(.ReportFile))
						' The creation and modification stamps are set on the model before their
						' properties are bound, so the parameters carry the new values rather than
						' the old ones.
						.ModifyDateCreeUserProperties()
						OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.Date, .CreerLe)
						OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
						OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
						OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
						' The output parameter is added last, matching the position of :Id in the
						' block. Its value is only available after ExecuteNonQuery.
						Dim p As New OracleParameter(":Id", OracleDbType.Int64)
						p.Direction = ParameterDirection.Output
						cmd.Parameters.Add(p)
						cmd.ExecuteNonQuery()
						' The model is updated in place. For example, a returned value of 42 sets
						' .Id to 42, so the next Save of the same object takes the update path.
						.Id = Long.Parse(p.Value.ToString())
					Else
						cmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
						MyBase.Session.BindToTransaction(cmd)

						OracleCommon.AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
						OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, .Id)
						OracleCommon.AddParamToCommand(cmd, "modelfile", OracleDbType.Blob, ConvertStreamToByte(.ReportFile))
						' Only the modification stamp is refreshed on update. The creation fields
						' are not bound.
						.ModifyDateModifUserProperties()
						OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
						OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
						cmd.ExecuteNonQuery()
					End If
				End With
			Catch ex As Exception
				' Any failure is wrapped, including the ArgumentNullException raised for a missing
				' file stream.
				m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
			Finally
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
			' Returns the same instance that was passed in, now carrying its Id and audit fields.
			Return reportModel
		End Function


#End Region


#Region "Delete, DeleteAll (Public)"
		'---------------------------------
		'Classe : OracleReportModelDAL
		'Methode : Delete public
		'Objet : Supprimer un modèle d'état en fonction de son Id
		'Param Input: id
		'Param Output : None
		'---------------------------------
		Public Function [Delete](ByVal id As Long) As Boolean Implements IReportModelDAL.Delete
			' Returns True whether or not a row matched, since the affected-row count is not
			' checked.
			Const sqlText As String = "DELETE FROM GED_REPORTMODEL WHERE id = :id"
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)

				OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, id)
				cmd.ExecuteNonQuery()
				Return True
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "Delete") + ex.Message, ex)
			Finally
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
		End Function

		'---------------------------------
		'Classe : OracleReportModelDAL
		'Methode : DeleteAll public
		'Objet : Supprimer tous les modèles d'état
		'Param Input: None
		'Param Output : None
		'---------------------------------
		Public Function [DeleteAll]() As Boolean Implements IReportModelDAL.DeleteAll
			' With no WHERE clause, every report model is removed inside the session transaction.
			Const sqlText As String = "DELETE FROM GED_REPORTMODEL "
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)
				cmd.ExecuteNonQuery()
				Return True
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") + ex.Message, ex)
			Finally
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
		End Function
#End Region


#Region "Utility methods"

		''' <summary>
		''' Copies the whole stream from its beginning into a new array sized to Length. The stream
		''' must support seeking, because Position and Length are used. A stream longer than
		''' Integer.MaxValue fails the narrowing to Integer with an OverflowException. An empty
		''' stream gives max = 0 and an empty array.
		''' </summary>
		Function ConvertStreamToByte(ByVal value As System.IO.Stream) As Byte()
			If (value Is Nothing) Then
				Throw New ArgumentNullException("value")
			End If
			' Rewinds a stream that was already read. For example, a 10-byte stream left at
			' position 10 is reset to 0, so all 10 bytes are copied instead of none.
			If value.Position > 0 Then
				value.Position = 0
			End If
			Dim max As Integer = value.Length
			' Assigning to the function name sets the return value, so the array allocated here is
			' the one returned.
			ConvertStreamToByte = New Byte(max - 1) {}
			value.Read(ConvertStreamToByte, 0, max)
		End Function

#End Region

#Region "Get, GetAll (Public)"

		''' <summary>
		''' Maps the current reader row. Id is read without a DBNull check, so the Id column must
		''' never be null. Every other column is copied only when it is not null, otherwise the
		''' ReportModel default stays. The file bytes are wrapped in a new MemoryStream positioned
		''' at 0.
		''' </summary>
		Private Function CreateReportModelFromDataReader(ByRef objReader As OracleDataReader) As GED.ReportsGenerator.ReportModel
			Dim reportModel As New GED.ReportsGenerator.ReportModel
			With objReader
				reportModel.Id = .GetInt64(.GetOrdinal("Id"))
				If Not .IsDBNull(.GetOrdinal("Description")) Then reportModel.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
				If Not .IsDBNull(.GetOrdinal("Type")) Then reportModel.Type = .GetInt32(.GetOrdinal("Type"))
				If Not .IsDBNull(.GetOrdinal("ModelType")) Then reportModel.ModelType = .GetInt32(.GetOrdinal("ModelType"))
				If Not .IsDBNull(.GetOrdinal("ModelFile")) Then reportModel.ReportFile = New IO.MemoryStream(CType(.GetValue(.GetOrdinal("ModelFile")), Byte()))
			End With
			Return reportModel
		End Function

#Region "Get"

		''' <summary>
		''' Either returns a filled model or throws. When no row is found, a
		''' RecordInexistantException is raised instead of returning an empty object.
		''' </summary>
		Public Function [Get](ByVal id As Long) As GED.ReportsGenerator.ReportModel Implements IReportModelDAL.Get
			Dim reportModel As New GED.ReportsGenerator.ReportModel
			Dim sqlText As String = SQL_SELECT_BY_ID
			Dim reader As OracleDataReader = Nothing
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(sqlText, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)

				OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, id)
				reader = cmd.ExecuteReader()
				If reader.Read() Then
					reportModel = CreateReportModelFromDataReader(reader)
				Else ' return record wasn't found in the data source
					Throw New RecordInexistantException("There is no record in the data source that corresponds to report model ID #" & id)
				End If
			Catch ex As RecordInexistantException
				Throw
			Catch ex As DALException
				m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
				Throw
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") + ex.Message, ex)
			Finally
				' The reader is closed and disposed only when it is still open.
				If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
					reader.Close()
					reader.Dispose()
				End If
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try

			Return reportModel
		End Function

		''' <summary>
		''' loadAllChild is ignored, so the result is the same as Get(id).
		''' </summary>
		Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As GED.ReportsGenerator.ReportModel Implements IReportModelDAL.Get
			Return [Get](id)
		End Function

#End Region

#Region "GetAll"

		''' <summary>
		''' idConvention does not reach the query, so every report model is returned. When no row
		''' exists the result is Nothing rather than an empty list, so callers must test for
		''' Nothing.
		''' </summary>
		Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Dim reportModelCollection As SortableBindingList(Of GED.ReportsGenerator.ReportModel) = Nothing
			Dim reader As OracleDataReader = Nothing
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT_ALL, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)

				reader = cmd.ExecuteReader()
				If reader.HasRows Then
					reportModelCollection = New SortableBindingList(Of GED.ReportsGenerator.ReportModel)
					While reader.Read
						reportModelCollection.Add(CreateReportModelFromDataReader(reader))
					End While
				End If
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
			Finally
				If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
					reader.Close()
					reader.Dispose()
				End If
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
			Return reportModelCollection
		End Function


		''' <summary>
		''' Ignores loadAllChild and returns the full, unfiltered listing.
		''' </summary>
		Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Return GetAll(idConvention)
		End Function

		''' <summary>
		''' The search type, search text and child flag are all ignored, so this returns the same
		''' unfiltered list as GetAll(idConvention).
		''' </summary>
		Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Return GetAll(idConvention)
		End Function

		''' <summary>
		''' The search arguments are ignored, so this also returns every report model.
		''' </summary>
		Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Return GetAll(idConvention)
		End Function

		''' <summary>
		''' Filters on the ModelType column using the integer value of the enum. It returns Nothing
		''' when no model has that type.
		''' </summary>
		Public Function GetAll(ByVal modelType As Commun.Enums.ReportGeneratorType) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Dim reportModelCollection As SortableBindingList(Of GED.ReportsGenerator.ReportModel) = Nothing
			Dim reader As OracleDataReader = Nothing
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT_ALL_BY_MODELTYPE, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)

				OracleCommon.AddParamToCommand(cmd, "ModelType", OracleDbType.Int32, CInt(modelType))
				reader = cmd.ExecuteReader()
				If reader.HasRows Then
					reportModelCollection = New SortableBindingList(Of GED.ReportsGenerator.ReportModel)
					While reader.Read
						reportModelCollection.Add(CreateReportModelFromDataReader(reader))
					End While
				End If
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
			Finally
				If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
					reader.Close()
					reader.Dispose()
				End If
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
			Return reportModelCollection
		End Function

		''' <summary>
		''' Filters on the Type column using the integer value of reportType. The list comes back
		''' sorted by ModelType and then Description, or is Nothing when no rows match.
		''' </summary>
		Public Function GetAll(ByVal reportType As ReportType) As SortableBindingList(Of GED.ReportsGenerator.ReportModel) Implements IReportModelDAL.GetAll
			Dim reportModelCollection As SortableBindingList(Of GED.ReportsGenerator.ReportModel) = Nothing
			Dim reader As OracleDataReader = Nothing
			Dim cmd As OracleCommand = Nothing
			Try
				cmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT_ALL_BY_TYPE, DataSourceConnection)
				MyBase.Session.BindToTransaction(cmd)

				OracleCommon.AddParamToCommand(cmd, "Type", OracleDbType.Int32, CInt(reportType))
				reader = cmd.ExecuteReader()
				If reader.HasRows Then
					reportModelCollection = New SortableBindingList(Of GED.ReportsGenerator.ReportModel)
					While reader.Read
						reportModelCollection.Add(CreateReportModelFromDataReader(reader))
					End While
				End If
			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
			Finally
				If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
					reader.Close()
					reader.Dispose()
				End If
				If Not (cmd Is Nothing) Then cmd.Dispose()
			End Try
			Return reportModelCollection
		End Function
#End Region

#End Region

#End Region
	End Class
End Namespace
