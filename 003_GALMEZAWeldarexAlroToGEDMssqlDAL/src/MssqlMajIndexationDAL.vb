Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.Data.SqlClient


''' <summary>
''' Lists and deletes MAJ_INDEXATION rows through the session's connection, inside its
''' transaction when one is open.
''' </summary>
Public Class MssqlMajIndexationDAL
    Inherits BaseDAL
    Implements IMajIndexationDAL


    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Const SQLFETCHMajIndexation As String = "SELECT ID, APPLVERSION, DESCRIPTION, QUERY FROM MAJ_INDEXATION"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <devdoc>
    '''     <para>
    '''         Supprime une majIndexation
    '''     </para> 
    ''' </devdoc>
    Public Sub DeleteMajIndexation(ByVal IdMajIndexation As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMajIndexationDAL.DeleteMajIndexation
        ' True only when this method opened the transaction, so it is the only one that may
        ' commit or roll it back.
        Dim TransactionIsLocallyCreated As Boolean
        Dim objComd As New SqlCommand

        ' If a caller's transaction is already open, it is joined rather than nested, and the
        ' caller keeps control of the commit.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then 'Si la procedure courante ne s'inscrit pas dans le cadre d'une transaction existante 
            'En créer une puis déclarer que l'on est à l'origine de la transaction
            TransactionIsLocallyCreated = True
            Me.Session.BeginTransaction()
        End If

        Try

            'Construction de la commande SQL
            objComd = MssqlCommun.CreateMssqlTextCommand("DELETE MAJ_INDEXATION WHERE ID = @ID", DataSourceConnection)
            ' SqlClient rejects a command on a connection with an open transaction unless the
            ' command is enlisted in that transaction.
            Me.Session.BindToTransaction(objComd)

            'Ajout des parameters
            MssqlCommun.AddParamToCommand(objComd, "ID", SqlDbType.BigInt, IdMajIndexation)

            'execution de la commande  
            objComd.ExecuteNonQuery()

            ' A caller's transaction is left open here and is committed by that caller.
            If TransactionIsLocallyCreated Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception


            ' Only a locally opened transaction is rolled back; a caller's transaction is left
            ' for the caller to end after the rethrow.
            If TransactionIsLocallyCreated Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMajIndexation'", ex)
            ' The error is rethrown as a DALException, keeping the original as inner
            ' exception; the message is ERRORMESSAGE with the method name, then the original
            ' text.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMajIndexation") + ex.Message, ex)
        Finally
            If Not objComd Is Nothing Then
                objComd.Dispose()
            End If
        End Try
    End Sub

    ''' <devdoc>
    '''     <para>
    '''         Retourne la liste de toutes les majIndexations
    '''     </para>
    ''' </devdoc>
    Public Function FetchMajIndexationList() As SortableBindingList(Of MajIndexation) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMajIndexationDAL.FetchMajIndexationList
        Dim objcol As New SortableBindingList(Of MajIndexation)
        Dim objcomd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        ' Rows come back by ascending ID; an empty table gives an empty list, not Nothing.
        objcomd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHMajIndexation & " ORDER BY ID", DataSourceConnection)
        Me.Session.BindToTransaction(objcomd)

        Try
            objReader = objcomd.ExecuteReader()
            While objReader.Read
                objcol.Add(CreateMajIndexationFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchMajIndexationList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchMajIndexationList") + ex.Message, ex)
        Finally
            If Not objcomd Is Nothing Then
                objcomd.Dispose()
            End If

            ' The reader must be closed so the connection can run another command.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return objcol
    End Function

    ''' <devdoc>
    '''     <para>
    '''         Renvoi une majIndexation à partir d'un objet SqlDataReader
    '''     </para>
    '''     <param name="objReader">objet SqlDataReader contenant les informations à transformer en un objet MajIndexation</param>
    ''' </devdoc>
    Private Function CreateMajIndexationFromDataReader(ByRef objReader As SqlDataReader) As MajIndexation
        Dim majIndexation As New MajIndexation

        With objReader
            ' ID must be a non-null bigint; GetInt64 throws otherwise, and the delete binds it
            ' as BigInt too.
            majIndexation.Id = .GetInt64(0)
            ' NULL text columns leave the property at its default instead of failing.
            If Not .IsDBNull(1) Then
                majIndexation.ApplVersion = BaseDAL.EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                majIndexation.Description = BaseDAL.EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                majIndexation.Query = BaseDAL.EncodeString(.GetString(3))
            End If
        End With

        'Retour
        Return majIndexation
    End Function

    ''' <devdoc>
    '''     <para>
    '''         Retourne la source de données sous forme typée SqlConnection.
    '''     </para>
    ''' </devdoc>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' Session.Connection must be a SqlConnection, or this cast throws
            ' InvalidCastException.
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

End Class
