' Maps the RECUEILCONSERVATION table (ID, NOM, NORECUEIL) to RecueilConservation objects, with
' methods to fetch one by ID, fetch all, update, insert and delete. CreateInstanceFromDataReader
' also fills each object's rule list, loading it from RecueilConservationRegles through a separate
' session, so each mapped row costs one extra session and query. Insert sends the
' database-generated ID back into the object passed by reference. Commands use the session's
' transaction, except delete, which opens its own when none exists. Errors are logged and rethrown
' as DALException, and a missing row makes the single fetch return Nothing.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleRecueilConservationDAL
    Inherits BaseDAL
    Implements IRecueilConservationDAL

    ''' <summary>
    ''' The method name fills {0} and the inner exception's message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the ORACLE data source: "
    Private Const INSERER_SQL As String = "insert into RECUEILCONSERVATION ( NOM, NORECUEIL) values (:NOM, :NORECUEIL)"
    Private Const UPDATE_SQL As String = "update RECUEILCONSERVATION set NOM=:NOM, NORECUEIL=:NORECUEIL where Id = :ID"
    Private Const FETCH_SQL As String = "select ID, NOM, NORECUEIL from RECUEILCONSERVATION"
    Private Const DELETE_SQL As String = "delete from RECUEILCONSERVATION where Id = :ID"


    Private Shared m_logger As Logger = LoggingManager.GetLogger()


    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    Public Function FetchRecueilConservation(recId As Long) As RecueilConservation Implements IRecueilConservationDAL.FetchRecueilConservation
        Dim pRecueilConservation As New RecueilConservation
        ' Uses the same columns as FETCH_SQL, filtered on the key, so at most the row with that ID
        ' is read.
        Dim sql As String = "select ID, NOM, NORECUEIL from RECUEILCONSERVATION WHERE ID = :ID"
        Dim pReader As OracleDataReader = Nothing
        Dim pCommand As OracleCommand = Nothing
        Try
            pCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(pCommand)

            ' The parameter name matches the :ID placeholder of the query above.
            OracleCommon.AddParamToCommand(pCommand, "ID", OracleDbType.Int64, recId)
            pReader = pCommand.ExecuteReader()
            If pReader.Read() Then
                pRecueilConservation = CreateInstanceFromDataReader(pReader)
            Else
                ' Caught just below to turn a missing record into a Nothing return. The
                ' RecueilConservation created at the top of the method is then not returned.
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservation'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservation") & ex.Message, ex)
        Finally
            ' Runs on every path, including the early Return Nothing, so the command and reader
            ' are always released.
            If pCommand IsNot Nothing Then pCommand.Dispose()
            If pReader IsNot Nothing AndAlso Not pReader.IsClosed Then pReader.Close()
        End Try

        Return pRecueilConservation
    End Function

    Public Function FetchRecueilConservationList() As SortableBindingList(Of RecueilConservation) Implements IRecueilConservationDAL.FetchRecueilConservationList
        Dim RecueilConservationList As New SortableBindingList(Of RecueilConservation)

        Dim objReader As OracleDataReader = Nothing
        Dim pCmd As OracleCommand = Nothing
        Try
            pCmd = OracleCommon.CreateOracleTextCommand(FETCH_SQL, DataSourceConnection)
            objReader = pCmd.ExecuteReader()

            ' Each row read becomes one list item, and its rules are loaded during mapping. An
            ' empty table gives an empty list, not Nothing.
            Do While objReader.Read()
                RecueilConservationList.Add(CreateInstanceFromDataReader(objReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchRecueilConservationList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationList") & ex.Message, ex)
        Finally
            If pCmd IsNot Nothing Then pCmd.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return RecueilConservationList
    End Function


    Public Sub UpdateRecueilConservation(objRecueil As RecueilConservation) Implements IRecueilConservationDAL.UpdateRecueilConservation
        Dim cmd As OracleCommand = Nothing
        Try
            With objRecueil
                ' The WHERE clause uses :ID, so only the row whose Id equals objRecueil.Id
                ' changes. If no row matches, ExecuteNonQuery affects zero rows and no error is
                ' raised.
                cmd = OracleCommon.CreateOracleTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, .Id)
                OracleCommon.AddParamToCommand(cmd, "NOM", OracleDbType.NVarchar2, .Nom)
                OracleCommon.AddParamToCommand(cmd, "NORECUEIL", OracleDbType.NVarchar2, .NoRecueil)

                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRecueilConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRecueilConservation") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    Public Sub SaveRecueilConservation(ByRef objRecueil As RecueilConservation) Implements IRecueilConservationDAL.SaveRecueilConservation
        Dim pCmd As OracleCommand = Nothing
        Try
            With objRecueil
                ' The INSERT is wrapped in an anonymous PL/SQL block so that its RETURNING clause
                ' can pass the generated ID back through the :IDRETURN bind variable in the same
                ' call.
                pCmd = OracleCommon.CreateOracleTextCommand(" DECLARE IDRETURN NUMBER(16);" & _
                                                                   " BEGIN insert into RECUEILCONSERVATION ( NOM, NORECUEIL) values (:NOM, :NORECUEIL)" & _
                                                                   " returning ID into :IDRETURN; END;", DataSourceConnection)
                Session.BindToTransaction(pCmd)

                OracleCommon.AddParamToCommand(pCmd, "NOM", OracleDbType.NVarchar2, .Nom)
                OracleCommon.AddParamToCommand(pCmd, "NORECUEIL", OracleDbType.NVarchar2, .NoRecueil)

                ' This output parameter receives the generated ID. Its name must match the
                ' :IDRETURN placeholder in the block above.
                Dim outputId As New OracleParameter
                outputId.OracleDbType = OracleDbType.Int64
                outputId.ParameterName = "IDRETURN"
                outputId.Direction = ParameterDirection.Output
                pCmd.Parameters.Add(outputId)
                pCmd.ExecuteNonQuery()

                ' The output value is converted to text and then to Long, and written onto the
                ' object passed ByRef, so the caller sees the new key after the call.
                .Id = CType(outputId.Value.ToString(), Long)
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveRecueilConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveRecueilConservation") & ex.Message, ex)
        Finally
            If pCmd IsNot Nothing Then pCmd.Dispose()
        End Try
    End Sub

    Public Sub DeleteRecueilConservation(recId As Long) Implements IRecueilConservationDAL.DeleteRecueilConservation
        Dim pCmd As OracleCommand = Nothing
        Dim blnLocalTransaction As Boolean
        ' A transaction is opened only if the session has none. The flag ensures that only a
        ' transaction opened here is committed or rolled back, and an outer transaction stays with
        ' its owner.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try
            pCmd = OracleCommon.CreateOracleTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(pCmd)

            OracleCommon.AddParamToCommand(pCmd, "Id", OracleDbType.Int64, recId)

            pCmd.ExecuteNonQuery()

            If (blnLocalTransaction) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (blnLocalTransaction) Then
                ' Rolls back only the local transaction, then logs and wraps the exception.
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteRecueilConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRecueilConservation") & ex.Message, ex)
        Finally
            If pCmd IsNot Nothing Then pCmd.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Nom and NoRecueil go through BaseDAL.EncodeString when they are not null. A null column
    ''' leaves the property as a new RecueilConservation has it.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As OracleDataReader) As RecueilConservation
        Dim objRecueilConservation As New RecueilConservation()
        With objReader
            objRecueilConservation.Id = .GetInt64(0)

            If Not .IsDBNull(1) Then objRecueilConservation.Nom = BaseDAL.EncodeString(.GetString(1))

            If Not .IsDBNull(2) Then objRecueilConservation.NoRecueil = BaseDAL.EncodeString(.GetString(2))


            ' Opens a new session for each mapped row instead of using this object's session. The
            ' rule query therefore runs outside the caller's transaction, while the reader on this
            ' object's connection stays open.
            Dim objSession As DALSession = DALFactory.GetInstance().OpenSession()
            Try
                objRecueilConservation.ListeRegles = RecueilConservationRegles.FetchRecueilConservationReglesListByRecueilID(objSession, objRecueilConservation.Id)
            Finally
                objSession.Dispose()
            End Try

        End With
        Return objRecueilConservation
    End Function


End Class
