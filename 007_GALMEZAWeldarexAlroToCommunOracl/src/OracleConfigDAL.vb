' Reads and writes rows of the CONFIG table, where each VALEUR is addressed by a GROUPE and a CLE,
' through the connection of the DAL session supplied by BaseDAL. Every command is bound to the
' session's transaction before it runs, so reads run on the same connection and transaction as any
' pending writes. The two write methods open and finish a transaction of their own only when the
' session has none, leaving an outer transaction to its owner. Any failure is logged and rethrown
' as a DALException carrying the original exception.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class OracleConfigDAL
    Inherits BaseDAL
    Implements IConfigDAL

#Region "Constantes"

    ''' <summary>
    ''' {0} receives the failing method name, and the inner exception message is appended after the
    ''' colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Const SQLFETCHCONFIG As String = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG"
    Private Const SQLFETCHCONFIGVALEUR As String = "SELECT VALEUR FROM CONFIG"
    Private Const SQLUPDATECONFIGVALEUR As String = "UPDATE CONFIG SET VALEUR = :VALEUR WHERE GROUPE = :GROUPE AND CLE = :CLE"
    Private Const SQLINSERTCONFIGVALEUR As String = "INSERT INTO CONFIG (GROUPE, CLE, VALEUR) VALUES (:GROUPE, :CLE, :VALEUR)"

#End Region

    ' Attributes  ---------------------------------------------------------

#Region "Attributes"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

    ' Properties ----------------------------------------------------------

#Region "Properties"
    ''' <summary>
    ''' DirectCast means the session must hold an OracleConnection; any other connection type throws
    ''' InvalidCastException on first use.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            Return DirectCast(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

    ' Methods --------------------------------------------------------------

#Region "Methods"

    ''' <summary>
    ''' Returns the VALEUR of every row in the group, in whatever order the database returns them
    ''' since the query has no ORDER BY; an unknown group gives an empty list.
    ''' </summary>
    Private Function ObtenirValeurParGroupeList(ByVal Groupe As String) As System.Collections.Generic.List(Of String) Implements IConfigDAL.ObtenirValeurParGroupeList
        Dim values As New List(Of String)
        Dim objCommand As New OracleCommand()
        Dim objResults As OracleDataReader = Nothing

        ' Try to get the values from the database.
        Try

            ' Initialize the command.
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle

            ' Bind the command to the Session's transaction.
            Me.Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG WHERE GROUPE = :GROUPE"
            ' The command is created directly, not through CreateOracleTextCommand, so ODP.NET
            ' binds parameters by position and the order of AddParamToCommand calls must follow
            ' the placeholders in the SQL.
            OracleCommon.AddParamToCommand(objCommand, "GROUPE", OracleDbType.Varchar2, Groupe)

            ' Execute command and get the results
            objResults = objCommand.ExecuteReader()

            ' Loop through the results and add them to a list
            While objResults.Read()
                ' Column index 3 is VALEUR; GetString throws on a NULL VALEUR, which is caught and
                ' rethrown as a DALException.
                values.Add(objResults.GetString(3))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeList") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed; the null check covers a failure
            ' before ExecuteReader returned.
            If Not objResults Is Nothing AndAlso Not objResults.IsClosed Then
                objResults.Close()
                objResults.Dispose()
            End If

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return values
    End Function

    ''' <summary>
    ''' Same query as ObtenirValeurParGroupeList, but each row becomes a two-element array of CLE
    ''' then VALEUR; a row with CLE 'HOST' and VALEUR 'srv1' gives {"HOST", "srv1"}.
    ''' </summary>
    Private Function ObtenirValeurParGroupeList2(ByVal Groupe As String) As System.Collections.Generic.List(Of String()) Implements IConfigDAL.ObtenirValeurParGroupeList2
        Dim values As New List(Of String())
        Dim objCommand As New OracleCommand()
        Dim objResults As OracleDataReader = Nothing

        ' Try to get the values from the database.
        Try

            ' Initialize the command.
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle

            ' Bind the command to the Session's transaction.
            Me.Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT ID, GROUPE, CLE, VALEUR FROM CONFIG WHERE GROUPE = :GROUPE"
            OracleCommon.AddParamToCommand(objCommand, "GROUPE", OracleDbType.Varchar2, Groupe)

            ' Execute command and get the results
            objResults = objCommand.ExecuteReader()

            ' Loop through the results and add them to a list
            While objResults.Read()
                ' Index 2 is CLE and index 3 is VALEUR; a NULL in either column makes GetString
                ' throw and ends the whole call with a DALException.
                values.Add(New String() {objResults.GetString(2), objResults.GetString(3)})
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeList") & ex.Message, ex)
        Finally
            If Not objResults Is Nothing AndAlso Not objResults.IsClosed Then
                objResults.Close()
                objResults.Dispose()
            End If

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return values
    End Function

    ''' <summary>
    ''' Returns the VALEUR for one group and key through ExecuteScalar, which reads only the first
    ''' column of the first row, so extra matching rows are ignored.
    ''' </summary>
    Private Function ObtenirValeurParGroupeCle(ByVal Groupe As String, ByVal Cle As String) As String Implements IConfigDAL.ObtenirValeurParGroupeCle
        ' Result is overwritten by the CStr of ExecuteScalar: no matching row yields Nothing
        ' rather than an empty string, and a NULL VALEUR yields DBNull, which CStr cannot convert,
        ' so it ends as a DALException.
        Dim Result As String = String.Empty
        Dim objCommand As New OracleCommand()
        Dim objResults As OracleDataReader = Nothing

        ' Try to get the value from the database.
        Try

            ' Initialize the command.
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle

            ' Bind the command to the Session's transaction.
            Me.Session.BindToTransaction(objCommand)

            objCommand.CommandText = "SELECT VALEUR FROM CONFIG WHERE GROUPE = :GROUPE AND CLE = :CLE"
            OracleCommon.AddParamToCommand(objCommand, "GROUPE", OracleDbType.Varchar2, Groupe)
            OracleCommon.AddParamToCommand(objCommand, "CLE", OracleDbType.Varchar2, Cle)

            ' Execute command and get the results
            Result = CStr(objCommand.ExecuteScalar())

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirValeurParGroupeCleList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirValeurParGroupeCleList") & ex.Message, ex)
        Finally
            If Not objResults Is Nothing AndAlso Not objResults.IsClosed Then
                objResults.Close()
                objResults.Dispose()
            End If

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Updates VALEUR for an existing GROUPE and CLE; the affected-row count is not checked, so a
    ''' pair with no row changes nothing and raises no error, and InsererGroupeCle is the path that
    ''' creates rows.
    ''' </summary>
    Private Sub MettreAJourGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String) Implements IConfigDAL.MettreAJourGroupeCle
        Dim objCommand As OracleCommand = Nothing
        Dim TransactionPending As Boolean

        ' TransactionPending records that this method started the transaction, so only then does
        ' it commit or roll back; inside a caller's transaction the update stays pending until the
        ' caller commits.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionPending = True
            MyBase.Session.BeginTransaction()
        End If

        ' Try to update the record.
        Try

            ' Initialize the command.
            objCommand = New OracleCommand()
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle

            ' Bind the command to the Session's transaction.
            MyBase.Session.BindToTransaction(objCommand)

            ' Create the update command text.
            objCommand.CommandText = SQLUPDATECONFIGVALEUR

            ' Assign values and create the parameters for the config record.
            OracleCommon.AddParamToCommand(objCommand, "VALEUR", OracleDbType.Varchar2, Valeur)
            ' Parameters are added as VALEUR, GROUPE, CLE, matching the placeholder order of
            ' SQLUPDATECONFIGVALEUR, which positional binding relies on.
            OracleCommon.AddParamToCommand(objCommand, "GROUPE", OracleDbType.Varchar2, Groupe)
            OracleCommon.AddParamToCommand(objCommand, "CLE", OracleDbType.Varchar2, Cle)

            ' Execute the command.
            objCommand.ExecuteNonQuery()

            ' Commit the transaction.
            If TransactionPending Then
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Only a transaction opened here is rolled back; an outer transaction is left for its
            ' owner to handle after the DALException propagates.
            If TransactionPending Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourGroupeCle'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourGroupeCle") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds a new CONFIG row for the group and key without supplying ID, following the same
    ''' own-transaction rule as MettreAJourGroupeCle.
    ''' </summary>
    Private Sub InsererGroupeCle(ByVal Groupe As String, ByVal Cle As String, ByVal Valeur As String) Implements IConfigDAL.InsererGroupeCle
        Dim objCommand As OracleCommand = Nothing
        Dim TransactionPending As Boolean

        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TransactionPending = True
            MyBase.Session.BeginTransaction()
        End If

        ' Try to insert the record.
        Try

            ' Initialize the command.
            objCommand = New OracleCommand()
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.ConnexionOracle

            ' Bind the command to the Session's transaction.
            MyBase.Session.BindToTransaction(objCommand)

            ' Create the insert command text.
            objCommand.CommandText = SQLINSERTCONFIGVALEUR

            ' Assign values and create the parameters for the config record.
            OracleCommon.AddParamToCommand(objCommand, "GROUPE", OracleDbType.Varchar2, Groupe)
            ' Added as GROUPE, CLE, VALEUR to follow the placeholder order of
            ' SQLINSERTCONFIGVALEUR for positional binding.
            OracleCommon.AddParamToCommand(objCommand, "CLE", OracleDbType.Varchar2, Cle)
            OracleCommon.AddParamToCommand(objCommand, "VALEUR", OracleDbType.Varchar2, Valeur)

            ' Execute the command.
            objCommand.ExecuteNonQuery()

            ' Commit the transaction.
            If TransactionPending Then
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If TransactionPending Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererGroupeCle'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererGroupeCle") & ex.Message, ex)
        Finally
            ' The command is disposed whether the insert succeeded or failed; the connection stays
            ' open because it belongs to the session.
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub
#End Region


End Class
