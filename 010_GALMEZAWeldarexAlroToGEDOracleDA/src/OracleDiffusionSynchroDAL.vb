' Reads and writes rows of the Diff_Dest_Folder_Synchro table, each pairing an IDDIFFDEST with an
' IDSYNCHRODEST, through the Oracle connection of the inherited session. The delete, insert and
' update methods check the session first: if no transaction is open, they open one and commit or
' roll it back themselves; otherwise they join the caller's transaction and leave the outcome to
' the caller. Every method binds its command to the session transaction, logs any failure,
' rethrows it as a DALException and disposes the command in Finally. The fetch adds optional
' filters to a fixed SELECT and builds objects from each row by column position.
#Region "Imports"

Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

#End Region

''' <summary>
''' Classe de méthode de base de données Oracle pour les diffusions vers synchro.
''' </summary>
''' <remarks></remarks>
Public Class OracleDiffusionSynchroDAL
    Inherits BaseDAL
    Implements IDiffusionSynchroDAL

#Region "Constantes"

    ''' <summary>
    ''' The {0} placeholder is filled with the failing method's name, and the inner exception's
    ''' message is appended after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order ID, IDDIFFDEST, IDSYNCHRODEST must match ordinals 0, 1 and 2 read by
    ''' CreateSynchroDiffusionObjectFromDataReader. The inner join drops rows whose IDSYNCHRODEST
    ''' has no OBJET row. FetchListOfDiffusionSynchro appends the WHERE clause.
    ''' </summary>
    Private Const SQLFETCHDIFFDESTFOLDERSYNCHRO As String = "SELECT DIFF_DEST_FOLDER_SYNCHRO.ID, DIFF_DEST_FOLDER_SYNCHRO.IDDIFFDEST, DIFF_DEST_FOLDER_SYNCHRO.IDSYNCHRODEST FROM DIFF_DEST_FOLDER_SYNCHRO INNER JOIN OBJET ON DIFF_DEST_FOLDER_SYNCHRO.IDSYNCHRODEST = OBJET.ID"

#End Region

#Region " Variables "
    ''' <summary>
    ''' Shared by every instance, so all methods log through one logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

#Region " Propriétés "

    ''' <summary>
    '''     Returns an Oracle connection which, in turn, can be used to
    '''     create and/or execute Oracle commands.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    '''     No transaction can begin without a command being
    '''     initialized with a connection.
    ''' </remarks>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' Every command here runs on this session connection, which is what lets
            ' BindToTransaction enlist it in the session's transaction.
            Return Me.Session.Connection
        End Get
    End Property

#End Region

#Region " Méthodes "
    ''' <summary>
    ''' Unlike the fetch, both filters are always applied, so a zero argument matches only rows
    ''' whose value is zero rather than disabling that filter.
    ''' </summary>
    Private Sub DeleteAllDiffusionSynchro(ByVal idDiffDest As Long, ByVal idConvention As Long) Implements IDiffusionSynchroDAL.DeleteAllDiffusionSynchro

        Dim SQL As String = "DELETE FROM Diff_Dest_Folder_Synchro WHERE id in (SELECT DIFF_DEST_FOLDER_SYNCHRO.ID FROM DIFF_DEST_FOLDER_SYNCHRO INNER JOIN OBJET ON DIFF_DEST_FOLDER_SYNCHRO.IDSYNCHRODEST = OBJET.ID  WHERE IDCONVENTION = :idConvention AND IDDIFFDEST = :idDiffDest)"
        Dim blnIsTransacPrivee As Boolean
        Dim command As OracleCommand = Nothing
        ' The method opens and owns a transaction only when none is active. The flag then decides
        ' whether this method commits or rolls back.
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            blnIsTransacPrivee = True
            Me.Session.BeginTransaction()
        End If
        Try
            command = OracleCommon.CreateOracleTextCommand(SQL, Me.ConnexionOracle)
            ' Without this binding, the command would run outside the session transaction, and a
            ' caller's rollback would not undo the delete.
            Me.Session.BindToTransaction(command)

            ' Parameters are added in the order their placeholders appear in the SQL, so they stay
            ' correct even if binding is positional.
            OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(command, "idDiffDest", OracleDbType.Int64, idDiffDest)
            command.ExecuteNonQuery()

            If blnIsTransacPrivee Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' A transaction the caller owns is left untouched, and the caller learns of the
            ' failure only from the rethrown exception.
            If blnIsTransacPrivee Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllDiffusionSynchro'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllDiffusionSynchro") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Créer une nouvelle diffusion
    ''' </summary>
    ''' <param name="newObj">Objet Diffusion Synchro</param>
    ''' <returns>DiffusionSynchro</returns>
    ''' <remarks></remarks>
    Private Function InsertDiffusionSynchro(ByVal newObj As DiffusionSynchro) As DiffusionSynchro Implements IDiffusionSynchroDAL.InsertDiffusionSynchro
        Dim blnIsTransacPrivee As Boolean
        Dim command As OracleCommand = Nothing

        ' If a transaction is already open, the insert joins it. The new ID is then visible only
        ' inside that transaction until the caller commits.
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            blnIsTransacPrivee = True
            Me.Session.BeginTransaction()
        End If

        Try
            command = New OracleCommand()
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)
            ' The RETURNING clause writes the database-generated ID into the :IDRETURN bind output
            ' parameter declared below, not into the local PL/SQL variable.
            command.CommandText = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO Diff_Dest_Folder_Synchro (IDDIFFDEST, IDSYNCHRODEST) VALUES (:idDiffDest, :idSynchroDest) returning ID into :IDRETURN; END; "
            With newObj
                OracleCommon.AddParamToCommand(command, "idDiffDest", OracleDbType.Int64, .IdDiffDest)
                OracleCommon.AddParamToCommand(command, "idSynchroDest", OracleDbType.Int64, .IdSynchroDest)
            End With
            ' Added last, after the two inputs, which matches the placeholder order in the block.
            Dim retId As OracleParameter = New OracleParameter("IDRETURN", OracleDbType.Int64)
            retId.Direction = ParameterDirection.Output
            command.Parameters.Add(retId)
            command.ExecuteNonQuery()
            If blnIsTransacPrivee Then
                Me.Session.CommitTransaction()
            End If
            ' The output value is converted through its string form. For example, a generated key
            ' whose text is "42" sets newObj.Id to 42. This runs after the commit, so a conversion
            ' failure still reaches the Catch and is reported as a DALException.
            newObj.Id = CLng(retId.Value.ToString)
        Catch ex As Exception
            If blnIsTransacPrivee Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDiffusionSynchro'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDiffusionSynchro") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        ' The caller's own object is returned, now carrying the new Id.
        Return newObj
    End Function

    ''' <summary>
    ''' Mise à jour d'une diffusion vers synchro existante
    ''' </summary>
    ''' <param name="obj">Objet DiffusionSynchro</param>
    ''' <remarks></remarks>
    Private Sub UpdateDiffusionSynchro(ByVal obj As DiffusionSynchro) Implements IDiffusionSynchroDAL.UpdateDiffusionSynchro
        Dim command As OracleCommand = Nothing
        Dim blnIsTransacPrivee As Boolean
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            blnIsTransacPrivee = True
            Me.Session.BeginTransaction()
        End If
        Try
            command = New OracleCommand()
            command.CommandType = CommandType.Text
            command.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(command)

            ' An Id that matches no row updates zero rows without raising an error, and the method
            ' gives no sign of it.
            command.CommandText = "UPDATE Diff_Dest_Folder_Synchro SET IDDIFFDEST=:idDiffDest, IDSYNCHRODEST=:idSynchroDest WHERE id=:dataId"
            With obj
                OracleCommon.AddParamToCommand(command, "idDiffDest", OracleDbType.Int64, .IdDiffDest)
                OracleCommon.AddParamToCommand(command, "idSynchroDest", OracleDbType.Int64, .IdSynchroDest)
                OracleCommon.AddParamToCommand(command, "dataId", OracleDbType.Int64, .Id)
            End With

            command.ExecuteNonQuery()
            If blnIsTransacPrivee Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If blnIsTransacPrivee Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDiffusionSynchro'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDiffusionSynchro") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Récupère la liste des diffusions vers synchro 
    ''' </summary>
    ''' <param name="idDiffDest">Id Diffusion vers Synchro</param>
    ''' <returns>Liste des Diffusion vers Synchro</returns>
    ''' <remarks></remarks>
    Public Function FetchListOfDiffusionSynchro(ByVal idDiffDest As Long, ByVal idConvention As Long) As SortableBindingList(Of DiffusionSynchro) Implements IDiffusionSynchroDAL.FetchListOfDiffusionSynchro

        ' If the query matches nothing, an empty list is returned, never Nothing.
        Dim lstDiffusionSynchro As New SortableBindingList(Of DiffusionSynchro)

        Dim objReader As OracleDataReader = Nothing
        Dim sqlWhere As String = String.Empty
        Dim command As OracleCommand = Nothing
        Try

            command = OracleCommon.CreateOracleTextCommand(SQLFETCHDIFFDESTFOLDERSYNCHRO, Me.ConnexionOracle)
            ' The fetch never opens, commits or rolls back a transaction. It only reads within the
            ' caller's transaction, if one is open.
            Session.BindToTransaction(command)

            ' A zero argument means "no filter". For example, idConvention=5 with idDiffDest=0
            ' gives WHERE IDCONVENTION = :idConvention. With both nonzero, the two conditions are
            ' joined by AND. With both zero, every joined row is returned.
            If idConvention <> 0 Then
                If Not String.IsNullOrEmpty(sqlWhere) Then
                    sqlWhere &= " AND "
                End If
                sqlWhere &= "IDCONVENTION = :idConvention "
                OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)
            End If
            If idDiffDest <> 0 Then
                If Not String.IsNullOrEmpty(sqlWhere) Then
                    sqlWhere &= " AND "
                End If
                sqlWhere &= " IDDIFFDEST = :idDiffDest "
                OracleCommon.AddParamToCommand(command, "idDiffDest", OracleDbType.Int64, idDiffDest)
            End If
            If Not String.IsNullOrEmpty(sqlWhere) Then
                ' The filter text is appended to the command text after the parameters are
                ' attached, but before execution, which is when the text is used.
                command.CommandText &= " WHERE " & sqlWhere
            End If

            objReader = command.ExecuteReader

            ' Each row becomes one new object, in the order the reader returns them. No ORDER BY
            ' is given.
            While objReader.Read()
                lstDiffusionSynchro.Add(CreateSynchroDiffusionObjectFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchListOfDiffusionSynchro'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchListOfDiffusionSynchro") + ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            ' The reader is closed only if it was opened and is still open, since an exception may
            ' occur before ExecuteReader assigns it.
            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If
        End Try
        Return lstDiffusionSynchro
    End Function

    ''' <summary>
    ''' Renvoie une DiffusionSynchro construit à partir du DataReader en entrée.
    ''' </summary>
    ''' <param name="objReader">Objet Reader</param>
    ''' <returns>Objet DiffusionSynchro</returns>
    ''' <remarks></remarks>
    Private Function CreateSynchroDiffusionObjectFromDataReader(ByRef objReader As OracleDataReader) As DiffusionSynchro
        ' A NULL in any of the three columns makes GetInt64 throw, and that surfaces from the
        ' fetch as a DALException.
        Dim objSynchro As New DiffusionSynchro()

        With objReader
            objSynchro.Id = .GetInt64(0)
            objSynchro.IdDiffDest = .GetInt64(1)
            objSynchro.IdSynchroDest = .GetInt64(2)
        End With

        Return objSynchro
    End Function

#End Region

End Class
