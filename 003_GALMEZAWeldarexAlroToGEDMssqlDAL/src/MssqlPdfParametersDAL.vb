' Reads and writes rows of the pgdoc_Parametres_Pdf table through the shared session's
' SqlConnection, mapping each row to a PdfPropertiesParameter. Every method builds a text command,
' binds it to the session's current transaction, runs it, logs any failure through m_logger,
' rethrows, and disposes the command in Finally. All SELECT queries list the same eight columns in
' the same order because CreatePdfMetadataParameterFromDataReader reads them by position. Save
' decides between SaveMetadataPdf and UpdateMetadataPdf from the entity's Id. Several interface
' overloads ignore their arguments and forward to the unfiltered GetAll or Get(id).
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlPdfParametersDAL

    Inherits BaseDAL

    Implements IParametresPdfDal

    ''' <summary>
    ''' One logger per instance, used by every method to record the error before rethrowing it.
    ''' </summary>
    Private m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Casts the session's connection with DirectCast, so a session holding a non-SQL Server
    ''' connection makes any call here throw InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Me.Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Turns off every row in the table at once, since the UPDATE has no WHERE clause, and stamps
    ''' each with the current time and, when known, the current user.
    ''' </summary>
    Public Sub DisableAllActivePdfMetadataParameters() Implements IParametresPdfDal.DisableAllActivePdfMetadataParameters
        Dim updateCmd As SqlCommand = Nothing

        Try
            updateCmd = CreateMssqlTextCommand("UPDATE pgdoc_Parametres_Pdf SET enabled=0, ModifieLe=@Modifiele", Me.DataSourceConnection)
            ' Binding to the session transaction lets this update commit or roll back together
            ' with the other work the session runs.
            Me.Session.BindToTransaction(updateCmd)

            AddParamToCommand(updateCmd, "Modifiele", SqlDbType.DateTime, DateTime.Now)
            ' The ModifiePar column is only written when the thread's principal has a non-empty
            ' name; with an empty name only enabled and ModifieLe change and ModifiePar keeps its
            ' old values.
            If Not String.IsNullOrEmpty(System.Threading.Thread.CurrentPrincipal.Identity.Name) Then
                AddParamToCommand(updateCmd, "ModifiePar", SqlDbType.VarChar, System.Threading.Thread.CurrentPrincipal.Identity.Name)
                ' The clause is appended after the parameter is added, and both happen before
                ' execution, so the SQL text and the parameter set always match.
                updateCmd.CommandText &= ", ModifiePar=@ModifiePar"
            End If
            updateCmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DisableAllActivePdfMetadataParameters'", ex)
            Throw
        Finally
            If (updateCmd IsNot Nothing) Then
                updateCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same mapping as FetchAllMetadataPdfParameters, but restricted to rows with enabled=1; an
    ''' empty table or no enabled rows yields an empty list, not Nothing.
    ''' </summary>
    Public Function FetchAllActiveMetadataPdfParameters() As List(Of PdfPropertiesParameter) Implements IParametresPdfDal.FetchAllActiveMetadataPdfParameters
        Dim allPdfParameters As List(Of PdfPropertiesParameter) = New List(Of PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id,  enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf WHERE enabled=1"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            reader = cmd.ExecuteReader()

            ' Each row is mapped by position, so the SELECT column order above must stay in step
            ' with CreatePdfMetadataParameterFromDataReader.
            While reader.Read()
                allPdfParameters.Add(CreatePdfMetadataParameterFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllActiveMetadataPdfParameters'", ex)
            Throw
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return allPdfParameters
    End Function

    ''' <summary>
    ''' Returns how many rows have enabled=1; with none the count is 0.
    ''' </summary>
    Public Function GetNbrActiveMetadataPdfParameters() As Integer Implements IParametresPdfDal.GetNbrActiveMetadataPdfParameters
        Dim nbrActivePdfParameters As Integer
        Dim sqlQuery As String = "SELECT count(*) as nbr FROM pgdoc_parametres_Pdf WHERE enabled=1"

        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            ' count(*) always returns one non-null SQL int, so the conversion to Integer does not
            ' meet DBNull.
            nbrActivePdfParameters = CType(cmd.ExecuteScalar(), Integer)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrActiveMetadataPdfParameters'", ex)
            Throw
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return nbrActivePdfParameters
    End Function

    ''' <summary>
    ''' Returns every row regardless of the enabled flag, as a plain List, unlike GetAll, which
    ''' returns the same rows as a SortableBindingList.
    ''' </summary>
    Public Function FetchAllMetadataPdfParameters() As List(Of PdfPropertiesParameter) Implements IParametresPdfDal.FetchAllMetadataPdfParameters
        Dim allPdfParameters As List(Of PdfPropertiesParameter) = New List(Of PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            reader = cmd.ExecuteReader()

            While reader.Read()
                allPdfParameters.Add(CreatePdfMetadataParameterFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllMetadataPdfParameters'", ex)
            Throw
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return allPdfParameters
    End Function

    ''' <summary>
    ''' Inserts the entity as a new row and returns the same instance with its Id set to the
    ''' generated identity.
    ''' </summary>
    Public Function SaveMetadataPdf(newPdfMetadataParameter As PdfPropertiesParameter) As PdfPropertiesParameter Implements IParametresPdfDal.SaveMetadataPdf
        Dim insertCmd As SqlCommand = Nothing

        Try
            With newPdfMetadataParameter
                ' SET @Id = SCOPE_IDENTITY() runs in the same batch, so it returns the identity
                ' created by this INSERT and not one created by triggers or other sessions.
                insertCmd = CreateMssqlTextCommand("INSERT INTO pgdoc_Parametres_Pdf ( ENABLED, NAME, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, ID_MODAL) VALUES ( @enabled, @name, @Creele, @CreePar, @Modifiele, @ModifiePar, @IdModal) SET @Id = SCOPE_IDENTITY()", Me.DataSourceConnection)

                Me.Session.BindToTransaction(insertCmd)
                AddParamToCommand(insertCmd, "enabled", SqlDbType.Bit, newPdfMetadataParameter.Enabled)
                AddParamToCommand(insertCmd, "name", SqlDbType.VarChar, newPdfMetadataParameter.Name)

                ' Called before the audit fields are bound, so the parameters carry whatever
                ' values this call sets on the entity.
                newPdfMetadataParameter.ModifyDateCreeUserProperties()
                AddParamToCommand(insertCmd, "Creele", SqlDbType.DateTime, newPdfMetadataParameter.CreerLe)
                AddParamToCommand(insertCmd, "CreePar", SqlDbType.VarChar, newPdfMetadataParameter.CreerPar)
                AddParamToCommand(insertCmd, "Modifiele", SqlDbType.DateTime, newPdfMetadataParameter.ModifieLe)
                AddParamToCommand(insertCmd, "ModifiePar", SqlDbType.VarChar, newPdfMetadataParameter.ModifiePar)

                ' An Id_Modal of 0 is stored as NULL; for example Id_Modal = 0 writes id_modal =
                ' NULL, while Id_Modal = 5 writes 5.
                If newPdfMetadataParameter.Id_Modal = 0 Then
                    AddParamToCommand(insertCmd, "idModal", SqlDbType.Int, DBNull.Value)
                Else
                    AddParamToCommand(insertCmd, "idModal", SqlDbType.Int, newPdfMetadataParameter.Id_Modal)
                End If

                ' Output parameter that receives the SCOPE_IDENTITY value after ExecuteNonQuery;
                ' it can only be read once the command has run.
                Dim pid As New SqlParameter("@Id", SqlDbType.BigInt)
                pid.Direction = ParameterDirection.Output

                insertCmd.Parameters.Add(pid)
                insertCmd.ExecuteNonQuery()
                newPdfMetadataParameter.Id = CType(pid.Value, Integer)
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataPdf'", ex)
            Throw
        Finally
            If (insertCmd IsNot Nothing) Then
                insertCmd.Dispose()
            End If
        End Try

        Return newPdfMetadataParameter
    End Function

    ''' <summary>
    ''' Updates enabled, modification stamps and id_modal of the row whose id matches the entity;
    ''' the name and creation columns are never changed here.
    ''' </summary>
    Public Sub UpdateMetadataPdf(objPdfMetadataParameter As PdfPropertiesParameter) Implements IParametresPdfDal.UpdateMetadataPdf
        Dim updateCmd As SqlCommand = Nothing

        Try
            With objPdfMetadataParameter
                updateCmd = CreateMssqlTextCommand("UPDATE pgdoc_Parametres_Pdf SET enabled=@enabled, ModifieLe=@ModifieLe, ModifiePar=@ModifiePar, id_modal=@idModal WHERE id = @id", Me.DataSourceConnection)
                Me.Session.BindToTransaction(updateCmd)
                AddParamToCommand(updateCmd, "enabled", SqlDbType.NVarChar, .Enabled)

                ' Refreshes the modification date and user on the entity first, so the values
                ' bound next are the new ones.
                .ModifyDateModifUserProperties()
                AddParamToCommand(updateCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(updateCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                AddParamToCommand(updateCmd, "ID", SqlDbType.BigInt, .Id)

                ' Same rule as on insert: Id_Modal 0 clears the column to NULL.
                If objPdfMetadataParameter.Id_Modal = 0 Then
                    AddParamToCommand(updateCmd, "idModal", SqlDbType.Int, DBNull.Value)
                Else
                    AddParamToCommand(updateCmd, "idModal", SqlDbType.Int, objPdfMetadataParameter.Id_Modal)
                End If

                ' No row count is checked, so an Id that matches no row completes without error.
                updateCmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataPdf'", ex)
            Throw
        Finally
            If (updateCmd IsNot Nothing) Then
                updateCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row with the given id and returns True whenever the command runs without an
    ''' exception, even if no row had that id.
    ''' </summary>
    Public Function Delete(id As Long) As Boolean Implements IParametresPdfDal.Delete
        Dim deleteCmd As SqlCommand = Nothing

        Try
            deleteCmd = CreateMssqlTextCommand("DELETE FROM pgdoc_Parametres_Pdf WHERE id = @id", Me.DataSourceConnection)
            Me.Session.BindToTransaction(deleteCmd)

            AddParamToCommand(deleteCmd, "ID", SqlDbType.BigInt, id)

            deleteCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw
        Finally
            If (deleteCmd IsNot Nothing) Then
                deleteCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks a row up by its name; this overload is not part of IParametresPdfDal, so it is only
    ''' reachable through this class.
    ''' </summary>
    Public Function [Get](name As String) As PdfPropertiesParameter
        Dim pdfParameterInstance As PdfPropertiesParameter = New PdfPropertiesParameter()
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_Parametres_Pdf WHERE name = @name"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "name", SqlDbType.VarChar, name)

            reader = cmd.ExecuteReader()

            ' Only the first matching row is mapped; if several rows share the name, the rest are
            ' ignored.
            If (reader.Read()) Then
                pdfParameterInstance = CreatePdfMetadataParameterFromDataReader(reader)
            Else
                ' A missing row raises RecordInexistantException, so the empty instance created at
                ' the start is never returned.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to PdfPropertiesParameter Name #" + name)
            End If
        Catch ex As RecordInexistantException
            ' A missing record passes through unlogged, so callers can treat it as an expected
            ' outcome.
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            ' Any other error is wrapped in a DALException, so callers see DALException or
            ' RecordInexistantException from this method.
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" + ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return pdfParameterInstance
    End Function

    ''' <summary>
    ''' Same lookup and error handling as the name overload, keyed on the id column instead.
    ''' </summary>
    Public Function [Get](id As Long) As PdfPropertiesParameter Implements IParametresPdfDal.Get
        Dim pdfParameterInstance As PdfPropertiesParameter = New PdfPropertiesParameter()
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_Parametres_Pdf WHERE Id = @id"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

            reader = cmd.ExecuteReader()

            If (reader.Read()) Then
                pdfParameterInstance = CreatePdfMetadataParameterFromDataReader(reader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to PdfPropertiesParameter ID #" & id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" + ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return pdfParameterInstance
    End Function

    ''' <summary>
    ''' loadAllChild is ignored; the result is the same as Get(id).
    ''' </summary>
    Public Function [Get](id As Long, loadAllChild As Boolean) As PdfPropertiesParameter Implements IParametresPdfDal.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' Returns every row, enabled or not, in a SortableBindingList; the interface overloads below
    ''' all forward here.
    ''' </summary>
    Public Function GetAll() As SortableBindingList(Of PdfPropertiesParameter)
        Dim result As SortableBindingList(Of PdfPropertiesParameter) = New SortableBindingList(Of PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = CreateMssqlTextCommand(sqlQuery, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)

            reader = cmd.ExecuteReader()

            While reader.Read()
                result.Add(CreatePdfMetadataParameterFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
            If (reader IsNot Nothing AndAlso Not reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The convention id is not used, so the full table is returned.
    ''' </summary>
    Public Function GetAll(idConvention As Long) As SortableBindingList(Of PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Search type, search text, child flag and convention id are all ignored; the full table is
    ''' returned.
    ''' </summary>
    Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As SortableBindingList(Of PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' An Id of 0 means the entity has never been stored, so it is inserted and receives a
    ''' generated Id; any other Id updates the existing row and returns the same instance.
    ''' </summary>
    Public Function Save(entity As PdfPropertiesParameter) As PdfPropertiesParameter Implements IParametresPdfDal.Save
        If (entity.Id = 0) Then
            Return SaveMetadataPdf(entity)
        Else
            UpdateMetadataPdf(entity)
            Return entity
        End If
    End Function

    ''' <summary>
    ''' Maps the current reader row by ordinal: 0 id, 1 enabled, 2 creele, 3 creepar, 4 modifiele, 5
    ''' modifiepar, 6 name, 7 id_modal, matching the SELECT lists above.
    ''' </summary>
    Private Function CreatePdfMetadataParameterFromDataReader(ByRef objReader As SqlDataReader) As PdfPropertiesParameter
        Dim newMetadataPdfParameter As PdfPropertiesParameter = New PdfPropertiesParameter()

        With objReader
            ' id and id_modal are read as Int64, so these columns must be bigint in the table.
            newMetadataPdfParameter.Id = .GetInt64(0)
            newMetadataPdfParameter.Enabled = .GetBoolean(1)
            ' id, enabled and name are read without a DBNull check, so a NULL in any of them makes
            ' the reader's getter throw.
            newMetadataPdfParameter.Name = EncodeString(.GetString(6))

            ' Nullable audit columns are only copied when present; a NULL leaves the property at
            ' the value a new PdfPropertiesParameter starts with.
            If (Not .IsDBNull(2)) Then
                newMetadataPdfParameter.CreerLe = .GetDateTime(2)
            End If
            If (Not .IsDBNull(3)) Then
                newMetadataPdfParameter.CreerPar = EncodeString(.GetString(3))
            End If
            If (Not .IsDBNull(4)) Then
                newMetadataPdfParameter.ModifieLe = .GetDateTime(4)
            End If
            If (Not .IsDBNull(5)) Then
                newMetadataPdfParameter.ModifiePar = EncodeString(.GetString(5))
            End If

            ' A NULL id_modal is skipped, which pairs with the write side storing an Id_Modal of 0
            ' as NULL.
            If (Not .IsDBNull(7)) Then
                newMetadataPdfParameter.Id_Modal = .GetInt64(7)
            End If
        End With

        Return newMetadataPdfParameter
    End Function

End Class
