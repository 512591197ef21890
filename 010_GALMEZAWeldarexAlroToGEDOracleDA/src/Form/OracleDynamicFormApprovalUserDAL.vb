' Stores and reads the approval users of a form in an Oracle table, where each row pairs a form id
' with a user id. Save inserts one pair. GetAll loads every pair of one form and adds the user's
' name to each. DeleteAll removes all pairs of a form. All commands run on the connection held by
' the inherited Session and are bound to its current transaction. Save and DeleteAll open, commit
' or roll back their own transaction only when the session has none, so a caller can group a
' DeleteAll and several Save calls in one transaction.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Namespace Form
''' <summary>
''' Classe de la couche DAL pour la gestion des ApprovalUsers d'un formulaire.
''' </summary>
Public Class OracleDynamicFormApprovalUserDAL
    Inherits BaseDAL
    Implements IDynamicFormApprovalUserDAL
    '#Region "Attributes"
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    ''' <summary>
    ''' Format string for the DALException message: {0} receives the method name, and the caught
    ''' exception's message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Const SQL_DELETE As String = "DELETE FROM CSP_FORMAPPROVALUSER WHERE IDFORM = :idForm"
    Const SQL_INSERT As String = "INSERT INTO CSP_FORMAPPROVALUSER (IDFORM, IDUSER) VALUES (:idForm, :idUser)"
    Private Const SQL_SELECT As String = "SELECT IDFORM, IDUSER FROM CSP_FORMAPPROVALUSER"
    '#Region "Constructors"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Gives this DAL an existing session, so its commands use that session's connection and
    ''' transaction.
    ''' </summary>
    Public Sub New(ByRef objSession As DALSession)
        Session = objSession
    End Sub

    '#Region "Properties"
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The cast assumes the session's connection is an OracleConnection; any other
            ' connection type throws InvalidCastException here.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    '#Region "Methods"

    ''' <summary>
    '''   Saves the DynamicFormApprovalUser object to the data source,
    '''   using a new transaction if none is in progress.
    ''' </summary>
    Public Function Save(ByVal TrustModelUser As DynamicFormApprovalUser) As DynamicFormApprovalUser Implements IDynamicFormApprovalUserDAL.Save

        ' determine in whether the function is participating in a transaction or creating
        ' on just for its own purposes
        Dim bolIsLocalTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing

        ' This call owns a transaction only when none is running; otherwise it joins the caller's
        ' transaction and leaves commit or rollback to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bolIsLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try

            With TrustModelUser

                objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                ' Binding must come after the command is created and before it runs, so that the
                ' insert executes inside the session's transaction.
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "idForm", OracleDbType.Int64, .IdForm)
                OracleCommon.AddParamToCommand(objCommand, "idUser", OracleDbType.Int64, .IdUser)
                ' Each call writes exactly one row, and the object is returned as it was passed,
                ' since the insert produces no generated value.
                objCommand.ExecuteNonQuery()


            End With


            If bolIsLocalTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rollback is limited to a transaction this call opened; a caller's transaction is
            ' left for the caller to undo after it catches the DALException.
            If bolIsLocalTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return TrustModelUser

    End Function


    ''' <summary>
    '''   Creates a new DynamicFormApprovalUser object from current data in the provided OracleDataReader.
    ''' </summary>
    Private Function CreateDynamicFormApprovalUserFromDataReader(ByRef objReader As OracleDataReader) As DynamicFormApprovalUser

        ' Columns are fetched by name, so this works with any select that lists idForm and idUser,
        ' whatever their order.
        Dim objDynamicFormApprovalUser As New DynamicFormApprovalUser

        With objReader
            objDynamicFormApprovalUser.IdForm = .GetInt64(.GetOrdinal("idForm"))
            objDynamicFormApprovalUser.IdUser = .GetInt64(.GetOrdinal("idUser"))

            ' One user lookup runs for each row, on the same session, while the outer reader is
            ' still open; when it returns Nothing, UserName and CompleteName keep their default
            ' values.
            Dim visaUser As UserData = UserData.GetUser(Session, String.Empty, objDynamicFormApprovalUser.IdUser, 0L, False)
            If Not visaUser Is Nothing Then
                objDynamicFormApprovalUser.UserName = visaUser.UserName
                objDynamicFormApprovalUser.CompleteName = visaUser.Nom
            End If
        End With

        Return objDynamicFormApprovalUser

    End Function

    Public Function GetAll(ByVal idForm As Long) As SortableBindingList(Of DynamicFormApprovalUser) Implements IDynamicFormApprovalUserDAL.GetAll
        Dim objDFApprovalUsers As New SortableBindingList(Of DynamicFormApprovalUser)
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim objWhereSql As New Text.StringBuilder

        Try

            objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            ' The clause is always appended, so the query returns only the rows of the given form.
            objWhereSql.Append(" where idForm = :idForm")
            OracleCommon.AddParamToCommand(objCommand, "idForm", OracleDbType.Int64, idForm)

            ' if there is some sort of where clause, add it to the command text
            If objWhereSql.Length > 0 Then objCommand.CommandText &= objWhereSql.ToString()
            objReader = objCommand.ExecuteReader()


            ' A form with no rows yields an empty list, not Nothing.
            If objReader.HasRows Then
                Do While objReader.Read
                    objDFApprovalUsers.Add(CreateDynamicFormApprovalUserFromDataReader(objReader))
                Loop
            End If


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            ' dispose the command and close the reader
            If Not objCommand Is Nothing Then objCommand.Dispose()
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return objDFApprovalUsers

    End Function

    ''' <summary>
    ''' Although the method is Private, it can still be called through an
    ''' IDynamicFormApprovalUserDAL reference, because it implements that interface member. A form
    ''' with no rows deletes nothing and commits normally.
    ''' </summary>
    Private Sub DeleteAll(ByVal idForm As Long) Implements IDynamicFormApprovalUserDAL.DeleteAll
        Dim objCommand As OracleCommand = Nothing

        ' determine in whether the function is participating in a transaction or creating
        ' on just for its own purposes
        Dim bolIsLocalTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bolIsLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "idForm", OracleDbType.Int64, idForm)

            objCommand.ExecuteNonQuery()

            If bolIsLocalTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If bolIsLocalTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)

            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)

        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
    End Sub

    Private Sub SaveAll(list As SortableBindingList(Of DynamicFormApprovalUser), objectID As Long) Implements IDynamicFormApprovalUserDAL.SaveAll
    End Sub
End Class
End Namespace
