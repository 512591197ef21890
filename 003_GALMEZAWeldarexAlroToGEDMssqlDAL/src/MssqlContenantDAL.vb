' Reads and writes container records in SQL Server, where each container is a row of
' SYGID_CONTENANT whose IDCONTENANT is the id of its OBJET row, which the base class manages.
' Reads build a SELECT that joins OBJET, the container table, the extended location and the depot.
' They add filters either inline or through small query objects passed as InjectCommand callbacks,
' and turn each row into a Contenant through CreateContainerFromDataReader, which may run further
' lookups for depot codes and general object data. Writes call the base class first (SaveObjet,
' UpdateObjet, DeleteObjet) and then touch the container table, with commands bound to the session
' transaction. nomColumns and propertyNames are kept in parallel order, and the reader relies on
' that same ordinal order.
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data.SqlClient

Public Class MssqlContenantDAL
	Inherits MssqlObjetDAL
	Implements IContenantDAL

	''' <summary>
	''' Signature for the callbacks passed to GenererEtExecuterSelectClause. Each one appends its
	''' WHERE text and adds the matching parameters after the SELECT is set and before the ORDER BY
	''' is added.
	''' </summary>
	Delegate Sub InjectCommand(ByVal aCommand As IDbCommand)

	''' <summary>
	''' {0} takes the name of the failing method, and the original exception message is appended
	''' after the colon, as DesassocierLocalisationDuContenant does.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

	Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Attributs"
  ''' <summary>
  ''' Filters by a single container id for ObtenirUnContenant and ObtenirUnContenantSupprime. The
  ''' two callbacks differ only in whether rows with Supprime = 'O' are excluded or are the only
  ''' ones matched.
  ''' </summary>
  Private Class Query
    Friend id As Long

    Public Sub New(ByVal id As Long)
      Me.id = id
    End Sub

    Public Sub ObtenirUnEntity(ByVal command As IDbCommand)
      ' Appended to the expanded select, so the C alias here must match the alias given to
      ' SYGID_CONTENANT in selectClause.
      command.CommandText += " WHERE " + MssqlContenantDAL.aliasContenant + ".IDCONTENANT = @idcontenant AND Supprime <> 'O' "
      Dim p As IDataParameter = command.CreateParameter()
      p.ParameterName = "idcontenant"
      p.Value = Me.id
      command.Parameters.Add(p)
    End Sub

    Public Sub ObtenirUnEntitySupprime(ByVal command As IDbCommand)
      ' Matches only flagged rows: a container whose Supprime is 'O' is found here and never by
      ' ObtenirUnEntity.
      command.CommandText += " WHERE " + MssqlContenantDAL.aliasContenant + ".IDCONTENANT = @idcontenant AND Supprime = 'O' "
      Dim p As IDataParameter = command.CreateParameter()
      p.ParameterName = "idcontenant"
      p.Value = Me.id
      command.Parameters.Add(p)
    End Sub

  End Class

	''' <summary>
	''' Filters by convention plus an optional security clause. The clause text comes from
	''' FormatUnitAdmSecurityString or is empty, and it is appended as-is after the deleted-flag
	''' condition, so it must begin with " AND".
	''' </summary>
	Private Class QueryList
		Private idconvention As Long
		Private strSecurUnitAdmGrantRead As String

		Public Sub New(ByVal idConvention As Long, ByVal strSecurUnitAdmGrantRead As String)
			Me.idconvention = idConvention
			Me.strSecurUnitAdmGrantRead = strSecurUnitAdmGrantRead
		End Sub

		Public Sub ObtenirList(ByVal command As IDbCommand)
			command.CommandText += " WHERE O.IDCONVENTION = @idconvention AND Supprime <> 'O' " + strSecurUnitAdmGrantRead
			Dim p As IDataParameter = command.CreateParameter()
			p.ParameterName = "idconvention"
			p.Value = Me.idconvention
			command.Parameters.Add(p)
		End Sub
	End Class

	Private Class QueryListType
		Private idconvention As Long
		Private type As Long

		Public Sub New(ByVal idConvention As Long, ByVal type As Long)
			Me.idconvention = idConvention
			Me.type = type
		End Sub

		Public Sub ObtenirList(ByVal command As IDbCommand)
			command.CommandText += " WHERE " + MssqlContenantDAL.aliasObjet + ".IDCONVENTION = @idconvention AND Supprime <> 'O' "
			Dim p As IDataParameter = command.CreateParameter()
			Dim p2 As New SqlParameter
			p.ParameterName = "idconvention"
			p.Value = Me.idconvention
			command.Parameters.Add(p)

			command.CommandText += " AND " + MssqlContenantDAL.aliasContenant + ".TYPECONTENU = @type"
			p2.ParameterName = "type"
			p2.Value = Me.type
			command.Parameters.Add(p2)
		End Sub
	End Class

	''' <summary>
	''' Table aliases used when building column lists and filters. They must stay equal to the
	''' aliases written in selectClause and selectClauseForDeposit (O, C, L, D); otherwise the
	''' generated SQL names tables that are not in the FROM clause.
	''' </summary>
	Private Shared aliasContenant As String = "C"
	Private Shared aliasObjet As String = "O"
	Private Shared aliasLocalisation As String = "L"
	Private Shared aliasDepot As String = "D"

	''' <summary>
	''' Container columns in the exact order CreateContainerFromDataReader reads them by ordinal (0
	''' to 18), and in the same order as propertyNames. CreerUnContenant pairs the two arrays by
	''' index, so adding or moving a column means changing both arrays and the reader together.
	''' </summary>
	Private nomColumns As String() = {"IDCONTENANT", "NOCONTENANT", "IDTYPEDECONTENANT", "TYPECONTENU", _
		"STATUT", "ETAT", "DISPOSITION", "DISPOSITIONPREVUE", "DATETRANSFERT", "DATEREELLE", _
		"DATEEXTREMES", "IDEXPEDITEUR", "CONFIDENTIEL", "CONSERVERHISTORIQUE", "IDSERIEDECONTENANTS", _
		"IDLOCALISATIONETENDUE", "CAPACITE", "ESPACEDISPONIBLE", "IDDEPOT"}

	''' <summary>
	''' Appended after the container columns, so the localisation CODE arrives at ordinal 19. The
	''' depot CODE follows at ordinal 20, but the reader does not read it and fills CodeDepot
	''' through a separate lookup instead.
	''' </summary>
	Private nomColumnsLocalisation As String() = {"CODE"}

	Private nomColumnsDepot As String() = {"CODE"}

	''' <summary>
	''' Contenant property names aligned by index with nomColumns: propertyNames(i) is written into
	''' column nomColumns(i). The insert skips index 0 because the id is taken from the OBJET row.
	''' </summary>
	Private propertyNames As String() = {"IdContenant", "NoContenant", "IdTypeDeContenant", _
	"TypeContenuCourant", "StatutCourant", "EtatCourant", "DispositionCourant", "DispositionPrevu", _
	"DateTransfert", "DateReelle", "DateExtreme", "IdExpediteur", "Confidentiel", _
	"ConserverHistorique", "IdSerieDeContenants", "IdLocalisationEtendue", "Capacite", "EspaceDisponible", "IdDepot"}

	''' <summary>
	''' Template whose {0} receives the comma-separated column list. Several methods assign the
	''' formatted result back to this instance field, so after the first read on an instance it
	''' holds the expanded text. Later String.Format calls find no placeholder and return that text
	''' unchanged.
	''' </summary>
	Private selectClause As String = _
		"SELECT {0} FROM OBJET O INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"

	''' <summary>
	''' Two SELECTs merged with UNION. The first reaches the depot through the extended location
	''' (L.IDDEPOT) and the second through the container's own C.IDDEPOT, so a container is found
	''' whichever way it is tied to the depot, and UNION drops rows that are identical in both
	''' halves. Both halves use the same parameter names, so one value serves both.
	''' FindContainersByDeposit edits this text by string replacement, so those exact fragments must
	''' stay as written.
	''' </summary>
	Private selectClauseForDeposit As String = _
		"SELECT C.IDCONTENANT, C.NOCONTENANT, C.IDTYPEDECONTENANT, C.TYPECONTENU, C.STATUT, C.ETAT, C.DISPOSITION, C.DISPOSITIONPREVUE, C.DATETRANSFERT, C.DATEREELLE, C.DATEEXTREMES, C.IDEXPEDITEUR, C.CONFIDENTIEL, C.CONSERVERHISTORIQUE, C.IDSERIEDECONTENANTS, C.IDLOCALISATIONETENDUE, C.CAPACITE, C.ESPACEDISPONIBLE, C.IDDEPOT, L.CODE, D.CODE FROM OBJET O INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT where O.SUPPRIME <> 'O'  AND lower(D.Code) like @textSearch AND O.IDCONVENTION = @IdConvention AND C.TYPECONTENU = @contentType " + _
		"UNION SELECT C.IDCONTENANT, C.NOCONTENANT, C.IDTYPEDECONTENANT, C.TYPECONTENU, C.STATUT, C.ETAT, C.DISPOSITION, C.DISPOSITIONPREVUE, C.DATETRANSFERT, C.DATEREELLE, C.DATEEXTREMES, C.IDEXPEDITEUR, C.CONFIDENTIEL, C.CONSERVERHISTORIQUE, C.IDSERIEDECONTENANTS, C.IDLOCALISATIONETENDUE, C.CAPACITE, C.ESPACEDISPONIBLE, C.IDDEPOT, L.CODE, D.CODE FROM OBJET O INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON C.IDDEPOT = D.IDDEPOT where O.SUPPRIME <> 'O'  AND lower(D.Code) like @textSearch AND O.IDCONVENTION = @IdConvention AND C.TYPECONTENU = @contentType"

	Private insertClause As String = _
		"INSERT INTO SYGID_CONTENANT ({0}) VALUES ({1})"
	Private updateClause As String = _
		"UPDATE SYGID_CONTENANT SET {0} WHERE IDCONTENANT = @idcontenant"
	Private selectCountClause As String = _
		"SELECT count(*) FROM OBJET O INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"
#End Region

	''' <summary>
	''' Connection of the current session, used by the methods that build a SqlCommand directly.
	''' </summary>
	Private ReadOnly Property ConnextionSQL As System.Data.SqlClient.SqlConnection
		Get
			Return Me.Session.Connection
		End Get
	End Property

	''' <summary>
	''' Shared read path. It builds the column list, expands selectClause and binds the command to
	''' the session transaction. It then lets the functor append its WHERE and parameters, and
	''' appends the ORDER BY last. Each row becomes a Contenant, with loadAllInfos passed through to
	''' the row mapper. Errors are logged and rethrown unchanged.
	''' </summary>
	Private Function GenererEtExecuterSelectClause(ByVal functor As InjectCommand, ByVal loadAllInfos As Boolean) As SortableBindingList(Of Contenant)
		Dim sbSelectColumnsClause As New Text.StringBuilder
		Dim selectCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "GenererEtExecuterSelectClause")
		Dim results As New SortableBindingList(Of Contenant)
		Dim reader As IDataReader = Nothing

		' Each column gets a trailing ", ", and TrimEnd on comma and space removes the last
		' separator, giving "C.IDCONTENANT, ..., L.CODE, D.CODE".
		For Each propertyName In nomColumns
			sbSelectColumnsClause.Append(aliasContenant + "." + propertyName + ", ")
		Next
		For Each propertyName In nomColumnsLocalisation
			sbSelectColumnsClause.Append(aliasLocalisation + "." + propertyName + ", ")
		Next
		For Each propertyName In nomColumnsDepot
			sbSelectColumnsClause.Append(aliasDepot + "." + propertyName + ", ")
		Next
		selectClause = String.Format(selectClause, sbSelectColumnsClause.ToString.TrimEnd(","c, " "c))
		selectCommand.CommandText = selectClause
		Me.Session.BindToTransaction(selectCommand)
		' The functor must run before the ORDER BY is appended, because its text starts with
		' WHERE.
		functor(selectCommand)
		selectCommand.CommandText += " Order by c.nocontenant "

		Try
			reader = selectCommand.ExecuteReader()
			While (reader.Read)
				results.Add(CreateContainerFromDataReader(reader, loadAllInfos))
			End While
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GenererEtExecuterSelectClause'", ex)
			Throw
		Finally
			If Not selectCommand Is Nothing Then
				selectCommand.Dispose()
			End If
			If Not reader Is Nothing Then
				If Not reader.IsClosed Then
					reader.Close()
				End If
			End If
		End Try
		Return results
	End Function

	''' <summary>
	''' Crée un nouveau contenant.
	''' </summary>
	''' <param name="unite">Contenant à créer.</param>
	Public Sub CreerUnContenant(ByVal unite As Contenant) Implements IContenantDAL.CreerUnContenant
		' The OBJET row is written first, and the insert below reuses unite.ID as the value of
		' IDCONTENANT.
		SaveObjet(unite)

		Dim creerUnContainerCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "CreerUnContenant")
		Dim sbInsertColumnClause As New Text.StringBuilder
		Dim sbInsertParamClause As New Text.StringBuilder
		Dim parameter As IDataParameter = creerUnContainerCommand.CreateParameter()

		' La colonne CONTENANTID contient l'id générique provenant de la table OBJET 
		' Donc, on va insérer l'attribut id au lieu de la propriété idContenant 
		' Bien que la colonne CONTENANTID est typé comme unique, il est en fait une clé étrangère
		' Cette ligne fut nécessaire pour prévenir l'erreur 'conflict with the FOREIGN KEY constraint on table OBJET' 
		' à l'insertion d'un contenant
		sbInsertParamClause.Append("@idcontenant, ")
		sbInsertColumnClause.Append("IDCONTENANT, ")
		parameter.ParameterName = "idcontenant"
		' An ID of 0 stops the insert with a DALException. The command is disposed here because
		' the Try/Finally further down has not been reached, while SaveObjet has already run by
		' this point.
		If unite.ID = 0 Then
			m_logger.Error("Erreur à l'exécution de la fonction 'CreerUnContenant'")
			creerUnContainerCommand.Dispose()
			Throw New DALException("Id Contenant ne devrait pas etre 0")
		End If
		Me.Session.BindToTransaction(creerUnContainerCommand)
		parameter.Value = unite.ID
		creerUnContainerCommand.Parameters.Add(parameter)

		' Starts at 1 because index 0 (IdContenant) was added above from unite.ID. GetProperty
		' returns Nothing for a name the runtime type lacks, which then fails on
		' containerProperty.Name, so every entry of propertyNames must be a public property of the
		' container.
		For i As Integer = 1 To propertyNames.Length - 1
			Dim newParameter As IDataParameter = creerUnContainerCommand.CreateParameter()
			Dim containerProperty As System.Reflection.PropertyInfo = unite.GetType().GetProperty(propertyNames(i))

			sbInsertColumnClause.Append(nomColumns(i) + ",")
			' Parameter names are the property names, so column NOCONTENANT gets @NoContenant and
			' the column and parameter lists stay in the same order.
			sbInsertParamClause.Append("@" + containerProperty.Name + ",")
			newParameter.ParameterName = containerProperty.Name
			' faible performance, c-à-d que to string est  appelé à chaque iteration, mais
			' après plusieures recherches, je ne vois pas d'autres façon facile de faire cela
			' (donc sur les 4000 caractères,il prend 8 sec pour 20 mille itérations)
			Select Case containerProperty.PropertyType.ToString
				Case GetType(String).ToString
					newParameter.Value = containerProperty.GetValue(unite, Nothing)
				' For Long properties, 0 means not set and is written as NULL; IdSerieDeContenants
				' = 0, for example, stores NULL. A property named Capacite is the exception and
				' keeps its raw value, 0 included.
				Case GetType(Long).ToString
					If (containerProperty.Name = "Capacite") Then
						newParameter.Value = DirectCast(containerProperty.GetValue(unite, Nothing), Long)
					Else
						newParameter.Value = IIf(DirectCast(containerProperty.GetValue(unite, Nothing), Long) = 0, DBNull.Value, containerProperty.GetValue(unite, Nothing))
					End If
				' Booleans are stored as the strings "1" and "0", which the reader turns back with
				' CBool.
				Case GetType(Boolean).ToString
					newParameter.Value = IIf(DirectCast(containerProperty.GetValue(unite, Nothing), Boolean), "1", "0")
				' Nothing for a DateTime is its default value (January 1 of year 1), and it is
				' stored as NULL rather than as a real date.
				Case GetType(DateTime).ToString
					If DirectCast(containerProperty.GetValue(unite, Nothing), DateTime) = Nothing Then
						newParameter.Value = DBNull.Value
					Else
						newParameter.Value = DirectCast(containerProperty.GetValue(unite, Nothing), DateTime)
					End If
				' Enums are stored as their numeric value in text: ToString("d") turns a member
				' whose value is 2 into "2", which the reader parses back with CInt.
				Case GetType(Contenant.ETAT).ToString
					newParameter.Value = DirectCast(containerProperty.GetValue(unite, Nothing), Contenant.ETAT).ToString("d")
				Case GetType(Contenant.STATUT).ToString
					newParameter.Value = DirectCast(containerProperty.GetValue(unite, Nothing), Contenant.STATUT).ToString("d")
				Case GetType(Contenant.TYPECONTENU).ToString
					newParameter.Value = DirectCast(containerProperty.GetValue(unite, Nothing), Contenant.TYPECONTENU).ToString("d")
			End Select

			creerUnContainerCommand.Parameters.Add(newParameter)
		Next

		creerUnContainerCommand.CommandText = String.Format(insertClause, sbInsertColumnClause.ToString.TrimEnd(","c), _
																		sbInsertParamClause.ToString.TrimEnd(","c))
		' The insert runs on the session transaction bound above. The command is disposed even if
		' execution throws.
		Try
			MyTableConfiguration.Handler(Of Integer)(AddressOf creerUnContainerCommand.ExecuteNonQuery, "CreerUnContenant")
		Finally
			If Not creerUnContainerCommand Is Nothing Then
				creerUnContainerCommand.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Maps the current reader row to a Contenant by ordinal. Only column 0 is required; every
	''' other column is checked for DBNull, so a NULL leaves the property at its default. CodeDepot
	''' needs extra lookups, and with loadAllInfos the OBJET data and the administrative unit code
	''' are loaded too, so each row can cost several more queries.
	''' </summary>
	Private Function CreateContainerFromDataReader(ByVal reader As IDataReader, _
				ByVal loadAllInfos As Boolean) As Contenant

		Dim newContainer As New Contenant

		With reader

			'obligatoire
			newContainer.IdContenant = .GetInt64(0)

			'pas obligatoire
			If Not .IsDBNull(1) Then
				newContainer.NoContenant = BaseDAL.EncodeString(.GetString(1))
			End If
			If Not .IsDBNull(2) Then
				newContainer.IdTypeDeContenant = .GetInt64(2)
			End If
			If Not .IsDBNull(3) Then
				' TYPECONTENU, STATUT and ETAT hold the numeric enum value as text, so "3" becomes
				' 3. A non-numeric text makes CInt throw.
				newContainer.TypeContenuCourant = CInt(BaseDAL.EncodeString(.GetString(3)))
			End If
			If Not .IsDBNull(4) Then
				newContainer.StatutCourant = CInt(BaseDAL.EncodeString(.GetString(4)))
			End If
			If Not .IsDBNull(5) Then
				newContainer.EtatCourant = CInt(BaseDAL.EncodeString(.GetString(5)))
			End If
			If Not .IsDBNull(6) Then
				newContainer.DispositionCourant = .GetInt64(6)
			End If
			If Not .IsDBNull(7) Then
				newContainer.DispositionPrevu = .GetDateTime(7)
			End If
			If Not .IsDBNull(8) Then
				newContainer.DateTransfert = .GetDateTime(8)
			End If
			If Not .IsDBNull(9) Then
				newContainer.DateReelle = .GetDateTime(9)
			End If
			If Not .IsDBNull(10) Then
				newContainer.DateExtreme = BaseDAL.EncodeString(.GetString(10))
			End If
			If Not .IsDBNull(11) Then
				newContainer.IdExpediteur = .GetInt64(11)
			End If
			If Not .IsDBNull(12) Then
				' VB's CBool accepts numeric strings, so a stored "1" gives True and "0" gives
				' False, matching what the writes store.
				newContainer.Confidentiel = CBool(BaseDAL.EncodeString(.GetString(12)))
			End If
			If Not .IsDBNull(13) Then
				newContainer.ConserverHistorique = CBool(BaseDAL.EncodeString(.GetString(13)))
			End If
			If Not .IsDBNull(14) Then
				newContainer.IdSerieDeContenants = .GetInt64(14)
			End If
			If Not .IsDBNull(15) Then
				newContainer.IdLocalisationEtendue = .GetInt64(15)
			End If
			If Not .IsDBNull(16) Then
				newContainer.Capacite = BaseDAL.EncodeString(.GetString(16))
			End If
			If Not .IsDBNull(17) Then
				newContainer.EspaceDisponible = CBool(BaseDAL.EncodeString(.GetString(17)))
			End If
			If Not .IsDBNull(18) Then
				newContainer.IdDepot = .GetInt64(18)
			End If
			If Not .IsDBNull(19) Then
				newContainer.CodeLocalisation = BaseDAL.EncodeString(.GetString(19))
			End If

			' The direct depot wins: when IdDepot is set, the code comes from it, and only
			' otherwise is the extended location loaded to find its depot. For example, IdDepot 0
			' with IdLocalisationEtendue 12 loads location 12 and then the depot named by its
			' IdDepot.
			If newContainer.IdDepot > 0 Then
				newContainer.CodeDepot = DepotContexte.ObtenirUnDepot(Me.Session, newContainer.IdDepot).Code
			ElseIf newContainer.IdLocalisationEtendue > 0 Then
				Dim LocalisationEtendue As LocalisationEtendue
				LocalisationEtendue = (New LocalisationEtendueContexte).ObtenirLocalisationEtendue(newContainer.IdLocalisationEtendue, False)

				Dim depot As Depot
				depot = DepotContexte.ObtenirUnDepot(Me.Session, LocalisationEtendue.IdDepot)

				' TypeOf is False for Nothing, so a missing depot leaves CodeDepot unset instead
				' of throwing.
				If (TypeOf depot Is Depot) Then
					newContainer.CodeDepot = depot.Code
				End If

			Else
				' When neither id is set (both 0 or NULL), the code is an empty string, never
				' Nothing.
				newContainer.CodeDepot = String.Empty
			End If

		End With


		If loadAllInfos = True Then
			'charge les informations générales seulement si elle 
			'sont demandées via le paramètre 'loadAllInfos'
			FetchObjet(newContainer)

			' The Long id is used as a condition: any nonzero value counts as True and triggers
			' the code lookup, while 0 skips it.
			If newContainer.IdUniteAdministrative Then
				newContainer.CodeUniteAdministrative = UniteAdministrative.GetUniteAdministrative(Me.Session, newContainer.IdUniteAdministrative).Code
			End If
		End If

		Return newContainer
	End Function

	''' <summary>
	''' Free search over containers whose OBJET row is not flagged deleted. typeSearch picks the
	''' compared field ("Description", "CodeLocalisation", "CodeDepot", or anything else for the
	''' container number), and textSearch is a lowercase prefix match. idConvention 0 and
	''' contentType "T" turn their filters off. Rows are mapped with loadAllInfos True, and any
	''' error is logged and wrapped in a DALException.
	''' </summary>
	Public Function FindContainersBy(ByVal typeSearch As String, ByVal textSearch As String, _
		ByVal idConvention As Long, ByVal contentType As String, ByVal securUnitAdmGrantReadList As List(Of Long), _
		ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) _
		As SortableBindingList(Of Contenant) _
		Implements IContenantDAL.FindContainersBy
		Dim command As SqlCommand = Nothing
		Dim reader As SqlDataReader = Nothing
		Dim results As New SortableBindingList(Of Contenant)

		Try
			command = New SqlCommand()
			command.Connection = Me.ConnextionSQL
			command.CommandType = CommandType.Text
			Me.Session.BindToTransaction(command)

			Dim sbSelectColumnsClause As New Text.StringBuilder
			For Each nomColumn In nomColumns
				sbSelectColumnsClause.Append(aliasContenant + "." + nomColumn + ", ")
			Next
			For Each nomColumnLoc In nomColumnsLocalisation
				sbSelectColumnsClause.Append(aliasLocalisation + "." + nomColumnLoc + ", ")
			Next
			For Each nomColumnDepot In nomColumnsDepot
				sbSelectColumnsClause.Append(aliasDepot + "." + nomColumnDepot + ", ")
			Next

			selectClause = String.Format(selectClause, sbSelectColumnsClause.ToString.TrimEnd(","c, " "c))

			command.CommandText = selectClause + " where O.SUPPRIME <> 'O' "

			' The security clause is added only when at least one unit is granted; with an empty
			' grant list no unit restriction applies.
			If securUnitAdmGrantReadList.Count > 0 Then
				command.CommandText += FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
			End If

			' textSearch must not be Nothing, since Trim is called on it. Blank or whitespace-only
			' text adds no condition.
			If Not String.IsNullOrEmpty(textSearch.Trim()) Then
				' The condition is first written for the container number and then rewritten by
				' Replace for the other search types, so the replaced fragment must match the text
				' appended here exactly.
				command.CommandText += " AND lower(c.noContenant) like @textSearch"
				If typeSearch = "Description" Then
					command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(substring(O.Description,1,DATALENGTH(O.Description)))")
				ElseIf typeSearch = "CodeLocalisation" Then
					command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(L.Code)")
				ElseIf typeSearch = "CodeDepot" Then
					command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(D.Code)")
				End If
				' A "%" is added unless it is already the last character, making a prefix match:
				' "Boite" becomes "boite%". The check looks at the untrimmed text, so "ab " ends
				' with a space and gives "ab %".
				If textSearch(textSearch.Length - 1) <> "%" Then
					MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, _
																		  textSearch.ToLower() + "%")
				Else
					MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, _
																		  textSearch.ToLower())

				End If
			End If

			If idConvention <> 0 Then
				command.CommandText += " AND O.IDCONVENTION = @IdConvention"
				MssqlCommun.AddParamToCommand(command, _
					"IdConvention", SqlDbType.BigInt, idConvention)
			End If

			' "T" means every content type; any other value must equal the stored TYPECONTENU
			' text.
			If contentType <> "T" Then
				command.CommandText += " AND C.TYPECONTENU = @contentType"
				MssqlCommun.AddParamToCommand(command, _
					"contentType", SqlDbType.NVarChar, contentType)
			End If

			' No ORDER BY is added here, so the order of rows is whatever the server returns,
			' unlike GenererEtExecuterSelectClause, which sorts by container number.
			reader = command.ExecuteReader()
			While (reader.Read)
				results.Add(CreateContainerFromDataReader(reader, True))
			End While

		Catch ex As Exception
			m_logger.Error(ex.Message, ex)
			Throw New DALException(ex.Message, ex)
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
			If Not reader Is Nothing Then
				If Not reader.IsClosed Then
					reader.Close()
				End If
			End If
		End Try

		Return results
	End Function

	''' <summary>
	''' Searches by depot code using selectClauseForDeposit. The SQL text already holds every
	''' condition; the method removes the ones it does not need with Replace and adds parameters for
	''' the ones it keeps. Rows are fully loaded and errors are wrapped in a DALException.
	''' </summary>
	Public Function FindContainersByDeposit(ByVal textSearch As String, _
									 ByVal idConvention As Long, _
									 ByVal contentType As String, _
									 ByVal securUnitAdmGrantReadList As List(Of Long), _
									  ByVal confidentialityLevelList As List(Of Integer), _
										 ByVal securUnitAdmList As List(Of Long)) _
									 As SortableBindingList(Of Contenant) _
									 Implements IContenantDAL.FindContainersByDeposit
		Dim command As SqlCommand = Nothing
		Dim reader As SqlDataReader = Nothing
		Dim results As New SortableBindingList(Of Contenant)

		Try
			command = New SqlCommand()
			command.Connection = Me.ConnextionSQL
			command.CommandType = CommandType.Text
			Me.Session.BindToTransaction(command)

			command.CommandText = selectClauseForDeposit

			command.CommandText = command.CommandText.Replace("O.SUPPRIME <> 'O' ", "O.SUPPRIME <> 'O' ")
			' The filter must restrict both halves of the UNION, so it is inserted before " UNION
			' " for the first half and appended at the end for the second. With grants {5}, the
			' first half ends "... AND C.TYPECONTENU = @contentType AND (O.IDUNITEADMINISTRATIVE
			' IS NULL OR (O.IDUNITEADMINISTRATIVE=5)) UNION SELECT ...".
			If securUnitAdmGrantReadList.Count > 0 Then
				Dim securityFilter As String = FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
				command.CommandText = command.CommandText.Replace(" UNION ", securityFilter + " UNION ")
				command.CommandText += securityFilter
			End If

			If Not String.IsNullOrEmpty(textSearch.Trim()) Then
				If textSearch(textSearch.Length - 1) <> "%" Then
					MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, _
																		  textSearch.ToLower() + "%")
				Else
					MssqlCommun.AddParamToCommand(command, "textSearch", SqlDbType.NVarChar, _
																		  textSearch.ToLower())

				End If

			Else
				' Replace removes every occurrence, so the depot-code condition disappears from
				' both halves at once. Without a search text, containers with no depot also
				' qualify, because the depot is joined with LEFT OUTER JOIN.
				command.CommandText = command.CommandText.Replace(" AND lower(D.Code) like @textSearch", "")
			End If

			' IdConvention is always bound, so unlike FindContainersBy a value of 0 matches only
			' rows whose IDCONVENTION is 0.
			MssqlCommun.AddParamToCommand(command, _
				"IdConvention", SqlDbType.BigInt, idConvention)

			' "T" removes the type condition from both halves; otherwise a single @contentType
			' parameter serves both.
			If contentType = "T" Then
				command.CommandText = command.CommandText.Replace(" AND C.TYPECONTENU = @contentType", "")
			Else
				MssqlCommun.AddParamToCommand(command, _
					"contentType", SqlDbType.NVarChar, contentType)
			End If


			reader = command.ExecuteReader()
			While (reader.Read)
				results.Add(CreateContainerFromDataReader(reader, True))
			End While

		Catch ex As Exception
			m_logger.Error(ex.Message, ex)
			Throw New DALException(ex.Message, ex)
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
			If Not reader Is Nothing Then
				If Not reader.IsClosed Then
					reader.Close()
				End If
			End If
		End Try

		Return results
	End Function


	''' <summary>
	''' Looks up one container by its number, with optional convention and type filters that behave
	''' as in FindContainersBy. Returns Nothing when no row matches. If several rows match, only the
	''' first one read is used, and SingleRow lets the provider stop after it.
	''' </summary>
	Public Function FindContainersByNumber(ByVal idConvention As Long, _
																			   ByVal containerType As String, _
																			   ByVal containerNumber As String) _
																			   As Contenant Implements IContenantDAL.FindContainersByNumber
		Dim command As SqlCommand = Nothing
		Dim reader As SqlDataReader = Nothing
		Dim container As Contenant = Nothing
		Dim sbSelectColumnsClause As New System.Text.StringBuilder

		Try
			command = New SqlCommand()
			command.Connection = Me.ConnextionSQL
			command.CommandType = CommandType.Text
			Me.Session.BindToTransaction(command)

			For Each nomColumn In nomColumns
				sbSelectColumnsClause.Append(aliasContenant + "." + nomColumn + ", ")
			Next
			For Each nomColumnLoc In nomColumnsLocalisation
				sbSelectColumnsClause.Append(aliasLocalisation + "." + nomColumnLoc + ", ")
			Next
			For Each nomColumnDepot In nomColumnsDepot
				sbSelectColumnsClause.Append(aliasDepot + "." + nomColumnDepot + ", ")
			Next

			selectClause =
			String.Format(selectClause,
					sbSelectColumnsClause.ToString.TrimEnd(","c, " "c))

			command.CommandText = selectClause + " where O.SUPPRIME <> 'O' "

			' lower() on both sides makes the comparison case-insensitive, so "ab-01" finds
			' "AB-01".
			command.CommandText += " AND lower(c.noContenant) = lower(@ContainerNumber)"
			MssqlCommun.AddParamToCommand(command, _
				"ContainerNumber", SqlDbType.NVarChar, containerNumber)

			If idConvention <> 0 Then
				command.CommandText += " AND O.IDCONVENTION = @IdConvention"
				MssqlCommun.AddParamToCommand(command, _
					"IdConvention", SqlDbType.BigInt, idConvention)
			End If

			If containerType <> "T" Then
				command.CommandText += " AND C.TYPECONTENU = @containerType"
				MssqlCommun.AddParamToCommand(command, _
					"containerType", SqlDbType.NVarChar, containerType)
			End If

			reader = command.ExecuteReader(CommandBehavior.SingleRow)
			If reader.Read Then
				container = CreateContainerFromDataReader(reader, True)
			End If

		Catch ex As Exception
			m_logger.Error(ex.Message, ex)
			Throw New DALException(ex.Message, ex)
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
			If Not reader Is Nothing Then
				If Not reader.IsClosed Then
					reader.Close()
				End If
			End If
		End Try

		Return container
	End Function

	''' <summary>
	''' Builds an AND clause that keeps objects without an administrative unit or in one of the
	''' granted units, each granted unit optionally capped by a confidentiality level.
	''' securUnitAdmList and confidentialityLevelList are parallel: the level at index i belongs to
	''' the unit at index i. Unit ids and levels are written into the SQL text as numbers, not bound
	''' as parameters.
	''' </summary>
	Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long)) As String
		Dim sbUnitAdmFilter As New System.Text.StringBuilder
		Dim confidentialityLevelCount As Integer = confidentialityLevelList.Count
		sbUnitAdmFilter.Append(" AND (O.IDUNITEADMINISTRATIVE IS NULL")
		Dim idxUnitAdm As Integer
		Dim levelConfidentialUnitAdm As Integer
		For Each unitAdm As Long In securUnitAdmGrantReadList
			' A unit id of 0 is skipped entirely.
			If unitAdm <> 0 Then
				'Condition sur l'unit admin
				sbUnitAdmFilter.Append(" OR (O.IDUNITEADMINISTRATIVE=" + unitAdm.ToString())

				' Condition sur le niveau de confidentialite
				If confidentialityLevelCount > 0 Then
					levelConfidentialUnitAdm = -1
					' A granted unit missing from securUnitAdmList keeps level -1 and gets no
					' confidentiality cap. An index beyond the end of the level list throws.
					idxUnitAdm = securUnitAdmList.IndexOf(unitAdm)
					If idxUnitAdm > -1 Then
						levelConfidentialUnitAdm = confidentialityLevelList(idxUnitAdm)
					End If
					' With grants {5, 7}, units {5, 7} and levels {2, -1}, the result is " AND
					' (O.IDUNITEADMINISTRATIVE IS NULL OR (O.IDUNITEADMINISTRATIVE=5 AND
					' (O.CONFIDENTIALITYLEVEL IS NULL OR O.CONFIDENTIALITYLEVEL <=2)) OR
					' (O.IDUNITEADMINISTRATIVE=7))".
					If levelConfidentialUnitAdm > -1 Then
						sbUnitAdmFilter.Append(" AND (O.CONFIDENTIALITYLEVEL IS NULL OR O.CONFIDENTIALITYLEVEL <=" + levelConfidentialUnitAdm.ToString() + ")")
					End If
				End If
				sbUnitAdmFilter.Append(")")
			End If
		Next
		' With only zero ids granted, just objects without a unit remain. Callers in this class
		' skip the call when the list is empty.
		sbUnitAdmFilter.Append(")")

		Return sbUnitAdmFilter.ToString()

	End Function


	''' <summary>
	''' récupère la liste de tous les contenants.
	''' </summary>
	''' <param name="idconvention">Numéro unique de la convention.</param>
	''' <returns>La liste des contenants.</returns>
	Public Function GetListeContenantPar(ByVal idconvention As Long, _
	ByVal securUnitAdmGrantReadList As List(Of Long), _
		ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant) Implements IContenantDAL.GetListeContenantPar
		' With no granted units the filter stays empty, and only the convention and the deleted
		' flag restrict the list.
		Dim filterByUnitAdm As String = String.Empty
		If securUnitAdmGrantReadList.Count > 0 Then
			filterByUnitAdm = FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
		End If
		Dim query As New QueryList(idconvention, filterByUnitAdm)
		Return GenererEtExecuterSelectClause(AddressOf query.ObtenirList, True)
	End Function

	''' <summary>
	''' TypeContenu is compared with C.TYPECONTENU, and rows come back sorted by container number
	''' and fully loaded.
	''' </summary>
	Public Function ObtenirListeContenantType(ByVal idconvention As Long, ByVal TypeContenu As Integer) As SortableBindingList(Of Contenant) Implements IContenantDAL.ObtenirListeContenantType
		Dim query As New QueryListType(idconvention, TypeContenu)
		Return GenererEtExecuterSelectClause(AddressOf query.ObtenirList, True)
	End Function

	''' <summary>
	''' récupère la liste des contenant d6pendant d'un expediteur
	''' </summary>
	''' <param name="idExpediteur">L'identifiant de l'expediteur</param>
	''' <returns>collection d'objects Contenant</returns>
	''' <remarks></remarks>
	Public Function ObtenirListeContenantParExpediteur(ByVal idExpediteur As Long) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of Contenant) _
	   Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantDAL.ObtenirListeContenantParExpediteur
		' Unlike the other reads, this one does not exclude rows with Supprime = 'O' and applies
		' no convention or security filter, so every container of the sender is returned, unsorted
		' and fully loaded.
		Dim command As SqlCommand = Nothing
		Dim reader As SqlDataReader = Nothing
		Dim results As New SortableBindingList(Of Contenant)

		Try
			command = New SqlCommand()
			command.Connection = Me.ConnextionSQL
			command.CommandType = CommandType.Text
			Me.Session.BindToTransaction(command)

			Dim sbSelectColumnsClause As New Text.StringBuilder
			For Each nomColumn In nomColumns
				sbSelectColumnsClause.Append(aliasContenant + "." + nomColumn + ", ")
			Next
			For Each nomColumnLoc In nomColumnsLocalisation
				sbSelectColumnsClause.Append(aliasLocalisation + "." + nomColumnLoc + ", ")
			Next
			For Each nomColumnDepot In nomColumnsDepot
				sbSelectColumnsClause.Append(aliasDepot + "." + nomColumnDepot + ", ")
			Next

			' Formats Me.selectClause and assigns it back, exactly as the other reads do.
			selectClause = String.Format(Me.selectClause, sbSelectColumnsClause.ToString.TrimEnd(","c, " "c))
			command.CommandText = selectClause + " where C.IDEXPEDITEUR = @IdExpediteur "

			MssqlCommun.AddParamToCommand(command, "IdExpediteur", SqlDbType.BigInt, idExpediteur)

			reader = command.ExecuteReader()

			While (reader.Read)
				results.Add(CreateContainerFromDataReader(reader, True))
			End While

		Catch ex As Exception
			m_logger.Error(ex.Message, ex)
			Throw New DALException(ex.Message, ex)
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
			If Not reader Is Nothing Then
				If Not reader.IsClosed Then
					reader.Close()
				End If
			End If
		End Try

		Return results
	End Function

	''' <summary>
	''' Met à jour un contenant.
	''' </summary>
	''' <param name="unite">Contenant à mettre à jour.</param>
	Public Sub MettreAJourUnContenant(ByVal unite As Contenant) Implements IContenantDAL.MettreAJourUnContenant
		Dim command As SqlCommand = Nothing
		Dim beginTransaction As Boolean

		' Opens a transaction only when none is active, so UpdateObjet and this UPDATE commit
		' together. It commits, or on a failure rolls back, only a transaction it opened itself;
		' an outer caller's transaction is left for that caller.
		If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
			beginTransaction = True
			Me.Session.BeginTransaction()
		End If

		Try
			' UpdateObjet writes the OBJET part first. If it fails and this method opened the
			' transaction, the transaction is rolled back before the exception propagates, and the
			' container row is not touched.
			UpdateObjet(unite, unite.UpdateModifieLe, True)
		Catch
			If beginTransaction Then
				Me.Session.RollbackTransaction()
			End If
			Throw
		End Try

		command = New SqlCommand()
		command.CommandType = CommandType.Text
		command.Connection = CType(Me.Session.Connection, SqlConnection)
		Me.Session.BindToTransaction(command)

		' Sets every column except IDCONTENANT, so the whole row is overwritten from unite. The
		' parameter names added below must match the @names in this text.
		command.CommandText = _
			"UPDATE SYGID_CONTENANT SET NOCONTENANT = @NoContenant, IDTYPEDECONTENANT = @IdTypeDeContenant, TYPECONTENU = @TypeContenuCourant, STATUT = @StatutCourant, ETAT = @EtatCourant, DISPOSITION = @DispositionCourant, DISPOSITIONPREVUE = @DispositionPrevu, DATETRANSFERT = @DateTransfert, DATEREELLE = @DateReelle, DATEEXTREMES = @DateExtreme, IDEXPEDITEUR = @IdExpediteur, CONFIDENTIEL = @Confidentiel, CONSERVERHISTORIQUE = @ConserverHistorique, IDSERIEDECONTENANTS = @IdSerieDeContenants, IDLOCALISATIONETENDUE = @IdLocalisationEtendue, CAPACITE = @Capacite, ESPACEDISPONIBLE = @EspaceDisponible, IDDEPOT = @IdDepot WHERE IDCONTENANT = @idcontenant"

		With unite
			MssqlCommun.AddParamToCommand(command, "NoContenant", SqlDbType.VarChar, .NoContenant)

			' IdTypeDeContenant, DispositionCourant and IdExpediteur are sent as they are, 0
			' included, whereas IdSerieDeContenants, IdLocalisationEtendue and IdDepot turn 0 into
			' NULL further down.
			MssqlCommun.AddParamToCommand(command, "IdTypeDeContenant", SqlDbType.BigInt, .IdTypeDeContenant)

			' CStr on an enum gives its numeric value as text, the same form CreerUnContenant
			' stores with ToString("d").
			MssqlCommun.AddParamToCommand(command, "TypeContenuCourant", SqlDbType.VarChar, CStr(.TypeContenuCourant))

			MssqlCommun.AddParamToCommand(command, "StatutCourant", SqlDbType.VarChar, CStr(.StatutCourant))

			MssqlCommun.AddParamToCommand(command, "EtatCourant", SqlDbType.VarChar, CStr(.EtatCourant))

			MssqlCommun.AddParamToCommand(command, "DispositionCourant", SqlDbType.BigInt, .DispositionCourant)

			' A default DateTime (Nothing) is stored as NULL, as on insert.
			If .DispositionPrevu = Nothing Then
				MssqlCommun.AddParamToCommand(command, "DispositionPrevu", SqlDbType.DateTime, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "DispositionPrevu", SqlDbType.DateTime, .DispositionPrevu)
			End If

			If .DateTransfert = Nothing Then
				MssqlCommun.AddParamToCommand(command, "DateTransfert", SqlDbType.DateTime, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "DateTransfert", SqlDbType.DateTime, .DateTransfert)
			End If

			If .DateReelle = Nothing Then
				MssqlCommun.AddParamToCommand(command, "DateReelle", SqlDbType.DateTime, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "DateReelle", SqlDbType.DateTime, .DateReelle)
			End If


			MssqlCommun.AddParamToCommand(command, "DateExtreme", SqlDbType.VarChar, .DateExtreme)

			MssqlCommun.AddParamToCommand(command, "IdExpediteur", SqlDbType.BigInt, .IdExpediteur)

			If .Confidentiel Then
				MssqlCommun.AddParamToCommand(command, "Confidentiel", SqlDbType.VarChar, "1")
			Else
				MssqlCommun.AddParamToCommand(command, "Confidentiel", SqlDbType.VarChar, "0")
			End If

			If .ConserverHistorique Then
				MssqlCommun.AddParamToCommand(command, "ConserverHistorique", SqlDbType.VarChar, "1")
			Else
				MssqlCommun.AddParamToCommand(command, "ConserverHistorique", SqlDbType.VarChar, "0")
			End If

			' CObj wraps the result because IIf returns Object for either branch. A series id of 0
			' becomes NULL.
			MssqlCommun.AddParamToCommand(command, "IdSerieDeContenants", SqlDbType.BigInt, CObj(IIf(unite.IdSerieDeContenants = 0, DBNull.Value, unite.IdSerieDeContenants)))

			If .IdLocalisationEtendue = 0 Then
				MssqlCommun.AddParamToCommand(command, "IdLocalisationEtendue", SqlDbType.BigInt, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "IdLocalisationEtendue", SqlDbType.BigInt, .IdLocalisationEtendue)
			End If

			' For a String, "= Nothing" is also True for "", so an empty capacity is stored as
			' NULL too.
			If .Capacite = Nothing Then
				MssqlCommun.AddParamToCommand(command, "Capacite", SqlDbType.VarChar, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "Capacite", SqlDbType.VarChar, .Capacite)
			End If

			If .EspaceDisponible Then
				MssqlCommun.AddParamToCommand(command, "EspaceDisponible", SqlDbType.VarChar, "1")
			Else
				MssqlCommun.AddParamToCommand(command, "EspaceDisponible", SqlDbType.VarChar, "0")
			End If

			If .IdDepot = 0 Then
				MssqlCommun.AddParamToCommand(command, "IdDepot", SqlDbType.BigInt, DBNull.Value)
			Else
				MssqlCommun.AddParamToCommand(command, "IdDepot", SqlDbType.BigInt, .IdDepot)
			End If

			' The key is bound last. SqlClient matches parameters by name, so their order relative
			' to the SQL text does not matter.
			MssqlCommun.AddParamToCommand(command, "idcontenant", SqlDbType.BigInt, .IdContenant)

		End With

		Try
			MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "MettreAJourUnContenant")

			' The commit comes only after the container UPDATE succeeds, so both writes of a
			' transaction opened here land together.
			If beginTransaction Then
				Me.Session.CommitTransaction()
			End If
		Catch
			If beginTransaction Then
				Me.Session.RollbackTransaction()
			End If
			Throw
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
		End Try
	End Sub

	''' <summary>
	''' Demande spécifiquement un contenant par son identifiant.
	''' </summary>
	''' <param name="id">Identifiant unique du contenant.</param>
	Public Function ObtenirUnContenant(ByVal id As Long, ByVal loadAllInfos As Boolean) As Contenant Implements IContenantDAL.ObtenirUnContenant
		' Returns the first match or Nothing. Rows with Supprime = 'O' are never found here.
		Dim query As New Query(id)
		Dim results As SortableBindingList(Of Contenant) = GenererEtExecuterSelectClause(AddressOf query.ObtenirUnEntity, loadAllInfos)

		If results.Count > 0 Then
			Return results.Item(0)
		Else
			Return Nothing
		End If
	End Function

	Public Function ObtenirUnContenantSupprime(ByVal id As Long) As Contenant Implements IContenantDAL.ObtenirUnContenantSupprime
		' Always loads full information, and returns Nothing when the id does not belong to a
		' container flagged deleted.
		Dim query As New Query(id)
		Dim results As SortableBindingList(Of Contenant) = GenererEtExecuterSelectClause(AddressOf query.ObtenirUnEntitySupprime, True)

		If results.Count > 0 Then
			Return results.Item(0)
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Supprime un contenant de la BD.
	''' </summary>
	''' <param name="obj">Objet provenant de la table OBJET contenant les informations communes</param>
	Public Sub SupprimerUnContenant(ByVal obj As GEDObjet) Implements IContenantDAL.SupprimerUnContenant
		' The extended location is cleared before DeleteObjet and outside the Try, so its failures
		' reach the caller already wrapped as a DALException by that method.
		DesassocierLocalisationDuContenant(obj.ID)
		Try
			DeleteObjet(obj)
		Catch ex As DALException
			Throw
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenant'", ex)
			Throw
		End Try
	End Sub

	Public Sub SupprimerUnContenantPermanently(ByVal obj As GEDObjet) _
	Implements IContenantDAL.SupprimerUnContenantPermanently
		Try

			' The summary contents listed for this deleted container are removed permanently one
			' by one before the container itself is destroyed.
			Dim contenuSommaireDAL As IContenuSommaireDAL = ContenuSommaire.GetIDAL(Me.Session)

			Dim collectionCSMA As SortableBindingList(Of ContenuSommaire) = contenuSommaireDAL.GetListeContenuSommaireParContenantSupprime(obj.ID)
			For Each cSMA As ContenuSommaire In collectionCSMA
				contenuSommaireDAL.SupprimerUnContenuSommairePermanently(cSMA)
			Next

			' Destruction du contenant
			DeleteObjetPermanently(obj)
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenantPermanently'", ex)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Restaure un contenant de la BD.
	''' </summary>
	''' <param name="obj">Objet provenant de la table OBJET contenant les informations communes</param>
	Public Sub RestaurerUnContenant(ByVal obj As GEDObjet) Implements IContenantDAL.RestaurerUnContenant
		Try
			' Delegates entirely to RestoreObjet; failures are logged and rethrown unchanged.
			RestoreObjet(obj)
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'RestaurerUnContenant'", ex)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Désassocie une localisation étendue au contenant spécifié.
	''' </summary>
	''' <param name="idContenant">Identifiant unique du contenant.</param>
	''' <remarks>
	''' <list>
	'''  <item>(202109) Modification de la fonction pour ne pas mettre IDLOCALISATIONETENDUE = NULL car
	'''   la requete ne fonctionne pas pour SQL-Server</item>
	''' </list>
	''' </remarks>
	Public Sub DesassocierLocalisationDuContenant(ByVal idContenant As Long) Implements IContenantDAL.DesassocierLocalisationDuContenant
		' Sets IDLOCALISATIONETENDUE to NULL through a parameter holding DBNull.Value, on the
		' session transaction. An id with no matching row updates nothing and raises no error.
		' Failures are logged and rethrown as a DALException built from ERRORMESSAGE and the
		' original message.
		Dim command As New SqlCommand
		Dim parameter As New SqlParameter
		Try
			command.CommandType = CommandType.Text
			command.Connection = ConnextionSQL
			Me.Session.BindToTransaction(command)

			command.CommandText = "UPDATE SYGID_CONTENANT SET "

			command.CommandText += "IDLOCALISATIONETENDUE = @DbNull"

			parameter = New SqlParameter
			parameter.SqlDbType = SqlDbType.NVarChar
			parameter.Value = DBNull.Value
			parameter.ParameterName = "DbNull"
			command.Parameters.Add(parameter)

			command.CommandText += " WHERE IDCONTENANT = @idContenant"
			parameter = New SqlParameter
			parameter.SqlDbType = SqlDbType.BigInt
			parameter.Value = idContenant
			parameter.ParameterName = "idContenant"
			command.Parameters.Add(parameter)

			command.ExecuteNonQuery()
		Catch ex As Exception
			m_logger.Error("Erreur à l'éxécution de la fonction DesassocierLocalisationDuContenant", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "DesassocierLocalisationDuContenant") _
						& ex.Message, _
				ex)
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
		End Try
	End Sub

#Region "Sequenceur"
	''' <summary>
	''' Reserves a new container id. Inserting a row of default values into SEQ_SYGID_CONTENANT
	''' advances its identity column, and SCOPE_IDENTITY returns the value generated by that insert
	''' in the same scope, which is read back through the output parameter. Each call consumes one
	''' value.
	''' </summary>
	Public Function ObtenirSequenceur() As Long Implements IContenantDAL.ObtenirSequenceur
		Dim newId As Long = Nothing
		Dim command As SqlCommand = Nothing

		Try
			command =
					MssqlCommun.CreateMssqlTextCommand( _
						"insert into SEQ_SYGID_CONTENANT default values SET @Id = SCOPE_IDENTITY()", Me.ConnextionSQL)

			Me.Session.BindToTransaction(command)
			Dim paramId As New SqlParameter("@Id", SqlDbType.BigInt)
			paramId.Direction = ParameterDirection.Output
			command.Parameters.Add(paramId)

			command.ExecuteNonQuery()
			newId = CLng(paramId.Value)
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirSequenceur'", ex)
			' The DALException carries a fixed message and no inner exception, so the original
			' error is visible only in the log.
			Throw New DALException( _
				"An exception occured while trying to insert into table SEQ_SYGID_CONTENANT in the MSSQL data source.")
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
		End Try

		Return newId
	End Function
	''' <summary>
	''' Predicts the next id without reserving it: it returns the largest id plus one, so an empty
	''' table gives 0 + 1 = 1 and a maximum of 41 gives 42. Nothing is inserted, so repeated calls
	''' return the same value until ObtenirSequenceur adds a row.
	''' </summary>
	Public Function ObtenirSequenceurMax() As Long Implements IContenantDAL.ObtenirSequenceurMax
		Dim newId As Long = Nothing
		Dim command As SqlCommand = Nothing

		Try
			command =
					MssqlCommun.CreateMssqlTextCommand( _
						"select ISNULL(max(id), 0) from SEQ_SYGID_CONTENANT", Me.ConnextionSQL)

			Me.Session.BindToTransaction(command)

			' ISNULL turns the NULL that MAX returns on an empty table into 0, so CLng never
			' receives DBNull.
			newId = CLng(command.ExecuteScalar())
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirSequenceurMax'", ex)
			Throw New DALException( _
				"An exception occured while trying to select max into table SEQ_SYGID_CONTENANT in the MSSQL data source.")
		Finally
			If Not command Is Nothing Then
				command.Dispose()
			End If
		End Try
		Return newId + 1
	End Function
#End Region

End Class
