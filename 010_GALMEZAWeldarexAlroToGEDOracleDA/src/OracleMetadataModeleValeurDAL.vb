' Reads, inserts and deletes rows of ged_modeleMetadonneeValeur on the Oracle connection held by
' the inherited Session. Each command is created on that connection and passed to
' Session.BindToTransaction before it runs, but no method here begins, commits or rolls back a
' transaction itself. Rows read back are turned into ModeleMetadonneeValeur objects by the shared
' CreateModeleMetadonneeValeurFromDataReader, which relies on the column order of
' SQLFETCHMETADATAMODELEVALEUR. Failures are logged and rethrown as a DALException that wraps the
' original exception, except a validation exception on save, which passes through unchanged.
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleMetadataModeleValeurDAL : Inherits BaseDAL : Implements IMetadataModeleValeurDAL
    ''' <summary>
    ''' The method name fills {0}, and each caller appends the caught exception's message after the
    ''' trailing colon, e.g. "...execute the 'SaveMetadataModeleValeur' command on the Oracle data
    ''' source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
      "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Callers append their own WHERE and ORDER BY clauses to this text. The mapper reads id,
    ''' idModele and valeur by ordinals 0 to 2, so reordering these columns breaks it.
    ''' </summary>
    Private Const SQLFETCHMETADATAMODELEVALEUR As String = _
"SELECT id, idModele, valeur, disabledate FROM ged_modeleMetadonneeValeur"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return Session.Connection
        End Get
    End Property

    ''' <summary>
    ''' Returns the values of one model ordered by Id. When insertBlankItem is True, a default
    ''' ModeleMetadonneeValeur is placed first, so two matching rows give a list of three. No
    ''' matching rows give an empty list, or a list holding only the blank item.
    ''' </summary>
    Public Function FetchModeleMetadonneeValeurList(ByVal IDModele As Long, ByVal insertBlankItem As Boolean) As ModeleMetadonneeValeurList Implements IMetadataModeleValeurDAL.FetchModeleMetadonneeValeurList
        Dim list As New ModeleMetadonneeValeurList
        Dim dataReader As OracleDataReader = Nothing
        Dim dataSourceCmd As OracleCommand = Nothing

        Dim sql As String = SQLFETCHMETADATAMODELEVALEUR & " WHERE idModele = :IDModele ORDER BY Id "


        Try
            dataSourceCmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)

            Session.BindToTransaction(dataSourceCmd)

            OracleCommon.AddParamToCommand(dataSourceCmd, "IDModele", OracleDbType.Int64, IDModele)
            ' The blank item is added before the reader runs so that it always stays at index 0,
            ' ahead of the database rows.
            If insertBlankItem Then
                list.Add(New ModeleMetadonneeValeur)
            End If
            dataReader = dataSourceCmd.ExecuteReader()

            While dataReader.Read()
                list.Add(CreateModeleMetadonneeValeurFromDataReader(dataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeValeurList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeValeurList") & ex.Message, ex)

        Finally
            ' The reader is closed only if ExecuteReader got far enough to return one and it is
            ' still open.
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try

        Return list
    End Function

    Public Function FetchModeleMetadonneeValeur(ByVal ID As Long) As ModeleMetadonneeValeur Implements IMetadataModeleValeurDAL.FetchModeleMetadonneeValeur
        Return Nothing
    End Function


    ''' <summary>
    ''' Looks up the value row whose valeur equals the given string exactly for one model. The loop
    ''' overwrites modele on each row, so with several matches the last row read is returned; since
    ''' there is no ORDER BY, which one that is depends on the database. No match returns Nothing.
    ''' </summary>
    Public Function GetModeleMetadonneValeurDependValeur(ByVal IdModele As Long, ByVal valeur As String) As ModeleMetadonneeValeur Implements IMetadataModeleValeurDAL.GetModeleMetadonneValeurDependValeur
        Dim modele As ModeleMetadonneeValeur = Nothing
        Dim sql As String = SQLFETCHMETADATAMODELEVALEUR & " WHERE idModele = :IDModele and valeur = :valeur"

        Dim dataReader As OracleDataReader = Nothing
        Dim dataSourceCmd As OracleCommand = Nothing

        Try
            dataSourceCmd = New OracleCommand
            dataSourceCmd.CommandType = CommandType.Text
            dataSourceCmd.Connection = DataSourceConnection
            Session.BindToTransaction(dataSourceCmd)
            dataSourceCmd.CommandText = sql
            OracleCommon.AddParamToCommand(dataSourceCmd, "IDModele", OracleDbType.Int64, IdModele)
            OracleCommon.AddParamToCommand(dataSourceCmd, "valeur", OracleDbType.Varchar2, valeur)
            dataReader = dataSourceCmd.ExecuteReader()

            While dataReader.Read()
                modele = (CreateModeleMetadonneeValeurFromDataReader(dataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetModeleMetadonneeValeurDependValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetModeleMetadonneValeurDependValeur") & ex.Message, ex)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try

        Return modele
    End Function

    ''' <summary>
    ''' The INSERT runs inside an anonymous PL/SQL block so that RETURNING ID INTO can hand the
    ''' generated key back through the IDRETURN output parameter. The same instance that was passed
    ''' in gets that Id and is returned.
    ''' </summary>
    Public Function SaveMetadataModeleValeur(newMDModele As ModeleMetadonneeValeur) As ModeleMetadonneeValeur Implements IMetadataModeleValeurDAL.SaveMetadataModeleValeur
        Dim dataSourceCmd As OracleCommand = Nothing

        Try
            With newMDModele
                dataSourceCmd = OracleCommon.CreateOracleTextCommand(" DECLARE " & _
                    "IDRETURN NUMBER(16); " & _
                    "BEGIN " & _
                    "INSERT INTO GED_MODELEMETADONNEEVALEUR " & _
                    "(IDMODELE, VALEUR, DISABLEDATE) " & _
                    "VALUES " & _
                    "(:IDMODELE, :VALEUR, :DISABLEDATE) returning ID into :IDRETURN; " & _
                    "END; ", DataSourceConnection)
                Session.BindToTransaction(dataSourceCmd)
                OracleCommon.AddParamToCommand(dataSourceCmd, "IDMODELE", OracleDbType.Int64, .IdModele)
                OracleCommon.AddParamToCommand(dataSourceCmd, "VALEUR", OracleDbType.Varchar2, .Valeur)
                ' A DisableDate of Nothing is bound as DBNull.Value so that the column is stored
                ' as NULL.
                If (newMDModele.DisableDate Is Nothing) Then
                    OracleCommon.AddParamToCommand(dataSourceCmd, "DISABLEDATE", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(dataSourceCmd, "DISABLEDATE", OracleDbType.Date, .DisableDate)
                End If

                Dim idReturnParam As New OracleParameter
                idReturnParam.OracleDbType = OracleDbType.Int64
                idReturnParam.ParameterName = "IDRETURN"
                idReturnParam.Direction = ParameterDirection.Output
                dataSourceCmd.Parameters.Add(idReturnParam)

                dataSourceCmd.ExecuteNonQuery()
                ' The output value is converted through its string form, e.g. a returned 1052
                ' becomes the Long 1052.
                .Id = Long.Parse(idReturnParam.Value.ToString())
            End With

        Catch ex As ModeleMetadonneeValidationException
            m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModeleValeur'", ex)
            ' The validation exception is rethrown unchanged so callers can still catch it by its
            ' own type; every other failure is wrapped in a DALException below.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModeleValeur") & ex.Message, ex)

        Finally
            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try
        Return newMDModele
    End Function

    Public Sub UpdateMetadataModeleValeur(objMDModele As ModeleMetadonneeValeur) Implements IMetadataModeleValeurDAL.UpdateMetadataModeleValeur
    End Sub

    Public Sub DeleteMetadataModeleValeur(ID As Long) Implements IMetadataModeleValeurDAL.DeleteMetadataModeleValeur
    End Sub

    ''' <summary>
    ''' Removes every value row of the given model in one statement. Zero matching rows is not
    ''' treated as an error.
    ''' </summary>
    Public Sub DeleteAllMetadataModeleValeur(IDModele As Long) Implements IMetadataModeleValeurDAL.DeleteAllMetadataModeleValeur
        Dim sql As String = "DELETE FROM ged_modeleMetadonneeValeur WHERE idModele = :idModele"

        Dim dataSourceCmd As OracleCommand = Nothing

        Try
            dataSourceCmd = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(dataSourceCmd)

            OracleCommon.AddParamToCommand(dataSourceCmd, "idModele", OracleDbType.Int64, IDModele)

            dataSourceCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMetadataModeleValeur") & ex.Message, ex)
        Finally
            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' This method is Shared so other code can map reader rows without an instance. id and idModele
    ''' are read without a null check. valeur is read by position, while DisableDate is found by
    ''' column name. A NULL valeur or disabledate leaves that property at its default.
    ''' </summary>
    Public Shared Function CreateModeleMetadonneeValeurFromDataReader(ByRef objReader As OracleDataReader) As ModeleMetadonneeValeur
        Dim obj As New ModeleMetadonneeValeur

        With objReader
            obj.Id = .GetInt64(0)
            obj.IdModele = .GetInt64(1)
            If Not .IsDBNull(2) Then obj.Valeur = EncodeString((.GetString(2)))
            If Not .IsDBNull(.GetOrdinal("DisableDate")) Then obj.DisableDate = .GetDateTime(.GetOrdinal("DisableDate"))
        End With

        Return obj
    End Function
End Class
