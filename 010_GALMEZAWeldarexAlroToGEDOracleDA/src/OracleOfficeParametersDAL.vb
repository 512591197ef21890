' Reads and writes the rows of the pgdoc_Parametres_Office table, each turned into an
' OfficePropertiesParameter. Every method that talks to the database builds a text command on the
' session's Oracle connection and enlists it with Session.BindToTransaction before running it. On
' failure it logs through the shared logger and rethrows, and it disposes the command in Finally.
' All reads go through CreateOfficeMetadataParameterFromDataReader, which relies on the column
' order of the SELECT lists. Save chooses between insert and update by looking at the Id, and the
' extra interface overloads of Get and GetAll ignore their added arguments and delegate.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Objects


Public Class OracleOfficeParametersDAL
    Inherits BaseDAL
    Implements IParametresOfficeDal

    ''' <summary>
    ''' Shared by every method to record an error before it is rethrown or wrapped.
    ''' </summary>
    Private m_logger As Logger = LoggingManager.GetLogger

#Region "Properties"

    ''' <summary>
    ''' CType requires the session's connection to be an OracleConnection; any other connection type
    ''' raises InvalidCastException on first use.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so every row, whether enabled already or not, is set to
    ''' enabled=0 and gets the same modification timestamp.
    ''' </summary>
    Public Sub DisableAllActiveOfficeMetadataParameters() Implements IParametresOfficeDal.DisableAllActiveOfficeMetadataParameters
        Dim objCommand As OracleCommand = Nothing
        Try
            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE pgdoc_Parametres_Office SET enabled=0, ModifieLe=:Modifiele", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, Date.Now)
            ' The user name is stamped only when the current principal has a non-empty identity
            ' name; otherwise ModifiePar keeps its stored value.
            If Not String.IsNullOrEmpty(Threading.Thread.CurrentPrincipal.Identity.Name) Then
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, Threading.Thread.CurrentPrincipal.Identity.Name)
                ' Appended after the ModifieLe assignment so the SET list stays valid; with a
                ' named user the text ends "SET enabled=0, ModifieLe=:Modifiele,
                ' ModifiePar=:ModifiePar".
                objCommand.CommandText &= ", ModifiePar=:ModifiePar"
            End If
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DisableAllActiveOfficeMetadataParameters'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only rows with enabled=1 are returned, in whatever order Oracle yields since the query has
    ''' no ORDER BY; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Function FetchAllActiveMetadataOfficeParameters() As List(Of OfficePropertiesParameter) Implements IParametresOfficeDal.FetchAllActiveMetadataOfficeParameters
        Dim listOfficeMetadataParameter As New List(Of OfficePropertiesParameter)
        Dim strSQL As String
        Dim objDataReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        strSQL = "SELECT id,  enabled, creele, creepar, modifiele, modifiepar, name, id_modal" & _
                    " FROM pgdoc_parametres_Office" & _
                    " WHERE enabled=1"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objDataReader = objCommand.ExecuteReader
            While objDataReader.Read
                listOfficeMetadataParameter.Add(CreateOfficeMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllActiveMetadataOfficeParameters'", ex)
            Throw
        Finally
            ' The reader is closed before its command is disposed.
            If (objDataReader IsNot Nothing) AndAlso (Not objDataReader.IsClosed) Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return listOfficeMetadataParameter
    End Function

    ''' <summary>
    ''' count(*) always yields one row, so the result is 0 rather than an error when no row is
    ''' enabled; the scalar Oracle returns is converted to Integer by CType.
    ''' </summary>
    Public Function GetNbrActiveMetadataOfficeParameters() As Integer Implements IParametresOfficeDal.GetNbrActiveMetadataOfficeParameters
        Dim strSQL As String
        Dim nbrOfficeMetadataParameters As Integer
        Dim objCommand As OracleCommand = Nothing
        strSQL = "SELECT count(*) as nbr FROM pgdoc_parametres_Office WHERE enabled=1"
        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            nbrOfficeMetadataParameters = CType(objCommand.ExecuteScalar, Integer)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrActiveMetadataOfficeParameters'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return nbrOfficeMetadataParameters
    End Function
    ''' <summary>
    ''' Same query as the active fetch but without the enabled filter, so disabled rows are
    ''' included.
    ''' </summary>
    Public Function FetchAllMetadataOfficeParameters() As List(Of OfficePropertiesParameter) Implements IParametresOfficeDal.FetchAllMetadataOfficeParameters
        Dim listofficeMetadataParameter As New List(Of OfficePropertiesParameter)
        Dim strSQL As String
        Dim objDataReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        strSQL = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal" & _
                    " FROM pgdoc_parametres_Office"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objDataReader = objCommand.ExecuteReader
            While objDataReader.Read
                listofficeMetadataParameter.Add(CreateOfficeMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllMetadataOfficeParameters'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            ' Here the command is disposed first and the reader closed afterwards, and only if it
            ' is still open.
            If (objDataReader IsNot Nothing) AndAlso (Not objDataReader.IsClosed) Then objDataReader.Close()
        End Try
        Return listofficeMetadataParameter
    End Function

    ''' <summary>
    ''' Inserts a new row inside an anonymous PL/SQL block so that RETURNING ID INTO can fill the
    ''' :IDRETURN output bind. The generated key is then written back onto the object passed in,
    ''' which is also the value returned.
    ''' </summary>
    Public Function SaveMetadataOffice(ByVal newOfficeMetadataParameter As OfficePropertiesParameter) As OfficePropertiesParameter Implements IParametresOfficeDal.SaveMetadataOffice
        Dim strSQL As String
        Dim objCommand As OracleCommand = Nothing
        Try
            With newOfficeMetadataParameter
                strSQL = " DECLARE " &
                            "IDRETURN NUMBER(16); " &
                         "BEGIN " &
                            "INSERT INTO pgdoc_Parametres_Office " &
                            "( ENABLED, NAME, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, ID_MODAL) " &
                            " VALUES" &
                            " ( :enabled, :name, :Creele, :CreePar, :Modifiele, :ModifiePar, :idModal) " &
                            " returning ID into :IDRETURN; " &
                          " END; "

                objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "enabled", OracleDbType.Byte, .Enabled)
                OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, .Name)
                ' Called before the audit fields are bound, so whatever it sets on the object is
                ' what gets inserted into CREELE, CREEPAR, MODIFIELE and MODIFIEPAR.
                .ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Creele", OracleDbType.TimeStamp, .CreerLe)
                OracleCommon.AddParamToCommand(objCommand, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                ' An Id_Modal of 0 is stored as NULL; on read, a NULL id_modal is skipped, so the
                ' property keeps the value a new object starts with.
                If .Id_Modal = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idModal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idModal", OracleDbType.Int64, .Id_Modal)
                End If

                ' The output parameter is added last and by name, and it receives the ID produced
                ' by the insert.
                Dim oParam As New OracleParameter()
                oParam.OracleDbType = OracleDbType.Int64
                oParam.ParameterName = "IDRETURN"
                oParam.Direction = Data.ParameterDirection.Output
                objCommand.Parameters.Add(oParam)
                objCommand.ExecuteNonQuery()
                ' The output value is parsed through its string form; if the block raised,
                ' ExecuteNonQuery has already thrown, so this line is reached only after a
                ' successful insert.
                newOfficeMetadataParameter.Id = Int64.Parse(oParam.Value.ToString)
            End With

        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction SaveMetadataModele'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return newOfficeMetadataParameter
    End Function

    ''' <summary>
    ''' Updates only enabled, the modification audit fields and Id_Modal for the given id; the name
    ''' is never changed here. An id with no matching row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateMetadataOffice(ByVal objOfficeMetadataParameter As OfficePropertiesParameter) Implements IParametresOfficeDal.UpdateMetadataOffice
        Dim objCommand As OracleCommand = Nothing
        Try
            With objOfficeMetadataParameter
                objCommand = OracleCommon.CreateOracleTextCommand("UPDATE pgdoc_Parametres_Office SET enabled=:enabled, " & _
                                                                  "ModifieLe=:ModifieLe, ModifiePar=:ModifiePar, Id_Modal=:idModal" & _
                                                                  " WHERE id = :id", DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "enabled", OracleDbType.Byte, .Enabled)
                ' Runs before ModifieLe and ModifiePar are bound, so the values it sets on the
                ' object are the ones sent to the database.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(objCommand, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(objCommand, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, .Id)
                ' Same 0-to-NULL rule for Id_Modal as on insert.
                If .Id_Modal = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idModal", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idModal", OracleDbType.Int64, .Id_Modal)
                End If

                objCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataOffice'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns True whenever the DELETE executes without an exception, including when no row has
    ''' that id.
    ''' </summary>
    Public Function Delete(ByVal id As Int64) As Boolean Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).Delete
        Dim objCommand As OracleCommand = Nothing
        Try
            objCommand = OracleCommon.CreateOracleTextCommand(
                                                      "DELETE FROM pgdoc_Parametres_Office WHERE id = :id",
                                                      DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "ID", OracleDbType.Int64, id)

            objCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Looks a row up by exact name and returns the first one read if several share it. No match
    ''' raises RecordInexistantException, which passes through unlogged. A DALException is logged
    ''' and rethrown, and any other exception is logged and wrapped in a new DALException.
    ''' </summary>
    Public Function [Get](ByVal name As String) As OfficePropertiesParameter
        Dim objEntity As New OfficePropertiesParameter
        Dim strSQL As String
        Dim objDataReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        strSQL = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal" & _
                 " FROM pgdoc_Parametres_Office" & _
                 " WHERE name = :name"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "name", OracleDbType.Varchar2, name)
            objDataReader = objCommand.ExecuteReader

            ' Only the first row is read; any further rows with the same name are ignored.
            If objDataReader.Read Then
                objEntity = CreateOfficeMetadataParameterFromDataReader(objDataReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to " & _
                "OfficePropertiesParameter" & " Name #" & name)
            End If

        Catch exp As RecordInexistantException
            ' Listed before the general handlers so a missing record is rethrown as is, rather
            ' than logged and wrapped as a DALException.
            Throw
        Catch exp As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", exp)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            ' The message is the fixed prefix joined directly to the inner message, with no
            ' separator; the original exception is kept as InnerException.
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If (objDataReader IsNot Nothing) AndAlso (Not objDataReader.IsClosed) Then objDataReader.Close()
        End Try

        Return objEntity
    End Function
    ''' <summary>
    ''' Same lookup and exception handling as the name overload, but keyed on the primary id.
    ''' </summary>
    Public Function [Get](ByVal id As Int64) As OfficePropertiesParameter Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).[Get]
        Dim objEntity As New OfficePropertiesParameter
        Dim strSQL As String
        Dim objDataReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        strSQL = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal" & _
                 " FROM pgdoc_Parametres_Office" & _
                 " WHERE Id = :id"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, id)
            objDataReader = objCommand.ExecuteReader

            If objDataReader.Read Then
                objEntity = CreateOfficeMetadataParameterFromDataReader(objDataReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to " & _
                "OfficePropertiesParameter" & " ID #" & id)
            End If

        Catch exp As RecordInexistantException
            Throw
        Catch exp As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", exp)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException("Erreur à l'exécution de la fonction '[Get]'" & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If (objDataReader IsNot Nothing) AndAlso (Not objDataReader.IsClosed) Then objDataReader.Close()
        End Try

        Return objEntity
    End Function
    ''' <summary>
    ''' loadAllChild is ignored; the result is the same as Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Int64, ByVal loadAllChild As Boolean) As OfficePropertiesParameter Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).[Get]
        Return Me.Get(id)
    End Function
    ''' <summary>
    ''' Returns every row, disabled ones included, as a sortable binding list rather than a List.
    ''' </summary>
    Public Function GetAll() As Commun.SortableBindingList(Of OfficePropertiesParameter)
        Dim objBindingList As New Commun.SortableBindingList(Of OfficePropertiesParameter)
        Dim strSQL As String
        Dim objDataReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        strSQL = "SELECT id, enabled, creele, creepar, modifiele, modifiepar, name, id_modal" & _
                 " FROM pgdoc_parametres_Office"

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objDataReader = objCommand.ExecuteReader
            While objDataReader.Read
                objBindingList.Add(CreateOfficeMetadataParameterFromDataReader(objDataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)

            Throw
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If (objDataReader IsNot Nothing) AndAlso (Not objDataReader.IsClosed) Then objDataReader.Close()
        End Try

        Return objBindingList
    End Function
    ''' <summary>
    ''' idConvention is not used; the full table is returned.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of OfficePropertiesParameter) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).GetAll
        Return GetAll()
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As Commun.SortableBindingList(Of OfficePropertiesParameter) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' The search type, search text, loadAllChild and idConvention are all ignored, so no filtering
    ''' happens here.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of OfficePropertiesParameter) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' Like the other overloads, this ignores its arguments and returns the unfiltered table.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of OfficePropertiesParameter) Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).GetAll
        Return GetAll()
    End Function

    ''' <summary>
    ''' An Id of 0 marks a new entity: it is inserted and comes back carrying the generated Id. Any
    ''' other Id is treated as existing and updated, and the same instance is returned.
    ''' </summary>
    Public Function Save(ByVal entity As OfficePropertiesParameter) As OfficePropertiesParameter Implements GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter).Save
        If entity.Id = 0 Then
            Return SaveMetadataOffice(entity)
        End If
        UpdateMetadataOffice(entity)
        Return entity
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Maps a row by column position, so every SELECT in this class must keep the order id(0),
    ''' enabled(1), creele(2), creepar(3), modifiele(4), modifiepar(5), name(6), id_modal(7). Id,
    ''' enabled and name are read without a NULL check and must be non-null; the other columns are
    ''' assigned only when present.
    ''' </summary>
    Private Function CreateOfficeMetadataParameterFromDataReader(ByRef objReader As OracleDataReader) As OfficePropertiesParameter
        Dim objOfficeMetadataParameter As New OfficePropertiesParameter
        With objReader
            objOfficeMetadataParameter.Id = .GetInt64(0)
            ' The enabled column is read as text and turned into a Boolean by SetBooleanFromChar,
            ' after passing through EncodeString.
            objOfficeMetadataParameter.Enabled = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(1)))
            objOfficeMetadataParameter.Name = EncodeString(.GetString(6))
            If Not .IsDBNull(2) Then objOfficeMetadataParameter.CreerLe = .GetDateTime(2)
            If Not .IsDBNull(3) Then objOfficeMetadataParameter.CreerPar = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objOfficeMetadataParameter.ModifieLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then objOfficeMetadataParameter.ModifiePar = EncodeString(.GetString(5))
            ' A NULL id_modal leaves the property unassigned, which pairs with the rule that a 0
            ' Id_Modal is written back as NULL.
            If Not .IsDBNull(7) Then objOfficeMetadataParameter.Id_Modal = .GetInt64(7)
        End With
        Return objOfficeMetadataParameter
    End Function

#End Region
End Class
