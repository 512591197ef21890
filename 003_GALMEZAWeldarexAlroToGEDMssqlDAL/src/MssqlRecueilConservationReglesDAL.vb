' Reads and writes RECUEILCONSERVATIONREGLES rows as RecueilConservationRegles objects. All
' methods take their connection from the inherited Session and bind their commands to its current
' transaction. A shared mapper turns every result row into an object. Inserts send back the
' database-generated ID through an output parameter. A single-rule fetch that finds nothing
' returns Nothing rather than throwing, and only the delete manages a transaction of its own.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Errors are logged and rethrown as DALException wrapping the original exception.
''' </summary>
Public Class MssqlRecueilConservationReglesDAL
    Inherits BaseDAL
    Implements IRecueilConservationReglesDAL

#Region " Class Members "

    '== Private Constants.
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const INSERER_SQL As String = "insert into RECUEILCONSERVATIONREGLES " _
        & "( TITRE, NOREGLE, IDRECUEIL) values (@TITRE, @NOREGLE, @IDRECUEIL) " _
        & "SET @Id = SCOPE_IDENTITY()"

    ''' <summary>
    ''' Rows are matched on Id, and TITRE, NOREGLE and IDRECUEIL are all overwritten with the
    ''' object's values.
    ''' </summary>
    Private Const UPDATE_SQL As String = "update RECUEILCONSERVATIONREGLES " _
        & "set TITRE=@TITRE, NOREGLE=@NOREGLE, IDRECUEIL=@IDRECUEIL " _
            & "where Id = @Id"
    Private Const FETCH_SQL As String = "select ID, TITRE, NOREGLE, IDRECUEIL from RECUEILCONSERVATIONREGLES"
    ''' <summary>
    ''' Removes at most the single row whose Id matches.
    ''' </summary>
    Private Const DELETE_SQL As String = "delete from RECUEILCONSERVATIONREGLES where Id = @Id"

    '== Local object for logging
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Private Properties "

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' DirectCast requires the session's connection to be a SqlConnection, otherwise it
            ' throws InvalidCastException.
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region " Public Methods "

    '
    Public Function FetchRecueilConservationRegles(ByVal regID As Long) As RecueilConservationRegles Implements IRecueilConservationReglesDAL.FetchRecueilConservationRegles
        ' This placeholder is only returned after a successful read; a miss returns Nothing
        ' instead.
        Dim regle As New RecueilConservationRegles
        Dim sqlString As String = "select ID, TITRE, NOREGLE, IDRECUEIL from RECUEILCONSERVATIONREGLES " _
                                    & "WHERE ID = @ID"
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sqlString, DataSourceConnection)
            ' SqlClient needs the command's Transaction set whenever the connection has a pending
            ' local transaction, hence this binding before executing.
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, regID)

            dr = cmd.ExecuteReader()

            ' A miss is thrown here and caught just below, where it becomes a Nothing return, so
            ' callers must check for Nothing rather than catch an exception.
            If dr.Read Then
                ' La règle de conservation existe, on la remonte.
                regle = CreateInstanceFromDataReader(dr)
            Else
                ' Pas de résultat, on remonte une erreur.
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            ' Pas de résultat : la règle de conservation n'existe pas.
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationRegles'", ex)
            ' An exception that is already a DALException is logged and rethrown unchanged, to
            ' avoid wrapping it twice.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationRegles'", ex)
            ' Any other failure is wrapped, with the operation name in the message and the
            ' original exception kept as the inner one.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationRegles") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            ' The reader is closed only if ExecuteReader was reached and the reader is still open.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return regle
    End Function
    '
    Public Function FetchRecueilConservationReglesListByRecueilID(ByVal recId As Long) As SortableBindingList(Of RecueilConservationRegles) Implements IRecueilConservationReglesDAL.FetchRecueilConservationReglesListByRecueilID
        ' An empty list is returned when the recueil has no rules.
        Dim reglelist As New SortableBindingList(Of RecueilConservationRegles)
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand("select ID, TITRE, NOREGLE, IDRECUEIL from RECUEILCONSERVATIONREGLES " _
                                                        & "WHERE IDRECUEIL = @IDRECUEIL", DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' IDRECUEIL is sent as a typed BigInt.
            MssqlCommun.AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, recId)

            dr = cmd.ExecuteReader()

            Do While dr.Read()
                reglelist.Add(CreateInstanceFromDataReader(dr))
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationReglesListByRecueilID'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationReglesListByRecueilID") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return reglelist
    End Function
    '
    Public Function FetchRecueilConservationReglesListByInterval(ByVal recId As Long, ByVal deCode As String, ByVal aCode As String) As SortableBindingList(Of RecueilConservationRegles) Implements IRecueilConservationReglesDAL.FetchRecueilConservationReglesListByInterval
        Dim reglelist As New SortableBindingList(Of RecueilConservationRegles)
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        ' selectWhere stays False unless the range clause is appended, so the range parameters are
        ' added only together with the SQL that uses them.
        Dim selectWhere As Boolean

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand("select ID, TITRE, NOREGLE, IDRECUEIL from RECUEILCONSERVATIONREGLES " _
                                                        & "WHERE IDRECUEIL = @IDRECUEIL", DataSourceConnection)
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, recId)

            ' The range applies only when neither bound is "TOUS". If either one is, the filter is
            ' dropped and every rule of the recueil comes back; for example, deCode "TOUS" with
            ' aCode "200" returns all rules.
            If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
                ' BETWEEN compares NOREGLE as text and includes both ends, so a range from "100"
                ' to "200" also returns "1500", because it sorts between them as a string.
                cmd.CommandText &= " and NOREGLE between @deCode and @aCode"
                selectWhere = True
            End If

            If selectWhere Then
                MssqlCommun.AddParamToCommand(cmd, "deCode", SqlDbType.VarChar, deCode)
                MssqlCommun.AddParamToCommand(cmd, "aCode", SqlDbType.VarChar, aCode)
            End If

            dr = cmd.ExecuteReader()

            Do While dr.Read()
                reglelist.Add(CreateInstanceFromDataReader(dr))
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationReglesListByRecueilID'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationReglesListByRecueilID") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return reglelist
    End Function

    ''' <summary>
    ''' The affected-row count is ignored, so an Id with no matching row completes silently.
    ''' </summary>
    Public Sub UpdateRecueilConservationRegles(objRegles As RecueilConservationRegles) Implements IRecueilConservationReglesDAL.UpdateRecueilConservationRegles
        Dim cmd As SqlCommand = Nothing

        Try

            '' Create new instance of the command object
            With objRegles
                cmd = MssqlCommun.CreateMssqlTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                '' Populate parameters
                MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, .Id)
                ' TITRE and NOREGLE go out as VarChar, and the Id parameter above fills the WHERE
                ' clause.
                MssqlCommun.AddParamToCommand(cmd, "TITRE", SqlDbType.VarChar, .Titre)
                MssqlCommun.AddParamToCommand(cmd, "NOREGLE", SqlDbType.VarChar, .NoRegle)
                MssqlCommun.AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, .IdRecueil)

                '' Execute the update command
                cmd.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRecueilConservationRegles'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRecueilConservationRegles") & ex.Message, ex)
        Finally
            '' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub
    '
    Public Sub SaveRecueilConservationRegles(ByVal objRegles As RecueilConservationRegles) Implements IRecueilConservationReglesDAL.SaveRecueilConservationRegles
        Dim cmd As SqlCommand = Nothing

        Try

            '' Create new instance of the command object
            With objRegles
                ' The insert runs in the caller's transaction if there is one; this method never
                ' opens its own.
                cmd = MssqlCommun.CreateMssqlTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                '' Populate parameters
                MssqlCommun.AddParamToCommand(cmd, "TITRE", SqlDbType.VarChar, .Titre)
                MssqlCommun.AddParamToCommand(cmd, "NOREGLE", SqlDbType.VarChar, .NoRegle)
                MssqlCommun.AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, .IdRecueil)

                '' Add the Return value as output parameter
                Dim returnValue As New SqlParameter("@Id", SqlDbType.BigInt)
                ' Marked as output so SqlClient fills Value from the SET @Id statement once the
                ' batch has run.
                returnValue.Direction = ParameterDirection.Output
                ' After ExecuteNonQuery, this parameter's Value holds the SCOPE_IDENTITY result,
                ' which is copied into objRegles.Id so the caller's object carries its new key.
                cmd.Parameters.Add(returnValue)

                '' Execute the insert command
                cmd.ExecuteNonQuery()

                '' Assign the new Id back to the object
                .Id = CLng(returnValue.Value)
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveRecueilConservationRegles'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveRecueilConservationRegles") & ex.Message, ex)
        Finally
            '' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub
    '
    Public Sub DeleteRecueilConservationRegles(ByVal recId As Long) Implements IRecueilConservationReglesDAL.DeleteRecueilConservationRegles
        Dim cmd As SqlCommand = Nothing
        Dim IsTransactional As Boolean

        ' A transaction is opened only when none is active. IsTransactional marks ownership, so
        ' commit and rollback happen only for a transaction begun here.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            IsTransactional = True
            Session.BeginTransaction()
        End If

        Try

            '' Create new instance of the command object
            cmd = MssqlCommun.CreateMssqlTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(cmd)

            '' Populate parameters
            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, recId)

            '' Execute the delete statement
            cmd.ExecuteNonQuery()

            ' Deleting an Id that does not exist affects no rows and still commits without error.
            If IsTransactional Then Session.CommitTransaction()

        Catch ex As Exception
            ' The rollback runs before the error is logged and wrapped, so the session does not
            ' stay inside a failed transaction it owns.
            If IsTransactional Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRecueilConservationRegles'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRecueilConservationRegles") & ex.Message, ex)
        Finally
            '' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Finds a rule by its number inside one recueil. It returns Nothing when nothing matches and
    ''' the first row when several do.
    ''' </summary>
    Public Function GetIdRegleConservationRegleMinuscule(ByVal recueilID As Long, ByVal regleNumero As String) As RecueilConservationRegles Implements IRecueilConservationReglesDAL.GetIdRegleConservationRegleMinuscule
        Dim regle As RecueilConservationRegles = Nothing
        Dim cmd As New SqlCommand()
        Dim dr As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        ' The command is bound to the session's transaction for the same SqlClient reason as in
        ' the other methods.
        Session.BindToTransaction(cmd)

        ' The comparison runs under French_CI_AI, which ignores case and accents, so "r-12é" in
        ' the table matches a parameter of "R-12E".
        cmd.CommandText = "select ID, TITRE, NOREGLE, IDRECUEIL from RECUEILCONSERVATIONREGLES " _
                                                        & "WHERE lower(NOREGLE) = @regleNumero COLLATE French_CI_AI AND IDRECUEIL = @recueilID "

        MssqlCommun.AddParamToCommand(cmd, "regleNumero", SqlDbType.NVarChar, regleNumero)
        MssqlCommun.AddParamToCommand(cmd, "recueilID", SqlDbType.NVarChar, recueilID)

        Try
            '' The DataReader is the best choice here
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)

            ' SingleRow hints the server to send one row, and at most one is read.
            If dr.Read() Then
                regle = CreateInstanceFromDataReader(dr)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdRegleConservationRegleMinuscule'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdRegleConservationRegleMinuscule") & ex.Message, ex)
        Finally
            '' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return regle
    End Function


#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Reads by ordinal, so it relies on every SELECT listing ID, TITRE, NOREGLE, IDRECUEIL in that
    ''' order.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As SqlDataReader) As RecueilConservationRegles

        Dim regle As New RecueilConservationRegles()

        With objReader
            ' ID is read without a null check, so a NULL or non-bigint ID raises an exception that
            ' the callers wrap.
            regle.Id = .GetInt64(0)
            ' NULL columns are skipped and leave the property at its default, while present
            ' strings pass through EncodeString before being stored.
            If Not .IsDBNull(1) Then regle.Titre = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then regle.NoRegle = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then regle.IdRecueil = .GetInt64(3)
        End With

        Return regle
    End Function

#End Region

End Class
