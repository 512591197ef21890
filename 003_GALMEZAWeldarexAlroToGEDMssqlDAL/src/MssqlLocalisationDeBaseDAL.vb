' Maps rows of the SYGID_LOCALISATIONDEBASE table to LocalisationDeBase objects and back on SQL
' Server, using the connection and transaction held by the inherited Session. The insert, update
' and delete methods open and commit their own transaction only when the session has none.
' Otherwise they join the caller's transaction and leave commit or rollback to the caller. The
' read methods bind to whatever transaction is current and build objects through one shared mapper
' that reads columns by position, so every SELECT here must list its columns in the same fixed
' order. Failures are logged and rethrown as DALException, except a missing ID in the single-row
' lookup by ID, which reaches the caller as RecordInexistantException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Implements ILocalisationDeBaseDAL for SQL Server; all database access goes through Session,
''' inherited from MssqlObjetDAL.
''' </summary>
Public Class MssqlLocalisationDeBaseDAL
	Inherits MssqlObjetDAL
	Implements ILocalisationDeBaseDAL

	''' <summary>
	''' The {0} placeholder receives the failing method's name, and the caught exception's message
	''' is appended after the trailing colon and space, giving for example "...execute the
	''' 'SupprimerUneLocalisationDeBase' command on the Mssql data source: " followed by the SQL
	''' error text.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
	''' <summary>
	''' The column order here must match the ordinals 0 to 18 read by
	''' CreateLocDeBaseObjectFromDataReader; adding or reordering a column means changing the mapper
	''' and both inline SELECTs in step.
	''' </summary>
	Private Const SQLFETCHLOCALISATIONDEBASE As String = "SELECT IDLOCALISATIONDEBASE, IDCONVENTION, " + _
											"IDDOSSIERPHYSIQUE, DESCRIPTION, LOCAL, RANGEE, ETAGERE, " + _
											"TABLETTE, CLASSEUR, TIROIR, BOITE, MICROFILM, DISPOSITION, " + _
											"REFERENCE, IDDEPOT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR " + _
											"FROM SYGID_LOCALISATIONDEBASE"

	''' <summary>
	''' Shared by every instance of this class, so all of them log through the same logger.
	''' </summary>
	Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region "Proprietes privees"
	''' <summary>
	''' CType throws InvalidCastException if the session's connection object is not a SqlConnection.
	''' </summary>
	Private ReadOnly Property ConnexionMssql As SqlConnection
		Get
			Return CType(Session.Connection, SqlConnection)
		End Get
	End Property

#End Region

#Region "Proprietes Protected"

	''' <summary>
	''' Inserer une localisation dans la base de données
	''' </summary>
	''' <param name="NewLocalisationDeBase">Nouvelle localisation de base</param>
	''' <remarks></remarks>
	Sub InsererUneLocalisationDeBase(ByVal NewLocalisationDeBase As LocalisationDeBase) Implements ILocalisationDeBaseDAL.InsererUneLocalisationDeBase
		Dim cmd As SqlCommand = Nothing
		' True only when this method began the transaction itself; despite the name, the flag
		' controls the commit as well as the rollback.
		Dim shouldRollbackOnException As Boolean

		' With no open transaction, the insert gets its own, so the identity read back and the row
		' are committed together.
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			shouldRollbackOnException = True
			Me.Session.BeginTransaction()
		End If

		Try

			cmd = New SqlCommand

			cmd.CommandType = CommandType.Text
			cmd.Connection = Me.ConnexionMssql
			' Enlists the command in the session's current transaction, whether it was just begun
			' here or opened earlier by the caller.
			Me.Session.BindToTransaction(cmd)

			' SCOPE_IDENTITY() returns the identity generated by this INSERT in the current scope
			' and puts it into the output parameter @Id within the same batch.
			cmd.CommandText = "INSERT INTO SYGID_LOCALISATIONDEBASE (" + _
			"IDCONVENTION, " + _
			"IDDOSSIERPHYSIQUE, " + _
			"DESCRIPTION, " + _
			"LOCAL, " + _
			"RANGEE, " + _
			"ETAGERE, " + _
			"TABLETTE, " + _
			"CLASSEUR, " + _
			"TIROIR, " + _
			"BOITE, " + _
			"MICROFILM, " + _
			"DISPOSITION, " + _
			"REFERENCE, " + _
			"IDDEPOT, " + _
			"CREELE, " + _
			"CREEPAR, " + _
			"MODIFIELE, " + _
			"MODIFIEPAR)" + _
			"  " + _
			"VALUES (" + _
			"@idConvention, " + _
			"@idDosPhys, " + _
			"@description, " + _
			"@local, " + _
			"@rangee, " + _
			"@etagere, " + _
			"@tablette, " + _
			"@classeur, " + _
			"@tiroir, " + _
			"@boite, " + _
			"@microfilm, " + _
			"@disposition, " + _
			"@reference, " + _
			"@idDepot, " + _
			"@Creele, " + _
			"@CreePar, " + _
			"@Modifiele, " + _
			"@ModifiePar" + _
			")  " + _
			"SET @Id = SCOPE_IDENTITY()"

			With NewLocalisationDeBase
				' Ajouter tous les paramètres......
				MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, .IdConvention)
				MssqlCommun.AddParamToCommand(cmd, "idDosPhys", SqlDbType.BigInt, .IdDossierPhysique)
				MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
				MssqlCommun.AddParamToCommand(cmd, "local", SqlDbType.VarChar, .Local)
				MssqlCommun.AddParamToCommand(cmd, "rangee", SqlDbType.VarChar, .Rangee)
				MssqlCommun.AddParamToCommand(cmd, "etagere", SqlDbType.VarChar, .Etagere)
				MssqlCommun.AddParamToCommand(cmd, "tablette", SqlDbType.VarChar, .Tablette)
				MssqlCommun.AddParamToCommand(cmd, "classeur", SqlDbType.VarChar, .Classeur)
				MssqlCommun.AddParamToCommand(cmd, "tiroir", SqlDbType.VarChar, .Tiroir)
				MssqlCommun.AddParamToCommand(cmd, "boite", SqlDbType.VarChar, .Boite)
				MssqlCommun.AddParamToCommand(cmd, "microfilm", SqlDbType.VarChar, .MicroFilm)
				MssqlCommun.AddParamToCommand(cmd, "disposition", SqlDbType.VarChar, .Disposition)
				MssqlCommun.AddParamToCommand(cmd, "reference", SqlDbType.VarChar, .Reference)

				' A depot ID of zero is stored as NULL, so IdDepot 0 writes NULL while 42 writes
				' 42; CreateLocDeBaseObjectFromDataReader skips a NULL IDDEPOT on the way back.
				If CStr(.IdDepot) = "0" Then
					MssqlCommun.AddParamToCommand(cmd, "idDepot", SqlDbType.BigInt, DBNull.Value)
				Else
					MssqlCommun.AddParamToCommand(cmd, "idDepot", SqlDbType.BigInt, .IdDepot)
				End If

				' Must run before the four audit parameters below are added, because they read
				' CreerLe, CreerPar, ModifieLe and ModifiePar from the object after this call.
				.ModifyDateCreeUserProperties()
				MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
				MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
				MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
				MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

			End With

			' Declared as an output parameter so that ExecuteNonQuery fills its Value with the new
			' identity.
			Dim spID As New SqlParameter("@Id", SqlDbType.BigInt)
			spID.Direction = ParameterDirection.Output
			cmd.Parameters.Add(spID)

			cmd.ExecuteNonQuery()

			' Writes the generated key back onto the caller's object, so the caller can use the ID
			' right after the insert without reading the row again.
			NewLocalisationDeBase.IdLocalisationDeBase = CLng(spID.Value)

			' A caller-owned transaction is left open here; only a transaction started by this
			' method is committed.
			If shouldRollbackOnException Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception

			' Rolls back only a transaction this method began; a caller's transaction stays open
			' for the caller to decide.
			If shouldRollbackOnException Then
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneLocalisationDeBase' ", ex)

			' The original exception is kept as InnerException, so the SQL error details survive
			' the wrapping.
			Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneLocalisationDeBase") + ex.Message, ex)

		Finally

			' cmd stays Nothing if the SqlCommand constructor itself threw, hence the check before
			' disposing.
			If cmd IsNot Nothing Then

				cmd.Dispose()

			End If

		End Try
	End Sub

	''' <summary>
	''' Méthode qui permet de mettre à jour une localisation de base pour un dossier
	''' électronique
	''' </summary>
	''' <param name="oLocalisationDeBase">La localisatio de base</param>
	''' <remarks></remarks>
	Sub MettreAJourUneLocalisationDeBase(ByVal oLocalisationDeBase As LocalisationDeBase) Implements ILocalisationDeBaseDAL.MettreAJourUneLocalisationDeBase
		Dim cmd As SqlCommand = Nothing
		Dim shouldRollbackOnException As Boolean

		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			shouldRollbackOnException = True
			Me.Session.BeginTransaction()
		End If

		Try
			cmd = New SqlCommand

			cmd.CommandType = CommandType.Text
			cmd.Connection = Me.ConnexionMssql
			Me.Session.BindToTransaction(cmd)


			' CREELE and CREEPAR are left out of the SET list, so an update keeps the original
			' creation date and author and changes only the modification audit columns.
			cmd.CommandText = "UPDATE SYGID_LOCALISATIONDEBASE SET " + _
				"IDCONVENTION = @idConvention, " + _
				"IDDOSSIERPHYSIQUE = @idDosPhys, " + _
				"DESCRIPTION = @description, " + _
				"LOCAL = @local, " + _
				"RANGEE = @rangee, " + _
				"ETAGERE = @etagere, " + _
				"TABLETTE = @tablette, " + _
				"CLASSEUR = @classeur, " + _
				"TIROIR = @tiroir, " + _
				"BOITE = @boite, " + _
				"MICROFILM = @microfilm, " + _
				"DISPOSITION = @disposition, " + _
				"REFERENCE = @reference, " + _
				"IDDEPOT = @idDepot, " + _
				"MODIFIELE=@Modifiele, " + _
				"MODIFIEPAR=@ModifiePar " + _
				"WHERE IDLOCALISATIONDEBASE = @idLocDeBase"

			With oLocalisationDeBase
				' Ajouter tous les paramètres......
				MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, .IdConvention)
				MssqlCommun.AddParamToCommand(cmd, "idDosPhys", SqlDbType.BigInt, .IdDossierPhysique)
				MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
				MssqlCommun.AddParamToCommand(cmd, "local", SqlDbType.VarChar, .Local)
				MssqlCommun.AddParamToCommand(cmd, "rangee", SqlDbType.VarChar, .Rangee)
				MssqlCommun.AddParamToCommand(cmd, "etagere", SqlDbType.VarChar, .Etagere)
				MssqlCommun.AddParamToCommand(cmd, "tablette", SqlDbType.VarChar, .Tablette)
				MssqlCommun.AddParamToCommand(cmd, "classeur", SqlDbType.VarChar, .Classeur)
				MssqlCommun.AddParamToCommand(cmd, "tiroir", SqlDbType.VarChar, .Tiroir)
				MssqlCommun.AddParamToCommand(cmd, "boite", SqlDbType.VarChar, .Boite)
				MssqlCommun.AddParamToCommand(cmd, "microfilm", SqlDbType.VarChar, .MicroFilm)
				MssqlCommun.AddParamToCommand(cmd, "disposition", SqlDbType.VarChar, .Disposition)
				MssqlCommun.AddParamToCommand(cmd, "reference", SqlDbType.VarChar, .Reference)

				If CStr(.IdDepot) = "0" Then
					MssqlCommun.AddParamToCommand(cmd, "idDepot", SqlDbType.BigInt, DBNull.Value)
				Else
					MssqlCommun.AddParamToCommand(cmd, "idDepot", SqlDbType.BigInt, .IdDepot)
				End If

				' Runs before ModifieLe and ModifiePar are read into parameters, so those
				' parameters carry whatever values this call sets on the object.
				.ModifyDateModifUserProperties()
				MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
				MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

				' The row to change is chosen by the object's own IdLocalisationDeBase; if no row
				' has that ID, the UPDATE affects zero rows and no error is raised, since the row
				' count is not checked.
				MssqlCommun.AddParamToCommand(cmd, "idLocDeBase", SqlDbType.BigInt, .IdLocalisationDeBase)

			End With

			' The return value of ExecuteNonQuery is ignored, so success only means the statement
			' ran without a SQL error.
			cmd.ExecuteNonQuery()

			If shouldRollbackOnException Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception

			If shouldRollbackOnException Then
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneLocalisationDeBase'", ex)

			Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneLocalisationDeBase") + ex.Message, ex)

		Finally

			If cmd IsNot Nothing Then

				cmd.Dispose()

			End If

		End Try
	End Sub

	''' <summary>
	''' Obtenir une LocalisationDeBase basé sur son Identifiant
	''' </summary>
	''' <param name="idLocalisationDeBase">L'identifiante unique de l'objet LocalisationDeBase</param>
	''' <returns>oLocalisationDeBase</returns>
	''' <remarks></remarks>
	Public Function ObtenirUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) As LocalisationDeBase Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBase
		' Stays Nothing only if a later step throws; in the not-found case the method throws
		' instead of returning Nothing.
		Dim oLocalisationDeBase As LocalisationDeBase = Nothing
		' Open Reader
		Dim cmd As New SqlCommand
		Dim reader As SqlDataReader = Nothing

		cmd.CommandType = CommandType.Text
		cmd.Connection = Me.ConnexionMssql
		' Lets the read see uncommitted changes made earlier in the same session transaction, when
		' one is open.
		Me.Session.BindToTransaction(cmd)

		cmd.CommandText = "SELECT IDLOCALISATIONDEBASE, " + _
							"IDCONVENTION, " + _
							"IDDOSSIERPHYSIQUE, " + _
							"DESCRIPTION, " + _
							"LOCAL, " + _
							"RANGEE, " + _
							"ETAGERE, " + _
							"TABLETTE, " + _
							"CLASSEUR, " + _
							"TIROIR, " + _
							"BOITE, " + _
							"MICROFILM, " + _
							"DISPOSITION, " + _
							"REFERENCE, " + _
							"IDDEPOT, " + _
							"CREELE, " + _
							"CREEPAR, " + _
							"MODIFIELE, " + _
							"MODIFIEPAR " + _
							"FROM SYGID_LOCALISATIONDEBASE " + _
							"WHERE IDLOCALISATIONDEBASE = @idLocDeBase"

		' The parameter is added before the Try, so an exception here is not wrapped in
		' DALException.
		MssqlCommun.AddParamToCommand(cmd, "idLocDeBase", SqlDbType.BigInt, idLocalisationDeBase)

		Try

			' Execute Reader
			reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

			' Only the first row is read; IDLOCALISATIONDEBASE is expected to identify a single
			' row.
			If reader.Read() Then

				' Fetch Data
				oLocalisationDeBase = CreateLocDeBaseObjectFromDataReader(reader)

			Else

				' A missing ID is an error for this lookup, unlike
				' ObtenirUneLocalisationDeBaseSelonDosPhys, which returns Nothing when nothing
				' matches.
				Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" + CStr(idLocalisationDeBase) + " in table LocalisationDeBase.")

			End If

		Catch ex As RecordInexistantException

			' Rethrown as it is so the generic handler below does not turn a not-found case into a
			' DALException.
			Throw

		Catch ex As Exception

			m_logger.Error("Erreur à la lecture du SubdGroupe ID #" + CStr(idLocalisationDeBase))

			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBase") + ex.Message, ex)

		Finally

			If cmd IsNot Nothing Then

				cmd.Dispose()

			End If

			' Close reader
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				' Closing the reader releases the connection for the next command in the session.
				reader.Close()
			End If

		End Try

		Return oLocalisationDeBase
	End Function

	''' <summary>
	''' Obtenir la liste de toutes les localisations de base pour un dossier physique
	''' </summary>
	''' <returns>Une collection des localisations de base</returns>
	Function ObtenirUneLocalisationDeBaseList() As LocalisationDeBaseList Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBaseList
		' Returned empty, not Nothing, when the table has no rows.
		Dim locDeBaseListe As New LocalisationDeBaseList

		' Open Reader
		Dim cmd As New SqlCommand
		Dim reader As SqlDataReader = Nothing

		cmd.CommandType = CommandType.Text
		cmd.Connection = Me.ConnexionMssql
		Me.Session.BindToTransaction(cmd)

		' The shared SELECT has no WHERE clause, so every row in the table is returned, in
		' whatever order the server yields without an ORDER BY.
		cmd.CommandText = SQLFETCHLOCALISATIONDEBASE

		Try

			' Execute Reader
			reader = cmd.ExecuteReader()

			' Each row becomes a new object through the same mapper used by the single-row
			' lookups.
			While reader.Read()

				' Fetch Data
				locDeBaseListe.Add(CreateLocDeBaseObjectFromDataReader(reader))

			End While

		Catch ex As Exception

			' No ID is available to log here, so the message ends at the # sign and the exception
			' object is not passed to the logger.
			m_logger.Error("Erreur à la lecture du SubdGroupe ID #")

			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBaseList") + ex.Message, ex)

		Finally

			If cmd IsNot Nothing Then

				cmd.Dispose()

			End If

			' Close reader
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
			End If

		End Try

		Return locDeBaseListe


	End Function

	''' <summary>
	''' Obtenir une LocalisationDeBase basée sur son Identifiant de dossier physique
	''' </summary>
	''' <param name="idDosPhysique">L'identifiante unique de l'objet LocalisationDeBase</param>
	''' <returns>oLocalisationDeBase</returns>
	Public Function ObtenirUneLocalisationDeBaseSelonDosPhys(ByVal idDosPhysique As Long) As LocalisationDeBase Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBaseSelonDosPhys
		' Returned as Nothing when no row has the given physical folder ID.
		Dim oLocalisationDeBase As LocalisationDeBase = Nothing

		' Open Reader
		Dim cmd As New SqlCommand
		Dim reader As SqlDataReader = Nothing

		cmd.CommandType = CommandType.Text
		cmd.Connection = Me.ConnexionMssql
		Me.Session.BindToTransaction(cmd)

		cmd.CommandText = "SELECT IDLOCALISATIONDEBASE, " + _
							"IDCONVENTION, " + _
							"IDDOSSIERPHYSIQUE, " + _
							"DESCRIPTION, " + _
							"LOCAL, " + _
							"RANGEE, " + _
							"ETAGERE, " + _
							"TABLETTE, " + _
							"CLASSEUR, " + _
							"TIROIR, " + _
							"BOITE, " + _
							"MICROFILM, " + _
							"DISPOSITION, " + _
							"REFERENCE, " + _
							"IDDEPOT, " + _
							"CREELE, " + _
							"CREEPAR, " + _
							"MODIFIELE, " + _
							"MODIFIEPAR " + _
							"FROM SYGID_LOCALISATIONDEBASE " + _
							"WHERE IDDOSSIERPHYSIQUE = @idDosPhysique"

		' The physical folder ID is passed as a BigInt parameter rather than concatenated into the
		' SQL text.
		MssqlCommun.AddParamToCommand(cmd, "idDosPhysique", SqlDbType.BigInt, idDosPhysique)

		Try

			' Execute Reader
			reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

			' verify at least one row to read if no return nothing
			If reader.Read() Then

				' Fetch Data
				oLocalisationDeBase = CreateLocDeBaseObjectFromDataReader(reader)

			Else
				' No match is logged at Info level and is not an error; callers must test the
				' result for Nothing.
				m_logger.Info("Aucun enregistrement ne correspond au LocalisationDeBase avec le ID Dossier physique #" + CStr(idDosPhysique))
			End If

		Catch ex As Exception

			m_logger.Error("Erreur à la lecture du Dossier physique ID #" + CStr(idDosPhysique))

			Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBase") + ex.Message, ex)

		Finally

			If cmd IsNot Nothing Then

				cmd.Dispose()

			End If

			' Close reader
			If reader IsNot Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
			End If

		End Try

		Return oLocalisationDeBase

	End Function

	''' <summary>
	''' Supprimer une localisation de base dont le dossier physique a été supprimer
	''' </summary>
	''' <param name="idLocalisationDeBase">Identifiant de la localisation de base</param>
	''' <remarks></remarks>
	Sub SupprimerUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) Implements ILocalisationDeBaseDAL.SupprimerUneLocalisationDeBase
		Dim cmd As SqlCommand = Nothing
		Dim shouldRollbackOnException As Boolean

		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			shouldRollbackOnException = True
			Me.Session.BeginTransaction()
		End If

		Try
			cmd = New SqlCommand

			cmd.CommandType = CommandType.Text
			cmd.Connection = Me.ConnexionMssql
			Me.Session.BindToTransaction(cmd)

			' Deleting an ID that does not exist affects zero rows and raises no error, since the
			' row count is ignored.
			cmd.CommandText = "DELETE SYGID_LOCALISATIONDEBASE WHERE IDLOCALISATIONDEBASE = @idLocDeBase"

			' The delete is keyed only on IDLOCALISATIONDEBASE, so the caller must pass the ID of
			' a row already stored.
			MssqlCommun.AddParamToCommand(cmd, "idLocDeBase", SqlDbType.BigInt, idLocalisationDeBase)

			cmd.ExecuteNonQuery()

			' As in the insert and update, only a transaction begun inside this method is
			' committed here.
			If shouldRollbackOnException Then
				Me.Session.CommitTransaction()
			End If

		Catch ex As Exception
			If shouldRollbackOnException Then
				Me.Session.RollbackTransaction()
			End If

			m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUneLocalisationDeBase'", ex)

			Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUneLocalisationDeBase") + ex.Message, ex)

		Finally

			If cmd IsNot Nothing Then
				cmd.Dispose()
			End If

		End Try
	End Sub

#End Region

#Region "Methodes privees"
	''' <summary>
	''' Créer un objet LocalisationDeBase
	''' </summary>
	''' <param name="objReader">Curseur sur le résultat de la requête original</param>
	''' <returns>Objet LoclaisationDeBase</returns>
	Private Function CreateLocDeBaseObjectFromDataReader(ByRef objReader As SqlDataReader) As LocalisationDeBase
		' Nouvelle instance de l'objet
		Dim objLocDeBase As New LocalisationDeBase
		' Reads columns by position, not by name, so it works only with SELECTs that list the
		' nineteen columns in the order of SQLFETCHLOCALISATIONDEBASE.
		With objReader
			' A NULL column leaves the property at the value given by the LocalisationDeBase
			' constructor, so NULL and that default cannot be told apart afterwards.
			If Not .IsDBNull(0) Then objLocDeBase.IdLocalisationDeBase = .GetInt64(0)
			If Not .IsDBNull(1) Then objLocDeBase.IdConvention = .GetInt64(1)
			If Not .IsDBNull(2) Then objLocDeBase.IdDossierPhysique = .GetInt64(2)
			' Every text column passes through BaseDAL.EncodeString before it reaches the object;
			' numeric IDs and dates are copied as read.
			If Not .IsDBNull(3) Then objLocDeBase.Description = BaseDAL.EncodeString(.GetString(3))
			If Not .IsDBNull(4) Then objLocDeBase.Local = BaseDAL.EncodeString(.GetString(4))
			If Not .IsDBNull(5) Then objLocDeBase.Rangee = BaseDAL.EncodeString(.GetString(5))
			If Not .IsDBNull(6) Then objLocDeBase.Etagere = BaseDAL.EncodeString(.GetString(6))
			If Not .IsDBNull(7) Then objLocDeBase.Tablette = BaseDAL.EncodeString(.GetString(7))
			If Not .IsDBNull(8) Then objLocDeBase.Classeur = BaseDAL.EncodeString(.GetString(8))
			If Not .IsDBNull(9) Then objLocDeBase.Tiroir = BaseDAL.EncodeString(.GetString(9))
			If Not .IsDBNull(10) Then objLocDeBase.Boite = BaseDAL.EncodeString(.GetString(10))
			If Not .IsDBNull(11) Then objLocDeBase.MicroFilm = BaseDAL.EncodeString(.GetString(11))
			If Not .IsDBNull(12) Then objLocDeBase.Disposition = BaseDAL.EncodeString(.GetString(12))
			If Not .IsDBNull(13) Then objLocDeBase.Reference = BaseDAL.EncodeString(.GetString(13))
			' GetInt64 requires IDDEPOT to be a bigint column; a NULL, which the insert and update
			' write for a depot ID of zero, skips the assignment.
			If Not .IsDBNull(14) Then objLocDeBase.IdDepot = .GetInt64(14)
			' The creation date is read back as stored, so it reflects the value set at insert
			' time and never changed by MettreAJourUneLocalisationDeBase.
			If Not .IsDBNull(15) Then objLocDeBase.CreerLe = .GetDateTime(15)
			If Not .IsDBNull(16) Then objLocDeBase.CreerPar = BaseDAL.EncodeString(.GetString(16))
			If Not .IsDBNull(17) Then objLocDeBase.ModifieLe = .GetDateTime(17)
			' The last ordinal, 18, matches MODIFIEPAR, the final column in every SELECT this
			' class runs.
			If Not .IsDBNull(18) Then objLocDeBase.ModifiePar = BaseDAL.EncodeString(.GetString(18))


		End With

		' Donner l'objet en retour
		Return objLocDeBase
	End Function


#End Region

End Class
