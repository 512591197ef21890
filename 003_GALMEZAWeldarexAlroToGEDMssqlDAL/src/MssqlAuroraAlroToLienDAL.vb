' Maps rows of AURORA_ALROTO_LIEN to AuroraAlroToLien objects and writes them back. Each fetch
' builds a text command, attaches it to the session's current transaction, and turns rows into
' objects through one shared mapping routine. The save, update and delete methods send object
' fields or an ID as typed parameters. Every method takes its connection from the inherited
' Session, so the session decides which database is used. Failures are logged and rethrown as
' DALException with the original exception kept as the inner one. A missing row in the
' single-record fetches surfaces instead as RecordInexistantException, and only the delete opens
' and ends a transaction on its own.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Reads and writes rows of AURORA_ALROTO_LIEN. The connection and the transaction state both
''' come from the inherited Session, so every method works on whatever connection that session
''' holds.
''' </summary>
Public Class MssqlAuroraAlroToLienDAL
    Inherits BaseDAL
    Implements IAuroraAlroToLienDAL

#Region " Class Members "

    '== Private Constants.
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order here must match the ordinals read in
    ''' CreateAuroraAlroToLienFromDataReader (0 = IDLIEN through 4 = IDMODELEDECLASSEMENT);
    ''' reordering the columns breaks the mapping.
    ''' </summary>
    Private Const SQLFETCHAURORASYGEDLIEN As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN"

    '== Local object for logging
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Adds no setup of its own, so any session wiring comes from BaseDAL's constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Private Properties "

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' DirectCast requires the session's connection to really be a SqlConnection, otherwise
            ' it throws InvalidCastException. The callers reach this inside their Try blocks, so
            ' that error ends up wrapped in DALException.
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region " Public Methods "

    '
    Public Function FetchAuroraAlroToLienList() As SortableBindingList(Of AuroraAlroToLien) Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLienList

        ' The list stays empty and is still returned when the table has no rows.
        Dim AuroraAlroToLienList As New SortableBindingList(Of AuroraAlroToLien)

        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHAURORASYGEDLIEN, DataSourceConnection)
            ' SqlClient refuses to run a command on a connection that has a pending local
            ' transaction unless the command's Transaction is set. Every method therefore binds
            ' its command to the session before executing it.
            Session.BindToTransaction(cmd)
            dr = cmd.ExecuteReader()

            ' Rows are added in whatever order the server returns them, because the SELECT has no
            ' ORDER BY.
            Do While dr.Read()
                AuroraAlroToLienList.Add(CreateAuroraAlroToLienFromDataReader(dr))
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToLienDList'", ex)
            ' The message joins the fixed prefix, the operation name and the original message, and
            ' the original exception stays as InnerException.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLienDList") & ex.Message, ex)
        Finally
            ' The Finally block runs on both success and failure, so the command is always
            ' released.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            ' dr is still Nothing when the failure came before ExecuteReader, so the reader is
            ' closed only if it was opened.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return AuroraAlroToLienList
    End Function
    '
    Public Function FetchAuroraAlroToLien(ByVal Id As Long) As AuroraAlroToLien Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLien
        ' This placeholder is either replaced by the mapped row or never returned, because a miss
        ' throws.
        Dim regle As New AuroraAlroToLien
        Dim sqlString As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN " _
                                    & "WHERE IDLIEN = @Id"
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sqlString, DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' The ID is sent as a typed BigInt parameter instead of being concatenated into the
            ' SQL text.
            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, Id)

            dr = cmd.ExecuteReader()

            ' Only the first row is read, since a lookup by IDLIEN is expected to match at most
            ' one row.
            If dr.Read Then
                ' Le lien existe, on le remonte.
                regle = CreateAuroraAlroToLienFromDataReader(dr)
            Else
                ' Pas de résultat, on remonte une erreur.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If
        Catch ex As RecordInexistantException
            ' A missing row is rethrown untouched and unlogged, so callers can tell a miss from a
            ' data-source failure. This clause must stay before the generic Exception clause, or
            ' the miss would be wrapped into DALException.
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            ' An exception that is already a DALException is logged and rethrown as is, so it is
            ' not wrapped twice.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLien") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return regle
    End Function
    '
    Public Function FetchAuroraAlroToLienByNumber(ByVal number As String) As AuroraAlroToLien Implements IAuroraAlroToLienDAL.FetchAuroraAlroToLienByNumber
        ' Same flow as the lookup by ID, but keyed on the NOLIEN text.
        Dim regle As New AuroraAlroToLien
        Dim sqlString As String = "SELECT IDLIEN, NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT FROM AURORA_ALROTO_LIEN " _
                                    & "WHERE NOLIEN = @NOLIEN"
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sqlString, DataSourceConnection)
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "NOLIEN", SqlDbType.NVarChar, number)

            dr = cmd.ExecuteReader()

            ' If several rows share the same NOLIEN, the first one the server yields is returned.
            If dr.Read Then
                ' Le lien existe, on le remonte.
                regle = CreateAuroraAlroToLienFromDataReader(dr)
            Else
                ' Pas de résultat, on remonte une erreur.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to NOLIEN #" & number)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToLien") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        Return regle
    End Function

    ''' <summary>
    ''' IDLIEN is not supplied, so the database assigns it. The generated key is not read back, and
    ''' obj.Id keeps whatever value it had.
    ''' </summary>
    Public Sub SaveLAuroraAlroToLien(ByVal obj As AuroraAlroToLien) Implements IAuroraAlroToLienDAL.SaveLAuroraAlroToLien
        Dim cmd As SqlCommand = Nothing

        Try

            ' Create new instance of the command object
            With obj
                cmd = MssqlCommun.CreateMssqlTextCommand("INSERT INTO AURORA_ALROTO_LIEN (NOLIEN, DESCRIPTIONLIEN, IDCODECLASS, IDMODELEDECLASSEMENT) " _
                                & "VALUES (@NOLIEN, @DESCRIPTIONLIEN, @IDCODECLASS, @IDMODELEDECLASSEMENT)", DataSourceConnection)
                ' The insert joins the caller's transaction if there is one and never opens its
                ' own.
                Session.BindToTransaction(cmd)

                ' Populate parameters
                MssqlCommun.AddParamToCommand(cmd, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                MssqlCommun.AddParamToCommand(cmd, "DESCRIPTIONLIEN", SqlDbType.NVarChar, .DescriptionLien)
                MssqlCommun.AddParamToCommand(cmd, "IDCODECLASS", SqlDbType.BigInt, .IdCodeClass)
                MssqlCommun.AddParamToCommand(cmd, "IDMODELEDECLASSEMENT", SqlDbType.BigInt, .IdModeleDeclassement)

                ' Execute the insert command
                cmd.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToLien") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub
    '
    Public Sub UpdateLAuroraAlroToLien(ByVal obj As AuroraAlroToLien) Implements IAuroraAlroToLienDAL.UpdateLAuroraAlroToLien
        ' The row is matched on obj.Id. The affected-row count from ExecuteNonQuery is discarded,
        ' so an Id with no matching row completes silently.
        Dim cmd As SqlCommand = Nothing

        Try

            With obj
                cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE AURORA_ALROTO_LIEN SET NOLIEN=@NOLIEN, DESCRIPTIONLIEN=@DESCRIPTIONLIEN, " _
                                            & "IDCODECLASS=@IDCODECLASS, IDMODELEDECLASSEMENT=@IDMODELEDECLASSEMENT " _
                                            & "WHERE IDLIEN = @ID", DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                MssqlCommun.AddParamToCommand(cmd, "DESCRIPTIONLIEN", SqlDbType.NVarChar, .DescriptionLien)
                MssqlCommun.AddParamToCommand(cmd, "IDCODECLASS", SqlDbType.BigInt, .IdCodeClass)
                MssqlCommun.AddParamToCommand(cmd, "IDMODELEDECLASSEMENT", SqlDbType.BigInt, .IdModeleDeclassement)
                ' SqlClient matches parameters by name, so adding ID last does not need to follow
                ' its position in the SQL.
                MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, .Id)

                cmd.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToLien") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub
    '
    Public Sub DeleteAuroraAlroToLien(ByVal Id As Long) Implements IAuroraAlroToLienDAL.DeleteAuroraAlroToLien
        Dim sqlString As String = "DELETE FROM AURORA_ALROTO_LIEN " _
                                & "WHERE IDLIEN = @ID"
        Dim cmd As SqlCommand = Nothing
        Dim IsTransactional As Boolean

        ' A transaction is opened here only when the session has none. IsTransactional records
        ' that this method owns it, so it commits or rolls back only what it began. Inside a
        ' caller's transaction, that decision is left to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            IsTransactional = True
            Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(sqlString, DataSourceConnection)
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, Id)

            ' Deleting an ID that does not exist affects zero rows and raises no error.
            cmd.ExecuteNonQuery()

            If IsTransactional Then Session.CommitTransaction()

        Catch ex As Exception
            ' The rollback runs before logging and wrapping, so the session does not stay inside a
            ' failed transaction this method opened.
            If IsTransactional Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToLien'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToLien") & ex.Message, ex)
        Finally
            ' Cleanup
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If

        End Try
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Reads by ordinal, so it relies on every SELECT listing IDLIEN, NOLIEN, DESCRIPTIONLIEN,
    ''' IDCODECLASS, IDMODELEDECLASSEMENT in that order.
    ''' </summary>
    Private Function CreateAuroraAlroToLienFromDataReader(ByRef objReader As SqlDataReader) As AuroraAlroToLien

        Dim regle As New AuroraAlroToLien()

        With objReader
            ' IDLIEN is read without a null check, so a NULL or non-bigint value raises an
            ' exception that the caller wraps in DALException.
            regle.Id = .GetInt64(0)
            ' NOLIEN is read as a Decimal and turned into text with CStr, so the column's SQL type
            ' must map to Decimal for GetDecimal to succeed.
            If Not .IsDBNull(1) Then regle.NoLien = CStr(.GetDecimal(1))
            ' NULL columns are skipped and leave the property at its default value.
            If Not .IsDBNull(2) Then regle.DescriptionLien = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then regle.IdCodeClass = .GetInt64(3)
            If Not .IsDBNull(4) Then regle.IdModeleDeclassement = .GetInt64(4)
        End With

        Return regle
    End Function

#End Region

End Class
