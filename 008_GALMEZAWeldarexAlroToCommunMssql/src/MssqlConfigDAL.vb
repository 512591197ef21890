' Reads and writes rows of the CONFIG table, where each value is addressed by a group and a key.
' Every method uses the connection of the session provided by BaseDAL and binds its command
' through that session before running it. Reads return values in reader order, and failures are
' logged and rethrown as DALException. Writes start their own transaction only when the session
' has none, and they commit or roll back only the transaction they started.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlConfigDAL
    Inherits BaseDAL
    Implements IConfigDAL

#Region "Constantes"

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const SQLFETCHCONFIG As String = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG"
    Private Const SQLFETCHCONFIGVALEUR As String = "SELECT VALEUR FROM CONFIG"
    Private Const SQLUPDATECONFIGVALEUR As String = "UPDATE CONFIG SET VALEUR = @VALEUR WHERE GROUPE = @GROUPE AND CLE = @CLE"
    Private Const SQLINSERTCONFIGVALEUR As String = "INSERT INTO CONFIG (GROUPE, CLE, VALEUR) VALUES (@GROUPE, @CLE, @VALEUR)"

#End Region

#Region "Variables Privées"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Propriétés Privées"

    ''' <summary>
    ''' CType throws unless the session holds an SqlConnection, so this class needs a session built
    ''' on SQL Server.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session().Connection(), SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region "Méthodes Privées"
    Private Function IConfigDAL_ObtenirValeurParGroupeList(ByVal Groupe As String) As System.Collections.Generic.List(Of String) Implements IConfigDAL.ObtenirValeurParGroupeList
        Dim lst As New System.Collections.Generic.List(Of String)

        'Création de la commande
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing

        Try
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            ' Binding through the session lets a read run on a connection that already has an open
            ' local transaction; SqlClient refuses such a command unless its Transaction is set.
            Me.Session().BindToTransaction(cmd)
            cmd.CommandText = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG WHERE GROUPE = @GROUPE"
            MssqlCommun.AddParamToCommand(cmd, "GROUPE", SqlDbType.NVarChar, Groupe)
            reader = cmd.ExecuteReader()

            'exécute la commande
            While reader.Read()
                ' Only VALEUR (ordinal 3) is kept. A NULL VALEUR makes GetString throw, and the
                ' catch below wraps that error.
                lst.Add(reader.GetString(3))
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeList") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            ' The reader is closed in Finally so the shared session connection is free for the
            ' next command; an open reader blocks other commands on it.
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try

        Return lst

    End Function

    ''' <summary>
    ''' Returns one {CLE, VALEUR} array per row in the group; a row with CLE "A" and VALEUR "x"
    ''' gives {"A", "x"}.
    ''' </summary>
    Private Function IConfigDAL_ObtenirValeurParGroupeList2(ByVal Groupe As String) As System.Collections.Generic.List(Of String()) Implements IConfigDAL.ObtenirValeurParGroupeList2
        Dim lst As New List(Of String())

        'Création de la commande
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing

        Try
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Me.Session().BindToTransaction(cmd)
            cmd.CommandText = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG WHERE GROUPE = @GROUPE"
            MssqlCommun.AddParamToCommand(cmd, "GROUPE", SqlDbType.NVarChar, Groupe)
            reader = cmd.ExecuteReader()

            'exécute la commande
            While reader.Read()
                lst.Add(New String() {reader.GetString(2), reader.GetString(3)})
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeList") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try

        Return lst
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. With no matching row it returns
    ''' Nothing, and CStr(Nothing) overwrites the String.Empty default with Nothing.
    ''' </summary>
    Private Function IConfigDAL_ObtenirValeurParGroupeCle(ByVal Groupe As String, ByVal Cle As String) As String Implements IConfigDAL.ObtenirValeurParGroupeCle
        Dim val As String = String.Empty

        'Création de la commande
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing

        Try
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Me.Session().BindToTransaction(cmd)
            cmd.CommandText = "SELECT VALEUR FROM CONFIG WHERE GROUPE = @GROUPE AND CLE = @CLE"
            MssqlCommun.AddParamToCommand(cmd, "GROUPE", SqlDbType.NVarChar, Groupe)
            MssqlCommun.AddParamToCommand(cmd, "CLE", SqlDbType.NVarChar, Cle)

            'exécute la commande
            val = CStr(cmd.ExecuteScalar())

        Catch ex As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeCleList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeCleList") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try
        Return val
    End Function

    Private Sub IConfigDAL_MettreAJourGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String) Implements IConfigDAL.MettreAJourGroupeCle
        Dim cmd As SqlClient.SqlCommand = Nothing

        Dim startedTrans As Boolean
        ' startedTrans is True only when this call opened the transaction. Inside a caller's
        ' transaction, the update joins it, and commit or rollback are left to that caller.
        If Me.Session().TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTrans = True
            Me.Session().BeginTransaction()
        End If
        ' BeginTransaction runs before the Try, so if it fails no rollback is tried and the error
        ' is not wrapped in DALException.
        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Me.Session().BindToTransaction(cmd)
            cmd.CommandText = SQLUPDATECONFIGVALEUR
            MssqlCommun.AddParamToCommand(cmd, "GROUPE", SqlDbType.NVarChar, Groupe)
            MssqlCommun.AddParamToCommand(cmd, "CLE", SqlDbType.NVarChar, Cle)
            MssqlCommun.AddParamToCommand(cmd, "VALEUR", SqlDbType.NVarChar, Valeur)
            ' The affected-row count is ignored. An unknown GROUPE/CLE updates nothing, raises no
            ' error, and does not create the row.
            cmd.ExecuteNonQuery()
            If startedTrans Then Me.Session().CommitTransaction()
        Catch ex As Exception
            ' Rollback comes before the rethrow so that a transaction owned by this method never
            ' stays open on the session after a failure.
            If startedTrans Then Me.Session().RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourGroupeCle'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourGroupeCle") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The key is not checked before inserting. A duplicate GROUPE/CLE either adds a second row or
    ''' fails on a database constraint, and a failure is rolled back if this call began the
    ''' transaction.
    ''' </summary>
    Private Sub IConfigDAL_InsererGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String) Implements IConfigDAL.InsererGroupeCle
        Dim cmd As SqlClient.SqlCommand = Nothing

        Dim startedTrans As Boolean
        If Me.Session().TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTrans = True
            Me.Session().BeginTransaction()
        End If
        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Me.Session().BindToTransaction(cmd)
            cmd.CommandText = SQLINSERTCONFIGVALEUR
            MssqlCommun.AddParamToCommand(cmd, "GROUPE", SqlDbType.NVarChar, Groupe)
            MssqlCommun.AddParamToCommand(cmd, "CLE", SqlDbType.NVarChar, Cle)
            MssqlCommun.AddParamToCommand(cmd, "VALEUR", SqlDbType.NVarChar, Valeur)
            cmd.ExecuteNonQuery()
            If startedTrans Then Me.Session().CommitTransaction()
        Catch ex As Exception
            If startedTrans Then Me.Session().RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererGroupeCle'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererGroupeCle") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
