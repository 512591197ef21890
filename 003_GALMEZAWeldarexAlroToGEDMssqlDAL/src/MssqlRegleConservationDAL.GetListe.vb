' Reads conservation rules from the REGLECONSERVATION table on SQL Server and turns each row into
' an entry of a RegleConservationList. Both functions share one SELECT constant and follow the
' same steps: build a text command on the DAL's connection, bind it to the session transaction,
' execute a reader, and map each row through CreateRegleConservationFromDataReader. Any failure is
' logged and rethrown as a DALException. The command and reader are released in Finally.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Imports System.Data.SqlClient


Partial Public Class MssqlRegleConservationDAL
	Inherits MssqlObjetDAL
	Implements IRegleConservationDAL


#Region " Constantes "

	''' <summary>
	''' Filled with the failing function's name through {0}, and the caught exception's message is
	''' appended after the trailing space.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

	'***** REGLE_CONSERVATION *****'
	Private Const SQLFETCHREGLE As String = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI , R.TITRERECUEIL, R.RECUEILMANUEL, R.IDRECUEIL, R.IDREGLERECUEIL " & _
																 " FROM REGLECONSERVATION As R "

#End Region
#Region " Variables "

#End Region


	''' <summary>
	''' Returns the rules matching one criterion. idCriteria is the key to filter on, and criteria
	''' picks the column: IdRegleRecueil, IdRecueil, or IDCONVENTION. The value is always sent as a
	''' BigInt parameter rather than concatenated into the SQL.
	''' </summary>
	Public Function GetListeRegleConservationByCriteria(idCriteria As Long, criteria As RegleConservationList.Critere) As RegleConservationList Implements IRegleConservationDAL.GetListeRegleConservationByCriteria
		Dim listRegleConservation As New RegleConservationList
		Dim dataSourceCommand As SqlCommand = New SqlCommand
		Dim regleConservationReader As SqlDataReader = Nothing

		dataSourceCommand.CommandType = CommandType.Text
		dataSourceCommand.Connection = Me.DataSourceConnection
		' A command run on a connection with an open local transaction must carry that
		' transaction, so binding happens before execution.
		Me.Session.BindToTransaction(dataSourceCommand)

		' There is no Else branch. Any other criteria value leaves CommandText unset, so
		' ExecuteReader fails and the caller receives a DALException.
		Select Case criteria
			Case RegleConservationList.Critere.RegleRecueil
				dataSourceCommand.CommandText = SQLFETCHREGLE & " WHERE IdRegleRecueil = @IdRegleRecueil"
				MssqlCommun.AddParamToCommand(dataSourceCommand, "IdRegleRecueil", SqlDbType.BigInt, idCriteria)
			Case RegleConservationList.Critere.RecueilConservation
				dataSourceCommand.CommandText = SQLFETCHREGLE & " WHERE IdRecueil = @IdRecueil"
				MssqlCommun.AddParamToCommand(dataSourceCommand, "IdRecueil", SqlDbType.BigInt, idCriteria)
			Case RegleConservationList.Critere.Convention
				' Only non-specific rules are kept. For example, idCriteria 12 returns rules of
				' convention 12 whose SPECIFIQUE column holds '0'.
				dataSourceCommand.CommandText = SQLFETCHREGLE & " WHERE IDCONVENTION = @IdConvention AND SPECIFIQUE = '0'"
				MssqlCommun.AddParamToCommand(dataSourceCommand, "IdConvention", SqlDbType.BigInt, idCriteria)
		End Select

		Try
			regleConservationReader = dataSourceCommand.ExecuteReader

			' An empty result skips the loop and returns an empty list, not Nothing.
			While regleConservationReader.Read()
				listRegleConservation.Add(Me.CreateRegleConservationFromDataReader(regleConservationReader))
			End While
		Catch ex As Exception
			' The error is logged before wrapping, so the original stack trace is recorded even if
			' the caller discards the DALException.
			m_logger.Error("Erreur à l'exécution de la fonction 'GetListeRegleConservationByCriteria'", ex)

			' The original exception is kept as InnerException, and its message is also appended
			' to the formatted text.
			Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetListeRegleConservationByCriteria") & ex.Message, ex)
		Finally
			' Runs on both success and failure. The reader is closed only if it was opened and is
			' still open.
			If dataSourceCommand IsNot Nothing Then
				dataSourceCommand.Dispose()
			End If
			If regleConservationReader IsNot Nothing Then
				If Not regleConservationReader.IsClosed Then regleConservationReader.Close()
			End If
		End Try

		Return listRegleConservation
	End Function

	''' <summary>
	''' Appends no WHERE clause, so it returns every row of REGLECONSERVATION, whatever its
	''' IDCONVENTION or SPECIFIQUE value.
	''' </summary>
	Public Function GetListeRegleConservationSansConvention() As RegleConservationList Implements IRegleConservationDAL.GetListeRegleConservationSansConvention
		Dim listRegleConservation As New RegleConservationList
		Dim dataSourceCommand As SqlCommand = New SqlCommand
		Dim regleConservationReader As SqlDataReader = Nothing

		dataSourceCommand.CommandType = CommandType.Text
		dataSourceCommand.Connection = Me.DataSourceConnection

		Me.Session.BindToTransaction(dataSourceCommand)

		' Uses the shared SELECT unchanged, with no parameters added.
		dataSourceCommand.CommandText = SQLFETCHREGLE

		Try
			regleConservationReader = dataSourceCommand.ExecuteReader

			While regleConservationReader.Read()
				listRegleConservation.Add(Me.CreateRegleConservationFromDataReader(regleConservationReader))
			End While
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetRegleConservationListSanConvention'", ex)

			' Wrapped the same way as the criteria version, with the function name placed in the
			' ERRORMESSAGE format.
			Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetRegleConservationListSansConvention") & ex.Message, ex)
		Finally
			If dataSourceCommand IsNot Nothing Then
				dataSourceCommand.Dispose()
			End If
			If regleConservationReader IsNot Nothing Then
				If Not regleConservationReader.IsClosed Then regleConservationReader.Close()
			End If
		End Try

		' The list is returned only after Finally has released the command and reader.
		Return listRegleConservation
	End Function

End Class
