Option Explicit On

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.Entity
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

''' <summary>
''' Classe d'accès aux données pour les Recueils de conservation et règles.
''' </summary>
Public Class OracleRecueilConservationReglesDAL : Inherits BaseDAL : Implements IRecueilConservationReglesDAL

#Region " Constantes "

	''' <summary>
	''' Message d'erreur pour la gestion des exceptions.
	''' </summary>
	Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the ORACLE data source: "

#Region " Requêtes SQL "

	''' <summary>
	''' Requête d'insertion d'un enregistrement dans la table.
	''' </summary>
	Const INSERER_SQL As String = " DECLARE IDRETURN NUMBER(16); BEGIN " &
								"insert into RECUEILCONSERVATIONREGLES " &
								"( TITRE, NOREGLE, IDRECUEIL) " &
								"values " &
								"(:TITRE, :NOREGLE, :IDRECUEIL) " &
								"returning ID into :IDRETURN;" &
								"END; "

	''' <summary>
	''' Requête de mise à jour d'un enregistrement dans la table.
	''' </summary>
	Const UPDATE_SQL As String = "update RECUEILCONSERVATIONREGLES " &
	   "set TITRE=:TITRE, NOREGLE=:NOREGLE, IDRECUEIL=:IDRECUEIL " &
	   "where Id = :Id"

	''' <summary>
	''' Requête de sélection des enregistrements dans la table.
	''' </summary>
	Const FETCH_SQL As String = "select ID, TITRE, NOREGLE, IDRECUEIL " &
	   "from RECUEILCONSERVATIONREGLES"


	''' <summary>
	''' Requête de suppression d'un enregistrement de la table.
	''' </summary>
	Const DELETE_SQL As String = "delete from RECUEILCONSERVATIONREGLES " &
	   "where Id = :Id"

#End Region

#End Region

	''' <summary>
	''' Le logger utilisé pour journaliser les erreurs
	''' </summary>
	Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

#Region " Membres "

	''' <summary>
	''' Retourne l'objet de connexion à la source de données
	''' </summary>
	Private ReadOnly Property DataSourceConnection() As OracleConnection
		Get
			' Throws InvalidCastException if the session holds a connection that is not an
			' OracleConnection.
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property

#End Region

#Region " Méthodes de Fetch "

	''' <summary>
	''' Rechercher un enregistrement de la table selon son ID.
	''' </summary>
	''' <param name="regID">L'ID de l'enregistrement à rechercher.</param>
	''' <returns></returns>
	Public Function FetchRecueilConservationRegles(regID As Long) As RecueilConservationRegles Implements IRecueilConservationReglesDAL.FetchRecueilConservationRegles

		Dim strSql As String

		Dim objRecueilConservationRegles As New RecueilConservationRegles
		Dim objReader As OracleDataReader = Nothing
		Dim objCmd As OracleCommand = Nothing

		' FETCH_SQL has no WHERE clause, so this suffix is the only filter. ID is read as
		' unique, and only the first row is used.
		strSql = FETCH_SQL & " WHERE ID = :ID"

		Try
			objCmd = CreateOracleTextCommand(strSql, Me.DataSourceConnection)
			Me.Session.BindToTransaction(objCmd)
			AddParamToCommand(objCmd, "ID", OracleDbType.Int64, regID)
			objReader = objCmd.ExecuteReader()

			If objReader.Read() Then
				' Instancier l'objet 
				objRecueilConservationRegles = CreateInstanceFromDataReader(objReader)
			Else
				' A missing row is signalled with this exception. The handler below turns it
				' into a Nothing return, so callers test for Nothing instead of catching.
				Throw New RecordInexistantException("No record")
			End If

		Catch ex As RecordInexistantException

			Return Nothing

		Catch ex As DALException

			m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchRecueilConservationRegles'", ex)
			' A DALException is rethrown as is, so it is not wrapped a second time.
			Throw


		Catch ex As Exception
			m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchRecueilConservationRegles'", ex)
			' Any other error becomes a DALException whose message carries the command name
			' followed by the original message.
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationRegles") & ex.Message, ex)
		Finally
			If Not objCmd Is Nothing Then
				objCmd.Dispose()
			End If
			' The reader stays Nothing if ExecuteReader failed, so it is only closed when it
			' was opened and is still open.
			If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
				objReader.Close()
			End If
		End Try

		' On success this is the instance read from the row. The one created by New above is
		' replaced.
		Return objRecueilConservationRegles
	End Function

	''' <summary>
	''' Rechercher des enregistrements de la table selon la valeur du champ IDRECUEIL.
	''' </summary>
	''' <param name="recId">La valeur de l'IDRECUEIL recherchée.</param>
	''' <returns></returns>
	Public Function FetchRecueilConservationReglesListByRecueilID(recId As Long) As SortableBindingList(Of RecueilConservationRegles) Implements IRecueilConservationReglesDAL.FetchRecueilConservationReglesListByRecueilID

		Dim objRecueilConservationReglesList As New SortableBindingList(Of RecueilConservationRegles)
		Dim objReader As OracleDataReader = Nothing
		Dim objCmd As OracleCommand = Nothing

		Try
			objCmd = CreateOracleTextCommand(FETCH_SQL & " WHERE IDRECUEIL = :IDRECUEIL", Me.DataSourceConnection)
			Me.Session.BindToTransaction(objCmd)

			AddParamToCommand(objCmd, "IDRECUEIL", OracleDbType.Int64, recId)
			objReader = objCmd.ExecuteReader()

			' No matching rows gives an empty list, never Nothing.
			Do While objReader.Read()
				objRecueilConservationReglesList.Add(CreateInstanceFromDataReader(objReader))
			Loop

		Catch ex As Exception

			m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchRecueilConservationReglesListByRecueilID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationReglesListByRecueilID") & ex.Message, ex)
		Finally
			If Not objCmd Is Nothing Then
				objCmd.Dispose()
			End If
			If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
				objReader.Close()
			End If
		End Try

		Return objRecueilConservationReglesList

	End Function


	''' <summary>
	''' Retourner la liste des règles d'un recueil de conservation selon un intervalle de codes.
	''' </summary>
	''' <param name="recId">l'ID du recueil</param>
	''' <param name="deCode">le premier code de la recherche par intervalle</param>
	''' <param name="aCode">le deuxieme code de la recherche par intervalle</param>
	''' <returns></returns>
	Public Function FetchRecueilConservationReglesListByInterval(recId As Long, deCode As String, aCode As String) As SortableBindingList(Of RecueilConservationRegles) Implements IRecueilConservationReglesDAL.FetchRecueilConservationReglesListByInterval
		Dim bIntervalByObjet As Boolean
		Dim objRecueilConservationReglesList As New SortableBindingList(Of RecueilConservationRegles)
		Dim objReader As OracleDataReader = Nothing
		Dim objCmd As OracleCommand = Nothing

		Try
			objCmd = CreateOracleTextCommand(FETCH_SQL & " WHERE IDRECUEIL = :IDRECUEIL", Me.DataSourceConnection)
			Me.Session.BindToTransaction(objCmd)

			AddParamToCommand(objCmd, "IDRECUEIL", OracleDbType.Int64, recId)
			' "TOUS" in either bound turns the range off and returns every rule of the
			' collection. The comparison is case-sensitive, so "tous" is taken as a real code.
			' BETWEEN is inclusive and compares strings, so "A1" to "A3" also returns "A10",
			' and a lower bound above the upper one returns nothing.
			If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
				objCmd.CommandText &= " and NOREGLE between :deCode and :aCode"
				bIntervalByObjet = True
			End If

			' The range parameters exist only when the clause was added, so the placeholders
			' and parameters always match.
			If bIntervalByObjet Then
				AddParamToCommand(objCmd, "deCode", OracleDbType.Varchar2, deCode)
				AddParamToCommand(objCmd, "aCode", OracleDbType.Varchar2, aCode)
			End If

			objReader = objCmd.ExecuteReader()

			Do While objReader.Read()
				objRecueilConservationReglesList.Add(CreateInstanceFromDataReader(objReader))
			Loop

		Catch ex As Exception

			m_logger.[Error]("Erreur à l'exécution de la fonction 'FetchRecueilConservationReglesListByRecueilID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "FetchRecueilConservationReglesListByRecueilID") & ex.Message, ex)
		Finally
			If Not objCmd Is Nothing Then
				objCmd.Dispose()
			End If
			If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
				objReader.Close()
			End If
		End Try

		Return objRecueilConservationReglesList

	End Function
#End Region

#Region " Méthodes de Add / Save, Update et Delete "

	''' <summary>
	''' Mettre à jour un enregistrement.
	''' </summary>
	''' <param name="objRegles">L'objet à sauvegarder.</param>
	Public Sub UpdateRecueilConservationRegles(objRegles As RecueilConservationRegles) Implements IRecueilConservationReglesDAL.UpdateRecueilConservationRegles
		Dim cmd As OracleCommand = Nothing

		Try
			With objRegles
				cmd = CreateOracleTextCommand(UPDATE_SQL, Me.DataSourceConnection)
				Me.Session.BindToTransaction(cmd)
				AddParamToCommand(cmd, "Id", OracleDbType.Int64, .Id)
				AddParamToCommand(cmd, "TITRE", OracleDbType.Varchar2, .Titre)
				AddParamToCommand(cmd, "NOREGLE", OracleDbType.Varchar2, .NoRegle)
				AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, .IdRecueil)
				' The affected row count is ignored. An Id that matches no row updates nothing
				' and raises no error.
				cmd.ExecuteNonQuery()
			End With

		Catch ex As Exception
			m_logger.[Error]("Erreur à l'exécution de la fonction 'UpdateRecueilConservationRegles'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRecueilConservationRegles") & ex.Message, ex)
		Finally
			If Not cmd Is Nothing Then
				cmd.Dispose()
			End If
		End Try

	End Sub

	''' <summary>
	''' Sauvegarder un élément.
	''' </summary>
	''' <param name="objRegles">L'objet à sauvegarder.</param>
	Public Sub SaveRecueilConservationRegles(objRegles As RecueilConservationRegles) Implements IRecueilConservationReglesDAL.SaveRecueilConservationRegles
		Dim cmd As OracleCommand = Nothing

		Try
			With objRegles
				' The insert runs inside a PL/SQL block. ID is not in the column list, so the
				' database supplies it, and RETURNING passes it back through the :IDRETURN
				' output bind.
				cmd = CreateOracleTextCommand(INSERER_SQL, Me.DataSourceConnection)
				Me.Session.BindToTransaction(cmd)
				AddParamToCommand(cmd, "TITRE", OracleDbType.Varchar2, .Titre)
				AddParamToCommand(cmd, "NOREGLE", OracleDbType.Varchar2, .NoRegle)
				AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, .IdRecueil)
				' This output parameter must be added before execution, or the returned ID has
				' nowhere to go.
				Dim parameter As New OracleParameter
				parameter.OracleDbType = OracleDbType.Int64
				parameter.ParameterName = "IDRETURN"
				parameter.Direction = ParameterDirection.Output
				cmd.Parameters.Add(parameter)

				cmd.ExecuteNonQuery()
				' The new ID is written back into the object passed in, so callers read it
				' from objRegles after the call. Parsing goes through the string form of the
				' output value.
				.Id = Int64.Parse(parameter.Value.ToString)
			End With

		Catch ex As Exception
			m_logger.[Error]("Erreur à l'exécution de la fonction SaveRecueilConservationRegles'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "SaveRecueilConservationRegles") & ex.Message, ex)
		Finally
			If Not cmd Is Nothing Then
				cmd.Dispose()
			End If
		End Try

	End Sub

	''' <summary>
	''' Supprimer un enregistrement de la table.
	''' </summary>
	''' <param name="recId"> L'ID de l'élément à supprimer. </param>
	Public Sub DeleteRecueilConservationRegles(recId As Long) Implements IRecueilConservationReglesDAL.DeleteRecueilConservationRegles
		Dim cmd As OracleCommand = Nothing
		Dim bLocalTransaction As Boolean
		' Delete manages its own transaction only when the session has none. Inside a caller's
		' transaction, commit and rollback are left to the caller.
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			bLocalTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			cmd = CreateOracleTextCommand(DELETE_SQL, Me.DataSourceConnection)
			Me.Session.BindToTransaction(cmd)
			AddParamToCommand(cmd, "Id", OracleDbType.Int64, recId)
			' Deleting an Id that does not exist affects no row and is not an error.
			cmd.ExecuteNonQuery()

			If bLocalTransaction Then
				Me.Session.CommitTransaction()
			End If
		Catch ex As Exception

			If bLocalTransaction Then
				' Only a transaction opened here is rolled back. An outer transaction is left
				' open for the caller to decide.
				Me.Session.RollbackTransaction()
			End If
			m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteRecueilConservationRegles'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DeleteRecueilConservationRegles") & ex.Message, ex)
		Finally
			If Not cmd Is Nothing Then
				cmd.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Looks up one rule of a collection by rule number, ignoring case and accents. Returns
	''' Nothing when no rule matches. The command is built outside the Try, so errors before
	''' execution are neither logged nor wrapped.
	''' </summary>
	Public Function GetIdRegleConservationRegleMinuscule(recueilID As Long, regleNumero As String) As RecueilConservationRegles Implements IRecueilConservationReglesDAL.GetIdRegleConservationRegleMinuscule

		Dim oReglesConservation As RecueilConservationRegles
		Dim objCmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		objCmd = New OracleCommand
		objCmd.CommandType = CommandType.Text
		objCmd.Connection = Me.DataSourceConnection
		Me.Session.BindToTransaction(objCmd)

		' The generic_m_ai sort is accent- and case-insensitive, so "r-12a" matches "R-12A".
		' The lower() on the column is applied before that comparison.
		objCmd.CommandText = FETCH_SQL & " WHERE NLSSORT(lower(noregle),'nls_sort = generic_m_ai') = NLSSORT(:regleNumero,'nls_sort = generic_m_ai') AND IDRECUEIL = :recueilID "
		AddParamToCommand(objCmd, "regleNumero", OracleDbType.Varchar2, regleNumero)
		AddParamToCommand(objCmd, "recueilID", OracleDbType.Int64, recueilID)

		Try
			' SingleRow makes the reader return at most one row, so if several rules match
			' only the first is used.
			reader = objCmd.ExecuteReader(CommandBehavior.SingleRow)

			If reader.Read() Then
				'Créer une nouvelle instance de la règle
				oReglesConservation = CreateInstanceFromDataReader(reader)
			End If
		Catch ex As RecordInexistantException
			' Rethrown unwrapped, unlike other errors.
			Throw
		Catch ex As Exception
			m_logger.[Error]("Erreur à l'exécution de la fonction 'GetIdRegleConservationRegleMinuscule'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetIdRegleConservationRegleMinuscule") & ex.Message, ex)
		Finally
			If Not reader Is Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
				reader.Dispose()
			End If
			If Not objCmd Is Nothing Then objCmd.Dispose()
		End Try

		Return oReglesConservation
	End Function

#End Region

	''' <summary>
	''' Créer un nouvel objet à partir de l'enregistrement courant dans le DataReader.
	''' </summary>
	''' <param name="objReader">Le DataReader (dont le Read a déjà été appelé) qui contient l'enregistrement à partir duquel on veut créer une instance.</param>
	''' <returns>Une nouvelle instance de l'objet RecueilConservationRegles.</returns>
	Private Function CreateInstanceFromDataReader(ByRef objReader As OracleDataReader) As RecueilConservationRegles

		Dim objRecueilConservationRegles As New RecueilConservationRegles

		With objReader
			' Column 0 is read without a null check, so ID is required to be non-null.
			' Ordinals 0 to 3 follow the column order of FETCH_SQL.
			objRecueilConservationRegles.Id = .GetInt64(0)

			If Not .IsDBNull(1) Then
				objRecueilConservationRegles.Titre = EncodeString(.GetString(1))
			End If
			If Not .IsDBNull(2) Then
				objRecueilConservationRegles.NoRegle = EncodeString(.GetString(2))
			End If
			' A null IDRECUEIL leaves IdRecueil at its default value.
			If Not .IsDBNull(3) Then
				objRecueilConservationRegles.IdRecueil = .GetInt64(3)
			End If
		End With

		Return objRecueilConservationRegles

	End Function

End Class
