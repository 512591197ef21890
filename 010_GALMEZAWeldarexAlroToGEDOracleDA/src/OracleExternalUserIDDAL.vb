' Reads and writes rows of the GED_EXTERNALUSERID table, each pairing a user name with an external
' user ID, through the Oracle connection held by the inherited session. Each method builds one
' parameterized text command and binds it to the session's transaction before running it. The
' write methods start and finish their own transaction only when the session has none open.
' Otherwise the caller's transaction is left for the caller to commit. Failures are logged and
' surfaced as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

Public Class OracleExternalUserIDDAL
	Inherits BaseDAL
	Implements IExternalUserIDDAL

	''' <summary>
	''' The method name fills {0}, and the caught exception's message is appended after the trailing
	''' colon.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
	Private Const SQLFETCHEXTERNALUSERID = "SELECT ID, USERNAME, EXTERNALUSERID FROM GED_EXTERNALUSERID"
	''' <summary>
	''' Shared by every instance, so all methods log through one logger.
	''' </summary>
	Private Shared m_logger As Logger = LoggingManager.GetLogger()

	''' <summary>
	''' CType throws InvalidCastException if the session's connection is not an OracleConnection;
	''' inside the methods below that error is caught and wrapped like any other.
	''' </summary>
	Private ReadOnly Property DataSourceConnection() As OracleConnection
		Get
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property


	''' <summary>
	''' Looks up a row by its external user ID and maps only the first row read. When nothing
	''' matches, the freshly constructed ExternalUserID is returned rather than Nothing, so callers
	''' get an object with default values.
	''' </summary>
	Public Function GetExternalUserID(ByVal externalUserID As String) As ExternalUserID Implements IExternalUserIDDAL.GetExternalUserID

		Dim item As New ExternalUserID
		Dim strSQL As String
		Dim objReader As OracleDataReader = Nothing
		Dim objAddCommand As OracleCommand = Nothing

		strSQL = "SELECT ID, USERNAME, EXTERNALUSERID FROM GED_EXTERNALUSERID WHERE externaluserid = :externaluserid"

		Try
			'----------------------------------------------------------------------------
			' FETCH OBJECT
			'----------------------------------------------------------------------------
			objAddCommand = CreateOracleTextCommand(strSQL, Me.DataSourceConnection)
			' Done before execution so the query runs inside whatever transaction the session
			' currently holds.
			Me.Session.BindToTransaction(objAddCommand)

			AddParamToCommand(objAddCommand, "externaluserid", OracleDbType.Varchar2, externalUserID)

			objReader = objAddCommand.ExecuteReader()

			'-- Load base object from DB
			If objReader.Read() Then
				item = CreateExternalUserIDFromDataReader(objReader)
			End If

			'*****************************************************************************
		Catch obEx As DALException
			' A DALException is logged and rethrown unchanged with Throw, keeping its stack; the
			' next handler wraps all other exceptions.
			m_logger.Error("Erreur à l'exécution de la fonction 'GetExternalUserID'", obEx)
			Throw

			'-- Catch non db exceptions
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetExternalUserID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetExternalUserID") & ex.Message, ex)

		Finally
			If Not objReader Is Nothing Then
				' The reader is closed and disposed only while still open; the command is disposed
				' either way.
				If Not objReader.IsClosed Then
					objReader.Close()
					objReader.Dispose()
				End If
			End If
			If Not objAddCommand Is Nothing Then
				objAddCommand.Dispose()
			End If
		End Try
		Return item
	End Function


	''' <summary>
	''' Inserts the object and writes the database-returned ID back into the same instance, which is
	''' then returned. The object's Id is ignored on input.
	''' </summary>
	Public Function SaveExternalUserID(ByVal newObject As ExternalUserID) As ExternalUserID Implements IExternalUserIDDAL.SaveExternalUserID
		Dim strSQL As String
		Dim blnLocalTransaction As Boolean
		Dim objAddCommand As OracleCommand = Nothing

		' Ownership rule: if no transaction exists, this method opens one and is the only one that
		' commits or rolls it back. Inside a caller's transaction nothing here commits.
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			blnLocalTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try

			'-----------------------------------------------------------------------------------
			' Prepare SQL for inserting data
			'-----------------------------------------------------------------------------------
			With newObject

				' An anonymous PL/SQL block is used so the INSERT's RETURNING clause can hand the
				' ID column back through the :IDRETURN bind. The ID column is left out of the
				' column list and is filled in by the database.
				strSQL = " DECLARE " & _
						 "   IDRETURN NUMBER(16);" &
						 " BEGIN" &
						 "   INSERT INTO GED_EXTERNALUSERID (USERNAME, EXTERNALUSERID) VALUES (:username, :externaluserid)  " & _
																"    returning Id into :IDRETURN;" & _
						 " END;"

				'*****************************************************************************
				' Insert object
				'*****************************************************************************
				objAddCommand = CreateOracleTextCommand(strSQL, Me.DataSourceConnection)
				Me.Session.BindToTransaction(objAddCommand)

				'-- Add Parameter
				AddParamToCommand(objAddCommand, "username", OracleDbType.Varchar2, .UserName)
				' The object's vl value is what fills the EXTERNALUSERID column.
				AddParamToCommand(objAddCommand, "externaluserid", OracleDbType.Varchar2, .vl)

				'-- Add output parameter (for returning new ID value)
				Dim objIDOutputParam As New OracleParameter("IDRETURN", OracleDbType.Int64)
				' Must stay an output parameter named to match :IDRETURN. After ExecuteNonQuery
				' its Value is converted with ToString and Long.Parse, so a null result would make
				' the parse throw and trigger a rollback.
				objIDOutputParam.Direction = ParameterDirection.Output
				objAddCommand.Parameters.Add(objIDOutputParam)

				'-- Execute SQL
				objAddCommand.ExecuteNonQuery()

				'-- Retrieved newly created id
				.Id = Long.Parse(objIDOutputParam.Value.ToString())

			End With

			' Commit happens only after the ID has been read back, so a parse failure still rolls
			' back a locally owned insert.
			If blnLocalTransaction Then
				Me.Session.CommitTransaction()
			End If

			'-- Catch db exceptions
		Catch ex As Exception

			If blnLocalTransaction Then
				' Roll back only what this method began; a caller's transaction is left for the
				' caller to undo.
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'SaveExternalUserID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "SaveExternalUserID") & ex.Message, ex)

			' Clean up
		Finally
			If Not objAddCommand Is Nothing Then
				objAddCommand.Dispose()
			End If
		End Try

		Return newObject
	End Function

	''' <summary>
	''' Overwrites USERNAME and EXTERNALUSERID of the row whose ID equals obj.Id. If no row has that
	''' ID, zero rows are affected and no error is raised.
	''' </summary>
	Public Sub UpdateExternalUserID(ByVal obj As ExternalUserID) Implements IExternalUserIDDAL.UpdateExternalUserID

		Dim objAddCommand As OracleCommand = Nothing
		Dim blnLocalTransaction As Boolean
		Dim strSQL As String


		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			blnLocalTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try

			'---------------------------------------------------------------------------------------------------
			' Prepare SQL Statement
			'---------------------------------------------------------------------------------------------------
			With obj

				strSQL = "UPDATE GED_EXTERNALUSERID SET USERNAME=:username, EXTERNALUSERID=:externaluserid " _
						& "WHERE id=:id"

				'-----------------------------------------------------------------------------------
				' Update object
				'-----------------------------------------------------------------------------------
				objAddCommand = CreateOracleTextCommand(strSQL, DataSourceConnection)
				Me.Session.BindToTransaction(objAddCommand)

				'-- Set parameters

				AddParamToCommand(objAddCommand, "username", OracleDbType.Varchar2, .UserName)
				AddParamToCommand(objAddCommand, "externaluserid", OracleDbType.Varchar2, .vl)
				' Parameters are added in the same order as their placeholders in the SQL. ODP.NET
				' binds by position unless a command binds by name.
				AddParamToCommand(objAddCommand, "id", OracleDbType.Int64, .Id)

				'*****************************************************************************
				'-- Execute SQL
				objAddCommand.ExecuteNonQuery()
				'*****************************************************************************
			End With

			If blnLocalTransaction Then
				Me.Session.CommitTransaction()
			End If

			'-- Catch non db exceptions
		Catch ex As Exception

			If blnLocalTransaction Then
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'UpdateExternalUserID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "UpdateExternalUserID") & ex.Message, ex)

		Finally
			If Not objAddCommand Is Nothing Then
				objAddCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Deletes by primary key and uses the same local-transaction rule as the save and update
	''' methods. A missing ID deletes nothing and raises no error.
	''' </summary>
	Public Sub DeleteExternalUserID(ByVal ID As Long) Implements IExternalUserIDDAL.DeleteExternalUserID
		Dim strSQL As String = "DELETE FROM GED_EXTERNALUSERID WHERE ID = :id"
		Dim objAddCommand As OracleCommand = Nothing
		Dim blnLocalTransaction As Boolean

		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			blnLocalTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			'*****************************************************************************
			' Delete object id
			'*****************************************************************************
			objAddCommand = CreateOracleTextCommand(strSQL, Me.DataSourceConnection)
			Me.Session.BindToTransaction(objAddCommand)

			AddParamToCommand(objAddCommand, "id", OracleDbType.Int64, ID)
			objAddCommand.ExecuteNonQuery()

			If blnLocalTransaction Then
				Me.Session.CommitTransaction()
			End If
		Catch ex As Exception

			If blnLocalTransaction Then
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'DeleteExternalUserID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteExternalUserID") & ex.Message, ex)

		Finally
			If Not objAddCommand Is Nothing Then
				objAddCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Column ordinals 0, 1 and 2 follow the SELECT list ID, USERNAME, EXTERNALUSERID, so
	''' reordering that list means changing these indexes. Both text columns pass through
	''' BaseDAL.EncodeString before they are stored on the object.
	''' </summary>
	Private Function CreateExternalUserIDFromDataReader(ByRef objReader As OracleDataReader) As ExternalUserID

		Dim ExternalUserID As New ExternalUserID()
		With objReader
			ExternalUserID.Id = objReader.GetInt64(0)
			ExternalUserID.UserName = BaseDAL.EncodeString(objReader.GetString(1))
			ExternalUserID.vl = BaseDAL.EncodeString(objReader.GetString(2))
		End With
		Return ExternalUserID
	End Function

End Class
