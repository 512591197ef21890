' Reads and writes rows of the OBJET_REF table through the Oracle connection held by the inherited
' Session. Each row links two object ids, ID_OBJET1 to ID_OBJET2, with a reference type, a diary
' flag and an optional rank. Each write method begins its own transaction only when the session
' has none, and it commits or rolls back only that transaction. Every command, reads included, is
' bound to the session's current transaction. The fetch methods share one column list and one row
' mapper, so the SELECT column order and the mapper's ordinal reads must change together.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DB
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports Oracle.DataAccess.Client

Public Class OracleObjetRefDAL
	Inherits OracleObjetDAL
	Implements IObjetRefDAL

	''' <summary>
	''' Format template: {0} receives the method name, and the caught exception's message is
	''' appended after the formatted text.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

	''' <summary>
	''' The column order here is the order CreateObjetRefFromDataReader reads by position, 0 to 4.
	''' Callers append their own WHERE clause.
	''' </summary>
	Private Const SQLFETCHObjetRef As String = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF"
	''' <summary>
	''' The bind variable names must match the names passed to AddParamToCommand in InsertObjetRef.
	''' </summary>
	Private Const SQLInsertObjetRef As String = "INSERT INTO OBJET_REF (ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK) VALUES(:id_Objet1, :id_Objet2, :typeRef, :includeindiary, :rank)"

	Private Shared m_logger As Logger = LoggingManager.GetLogger
	''' <summary>
	''' Casts the session's connection, so this DAL needs a session opened on an Oracle connection.
	''' Any other connection type makes DirectCast throw InvalidCastException.
	''' </summary>
	Private ReadOnly Property ConnexionOracle As OracleConnection
		Get
			Return DirectCast(Session.Connection, OracleConnection)
		End Get
	End Property

	''' <summary>
	''' Removes, in one statement, every link that touches IdObjet.
	''' </summary>
	Public Sub DeleteObjetRef(ByVal IdObjet As Long) Implements IObjetRefDAL.DeleteObjetRef
		Dim cmd As OracleCommand = Nothing
		' True means this call started the transaction and so owns its commit or rollback. False
		' means an outer transaction is running and is left to its owner.
		Dim isInTransaction As Boolean
		If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			isInTransaction = True
			Session.BeginTransaction()
		End If
		Try
			' This removes the links where IdObjet is either end.
			cmd = OracleCommon.CreateOracleTextCommand("DELETE OBJET_REF WHERE Id_Objet1 = :ID OR Id_Objet2 = :ID", ConnexionOracle)
			' Binding before execution puts the delete inside whichever transaction is current:
			' the one just begun or the caller's.
			Session.BindToTransaction(cmd)
			OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, IdObjet)
			cmd.ExecuteNonQuery()
			If isInTransaction Then Session.CommitTransaction()
		Catch ex As Exception
			' Only a transaction begun by this call is rolled back. An outer transaction stays
			' open for its owner to decide.
			If isInTransaction Then Session.RollbackTransaction()
			m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetRef'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetRef") & ex.Message, ex)
		Finally
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Removes only the link from IdObjet1 to IdObjet2, and any reverse row from IdObjet2 to
	''' IdObjet1 is kept. A pair with no row deletes nothing and raises no error.
	''' </summary>
	Public Sub DeleteObjetRef(ByVal IdObjet1 As Long, ByVal IdObjet2 As Long) Implements IObjetRefDAL.DeleteObjetRef
		Dim cmd As OracleCommand = Nothing
		Dim isInTransaction As Boolean
		If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			isInTransaction = True
			Session.BeginTransaction()
		End If
		Try
			cmd = OracleCommon.CreateOracleTextCommand("DELETE OBJET_REF WHERE Id_Objet1 = :ID1 And Id_Objet2 = :ID2", ConnexionOracle)
			Session.BindToTransaction(cmd)
			OracleCommon.AddParamToCommand(cmd, "ID1", OracleDbType.Int64, IdObjet1)
			OracleCommon.AddParamToCommand(cmd, "ID2", OracleDbType.Int64, IdObjet2)
			cmd.ExecuteNonQuery()
			If isInTransaction Then Session.CommitTransaction()
		Catch ex As Exception
			If isInTransaction Then Session.RollbackTransaction()
			m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetRef'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetRef") & ex.Message, ex)
		Finally
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Returns the links whose first end is IdObjet. An object with no such links gives an empty
	''' list, not Nothing.
	''' </summary>
	Public Function FetchObjetRefObjet1List(ByVal IdObjet As Long) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefObjet1List
		Dim list As New ObjetRefList
		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		' Command creation and parameter binding happen before Try, so an exception there reaches
		' the caller without logging or DALException wrapping.
		cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHObjetRef & " WHERE ID_OBJET1 = :ID", ConnexionOracle)
		Session.BindToTransaction(cmd)
		OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, IdObjet)

		Try
			reader = cmd.ExecuteReader
			While reader.Read
				list.Add(CreateObjetRefFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur FetchObjet1RefList", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjetRefObjet1List") & ex.Message, ex)
		Finally
			' Close and Dispose run only when the reader exists and is still open. For example,
			' they are skipped when ExecuteReader itself threw.
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try

		Return list
	End Function

	''' <summary>
	''' Same steps as FetchObjetRefObjet1List, but it selects the links whose second end is IdObjet.
	''' </summary>
	Public Function FetchObjetRefObjet2List(ByVal IdObjet As Long) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefObjet2List
		Dim list As New ObjetRefList
		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHObjetRef & " WHERE ID_OBJET2 = :ID", ConnexionOracle)
		Session.BindToTransaction(cmd)
		OracleCommon.AddParamToCommand(cmd, "ID", OracleDbType.Int64, IdObjet)

		Try
			reader = cmd.ExecuteReader
			While reader.Read
				list.Add(CreateObjetRefFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur FetchObjet2RefList", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjetRefObjet2List") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try

		Return list
	End Function

	''' <summary>
	''' Returns Nothing when no row links IdObjet1 to IdObjet2 in that direction.
	''' </summary>
	Public Function FetchObjetRef(ByVal IdObjet1 As Long, ByVal IdObjet2 As Long) As ObjetRef Implements IObjetRefDAL.FetchObjetRef
		Dim objetRef As ObjetRef = Nothing
		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHObjetRef & " WHERE ID_OBJET1 = :IDOBJET1 AND ID_OBJET2 = :IDOBJET2", ConnexionOracle)
		Session.BindToTransaction(cmd)
		OracleCommon.AddParamToCommand(cmd, "IDOBJET1", OracleDbType.Int64, IdObjet1)
		OracleCommon.AddParamToCommand(cmd, "IDOBJET2", OracleDbType.Int64, IdObjet2)

		Try
			' SingleRow lets the provider stop after the first row, and only that row is mapped
			' even if several match.
			reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
			If reader.Read Then
				objetRef = CreateObjetRefFromDataReader(reader)
			End If

		Catch ex As Exception
			m_logger.Error("Erreur FetchObjetRef", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjetRef") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try

		Return objetRef
	End Function

	''' <summary>
	''' A typeRef of -1 means any type. For example, (42, -1) returns every link touching 42, while
	''' (42, 3) also requires TYPEREF = 3.
	''' </summary>
	Public Function FetchObjetRefBiDirection(ByVal IdObjet As Long, ByVal typeRef As Integer) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefBiDirection
		Dim list As New ObjetRefList
		Dim cmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		cmd = OracleCommon.CreateOracleTextCommand(SQLFETCHObjetRef & " WHERE (ID_OBJET1 = :IDOBJET OR ID_OBJET2 = :IDOBJET)", ConnexionOracle)
		Session.BindToTransaction(cmd)
		OracleCommon.AddParamToCommand(cmd, "IDOBJET", OracleDbType.Int64, IdObjet)
		If typeRef <> -1 Then
			' The filter is appended after the parenthesised OR, so it restricts matches in both
			' directions.
			cmd.CommandText &= " AND TYPEREF = :TYPEREF"
			OracleCommon.AddParamToCommand(cmd, "TYPEREF", OracleDbType.Int16, typeRef)
		End If

		Try
			reader = cmd.ExecuteReader()
			While reader.Read
				list.Add(CreateObjetRefFromDataReader(reader))
			End While

		Catch ex As Exception
			m_logger.Error("Erreur FetchObjetRefBiDirection", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjetRefBiDirection") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try

		Return list
	End Function

	''' <summary>
	''' Inserts exactly one row in the given direction. No reverse row is created here.
	''' </summary>
	Public Sub InsertObjetRef(ByVal newObjetRef As ObjetRef) Implements IObjetRefDAL.InsertObjetRef
		Dim cmd As OracleCommand = Nothing
		Dim isInTransaction As Boolean
		If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			isInTransaction = True
			Session.BeginTransaction()
		End If

		Try
			cmd = OracleCommon.CreateOracleTextCommand(SQLInsertObjetRef, ConnexionOracle)
			Session.BindToTransaction(cmd)
			With newObjetRef
				OracleCommon.AddParamToCommand(cmd, "id_Objet1", OracleDbType.Int64, .IdObjet1)
				OracleCommon.AddParamToCommand(cmd, "id_Objet2", OracleDbType.Int64, .IdObjet2)
				' A task reference always has its TypeRef forced to TaskObjectReference before binding, whatever
				' the caller set. The change is written back onto newObjetRef, so the caller
				' sees the new value after the call.
				If ObjetRef.IsTaskObjectReference(Session, newObjetRef) Then
					.TypeRef = ObjetRefTypes.TaskObjectReference
				End If
				OracleCommon.AddParamToCommand(cmd, "typeRef", OracleDbType.Int32, .TypeRef)
				' The Boolean is stored as the character given by GetCharFromBoolean.
				' CreateObjetRefFromDataReader turns it back with SetBooleanFromChar.
				OracleCommon.AddParamToCommand(cmd, "includeindiary", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsIncludeInDiary))
				' A rank of 0 is stored as NULL. On read, a NULL rank leaves the object's Rank
				' unassigned by the mapper.
				If .Rank = 0 Then
					' Paramètre de rang optionnel à NULL
					OracleCommon.AddParamToCommand(cmd, "rank", OracleDbType.Int16, DBNull.Value)
				Else
					OracleCommon.AddParamToCommand(cmd, "rank", OracleDbType.Int16, .Rank)
				End If
			End With
			cmd.ExecuteNonQuery()
			If isInTransaction Then Session.CommitTransaction()

		Catch ex As Exception
			If isInTransaction Then Session.RollbackTransaction()
			m_logger.Error("Erreur à l'exécution de la fonction 'InsertObjetRef'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "InsertObjetRef") & ex.Message, ex)
		Finally
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try
	End Sub

	''' <summary>
	''' True when at least one link touches IdObjet and both ends of that link are OBJET rows whose
	''' SUPPRIME is not 'O'.
	''' </summary>
	Public Function HasReferences(ByVal IdObjet As Long) As Boolean Implements IObjetRefDAL.HasReferences
		Dim bResult As Boolean
		Dim reader As OracleDataReader = Nothing
		Dim cmd As OracleCommand = Nothing

		' Because of the inner joins, a link is skipped when either end has no OBJET row. In SQL a
		' NULL SUPPRIME also fails the <> 'O' test. ROWNUM = 1 stops at the first qualifying row,
		' since only existence matters.
		cmd = OracleCommon.CreateOracleTextCommand("SELECT OBJ1.ID FROM OBJET_REF INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' WHERE (ID_OBJET1 = :IDOBJET OR ID_OBJET2 = :IDOBJET) AND ROWNUM = 1", ConnexionOracle)
		Session.BindToTransaction(cmd)
		OracleCommon.AddParamToCommand(cmd, "IDOBJET", OracleDbType.Int64, IdObjet)

		Try
			reader = cmd.ExecuteReader
			If reader.Read Then
				bResult = True
			End If
		Catch ex As Exception
			m_logger.Error("Erreur HasReferences", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "HasReferences") & ex.Message, ex)
		Finally
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
			If cmd IsNot Nothing Then cmd.Dispose()
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Writes the same diary flag and rank to the idObjet1-to-idObjet2 row and to its reverse row.
	''' When this call owns the transaction, both rows change or neither does. A direction with no
	''' row updates nothing and raises no error.
	''' </summary>
	Public Sub UpdateObjetRef(ByVal idObjet1 As Long, ByVal idObjet2 As Long, ByVal isIncludeInDiary As Boolean, ByVal rank As Integer) Implements IObjetRefDAL.UpdateObjetRef
		Dim cmdUpdate As OracleCommand = Nothing
		Dim cmdUpdateRef As OracleCommand = Nothing
		Dim isInTransaction As Boolean

		If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			isInTransaction = True
			Session.BeginTransaction()
		End If

		Try
			' Update sur la première référence.
			cmdUpdate = OracleCommon.CreateOracleTextCommand("UPDATE OBJET_REF SET INCLUDEINDIARY=:includeindiary, RANK=:rank WHERE ID_OBJET1=:idobjet1 AND ID_OBJET2=:idobjet2", ConnexionOracle)
			Session.BindToTransaction(cmdUpdate)
			OracleCommon.AddParamToCommand(cmdUpdate, "includeindiary", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(isIncludeInDiary))
			' The same rule as in InsertObjetRef applies: a rank of 0 is written as NULL.
			If rank = 0 Then
				OracleCommon.AddParamToCommand(cmdUpdate, "rank", OracleDbType.Int16, DBNull.Value)
			Else
				OracleCommon.AddParamToCommand(cmdUpdate, "rank", OracleDbType.Int16, rank)
			End If
			OracleCommon.AddParamToCommand(cmdUpdate, "idobjet1", OracleDbType.Int64, idObjet1)
			OracleCommon.AddParamToCommand(cmdUpdate, "idobjet2", OracleDbType.Int64, idObjet2)
			cmdUpdate.ExecuteNonQuery()

			' Update sur la référence inverse.
			cmdUpdateRef = OracleCommon.CreateOracleTextCommand("UPDATE OBJET_REF SET INCLUDEINDIARY=:includeindiary, RANK=:rank WHERE ID_OBJET1=:idobjet1 AND ID_OBJET2=:idobjet2", ConnexionOracle)
			Session.BindToTransaction(cmdUpdateRef)
			OracleCommon.AddParamToCommand(cmdUpdateRef, "includeindiary", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(isIncludeInDiary))
			If rank = 0 Then
				OracleCommon.AddParamToCommand(cmdUpdateRef, "rank", OracleDbType.Int16, DBNull.Value)
			Else
				OracleCommon.AddParamToCommand(cmdUpdateRef, "rank", OracleDbType.Int16, rank)
			End If
			' The ids are swapped here, so this command targets the reverse row. For example, (5,
			' 9) updates row 5 to 9 first, then row 9 to 5.
			OracleCommon.AddParamToCommand(cmdUpdateRef, "idobjet1", OracleDbType.Int64, idObjet2)
			OracleCommon.AddParamToCommand(cmdUpdateRef, "idobjet2", OracleDbType.Int64, idObjet1)
			cmdUpdateRef.ExecuteNonQuery()

			' Commits only after both updates have run, so a failure in the second update also
			' rolls back the first when this call owns the transaction.
			If isInTransaction Then Session.CommitTransaction()

		Catch ex As Exception
			If isInTransaction Then Session.RollbackTransaction()
			m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjetRef'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "UpdateObjetRef") & ex.Message, ex)
		Finally
			If cmdUpdate IsNot Nothing Then cmdUpdate.Dispose()
			If cmdUpdateRef IsNot Nothing Then cmdUpdateRef.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Maps the reader's current row by column position, which matches the column order of
	''' SQLFETCHObjetRef.
	''' </summary>
	Private Function CreateObjetRefFromDataReader(ByRef objReader As OracleDataReader) As ObjetRef
		Dim obj As New ObjetRef
		With objReader
			obj.IdObjet1 = .GetInt64(0)
			obj.IdObjet2 = .GetInt64(1)
			obj.TypeRef = .GetInt32(2)
			' The stored character goes through BaseDAL.EncodeString before it is converted back
			' to a Boolean.
			obj.IsIncludeInDiary = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(3)))
			If (Not .IsDBNull(4)) Then
				' RANK is read as a Decimal and converted to Integer, and a NULL rank is skipped.
				obj.Rank = Convert.ToInt32(.GetDecimal(4))
			End If
		End With

		Return obj
	End Function

End Class
