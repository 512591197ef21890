' Stores and loads custom report definitions, including a binary report file, in the
' GED_REPORTCustom table. Reads go through CreateReportCustomFromDataReader, which turns each row
' into a ReportCustom and wraps the file bytes in a MemoryStream. Save goes the other way,
' inserting when Id is 0 and updating otherwise, with ConvertStreamToByte turning the stream back
' into bytes. Every command is created on the session connection and bound to the session
' transaction before it runs. Failures are logged and rethrown as DALException, except a missing
' record in Get, which surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports System.IO

Namespace ReportsGenerator
    Public Class MssqlReportCustomDAL
        Inherits BaseDAL
        Implements IReportCustomDAL

#Region "Constantes"
        ''' <summary>
        ''' Formatted with the command name, then the original exception message is appended.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        Private Const SQL_SELECT_BY_ID As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom where Id = @Id ORDER BY Description"
        Private Const SQL_SELECT_ALL As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom ORDER BY Description"
        Private Const SQL_SELECT_ALL_BY_CustomTYPE As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom where CustomType = @CustomType ORDER BY Description"
        ''' <summary>
        ''' Ordered by CustomType first so rows of one generator type stay grouped, then by
        ''' Description.
        ''' </summary>
        Private Const SQL_SELECT_ALL_BY_TYPE As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom where Type = @Type ORDER BY CustomType, Description"
        Private Const SQL_INSERT As String = "INSERT INTO GED_REPORTCustom (Description, Type, CustomType, CustomFile, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (@description, @type, @CustomType, @Customfile, @creele, @creepar, @modifiele, @modifiepar) SET  @Id = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Type and CustomType are not part of the update, so they keep the values written on
        ''' insert.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE GED_REPORTCustom SET Description = @description, CustomFile = @Customfile, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar WHERE Id = @Id "

#End Region

#Region "Attributes"

        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Methods"

#Region "Private Methods"

        ''' <summary>
        ''' CType throws InvalidCastException if the session holds a connection that is not a
        ''' SqlConnection.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
            Get
                Return CType(Session.Connection, SqlClient.SqlConnection)
            End Get
        End Property

        ''' <summary>
        ''' Rewinds the stream and reads Length bytes from the start, so a stream just written and
        ''' left at its end still yields its full content. For example, a 10-byte stream at position
        ''' 10 gives a 10-byte array. A zero-length stream gives an empty array, while Nothing
        ''' throws ArgumentNullException, which Save wraps in DALException. CInt throws
        ''' OverflowException for a length above Integer.MaxValue.
        ''' </summary>
        Public Function ConvertStreamToByte(ByVal value As Stream) As Byte()
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If

            If value.Position > 0 Then value.Position = 0

            Dim data As Byte()
            Dim length As Integer = CInt(value.Length)
            data = New Byte(length - 1) {}
            value.Read(data, 0, length)

            Return data
        End Function

        ''' <summary>
        ''' Columns are looked up by name, so the SELECT column order does not matter. Id must not
        ''' be NULL, Type and CustomType are cast to their enums from the stored values, and any
        ''' other NULL column leaves its property unset.
        ''' </summary>
        Private Function CreateReportCustomFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As ReportCustom

            Dim objReportCustom As New ReportCustom

            With objReader
                objReportCustom.Id = .GetInt64(.GetOrdinal("Id"))
                If Not .IsDBNull(.GetOrdinal("Description")) Then objReportCustom.Description = EncodeString(.GetString(.GetOrdinal("Description")))
                If Not .IsDBNull(.GetOrdinal("Type")) Then objReportCustom.Type = CType(.GetValue(.GetOrdinal("Type")), ReportType)
                If Not .IsDBNull(.GetOrdinal("CustomType")) Then objReportCustom.CustomType = CType(.GetValue(.GetOrdinal("CustomType")), ReportGeneratorType)
                ' The bytes are wrapped in a new MemoryStream positioned at 0, ready for reading.
                If Not .IsDBNull(.GetOrdinal("CustomFile")) Then objReportCustom.CustomFile = New MemoryStream(CType(.GetValue(.GetOrdinal("CustomFile")), Byte()))
            End With

            Return objReportCustom
        End Function

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Returns True once the DELETE has run, whether or not a row matched the id; errors are
        ''' logged and rethrown as DALException.
        ''' </summary>
        Public Function Delete(id As Long) As Boolean Implements IReportCustomDAL.Delete
            Const SQL_DELETE As String = "DELETE FROM GED_REPORTCustom WHERE id = @id"

            Dim delcmd As SqlClient.SqlCommand = Nothing
            Try

                delcmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                ' Binding happens before execution so the delete takes part in the session
                ' transaction and is committed or rolled back with it.
                Session.BindToTransaction(delcmd)


                ' Add the parameters.
                MssqlCommun.AddParamToCommand(delcmd, "id", SqlDbType.BigInt, id)

                ' Execute the command.
                delcmd.ExecuteNonQuery()
                Return True

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If delcmd IsNot Nothing Then
                    delcmd.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Loads one report by Id. No matching row throws RecordInexistantException, which is
        ''' rethrown without logging. A DALException is logged and rethrown as is, and anything else
        ''' is logged and wrapped.
        ''' </summary>
        Public Function [Get](id As Long) As ReportCustom Implements IReportCustomDAL.Get

            Dim returnReportCustom As New ReportCustom

            Dim cmdText As String = SQL_SELECT_BY_ID

            Dim dataReader As SqlClient.SqlDataReader = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try

                cmd = MssqlCommun.CreateMssqlTextCommand(cmdText, DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' Add the Id parameter.
                MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)

                ' Execute the command.
                dataReader = cmd.ExecuteReader()

                If dataReader.Read() Then
                    returnReportCustom = CreateReportCustomFromDataReader(dataReader)
                Else
                    ' The message carries the requested id, for example ending in "report Custom
                    ' ID #42" for id 42.
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to report Custom ID #" & id)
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
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If

                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End Try
            Return returnReportCustom
        End Function

        ''' <summary>
        ''' loadAllChild is ignored, so this is the same as Get(id).
        ''' </summary>
        Public Function [Get](id As Long, loadAllChild As Boolean) As ReportCustom Implements IReportCustomDAL.Get
            Return [Get](id)
        End Function

        ''' <summary>
        ''' Returns every report sorted by Description; idConvention is not used in the query. When
        ''' the table is empty the result is Nothing, not an empty list, so callers must check for
        ''' Nothing before iterating.
        ''' </summary>
        Public Function GetAll(idConvention As Long) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Dim returnSortableReportCustom As SortableBindingList(Of ReportCustom) = Nothing

            Dim dataReader As SqlClient.SqlDataReader = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                dataReader = cmd.ExecuteReader()
                ' HasRows decides whether a list is created at all, which is why no rows gives
                ' Nothing.
                If dataReader.HasRows Then
                    returnSortableReportCustom = New SortableBindingList(Of ReportCustom)
                    While dataReader.Read()
                        returnSortableReportCustom.Add(CreateReportCustomFromDataReader(dataReader))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If

                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End Try

            Return returnSortableReportCustom
        End Function

        ''' <summary>
        ''' loadAllChild is ignored, and the call returns the same list as GetAll(idConvention).
        ''' </summary>
        Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function

        ''' <summary>
        ''' typeSearch, textSearch and loadAllChild are ignored; no filtering is done.
        ''' </summary>
        Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function

        ''' <summary>
        ''' typeSearch and textSearch are ignored, so every report is returned sorted by
        ''' Description.
        ''' </summary>
        Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function

        ''' <summary>
        ''' Filters on the generator type stored in CustomType, passing the enum as its integer
        ''' value; as with the other GetAll overloads, no match gives Nothing.
        ''' </summary>
        Public Function GetAll(CustomType As ReportGeneratorType) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Dim returnSortableReportCustom As SortableBindingList(Of ReportCustom) = Nothing

            Dim dataReader As SqlClient.SqlDataReader = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL_BY_CustomTYPE, DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "CustomType", SqlDbType.Int, CInt(CustomType))

                dataReader = cmd.ExecuteReader()
                If dataReader.HasRows Then
                    returnSortableReportCustom = New SortableBindingList(Of ReportCustom)
                    While dataReader.Read()
                        returnSortableReportCustom.Add(CreateReportCustomFromDataReader(dataReader))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If

                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End Try

            Return returnSortableReportCustom
        End Function

        ''' <summary>
        ''' Filters on the Type column by the enum's integer value, with rows grouped by CustomType
        ''' and then by Description; no match gives Nothing.
        ''' </summary>
        Public Function GetAll(reportType As ReportType) As SortableBindingList(Of ReportCustom) Implements IReportCustomDAL.GetAll
            Dim returnSortableReportCustom As SortableBindingList(Of ReportCustom) = Nothing

            Dim dataReader As SqlClient.SqlDataReader = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT_ALL_BY_TYPE, DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "Type", SqlDbType.Int, CInt(reportType))

                dataReader = cmd.ExecuteReader()
                If dataReader.HasRows Then
                    returnSortableReportCustom = New SortableBindingList(Of ReportCustom)
                    While dataReader.Read()
                        returnSortableReportCustom.Add(CreateReportCustomFromDataReader(dataReader))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If

                If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End Try

            Return returnSortableReportCustom
        End Function

        ''' <summary>
        ''' Inserts when Id is 0 and updates otherwise, returning the same instance, whose Id holds
        ''' the new database value after an insert. A null CustomFile fails in ConvertStreamToByte
        ''' before the command executes, and any failure comes back as DALException.
        ''' </summary>
        Public Function Save(reportCustom As ReportCustom) As ReportCustom Implements IReportCustomDAL.Save
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                With reportCustom
                    ' Id 0 marks an entity not yet stored; any other value is treated as an
                    ' existing row to update.
                    If .Id = 0 Then
                        cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(cmd)
                        MssqlCommun.AddParamToCommand(cmd, "description", Data.SqlDbType.NVarChar, .Description)
                        MssqlCommun.AddParamToCommand(cmd, "type", Data.SqlDbType.Int, .Type)
                        MssqlCommun.AddParamToCommand(cmd, "Customtype", Data.SqlDbType.Int, .CustomType)
                        MssqlCommun.AddParamToCommand(cmd, "Customfile", Data.SqlDbType.VarBinary, ConvertStreamToByte(.CustomFile))

                        ' Sets the creation and modification stamps on the entity; the call must
                        ' come before the four parameters below read them, or old values would be
                        ' written.
                        .ModifyDateCreeUserProperties()

                        MssqlCommun.AddParamToCommand(cmd, "Creele", Data.SqlDbType.[DateTime], .CreerLe)
                        MssqlCommun.AddParamToCommand(cmd, "CreePar", Data.SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(cmd, "Modifiele", Data.SqlDbType.[DateTime], .ModifieLe)
                        MssqlCommun.AddParamToCommand(cmd, "ModifiePar", Data.SqlDbType.VarChar, .ModifiePar)

                        ' mise en place d'un parametre permettant de recupere la valeur de l'Id de la cle primaire
                        Dim paramId As New SqlClient.SqlParameter("@Id", Data.SqlDbType.BigInt)
                        ' The output parameter receives SCOPE_IDENTITY() from the batch, and after
                        ' ExecuteNonQuery CLng turns it into the new Id.
                        paramId.Direction = Data.ParameterDirection.Output
                        cmd.Parameters.Add(paramId)

                        ' Execute the command.
                        cmd.ExecuteNonQuery()

                        ' mise en place de l'id genere automatiquement par la base
                        .Id = CLng(paramId.Value)

                    Else
                        cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        MssqlCommun.AddParamToCommand(cmd, "description", Data.SqlDbType.NVarChar, .Description)
                        MssqlCommun.AddParamToCommand(cmd, "Id", Data.SqlDbType.BigInt, .Id)
                        MssqlCommun.AddParamToCommand(cmd, "Customfile", Data.SqlDbType.VarBinary, ConvertStreamToByte(.CustomFile))

                        ' Only the modification stamps are refreshed on update; CreerLe and
                        ' CreerPar are not sent, so the stored creation data stays as inserted.
                        .ModifyDateModifUserProperties()

                        MssqlCommun.AddParamToCommand(cmd, "Modifiele", Data.SqlDbType.[DateTime], .ModifieLe)
                        MssqlCommun.AddParamToCommand(cmd, "ModifiePar", Data.SqlDbType.VarChar, .ModifiePar)
                        cmd.ExecuteNonQuery()
                    End If

                End With

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return reportCustom
        End Function

#End Region

#End Region

    End Class
End Namespace
