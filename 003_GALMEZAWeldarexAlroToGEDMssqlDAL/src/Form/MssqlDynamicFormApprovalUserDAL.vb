' Reads and writes the links between a form and its approval users in the CSP_FORMAPPROVALUSER
' table, over the SQL Server connection of a shared DAL session. Reads filter rows by form id and
' fill in each user's login and full name with a user lookup through the same session. Inserting
' one link and deleting all links of a form both join the session's open transaction if there is
' one. Otherwise they open their own transaction and commit or roll it back themselves. Each
' failure is logged and rethrown as a DALException whose message names the command.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Namespace Form
	Public Class MssqlDynamicFormApprovalUserDAL
		Inherits BaseDAL
		Implements IDynamicFormApprovalUserDAL

#Region " Constantes "

		''' <summary>
		''' {0} receives the command name ("GetAll", "DeleteAll" or "Save"), and the inner
		''' exception's message is appended after the colon.
		''' </summary>
		Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

		Private Const SQL_DELETE As String = "DELETE FROM CSP_FORMAPPROVALUSER WHERE IDFORM = @idForm"
		Private Const SQL_INSERT As String = "INSERT INTO CSP_FORMAPPROVALUSER (IDFORM, IDUSER) VALUES (@idForm, @idUser)"
		''' <summary>
		''' Has no WHERE clause because GetAll appends its filter at run time, so this text must end
		''' without one.
		''' </summary>
		Private Const SQL_SELECT As String = "SELECT IDFORM, IDUSER FROM CSP_FORMAPPROVALUSER"

#End Region

#Region " Attributs "

		''' <summary>
		''' One logger is shared by every instance of the class.
		''' </summary>
		Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

#End Region

#Region " Contructeurs "

		''' <summary>
		''' Constructeur par defaut
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()
		End Sub

		''************************************************************************
		''' <summary>
		''' Constructeur avec paramètres - Associe la session fournie
		''' à l'instance
		''' </summary>
		''' <param name="objSession">La session DAL à utiliser</param>
		''' <remarks></remarks>
		''************************************************************************
		Public Sub New(ByRef objSession As DALSession)
			' Every command built by this class uses the connection and transaction held by this
			' session.
			Session = objSession
		End Sub

#End Region

#Region " Propriétés "

		''************************************************************************
		''' <summary>
		''' La connexion du datasource
		''' </summary>
		''' <value>SqlConnection</value>
		''' <remarks></remarks>
		''************************************************************************
		Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
			Get
				' The session's connection must be a SqlConnection, or the CType cast throws an
				' InvalidCastException on first use.
				Return CType(Session.Connection, SqlClient.SqlConnection)
			End Get
		End Property

#End Region

#Region " Méthodes privées "

		''' <summary>
		''' Créer une instance de la classe DynamicFormApprovalUser à partir 
		''' du DataReader fourni
		''' </summary>
		''' <param name="objReader">objet SqlDataReader positionné sur 
		''' l'enregistrement devant être désérialisés</param>
		''' <returns>une instance de la classe DynamicFormApprovalUser</returns>
		''' <remarks></remarks>
		Private Function CreateDynamicFormApprovalUserFromDataReader(ByRef objReader As SqlDataReader) As DynamicFormApprovalUser

			Dim appUser As New DynamicFormApprovalUser

			With objReader
				' Columns are read by name, and GetInt64 requires a non-null bigint value.
				appUser.IdForm = .GetInt64(.GetOrdinal("idForm"))

				appUser.IdUser = .GetInt64(.GetOrdinal("idUser"))

				' Runs one extra user lookup for each row while the reader is still open. If
				' nothing is found, UserName and CompleteName keep their default values.
				Dim user As UserData = UserData.GetUser(Session, String.Empty, appUser.IdUser, 0, False)
				If user IsNot Nothing Then
					appUser.UserName = user.UserName
					appUser.CompleteName = user.Nom
				End If

			End With

			Return appUser

		End Function

		''' <summary>
		''' Returns the approval users of one form, or an empty list when the form has no rows.
		''' </summary>
		Public Function GetAll(ByVal idForm As Long) As SortableBindingList(Of DynamicFormApprovalUser) Implements IDynamicFormApprovalUserDAL.GetAll

			Dim listOfUsers As New SortableBindingList(Of DynamicFormApprovalUser)
			Dim objReader As SqlDataReader = Nothing
			Dim cmd As SqlCommand = Nothing
			Dim sbWhereClause As New StringBuilder

			Try

				cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
				' Binding happens before execution, so the select runs in the session's
				' transaction when one is open.
				Session.BindToTransaction(cmd)

				'Ajout de la clause where
				sbWhereClause.Append(" where idForm = @idForm")
				' With idForm = 42, the final text is the select followed by " where idForm =
				' @idForm", with @idForm bound as bigint 42.
				MssqlCommun.AddParamToCommand(cmd, "idForm", SqlDbType.BigInt, idForm)

				If (sbWhereClause.Length > 0) Then
					cmd.CommandText &= sbWhereClause.ToString()
				End If

				objReader = cmd.ExecuteReader

				If objReader.HasRows Then
					While objReader.Read
						listOfUsers.Add(CreateDynamicFormApprovalUserFromDataReader(objReader))
					End While
				End If

				Return listOfUsers

			Catch ex As Exception
				m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)

			Finally
				If cmd IsNot Nothing Then cmd.Dispose()
				' Closing the reader in Finally means it is released even when mapping a row
				' throws.
				If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
			End Try

		End Function

#End Region

#Region " Implémentations des méthodes de IDynamicFormApprovalUserDAL "

		''' <summary>Efface tous les utilisateurs à la fois</summary>
		''' <param name="idForm">Le formulaire pour lequel on efface</param>
		''' <remarks></remarks>
		Private Sub DeleteAll(ByVal idForm As Long) Implements IDynamicFormApprovalUserDAL.DeleteAll

			' Set to True only when this method opened the transaction itself, which makes it the
			' owner that must commit or roll back.
			Dim isInTransaction As Boolean
			Dim cmd As SqlCommand = Nothing

			If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
				isInTransaction = True

				Session.BeginTransaction()
			End If

			Try

				cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
				Session.BindToTransaction(cmd)

				MssqlCommun.AddParamToCommand(cmd, "idForm", SqlDbType.BigInt, idForm)

				' Removes every link of the form. A form with no rows affects zero rows and is not
				' treated as an error.
				cmd.ExecuteNonQuery()

				If isInTransaction Then
					Session.CommitTransaction()
				End If

			Catch ex As Exception

				' Rolls back only a transaction this method opened. A caller's transaction is left
				' for the caller to handle, and the exception is still rethrown.
				If isInTransaction Then
					Session.RollbackTransaction()
				End If

				m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)

			Finally
				If cmd IsNot Nothing Then cmd.Dispose()
			End Try
		End Sub

		''' <summary>Sauvegarde la liste d'utilisateurs pour un formulaire donnée</summary>
		''' <param name="list">la liste d'utilisateur</param>
		''' <param name="objectID">le formulaire concerné</param>
		''' <remarks></remarks>
		Private Sub SaveAll(ByVal list As SortableBindingList(Of DynamicFormApprovalUser), ByVal objectID As Long) Implements IDynamicFormApprovalUserDAL.SaveAll
			Throw New NotImplementedException
		End Sub

		''' <summary>Ajoute un utilisateur pour l'approbation</summary>
		''' <param name="ApprovalFormUser">L'utilisateur à ajouter</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function Save(ByVal ApprovalFormUser As DynamicFormApprovalUser) As DynamicFormApprovalUser Implements IDynamicFormApprovalUserDAL.Save

			' Has the same meaning as isInTransaction in DeleteAll: True only when Save opened the
			' transaction.
			Dim bInTransaction As Boolean

			Dim objCmd As SqlCommand = Nothing

			If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
				bInTransaction = True

				Session.BeginTransaction()
			End If

			Try
				' The result is the same instance that was passed in, and nothing is read back
				' from the database.
				Save = ApprovalFormUser

				objCmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
				Session.BindToTransaction(objCmd)

				MssqlCommun.AddParamToCommand(objCmd, "idForm", SqlDbType.BigInt, ApprovalFormUser.IdForm)
				MssqlCommun.AddParamToCommand(objCmd, "idUser", SqlDbType.BigInt, ApprovalFormUser.IdUser)

				objCmd.ExecuteNonQuery()

				If bInTransaction Then
					Session.CommitTransaction()
				End If

			Catch ex As Exception
				' Rolls back only the transaction Save opened, then logs and rethrows the error
				' wrapped in a DALException.
				If bInTransaction Then
					Session.RollbackTransaction()
				End If
				m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
				Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
			Finally
				If objCmd IsNot Nothing Then objCmd.Dispose()
			End Try

		End Function

#End Region

	End Class
End Namespace
