' Reads and writes GED_INSTANCETAXONOMY rows, each linking an owner id (IdProprietaire) to a model
' id and a LstTypeObjets string, through the session inherited from BaseDAL. Fetch and update
' locate rows by IdProprietaire, while delete uses the row's own Id, which a caller gets from a
' fetched object. Every command is bound to the session's transaction, and delete opens its own
' only when none is active. Errors are logged and rethrown as DALException, except a fetch that
' finds no row, which returns Nothing.
Imports System.Data.SqlTypes
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Public Class MssqlTaxonomyInstanceDAL
    Inherits BaseDAL
    Implements ITaxonomyInstanceDAL

#Region "Constants"
    ''' <summary>
    ''' Formatted with the method name and followed by the caught exception's message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' SaveInstanceTaxonomy runs this without reading back the generated Id.
    ''' </summary>
    Private Const INSERER_SQL As String = "insert into GED_INSTANCETAXONOMY (IdProprietaire, IdModele, LstTypeObjets) values (@IdProprietaire, @IdModele, @LstTypeObjets)"
    ''' <summary>
    ''' Keyed on IdProprietaire, so every row for that owner gets the new values; IdProprietaire
    ''' itself cannot be changed through this statement.
    ''' </summary>
    Private Const UPDATE_SQL As String = "update GED_INSTANCETAXONOMY set IdModele=@IdModele, LstTypeObjets=@LstTypeObjets where IdProprietaire = @IdProprietaire"
    Private Const FETCH_SQL As String = "select Id, IdProprietaire, IdModele, LstTypeObjets from GED_INSTANCETAXONOMY"
    ''' <summary>
    ''' Keyed on the row Id, unlike fetch and update, which use the owner id.
    ''' </summary>
    Private Const DELETE_SQL As String = "delete from GED_INSTANCETAXONOMY where Id = @Id"
#End Region
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Gets the <c>SqlConnection</c> object associated with the Mssql DAL session.
    ''' </summary>
    ''' <value>An <c>SqlConnection</c> object.</value>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session's connection is not a
            ' SqlConnection.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

#Region "ITaxonomyInstanceDAO"
    Public Function FetchInstanceTaxonomy(ByVal ownerId As Long) As InstanceTaxonomy Implements ITaxonomyInstanceDAL.FetchInstanceTaxonomy
        Dim instance As New InstanceTaxonomy
        ' Columns are listed in the order the mapper reads them by ordinal.
        Dim strSQL As String = "select Id, IdProprietaire, IdModele, LstTypeObjets from GED_INSTANCETAXONOMY WHERE IdProprietaire = @ownerId"
        Dim ReadType As SqlDataReader = Nothing
        Dim cmdType As SqlCommand = Nothing
        Try
            cmdType = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmdType)
            MssqlCommun.AddParamToCommand(cmdType, "ownerId", SqlDbType.BigInt, ownerId)

            ReadType = cmdType.ExecuteReader()
            ' If several rows share the owner id, only the first one returned is mapped.
            If ReadType.Read() Then
                instance = CreateInstanceFromDataReader(ReadType)
            Else
                'No valid records.
                Throw New Commun.DAL.RecordInexistantException("No record")
            End If

        Catch ex As Commun.DAL.RecordInexistantException
            ' An owner with no row gets Nothing, not the empty object created at the start;
            ' Finally still disposes the command and reader.
            Return Nothing
        Catch ex As Commun.DAL.DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceTaxonomy'", ex)
            ' A bare Throw keeps the stack and avoids wrapping a DALException twice.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceTaxonomy'", ex)
            ' Any other failure, including a cast error in the mapper, is wrapped with the
            ' formatted message and kept as the inner exception.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceTaxonomy") + ex.Message, ex)
        Finally
            If (Not (cmdType) Is Nothing) Then
                cmdType.Dispose()
            End If
            If (Not (ReadType) Is Nothing) Then
                If (Not ReadType.IsClosed) Then
                    ReadType.Close()
                End If
            End If
        End Try
        Return instance
    End Function


    ''' <summary>
    ''' Writes IdModele and LstTypeObjets for .IdProprietaire; if the owner has no row, nothing
    ''' changes and no error is raised.
    ''' </summary>
    Public Sub UpdatInstanceTaxonomy(ByVal objInstance As InstanceTaxonomy) Implements ITaxonomyInstanceDAL.UpdatInstanceTaxonomy
        Dim UpdateCommand As SqlCommand = Nothing
        Try
            With objInstance
                UpdateCommand = MssqlCommun.CreateMssqlTextCommand(UPDATE_SQL, DataSourceConnection)
                Session.BindToTransaction(UpdateCommand)
                MssqlCommun.AddParamToCommand(UpdateCommand, "IdProprietaire", SqlDbType.BigInt, .IdProprietaire)
                MssqlCommun.AddParamToCommand(UpdateCommand, "IdModele", SqlDbType.BigInt, .IdModele)
                MssqlCommun.AddParamToCommand(UpdateCommand, "LstTypeObjets", SqlDbType.VarChar, .LstTypeObjets)
                UpdateCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdatInstanceTaxonomy'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdatInstanceTaxonomy") + ex.Message, ex)
        Finally
            If (Not (UpdateCommand) Is Nothing) Then
                UpdateCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Nothing here checks for an existing row, so saving twice for the same owner adds a second
    ''' row, and FetchInstanceTaxonomy then returns only one of them.
    ''' </summary>
    Public Sub SaveInstanceTaxonomy(ByVal objInstance As InstanceTaxonomy) Implements ITaxonomyInstanceDAL.SaveInstanceTaxonomy
        Dim insertCommand As SqlCommand = Nothing
        Try
            With objInstance
                insertCommand = MssqlCommun.CreateMssqlTextCommand(INSERER_SQL, DataSourceConnection)
                Session.BindToTransaction(insertCommand)
                MssqlCommun.AddParamToCommand(insertCommand, "IdProprietaire", SqlDbType.BigInt, .IdProprietaire)
                MssqlCommun.AddParamToCommand(insertCommand, "IdModele", SqlDbType.BigInt, .IdModele)
                MssqlCommun.AddParamToCommand(insertCommand, "LstTypeObjets", SqlDbType.VarChar, .LstTypeObjets)
                insertCommand.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveInstanceTaxonomy'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveInstanceTaxonomy") + ex.Message, ex)
        Finally
            If (Not (insertCommand) Is Nothing) Then
                insertCommand.Dispose()
            End If
        End Try
    End Sub

    Public Sub DeleteInstanceTaxonomy(ByVal Id As Long) Implements ITaxonomyInstanceDAL.DeleteInstanceTaxonomy
        Dim DeleteCommand As SqlCommand = Nothing
        Dim ownTransaction As Boolean
        ' ownTransaction records whether the transaction was begun here, so only that case is
        ' committed on success or rolled back on failure.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            ownTransaction = True
            Session.BeginTransaction()
        End If
        Try
            DeleteCommand = MssqlCommun.CreateMssqlTextCommand(DELETE_SQL, DataSourceConnection)
            Session.BindToTransaction(DeleteCommand)
            MssqlCommun.AddParamToCommand(DeleteCommand, "Id", SqlDbType.BigInt, Id)
            DeleteCommand.ExecuteNonQuery()
            If ownTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (ownTransaction) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceTaxonomy'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteInstanceTaxonomy") + ex.Message, ex)
        Finally
            If (Not (DeleteCommand) Is Nothing) Then
                DeleteCommand.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' NULL IdProprietaire or IdModele leave those properties at their defaults instead of failing
    ''' in GetInt64; only LstTypeObjets passes through BaseDAL.EncodeString.
    ''' </summary>
    Private Function CreateInstanceFromDataReader(ByRef objReader As SqlDataReader) As InstanceTaxonomy
        Dim instance As New InstanceTaxonomy
        With objReader
            instance.ID = .GetInt64(0)
            If Not (.IsDBNull(1)) Then instance.IdProprietaire = .GetInt64(1)
            If Not (.IsDBNull(2)) Then instance.IdModele = .GetInt64(2)
            If Not (.IsDBNull(3)) Then instance.LstTypeObjets = BaseDAL.EncodeString(.GetString(3))
        End With
        Return instance
    End Function
#End Region
End Class
