' Stores and retrieves diffusion destinations and the diffusion objects attached to them in
' Oracle, through the connection and transaction held by the inherited Session. Every write method
' uses the same pattern: it starts a transaction only when the session has none, enlists its
' command, runs one statement, and then commits or rolls back only the transaction it started.
' Inserts run a PL/SQL block whose RETURNING clause hands back the generated key, and that key is
' written into the passed object. Reads build objects row by row through two mapper functions that
' read columns by position, so each SELECT column order and its mapper must change together.
' Failures are logged and rethrown as DALException, except a missing destination, which surfaces
' as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon


Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

''' <summary>
''' Oracle implementation of IDiffusionDAL; the interface methods are Private, so callers reach them
''' only through an IDiffusionDAL reference.
''' </summary>
Public Class OracleDiffusionDAL
	Inherits BaseDAL
	Implements IDiffusionDAL

	''' <summary>
	''' Composite format string: {0} takes the failing method name and the caller appends the inner
	''' exception message, so the DALException text names both the operation and the Oracle error.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
	''' <summary>
	''' Column order here fixes the reader indexes 0 to 17 used by
	''' CreateDiffusionDestinationObjectFromDataReader; inserting or reordering a column shifts
	''' every later index. Callers append their own WHERE clause.
	''' </summary>
	Private Const SQLFETCHDIFFUSIONDESTINATION As String = "SELECT ID, TYPE, DESCRIPTION, VALUEDIFF, USERLOGIN, USERPASSWORD, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DIFFUSEXMLFILE, SENDTO, CC, CCC, SUBJECT, MESSAGEBODY, PORTAL_PATH, USEFILETITLE FROM DIFF_DESTINATION"
	''' <summary>
	''' Lists the same eight columns, in the same order, that the object queries below write out
	''' with their own WHERE clauses, and matches the indexes 0 to 7 read by
	''' CreateDiffusionObjectObjectFromDataReader.
	''' </summary>
	Private Const SQLFETCHDIFFUSIONOBJECT As String = "SELECT IDDIFFOBJ, IDOBJECT, IDDIFFDEST, LASTDIFFUSION, TITRE, MODIFIELE, TYPE, DIFFUSIONFORMATPIC FROM DIFF_OBJECT INNER JOIN OBJET ON DIFF_OBJECT.IDOBJECT = OBJET.ID"

	''' <summary>
	''' Shared by all instances, so every method logs through the one logger obtained when the class
	''' is first used.
	''' </summary>
	Private Shared m_logger As Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

	''' <summary>
	''' Exposes the session connection as an OracleConnection; if the session holds a different kind
	''' of connection, the CType raises an InvalidCastException on first use.
	''' </summary>
	Private ReadOnly Property ConnexionOracle() As OracleConnection
		Get
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property

	''' <summary>
	''' Deletes one destination row by key; the affected row count is not checked, so an unknown id
	''' completes without error.
	''' </summary>
	Private Sub DeleteDiffusionDestination(ByVal id As Long) Implements IDiffusionDAL.DeleteDiffusionDestination
		Dim strSQLDelete As String = "DELETE FROM Diff_Destination WHERE id = :id"
		Dim myCommand As OracleCommand = Nothing
		Dim IsLocalManagedTransaction As Boolean

		' Transaction ownership: when the caller already has a transaction open, this method joins
		' it and leaves commit or rollback to the caller; otherwise it opens its own and remembers
		' that in IsLocalManagedTransaction.
		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			myCommand = OracleCommon.CreateOracleTextCommand(strSQLDelete, Me.ConnexionOracle)
			' Enlists the command in the session transaction, whether that transaction was opened
			' by the caller or just above.
			Me.Session.BindToTransaction(myCommand)

			OracleCommon.AddParamToCommand(myCommand, "id", OracleDbType.Int64, id)

			myCommand.ExecuteNonQuery()
			' Commits only a transaction this method opened, so a caller batching several DAL
			' calls keeps control of the outcome.
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			' Rolls back only its own transaction; an outer transaction is left for the caller,
			' who receives the DALException below.
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDiffusionDestination'", ex)
			' The original exception is kept as InnerException, and its message is also appended
			' to the formatted text.
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDiffusionDestination") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Loads one destination by key, or throws RecordInexistantException when no row matches.
	''' </summary>
	Private Function FetchDiffusionDestination(ByVal id As Long) As DiffusionDestination Implements IDiffusionDAL.FetchDiffusionDestination
		Dim objFetchedDiffusionDestination As DiffusionDestination = Nothing
		Dim reader As OracleDataReader = Nothing
		' Appends the key filter to the shared SELECT, which has no WHERE of its own.
		Dim myCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHDIFFUSIONDESTINATION & " WHERE id = :dataid", Me.ConnexionOracle)
		Me.Session.BindToTransaction(myCommand)

		OracleCommon.AddParamToCommand(myCommand, "dataid", OracleDbType.Int64, id)

		Try
			' SingleRow asks the provider for at most one row, because the key identifies a single
			' destination.
			reader = myCommand.ExecuteReader(CommandBehavior.SingleRow)
			If (reader.Read()) Then
				objFetchedDiffusionDestination = CreateDiffusionDestinationObjectFromDataReader(reader)
			Else
				Throw New RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & id)
			End If
		Catch ex As RecordInexistantException
			Throw
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionDestination'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionDestination") & ex.Message, ex)
		Finally
			' The reader and the command are released on every path, including the not-found
			' exception.
			If (reader IsNot Nothing) Then
				If (reader.IsClosed = False) Then
					reader.Close()
					reader.Dispose()
				End If
			End If
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
		Return objFetchedDiffusionDestination
	End Function

	''' <summary>
	''' Inserts a destination and returns the same object with Id set to the key Oracle generated;
	''' the creation and modification stamps are also refreshed on the object.
	''' </summary>
	Private Function InsertDiffusionDestination(ByVal newObj As DiffusionDestination) As DiffusionDestination Implements IDiffusionDAL.InsertDiffusionDestination
		Dim strSQLInsert As String
		Dim IsLocalManagedTransaction As Boolean
		Dim myCommand As OracleCommand = Nothing
		Dim paramReturnId As OracleParameter

		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If
		Try
			myCommand = New OracleCommand
			myCommand.CommandType = CommandType.Text
			myCommand.Connection = ConnexionOracle
			Me.Session.BindToTransaction(myCommand)

			' Anonymous PL/SQL block, so the INSERT can use RETURNING to send the generated Id
			' back through the output bind :IDRETURN in the same round trip.
			strSQLInsert = " DECLARE " & _
						   "   IDRETURN NUMBER(16); " & _
						   "BEGIN " & _
						   "   INSERT INTO Diff_Destination (type, description, valuediff, userlogin, userpassword, creele, creepar, modifiele, modifiepar, diffusexmlfile, sendto, cc, ccc, subject, messagebody, portal_path, usefiletitle) " & _
						   "     VALUES (:type, :description, :valuediff, :userlogin, :userpassword, :creele, :creepar, :modifiele, :modifiepar, :diffusexmlfile, :sendto, :cc, :ccc, :subject, :messagebody, :portalpath, :usefiletitle) " & _
						   "      returning Id into :IDRETURN; " & _
						   "END;"
			myCommand.CommandText = strSQLInsert

			With newObj
				' The enum is sent as its integer value in text form; a TypeDest member whose
				' value is 2 is bound as "2" into an Int16 parameter.
				OracleCommon.AddParamToCommand(myCommand, "type", OracleDbType.Int16, CType(.Type, Integer).ToString)
				OracleCommon.AddParamToCommand(myCommand, "description", OracleDbType.Varchar2, .Description)

				' Null or empty strings are stored as NULL rather than as empty text; the same
				' rule applies to every optional text column below.
				If (String.IsNullOrEmpty(.ValueDiffusion)) Then
					OracleCommon.AddParamToCommand(myCommand, "valuediff", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "valuediff", OracleDbType.Varchar2, .ValueDiffusion)
				End If

				If (String.IsNullOrEmpty(.UserLogin)) Then
					OracleCommon.AddParamToCommand(myCommand, "userlogin", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "userlogin", OracleDbType.Varchar2, .UserLogin)
				End If

				If (String.IsNullOrEmpty(.UserPassword)) Then
					OracleCommon.AddParamToCommand(myCommand, "userpassword", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "userpassword", OracleDbType.Varchar2, .UserPassword)
				End If

				' Must run before the four stamp parameters are bound, because each
				' AddParamToCommand call reads the property value at that moment.
				.ModifyDateCreeUserProperties()
				OracleCommon.AddParamToCommand(myCommand, "Creele", OracleDbType.Date, .CreerLe)
				OracleCommon.AddParamToCommand(myCommand, "CreePar", OracleDbType.Varchar2, .CreerPar)

				OracleCommon.AddParamToCommand(myCommand, "Modifiele", OracleDbType.Date, .ModifieLe)
				OracleCommon.AddParamToCommand(myCommand, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
				' Boolean flags are stored as a single character through GetCharFromBoolean and
				' read back with SetBooleanFromChar, so both helpers have to stay in agreement.
				OracleCommon.AddParamToCommand(myCommand, "diffusexmlfile", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.DiffuseXMLFile))
				If (String.IsNullOrEmpty(.SendTo)) Then
					OracleCommon.AddParamToCommand(myCommand, "sendto", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "sendto", OracleDbType.Varchar2, .SendTo)
				End If
				If (String.IsNullOrEmpty(.CC)) Then
					OracleCommon.AddParamToCommand(myCommand, "cc", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "cc", OracleDbType.Varchar2, .CC)
				End If
				If (String.IsNullOrEmpty(.CCC)) Then
					OracleCommon.AddParamToCommand(myCommand, "ccc", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "ccc", OracleDbType.Varchar2, .CCC)
				End If

				If (String.IsNullOrEmpty(.Subject)) Then
					OracleCommon.AddParamToCommand(myCommand, "subject", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "subject", OracleDbType.Varchar2, .Subject)
				End If

				If (String.IsNullOrEmpty(.MessageBody)) Then
					OracleCommon.AddParamToCommand(myCommand, "messagebody", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "messagebody", OracleDbType.Varchar2, .MessageBody)
				End If

				If (String.IsNullOrEmpty(.PortalPath)) Then
					OracleCommon.AddParamToCommand(myCommand, "portalpath", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "portalpath", OracleDbType.Varchar2, .PortalPath)
				End If
				OracleCommon.AddParamToCommand(myCommand, "usefiletitle", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.UseFileTitle))
			End With

			'Déclaration du paramètre OUTPUT
			paramReturnId = New OracleParameter("IDRETURN", OracleDbType.Int64)
			' Output parameter bound to :IDRETURN; it is added last, after the input parameters,
			' in the same order as the placeholders appear in the block.
			paramReturnId.Direction = ParameterDirection.Output
			myCommand.Parameters.Add(paramReturnId)

			myCommand.ExecuteNonQuery()
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

			' The returned number is turned into text and parsed, so a generated key of 42 sets
			' newObj.Id to 42; a parse failure is caught below and wrapped like any other error.
			newObj.Id = Long.Parse(paramReturnId.Value.ToString)

		Catch ex As Exception
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'InsertDiffusionDestination'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "InsertDiffusionDestination") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try

		' The same instance that was passed in is returned, now holding the new Id and refreshed
		' stamps.
		Return newObj
	End Function

	''' <summary>
	''' Overwrites every editable column of the destination matching obj.Id; the creation columns
	''' are not part of the statement, so they keep their stored values.
	''' </summary>
	Private Sub UpdateDiffusionDestination(ByVal obj As DiffusionDestination) Implements IDiffusionDAL.UpdateDiffusionDestination
		Dim strSQLModif As String
		Dim myCommand As OracleCommand = Nothing
		Dim IsLocalManagedTransaction As Boolean

		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			myCommand = New OracleCommand
			myCommand.CommandType = CommandType.Text
			myCommand.Connection = ConnexionOracle
			Me.Session.BindToTransaction(myCommand)

			' creele and creepar are left out, so an update never changes who created the row or
			' when.
			strSQLModif = "UPDATE Diff_Destination SET type=:type, description=:description, " & _
						"valuediff=:valuediff, userlogin=:userlogin, userpassword=:userpassword, modifiele=:modifiele, modifiepar=:modifiepar, " & _
						"diffusexmlfile=:diffusexmlfile, sendto=:sendto, cc=:cc, ccc=:ccc, subject=:subject, messagebody=:messagebody, " & _
						"portal_path=:portalpath, usefiletitle=:usefiletitle WHERE id = :dataId"
			myCommand.CommandText = strSQLModif

			With obj
				OracleCommon.AddParamToCommand(myCommand, "type", OracleDbType.Int16, CType(.Type, Integer).ToString)
				OracleCommon.AddParamToCommand(myCommand, "description", OracleDbType.Varchar2, obj.Description)

				If (String.IsNullOrEmpty(.ValueDiffusion)) Then
					OracleCommon.AddParamToCommand(myCommand, "valuediff", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "valuediff", OracleDbType.Varchar2, obj.ValueDiffusion)
				End If

				If (String.IsNullOrEmpty(.UserLogin)) Then
					OracleCommon.AddParamToCommand(myCommand, "userlogin", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "userlogin", OracleDbType.Varchar2, obj.UserLogin)
				End If

				If (String.IsNullOrEmpty(.UserPassword)) Then
					OracleCommon.AddParamToCommand(myCommand, "userpassword", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "userpassword", OracleDbType.Varchar2, obj.UserPassword)
				End If

				' Refreshes only the modification stamps on obj before they are bound; the
				' creation stamps stay as they were.
				.ModifyDateModifUserProperties()

				OracleCommon.AddParamToCommand(myCommand, "Modifiele", OracleDbType.Date, obj.ModifieLe)
				OracleCommon.AddParamToCommand(myCommand, "ModifiePar", OracleDbType.Varchar2, obj.ModifiePar)
				OracleCommon.AddParamToCommand(myCommand, "diffusexmlfile", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(obj.DiffuseXMLFile))
				If (String.IsNullOrEmpty(.SendTo)) Then
					OracleCommon.AddParamToCommand(myCommand, "sendto", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "sendto", OracleDbType.Varchar2, obj.SendTo)
				End If
				If (String.IsNullOrEmpty(.CC)) Then
					OracleCommon.AddParamToCommand(myCommand, "cc", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "cc", OracleDbType.Varchar2, obj.CC)
				End If
				If (String.IsNullOrEmpty(.CCC)) Then
					OracleCommon.AddParamToCommand(myCommand, "ccc", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "ccc", OracleDbType.Varchar2, obj.CCC)
				End If

				If (String.IsNullOrEmpty(.Subject)) Then
					OracleCommon.AddParamToCommand(myCommand, "subject", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "subject", OracleDbType.Varchar2, obj.Subject)
				End If

				If (String.IsNullOrEmpty(.MessageBody)) Then
					OracleCommon.AddParamToCommand(myCommand, "messagebody", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "messagebody", OracleDbType.Varchar2, obj.MessageBody)
				End If

				If (String.IsNullOrEmpty(.PortalPath)) Then
					OracleCommon.AddParamToCommand(myCommand, "portalpath", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "portalpath", OracleDbType.Varchar2, obj.PortalPath)
				End If
				OracleCommon.AddParamToCommand(myCommand, "usefiletitle", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(obj.UseFileTitle))
				' The key parameter is bound last, matching the position of :dataId at the end of
				' the WHERE clause; the other parameters follow the order of the SET list.
				OracleCommon.AddParamToCommand(myCommand, "dataId", OracleDbType.Int64, obj.Id)
			End With

			myCommand.ExecuteNonQuery()
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDiffusionDestination'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDiffusionDestination") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Returns every destination with no filter, one object per row; an empty table gives an empty
	''' list rather than Nothing.
	''' </summary>
	Private Function FetchDiffusionDestinationList() As SortableBindingList(Of DiffusionDestination) Implements IDiffusionDAL.FetchDiffusionDestinationList
		Dim lstDiffusionDestination As New SortableBindingList(Of DiffusionDestination)
		Dim reader As OracleDataReader = Nothing
		Dim myCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHDIFFUSIONDESTINATION, Me.ConnexionOracle)
		Me.Session.BindToTransaction(myCommand)
		Try
			reader = myCommand.ExecuteReader()
			While (reader.Read())
				lstDiffusionDestination.Add(CreateDiffusionDestinationObjectFromDataReader(reader))
			End While
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionDestinationList'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionDestinationList") & ex.Message, ex)
		Finally
			If (reader IsNot Nothing) Then
				If (reader.IsClosed = False) Then
					reader.Close()
					reader.Dispose()
				End If
			End If
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
		Return lstDiffusionDestination
	End Function

	''' <summary>
	''' Maps the current row of a SELECTed DIFF_DESTINATION record by column position, so the
	''' indexes must follow the order in SQLFETCHDIFFUSIONDESTINATION.
	''' </summary>
	Private Function CreateDiffusionDestinationObjectFromDataReader(ByRef objReader As OracleDataReader) As DiffusionDestination
		Dim tmpObj As New DiffusionDestination
		With objReader
			tmpObj.Id = .GetInt64(0)
			' NUMBER columns come back as Decimal, so the value is narrowed to Integer before the
			' enum cast; a stored 3 becomes the TypeDest member whose value is 3.
			tmpObj.Type = CType(Convert.ToInt32(.GetDecimal(1)), DiffusionDestination.TypeDest)
			tmpObj.Description = EncodeString(.GetString(2))

			' Columns 3 to 17 are checked for DBNull first; a NULL leaves the property as the new
			' object holds it, so a value that was written as NULL, including an empty string,
			' does not come back as an empty string.
			If (.IsDBNull(3) = False) Then
				tmpObj.ValueDiffusion = EncodeString(.GetString(3))
			End If
			If (.IsDBNull(4) = False) Then
				tmpObj.UserLogin = EncodeString(.GetString(4))
			End If
			If (.IsDBNull(5) = False) Then
				tmpObj.UserPassword = EncodeString(.GetString(5))
			End If

			If (.IsDBNull(6) = False) Then
				tmpObj.CreerLe = .GetDateTime(6)
			End If
			If (.IsDBNull(7) = False) Then
				tmpObj.CreerPar = EncodeString(.GetString(7))
			End If
			If (.IsDBNull(8) = False) Then
				tmpObj.ModifieLe = .GetDateTime(8)
			End If
			If (.IsDBNull(9) = False) Then
				tmpObj.ModifiePar = EncodeString(.GetString(9))
			End If
			If (.IsDBNull(10) = False) Then
				' The stored character goes through EncodeString before SetBooleanFromChar turns
				' it back into a Boolean.
				tmpObj.DiffuseXMLFile = SetBooleanFromChar(EncodeString(.GetString(10)))
			End If
			If (.IsDBNull(11) = False) Then
				tmpObj.SendTo = EncodeString(.GetString(11))
			End If
			If (.IsDBNull(12) = False) Then
				tmpObj.CC = EncodeString(.GetString(12))
			End If
			If (.IsDBNull(13) = False) Then
				tmpObj.CCC = EncodeString(.GetString(13))
			End If
			If (.IsDBNull(14) = False) Then
				tmpObj.Subject = EncodeString(.GetString(14))
			End If
			If (.IsDBNull(15) = False) Then
				tmpObj.MessageBody = EncodeString(.GetString(15))
			End If
			If (.IsDBNull(16) = False) Then
				tmpObj.PortalPath = EncodeString(.GetString(16))
			End If
			If (.IsDBNull(17) = False) Then
				tmpObj.UseFileTitle = SetBooleanFromChar(EncodeString(.GetString(17)))
			End If
		End With
		Return tmpObj
	End Function

	''' <summary>
	''' Lists the diffusion objects linked to one destination for one convention, joined to OBJET to
	''' pick up title, modification date and type.
	''' </summary>
	Private Function FetchDiffusionObjectList(ByVal idDiffDest As Long, ByVal conventionID As Long) As SortableBindingList(Of DiffusionObject) Implements IDiffusionDAL.FetchDiffusionObjectList
		Dim lstDiffObjects As New SortableBindingList(Of DiffusionObject)
		Dim reader As OracleDataReader = Nothing
		' SUPPRIME <> 'O' is never true for a NULL value, so objects whose SUPPRIME column is NULL
		' are left out just like those marked 'O'.
		Dim strReq As String = "SELECT IDDIFFOBJ, IDOBJECT, IDDIFFDEST, LASTDIFFUSION, TITRE, MODIFIELE, TYPE, DIFFUSIONFORMATPIC FROM DIFF_OBJECT INNER JOIN OBJET ON DIFF_OBJECT.IDOBJECT = OBJET.ID WHERE IDCONVENTION=:idconvention and iddiffdest=:iddiffdest and SUPPRIME <> 'O'"
		Dim myCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(strReq, Me.ConnexionOracle)
		Me.Session.BindToTransaction(myCommand)

		OracleCommon.AddParamToCommand(myCommand, "idconvention", OracleDbType.Int64, conventionID)
		OracleCommon.AddParamToCommand(myCommand, "iddiffdest", OracleDbType.Int64, idDiffDest)

		Try
			reader = myCommand.ExecuteReader()
			While (reader.Read())
				lstDiffObjects.Add(CreateDiffusionObjectObjectFromDataReader(reader))
			End While
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionObjectList'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionObjectList") & ex.Message, ex)
		Finally
			If (reader IsNot Nothing) Then
				If (reader.IsClosed = False) Then
					reader.Close()
					reader.Dispose()
				End If
			End If
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
		Return lstDiffObjects
	End Function

	''' <summary>
	''' Inserts the link between an object and a destination and writes the generated iddiffobj back
	''' into newObj.Id.
	''' </summary>
	Private Function InsertDiffusionObject(ByVal newObj As DiffusionObject) As DiffusionObject Implements IDiffusionDAL.InsertDiffusionObject
		Dim strSQLInsert As String
		Dim IsLocalManagedTransaction As Boolean
		Dim myCommand As OracleCommand = Nothing
		Dim paramReturnId As OracleParameter

		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If
		Try
			myCommand = New OracleCommand
			myCommand.CommandType = CommandType.Text
			myCommand.Connection = ConnexionOracle
			Me.Session.BindToTransaction(myCommand)

			strSQLInsert = " DECLARE " & _
						   "   IDRETURN NUMBER(16); " & _
						   "BEGIN " & _
						   "   INSERT INTO Diff_Object (idobject, iddiffdest, lastdiffusion, diffusionFormatPic) " & _
						   "VALUES (:idobject, :iddiffdest, :lastdiffusion, :diffusionFormatPic) " & _
						   "     returning iddiffobj into :IDRETURN; " & _
						   "END;"
			myCommand.CommandText = strSQLInsert

			With newObj
				'Create the parameters depending on the object property values
				OracleCommon.AddParamToCommand(myCommand, "idobject", OracleDbType.Int64, .IdObject)
				OracleCommon.AddParamToCommand(myCommand, "iddiffdest", OracleDbType.Int64, .IdDiffDest)
				' Date.MinValue marks a diffusion that has not happened yet and is written as
				' NULL; any other date is stored as given.
				If (Date.Compare(.LastDiffusion, Date.MinValue) = 0) Then
					OracleCommon.AddParamToCommand(myCommand, "lastdiffusion", OracleDbType.Date, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "lastdiffusion", OracleDbType.Date, .LastDiffusion)
				End If


				' Format value 0 is written as NULL; any other value is stored through the enum's
				' numeric value, so a value of 2 is stored as "2".
				If .DiffusionFormatPicObj = 0 Then
					OracleCommon.AddParamToCommand(myCommand, "diffusionFormatPic", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "diffusionFormatPic", OracleDbType.Varchar2, CType(.DiffusionFormatPicObj, String))
				End If

			End With

			'Déclaration du paramètre OUTPUT
			paramReturnId = New OracleParameter("IDRETURN", OracleDbType.Int64)
			paramReturnId.Direction = ParameterDirection.Output
			myCommand.Parameters.Add(paramReturnId)

			myCommand.ExecuteNonQuery()
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

			'Update the new Id in the object hierarchy
			newObj.Id = Long.Parse(paramReturnId.Value.ToString)

		Catch ex As Exception
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'InsertDiffusionObject'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "InsertDiffusionObject") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try

		Return newObj
	End Function

	''' <summary>
	''' Updates only the last diffusion date and the picture format of an existing link; the object
	''' and destination keys cannot be changed here.
	''' </summary>
	Private Sub UpdateDiffusionObject(ByVal obj As DiffusionObject) Implements IDiffusionDAL.UpdateDiffusionObject
		Dim strSQLModif As String
		Dim myCommand As OracleCommand = Nothing
		Dim IsLocalManagedTransaction As Boolean

		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			myCommand = New OracleCommand
			myCommand.CommandType = CommandType.Text
			myCommand.Connection = ConnexionOracle
			Me.Session.BindToTransaction(myCommand)

			' Parameters are added in the order lastdiffusion, diffusionFormatPic and then id,
			' which is the order their placeholders appear in this statement.
			strSQLModif = "UPDATE Diff_Object SET lastdiffusion=:lastdiffusion, diffusionFormatPic=:diffusionFormatPic WHERE iddiffobj = :id"
			myCommand.CommandText = strSQLModif

			With obj
				'Create the parameters depending on the object property values
				If (Date.Compare(.LastDiffusion, Date.MinValue) = 0) Then
					OracleCommon.AddParamToCommand(myCommand, "lastdiffusion", OracleDbType.Date, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "lastdiffusion", OracleDbType.Date, .LastDiffusion)
				End If

				If .DiffusionFormatPicObj = 0 Then
					OracleCommon.AddParamToCommand(myCommand, "diffusionFormatPic", OracleDbType.Varchar2, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(myCommand, "diffusionFormatPic", OracleDbType.Varchar2, CType(.DiffusionFormatPicObj, String))
				End If


				'Set up the "where condition"
				OracleCommon.AddParamToCommand(myCommand, "id", OracleDbType.Int64, .Id)
			End With

			myCommand.ExecuteNonQuery()
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDiffusionObject'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDiffusionObject") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Removes one object-to-destination link by iddiffobj; an unknown id affects no row and raises
	''' no error.
	''' </summary>
	Private Sub DeleteDiffusionObject(ByVal id As Long) Implements IDiffusionDAL.DeleteDiffusionObject
		Dim strSQLDelete As String = "DELETE FROM Diff_Object WHERE iddiffobj = :id"
		Dim myCommand As OracleCommand = Nothing
		Dim IsLocalManagedTransaction As Boolean

		If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
			IsLocalManagedTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			myCommand = OracleCommon.CreateOracleTextCommand(strSQLDelete, Me.ConnexionOracle)
			Me.Session.BindToTransaction(myCommand)

			OracleCommon.AddParamToCommand(myCommand, "id", OracleDbType.Int64, id)

			myCommand.ExecuteNonQuery()
			If (IsLocalManagedTransaction) Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If (IsLocalManagedTransaction) Then
				Me.Session.RollbackTransaction()
			End If
			m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDiffusionObject'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDiffusionObject") & ex.Message, ex)
		Finally
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Lists every destination link for one object across all destinations and conventions, using
	''' the same SUPPRIME filter as FetchDiffusionObjectList.
	''' </summary>
	Private Function FetchDiffObjectListByIdObject(id As Long) As SortableBindingList(Of DiffusionObject) Implements IDiffusionDAL.FetchDiffObjectListByIdObject
		Dim lstDiffObjects As New SortableBindingList(Of DiffusionObject)
		Dim reader As OracleDataReader = Nothing
		Dim strReq As String = "SELECT IDDIFFOBJ, IDOBJECT, IDDIFFDEST, LASTDIFFUSION, TITRE, MODIFIELE, TYPE, DIFFUSIONFORMATPIC FROM DIFF_OBJECT INNER JOIN OBJET ON DIFF_OBJECT.IDOBJECT = OBJET.ID WHERE idobject=:idobject and SUPPRIME <> 'O'"
		Dim myCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(strReq, Me.ConnexionOracle)
		Me.Session.BindToTransaction(myCommand)

		OracleCommon.AddParamToCommand(myCommand, "idobject", OracleDbType.Int64, id)

		Try
			reader = myCommand.ExecuteReader()
			While (reader.Read())
				lstDiffObjects.Add(CreateDiffusionObjectObjectFromDataReader(reader))
			End While
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffObjectListByIdObject'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffObjectListByIdObject") & ex.Message, ex)
		Finally
			If (reader IsNot Nothing) Then
				If (reader.IsClosed = False) Then
					reader.Close()
					reader.Dispose()
				End If
			End If
			If (myCommand IsNot Nothing) Then
				myCommand.Dispose()
			End If
		End Try
		Return lstDiffObjects
	End Function


	''' <summary>
	''' Maps a row from the DIFF_OBJECT and OBJET join by position: 0 to 2 are the link keys and 3
	''' to 7 may be NULL, in which case the property stays as the new object holds it.
	''' </summary>
	Private Function CreateDiffusionObjectObjectFromDataReader(ByRef objReader As OracleDataReader) As DiffusionObject
		Dim tmpObj As New DiffusionObject
		With objReader
			tmpObj.Id = .GetInt64(0)
			tmpObj.IdObject = .GetInt64(1)
			tmpObj.IdDiffDest = .GetInt64(2)
			If Not .IsDBNull(3) Then
				tmpObj.LastDiffusion = .GetDateTime(3)
			End If
			If Not .IsDBNull(4) Then
				tmpObj.TitleObj = EncodeString(.GetString(4))
			End If
			If Not .IsDBNull(5) Then
				tmpObj.ModifiedOnObj = .GetDateTime(5)
			End If
			If Not .IsDBNull(6) Then
				' The OBJET type number arrives as Decimal and is narrowed to Integer before it is
				' cast to GEDObjetTypes.
				tmpObj.TypeObj = CType(Convert.ToInt32(.GetDecimal(6)), GEDObjetTypes)
			End If
			If Not .IsDBNull(7) Then
				' Reverses the write in InsertDiffusionObject: the stored text is converted back
				' through the enum's numeric value, so "2" becomes the member whose value is 2.
				tmpObj.DiffusionFormatPicObj = CType(EncodeString(.GetString(7)), DiffusionObject.DiffusionFormatPic)
			End If
		End With
		Return tmpObj
	End Function

End Class
