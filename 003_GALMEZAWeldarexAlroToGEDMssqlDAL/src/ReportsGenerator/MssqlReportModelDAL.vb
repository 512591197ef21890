' Reads and writes report model rows in the GED_REPORTMODEL table over the SQL Server connection
' held by the inherited Session. Each database method builds a text command through MssqlCommun,
' passes it to Session.BindToTransaction, binds its parameters, executes it and disposes it in a
' Finally block. All reads map rows to ReportModel objects through
' CreateReportModelFromDataReader, which turns the stored ModelFile bytes into a MemoryStream, and
' Save reverses that with ConvertStreamToByte. Failures are logged and rethrown as DALException
' built from ERRORMESSAGE, except that a missing row in Get surfaces as RecordInexistantException.
#Region " Imports "

Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Imports GALMEZA.Weldarex.AlroTo.GED.Commun.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business

#End Region

Namespace ReportsGenerator

    Public Class MssqlReportModelDAL
        Inherits BaseDAL
        Implements IReportModelDAL

#Region " constants "
        ''' <summary>
        ''' The {0} placeholder takes the method name and the inner exception's message is appended,
        ''' so a failing Delete yields this text with 'Delete' inserted, followed by the SQL error
        ''' text.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        Private Const SQL_SELECT_BY_ID As String = "select Id, Description, ModelFile, ModelType, Type from GED_REPORTMODEL where Id = @Id ORDER BY Description"
        Private Const SQL_SELECT_ALL As String = "select Id, Description, ModelFile, ModelType, Type from GED_REPORTMODEL ORDER BY Description"
        Private Const SQL_SELECT_ALL_BY_MODELTYPE As String = "select Id, Description, ModelFile, ModelType, Type from GED_REPORTMODEL where ModelType = @ModelType ORDER BY Description"
        ''' <summary>
        ''' Unlike the other selects, rows are grouped by ModelType first and only then sorted by
        ''' Description.
        ''' </summary>
        Private Const SQL_SELECT_ALL_BY_TYPE As String = "select Id, Description, ModelFile, ModelType, Type from GED_REPORTMODEL where Type = @Type ORDER BY ModelType, Description"
        Private Const SQL_INSERT As String = "INSERT INTO GED_REPORTMODEL (Description, Type, ModelType, ModelFile, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (@description, @type, @ModelType, @modelfile, @creele, @creepar, @modifiele, @modifiepar) SET  @Id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Only Description, ModelFile and the two modification audit columns change on update;
        ''' Type, ModelType and the creation columns keep the values written at insert.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE GED_REPORTMODEL SET Description = @description, ModelFile = @ModelFile, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar WHERE Id = @Id "

#End Region
#Region " Attributes "
        ''' <summary>
        ''' Shared by every instance, so all report model DAL objects log through the same logger.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region


#Region " Properties "
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' The session connection must be a SqlConnection; any other type makes this cast
                ' throw, and because every caller reads it inside its Try block the error comes
                ' back as a DALException.
                Return CType(Session.Connection, SqlConnection)
            End Get
        End Property
#End Region


#Region " Delete "
        ''' <summary>
        ''' Returns True whenever the statement runs without error, even if no row had that id;
        ''' failures never return False but throw DALException.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements IReportModelDAL.Delete
            Const SQL_DELETE As String = "DELETE FROM GED_REPORTMODEL WHERE id = @id"
            Dim command As SqlCommand = Nothing
            Try
                command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                MyBase.Session.BindToTransaction(command)
                MssqlCommun.AddParamToCommand(command, "id", SqlDbType.BigInt, id)

                command.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") + ex.Message, ex)
            Finally
                If Not (command Is Nothing) Then
                    command.Dispose()
                End If
            End Try
        End Function
#End Region

#Region " DeleteAll "
        ''' <summary>
        ''' Removes every row of the table with no filter, returning True on success and throwing
        ''' DALException on any failure.
        ''' </summary>
        Public Function DeleteAll() As Boolean Implements IReportModelDAL.DeleteAll
            Const SQL_DELETE As String = "DELETE FROM GED_REPORTMODEL "
            Dim command As SqlCommand = Nothing
            Try
                command = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                MyBase.Session.BindToTransaction(command)

                command.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") + ex.Message, ex)
            Finally
                If Not (command Is Nothing) Then
                    command.Dispose()
                End If
            End Try
        End Function
#End Region

#Region " ConvertStreamToByte "
        ''' <summary>
        ''' Rewinds the stream and reads its full length into a new array, so a stream already
        ''' consumed to its end still yields all its bytes. For a 3-byte stream at position 3,
        ''' Position is reset to 0 and a 3-element array is filled.
        ''' </summary>
        Public Function ConvertStreamToByte(value As System.IO.Stream) As Byte()

            If value Is Nothing Then
                ' Save calls this inside its Try block, so a ReportModel with no ReportFile ends
                ' as a DALException wrapping this error.
                Throw New ArgumentNullException("value")
            End If
            If value.Position > 0 Then
                value.Position = 0
            End If

            Dim len As Integer = CInt(value.Length)
            ' VB arrays are declared by upper bound, hence len - 1; an empty stream gives bound
            ' -1, which is a zero-length array.
            Dim bytBytes(len - 1) As Byte
            value.Read(bytBytes, 0, len)
            Return bytBytes
        End Function
#End Region
#Region " CreateReportModelFromDataReader "
        ''' <summary>
        ''' Expects the reader to be positioned on a row holding Id, Description, ModelFile,
        ''' ModelType and Type, as all the SELECT constants return.
        ''' </summary>
        Private Function CreateReportModelFromDataReader(ByRef objReader As SqlDataReader) As ReportModel
            Dim objReportModel As New ReportModel
            With objReader
                ' Id is read with GetInt64 and no null check, so the column must be a non-null
                ' bigint or this throws.
                objReportModel.Id = .GetInt64(.GetOrdinal("Id"))
                ' Each nullable column is assigned only when present; a NULL leaves the property
                ' at whatever a new ReportModel holds.
                If Not .IsDBNull(.GetOrdinal("Description")) Then
                    objReportModel.Description = EncodeString(.GetString(.GetOrdinal("Description")))
                End If
                If Not .IsDBNull(.GetOrdinal("Type")) Then
                    ' The stored integer is cast straight to the enum; a value with no matching
                    ' member is kept as that number rather than rejected.
                    objReportModel.Type = CType(.GetValue(.GetOrdinal("Type")), ReportType)
                End If
                If Not .IsDBNull(.GetOrdinal("ModelType")) Then
                    objReportModel.ModelType = CType(.GetValue(.GetOrdinal("ModelType")), ReportGeneratorType)
                End If
                If Not .IsDBNull(.GetOrdinal("ModelFile")) Then
                    ' The bytes become a MemoryStream at position 0, which Save can later hand
                    ' back to ConvertStreamToByte.
                    objReportModel.ReportFile = New System.IO.MemoryStream(CType(.GetValue(.GetOrdinal("ModelFile")), Byte()))
                End If
            End With
            Return objReportModel
        End Function
#End Region
#Region " SelectById "
        ''' <summary>
        ''' Returns the model for the given id or throws; it never returns an empty model, since a
        ''' missing row raises RecordInexistantException.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As ReportModel Implements IReportModelDAL.Get
            Dim objReportModel As New ReportModel
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Try
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_BY_ID, DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, id)
                objReader = objCommand.ExecuteReader()
                If objReader.Read Then
                    objReportModel = CreateReportModelFromDataReader(objReader)
                Else
                    ' This exception is raised inside the Try, so the first Catch below rethrows
                    ' it unlogged and unwrapped, keeping the not-found case distinct from data
                    ' source errors.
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
                If Not (objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
                If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return objReportModel
        End Function

        ''' <summary>
        ''' The loadAllChild flag changes nothing; the call is the same as Get(id).
        ''' </summary>
        Public Function [Get](id As Long, loadAllChild As Boolean) As ReportModel Implements IReportModelDAL.Get
            Return [Get](id)
        End Function
#End Region

#Region " GetAll "
        ''' <summary>
        ''' Runs SQL_SELECT_ALL, which has no WHERE clause, so every model is returned ordered by
        ''' Description.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Dim objBindingList As SortableBindingList(Of ReportModel) = Nothing
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Try
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL, DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                objReader = objCommand.ExecuteReader()
                ' The list is only created when rows exist, so an empty table yields Nothing
                ' rather than an empty list and callers must test for Nothing.
                If objReader.HasRows Then
                    objBindingList = New SortableBindingList(Of ReportModel)
                    While objReader.Read
                        objBindingList.Add(CreateReportModelFromDataReader(objReader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
            Finally
                If Not (objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
                If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return objBindingList
        End Function

        ''' <summary>
        ''' This overload and the two search overloads below all forward to GetAll(idConvention), so
        ''' loadAllChild, typeSearch and textSearch have no effect on the result.
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Return GetAll(idConvention)
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Return GetAll(idConvention)
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Return GetAll(idConvention)
        End Function


        ''' <summary>
        ''' Filters on ModelType by passing the enum's integer value; as with the other GetAll
        ''' versions, no match returns Nothing.
        ''' </summary>
        Public Function GetAll(modelType As ReportGeneratorType) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Dim objBindingList As SortableBindingList(Of ReportModel) = Nothing
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Try
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL_BY_MODELTYPE, DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                MssqlCommun.AddParamToCommand(objCommand, "ModelType", SqlDbType.Int, CInt(modelType))
                objReader = objCommand.ExecuteReader()
                If objReader.HasRows Then
                    objBindingList = New SortableBindingList(Of ReportModel)
                    While objReader.Read
                        objBindingList.Add(CreateReportModelFromDataReader(objReader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
            Finally
                If Not (objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
                If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return objBindingList
        End Function

        ''' <summary>
        ''' Filters on the Type column by the enum's integer value and returns rows ordered by
        ''' ModelType then Description, or Nothing when none match.
        ''' </summary>
        Public Function GetAll(reportType As ReportType) As SortableBindingList(Of ReportModel) Implements IReportModelDAL.GetAll
            Dim objBindingList As SortableBindingList(Of ReportModel) = Nothing
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Try
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL_BY_TYPE, DataSourceConnection)
                MyBase.Session.BindToTransaction(objCommand)
                MssqlCommun.AddParamToCommand(objCommand, "Type", SqlDbType.Int, CInt(reportType))
                objReader = objCommand.ExecuteReader()
                If objReader.HasRows Then
                    objBindingList = New SortableBindingList(Of ReportModel)
                    While objReader.Read
                        objBindingList.Add(CreateReportModelFromDataReader(objReader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") + ex.Message, ex)
            Finally
                If Not (objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
                If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return objBindingList
        End Function


#End Region

#Region " SaveAll "
        ''' <summary>
        ''' Id = 0 marks a new model to insert; any other Id updates the existing row. The same
        ''' object is returned, with Id filled in after an insert.
        ''' </summary>
        Public Function Save(ByVal reportModel As ReportModel) As ReportModel Implements IReportModelDAL.Save

            Dim objCommand As SqlCommand = Nothing
            Dim objParamId As SqlParameter
            Try
                With reportModel
                    If .Id = 0 Then
                        objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                        MyBase.Session.BindToTransaction(objCommand)


                        MssqlCommun.AddParamToCommand(objCommand, "description", SqlDbType.NVarChar, reportModel.Description)
                        MssqlCommun.AddParamToCommand(objCommand, "type", SqlDbType.Int, reportModel.Type)
                        MssqlCommun.AddParamToCommand(objCommand, "modeltype", SqlDbType.Int, reportModel.ModelType)
                        ' The whole report file stream is converted to bytes here; a missing
                        ' ReportFile fails the save before the command runs.
                        MssqlCommun.AddParamToCommand(objCommand, "modelfile", SqlDbType.VarBinary, ConvertStreamToByte(reportModel.ReportFile))

                        ' Called before the four audit parameters are bound so that they carry
                        ' whatever values this call sets on the model.
                        reportModel.ModifyDateCreeUserProperties()
                        MssqlCommun.AddParamToCommand(objCommand, "Creele", SqlDbType.DateTime, reportModel.CreerLe)
                        MssqlCommun.AddParamToCommand(objCommand, "CreePar", SqlDbType.VarChar, reportModel.CreerPar)
                        MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, reportModel.ModifieLe)
                        MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, reportModel.ModifiePar)


                        ' Added by hand rather than through MssqlCommun because it must be an
                        ' output parameter to receive SCOPE_IDENTITY().
                        objParamId = New SqlParameter("@Id", SqlDbType.BigInt)
                        objParamId.Direction = ParameterDirection.Output
                        objCommand.Parameters.Add(objParamId)
                        objCommand.ExecuteNonQuery()
                        ' For example, if the insert produced identity 42, the model's Id becomes
                        ' 42, so a second Save of the same object takes the update branch.
                        .Id = CType(objParamId.Value, Long)
                    Else
                        objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                        MyBase.Session.BindToTransaction(objCommand)

                        MssqlCommun.AddParamToCommand(objCommand, "description", SqlDbType.NVarChar, reportModel.Description)
                        MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, reportModel.Id)
                        MssqlCommun.AddParamToCommand(objCommand, "modelfile", SqlDbType.VarBinary, ConvertStreamToByte(reportModel.ReportFile))

                        ' Only the modification audit values are refreshed and bound for an
                        ' update; the creation values are not sent.
                        reportModel.ModifyDateModifUserProperties()
                        MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, reportModel.ModifieLe)
                        MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, reportModel.ModifiePar)

                        objCommand.ExecuteNonQuery()
                    End If


                End With

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                ' Every failure in either branch, including a null ReportFile, reaches the caller
                ' as a DALException naming 'Save'.
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            Finally
                If Not (objCommand Is Nothing) Then
                    objCommand.Dispose()
                End If
            End Try
            Return reportModel
        End Function
#End Region

    End Class


End Namespace
