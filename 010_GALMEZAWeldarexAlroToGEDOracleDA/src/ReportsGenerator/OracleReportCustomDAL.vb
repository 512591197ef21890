' Reads, inserts, updates and deletes report custom records in the GED_REPORTCustom Oracle table,
' turning each row into a ReportCustom object and back. Each method that touches the database
' builds a text command on the session's Oracle connection, passes it to
' Session.BindToTransaction, binds its parameters, executes it and disposes it in a Finally block.
' Rows are mapped by the shared CreateReportCustomFromDataReader helper. The stored file comes out
' of the database as a MemoryStream and goes back in as a byte array produced by
' ConvertStreamToByte. Failures are logged through the shared logger and rethrown as DALException,
' except that a missing record in Get surfaces as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports Oracle.DataAccess.Client
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Namespace ReportsGenerator

    ''' <summary>
    ''' All commands run on the connection exposed through Session, and each method creates and
    ''' disposes its own command, so no command or reader outlives a call.
    ''' </summary>
    Public Class OracleReportCustomDAL

        Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
        Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL
        
        ''' <summary>
        ''' Format template for DALException messages: {0} receives the method name, for example
        ''' "Delete", and the inner exception's message is appended after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        ''' <summary>
        ''' Fetches rows matching the :Id bind variable; Get maps only the first row returned.
        ''' </summary>
        Private Const SQL_SELECT_BY_ID As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom " &
            "where Id = :Id ORDER BY Description"
        ''' <summary>
        ''' Unfiltered query used by GetAll(idConvention); rows come back sorted by Description.
        ''' </summary>
        Private Const SQL_SELECT_ALL As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom ORDER BY Description"
        ''' <summary>
        ''' :CustomType receives the integer value of a ReportGeneratorType.
        ''' </summary>
        Private Const SQL_SELECT_ALL_BY_CustomTYPE As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom where CustomType = :CustomType ORDER BY Description"

        ''' <summary>
        ''' Rows are sorted first by CustomType, then by Description, so entries of the same
        ''' generator type stay grouped together.
        ''' </summary>
        Private Const SQL_SELECT_ALL_BY_TYPE As String = "select Id, Description, CustomFile, CustomType, Type from GED_REPORTCustom where Type = :Type ORDER BY CustomType, Description"

        ''' <summary>
        ''' Wrapped in an anonymous PL/SQL block so the RETURNING clause can hand the generated Id
        ''' back through the :Id output bind, which Save reads after execution. Id is not in the
        ''' column list, so its value is assigned on the database side.
        ''' </summary>
        Private Const SQL_INSERT As String =
            " DECLARE " & _
            "    IDRETURN NUMBER(16); " &
            " BEGIN " & _
            "    INSERT INTO GED_REPORTCustom (Description, Type, CustomType, CustomFile, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES " &
            "(:description, :type, :CustomType, :Customfile, :creele, :creepar, :modifiele, :modifiepar) " & _
            "     returning id into :Id; " &
            "END;"

        ''' <summary>
        ''' Changes only Description, CustomFile and the modification audit columns; Type,
        ''' CustomType and the creation columns keep their stored values.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE GED_REPORTCustom SET Description = :description, CustomFile = :Customfile, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar WHERE Id = :Id "

        ''' <summary>
        ''' Shared by every instance of the class.
        ''' </summary>
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                ' CType throws InvalidCastException if the session's connection is not an
                ' OracleConnection.
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property


        ''' <summary>
        ''' Copies the stream into a new array sized to its Length, rewinding first so bytes before
        ''' the current position are included. For a 10-byte stream left at position 4, Position is
        ''' reset to 0, the array gets indices 0 to 9 and Read starts at offset 0. An empty stream
        ''' gives ReDim bytes(-1), which is an empty array.
        ''' </summary>
        Public Function ConvertStreamToByte(value As System.IO.Stream) As Byte()

            Dim bytes As Byte()
            Dim length As Integer

            If value Is Nothing Then
                ' Save calls this with CustomFile, so a ReportCustom without a file fails here,
                ' and Save wraps the error in DALException.
                Throw New ArgumentNullException("value")
            End If


            If value.Position > 0 Then
                ' Setting Position needs a seekable stream; a non-seekable stream throws
                ' NotSupportedException.
                value.Position = 0
            End If

            length = CInt(value.Length)
            ReDim bytes(length - 1)
            value.Read(bytes, 0, length)

            Return bytes
        End Function

        ''' <summary>
        ''' Create a reportCustom from the current record in an OracleDataReader object.
        ''' </summary>
        ''' <param name="objReader">The OracleDataReader object</param>
        Private Function CreateReportCustomFromDataReader(ByRef objReader As OracleDataReader) As ReportCustom
            ' Id is read without a null check, so the column must always hold a value; the other
            ' four columns leave the ReportCustom defaults in place when they are NULL.
            Dim report As New ReportCustom()
            With objReader
                report.Id = .GetInt64(.GetOrdinal("Id"))

                If Not .IsDBNull(.GetOrdinal("Description")) Then
                    ' The text goes through EncodeString before it is stored on the object.
                    report.Description = EncodeString(.GetString(.GetOrdinal("Description")))
                End If

                If Not .IsDBNull(.GetOrdinal("Type")) Then
                    ' The stored integer is cast straight to ReportType, with no check that it
                    ' matches a defined member.
                    report.Type = CType(.GetInt32(.GetOrdinal("Type")), ReportType)
                End If

                If Not .IsDBNull(.GetOrdinal("CustomType")) Then
                    report.CustomType = CType(.GetInt32(.GetOrdinal("CustomType")), ReportGeneratorType)
                End If

                If Not .IsDBNull(.GetOrdinal("CustomFile")) Then
                    ' The BLOB arrives as a Byte array and is wrapped in a new MemoryStream at
                    ' position 0, which ConvertStreamToByte can read back when the object is
                    ' saved.
                    report.CustomFile = New System.IO.MemoryStream(CType(.GetValue(.GetOrdinal("CustomFile")), Byte()))
                End If

            End With

            Return report
        End Function

        ''' <summary>
        ''' Deletes a report custom from the data source
        ''' </summary>
        ''' <param name="id">The report custom ID</param>
        Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.Delete
            Dim cmdText As String = "DELETE FROM GED_REPORTCustom WHERE id = :id"
            Dim cmd As OracleCommand = Nothing

            Try
                cmd = CreateOracleTextCommand(cmdText, Me.DataSourceConnection)

                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "id", OracleDbType.Int64, id)
                cmd.ExecuteNonQuery()
                ' Returns True whenever ExecuteNonQuery completes, including when no row had that
                ' id, because the affected-row count is not examined.
                Return True
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                ' Any failure, including one while binding the parameter, is logged and wrapped,
                ' so callers see DALException rather than the provider's exception.
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Get a report custom from the data source
        ''' </summary>
        ''' <param name="id">The report custom ID</param>
        Public Function [Get](ByVal id As Long) As ReportCustom Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.Get
            ' This initial instance is never returned: either the reader supplies a row that
            ' replaces it, or an exception is thrown.
            Dim report As New ReportCustom()
            Dim cmdText As String = SQL_SELECT_BY_ID
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(cmdText, Me.DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "Id", OracleDbType.Int64, id)

                reader = cmd.ExecuteReader()

                ' Only the first row is mapped.
                If reader.Read Then
                    report = CreateReportCustomFromDataReader(reader)
                Else
                    Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to report Custom ID #" & id)
                End If
            Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException
                ' Rethrown unchanged and without logging, so callers can tell a missing record
                ' from a data-source failure.
                Throw
            Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' A DALException raised further down is logged and rethrown as is, not wrapped a
                ' second time.
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed.
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return report
        End Function

        ''' <summary>
        ''' Delegates to Get(id).
        ''' </summary>
        Public Function [Get](ByVal id As Long, loadAllChild As Boolean) As ReportCustom Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.Get
            Return [Get](id)
        End Function
    

        ''' <summary>
        ''' Get all report Customs from the data source
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll
            ' Stays Nothing when the query returns no rows, so callers receive Nothing rather than
            ' an empty list.
            Dim reportCustoms As SortableBindingList(Of ReportCustom) = Nothing
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(SQL_SELECT_ALL, Me.DataSourceConnection)
                Session.BindToTransaction(cmd)

                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    reportCustoms = New SortableBindingList(Of ReportCustom)()

                    ' Each row is mapped by the same helper as Get, so the NULL handling is
                    ' identical.
                    While reader.Read
                        reportCustoms.Add(CreateReportCustomFromDataReader(reader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return reportCustoms
        End Function

        ''' <summary>
        ''' Delegates to GetAll(idConvention).
        ''' </summary>
        Public Function GetAll(ByVal idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function
     

 
        ''' <summary>
        ''' Delegates to GetAll(idConvention), which runs the unfiltered query.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function

        ''' <summary>
        ''' Delegates to GetAll(idConvention), which runs the unfiltered query.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll
            Return GetAll(idConvention)
        End Function

        ''' <summary>
        ''' Same read loop as GetAll(idConvention), filtered on CustomType; it also returns Nothing
        ''' when no row matches.
        ''' </summary>
        Public Function GetAll(ByVal CustomType As ReportGeneratorType) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll

            Dim reportCustoms As SortableBindingList(Of ReportCustom) = Nothing
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(SQL_SELECT_ALL_BY_CustomTYPE, Me.DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' The enum is passed as its Int32 value, the same form
                ' CreateReportCustomFromDataReader casts back from.
                AddParamToCommand(cmd, "CustomType", OracleDbType.Int32, CInt(CustomType))

                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    reportCustoms = New SortableBindingList(Of ReportCustom)()

                    While reader.Read
                        reportCustoms.Add(CreateReportCustomFromDataReader(reader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return reportCustoms

        End Function

        ''' <summary>
        ''' Filters on the Type column, with results grouped by CustomType; returns Nothing when no
        ''' row matches.
        ''' </summary>
        Public Function GetAll(ByVal reportType As ReportType) As SortableBindingList(Of ReportCustom) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.GetAll

            Dim reportCustoms As SortableBindingList(Of ReportCustom) = Nothing
            Dim reader As OracleDataReader = Nothing
            Dim cmd As OracleCommand = Nothing
            Try
                cmd = CreateOracleTextCommand(SQL_SELECT_ALL_BY_TYPE, Me.DataSourceConnection)
                Session.BindToTransaction(cmd)

                ' The enum is bound as Int32, matching the GetInt32 read in
                ' CreateReportCustomFromDataReader.
                AddParamToCommand(cmd, "Type", OracleDbType.Int32, CInt(reportType))

                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    reportCustoms = New SortableBindingList(Of ReportCustom)()

                    While reader.Read
                        reportCustoms.Add(CreateReportCustomFromDataReader(reader))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return reportCustoms
        End Function


        ''' <summary>
        ''' Save a report custom into the data source
        ''' </summary>
        ''' <param name="reportCustom">The report custom to save into the data source</param>
        ''' <returns>The saved report custom</returns>
        Public Function [Save](ByVal reportCustom As ReportCustom) As ReportCustom Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator.IReportCustomDAL.Save
            ' An Id of 0 marks a new record and leads to an insert; any other Id updates that row.
            ' The method returns the same object it received, with Id filled in after an insert.
            Dim cmd As OracleCommand = Nothing

            Try
                With reportCustom
                    If .Id = 0 Then
                        ' New
                        cmd = CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)

                        Session.BindToTransaction(cmd)

                        AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
                        AddParamToCommand(cmd, "type", OracleDbType.Int32, .Type)
                        AddParamToCommand(cmd, "Customtype", OracleDbType.Int32, .CustomType)
                        AddParamToCommand(cmd, "Customfile", OracleDbType.Blob, ConvertStreamToByte(.CustomFile))

                        ' Called before the audit values are bound, so the four audit parameters
                        ' below carry the values it has just set.
                        .ModifyDateCreeUserProperties()
                        AddParamToCommand(cmd, "Creele", OracleDbType.Date, .CreerLe)
                        AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                        AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                        AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)


                        ' Receives the Id produced by the RETURNING clause of the PL/SQL block.
                        Dim adId As OracleParameter = New OracleParameter(":Id", OracleDbType.Int64)
                        adId.Direction = ParameterDirection.Output
                        cmd.Parameters.Add(adId)

                        cmd.ExecuteNonQuery()

                        ' The output value is converted through its string form; for example, a
                        ' returned 42 becomes "42" and then Id = 42.
                        .Id = Long.Parse(adId.Value.ToString())
                    Else
                        ' Update
                        cmd = CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                        Session.BindToTransaction(cmd)

                        AddParamToCommand(cmd, "description", OracleDbType.Varchar2, .Description)
                        AddParamToCommand(cmd, "Id", OracleDbType.Int64, .Id)
                        AddParamToCommand(cmd, "Customfile", OracleDbType.Blob, ConvertStreamToByte(.CustomFile))
                        ' Refreshes only the modification audit values, which are then bound;
                        ' SQL_UPDATE does not touch the creation columns.
                        .ModifyDateModifUserProperties()
                        AddParamToCommand(cmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                        AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                        cmd.ExecuteNonQuery()
                    End If
                End With

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                ' Insert and update failures share one message, with "Save" in place of {0}.
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return reportCustom
        End Function
    End Class

End Namespace
