' Reads and writes rows of the pgdoc_Parametres_Office table on SQL Server and maps each row to an
' OfficePropertiesParameter through one private reader helper that works by column position. Each
' method that touches the database builds a text command on the session connection, binds it to
' the session transaction, executes it, logs failures through the shared logger and rethrows, and
' disposes the command in Finally. Save chooses between the insert and update paths by whether Id
' is zero, and both paths refresh the object's audit fields before reading them. Several interface
' overloads ignore their filter arguments and forward to the parameterless GetAll or to Get(id).
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlDocumentsExtensions
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlOfficeParametersDAL
    Inherits BaseDAL
    Implements IParametresOfficeDal


    ''' <summary>
    ''' Shared by every Catch block below, so all failures go to the same log with the method name
    ''' in the message.
    ''' </summary>
    Private m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Casts the session's connection with CType, which throws InvalidCastException if the session
    ''' holds a connection that is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, System.Data.SqlClient.SqlConnection)
        End Get
    End Property
    ''' <summary>
    ''' Has no WHERE clause, so every row in the table gets enabled=0, already disabled rows
    ''' included, and each row is stamped with the current local time.
    ''' </summary>
    Public Sub DisableAllActiveOfficeMetadataParameters() Implements IParametresOfficeDal.DisableAllActiveOfficeMetadataParameters
        Dim cmd As SqlCommand = Nothing
        Try

            cmd = CreateMssqlTextCommand("UPDATE pgdoc_Parametres_Office SET enabled=0, ModifieLe=@Modifiele", DataSourceConnection)
            ' Binding happens before execution on every command in this class so that the
            ' statement runs on the session's transaction rather than on its own.
            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, Date.Now)
            ' The ModifiePar clause and its parameter are added only when the current principal
            ' has a name. With an empty name the statement stays "UPDATE ... SET enabled=0,
            ' ModifieLe=@Modifiele" and ModifiePar keeps its old values.
            If Not String.IsNullOrEmpty(System.Threading.Thread.CurrentPrincipal.Identity.Name) Then
                cmd.CommandText &= ", ModifiePar=@ModifiePar"
                AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, System.Threading.Thread.CurrentPrincipal.Identity.Name)
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DisableAllActiveOfficeMetadataParameters'", ex)
            Throw
        Finally
            ' cmd is still Nothing when CreateMssqlTextCommand throws, so the Finally block checks
            ' before it disposes.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns only rows with enabled=1 and gives an empty list, not Nothing, when there are none.
    ''' </summary>
    Public Function FetchAllActiveMetadataOfficeParameters() As System.Collections.Generic.List(Of OfficePropertiesParameter) Implements IParametresOfficeDal.FetchAllActiveMetadataOfficeParameters
        Dim retVal As New List(Of OfficePropertiesParameter)
        ' The column order must match the positions read by
        ' CreateOfficeMetadataParameterFromDataReader: id at 0, enabled at 1, the four audit
        ' columns at 2 to 5, name at 6 and id_modal at 7.
        Dim sql As String = "SELECT id,  enabled, creele, creepar, modifiele, modifiepar, name, id_modal " & _
                            "FROM pgdoc_parametres_Office WHERE enabled=1"
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sql, DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            objReader = cmd.ExecuteReader()
            While objReader.Read()
                retVal.Add(CreateOfficeMetadataParameterFromDataReader(objReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllActiveMetadataOfficeParameters'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            ' The reader is closed only if it was opened and is not already closed, which covers a
            ' failure in ExecuteReader.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the single count(*) value, which CInt converts. With no enabled rows
    ''' the result is 0.
    ''' </summary>
    Public Function GetNbrActiveMetadataOfficeParameters() As Integer Implements IParametresOfficeDal.GetNbrActiveMetadataOfficeParameters
        Dim retVal As Integer
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand("SELECT count(*) as nbr " & _
                                                                                    "FROM pgdoc_parametres_Office WHERE enabled=1", DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            retVal = CInt(cmd.ExecuteScalar())
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrActiveMetadataOfficeParameters'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Same query as GetAll but without a filter on enabled, and it returns a plain List instead of
    ''' a SortableBindingList.
    ''' </summary>
    Public Function FetchAllMetadataOfficeParameters() As List(Of OfficePropertiesParameter) Implements IParametresOfficeDal.FetchAllMetadataOfficeParameters

        Dim retVal As New List(Of OfficePropertiesParameter)
        Dim sql As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal " & _
                            "FROM pgdoc_parametres_Office"
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sql, DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            objReader = cmd.ExecuteReader()
            While objReader.Read()
                retVal.Add(CreateOfficeMetadataParameterFromDataReader(objReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllMetadataOfficeParameters'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' objOfficeMetadataParameter refers to the same object as the argument, so the caller's
    ''' instance gets its audit fields and new Id set, and that same instance is returned.
    ''' </summary>
    Public Function SaveMetadataOffice(ByVal newOfficeMetadataParameter As OfficePropertiesParameter) As OfficePropertiesParameter Implements IParametresOfficeDal.SaveMetadataOffice
        Dim objOfficeMetadataParameter As OfficePropertiesParameter = newOfficeMetadataParameter
        Dim cmd As SqlCommand = Nothing
        Try
            ' SET @Id = SCOPE_IDENTITY() runs in the same batch, so the output parameter receives
            ' the identity that this insert generated in this scope.
            cmd = CreateMssqlTextCommand("INSERT INTO pgdoc_Parametres_Office ( ENABLED, NAME, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, ID_MODAL) " & _
                                                                                    "VALUES ( @enabled, @name, @Creele, @CreePar, @Modifiele, @ModifiePar, @IdModal) SET @Id = SCOPE_IDENTITY()", DataSourceConnection)


            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "enabled", SqlDbType.Bit, objOfficeMetadataParameter.Enabled)
            AddParamToCommand(cmd, "name", SqlDbType.VarChar, objOfficeMetadataParameter.Name)
            ' Runs before the four audit parameters are added, so they take whatever values this
            ' call leaves on the object.
            objOfficeMetadataParameter.ModifyDateCreeUserProperties()
            AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, objOfficeMetadataParameter.CreerLe)
            AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, objOfficeMetadataParameter.CreerPar)
            AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, objOfficeMetadataParameter.ModifieLe)
            AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, objOfficeMetadataParameter.ModifiePar)
            ' An Id_Modal of 0 is stored as NULL, and the reader helper leaves a NULL id_modal
            ' unread. For example, Id_Modal 0 is saved as NULL and read back as the object's
            ' default.
            If objOfficeMetadataParameter.Id_Modal = 0 Then
                AddParamToCommand(cmd, "idModal", SqlDbType.Int, DBNull.Value)
            Else
                AddParamToCommand(cmd, "idModal", SqlDbType.Int, objOfficeMetadataParameter.Id_Modal)
            End If

            ' Declared as an output BigInt. Its value is only available after ExecuteNonQuery.
            Dim paramId As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
            paramId.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramId)
            cmd.ExecuteNonQuery()

            ' CInt narrows the bigint identity. An identity above Int32.MaxValue makes CInt throw
            ' OverflowException, which the Catch logs and rethrows after the row is already
            ' inserted.
            newOfficeMetadataParameter.Id = CInt(paramId.Value)

            objOfficeMetadataParameter = Nothing
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataOffice'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return newOfficeMetadataParameter
    End Function

    ''' <summary>
    ''' Changes only enabled, ModifieLe, ModifiePar and id_modal. Name and the creation columns are
    ''' never touched. An id that matches no row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateMetadataOffice(ByVal objOfficeMetadataParameter As OfficePropertiesParameter) Implements IParametresOfficeDal.UpdateMetadataOffice
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand("UPDATE pgdoc_Parametres_Office SET enabled=@enabled, ModifieLe=@ModifieLe, ModifiePar=@ModifiePar, id_modal=@idModal" & _
                                                                                 " WHERE id = @id", DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "enabled", SqlDbType.NVarChar, objOfficeMetadataParameter.Enabled)
            ' Refreshes the modification audit fields before they are read into parameters, so the
            ' values written are the ones this call sets.
            objOfficeMetadataParameter.ModifyDateModifUserProperties()
            AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, objOfficeMetadataParameter.ModifieLe)
            AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, objOfficeMetadataParameter.ModifiePar)
            AddParamToCommand(cmd, "ID", SqlDbType.BigInt, objOfficeMetadataParameter.Id)
            ' Uses the same rule as the insert: Id_Modal 0 clears the link to NULL.
            If objOfficeMetadataParameter.Id_Modal = 0 Then
                AddParamToCommand(cmd, "idModal", SqlDbType.Int, DBNull.Value)
            Else
                AddParamToCommand(cmd, "idModal", SqlDbType.Int, objOfficeMetadataParameter.Id_Modal)
            End If
            cmd.ExecuteNonQuery()
            objOfficeMetadataParameter = Nothing
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataOffice'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True whenever the statement runs without an exception, even when no row has that id.
    ''' Failures are rethrown rather than turned into False.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements IParametresOfficeDal.Delete
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand("DELETE FROM pgdoc_Parametres_Office WHERE id = @id", DataSourceConnection)


            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "ID", SqlDbType.BigInt, id)
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Looks a row up by name. If several rows share a name, only the first one the reader returns
    ''' is mapped, and with no ORDER BY that choice is not fixed. The initial New object is either
    ''' replaced or discarded by the not-found exception.
    ''' </summary>
    Public Overloads Function [Get](ByVal name As String) As OfficePropertiesParameter
        Dim retVal As New OfficePropertiesParameter
        Dim sql As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal " & _
                            "FROM pgdoc_Parametres_Office WHERE name = @name"

        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sql, DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "name", SqlDbType.VarChar, name)
            objReader = cmd.ExecuteReader()
            If objReader.Read() Then
                retVal = CreateOfficeMetadataParameterFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to OfficePropertiesParameter Name #" & name)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Follows the same not-found and exception-wrapping rules as the name lookup, but filters on
    ''' the numeric Id.
    ''' </summary>
    Public Overloads Function [Get](ByVal id As Long) As OfficePropertiesParameter Implements IParametresOfficeDal.Get
        Dim retVal As New OfficePropertiesParameter
        Dim sql As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal " & _
                            "FROM pgdoc_Parametres_Office WHERE Id = @id"

        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sql, DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            objReader = cmd.ExecuteReader()
            If objReader.Read() Then
                retVal = CreateOfficeMetadataParameterFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to OfficePropertiesParameter ID #" & id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' loadAllChild has no effect, because the record has no children loaded here, and the call
    ''' simply forwards to Get(id).
    ''' </summary>
    Public Overloads Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As OfficePropertiesParameter Implements IParametresOfficeDal.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' Loads every row, enabled or not, into a SortableBindingList. The result is empty when the
    ''' table is empty.
    ''' </summary>
    Public Overloads Function GetAll() As SortableBindingList(Of OfficePropertiesParameter)
        Dim RetVal As New SortableBindingList(Of OfficePropertiesParameter)
        Dim sql As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal " & _
                            "FROM pgdoc_parametres_Office"
        Dim objReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = CreateMssqlTextCommand(sql, DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            objReader = cmd.ExecuteReader()
            While objReader.Read()
                RetVal.Add(CreateOfficeMetadataParameterFromDataReader(objReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' idConvention is ignored, so every row is returned whatever convention is passed.
    ''' </summary>
    Public Overloads Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of OfficePropertiesParameter) Implements IParametresOfficeDal.GetAll
        Return GetAll()
    End Function

    Public Overloads Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of OfficePropertiesParameter) Implements IParametresOfficeDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Ignores typeSearch, textSearch, loadAllChild and idConvention alike. The search text never
    ''' reaches the query.
    ''' </summary>
    Public Overloads Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of OfficePropertiesParameter) Implements IParametresOfficeDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Ignores every argument in the same way and returns the full unfiltered table.
    ''' </summary>
    Public Overloads Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of OfficePropertiesParameter) Implements IParametresOfficeDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Id 0 means the record has not been saved yet. For example, Save on an entity with Id 0
    ''' inserts it and sets Id to the new identity, say 42, and a later Save on that same object
    ''' updates row 42 and returns the same object.
    ''' </summary>
    Public Function Save(ByVal entity As OfficePropertiesParameter) As OfficePropertiesParameter Implements IParametresOfficeDal.Save
        If entity.Id = 0 Then
            Return SaveMetadataOffice(entity)
        Else
            UpdateMetadataOffice(entity)
            Return entity
        End If
    End Function

    ''' <summary>
    ''' Reads by position, so it depends on the SELECT column order used by every query in this
    ''' class. id, enabled and name are read without a DBNull check. The nullable columns are set
    ''' only when present, so a NULL leaves the property at the value a new
    ''' OfficePropertiesParameter starts with.
    ''' </summary>
    Private Function CreateOfficeMetadataParameterFromDataReader(ByRef objReader As SqlDataReader) As OfficePropertiesParameter
        Dim RetVal As New OfficePropertiesParameter
        With objReader
            ' GetInt64 needs the id column to come back as bigint, and the same holds for id_modal
            ' at position 7. Any other SQL type makes the reader throw InvalidCastException.
            RetVal.Id = .GetInt64(0)
            RetVal.Enabled = .GetBoolean(1)
            ' Name is taken from position 6 even though it is listed after the audit columns, and
            ' like the user columns it passes through EncodeString before it is stored on the
            ' object.
            RetVal.Name = EncodeString(.GetString(6))
            If Not .IsDBNull(2) Then
                RetVal.CreerLe = .GetDateTime(2)
            End If
            If Not .IsDBNull(3) Then
                RetVal.CreerPar = EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                RetVal.ModifieLe = .GetDateTime(4)
            End If
            If Not .IsDBNull(5) Then
                RetVal.ModifiePar = EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(7) Then
                RetVal.Id_Modal = .GetInt64(7)
            End If
        End With
        Return RetVal
    End Function

End Class
