' Reads, inserts, deletes and copies rows of the DATAFICHIER table, whose Data column holds a
' file's bytes as a BLOB, through the shared DAL session. Every command is bound to the session's
' current transaction. Save is the only method that opens a transaction of its own, and it does so
' only when none is active. Duplicate chains Get and Save, so a copy is an insert of the bytes
' just read. Failures are logged and wrapped in DALException, except OutOfMemoryException, which
' Get and Save rethrow unchanged.
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports OraCommon = GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon

''' <summary>
''' Classe d'accès à la table DATAFICHIER
''' </summary>
''' <remarks>
''' CATEGORY : DataBase Access
''' </remarks>
Public Class OracleDataFichierDAL
    Inherits GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL.OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDataFichierDAL

    ''' <summary>
    ''' {0} receives the method name and the caller appends the inner exception text, e.g.
    ''' "...execute the 'Delete' command on the Oracle data source: " followed by the Oracle error
    ''' message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    Private Const SQL_SELECT As String = "select Id, Data from DATAFICHIER where Id = :dataId"

    ''' <summary>
    ''' An anonymous PL/SQL block is used so the RETURNING clause can hand back the ID the database
    ''' gives the new row through the :IDRETURN output bind, which Save reads after execution.
    ''' </summary>
    Private Const SQL_INSERT As String = " DECLARE IDRETURN NUMBER(16); " & _
                                         "BEGIN " & _
                                            "INSERT INTO DATAFICHIER (Data) VALUES (:Data) returning ID into :IDRETURN; " & _
                                         "END; "

    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Always returns a new DataFichier, even when no row matches; in that case Id and Data stay as
    ''' the constructor left them.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As GALMEZA.Weldarex.AlroTo.GED.DataFichier Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDataFichierDAL.Get

        Dim dataFichier As New GALMEZA.Weldarex.AlroTo.GED.DataFichier

        Dim cmdSearch As OracleCommand = Nothing
        Dim results As OracleDataReader = Nothing

        Try

            cmdSearch = OracleCommon.CreateOracleTextCommand(SQL_SELECT, CType(Session.Connection, OracleConnection))
            Session.BindToTransaction(cmdSearch)
            cmdSearch.CommandTimeout = Parametres.CommandTimeOutSelect

            OraCommon.AddParamToCommand(cmdSearch, "dataId", OracleDbType.Int64, id)

            results = cmdSearch.ExecuteReader
            ' Id is the key, so at most one row is expected and only the first one is read.
            If results.Read Then

                With results

                    dataFichier.Id = .GetInt64(0)

                    ' A NULL Data column leaves Data untouched instead of assigning an empty
                    ' stream.
                    If Not .IsDBNull(1) Then
                        ' The BLOB comes back as a byte array and is wrapped in a MemoryStream
                        ' positioned at its start.
                        dataFichier.Data = New System.IO.MemoryStream(CType(.GetValue(1), Byte()))
                    End If

                End With
            End If

        Catch oome As System.OutOfMemoryException
            ' Out-of-memory is logged and rethrown as is rather than wrapped, so callers still see
            ' its own type.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", oome)
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") + ex.Message, ex)

        Finally

            ' Runs on success and failure alike, so the reader and the command are released even
            ' when ExecuteReader throws.
            If results IsNot Nothing Then
                If results.IsClosed = False Then
                    results.Close()
                End If
                results.Dispose()
            End If

            If cmdSearch IsNot Nothing Then
                cmdSearch.Dispose()
            End If

        End Try

        Return dataFichier
    End Function

    ''' <summary>
    ''' Returns True when at least one row was removed and False when the id matches nothing. It
    ''' neither opens nor commits a transaction, so the delete becomes part of whatever transaction
    ''' the session already holds.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDataFichierDAL.Delete

        Dim SQLDelete As String = "DELETE FROM DataFichier WHERE id = :id"

        Dim cmdUpdate As OracleCommand = Nothing

        Try

            cmdUpdate = OracleCommon.CreateOracleTextCommand(SQLDelete, CType(Me.Session.Connection, OracleConnection))
            Me.Session.BindToTransaction(cmdUpdate)

            OraCommon.AddParamToCommand(cmdUpdate, "id", OracleDbType.Int64, id)

            Return cmdUpdate.ExecuteNonQuery() > 0

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") + ex.Message, ex)

        Finally

            If cmdUpdate IsNot Nothing Then
                cmdUpdate.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Copies a row by reading it and inserting its bytes again; resetting Id to 0 is what sends
    ''' Save down its insert branch. The object returned is the one Get built, now carrying the new
    ''' Id. If id matches no row, Get still returns an object, and Save inserts whatever Data it
    ''' holds.
    ''' </summary>
    Public Function Duplicate(ByVal id As Long) As DataFichier Implements IDataFichierDAL.Duplicate

        Dim newDataFichier As DataFichier = Nothing

        newDataFichier = Me.Get(id)
        newDataFichier.Id = 0
        newDataFichier = Me.Save(newDataFichier)

        Return newDataFichier
    End Function

    ''' <summary>
    ''' Insert only: an object with Id 0 is written and receives the database-assigned Id. Any other
    ''' Id raises NotImplementedException, which the general handler below logs and wraps in
    ''' DALException like any other failure.
    ''' </summary>
    Public Function Save(ByVal dataFichier As DataFichier) As DataFichier Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDataFichierDAL.Save

        Dim mustcommit As Boolean
        Dim cmd As OracleCommand = Nothing

        Try

            With dataFichier

                If 0 = .Id Then

                    ' mustcommit records that this call owns the transaction, so only this call
                    ' commits or rolls it back. When an outer transaction is already active, the
                    ' insert joins it and the owner of that transaction decides.
                    If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                        mustcommit = True
                        Session.BeginTransaction()
                    End If

                    cmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, CType(Session.Connection, OracleConnection))

                    Session.BindToTransaction(cmd)

                    cmd.CommandTimeout = Parametres.CommandTimeOutInsertUpdate

                    ' DataToByte supplies the bytes that are bound to :Data as a BLOB.
                    OraCommon.AddParamToCommand(cmd, "Data", OracleDbType.Blob, .DataToByte)

                    Dim parameterId As New OracleParameter

                    parameterId.OracleDbType = OracleDbType.Int64

                    parameterId.ParameterName = "IDRETURN"
                    parameterId.Direction = ParameterDirection.Output

                    cmd.Parameters.Add(parameterId)

                    cmd.ExecuteNonQuery()

                    ' The output value is an Oracle numeric type, so it is converted through its
                    ' text form to reach a Long.
                    .Id = Long.Parse(parameterId.Value.ToString())

                    If mustcommit Then
                        Session.CommitTransaction()
                    End If

                Else
                    Throw New NotImplementedException("Not Implemented Method")
                End If

            End With

        Catch oome As System.OutOfMemoryException

            ' Rolls back only when this call opened the transaction and it is still active, which
            ' leaves an outer transaction to its owner.
            If (mustcommit And (Session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction)) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction Save'", oome)
            Throw

        Catch ex As Exception

            If (mustcommit And (Session.TransactionState = Commun.DAL.DALSession.TransactionStates.InTransaction)) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)

        Finally

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

        Return dataFichier
    End Function

End Class
