' Stores an owner's taxonomy instance in GED_INSTANCETAXONOMY: the owner id, a model id and a list
' of object types held as text. Fetch and update are keyed by IdProprietaire, while delete is
' keyed by the row's own Id, so a caller needs the Id that FetchInstanceTaxonomy reads back before
' it can remove a row. Commands join the session's current transaction, and delete opens and
' closes its own only when none is active. Errors are logged and wrapped in DALException, and an
' owner with no row makes the fetch return Nothing.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleTaxonomyInstanceDAL
    Inherits BaseDAL
    Implements ITaxonomyInstanceDAL

    ''' <summary>
    ''' The method name fills {0} and the inner exception's message is appended, so the wrapped
    ''' error shows both the operation and the cause.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    Private Const INSERER_SQL As String = "insert into GED_INSTANCETAXONOMY (IdProprietaire, IdModele, LstTypeObjets) values (:IdProprietaire, :IdModele, :LstTypeObjets)"
    ''' <summary>
    ''' Keyed by IdProprietaire, so every row of that owner gets the new model and type list. The Id
    ''' column itself is never changed.
    ''' </summary>
    Private Const UPDATE_SQL As String = "update GED_INSTANCETAXONOMY set IdModele=:IdModele, LstTypeObjets=:LstTypeObjets where IdProprietaire = :IdProprietaire"
    Private Const FETCH_SQL As String = "select Id, IdProprietaire, IdModele, LstTypeObjets from GED_INSTANCETAXONOMY"
    Private Const DELETE_SQL As String = "delete from GED_INSTANCETAXONOMY where Id = :Id"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
    Public Function FetchInstanceTaxonomy(ownerId As Long) As InstanceTaxonomy Implements ITaxonomyInstanceDAL.FetchInstanceTaxonomy

        Dim instance As New InstanceTaxonomy
        ' Filters on the owner. If several rows share that owner, only the first one read is
        ' mapped.
        Dim sql As String = "select Id, IdProprietaire, IdModele, LstTypeObjets from GED_INSTANCETAXONOMY WHERE IdProprietaire = :ownerId"
        Dim pReader As OracleDataReader = Nothing
        Dim pCommand As OracleCommand = Nothing
        Try
            pCommand = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(pCommand)

            ' Bound under "ownerId" to match the :ownerId placeholder of the query.
            OracleCommon.AddParamToCommand(pCommand, "ownerId", OracleDbType.Int64, ownerId)

            pReader = pCommand.ExecuteReader()
            If pReader.Read() Then
                instance = CreateInstanceFromDataReader(pReader)

            Else
                ' Caught just below so that an owner with no row returns Nothing. The
                ' InstanceTaxonomy created at the top is then discarded.
                Throw New RecordInexistantException("No record")
            End If
        Catch ex As RecordInexistantException
            Return Nothing
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceTaxonomy'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceTaxonomy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchInstanceTaxonomy") & ex.Message, ex)
        Finally
            ' Runs on every path, including the early Return Nothing, so the command and reader
            ' are always released.
            If pCommand IsNot Nothing Then pCommand.Dispose()
            If pReader IsNot Nothing AndAlso Not pReader.IsClosed Then pReader.Close()
        End Try
        Return instance
    End Function

    Public Sub UpdatInstanceTaxonomy(objInstance As InstanceTaxonomy) Implements ITaxonomyInstanceDAL.UpdatInstanceTaxonomy
        Dim cmd As OracleCommand = Nothing
        Try
            With objInstance
                cmd = OracleCommon.CreateOracleTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                OracleCommon.AddParamToCommand(cmd, "IdProprietaire", OracleDbType.Int64, .IdProprietaire)
                OracleCommon.AddParamToCommand(cmd, "IdModele", OracleDbType.Int64, .IdModele)
                OracleCommon.AddParamToCommand(cmd, "LstTypeObjets", OracleDbType.NVarchar2, .LstTypeObjets)

                ' If no row has this IdProprietaire, zero rows are affected and no error is
                ' raised. The caller must use SaveInstanceTaxonomy to create the row.
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatInstanceTaxonomy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdatInstanceTaxonomy") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    Public Sub SaveInstanceTaxonomy(objInstance As InstanceTaxonomy) Implements ITaxonomyInstanceDAL.SaveInstanceTaxonomy
        Dim cmd As OracleCommand = Nothing
        Try
            With objInstance
                ' The insert has no RETURNING clause, so the new row's Id is not written back to
                ' objInstance. It can be read afterwards with FetchInstanceTaxonomy.
                cmd = OracleCommon.CreateOracleTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                OracleCommon.AddParamToCommand(cmd, "IdProprietaire", OracleDbType.Int64, .IdProprietaire)
                OracleCommon.AddParamToCommand(cmd, "IdModele", OracleDbType.Int64, .IdModele)
                OracleCommon.AddParamToCommand(cmd, "LstTypeObjets", OracleDbType.NVarchar2, .LstTypeObjets)
                cmd.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveInstanceTaxonomy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveInstanceTaxonomy") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    Public Sub DeleteInstanceTaxonomy(Id As Long) Implements ITaxonomyInstanceDAL.DeleteInstanceTaxonomy
        Dim cmd As OracleCommand = Nothing
        Dim blnLocalTransaction As Boolean
        ' A transaction is opened only when the session has none. The flag makes sure that only a
        ' transaction started here is committed or rolled back.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnLocalTransaction = True
            Session.BeginTransaction()
        End If
        Try
            cmd = OracleCommon.CreateOracleTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "Id", OracleDbType.Int64, Id)
            cmd.ExecuteNonQuery()
            If (blnLocalTransaction) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (blnLocalTransaction) Then
                ' Rolls back only the local transaction before the exception is logged and
                ' wrapped.
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceTaxonomy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteInstanceTaxonomy") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Only Id is read without a null check. A null IdProprietaire, IdModele or LstTypeObjets
    ''' leaves that property as a new InstanceTaxonomy has it, and the type list passes through
    ''' BaseDAL.EncodeString.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As OracleDataReader) As InstanceTaxonomy
        Dim Instance As New InstanceTaxonomy()
        With objReader
            Instance.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then Instance.IdProprietaire = .GetInt64(1)
            If Not .IsDBNull(2) Then Instance.IdModele = .GetInt64(2)
            If Not .IsDBNull(3) Then Instance.LstTypeObjets = BaseDAL.EncodeString(.GetString(3))
        End With
        Return Instance
    End Function

End Class
