' Maps shortcut records (Raccourci) between the raccourci table and Raccourci objects on SQL
' Server, on top of the generic objet handling inherited from MssqlObjetDAL. Each shortcut is
' stored as an objet row, written through the inherited SaveObjet, UpdateObjet, DeleteObjet and
' RestoreObjet, plus a raccourci row keyed by the same id that holds the target id and target
' type. Write methods start their own transaction only when the session has none, so the objet and
' raccourci writes commit or roll back together. Reads bind to the session's current transaction,
' filter by the objet supprime flag, and build objects from rows by column position.
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlRaccourciDAL
    Inherits MssqlObjetDAL
    Implements IRaccourciDAL

    ''' <summary>
    ''' Composite message prefix: {0} is replaced by the method name and the caught exception's
    ''' message is appended. For example, InsertRaccourci yields "...execute the 'InsertRaccourci'
    ''' command on the Mssql data source: " followed by the inner message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#Region " Queries "
    ''' <summary>
    ''' Has no WHERE clause, so FetchRaccourci appends one. The column order objetID, cibleID,
    ''' CibleType must stay aligned with ordinals 0, 1 and 2 in CreateRaccourciObjectFromDataReader.
    ''' </summary>
    Private Const SQLFETCHRACCOURCI As String = _
      "SELECT " & _
        "raccourci.objetID, " & _
        "raccourci.cibleID, " & _
        "raccourci.CibleType " & _
        "FROM Raccourci"

    ''' <summary>
    ''' Used only by FetchRaccourciList and read by CreateRaccourciFromDataReader at ordinals 0 to
    ''' 2. In SQL, supprime &lt;&gt; 'O' is unknown for a NULL supprime, so rows with NULL are left
    ''' out here and also by the supprime = 'O' queries below.
    ''' </summary>
    Private Const SQLFETCHRACCOURCILIST As String = "SELECT objet.IdParent, objet.Titre, objet.Description " & _
        "FROM objet, raccourci " & _
        "where objet.id = raccourci.objetid and cibleid = @idcible and supprime <> 'O'"

#End Region


#Region " Fields "
    ''' <summary>
    ''' Shared by every instance, so all shortcut DAL errors go to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region

#Region "Acces aux donnés"
    ''' <summary>
    ''' DirectCast throws InvalidCastException if the session holds a connection that is not a
    ''' SqlConnection. Every command in this class runs on this connection.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlClient.SqlConnection
        Get
            Return DirectCast(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region " Methods "

#Region "RACCOURCI"

    ''' <summary>
    ''' Soft delete that delegates entirely to the inherited DeleteObjet and opens no transaction of
    ''' its own. A DALException passes through unchanged, and any other exception is logged and
    ''' wrapped.
    ''' </summary>
    Public Sub DeleteRaccourci(ByVal obj As GEDObjet) Implements IRaccourciDAL.DeleteRaccourci
        Try
            DeleteObjet(obj)
        Catch ex As DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRaccourci") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' bEndTransaction is True only when this call opened the transaction. Inside an existing
    ''' transaction the caller keeps control of commit and rollback, so this method neither commits
    ''' nor rolls back.
    ''' </summary>
    Public Sub DeleteRaccourciPermanently(ByVal obj As GEDObjet) Implements IRaccourciDAL.DeleteRaccourciPermanently
        Dim bEndTransaction As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bEndTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            DeleteObjetPermanently(obj)


            If bEndTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception

            If bEndTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRaccourciPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRaccourciPermanently") & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike DeleteRaccourci, this has no DALException pass-through, so a DALException from
    ''' RestoreObjet is wrapped inside a new DALException.
    ''' </summary>
    Public Sub RestoreRaccourci(ByVal obj As GEDObjet) Implements IRaccourciDAL.RestoreRaccourci
        Try
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreRaccourci") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one shortcut by its objet id. With loadAllInfos True, the inherited objet data is also
    ''' filled through FetchObjet. A missing row raises RecordInexistantException, which reaches the
    ''' caller unwrapped, while other failures become DALException.
    ''' </summary>
    Public Function FetchRaccourci(ByVal RaccourciID As Long, ByVal loadAllInfos As Boolean) As Raccourci Implements IRaccourciDAL.FetchRaccourci
        Dim objRaccourci As Raccourci = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim drProprietes As SqlClient.SqlDataReader = Nothing

        cmdToExecute.CommandType = CommandType.Text
        cmdToExecute.Connection = Me.ConnexionMssql
        ' Enlists the command in the session's open transaction, if there is one, so the read can
        ' see uncommitted writes made earlier in the same transaction.
        Me.Session.BindToTransaction(cmdToExecute)

        cmdToExecute.CommandText = SQLFETCHRACCOURCI & " WHERE objetid = @dataid"

        MssqlCommun.AddParamToCommand(cmdToExecute, "dataid", SqlDbType.BigInt, RaccourciID)

        Try
            ' SingleRow reads at most one row. objetid is matched with equality, so only the first
            ' match matters.
            drProprietes = cmdToExecute.ExecuteReader(CommandBehavior.SingleRow)

            If drProprietes.Read Then
                objRaccourci = CreateRaccourciObjectFromDataReader(drProprietes, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au RACCOURCI ID #" & RaccourciID)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourci") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
            If Not drProprietes Is Nothing AndAlso Not drProprietes.IsClosed Then drProprietes.Close()
        End Try

        Return objRaccourci
    End Function

    ''' <summary>
    ''' The objet row is saved first, and the raccourci insert then uses NewRaccourci.ID as read
    ''' after that save. When this method owns the transaction, a failed insert also rolls back the
    ''' save. The same instance passed in is returned.
    ''' </summary>
    Public Function InsertRaccourci(ByVal NewRaccourci As Raccourci) As Raccourci Implements IRaccourciDAL.InsertRaccourci
        Dim bEndTransaction As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bEndTransaction = True
            Me.Session.BeginTransaction()
        End If

        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try
            'sauvegarde
            Me.SaveObjet(NewRaccourci)

            cmdToExecute = New SqlClient.SqlCommand
            'requête d'insertion
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.ConnexionMssql
            Me.Session.BindToTransaction(cmdToExecute)
            cmdToExecute.CommandText = "INSERT INTO raccourci (objetid, cibleid, cibletype) " & _
                "VALUES (@DataId, @CibleId, @CibleType)"
            MssqlCommun.AddParamToCommand(cmdToExecute, "DataId", SqlDbType.BigInt, NewRaccourci.ID)
            MssqlCommun.AddParamToCommand(cmdToExecute, "CibleId", SqlDbType.BigInt, NewRaccourci.CibleId)
            ' The enum is sent as its integer value. For example, a CibleType whose underlying
            ' value is 3 is stored as 3 and read back through GetDecimal and Convert.ToInt32.
            MssqlCommun.AddParamToCommand(cmdToExecute, "CibleType", SqlDbType.Int, CInt(NewRaccourci.CibleType))
            cmdToExecute.ExecuteNonQuery()

            If bEndTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception

            If bEndTransaction Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertRaccourci") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then
                cmdToExecute.Dispose()
            End If
        End Try

        Return NewRaccourci
    End Function


    ''' <summary>
    ''' Updates the objet part through UpdateObjet and then rewrites only the target id and target
    ''' type, with objetid as the key. If no raccourci row matches, ExecuteNonQuery affects 0 rows
    ''' and no error is raised.
    ''' </summary>
    Public Sub UpdateRaccourci(ByVal objRaccourci As Raccourci) Implements IRaccourciDAL.UpdateRaccourci
        Dim bEndTransaction As Boolean
        ' Created before the Try so the Finally can always dispose it, even when BeginTransaction
        ' or UpdateObjet fails.
        Dim cmdToExecute As New SqlClient.SqlCommand

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bEndTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            Me.UpdateObjet(objRaccourci, True, True)

            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.ConnexionMssql
            Me.Session.BindToTransaction(cmdToExecute)

            cmdToExecute.CommandText = "UPDATE raccourci " & _
                "SET cibleid = @CibleId, cibletype = @CibleType WHERE objetid = @dataId"

            MssqlCommun.AddParamToCommand(cmdToExecute, "CibleId", SqlDbType.BigInt, objRaccourci.CibleId)
            MssqlCommun.AddParamToCommand(cmdToExecute, "CibleType", SqlDbType.Int, CInt(objRaccourci.CibleType))
            MssqlCommun.AddParamToCommand(cmdToExecute, "dataId", SqlDbType.BigInt, objRaccourci.ID)

            cmdToExecute.ExecuteNonQuery()

            If bEndTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bEndTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRaccourci") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Private, so it can only be reached through an IRaccourciDAL reference or from inside this
    ''' class, as DeleteAllRaccourci does. It returns the non-deleted shortcuts that point to
    ''' IdCible, each fully loaded, or an empty list when none match.
    ''' </summary>
    Private Function FetchRaccourciListByIdCible(ByVal IdCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciListByIdCible
        Dim lstRacc As New RaccourcisList
        Dim drRacc As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim strSQL As String

        strSQL = "SELECT " & _
                "raccourci.objetID, " & _
                "raccourci.cibleID, " & _
                "raccourci.CibleType " & _
                "FROM Raccourci, objet " & _
                "WHERE raccourci.objetid = objet.id AND supprime <> 'O' AND raccourci.cibleid = @idcible"

        Try
            'réinitialisation commande
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(strSQL, Me.ConnexionMssql)
            Me.Session.BindToTransaction(cmdToExecute)


            MssqlCommun.AddParamToCommand(cmdToExecute, "idcible", SqlDbType.BigInt, IdCible)

            drRacc = cmdToExecute.ExecuteReader()

            While drRacc.Read
                ' loadAllInfos is True, so FetchObjet runs for each row while this reader is still
                ' open on the same connection.
                lstRacc.Add(CreateRaccourciObjectFromDataReader(drRacc, True))
            End While

        Catch ex As DALException
            ' A DALException from inside the loop is logged here and rethrown unchanged, so it is
            ' not wrapped twice.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCible'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCible'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciListByIdCible") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
            If Not drRacc Is Nothing AndAlso Not drRacc.IsClosed Then drRacc.Close()
        End Try

        Return lstRacc
    End Function

    ''' <summary>
    ''' Mirror of FetchRaccourciListByIdCible restricted to soft-deleted shortcuts (supprime = 'O').
    ''' DeleteAllRaccourciPermanently uses it to find what to purge.
    ''' </summary>
    Private Function FetchRaccourciListByIdCibleSupprime(ByVal IdCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciListByIdCibleSupprime
        Dim lstRacc As New RaccourcisList
        Dim drRacc As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim strSQL As String

        strSQL = "SELECT " & _
                "raccourci.objetID, " & _
                "raccourci.cibleID, " & _
                "raccourci.CibleType " & _
                "FROM Raccourci, objet " & _
                "WHERE raccourci.objetid = objet.id AND supprime = 'O' AND raccourci.cibleid = @idcible"

        Try
            'réinitialisation commande
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(strSQL, Me.ConnexionMssql)
            Me.Session.BindToTransaction(cmdToExecute)


            MssqlCommun.AddParamToCommand(cmdToExecute, "idcible", SqlDbType.BigInt, IdCible)

            drRacc = cmdToExecute.ExecuteReader()

            While drRacc.Read
                lstRacc.Add(CreateRaccourciObjectFromDataReader(drRacc, True))
            End While

        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCibleSupprime'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciListByIdCibleSupprime'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciListByIdCibleSupprime") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
            If Not drRacc Is Nothing AndAlso Not drRacc.IsClosed Then drRacc.Close()
        End Try

        Return lstRacc
    End Function

    ''' <summary>
    ''' Builds a Raccourci from a row shaped like SQLFETCHRACCOURCI: objet id, target id, then
    ''' target type.
    ''' </summary>
    Private Function CreateRaccourciObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader, ByVal loadAllInfos As Boolean) As Raccourci
        Dim objRaccourci As New Raccourci

        objRaccourci.ID = objReader.GetInt64(0)
        objRaccourci.CibleId = objReader.GetInt64(1)
        ' GetDecimal requires the CibleType column to be a decimal or numeric SQL type, otherwise
        ' it throws InvalidCastException. The value is narrowed to Int32 before the enum cast, so
        ' a value outside the Int32 range throws OverflowException.
        objRaccourci.CibleType = CType(Convert.ToInt32(objReader.GetDecimal(2)), GEDObjetTypes)

        ' Without this call only ID, CibleId and CibleType are set.
        If loadAllInfos Then FetchObjet(objRaccourci)

        Return objRaccourci
    End Function

    ''' <summary>
    ''' Counts non-deleted shortcuts for the target. COUNT(*) always returns one row, so
    ''' ExecuteScalar never yields Nothing. A count of 0 gives False, and any positive count, such
    ''' as 2, gives True.
    ''' </summary>
    Public Function HasRaccourci(ByVal IDCible As Long) As Boolean Implements IRaccourciDAL.HasRaccourci
        Dim request As String
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        request = "SELECT COUNT(*) " & _
          "FROM raccourci, objet " & _
          "WHERE raccourci.objetid = objet.id AND supprime <> 'O' AND raccourci.cibleid = @idcible"

        Try
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(request, Me.ConnexionMssql)
            Me.Session.BindToTransaction(cmdToExecute)

            MssqlCommun.AddParamToCommand(cmdToExecute, "idcible", SqlDbType.BigInt, IDCible)
            Return CLng(cmdToExecute.ExecuteScalar) > 0
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasRaccourci") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same count as HasRaccourci but restricted to soft-deleted shortcuts (supprime = 'O').
    ''' </summary>
    Public Function HasRaccourciSupprime(ByVal IDCible As Long) As Boolean Implements IRaccourciDAL.HasRaccourciSupprime
        Dim request As String
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        request = "SELECT COUNT(*) " & _
          "FROM raccourci, objet " & _
          "WHERE raccourci.objetid = objet.id AND supprime = 'O' AND raccourci.cibleid = @idcible"


        Try
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(request, Me.ConnexionMssql)
            Me.Session.BindToTransaction(cmdToExecute)

            MssqlCommun.AddParamToCommand(cmdToExecute, "idcible", SqlDbType.BigInt, IDCible)
            Return CLng(cmdToExecute.ExecuteScalar) > 0
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourciSupprime'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasRaccourci") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try
    End Function

    'FONCTION QUI SUPPRIME LES RACCOURCIS EN MEME TEMPS QUE LE DOSSSIER SOURCE POUR L'INSTANT CIBLE UNIQUEMENT LE DOSSIER
    Public Sub DeleteAllRaccourci(ByVal IDCible As Long) Implements IRaccourciDAL.DeleteAllRaccourci
        ' Each shortcut is deleted through its own Delete method on a session freshly opened from
        ' the factory, not on this DAL's Session. That session is disposed in the Finally whether
        ' the loop succeeds or fails.
        Dim objSession As DALSession
        Dim lstRaccourci As New RaccourcisList

        objSession = Commun.GEDEntite.DALFactory.OpenSession

        Try
            ' Only non-deleted shortcuts of the target are returned, so shortcuts already
            ' soft-deleted are left untouched.
            lstRaccourci = FetchRaccourciListByIdCible(IDCible)
            For Each RacToDelete In lstRaccourci
                RacToDelete.Delete(objSession)
            Next

        Catch ex As DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllRaccourci") & ex.Message, ex)
        Finally
            objSession.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Purges every soft-deleted shortcut of the target. Each DeleteRaccourciPermanently call opens
    ''' and commits its own transaction when none is active, so if a later item fails, the earlier
    ''' ones stay deleted. Every exception is wrapped, including a DALException.
    ''' </summary>
    Public Sub DeleteAllRaccourciPermanently(ByVal IDCible As Long) Implements IRaccourciDAL.DeleteAllRaccourciPermanently
        Dim lstRaccourci As New RaccourcisList

        Try
            lstRaccourci = Me.FetchRaccourciListByIdCibleSupprime(IDCible)
            For Each RacToDelete In lstRaccourci
                DeleteRaccourciPermanently(RacToDelete)
            Next

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllRaccourci'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllRaccourci") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns lightweight shortcuts for a target, built from objet title and description rather
    ''' than from the raccourci columns. FetchObjet is not called, so no other objet data is filled.
    ''' </summary>
    Public Function FetchRaccourciList(ByVal IDCible As Long) As RaccourcisList Implements IRaccourciDAL.FetchRaccourciList
        Dim lstRacc As New RaccourcisList
        Dim cmdToExecute As New SqlClient.SqlCommand
        Dim drRacc As SqlClient.SqlDataReader = Nothing

        cmdToExecute.CommandType = CommandType.Text
        cmdToExecute.Connection = Me.ConnexionMssql
        Me.Session.BindToTransaction(cmdToExecute)
        cmdToExecute.CommandText = SQLFETCHRACCOURCILIST
        MssqlCommun.AddParamToCommand(cmdToExecute, "idcible", SqlDbType.BigInt, IDCible)

        Try
            drRacc = cmdToExecute.ExecuteReader()
            While drRacc.Read
                ' The reader is closed before the command is disposed. In the other fetch methods
                ' the order is reversed.
                lstRacc.Add(CreateRaccourciFromDataReader(drRacc))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRaccourciList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRaccourciList") & ex.Message, ex)
        Finally

            If Not drRacc Is Nothing AndAlso Not drRacc.IsClosed Then
                drRacc.Close()
            End If

            If Not cmdToExecute Is Nothing Then
                cmdToExecute.Dispose()
            End If
        End Try

        Return lstRacc
    End Function


    ''' <summary>
    ''' Reads SQLFETCHRACCOURCILIST columns by position. Path and Racc are set to String.Empty. The
    ''' title and description are assigned only when not NULL, so NULL leaves those properties at
    ''' their defaults.
    ''' </summary>
    Private Function CreateRaccourciFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As Raccourci
        Dim obRaccourci As New Raccourci

        obRaccourci.ID = objReader.GetInt64(0)
        obRaccourci.Path = String.Empty
        If Not objReader.IsDBNull(1) Then obRaccourci.TitreRacc = EncodeString(objReader.GetString(1))
        If Not objReader.IsDBNull(2) Then obRaccourci.descriptionRacc = EncodeString(objReader.GetString(2))
        obRaccourci.Racc = String.Empty


        Return obRaccourci
    End Function

#End Region
#End Region
End Class
