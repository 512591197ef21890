' Reads and writes rows of the pgdoc_parametres_Pdf table, each mapped to a
' GED.PdfPropertiesParameter, for the IParametresPdfDal contract. Every method builds an
' OracleCommand on the connection held by the inherited Session and binds it to the session's
' transaction with BindToTransaction. It then executes the command and disposes it, along with any
' reader, in a Finally block, so commit and rollback stay with the caller. All SELECT queries list
' their columns in the same order so that CreatePdfMetadataParameterFromDataReader can read them
' by position. Save calls SaveMetadataPdf when Id is 0 and UpdateMetadataPdf otherwise. The
' interface overloads of Get and GetAll that take extra arguments ignore them and call the simpler
' versions.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class OraclePdfParametersDAL
    Inherits BaseDAL
    Implements IParametresPdfDal

#Region "Private Members"
    ''' <summary>
    ''' Logger shared by every method; each failure is logged here before being rethrown, except a
    ''' missing record in Get, which passes through unlogged.
    ''' </summary>
    Dim m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

#End Region

#Region "Properties"
    ''' <summary>
    ''' The session's connection is cast, not converted, so a Session holding a non-Oracle
    ''' connection makes each method fail with InvalidCastException on first use.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region " Public Members "

    ''' <summary>
    ''' There is no WHERE clause, so every row, already disabled or not, gets enabled=0 and a fresh
    ''' modification timestamp.
    ''' </summary>
    Public Sub DisableAllActivePdfMetadataParameters() Implements IParametresPdfDal.DisableAllActivePdfMetadataParameters
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand("UPDATE pgdoc_Parametres_Pdf SET enabled=0, ModifieLe=:Modifiele", DataSourceConnection)
            ' Enlisting in the session transaction lets a caller disable all rows and then
            ' re-enable some of them within one unit of work.
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, DateTime.Now)
            ' The ModifiePar clause and its parameter are added only for a named principal; with
            ' an empty identity name the column keeps its previous value. The parameter is added
            ' after Modifiele and its placeholder is appended at the end of the text, so both
            ' orders agree.
            If Not String.IsNullOrEmpty(System.Threading.Thread.CurrentPrincipal.Identity.Name) Then
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, System.Threading.Thread.CurrentPrincipal.Identity.Name)
                cmd.CommandText &= ", ModifiePar=:ModifiePar"
            End If

            ' An exception here or earlier in the Try is logged and rethrown unchanged, and the
            ' Finally still disposes the command.
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DisableAllActivePdfMetadataParameters'", ex)
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same mapping as FetchAllMetadataPdfParameters but filtered on enabled=1; with no active row
    ''' the result is an empty list, not Nothing.
    ''' </summary>
    Public Function FetchAllActiveMetadataPdfParameters() As List(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.FetchAllActiveMetadataPdfParameters
        Dim list As New List(Of GED.PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id,  enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf WHERE enabled=1"

        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            objDataReader = cmd.ExecuteReader()
            While (objDataReader.Read())
                list.Add(CreatePdfMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllActiveMetadataPdfParameters'", ex)
            Throw
        Finally
            ' The reader is closed and disposed only while still open; a reader already closed is
            ' left as is.
            If (Not objDataReader Is Nothing) Then
                If (objDataReader.IsClosed = False) Then
                    objDataReader.Close()
                    objDataReader.Dispose()
                End If
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Counts the same rows FetchAllActiveMetadataPdfParameters would return, without building any
    ''' objects.
    ''' </summary>
    Public Function GetNbrActiveMetadataPdfParameters() As Integer Implements IParametresPdfDal.GetNbrActiveMetadataPdfParameters
        Dim result As Integer
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand("SELECT count(*) as nbr FROM pgdoc_parametres_Pdf WHERE enabled=1", DataSourceConnection)
            Session.BindToTransaction(cmd)
            ' ExecuteScalar hands back the COUNT as a provider numeric object, and CInt converts
            ' it, so a count of 12 comes back as the Integer 12.
            result = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrActiveMetadataPdfParameters'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns every row regardless of enabled; GetAll runs the same query but fills a
    ''' SortableBindingList instead of a List.
    ''' </summary>
    Public Function FetchAllMetadataPdfParameters() As List(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.FetchAllMetadataPdfParameters
        Dim list As New List(Of GED.PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf"

        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            objDataReader = cmd.ExecuteReader()
            While (objDataReader.Read())
                list.Add(CreatePdfMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllMetadataPdfParameters'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If (Not objDataReader Is Nothing) Then
                If (objDataReader.IsClosed = False) Then
                    objDataReader.Close()
                End If
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Inserts a new row and writes the database-generated key back into the passed object, which
    ''' is the same instance returned.
    ''' </summary>
    Public Function SaveMetadataPdf(newPdfMetadataParameter As GED.PdfPropertiesParameter) As GED.PdfPropertiesParameter Implements IParametresPdfDal.SaveMetadataPdf
        Dim cmd As OracleCommand = Nothing
        Try
            With newPdfMetadataParameter

                ' The INSERT runs inside an anonymous PL/SQL block so that RETURNING ... INTO can
                ' hand the new ID to the IDRETURN output parameter in the same call.
                cmd = OracleCommon.CreateOracleTextCommand(" DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO pgdoc_Parametres_Pdf " &
                                                            "( ENABLED, NAME, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, ID_MODAL) " &
                                                            "VALUES ( :enabled, :name, :Creele, :CreePar, :Modifiele, :ModifiePar, :idModal) returning ID into :IDRETURN; " &
                                                            "END; ", Me.DataSourceConnection)
                Session.BindToTransaction(cmd)

                OracleCommon.AddParamToCommand(cmd, "enabled", OracleDbType.Byte, .Enabled)
                OracleCommon.AddParamToCommand(cmd, "name", OracleDbType.Varchar2, .Name)

                ' The audit properties are read only after this call, so whatever it sets on the
                ' object is what is stored in CREELE, CREEPAR, MODIFIELE and MODIFIEPAR.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
                OracleCommon.AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                ' An Id_Modal of 0 is stored as NULL. When the row is read back, a NULL id_modal
                ' leaves the property unassigned on the new object.
                If .Id_Modal = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "idModal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "idModal", OracleDbType.Int64, .Id_Modal)
                End If
                ' Output-only parameter that receives the key from the RETURNING clause; its name
                ' must stay IDRETURN to match the block.
                Dim parID As New OracleParameter
                With parID
                    .OracleDbType = OracleDbType.Int64
                    .ParameterName = "IDRETURN"
                    .Direction = ParameterDirection.Output
                End With
                cmd.Parameters.Add(parID)

                cmd.ExecuteNonQuery()
                ' The output value is parsed through its string form, so a key of 42 returned by
                ' the provider becomes the Int64 42 on the entity.
                newPdfMetadataParameter.Id = Int64.Parse(parID.Value.ToString)

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModele'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return newPdfMetadataParameter
    End Function

    ''' <summary>
    ''' Changes only enabled, the modification audit columns and id_modal of the row with the given
    ''' Id. Name and creation columns are left untouched, and no error is raised when no row
    ''' matches.
    ''' </summary>
    Public Sub UpdateMetadataPdf(objPdfMetadataParameter As GED.PdfPropertiesParameter) Implements IParametresPdfDal.UpdateMetadataPdf
        Dim cmd As OracleCommand = Nothing
        Try
            With objPdfMetadataParameter

                cmd = OracleCommon.CreateOracleTextCommand("UPDATE pgdoc_Parametres_Pdf " &
                    "SET enabled=:enabled, ModifieLe=:ModifieLe, ModifiePar=:ModifiePar, Id_Modal=:idModal " &
                    "WHERE id = :id", Me.DataSourceConnection)

                Session.BindToTransaction(cmd)

                OracleCommon.AddParamToCommand(cmd, "enabled", OracleDbType.Byte, .Enabled)

                ' Called before ModifieLe and ModifiePar are read, so the values it puts on the
                ' object are the ones written to the row.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, .Id)
                ' Same 0-to-NULL rule for Id_Modal as in SaveMetadataPdf.
                If .Id_Modal = 0 Then
                    OracleCommon.AddParamToCommand(cmd, "idModal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "idModal", OracleDbType.Int64, .Id_Modal)
                End If
                cmd.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataPdf'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the DELETE runs without error, even when no row had that id; a failure is
    ''' logged and rethrown instead of being returned as False.
    ''' </summary>
    Public Function Delete(id As Int64) As Boolean Implements IParametresPdfDal.Delete
        Dim result As Boolean
        Dim cmd As OracleCommand = Nothing

        Try
            cmd = OracleCommon.CreateOracleTextCommand("DELETE FROM pgdoc_Parametres_Pdf WHERE id = :id", DataSourceConnection)

            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, id)

            cmd.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Not part of the interface. Looks up by name and maps only the first row read; if several
    ''' rows share a name, which one comes back depends on the database's row order.
    ''' </summary>
    Public Function [Get](name As String) As GED.PdfPropertiesParameter
        Dim result As PdfPropertiesParameter = New PdfPropertiesParameter
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_Parametres_Pdf WHERE name = :name"
        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "name", OracleDbType.Varchar2, name)

            objDataReader = cmd.ExecuteReader()

            ' A missing row is reported by exception, never by returning the empty instance
            ' created above.
            If objDataReader.Read() Then
                result = CreatePdfMetadataParameterFromDataReader(objDataReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to PdfPropertiesParameter Name #" + name)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If (objDataReader IsNot Nothing) Then
                If (objDataReader.IsClosed = False) Then
                    objDataReader.Close()
                End If
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same flow and exception handling as the name overload, keyed on the primary key instead.
    ''' </summary>
    Public Function [Get](id As Long) As GED.PdfPropertiesParameter Implements IParametresPdfDal.Get
        Dim result As PdfPropertiesParameter = New PdfPropertiesParameter
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_Parametres_Pdf WHERE Id = :id"
        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try

            cmd = OracleCommon.CreateOracleTextCommand(sqlQuery, DataSourceConnection)
            Session.BindToTransaction(cmd)

            OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, id)

            objDataReader = cmd.ExecuteReader()

            If objDataReader.Read() Then
                result = CreatePdfMetadataParameterFromDataReader(objDataReader)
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
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If (objDataReader IsNot Nothing) Then
                If (objDataReader.IsClosed = False) Then
                    objDataReader.Close()
                End If
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' loadAllChild has no effect, so the result is identical to Get(id).
    ''' </summary>
    Public Function [Get](id As Long, loadAllChild As Boolean) As GED.PdfPropertiesParameter Implements IParametresPdfDal.[Get]
        Return [Get](id)
    End Function

    ''' <summary>
    ''' Loads every row, enabled or not, into a sortable binding list; the four interface overloads
    ''' below all end up here.
    ''' </summary>
    Public Function GetAll() As Commun.SortableBindingList(Of GED.PdfPropertiesParameter)
        Dim result As New Commun.SortableBindingList(Of PdfPropertiesParameter)
        Dim sqlQuery As String = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal FROM pgdoc_parametres_Pdf"

        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Try
            cmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(cmd)

            objDataReader = cmd.ExecuteReader()
            While (objDataReader.Read())
                result.Add(CreatePdfMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If (Not objDataReader Is Nothing) Then
                If (objDataReader.IsClosed = False) Then
                    objDataReader.Close()
                End If
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' idConvention is not used in the query, so every row is returned.
    ''' </summary>
    Public Function GetAll(idConvention As Long) As Commun.SortableBindingList(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As Commun.SortableBindingList(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' The search type, search text, loadAllChild and idConvention arguments are all ignored, so no
    ''' filtering happens.
    ''' </summary>
    Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, idConvention As Long) As Commun.SortableBindingList(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As Commun.SortableBindingList(Of GED.PdfPropertiesParameter) Implements IParametresPdfDal.GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Id 0 marks an unsaved entity. For example, an entity with Id 0 is inserted and comes back
    ''' with the generated key, while an entity with Id 17 is updated and the same instance is
    ''' returned.
    ''' </summary>
    Public Function Save(entity As GED.PdfPropertiesParameter) As GED.PdfPropertiesParameter Implements IParametresPdfDal.Save
        Dim returnValue As GED.PdfPropertiesParameter
        If entity.Id = 0 Then
            returnValue = SaveMetadataPdf(entity)
        Else ' update
            UpdateMetadataPdf(entity)
            returnValue = entity
        End If

        Return returnValue
    End Function
#End Region

#Region " Private functions "
    ''' <summary>
    ''' Maps the current reader row by ordinal, so any SELECT feeding it must keep the column order
    ''' noted below; reordering a query would put values in the wrong properties or fail on a type
    ''' read.
    ''' </summary>
    Private Function CreatePdfMetadataParameterFromDataReader(ByRef objReader As OracleDataReader) As PdfPropertiesParameter
        Dim objPdfMetadataParameter As New PdfPropertiesParameter
        'id,  enabled, creele, creepar, modifiele, modifiepar, name, id_modal
        With objReader
            objPdfMetadataParameter.Id = .GetInt64(0)
            ' enabled is read as text and turned into a Boolean by SetBooleanFromChar. Neither it
            ' nor name is checked for NULL, so a NULL in either column makes GetString throw.
            objPdfMetadataParameter.Enabled = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(1)))
            objPdfMetadataParameter.Name = BaseDAL.EncodeString(.GetString(6))

            ' The audit columns and id_modal are assigned only when not NULL; otherwise the new
            ' object keeps the values its constructor gave it.
            If Not .IsDBNull(2) Then
                objPdfMetadataParameter.CreerLe = .GetDateTime(2)
            End If

            If Not .IsDBNull(3) Then
                objPdfMetadataParameter.CreerPar = BaseDAL.EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objPdfMetadataParameter.ModifieLe = .GetDateTime(4)
            End If

            If Not .IsDBNull(5) Then
                objPdfMetadataParameter.ModifiePar = BaseDAL.EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(7) Then
                objPdfMetadataParameter.Id_Modal = .GetInt64(7)
            End If

        End With
        Return objPdfMetadataParameter
    End Function

#End Region

End Class
