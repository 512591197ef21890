' Reads and writes lock records in the Oracle table OBJET_VERROU, with one row per locked object
' holding its ID, who locked it and when. The insert, update and delete methods share one
' transaction pattern. If the DAL session has no open transaction, the method opens one and
' commits or rolls it back itself. Otherwise it enlists its command in the caller's transaction
' and leaves the outcome to the caller. Reads only enlist in the current transaction. Errors
' raised inside each Try are logged and rethrown as DALException wrapping the original. The read
' methods share a mapping helper that reads columns by position.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleObjetVerrouDAL : Inherits OracleObjetDAL
    Implements IObjetVerrouDAL

    ''' <summary>
    ''' Shared error template: {0} receives the method name, and the caught exception's message is
    ''' appended after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Column order matters: the row mapping reads ordinals 0, 1 and 2 as ID, locker and lock date.
    ''' </summary>
    Private Const SQLFETCHObjetVerrou As String = "SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU"
    Private Const SQLInsertObjetVerrou As String = "INSERT INTO OBJET_VERROU (OBJETID, VERROUILLEPAR, VERROUILLELE) VALUES(:objetID, :verrouillePar, :verrouilleLe)"

    ''' <summary>
    ''' One logger is shared by all instances of the class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' CType throws InvalidCastException if the session's connection is not an OracleConnection.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    Public Sub DeleteObjetVerrou(ByVal idObjet As Long) Implements IObjetVerrouDAL.DeleteObjetVerrou
        Dim isOwnerOftransaction As Boolean
        Dim objCmd As New OracleCommand

        ' The method owns the transaction only when it opened it. Inside a caller's transaction,
        ' isOwnerOftransaction stays False, so commit and rollback are left to that caller.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            isOwnerOftransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            objCmd.CommandText = "DELETE FROM OBJET_VERROU WHERE OBJETID = :ObjetID"
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = ConnexionOracle
            ' Enlists the command in the session's current transaction, whether this method just
            ' opened it or the caller did.
            Me.Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "ObjetID", OracleDbType.Int64, idObjet)

            ' Deleting an ID that has no lock row affects zero rows and raises no error.
            objCmd.ExecuteNonQuery()

            If (isOwnerOftransaction) Then
                Me.Session.CommitTransaction()
            End If

        Catch objException As Exception
            ' The rollback is skipped when the transaction belongs to the caller, so the caller
            ' can decide after catching the DALException.
            If (isOwnerOftransaction) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetVerrou'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetVerrou") + objException.Message, objException)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a lock row from the ObjetVerrou fields, using the same transaction ownership rules
    ''' as DeleteObjetVerrou.
    ''' </summary>
    Public Sub InsertObjetVerrou(ByVal NewObjetVerrou As ObjetVerrou) Implements IObjetVerrouDAL.InsertObjetVerrou
        Dim cmd As OracleCommand = Nothing
        Dim isOwnerOftransaction As Boolean

        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            isOwnerOftransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionOracle
            Me.Session.BindToTransaction(cmd)

            cmd.CommandText = SQLInsertObjetVerrou
            With NewObjetVerrou
                ' Each parameter name matches its placeholder in SQLInsertObjetVerrou.
                OracleCommon.AddParamToCommand(cmd, "objetID", OracleDbType.Int64, .ObjetID)
                OracleCommon.AddParamToCommand(cmd, "verrouillePar", OracleDbType.Varchar2, .VerrouillePar)
                OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.Date, .VerrouilleLe)
            End With

            cmd.ExecuteNonQuery()

            If (isOwnerOftransaction) Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (isOwnerOftransaction) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertObjetVerrou'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertObjetVerrou") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when at least one lock row exists for the ID. It counts rows instead of reading
    ''' them, and it never opens a transaction.
    ''' </summary>
    Function IsLocked(ByVal objetId As Long) As Boolean Implements IObjetVerrouDAL.IsLocked
        Dim isGUILocked As Boolean

        Dim cmd As New OracleCommand

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Me.Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU WHERE OBJETID = :objetId"
        OracleCommon.AddParamToCommand(cmd, "objetId", OracleDbType.Int64, objetId)

        ' Turns the row query into a count by keeping everything from the first "FROM". For
        ' example, "SELECT OBJETID, ... FROM OBJET_VERROU WHERE OBJETID = :objetId" becomes
        ' "SELECT COUNT(*) AS compte FROM OBJET_VERROU WHERE OBJETID = :objetId". The already
        ' added :objetId parameter stays valid.
        Dim i As Integer = cmd.CommandText.IndexOf("FROM")
        cmd.CommandText = "SELECT COUNT(*) AS compte " & cmd.CommandText.Substring(i)
        Try
            ' COUNT(*) always returns exactly one value, so ExecuteScalar does not return Nothing
            ' here. A count of 0 leaves isGUILocked at its default False.
            Dim ObjetVerrouCount As Long = CLng(cmd.ExecuteScalar())
            If ObjetVerrouCount > 0 Then
                isGUILocked = True
            End If
        Catch objException As Exception
            m_logger.Error("Erreur IsLocked", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsLocked") + objException.Message, objException)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return isGUILocked
    End Function

    ''' <summary>
    ''' Returns the lock row for the ID, or Nothing when the object has no lock row. Callers can
    ''' therefore test the result for Nothing instead of calling IsLocked.
    ''' </summary>
    Function IsObjetLocked(ByVal objetId As Long) As ObjetVerrou Implements IObjetVerrouDAL.IsObjetLocked
        Dim objetVerrou As ObjetVerrou = Nothing

        Dim cmd As New OracleCommand
        Dim objReader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Me.Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT OBJETID, VERROUILLEPAR, VERROUILLELE FROM OBJET_VERROU WHERE OBJETID =:objetId"
        OracleCommon.AddParamToCommand(cmd, "objetId", OracleDbType.Int64, objetId)

        Try
            ' SingleRow tells the provider only one row is wanted, and only the first row is read.
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If (objReader.Read()) Then
                With objReader
                    objetVerrou = New ObjetVerrou

                    ' A NULL column leaves the matching ObjetVerrou property at its default value.
                    If (Not .IsDBNull(0)) Then
                        objetVerrou.ObjetID = .GetInt64(0)
                    End If

                    If (Not .IsDBNull(1)) Then
                        ' The locker name passes through BaseDAL.EncodeString before it is stored,
                        ' the same as in CreateObjectVerrouFromDataReader.
                        objetVerrou.VerrouillePar = BaseDAL.EncodeString(.GetString(1))
                    End If

                    If (Not .IsDBNull(2)) Then
                        objetVerrou.VerrouilleLe = .GetDateTime(2)
                    End If
                End With
            End If

        Catch objException As Exception
            m_logger.Error("Erreur IsObjetLocked", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsObjetLocked") + objException.Message, objException)
        Finally
            ' The reader is closed and disposed before the command that produced it.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return objetVerrou
    End Function

    ''' <summary>
    ''' Returns every lock row. When the table is empty, the result is an empty list, not Nothing.
    ''' </summary>
    Function GetListeObjetVerrou() As SortableBindingList(Of ObjetVerrou) Implements IObjetVerrouDAL.GetListeObjetVerrou
        Dim liste As New SortableBindingList(Of ObjetVerrou)

        Dim cmd As New OracleCommand
        Dim objReader As OracleDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Me.Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHObjetVerrou

        Try
            objReader = cmd.ExecuteReader()
            While (objReader.Read())
                liste.Add(CreateObjectVerrouFromDataReader(objReader))
            End While
        Catch objException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeObjetVerrou'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeObjetVerrou") + objException.Message, objException)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Filters locks by search type. Only typeSearch "ID" adds a WHERE clause, and the comparison
    ''' is case-sensitive, so "id" adds none. An empty typeSearch adds no parameter and returns all
    ''' rows.
    ''' </summary>
    Function GetListeObjetVerrouPar(ByVal typeSearch As String, ByVal textSearch As String) As SortableBindingList(Of ObjetVerrou) Implements IObjetVerrouDAL.GetListeObjetVerrouPar
        Dim liste As New SortableBindingList(Of ObjetVerrou)
        Dim cmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        cmd = New OracleCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionOracle
        Me.Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHObjetVerrou

        If (typeSearch = "ID") Then
            ' OBJETID is lowered and compared as text, so a numeric ID can be prefix-matched.
            cmd.CommandText &= " WHERE lower(OBJETID) like :textSearch"
        End If

        If (typeSearch <> "") Then
            ' Without a trailing "%", one is appended to make a prefix search. For example, "12"
            ' becomes "12%" and matches IDs 12, 120 and 1234, while "1%2" is sent as given.
            If Not textSearch.EndsWith("%") Then
                OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower() & "%")
            Else
                OracleCommon.AddParamToCommand(cmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())
            End If
        End If

        Try
            objReader = cmd.ExecuteReader()
            While (objReader.Read())
                liste.Add(CreateObjectVerrouFromDataReader(objReader))
            End While
        Catch objException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeObjetVerrouPar'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeObjetVerrouPar") + objException.Message, objException)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Maps the reader's current row into a new ObjetVerrou by ordinal, relying on the column order
    ''' of SQLFETCHObjetVerrou. The caller must already have called Read and got True.
    ''' </summary>
    Private Function CreateObjectVerrouFromDataReader(ByRef objReader As OracleDataReader) As ObjetVerrou
        Dim objetVerrou As New ObjetVerrou

        With objReader
            If (Not .IsDBNull(0)) Then
                objetVerrou.ObjetID = .GetInt64(0)
            End If

            If (Not .IsDBNull(1)) Then
                objetVerrou.VerrouillePar = BaseDAL.EncodeString(.GetString(1))
            End If

            If (Not .IsDBNull(2)) Then
                objetVerrou.VerrouilleLe = .GetDateTime(2)
            End If
        End With

        Return objetVerrou
    End Function

    ''' <summary>
    ''' Declared Private, so the method can only be called through an IObjetVerrouDAL reference. It
    ''' follows the same transaction ownership rules as the insert and delete methods.
    ''' </summary>
    Private Sub UpdateObjetVerrou(ByVal ObjVerrou As ObjetVerrou) Implements IObjetVerrouDAL.UpdateObjetVerrou
        Dim cmd As OracleCommand = Nothing
        Dim isOwnerOftransaction As Boolean

        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            isOwnerOftransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionOracle
            Me.Session.BindToTransaction(cmd)

            ' If no row has this OBJETID, zero rows are updated and no error is raised.
            cmd.CommandText = "UPDATE OBJET_VERROU SET VERROUILLEPAR=:verrouillepar, VERROUILLELE=:verrouillele WHERE OBJETID =:objetid"

            With ObjVerrou
                ' The parameters are added in the order the placeholders appear in the SQL:
                ' locker, date, then ID.
                OracleCommon.AddParamToCommand(cmd, "verroupar", OracleDbType.Varchar2, .VerrouillePar)
                OracleCommon.AddParamToCommand(cmd, "verroule", OracleDbType.Date, .VerrouilleLe)
                OracleCommon.AddParamToCommand(cmd, "idobjet", OracleDbType.Int64, .ObjetID)
            End With

            cmd.ExecuteNonQuery()

            If (isOwnerOftransaction) Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (isOwnerOftransaction) Then
                Me.Session.RollbackTransaction()
            End If
            ' The log and exception text use the name 'UpdateObjVerrou', so searches of the logs
            ' must use that spelling.
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjVerrou'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateObjVerrou") + ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

End Class
