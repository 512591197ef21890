' Maps the ged_modeleMetadonneeValeur table, the allowed values attached to a metadata model, to
' ModeleMetadonneeValeur objects and back. The three readers start from one shared SELECT text,
' add a WHERE clause, and turn each row into an object through
' CreateModeleMetadonneeValeurFromDataReader. Insert, update and the two deletes each run one
' parameterised statement. Every command is created on the session's connection and passed to
' Session.BindToTransaction before it executes. None of these methods commits, so transaction
' boundaries belong to the caller. Each failure is logged and then rethrown, in most cases wrapped
' in DALException.
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Partial Public Class MssqlMetadataModeleValeurDAL
    Inherits BaseDAL
    Implements IMetadataModeleValeurDAL

    ''' <summary>
    ''' Format pattern for every DALException message. {0} receives the method name and the caught
    ''' exception's own message is appended after the colon, e.g. "...execute the
    ''' 'SaveMetadataModeleValeur' command on the Mssql data source: " followed by the SQL error
    ''' text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Shared by all instances. Each catch block logs here before rethrowing, so a failure is
    ''' recorded even when the caller swallows the exception.
    ''' </summary>
    Private Shared m_logger As Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' The column order matters because CreateModeleMetadonneeValeurFromDataReader reads id,
    ''' idModele and valeur by position 0, 1 and 2. New columns must go after them, or the mapper
    ''' must change with them.
    ''' </summary>
    Private Const SQLFETCHMETADATAMODELEVALEUR As String = "SELECT id, idModele, valeur, disabledate FROM ged_modeleMetadonneeValeur"

    ''' <summary>
    ''' The session exposes its connection as a general type. DirectCast throws InvalidCastException
    ''' when it is not a SqlConnection, so this class only works with a Mssql session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns every value of one model, ordered by Id. With insertBlankItem the list starts with
    ''' an empty ModeleMetadonneeValeur, so three stored rows give four items with the blank at
    ''' index 0. A model with no rows yields an empty list, or a list holding only the blank.
    ''' </summary>
    Public Function FetchModeleMetadonneeValeurList(ByVal IDModele As Long, ByVal insertBlankItem As Boolean) As ModeleMetadonneeValeurList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.FetchModeleMetadonneeValeurList
        Dim Results As New ModeleMetadonneeValeurList
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing
        Dim sql As String = String.Concat(SQLFETCHMETADATAMODELEVALEUR, " WHERE idModele = @IDModele ORDER BY Id")

        Try

            objCommand = New SqlCommand
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = DataSourceConnection
            Session.BindToTransaction(objCommand)
            objCommand.CommandText = sql

            MssqlCommun.AddParamToCommand(objCommand, "IDModele", SqlDbType.BigInt, IDModele)
            ' The blank is added before ExecuteReader, so it stays first whatever the query
            ' returns. If the query then fails, the partly filled list is never returned because
            ' the exception propagates.
            If insertBlankItem Then
                Results.Add(New ModeleMetadonneeValeur())
            End If
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                Results.Add(CreateModeleMetadonneeValeurFromDataReader(objReader))
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeValeurList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeValeurList") & ex.Message, ex)

        Finally

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

            ' The reader is closed only when it was actually opened and is still open, so a
            ' failure inside ExecuteReader does not cause a second error here.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If

        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Shared, so any reader positioned on a row with this column layout can be mapped; Read must
    ''' already have returned True. Id and IdModele are read without a null check, so a NULL in
    ''' either makes GetInt64 throw. A NULL valeur leaves Valeur unset. DisableDate is located by
    ''' name, and GetOrdinal falls back to a case-insensitive match against the lower-case
    ''' disabledate column.
    ''' </summary>
    Public Shared Function CreateModeleMetadonneeValeurFromDataReader(ByRef objReader As SqlDataReader) As ModeleMetadonneeValeur
        Dim Results As New ModeleMetadonneeValeur()

        With objReader
            Results.Id = .GetInt64(0)
            Results.IdModele = .GetInt64(1)

            If Not .IsDBNull(2) Then
                Results.Valeur = MssqlMetadataModeleValeurDAL.EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(.GetOrdinal("DisableDate")) Then
                Results.DisableDate = .GetDateTime(.GetOrdinal("DisableDate"))
            End If
        End With

        Return Results
    End Function

    ''' <summary>
    ''' Looks up a value by its text within one model. Every matching row is read and each one
    ''' overwrites res, so with duplicates the last row read is returned, and with no match the
    ''' result is Nothing. The comparison on valeur follows the column's collation.
    ''' </summary>
    Public Function GetModeleMetadonneValeurDependValeur(IdModele As Long, valeur As String) As ModeleMetadonneeValeur Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.GetModeleMetadonneValeurDependValeur
        Dim res As ModeleMetadonneeValeur = Nothing
        Dim sql As String = String.Concat(SQLFETCHMETADATAMODELEVALEUR, " WHERE idModele = @IDModele and valeur = @valeur")
        Dim objReader As SqlDataReader = Nothing
        Dim Command As SqlCommand = Nothing

        Try

            Command = New SqlCommand
            Command.CommandType = CommandType.Text
            Command.Connection = DataSourceConnection
            Session.BindToTransaction(Command)
            Command.CommandText = sql

            MssqlCommun.AddParamToCommand(Command, "IDModele", SqlDbType.BigInt, IdModele)
            MssqlCommun.AddParamToCommand(Command, "valeur", SqlDbType.NVarChar, valeur)

            objReader = Command.ExecuteReader()

            While objReader.Read
                res = CreateModeleMetadonneeValeurFromDataReader(objReader)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetModeleMetadonneValeurDependValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetModeleMetadonneValeurDependValeur") & ex.Message, ex)
        Finally
            If Not Command Is Nothing Then
                Command.Dispose()
            End If

            If Not (objReader Is Nothing) AndAlso Not (objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Inserts the value as a new row and returns the same object with Id set to the identity
    ''' generated by that insert. Any Id already on the input is ignored.
    ''' </summary>
    Public Function SaveMetadataModeleValeur(ByVal newMDModele As ModeleMetadonneeValeur) As ModeleMetadonneeValeur Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.SaveMetadataModeleValeur

        Dim objCommand As SqlCommand = Nothing

        Try
            With newMDModele
                ' SET @Id = SCOPE_IDENTITY() runs in the same batch, so the key returned is the
                ' one this INSERT produced, not one created by a trigger or by another session.
                objCommand = MssqlCommun.CreateMssqlTextCommand("INSERT INTO ged_modeleMetadonneeValeur (idmodele, valeur, disabledate) VALUES (@idmodele, @valeur, @disabledate) SET @Id = SCOPE_IDENTITY()", Me.DataSourceConnection)

                Session.BindToTransaction(objCommand)

                MssqlCommun.AddParamToCommand(objCommand, "idModele", SqlDbType.BigInt, .IdModele)
                MssqlCommun.AddParamToCommand(objCommand, "valeur", SqlDbType.NVarChar, .Valeur)

                ' A DisableDate of Nothing is sent as DBNull.Value, so the column is stored as
                ' NULL. The reader later leaves DisableDate unset for such a row.
                If .DisableDate IsNot Nothing Then
                    MssqlCommun.AddParamToCommand(objCommand, "disabledate", SqlDbType.DateTime, .DisableDate)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "disabledate", SqlDbType.DateTime, DBNull.Value)
                End If

                Dim outputIdParam As New SqlParameter("@Id", SqlDbType.BigInt)
                outputIdParam.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(outputIdParam)

                objCommand.ExecuteNonQuery()

                ' The output parameter holds the new key only after ExecuteNonQuery has returned.
                newMDModele.Id = CLng(outputIdParam.Value)

            End With
        Catch ex As ModeleMetadonneeValidationException
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataModeleValeur'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModeleValeur") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return newMDModele
    End Function

    ''' <summary>
    ''' Removes every value of the given model in a single statement. A model with no values is not
    ''' an error.
    ''' </summary>
    Public Sub DeleteAllMetadataModeleValeur(ByVal IDModele As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.DeleteAllMetadataModeleValeur
        Dim sql As String = "DELETE FROM ged_modeleMetadonneeValeur WHERE idModele = @idModele"

        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)

            Session.BindToTransaction(objCommand)

            MssqlCommun.AddParamToCommand(objCommand, "idModele", SqlDbType.BigInt, IDModele)

            objCommand.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMetadataModeleValeur") & ex.Message, ex)
        Finally

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads one value by its Id; Nothing when no row has it.
    ''' </summary>
    Public Function FetchModeleMetadonneeValeur(ByVal ID As Long) As ModeleMetadonneeValeur Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.FetchModeleMetadonneeValeur
        Dim res As ModeleMetadonneeValeur = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try
            ' The filter is on the key column id, and only the first row read is mapped.
            objCommand = MssqlCommun.CreateMssqlTextCommand(String.Concat(SQLFETCHMETADATAMODELEVALEUR, " WHERE id = @Id"), DataSourceConnection)
            Session.BindToTransaction(objCommand)
            MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, ID)

            objReader = objCommand.ExecuteReader()
            If objReader.Read Then
                res = CreateModeleMetadonneeValeurFromDataReader(objReader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeValeur") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Writes the text and the disable date of a stored value; a missing DisableDate is stored
    ''' as NULL, as on insert.
    ''' </summary>
    Public Sub UpdateMetadataModeleValeur(ByVal objMDModeleValeur As ModeleMetadonneeValeur) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.UpdateMetadataModeleValeur
        Dim objCommand As SqlCommand = Nothing

        Try
            With objMDModeleValeur
                ' IdModele is not in the SET list, so an update can never move a value to another
                ' model. The row is found by .Id, and an Id matching no row updates nothing
                ' without raising an error.
                objCommand = MssqlCommun.CreateMssqlTextCommand("UPDATE ged_modeleMetadonneeValeur SET valeur = @valeur, disabledate = @disabledate WHERE id = @Id", Me.DataSourceConnection)
                Session.BindToTransaction(objCommand)

                MssqlCommun.AddParamToCommand(objCommand, "valeur", SqlDbType.NVarChar, .Valeur)
                If .DisableDate IsNot Nothing Then
                    MssqlCommun.AddParamToCommand(objCommand, "disabledate", SqlDbType.DateTime, .DisableDate)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "disabledate", SqlDbType.DateTime, DBNull.Value)
                End If
                MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, .Id)

                objCommand.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateMetadataModeleValeur") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes one value by its Id; an Id that matches no row is not an error.
    ''' </summary>
    Public Sub DeleteMetadataModeleValeur(ByVal ID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMetadataModeleValeurDAL.DeleteMetadataModeleValeur
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = MssqlCommun.CreateMssqlTextCommand("DELETE FROM ged_modeleMetadonneeValeur WHERE id = @Id", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, ID)

            objCommand.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMetadataModeleValeur'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMetadataModeleValeur") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

End Class
