Imports GALMEZA.Weldarex.AlroTo.GED.Entity
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon

''' <summary>
''' Builds the report rows for one retention collection: one row per rule, with summary fields
''' taken from each rule's nested lookup.
''' </summary>
Public Class OraclePlanCollectionRulersReportEntityDAL : Inherits BaseDAL : Implements IPlanCollectionRulersReportEntity

#Region " Constantes "

	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
#End Region


	''' <summary>
	''' The LEFT OUTER JOIN yields one row with null RG columns for a collection without rules.
	''' </summary>
	Private Const SQLFETCH As String = "SELECT REC.ID, REC.NOM, REC.NoRecueil,RG.ID, RG.TITRE, RG.NOREGLE " &
									   "FROM RECUEILCONSERVATION REC LEFT OUTER JOIN RECUEILCONSERVATIONREGLES RG " &
									   "ON RG.IDRECUEIL = REC.ID"

	''' <summary>
	''' Le logger utilisé pour journaliser les erreurs
	''' </summary>
	Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

	''' <summary>
	''' Retourne l'objet de connexion à la source de données
	''' </summary>
	Private ReadOnly Property DataSourceConnection() As OracleConnection
		Get
			Return CType(Me.Session.Connection, OracleConnection)
		End Get
	End Property


	''' <summary>
	''' Only the recueil, type and code-range arguments shape this query. The other arguments,
	''' including objSession, are passed on to the per-row lookup, while this query runs on
	''' Me.Session.
	''' </summary>
	Public Function GetDataReport(recueil As Long, IDConvention As Long, objSession As DALSession, TypeReport As Char, deCode As String, aCode As String, includeRemarks As Boolean, includeCalender As Boolean, Remarque As String, processusActivite As Boolean) As SortableBindingList(Of PlanCollectionRulersReportEntity) Implements IPlanCollectionRulersReportEntity.GetDataReport
		Dim bIsTrf, bIntervalByObjet As Boolean
		Dim objReportEntityList As New SortableBindingList(Of PlanCollectionRulersReportEntity)
		Dim objCmd As OracleCommand = Nothing
		Dim reader As OracleDataReader = Nothing

		' Type "F" is handled as "N" with the printed-form flag set. TypeReport is ByVal, so
		' the caller's value is unchanged.
		If TypeReport = "F" Then
			TypeReport = "N"c
			bIsTrf = True
		End If

		objCmd = New OracleCommand
		objCmd.CommandType = CommandType.Text
		objCmd.Connection = Me.DataSourceConnection
		Me.Session.BindToTransaction(objCmd)

		objCmd.CommandText = SQLFETCH &
							" WHERE REC.ID =:recueil"

		AddParamToCommand(objCmd, "recueil", OracleDbType.Int64, recueil)

		' Same "TOUS" rule as in the rule list: either bound set to "TOUS" disables the range.
		' Because the range filters RG.NOREGLE, the null row of a collection without rules is
		' excluded whenever a range is given.
		If deCode <> "TOUS" AndAlso aCode <> "TOUS" Then
			objCmd.CommandText &= " and RG.NOREGLE between :deCode and :aCode"
			bIntervalByObjet = True
		End If

		If bIntervalByObjet Then
			AddParamToCommand(objCmd, "deCode", OracleDbType.Varchar2, deCode)
			AddParamToCommand(objCmd, "aCode", OracleDbType.Varchar2, aCode)
		End If

		' In ascending order Oracle sorts nulls last, so a row without a rule comes after the
		' numbered rules.
		objCmd.CommandText &= " ORDER BY RG.NOREGLE"

		Try
			reader = objCmd.ExecuteReader()
			While reader.Read()
				Dim oPlanCollectionRulersReportEntity As PlanCollectionRulersReportEntity
				' Each row triggers a further lookup for its rule while this reader is still
				' open.
				oPlanCollectionRulersReportEntity = CreateDataFromDataReader(objSession, reader, IDConvention, includeRemarks, bIsTrf, includeCalender, Remarque, processusActivite)
				objReportEntityList.Add(oPlanCollectionRulersReportEntity)
			End While

		Catch ex As Exception
			m_logger.[Error]("Erreur GetDataReport", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetDataRulersReport") & ex.Message, ex)
		Finally
			If Not objCmd Is Nothing Then
				objCmd.Dispose()
			End If
			If Not reader Is Nothing AndAlso Not reader.IsClosed Then
				reader.Close()
			End If
		End Try

		Return objReportEntityList
	End Function

	''' <summary>
	''' Créer un nouvel objet à partir de l'enregistrement courant dans le DataReader.
	''' </summary>
	''' <param name="objReader">Le DataReader (dont le Read a déjà été appelé) qui contient l'enregistrement à partir duquel on veut créer une instance.</param>
	''' <returns>Une nouvelle instance de l'objet PlanCollectionRulersReportEntity.</returns>
	Private Function CreateDataFromDataReader(objSession As DALSession, ByRef objReader As OracleDataReader, idConvention As Long, includeRemarks As Boolean, IsPrintedForm As Boolean, includeCalender As Boolean, Remarque As String, processusActivite As Boolean) As PlanCollectionRulersReportEntity
		Dim objReportEntity As New PlanCollectionRulersReportEntity

		With objReader
			'Lire l'enregistrement à partir du DataReader, et remplir l'objet avec les informations.
			If Not .IsDBNull(0) Then
				objReportEntity.RecueilID = .GetInt64(0)
			End If
			If Not .IsDBNull(4) Then
				' Ordinal 4 is RG.TITRE, the rule title. It is left unset when the row has no rule.
				objReportEntity.RegleTitre = EncodeString(.GetString(4))
			End If
			If Not .IsDBNull(2) Then
				objReportEntity.RegleRecueil = EncodeString(.GetString(2))
			End If
			If Not .IsDBNull(3) Then
				' For a row without a rule, RegleID keeps its default, and that default is
				' what the nested lookup receives.
				objReportEntity.RegleID = .GetInt64(3)
			End If
			If Not .IsDBNull(5) Then
				' Ordinal 5 is RG.NOREGLE. It is left unset when the row has no rule.
				objReportEntity.RegleNoRegleRecueil = EncodeString(.GetString(5))
			End If
			'le champs code conservation RECUEILCONSERVATION
			objReportEntity.RegleCode = objReportEntity.RegleNoRegleRecueil
			'set le champs regleID et on recupere les sous regles de l'RECUEILCONSERVATION 
			objReportEntity.LstRèglesConservations = PlanRulersReportEntity.GetDataCollectionRulersReport(idConvention, objSession, includeRemarks, IsPrintedForm, includeCalender, Remarque, processusActivite, objReportEntity.RegleID)

			'cas où la liste des règles n'est pas vide
			If objReportEntity.LstRèglesConservations.Count > 0 Then
				' Summary fields come from the first nested entry only. With an empty list
				' they keep their defaults.
				objReportEntity.RegleNumCalender = objReportEntity.LstRèglesConservations(0).RegleNumCalender
				objReportEntity.CodesClassificationTitre = objReportEntity.LstRèglesConservations(0).CodesClassificationTitre
				objReportEntity.CodesClassification = objReportEntity.LstRèglesConservations(0).CodesClassification
				objReportEntity.CodesClassificationRemarque = objReportEntity.LstRèglesConservations(0).CodesClassificationRemarque
				objReportEntity.RegleIsEssentiel = objReportEntity.LstRèglesConservations(0).RegleIsEssentiel
				objReportEntity.RegleIsConfidentiel = objReportEntity.LstRèglesConservations(0).RegleIsConfidentiel
				objReportEntity.RegleFLR = objReportEntity.LstRèglesConservations(0).RegleFLR
				objReportEntity.RegleRemarqueGenerale = objReportEntity.LstRèglesConservations(0).RegleRemarqueGenerale

			End If

		End With

		Return objReportEntity
	End Function


End Class
