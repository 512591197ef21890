' Stores the users attached to a trust model in CSP_TRUSTMODELUSER and reads them back by sort
' order, filling in each user's name and full name through UserData. MssqlTrustModelDAL builds
' this class with its own session, so both share one connection and transaction. SaveAll is the
' replace path: it deletes all rows of a model and inserts the given list one Save at a time.
' DeleteAll, Save and SaveAll each begin and finish a transaction only when the session has none,
' so the calls SaveAll makes join the transaction it opened.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text
Namespace Form
    Public Class MssqlTrustModelUserDAL
        Inherits BaseDAL
        Implements ITrustModelUserDAL
        '************************************************************************************************************************************
        '*** Purpose:  Implements the ITrustModelUserDAL interface for the Mssql Data Source.
        '************************************************************************************************************************************
#Region " Private constants "

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        ''' <summary>
        ''' Removes every user link of a model in one statement, which SaveAll relies on before
        ''' reinserting.
        ''' </summary>
        Private Const SQL_DELETE As String = "DELETE FROM CSP_TRUSTMODELUSER WHERE CSP_IDMODEL = @idModel"
        ''' <summary>
        ''' NUMBERSORT stores the position that GetAll later sorts on.
        ''' </summary>
        Private Const SQL_INSERT As String = "INSERT INTO CSP_TRUSTMODELUSER (CSP_IDUSER, CSP_IDMODEL, NUMBERSORT) VALUES (@idUser, @idModel, @numberSort)"
        ''' <summary>
        ''' The inner join keeps only links whose model still exists in CSP_TRUSTMODEL; GetAll
        ''' appends the WHERE and ORDER BY clauses to this text.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT CSP_TRUSTMODELUSER.CSP_IDMODEL AS IDMODEL, CSP_IDUSER AS IDUSER, NUMBERSORT AS NUMBERSORT from CSP_TRUSTMODELUSER INNER JOIN CSP_TRUSTMODEL ON CSP_TRUSTMODELUSER.CSP_IDMODEL = CSP_TRUSTMODEL.IDMODEL"
#End Region

#Region " Private variables/properties "


        Private Shared m_logger As Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Leaves Session unset; every method below reads Session, so it must be assigned before
        ''' any call.
        ''' </summary>
        Public Sub New()
        End Sub
        'ajout d'un constructeur de la session en paramètre : 09/09/2008
        Public Sub New(ByRef objSession As DALSession)
            ' Sharing the caller's session is what lets SaveAll and its nested calls run inside
            ' the trust model's transaction.
            Session = objSession
        End Sub
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                Return DirectCast(Session.Connection, SqlConnection)
            End Get
        End Property

#End Region


#Region " ITrustModelUserDAL Functions "

#Region "Delete"


        ''' <summary>
        ''' Returns True even when the model had no user rows; errors surface as DALException, not
        ''' False.
        ''' </summary>
        Public Function DeleteAll(ByVal idModel As Long) As Boolean Implements ITrustModelUserDAL.DeleteAll
            Dim objCommand As SqlCommand = Nothing
            Dim autoCommitTransaction As Boolean

            ' Same rule as the trust model DAL: an own transaction only in the NoTransaction
            ' state, otherwise the session's current one.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try
                'Prépare la commande de suppression
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                Session.BindToTransaction(objCommand)

                MssqlCommun.AddParamToCommand(objCommand, "idModel", SqlDbType.BigInt, idModel)

                'Effectue la suppression
                objCommand.ExecuteNonQuery()

                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
            End Try
        End Function
#End Region

#Region "Insert"
        ''' <summary>
        ''' Only ever inserts and never updates, so saving the same link twice adds a second row
        ''' unless a database constraint rejects it. TrustModelUser.IdModel must already be set;
        ''' SaveAll assigns it from the parent before calling.
        ''' </summary>
        Public Function Save(ByVal TrustModelUser As TrustModelUser) As TrustModelUser Implements ITrustModelUserDAL.Save
            Dim objCommand As SqlCommand = Nothing
            Dim autoCommitTransaction As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With TrustModelUser
                    objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objCommand)
                    'Association d'un paramètre à l'alias @"Nom du parametre"


                    MssqlCommun.AddParamToCommand(objCommand, "idUser", SqlDbType.BigInt, TrustModelUser.IdUser)
                    MssqlCommun.AddParamToCommand(objCommand, "idModel", SqlDbType.BigInt, TrustModelUser.IdModel)
                    MssqlCommun.AddParamToCommand(objCommand, "numberSort", SqlDbType.BigInt, TrustModelUser.NumberSort)


                    objCommand.ExecuteNonQuery()

                End With
                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
            End Try
            Return TrustModelUser
        End Function
#End Region


#Region "Get"
        ''' <summary>
        ''' Reads the three ids from the current row, then looks the user up through
        ''' UserData.GetUser on the same session; when no user comes back, UserName and CompleteName
        ''' stay unset. This lookup runs once per row while the GetAll reader is still open.
        ''' </summary>
        Private Function CreateTrustModelUserFromDataReader(ByRef objReader As SqlDataReader) As TrustModelUser
            Dim modelUser As TrustModelUser
            modelUser = New TrustModelUser
            With objReader

                ' The aliases in SQL_SELECT are upper case; GetOrdinal falls back to a
                ' case-insensitive match, so "idModel" finds IDMODEL.
                modelUser.IdModel = .GetInt64(.GetOrdinal("idModel"))
                modelUser.IdUser = .GetInt64(.GetOrdinal("idUser"))
                modelUser.NumberSort = .GetInt64(.GetOrdinal("numberSort"))
                Dim user As UserData = UserData.GetUser(Session, String.Empty, modelUser.IdUser, 0, False)
                If (user IsNot Nothing) Then
                    modelUser.UserName = user.UserName
                    modelUser.CompleteName = user.Nom
                End If


            End With


            Return modelUser
        End Function

#End Region


#Region "GetAll"

        Public Function GetAll(idModel As Long) As SortableBindingList(Of TrustModelUser) Implements ITrustModelUserDAL.GetAll
            Dim list As New SortableBindingList(Of TrustModelUser)
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Dim strSql As New StringBuilder()
            Try
                ' The command is created from SQL_SELECT alone; its CommandText is completed below
                ' before ExecuteReader runs.
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(objCommand)


                strSql.Append(" where idModel = @idModel ")
                MssqlCommun.AddParamToCommand(objCommand, "idModel", SqlDbType.BigInt, idModel)

                If strSql.Length > 0 Then
                    objCommand.CommandText &= strSql.ToString()
                End If
                objCommand.CommandText &= " ORDER BY NumberSort "

                objReader = objCommand.ExecuteReader()

                If objReader.HasRows Then
                    While objReader.Read()
                        list.Add(CreateTrustModelUserFromDataReader(objReader))
                    End While
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return list

        End Function

#End Region

        ''' <summary>
        ''' Replaces the model's user rows: DeleteAll first, then each item is stamped with idModel
        ''' and inserted, so GetAll later orders them by each item's NumberSort, not by their
        ''' position in the list. A Nothing or empty list leaves the model with no users. On failure
        ''' it rolls back only a transaction it began itself and rethrows the original exception, so
        ''' the False assigned to result is never returned.
        ''' </summary>
        Public Function SaveAll(list As SortableBindingList(Of TrustModelUser), idModel As Long) As Boolean Implements ITrustModelUserDAL.SaveAll
            Dim result = True
            Dim autoCommitTransaction As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try
                ' With no transaction running, one own transaction covers the delete and the
                ' inserts; otherwise DeleteAll and each Save use the session's current one.
                DeleteAll(idModel)
                If list IsNot Nothing AndAlso list.Count > 0 Then
                    For Each item As TrustModelUser In list
                        ' Overwrites any IdModel the item carried; after an insert in
                        ' MssqlTrustModelDAL.Save this is the newly generated id.
                        item.IdModel = idModel
                        Save(item)
                    Next
                End If
                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                result = False
                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If
                ' Errors from DeleteAll and Save reach here already logged and wrapped in
                ' DALException, so they are rethrown unchanged.
                Throw
            End Try

            Return result

        End Function


#End Region
    End Class

End Namespace
