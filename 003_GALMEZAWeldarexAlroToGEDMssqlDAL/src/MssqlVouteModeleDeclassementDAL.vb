' Reads and writes rows of the VOUTE_MODELEDECLASSEMENT table on SQL Server and maps them to
' VouteModeleDeclassement objects. Each method builds a text command on the session's connection,
' binds it to the session with BindToTransaction, runs it, then disposes it in Finally. Both
' fetches share one private mapper that reads ID from column 0 and MODELE from column 1, so every
' SELECT must keep that column order. Failures are logged and rethrown wrapped in DALException,
' except a missing row in the single fetch. Only the delete starts and ends its own transaction
' when none is open.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.BO
Public Class MssqlVouteModeleDeclassementDAL
    Inherits BaseDAL
    Implements IVouteModeleDeclassementDAL

#Region "Constantes"
    ''' <summary>
    ''' The {0} slot takes the method name, and the inner exception message is appended after the
    ''' trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order must stay ID, MODELE because the mapper reads the columns by position.
    ''' </summary>
    Private Const SQLFETCHVOUTEMODELEDECLASSEMENT As String = "SELECT ID, MODELE FROM VOUTE_MODELEDECLASSEMENT"
#End Region

#Region "Variables membres"
    ''' <summary>
    ''' Shared by all instances, so every method logs through the same logger.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "Propriétés"
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' DirectCast throws InvalidCastException if the session holds a connection of another
            ' type. Inside a Try block, that error is wrapped in DALException like any other.
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Méthodes"
    Public Sub UpdateVouteModeleDeclassement(ByVal obj As VouteModeleDeclassement) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IVouteModeleDeclassementDAL.UpdateVouteModeleDeclassement
        Dim myCommand As SqlCommand = Nothing
        Try
            With obj
                ' The row count from ExecuteNonQuery is not checked. An Id that matches no row
                ' updates nothing and raises no error.
                myCommand = MssqlCommun.CreateMssqlTextCommand("UPDATE VOUTE_MODELEDECLASSEMENT SET MODELE=@MODELE WHERE ID = @ID", Me.DataSourceConnection)
                Session.BindToTransaction(myCommand)
                MssqlCommun.AddParamToCommand(myCommand, "MODELE", SqlDbType.NVarChar, .Modele)
                MssqlCommun.AddParamToCommand(myCommand, "ID", SqlDbType.BigInt, .Id)
                myCommand.ExecuteNonQuery()
            End With
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateVouteModeleDeclassement'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateVouteModeleDeclassement") & ex.Message, ex)
        Finally
            If Not myCommand Is Nothing Then myCommand.Dispose()
        End Try
    End Sub
    Public Sub SaveVouteModeleDeclassement(ByVal obj As VouteModeleDeclassement) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IVouteModeleDeclassementDAL.SaveVouteModeleDeclassement
        Dim myCommand As SqlCommand = Nothing
        Try
            With obj
                ' No ID is supplied or read back, so obj.Id is left unchanged after the insert.
                myCommand = MssqlCommun.CreateMssqlTextCommand("INSERT INTO VOUTE_MODELEDECLASSEMENT (MODELE) VALUES (@MODELE)", Me.DataSourceConnection)
                Session.BindToTransaction(myCommand)
                MssqlCommun.AddParamToCommand(myCommand, "MODELE", SqlDbType.NVarChar, .Modele)
                myCommand.ExecuteNonQuery()
            End With
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveVouteModeleDeclassement'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveVouteModeleDeclassement") & ex.Message, ex)
        Finally
            If Not myCommand Is Nothing Then myCommand.Dispose()
        End Try
    End Sub

    Public Sub DeleteVouteModeleDeclassement(ByVal Id As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IVouteModeleDeclassementDAL.DeleteVouteModeleDeclassement
        Dim strSQLRequest As String = "DELETE FROM VOUTE_MODELEDECLASSEMENT WHERE ID = @ID"
        Dim myCommand As SqlCommand = Nothing

        ' This flag is False by default and becomes True only when this method opens the
        ' transaction. Commit and rollback are therefore left to the caller whenever a transaction
        ' was already running.
        Dim bTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bTransaction = True
            Session.BeginTransaction()
        End If
        Try
            myCommand = MssqlCommun.CreateMssqlTextCommand(strSQLRequest, Me.DataSourceConnection)
            Session.BindToTransaction(myCommand)
            MssqlCommun.AddParamToCommand(myCommand, "ID", SqlDbType.BigInt, Id)
            myCommand.ExecuteNonQuery()
            ' The commit runs only after ExecuteNonQuery succeeds. Any failure goes to the Catch
            ' block, which undoes a transaction this method opened.
            If bTransaction Then Session.CommitTransaction()
        Catch ex As System.Exception
            ' The rollback happens before logging and wrapping, so the session's transaction is
            ' closed before the exception leaves this method.
            If bTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVouteModeleDeclassement'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteVouteModeleDeclassement") & ex.Message, ex)
        Finally
            If Not myCommand Is Nothing Then myCommand.Dispose()
        End Try
    End Sub

    Public Function FetchVouteModeleDeclassement(ByVal Id As Long) As VouteModeleDeclassement Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IVouteModeleDeclassementDAL.FetchVouteModeleDeclassement
        Dim objVouteModeleDeclassement As New VouteModeleDeclassement
        Dim strSQLRequest As String = "SELECT ID, MODELE FROM VOUTE_MODELEDECLASSEMENT WHERE ID = @Id"
        Dim objReader As SqlDataReader = Nothing
        Dim myCommand As SqlCommand = Nothing
        Try
            myCommand = MssqlCommun.CreateMssqlTextCommand(strSQLRequest, Me.DataSourceConnection)
            Session.BindToTransaction(myCommand)
            MssqlCommun.AddParamToCommand(myCommand, "Id", SqlDbType.BigInt, Id)

            objReader = myCommand.ExecuteReader()
            ' Only the first row is read. An ID that matches no row goes to the Else branch
            ' instead of returning an empty object.
            If objReader.Read Then
                objVouteModeleDeclassement = Me.CreateVouteModeleDeclassementFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchVouteModeleDeclassement'", ex)
            Throw
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchVouteModeleDeclassement'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchVouteModeleDeclassement") & ex.Message, ex)
        Finally
            ' The command is disposed before the reader is closed. The IsClosed check avoids a
            ' second Close on a reader that is already closed.
            If Not myCommand Is Nothing Then myCommand.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        ' The new instance created at the top is replaced by the mapped row. That instance is
        ' never returned empty, because the no-row case throws.
        Return objVouteModeleDeclassement
    End Function

    Public Function FetchVouteModeleDeclassementList() As SortableBindingList(Of VouteModeleDeclassement) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IVouteModeleDeclassementDAL.FetchVouteModeleDeclassementList
        ' If the table is empty, the loop never runs and this empty list is returned rather than
        ' Nothing.
        Dim objList As New SortableBindingList(Of VouteModeleDeclassement)
        Dim objReader As SqlDataReader = Nothing
        Dim myCommand As SqlCommand = Nothing
        Try
            myCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHVOUTEMODELEDECLASSEMENT, Me.DataSourceConnection)
            Session.BindToTransaction(myCommand)
            objReader = myCommand.ExecuteReader()

            While objReader.Read
                objList.Add(CreateVouteModeleDeclassementFromDataReader(objReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchVouteModeleDeclassementList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchVouteModeleDeclassementList") & ex.Message, ex)
        Finally
            If Not myCommand Is Nothing Then myCommand.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Expects the reader to be on a valid row with ID as a non-null bigint at column 0. GetInt64
    ''' throws on NULL or another type, and the calling method then wraps that error.
    ''' </summary>
    Private Function CreateVouteModeleDeclassementFromDataReader(ByRef objReader As SqlDataReader) As VouteModeleDeclassement
        Dim obj As New VouteModeleDeclassement
        With objReader
            obj.Id = .GetInt64(0)
            ' A NULL MODELE leaves Modele at its default value. A non-null text value passes
            ' through BaseDAL.EncodeString before it is assigned.
            If (Not .IsDBNull(1)) Then obj.Modele = BaseDAL.EncodeString(.GetString(1))
        End With
        Return obj
    End Function
#End Region

End Class
