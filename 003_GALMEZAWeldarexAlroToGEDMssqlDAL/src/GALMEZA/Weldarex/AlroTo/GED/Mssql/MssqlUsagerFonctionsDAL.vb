' Reads and writes rows of PGDOC_USAGERFONCTIONS through SQL Server text commands, mapping them to
' and from UsagerFonctions objects for the IUsagerFonctionsDAL contract. Every command runs on the
' connection held by the inherited Session, and each is passed to the session's BindToTransaction
' before it executes. The create and update methods start, commit and roll back a transaction only
' when the session has none open, so a caller can group several calls in one transaction of its
' own. Both fetch methods build their SELECT from one shared column list and turn each row into an
' object through CreateProfileFromDataReader. The delete path runs its command through
' MyTableConfiguration.Handler, which logs the failure and wraps it.
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.VisualBasic
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql

	''' <summary>
	''' Repository pour la classe UsagerFonctions
	''' </summary>
	Public Class MssqlUsagerFonctionsDAL
		Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
		Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IUsagerFonctionsDAL

#Region " Constantes "
		''' <summary>
		''' The {0} placeholder takes a command name when the text is passed to String.Format.
		''' </summary>
		Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region


#Region " Propriétés dans la source: Tables, Vues et les StoredProcedures "
#Region " Constantes pour STP4I_INSERTUSAGERFONCTIONS"

		Private Const sqlInsertFonction As String = " INSERT INTO PGDOC_USAGERFONCTIONS (UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, ModifieLe, " _
													   + "ModifiePar, IdUniteAdministrative, Cd_Individu)  " _
													   + " VALUES (@UserName, @TitreFonction, @Email, @InactiveDate, @Creele, @CreePar, @Modifiele, @ModifiePar, @IdUniteAdministrative, @cd_individu)  " _
													   + " SET @Id = SCOPE_IDENTITY() "
#End Region

#Region " Constantes pour STP4U_UPDATEUSAGERFONCTIONS"

		''' <summary>
		''' UserName, CreeLe and CreePar are not in the SET list, so an update never changes who
		''' owns the row or its creation audit values.
		''' </summary>
		Private Const sqlUpdateFonction As String = " UPDATE PGDOC_USAGERFONCTIONS SET TitreFonction=@TitreFonction, Email=@Email, InactiveDate=@InactiveDate, " _
														+ " MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, IdUniteAdministrative=@IdUniteAdministrative, Cd_Individu = @cd_individu  " _
														+ " WHERE ID=@Id "
#End Region

#Region " Constantes pour STP4D_DELETEUSAGERFONCTIONS"

		Private Const sqlDeleteFonction As String = " DELETE PGDOC_USAGERFONCTIONS WHERE Id = @Id "
#End Region

#Region " Constantes pour STPSELECT_USAGERFONCTION, STPSELECT_USAGERFONCTIONSLIST"

		''' <summary>
		''' The column order here is what CreateProfileFromDataReader reads by ordinal, and callers
		''' append their own WHERE clause to this text.
		''' </summary>
		Private Const sqlFetchFonctions As String = " SELECT Id, UserName, TitreFonction, Email, InactiveDate, CreeLe, CreePar, ModifieLe," _
								  + " ModifiePar, IdUniteAdministrative, Cd_Individu " _
								  + " FROM PGDOC_USAGERFONCTIONS "

#End Region
#End Region

		Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

		''' <summary>
		''' DirectCast throws InvalidCastException if the session holds a connection that is not a
		''' SqlConnection.
		''' </summary>
		Private ReadOnly Property ConnexionMssql() As SqlConnection
			Get
				Return DirectCast(MyBase.Session.Connection, SqlConnection)
			End Get
		End Property

#Region " Methode utilisées dans Profils "

		'-- CreerUsagerFonctions
		''' <summary>
		''' Sauvegarder une nouvelle Fonction de l'usager
		''' </summary>
		''' <param name="NewUsagerFcts"></param>
		''' <remarks></remarks>
		Public Sub CreerUsagerFonctions(ByVal NewUsagerFcts As UsagerFonctions) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IUsagerFonctionsDAL.CreerUsagerFonctions

			' Set only when this call opens the transaction itself, so that commit and rollback
			' are left to the caller whenever a transaction already exists.
			Dim boolTransactionDemarree As Boolean

			Dim cmd As SqlCommand = Nothing

            If MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                boolTransactionDemarree = True

                ' From here on, a failure must roll this transaction back, which the Catch below
                ' does only when this flag is set.
                MyBase.Session.BeginTransaction()
            End If

			Try

				cmd = New SqlCommand

				cmd.CommandText = sqlInsertFonction
				cmd.CommandType = CommandType.Text
                cmd.Connection = DirectCast(MyBase.Session.Connection, SqlConnection)

                ' SqlClient refuses to run a command on a connection with an open transaction
                ' unless the command is enlisted in it, so this call must come before
                ' ExecuteNonQuery.
                MyBase.Session.BindToTransaction(cmd)


                With NewUsagerFcts

                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "UserName", SqlDbType.NVarChar, .UserName)
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "TitreFonction", SqlDbType.NVarChar, .TitreFonction)
					' In Visual Basic, comparing Nothing with String.Empty by = gives True, so
					' both a missing and an empty address are stored as NULL, and any other
					' address is stored in lower case.
					If .Email = String.Empty Then
                        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Email", SqlDbType.VarChar, DBNull.Value)
					Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Email", SqlDbType.VarChar, .Email.ToLower())
					End If

					' A Date literal holding only a time means that time on 1/1/0001, the default
					' Date value, so an unset inactive date is stored as NULL instead of that
					' date.
					If .InactiveDate = #12:00:00 AM# Then
                        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
					Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "InactiveDate", SqlDbType.DateTime, .InactiveDate)
                    End If
					' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are read, so
					' whatever it sets on the object is what gets written.
					.ModifyDateCreeUserProperties()
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "IdUniteAdministrative", SqlDbType.BigInt, .IDUniteAdministrative)
					If String.IsNullOrEmpty(.CodeIndividu) Then
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Cd_Individu", SqlDbType.VarChar, DBNull.Value)
					Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Cd_Individu", SqlDbType.VarChar, .CodeIndividu)
                    End If

                End With


				' Output parameter filled by the SET @Id = SCOPE_IDENTITY() at the end of the
				' batch.
				Dim prmReturnValue As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                prmReturnValue.Direction = ParameterDirection.Output
                cmd.Parameters.Add(prmReturnValue)

                cmd.ExecuteNonQuery()

                ' Copies the new identity back to the caller's object, so the caller can use the
                ' same instance for a later update or delete by Id.
                NewUsagerFcts.Id = CType(prmReturnValue.Value, Long)

                cmd.Dispose()

				If boolTransactionDemarree = True Then MyBase.Session.CommitTransaction()

            Catch ex As Exception

                m_logger.Error("Impossible d'ajouter la fonction à l'usager ", ex)

				If boolTransactionDemarree = True Then MyBase.Session.RollbackTransaction()

                ' The original exception is kept as the inner exception, and the rollback above
                ' has already run when this is thrown.
                Throw New Commun.DAL.DALException("Impossible d'ajouter la fonction à l'usager ", ex)
			Finally

				If cmd IsNot Nothing Then cmd.Dispose()

            End Try

		End Sub

		'-- MetterAjourUsagerFonctions
		''' <summary>
		''' Modification d'une Fonction de l'usager
		''' </summary>
		''' <param name="UsagerFcts"></param>
		''' <remarks></remarks>
		Public Sub MettreAJourUsagerFonctions(ByVal UsagerFcts As UsagerFonctions) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IUsagerFonctionsDAL.MettreAJourUsagerFonctions

			Dim boolTransactionDemarree As Boolean

			Dim cmd As SqlCommand = Nothing

			If MyBase.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
				boolTransactionDemarree = True

				MyBase.Session.BeginTransaction()
			End If

			Try

				cmd = New SqlCommand

				cmd.CommandText = sqlUpdateFonction
				cmd.CommandType = CommandType.Text
				cmd.Connection = DirectCast(MyBase.Session.Connection, SqlConnection)

				MyBase.Session.BindToTransaction(cmd)


				With UsagerFcts

					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "UserName", SqlDbType.NVarChar, .UserName)
					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "TitreFonction", SqlDbType.NVarChar, .TitreFonction)
					If .Email = String.Empty Then
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Email", SqlDbType.VarChar, DBNull.Value)
					Else
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Email", SqlDbType.VarChar, .Email.ToLower())
					End If

					' Same mappings as on insert: a missing or empty Email becomes NULL, and the
					' default Date becomes a NULL InactiveDate.
					If .InactiveDate = #12:00:00 AM# Then
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "InactiveDate", SqlDbType.DateTime, DBNull.Value)
					Else
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "InactiveDate", SqlDbType.DateTime, .InactiveDate)
					End If
					' Only the modification audit values are refreshed and sent here; the creation
					' values stay as they are in the row.
					.ModifyDateModifUserProperties()
					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "IdUniteAdministrative", SqlDbType.BigInt, .IDUniteAdministrative)
					If String.IsNullOrEmpty(.CodeIndividu) Then
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Cd_Individu", SqlDbType.VarChar, DBNull.Value)
					Else
						Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Cd_Individu", SqlDbType.VarChar, .CodeIndividu)
					End If

					' The WHERE clause matches on this value alone, so an Id with no row updates
					' nothing and raises no error.
					Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, .Id)


				End With

				cmd.ExecuteNonQuery()

                cmd.Dispose()

                If boolTransactionDemarree = True Then MyBase.Session.CommitTransaction()

            Catch ex As Exception

                m_logger.Error("Impossible d'ajouter la fonction à l'usager ", ex)

                If boolTransactionDemarree = True Then MyBase.Session.RollbackTransaction()

                Throw New Commun.DAL.DALException("Impossible d'ajouter la fonction à l'usager ", ex)
			Finally

				If cmd IsNot Nothing Then cmd.Dispose()

			End Try

		End Sub

		'-- DeleteUsagerFonctions
		''' <summary>
		''' Supprimer une fonction de l'Usager
		''' </summary>
		''' <param name="Id"></param>
		''' <remarks></remarks>
		Public Sub DeleteUsagerFonction(ByVal Id As Long) Implements IUsagerFonctionsDAL.DeleteUsagerFonction

			Dim cmd As SqlCommand = Nothing

			cmd = New SqlCommand

			cmd.CommandText = sqlDeleteFonction
			cmd.CommandType = CommandType.Text
            cmd.Connection = DirectCast(MyBase.Session.Connection, SqlConnection)

            MyBase.Session.BindToTransaction(cmd)

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, Id)

            Try
                ' AddressOf turns ExecuteNonQuery into a Throwable(Of Integer); the returned row
                ' count is discarded, so deleting an Id that does not exist passes silently. No
                ' transaction is started here, so the delete runs with whatever the session
                ' already has.
                MyTableConfiguration.Handler(Of Integer)(AddressOf cmd.ExecuteNonQuery, "DeleteUsagerFonctions")
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try

        End Sub


		'-- CanDeleteUsagerFonctions
		''' <summary>
		''' Vérifier si une Fonction de l'usager peut être supprimer (2 fonctions ou plus)
		''' </summary>
		''' <param name="Id">Fonction Id</param>
		''' <param name="canDelete">Peut être supprimer</param>
		''' <remarks></remarks>
		Private Sub CanDeleteUsagerFonction(ByVal Id As Long, ByRef canDelete As Boolean) Implements GED.DAL.IUsagerFonctionsDAL.CanDeleteUsagerFonction

			' Stays False on any path that does not reach the count test, including an Id that has
			' no row.
			canDelete = False

			Dim cmd As SqlCommand = New SqlCommand()

			Dim drUsagerFcts As SqlDataReader = Nothing

			cmd.CommandType = CommandType.Text
			cmd.Connection = Me.ConnexionMssql
			MyBase.Session.BindToTransaction(cmd)

			' Counts every row sharing the UserName of the given row. If the Id does not exist,
			' the subquery yields NULL, no row matches UserName = NULL, and the count is 0.
			cmd.CommandText = " SELECT COUNT(*) FROM PGDOC_USAGERFONCTIONS " _
							  + " WHERE UserName = (SELECT UserName FROM PGDOC_USAGERFONCTIONS WHERE Id = @Id) "

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, Id)

			Try

                Dim intTmp As Integer

                intTmp = CInt(cmd.ExecuteScalar)

				' Deletion is allowed only if the user keeps another function afterwards: two rows
				' give a count of 2 and True, one row gives 1 and False. The method is Private, so
				' it can only be reached through the IUsagerFonctionsDAL interface.
				If intTmp > 1 Then

					canDelete = True

				End If

            Catch ex As Exception

                m_logger.Error("Impossible de lire la liste des fonctions de l'usager ", ex)

				Throw New Commun.DAL.DALException("Impossible de lire la liste des fonctions de l'usager", ex)
			Finally

				If Not drUsagerFcts Is Nothing AndAlso Not drUsagerFcts.IsClosed Then
					drUsagerFcts.Close()
                    drUsagerFcts.Dispose()
                End If

				If cmd IsNot Nothing Then cmd.Dispose()

			End Try

		End Sub


        '-- FetchUsagerFonctionsList
        Public Function FetchUsagerFonctionsList(ByVal UserName As String, ByVal validInactiveDate As Boolean) As SortableBindingList(Of UsagerFonctions) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IUsagerFonctionsDAL.FetchUsagerFonctionsList

            Dim colUsagerFcts As UsagerFonctionsList = New UsagerFonctionsList

            Dim cmd As SqlCommand = New SqlCommand()

            Dim drUsagerFcts As SqlDataReader = Nothing

            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            MyBase.Session.BindToTransaction(cmd)

            ' The UserName parameter is added before the optional date filter is appended; that
            ' order is harmless because parameters are matched by name.
            cmd.CommandText = sqlFetchFonctions + " WHERE UserName = @UserName "

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "UserName", SqlDbType.VarChar, UserName)

            If validInactiveDate Then
                ' Keeps rows with no inactive date or one not yet past, compared with the server
                ' clock: a row whose inactive date is yesterday is dropped, and one whose date is
                ' tomorrow is kept.
                cmd.CommandText = cmd.CommandText & " AND" & " (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"
            End If

            Try

                drUsagerFcts = cmd.ExecuteReader()

                While drUsagerFcts.Read()
                    colUsagerFcts.Add(CreateProfileFromDataReader(drUsagerFcts))
                End While

            Catch ex As Exception

                m_logger.Error("Impossible de lire la liste des fonctions de l'usager ", ex)

                Throw New Commun.DAL.DALException("Impossible de lire la liste des fonctions de l'usager", ex)
            Finally

                If Not drUsagerFcts Is Nothing AndAlso Not drUsagerFcts.IsClosed Then
                    drUsagerFcts.Close()
                    drUsagerFcts.Dispose()
                End If

                If cmd IsNot Nothing Then cmd.Dispose()

            End Try

            ' An empty list, never Nothing, is returned when no row matches.
            Return colUsagerFcts

        End Function

#End Region

#Region " Methodes déclarées pour usagerprofiles spécifiques "

		'-- FetchUsagerProfile
		''' <summary>
		''' Retourner une Fonction de l'usager
		''' </summary>
		''' <param name="Id">Fonction Identificateur</param>
		''' <returns>UsagerFonctions</returns>
		''' <remarks></remarks>
        Public Function FetchUsagerFonction(ByVal Id As Long) As UsagerFonctions Implements IUsagerFonctionsDAL.FetchUsagerFonction

            Dim objUsagerFcts As UsagerFonctions = Nothing

            Dim cmd As SqlCommand = New SqlCommand()

            Dim drUsagerFcts As SqlDataReader = Nothing

            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            MyBase.Session.BindToTransaction(cmd)

            cmd.CommandText = sqlFetchFonctions + " WHERE Id = @Id "

            Commun.Mssql.MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, Id)

            Try

                ' SingleRow lets the provider stop after one row, because the WHERE on Id matches
                ' at most one.
                drUsagerFcts = cmd.ExecuteReader(CommandBehavior.SingleRow)

                If drUsagerFcts.Read() Then
                    objUsagerFcts = CreateProfileFromDataReader(drUsagerFcts)
                Else
					' A missing Id is reported as its own exception type, so callers can tell "not
					' found" apart from a data access failure.
					Throw New Commun.DAL.RecordInexistantException("Aucun enregistrement ne correspond à la fonction Usager ID #" & Id.ToString())
				End If

			Catch ex As Commun.DAL.RecordInexistantException

				' This catch must stay ahead of the general one; otherwise the not-found exception
				' would be logged and wrapped into a DALException.
				Throw
            Catch ex As Exception

                m_logger.Error("Impossible de lire la liste la fonction de l'usager ", ex)

                Throw New Commun.DAL.DALException("Impossible de lire la fonction de l'usager", ex)
            Finally

                If Not drUsagerFcts Is Nothing AndAlso Not drUsagerFcts.IsClosed Then
                    drUsagerFcts.Close()
                    drUsagerFcts.Dispose()
                End If

                If cmd IsNot Nothing Then cmd.Dispose()

            End Try

            Return objUsagerFcts

        End Function


		'--- CreateProfileFromDataReader
		''' <summary>
		''' Function typée qui ‘habille’ un datareader et retourne un usagerfonction
		''' </summary>
		''' <param name="objReader">un datareader </param>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function CreateProfileFromDataReader(ByRef objReader As SqlDataReader) As UsagerFonctions

			Dim objUsagerFcts As UsagerFonctions = New UsagerFonctions

			' Ordinals follow the column list of sqlFetchFonctions, so adding or reordering
			' columns there means changing every index here.
			With objReader

				' Id is read without a NULL test; every other column is checked, and a NULL leaves
				' the property at the value a new UsagerFonctions holds.
				objUsagerFcts.Id = .GetInt64(0)
				If Not .IsDBNull(1) Then objUsagerFcts.UserName = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
				If Not .IsDBNull(2) Then objUsagerFcts.TitreFonction = Commun.DAL.BaseDAL.EncodeString(.GetString(2))
				If Not .IsDBNull(3) Then objUsagerFcts.Email = Commun.DAL.BaseDAL.EncodeString(.GetString(3))
				' A NULL inactive date leaves the property unset, and the save methods write NULL
				' again when it equals the default Date.
				If Not .IsDBNull(4) Then objUsagerFcts.InactiveDate = .GetDateTime(4)
				If Not .IsDBNull(5) Then objUsagerFcts.CreerLe = .GetDateTime(5)
				If Not .IsDBNull(6) Then objUsagerFcts.CreerPar = Commun.DAL.BaseDAL.EncodeString(.GetString(6))
				If Not .IsDBNull(7) Then objUsagerFcts.ModifieLe = .GetDateTime(7)
				If Not .IsDBNull(8) Then objUsagerFcts.ModifiePar = Commun.DAL.BaseDAL.EncodeString(.GetString(8))
				If Not .IsDBNull(9) Then objUsagerFcts.IDUniteAdministrative = .GetInt64(9)
				If Not .IsDBNull(10) Then objUsagerFcts.CodeIndividu = Commun.DAL.BaseDAL.EncodeString(.GetString(10))
			End With

			Return objUsagerFcts

		End Function

#End Region
	End Class

	Public Class MyTableConfiguration

		Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

		''' <summary>
		''' Logs msg and the full exception text at Fatal level, then builds the wrapper message
		''' with no separator: msg "DeleteUsagerFonctions" and message "Timeout" give "The exception
		''' was thrown by DeleteUsagerFonctionsTimeout".
		''' </summary>
		Shared Function GetDALException(ByVal msg As String, ByVal ex As Exception) As Commun.DAL.DALException
			Dim loggingInst As Commun.Logger = Commun.LoggingManager.GetLogger()
            loggingInst.Fatal(msg + " " + ex.ToString())
			Return New Commun.DAL.DALException("The exception was thrown by " + msg + ex.Message, ex)
		End Function

        ''' <summary>
        ''' Runs the delegate and returns its result unchanged; any exception is logged at Error
        ''' level here, logged again at Fatal level inside GetDALException, and rethrown as a
        ''' DALException that keeps the original as its inner exception.
        ''' </summary>
        Public Shared Function Handler(Of T)(ByVal caller As Throwable(Of T), ByVal msg As String) As T

            Try
				Return caller.Invoke()
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Handler' de la classe 'MyTableConfiguration'", ex)
				Throw GetDALException(msg, ex)
			End Try

        End Function

    End Class

    ''' <summary>
    ''' A function with no arguments that returns T; Handler and the delete path resolve to this
    ''' declaration, because names in the enclosing namespace are found first.
    ''' </summary>
    Public Delegate Function Throwable(Of T)() As T

End Namespace

''' <summary>
''' Same signature but declared outside the namespace, so it is a separate delegate type, and an
''' instance of one cannot be passed where the other is expected.
''' </summary>
Public Delegate Function Throwable(Of T)() As T
