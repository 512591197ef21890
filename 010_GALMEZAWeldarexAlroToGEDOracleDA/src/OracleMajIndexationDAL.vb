' Reads and deletes rows of the MAJ_INDEXATION table through the Oracle connection held by the
' inherited Session. FetchMajIndexationList runs the shared SELECT ordered by ID and turns each
' row into a MajIndexation through CreateMajIndexationFromDataReader, which depends on the column
' order of that SELECT. DeleteMajIndexation starts a transaction only when the session has none,
' so it commits or rolls back only work it began itself; inside a caller's transaction it leaves
' the outcome to that caller. Both public methods log any failure and rethrow it as a DALException
' whose message is ERRORMESSAGE filled with the method name, followed by the inner message.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Public Class OracleMajIndexationDAL
    Inherits BaseDAL
    Implements IMajIndexationDAL

#Region "Constants"
    ''' <summary>
    ''' Composite format where {0} receives the failing method's name; the caught exception's
    ''' message is appended after the trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order here fixes the ordinals 0 to 3 read in CreateMajIndexationFromDataReader,
    ''' so adding or reordering columns means changing both places.
    ''' </summary>
    Private Const SQLFETCHMajIndexation As String = "SELECT " & _
                                            "ID, " & _
                                            "APPLVERSION, " & _
                                            "DESCRIPTION, " & _
                                            "QUERY " & _
                                        "FROM MAJ_INDEXATION"

#End Region

#Region "Variables"
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "Methods Publics"
    Public Sub DeleteMajIndexation(ByVal IdMajIndexation As Long) Implements IMajIndexationDAL.DeleteMajIndexation
        Dim commitOnExit As Boolean
        Dim objCmd As New OracleCommand

        ' commitOnExit records whether this call owns the transaction; only then does it commit or
        ' roll back, so a transaction already open on the session is never ended here.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            commitOnExit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = OracleCommon.CreateOracleTextCommand("DELETE FROM MAJ_INDEXATION WHERE ID = :ID", DataSourceConnection)
            ' Enlisting the command in the session transaction makes the delete commit or roll
            ' back together with that transaction.
            Session.BindToTransaction(objCmd)
            OracleCommon.AddParamToCommand(objCmd, "ID", OracleDbType.Int64, IdMajIndexation)
            ' An ID with no matching row affects zero rows and raises no error.
            objCmd.ExecuteNonQuery()
            If commitOnExit Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If commitOnExit Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMajIndexation'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteMajIndexation") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try
    End Sub

    Public Function FetchMajIndexationList() As Commun.SortableBindingList(Of MajIndexation) Implements IMajIndexationDAL.FetchMajIndexationList

        Dim ObjReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing

        Dim lMajIndexationList As New Commun.SortableBindingList(Of MajIndexation)

        ' Ordering by ID fixes the list order, for example stored IDs 3, 1, 2 come back as 1, 2,
        ' 3.
        objCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHMajIndexation & " ORDER BY ID", DataSourceConnection)
        Session.BindToTransaction(objCmd)

        Try
            ObjReader = objCmd.ExecuteReader
            While ObjReader.Read()
                lMajIndexationList.Add(Me.CreateMajIndexationFromDataReader(ObjReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchMajIndexationList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchMajIndexationList") & ex.Message, ex)
        Finally
            If ObjReader IsNot Nothing Then
                If Not ObjReader.IsClosed Then
                    ObjReader.Close()
                    ObjReader.Dispose()
                End If
            End If

            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

        ' An empty table yields an empty list, not Nothing.
        Return lMajIndexationList
    End Function
#End Region

#Region "Methods Privates"
    Private Function CreateMajIndexationFromDataReader(ByRef objReader As OracleDataReader) As MajIndexation

        Dim newMajIndexation As New MajIndexation

        With objReader
            ' ID is read with no DBNull check, while a NULL in any of the three text columns skips
            ' the assignment and leaves that property as a new MajIndexation holds it.
            newMajIndexation.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then newMajIndexation.ApplVersion = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then newMajIndexation.Description = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then newMajIndexation.Query = EncodeString(.GetString(3))
        End With

        Return newMajIndexation

    End Function
#End Region

#Region "Member Properties"
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The session connection is cast, so it must be an OracleConnection or the cast throws
            ' InvalidCastException.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

End Class
