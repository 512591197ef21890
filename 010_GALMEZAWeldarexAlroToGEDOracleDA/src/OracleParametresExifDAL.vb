' Oracle data access for the pgdoc_Parametres_Exif table. It can insert a row and read back its
' generated id, update the enabled and modal fields, disable every row, list all rows or only
' enabled ones, and count enabled rows. Each command is built on the inherited session's
' connection and bound to that session's transaction before it runs, so all calls share the
' caller's transaction. Both queries map rows through one private helper that depends on their
' column order. Errors are logged and rethrown, and commands and readers are disposed in Finally
' blocks.
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class OracleParametresExifDAL
   Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
   Implements GED.DAL.IParametresExifDAL


#Region "Private constant/shared"

   ''' <summary>
   ''' Shared by every method's Catch block, which logs the exception and then rethrows it
   ''' unchanged.
   ''' </summary>
   Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Constructeurs"

#End Region

#Region "Propriétés"

   ''' <summary>
   ''' The cast throws InvalidCastException if the session holds a connection that is not an
   ''' OracleConnection.
   ''' </summary>
   Private ReadOnly Property DataSourceConnection() As OracleConnection
      Get
         Return CType(MyBase.Session.Connection, OracleConnection)
      End Get
   End Property


#End Region


#Region "Méthodes"

   ''' <summary>
   ''' The insert runs inside an anonymous PL/SQL block so that RETURNING ID can fill the :IDRETURN
   ''' output parameter. The generated id is written back onto the same object, which is then
   ''' returned.
   ''' </summary>
   Public Function SaveMetadataExif(ByVal newExifMetadataParameter As ExifMetadataParameter) As ExifMetadataParameter Implements GED.DAL.IParametresExifDAL.SaveMetadataExif
      Dim objexifmeta As OracleCommand = Nothing

      Try
         With newExifMetadataParameter
            objexifmeta = CreateOracleTextCommand(" DECLARE IDRETURN NUMBER(16); " & _
            "BEGIN " & _
            "INSERT INTO pgdoc_Parametres_Exif (ID_EXIF, ID_MODAL, ENABLED, NAME, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " & _
            "VALUES (:idExif, :idModal, :enabled, :name, :Creele, :CreePar, :Modifiele, :ModifiePar) returning ID into :IDRETURN; " & _
            "END; ", DataSourceConnection)
            ' Binding to the session transaction makes the insert commit or roll back together
            ' with the caller's other work.
            MyBase.Session.BindToTransaction(objexifmeta)

            AddParamToCommand(objexifmeta, "idExif", OracleDbType.Int32, .IdExif)

            ' An IdModal of 0 means no modal and is stored as NULL. When reading, the mapper skips
            ' the assignment for a NULL id_modal.
            If .IdModal = 0 Then
               AddParamToCommand(objexifmeta, "idModal", OracleDbType.Int64, DBNull.Value)
            Else
               AddParamToCommand(objexifmeta, "idModal", OracleDbType.Int64, .IdModal)
            End If

            AddParamToCommand(objexifmeta, "enabled", OracleDbType.Byte, .Enabled)
            AddParamToCommand(objexifmeta, "name", OracleDbType.Varchar2, .Name)
            ' Called before the four audit parameters are added, so the bound creation and
            ' modification values are the ones it has just set.
            .ModifyDateCreeUserProperties()
            AddParamToCommand(objexifmeta, "Creele", OracleDbType.TimeStamp, .CreerLe)
            AddParamToCommand(objexifmeta, "CreePar", OracleDbType.Varchar2, .CreerPar)
            AddParamToCommand(objexifmeta, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
            AddParamToCommand(objexifmeta, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

            Dim retparameter As New OracleParameter()
            retparameter.OracleDbType = OracleDbType.Int64
            retparameter.ParameterName = "IDRETURN"
            retparameter.Direction = ParameterDirection.Output
            objexifmeta.Parameters.Add(retparameter)

            objexifmeta.ExecuteNonQuery()

            ' Converting through ToString and Long.Parse turns the provider-specific output value
            ' into a Long.
            newExifMetadataParameter.Id = Long.Parse(retparameter.Value.ToString())

         End With

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModele'", ex)
         Throw
      Finally
         If Not objexifmeta Is Nothing Then objexifmeta.Dispose()
      End Try
      ' The caller gets back the same instance it passed in, now carrying the database id.
      Return newExifMetadataParameter
   End Function

   ''' <summary>
   ''' Only enabled, id_modal and the modification audit columns are rewritten. Name, id_exif and
   ''' the creation fields stay as stored.
   ''' </summary>
   Public Sub UpdateMetadataExif(ByVal objExifMetadataParameter As ExifMetadataParameter) Implements GED.DAL.IParametresExifDAL.UpdateMetadataExif
      Dim objexifupdate As OracleCommand = Nothing

      Try
         With objExifMetadataParameter
            objexifupdate = CreateOracleTextCommand("UPDATE pgdoc_Parametres_Exif SET enabled=:enabled, id_modal=:idmodal, ModifieLe=:ModifieLe, ModifiePar=:ModifiePar WHERE id = :id", DataSourceConnection)
            MyBase.Session.BindToTransaction(objexifupdate)

            ' Same rule as the insert: an IdModal of 0 becomes NULL.
            If .IdModal = 0 Then
               AddParamToCommand(objexifupdate, "idModal", OracleDbType.Int64, DBNull.Value)
            Else
               AddParamToCommand(objexifupdate, "idModal", OracleDbType.Int64, .IdModal)
            End If

            AddParamToCommand(objexifupdate, "enabled", OracleDbType.Byte, .Enabled)

            ' Refreshes the modification audit values before they are bound.
            .ModifyDateModifUserProperties()
            AddParamToCommand(objexifupdate, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
            AddParamToCommand(objexifupdate, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

            ' Id selects the row. If no row matches, ExecuteNonQuery affects zero rows and this
            ' method raises nothing.
            AddParamToCommand(objexifupdate, "ID", OracleDbType.Int64, objExifMetadataParameter.Id)

            objexifupdate.ExecuteNonQuery()
         End With

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataExif'", ex)
         Throw
      Finally
         If Not objexifupdate Is Nothing Then objexifupdate.Dispose()
      End Try

   End Sub

   ''' <summary>
   ''' There is no WHERE clause, so every row gets enabled=0, including rows already disabled. Each
   ''' row is stamped with the current local time.
   ''' </summary>
   Public Sub DisableAllActiveExifMetadataParameters() Implements GED.DAL.IParametresExifDAL.DisableAllActiveExifMetadataParameters
      Dim objdisablecommand As OracleCommand = Nothing

      Try
         objdisablecommand = CreateOracleTextCommand("UPDATE pgdoc_Parametres_Exif SET enabled=0, ModifieLe=:Modifiele", DataSourceConnection)
         MyBase.Session.BindToTransaction(objdisablecommand)

         AddParamToCommand(objdisablecommand, "Modifiele", OracleDbType.TimeStamp, Date.Now)


         ' ModifiePar is set only when the current principal has a non-empty name; otherwise the
         ' stored ModifiePar is kept. The clause is appended after its parameter is added, which
         ' is fine because both are in place before execution.
         If Not String.IsNullOrEmpty(System.Threading.Thread.CurrentPrincipal.Identity.Name) Then
            AddParamToCommand(objdisablecommand, "ModifiePar", OracleDbType.Varchar2, System.Threading.Thread.CurrentPrincipal.Identity.Name)
            objdisablecommand.CommandText &= ", ModifiePar=:ModifiePar"
         End If

         objdisablecommand.ExecuteNonQuery()
      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'DisableAllActiveExifMetadataParameters'", ex)
         Throw
      Finally
         If Not objdisablecommand Is Nothing Then objdisablecommand.Dispose()
      End Try
   End Sub

   ''' <summary>
   ''' Returns every row whatever its enabled value, or an empty list when the table is empty.
   ''' </summary>
   Public Function FetchAllMetadataExifParameters() As System.Collections.Generic.List(Of ExifMetadataParameter) Implements GED.DAL.IParametresExifDAL.FetchAllMetadataExifParameters
      Dim listExifMetadataParameters As New List(Of ExifMetadataParameter)
      Dim sqlstring As String = _
      "SELECT id, id_exif, id_modal, enabled, name, creepar, creele, modifiepar, modifiele" & _
       " FROM pgdoc_parametres_exif"

      Dim exifMetadataParameterReader As OracleDataReader = Nothing
      Dim getexifmeta As OracleCommand = Nothing
      Try

         getexifmeta = CreateOracleTextCommand(sqlstring, DataSourceConnection)
         MyBase.Session.BindToTransaction(getexifmeta)
         exifMetadataParameterReader = getexifmeta.ExecuteReader()

         While exifMetadataParameterReader.Read
            listExifMetadataParameters.Add(CreateExifMetadataParameterFromDataReader(exifMetadataParameterReader))
         End While

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllEnabledMetadataExif'", ex)
         Throw
      Finally

         ' The reader is closed and disposed only if it was created and is still open, so a
         ' failure before ExecuteReader leaves nothing to release.
         If Not exifMetadataParameterReader Is Nothing AndAlso Not exifMetadataParameterReader.IsClosed Then
            exifMetadataParameterReader.Close()
            exifMetadataParameterReader.Dispose()
         End If

         ' Disposed after the reader, because the reader depends on this command.
         If Not getexifmeta Is Nothing Then getexifmeta.Dispose()
      End Try
      Return listExifMetadataParameters

   End Function

   ''' <summary>
   ''' Same as FetchAllMetadataExifParameters, but only rows with enabled=1 are returned.
   ''' </summary>
   Public Function FetchAllActiveMetadataExifParameters() As System.Collections.Generic.List(Of ExifMetadataParameter) Implements GED.DAL.IParametresExifDAL.FetchAllActiveMetadataExifParameters
      Dim listExifMetadataParameters As New List(Of ExifMetadataParameter)
      Dim sqlstring As String = _
      "SELECT id, id_exif, id_modal, enabled, name, creepar, creele, modifiepar, modifiele" & _
      " FROM pgdoc_parametres_exif WHERE enabled=1"
      Dim exifMetadataParameterReader As OracleDataReader = Nothing
      Dim getexifmeta As OracleCommand = Nothing
      Try

         getexifmeta = CreateOracleTextCommand(sqlstring, DataSourceConnection)
         MyBase.Session.BindToTransaction(getexifmeta)
         exifMetadataParameterReader = getexifmeta.ExecuteReader()

         While exifMetadataParameterReader.Read
            listExifMetadataParameters.Add(CreateExifMetadataParameterFromDataReader(exifMetadataParameterReader))
         End While

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'FetchAllEnabledMetadataExif'", ex)
         Throw
      Finally

         If Not exifMetadataParameterReader Is Nothing AndAlso Not exifMetadataParameterReader.IsClosed Then
            exifMetadataParameterReader.Close()
            exifMetadataParameterReader.Dispose()
         End If

         If Not getexifmeta Is Nothing Then getexifmeta.Dispose()
      End Try
      Return listExifMetadataParameters

   End Function

   ''' <summary>
   ''' Counts the rows with enabled=1, giving the number FetchAllActiveMetadataExifParameters would
   ''' return inside the same transaction.
   ''' </summary>
   Public Function GetNbrActiveMetadataExifParameters() As Integer Implements GED.DAL.IParametresExifDAL.GetNbrActiveMetadataExifParameters
      Dim nbrExif As Integer

      Dim sqlstring As String = "SELECT count(*) as nbr FROM pgdoc_parametres_exif WHERE enabled=1"

      Dim getexifmeta As OracleCommand = Nothing
      Try

         getexifmeta = CreateOracleTextCommand(sqlstring, DataSourceConnection)
         MyBase.Session.BindToTransaction(getexifmeta)

         ' CInt converts the numeric scalar that count(*) returns into an Integer.
         nbrExif = CInt(getexifmeta.ExecuteScalar())

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrActiveMetadataExifParameters'", ex)
         Throw
      Finally
         If Not getexifmeta Is Nothing Then getexifmeta.Dispose()
      End Try
      Return nbrExif

   End Function

   ''' <summary>
   ''' Column ordinals 0 to 8 must match the SELECT lists in both fetch methods: id, id_exif,
   ''' id_modal, enabled, name, creepar, creele, modifiepar, modifiele. Reordering those columns
   ''' silently shifts the mapping.
   ''' </summary>
   Private Function CreateExifMetadataParameterFromDataReader(ByRef objReader As OracleDataReader) As ExifMetadataParameter
      Dim exifParameter As New ExifMetadataParameter

      With objReader
         exifParameter.Id = .GetInt64(0)
         exifParameter.IdExif = .GetInt32(1)
         ' Only id_modal and the audit columns are checked for NULL. A NULL id, id_exif, enabled
         ' or name makes the typed getter throw.
         If Not .IsDBNull(2) Then exifParameter.IdModal = .GetInt64(2)
         ' Enabled is read as text and turned into a Boolean by SetBooleanFromChar, while the
         ' write methods bind it as a Byte.
         exifParameter.Enabled = SetBooleanFromChar(Commun.DAL.BaseDAL.EncodeString(.GetString(3)))
         exifParameter.Name = Commun.DAL.BaseDAL.EncodeString(.GetString(4))

         If Not .IsDBNull(5) Then exifParameter.CreerPar = Commun.DAL.BaseDAL.EncodeString(.GetString(5))
         If Not .IsDBNull(6) Then exifParameter.CreerLe = .GetDateTime(6)
         If Not .IsDBNull(7) Then exifParameter.ModifiePar = Commun.DAL.BaseDAL.EncodeString(.GetString(7))
         If Not .IsDBNull(8) Then exifParameter.ModifieLe = .GetDateTime(8)

      End With
      Return exifParameter
   End Function

#End Region


End Class
