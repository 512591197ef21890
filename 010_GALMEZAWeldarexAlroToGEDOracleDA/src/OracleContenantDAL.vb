' Loads and saves containers (Contenant) in Oracle. The OBJET row is handled by the Objet-level
' calls (SaveObjet, UpdateObjet, FetchObjet, DeleteObjet, RestoreObjet), and this class handles
' the SYGID_CONTENANT row that shares its id. Reads join OBJET, SYGID_CONTENANT, the extended
' location and the depot. The column list is built from nomColumns, nomColumnsLocalisation and
' nomColumnsDepot, filters and parameters are appended, and every row is mapped by
' CreateContainerFromDataReader, whose ordinals depend on that column order. Writes walk
' propertyNames and nomColumns by the same index. Every command is bound to the session's
' transaction before it runs.
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Linq
Imports System.Text
Imports System.Reflection
Imports Oracle.DataAccess.Client

''' <summary>
''' Oracle implementation of IContenantDAL. The instance keeps selectClause between calls, so the
''' read methods of one instance share that text.
''' </summary>
Public Class OracleContenantDAL
    Inherits OracleObjetDAL
    Implements IContenantDAL

    ''' <summary>
    ''' Holds one container id and appends the id filter to a SELECT. It is passed as an
    ''' InjectCommand by ObtenirUnContenant and ObtenirUnContenantSupprime.
    ''' </summary>
    Private Class Query
        Friend id As Long
        Public Sub New(id As Long)
            Me.id = id
        End Sub
        Public Sub ObtenirUnEntity(command As IDbCommand)
            ' Appended straight after the JOINs of selectClause, so this is the first WHERE in the
            ' statement. Rows whose Supprime is 'O' are excluded.
            command.CommandText &= " WHERE " & aliasContenant & ".IDCONTENANT = :idcontenant AND Supprime <> 'O' "

            Dim idContainerParam As IDataParameter = command.CreateParameter
            idContainerParam.ParameterName = "idcontenant"
            idContainerParam.Value = id
            command.Parameters.Add(idContainerParam)
        End Sub
        ''' <summary>
        ''' Mirror of ObtenirUnEntity that keeps only rows whose Supprime is 'O'. The same parameter
        ''' name and value are used.
        ''' </summary>
        Public Sub ObtenirUnEntitySupprime(command As IDbCommand)
            command.CommandText &= " WHERE " & aliasContenant & ".IDCONTENANT = :idcontenant AND Supprime = 'O' "

            Dim idContainerParam As IDataParameter = command.CreateParameter
            idContainerParam.ParameterName = "idcontenant"
            idContainerParam.Value = id
            command.Parameters.Add(idContainerParam)
        End Sub
    End Class

    ''' <summary>
    ''' Convention filter plus a prebuilt admin-unit security fragment. The fragment is an empty
    ''' string when the caller had no grant list, and then the WHERE ends at the Supprime test.
    ''' </summary>
    Private Class QueryList
        Private idconvention As Long
        Private strSecurUnitAdmGrantRead As String
        Public Sub New(idConvention As Long, strSecurUnitAdmGrantRead As String)
            Me.idconvention = idConvention
            Me.strSecurUnitAdmGrantRead = strSecurUnitAdmGrantRead
        End Sub
        Public Sub ObtenirList(command As IDbCommand)
            ' The fragment from FormatUnitAdmSecurityString starts with " AND (", so it can be
            ' concatenated directly after the Supprime test.
            command.CommandText &= " WHERE O.IDCONVENTION = :idconvention AND Supprime <> 'O' " + strSecurUnitAdmGrantRead
            Dim IdConventionParam As IDataParameter = command.CreateParameter()
            IdConventionParam.ParameterName = "idconvention"
            IdConventionParam.Value = idconvention
            command.Parameters.Add(IdConventionParam)
        End Sub
    End Class

    ''' <summary>
    ''' Convention filter plus a content-type filter. Used by ObtenirListeContenantType, which
    ''' widens its Integer type to the Long stored here.
    ''' </summary>
    Private Class QueryListType
        Private idconvention As Long
        Private type As Long
        Public Sub New(idConvention As Long, type As Long)
            Me.idconvention = idConvention
            Me.type = type
        End Sub
        Public Sub ObtenirList(command As IDbCommand)
            command.CommandText &= " WHERE " & aliasObjet & ".IDCONVENTION = :idconvention AND Supprime <> 'O' "
            Dim IdConventionParam As IDataParameter = command.CreateParameter()

            Dim typeParam As New OracleParameter()
            IdConventionParam.ParameterName = "idconvention"
            IdConventionParam.Value = idconvention
            command.Parameters.Add(IdConventionParam)

            ' The type value is bound as the number itself. For example, type 2 yields
            ' "C.TYPECONTENU = :type" with 2 bound.
            command.CommandText &= " AND " & aliasContenant & ".TYPECONTENU = :type"
            typeParam.ParameterName = "type"
            typeParam.Value = type
            command.Parameters.Add(typeParam)
        End Sub
    End Class
    ''' <summary>
    ''' Order is significant: index i names the column that matches propertyNames(i) and reader
    ''' ordinal i in CreateContainerFromDataReader. For example, index 4 is STATUT, StatutCourant
    ''' and ordinal 4. Index 0 is the key, which the write loops handle separately.
    ''' </summary>
    Private nomColumns() As String = {"IDCONTENANT", "NOCONTENANT", "IDTYPEDECONTENANT", "TYPECONTENU", "STATUT", "ETAT",
                             "DISPOSITION", "DISPOSITIONPREVUE", "DATETRANSFERT", "DATEREELLE", "DATEEXTREMES",
                             "IDEXPEDITEUR", "CONFIDENTIEL", "CONSERVERHISTORIQUE", "IDSERIEDECONTENANTS",
                             "IDLOCALISATIONETENDUE", "CAPACITE", "ESPACEDISPONIBLE", "IDDEPOT"}
    ''' <summary>
    ''' These are appended after the 19 container columns, so L.CODE is reader ordinal 19 and D.CODE
    ''' is ordinal 20.
    ''' </summary>
    Private nomColumnsLocalisation() As String = {"CODE"}
    Private nomColumnsDepot() As String = {"CODE"}

    ''' <summary>
    ''' Must stay aligned index by index with nomColumns. Each name must be a public property of
    ''' Contenant, because the write methods read it through reflection.
    ''' </summary>
    Private propertyNames() As String = {"IdContenant", "NoContenant", "IdTypeDeContenant", "TypeContenuCourant", "StatutCourant", "EtatCourant", "DispositionCourant",
                             "DispositionPrevu", "DateTransfert", "DateReelle", "DateExtreme", "IdExpediteur", "Confidentiel", "ConserverHistorique",
                             "IdSerieDeContenants", "IdLocalisationEtendue", "Capacite", "EspaceDisponible", "IdDepot"}
    ''' <summary>
    ''' SELECT template whose {0} receives the column list. The read methods overwrite it with the
    ''' formatted text.
    ''' </summary>
    Private selectClause As String
    ''' <summary>
    ''' Two branches joined by UNION. The first reaches the depot through the location's IDDEPOT and
    ''' the second through the container's own IDDEPOT. UNION drops rows that are identical in both
    ''' branches. The three placeholders appear in both branches and are edited with Replace in
    ''' FindContainersByDeposit.
    ''' </summary>
    Private selectClauseForDeposit As String
    Private insertClause As String
    Private updateClause As String
    ''' <summary>
    ''' Count form of selectClause with the same joins.
    ''' </summary>
    Private selectCountClause As String
    Private ReadOnly Property ConnextionOracle As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
    ''' <summary>
    ''' {0} receives the command name and the exception message is appended after the colon. Used by
    ''' DesassocierLocalisationDuContenant.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' These aliases must match the letters written literally in the SQL strings of the constructor
    ''' and the filters (O, C, L, D).
    ''' </summary>
    Private Shared aliasContenant As String = "C"
    Private Shared aliasObjet As String = "O"
    Private Shared aliasLocalisation As String = "L"
    Private Shared aliasDepot As String = "D"
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Callback that receives the command after the base SELECT text is set. It appends its WHERE
    ''' clause and parameters before GenererEtExecuterSelectClause adds ORDER BY.
    ''' </summary>
    Public Delegate Sub InjectCommand(ByVal aCommand As IDbCommand)

    Public Sub New()
        ' The joins on the location and depot are outer joins, so a container with neither still
        ' returns a row, with nulls at ordinals 19 and 20.
        selectClause = "SELECT {0} FROM OBJET O " &
                       "INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT " &
                       "LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE " &
                       "LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"
        selectClauseForDeposit = "SELECT C.IDCONTENANT, C.NOCONTENANT, C.IDTYPEDECONTENANT, C.TYPECONTENU, C.STATUT, C.ETAT, " &
                                         "C.DISPOSITION, C.DISPOSITIONPREVUE, C.DATETRANSFERT, C.DATEREELLE, C.DATEEXTREMES, " &
                                         "C.IDEXPEDITEUR, C.CONFIDENTIEL, C.CONSERVERHISTORIQUE, C.IDSERIEDECONTENANTS, " &
                                         "C.IDLOCALISATIONETENDUE, C.CAPACITE, C.ESPACEDISPONIBLE, C.IDDEPOT, L.CODE, D.CODE " &
                                 "FROM OBJET O " &
                                 "INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT " &
                                 "LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE " &
                                 "LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT where O.SUPPRIME <> 'O' " &
                                 " AND lower(D.Code) like :textSearch" &
                                 " AND O.IDCONVENTION = :IdConvention" &
                                 " AND C.TYPECONTENU = :contentType " &
                           "UNION " &
                           "SELECT C.IDCONTENANT, C.NOCONTENANT, C.IDTYPEDECONTENANT, C.TYPECONTENU, C.STATUT, C.ETAT, " &
                                  "C.DISPOSITION, C.DISPOSITIONPREVUE, C.DATETRANSFERT, C.DATEREELLE, C.DATEEXTREMES, " &
                                  "C.IDEXPEDITEUR, C.CONFIDENTIEL, C.CONSERVERHISTORIQUE, C.IDSERIEDECONTENANTS, " &
                                  "C.IDLOCALISATIONETENDUE, C.CAPACITE, C.ESPACEDISPONIBLE, C.IDDEPOT, L.CODE, D.CODE " &
                           "FROM OBJET O " &
                           "INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT " &
                           "LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE " &
                           "LEFT OUTER JOIN SYGID_DEPOT D ON C.IDDEPOT = D.IDDEPOT where O.SUPPRIME <> 'O' " &
                                  " AND lower(D.Code) like :textSearch" &
                                  " AND O.IDCONVENTION = :IdConvention" &
                                  " AND C.TYPECONTENU = :contentType"
        ' {0} receives the column list and {1} the matching parameter list, both built in
        ' CreerUnContenant.
        insertClause = "INSERT INTO SYGID_CONTENANT ({0}) VALUES ({1})"
        ' {0} receives the "COLUMN = :Property" pairs from MettreAJourUnContenant. The key
        ' parameter is bound separately.
        updateClause = "UPDATE SYGID_CONTENANT SET {0} WHERE IDCONTENANT = :idcontenant"
        selectCountClause = "SELECT count(*) FROM OBJET O " &
                            "INNER JOIN SYGID_CONTENANT C ON O.ID = C.IDCONTENANT " &
                            "LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE L ON C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE " &
                            "LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"
    End Sub
    ''' <summary>
    ''' Shared read path. It builds the column list, sets the base text, lets functor add the
    ''' filter, appends ORDER BY on the container number and maps each row. Errors are logged and
    ''' rethrown as they are, not wrapped, unlike the Find methods. loadAllInfos is passed to the
    ''' row mapper.
    ''' </summary>
    Private Function GenererEtExecuterSelectClause(ByVal functor As InjectCommand, ByVal loadAllInfos As Boolean) As SortableBindingList(Of Contenant)

        Dim clause As New StringBuilder
        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "GenererEtExecuterSelectClause")
        Session.BindToTransaction(aCommand)
        Dim results As New SortableBindingList(Of Contenant)
        Dim aReader As IDataReader = Nothing

        ' Produces "C.IDCONTENANT, C.NOCONTENANT, ..., C.IDDEPOT, L.CODE, D.CODE, " in the order
        ' the row mapper expects.
        For Each columnName As String In nomColumns
            clause.Append(aliasContenant & "." & columnName & ", ")
        Next

        For Each columnName As String In nomColumnsLocalisation
            clause.Append(aliasLocalisation & "." & columnName & ", ")
        Next

        For Each columnName As String In nomColumnsDepot
            clause.Append(aliasDepot & "." & columnName & ", ")
        Next

        ' CChar keeps the first character of each string, so this trims trailing commas and
        ' spaces: "D.CODE, " becomes "D.CODE". The result is stored back in selectClause. On later
        ' calls the text has no {0}, so String.Format returns it unchanged.
        selectClause = String.Format(selectClause, clause.ToString.TrimEnd(CChar(", "), CChar(" ")))

        aCommand.CommandText = selectClause
        ' The functor must append a WHERE clause, because ORDER BY is added right after it.
        functor.Invoke(aCommand)
        aCommand.CommandText &= " Order by c.nocontenant "
        Try
            aReader = aCommand.ExecuteReader
            Do While aReader.Read
                results.Add(CreateContainerFromDataReader(aReader, loadAllInfos))
            Loop
        Catch aException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GenererEtExecuterSelectClause'", aException)
            ' A bare Throw keeps the original exception and its stack trace for the caller.
            Throw
        Finally
            ' The reader is closed before the command is disposed. Both are released even when the
            ' query fails.
            If aReader IsNot Nothing AndAlso Not aReader.IsClosed Then
                aReader.Close()
                aReader.Dispose()
            End If
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Saves the OBJET part first, then inserts the SYGID_CONTENANT row with the same id as
    ''' IDCONTENANT, which the read joins match against O.ID. unite.ID must be non-zero by the time
    ''' SaveObjet returns.
    ''' </summary>
    Public Sub CreerUnContenant(ByVal unite As Contenant) Implements IContenantDAL.CreerUnContenant
        SaveObjet(unite)

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "CreerUnContenant")
        Session.BindToTransaction(aCommand)

        Dim insertColumns As New StringBuilder
        Dim insertValues As New StringBuilder
        Dim idParam As IDataParameter = aCommand.CreateParameter

        ' The key goes first in both lists because the property loop starts at index 1.
        insertValues.Append(":idcontenant, ")
        insertColumns.Append("IDCONTENANT, ")
        idParam.ParameterName = "idcontenant"
        If unite.ID = 0 Then
            m_logger.Error("Erreur à l'exécution de la fonction 'CreerUnContenant',Id Contenant ne devrait pas etre 0")
            ' The command is disposed here because the Try/Finally further down has not been
            ' entered yet.
            aCommand.Dispose()
            Throw New DALException("Id Contenant ne devrait pas etre 0")
        End If

        idParam.Value = unite.ID
        aCommand.Parameters.Add(idParam)

        ' For i = 1 this appends "NOCONTENANT," to the columns and ":NoContenant," to the values,
        ' and names the parameter NoContenant.
        For i As Integer = 1 To propertyNames.Length - 1
            Dim genericParam As IDataParameter = aCommand.CreateParameter
            ' If no public property with that name exists on unite's runtime type, pInfo is
            ' Nothing and the next use of pInfo.Name throws.
            Dim pInfo As PropertyInfo = unite.GetType.GetProperty(propertyNames(i))
            insertColumns.Append(nomColumns(i) & ",")
            insertValues.Append(":" & pInfo.Name & ",")
            genericParam.ParameterName = pInfo.Name
            'NOTE : Comparer par rapport au propertyType
            Select Case pInfo.PropertyType.ToString
                Case GetType(String).ToString
                    genericParam.Value = pInfo.GetValue(unite, Nothing)
                Case GetType(Long).ToString
                    ' Capacite is stored even when it is 0. Any other Long property equal to 0,
                    ' such as an unset IdDepot, is passed as Nothing instead of 0. IIf evaluates
                    ' both branches, so the getter runs twice.
                    If pInfo.Name = "Capacite" Then
                        genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Long)
                    Else
                        genericParam.Value = IIf(CType(pInfo.GetValue(unite, Nothing), Long) = 0, Nothing, pInfo.GetValue(unite, Nothing))
                    End If
                Case GetType(Boolean).ToString
                    ' Booleans are stored as the text "1" or "0".
                    genericParam.Value = IIf(CType(pInfo.GetValue(unite, Nothing), Boolean), "1", "0")
                Case GetType(Date).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), DateTime)
                Case GetType(Contenant.ETAT).ToString
                    ' ToString("d") gives the enum's underlying number as text; a member with
                    ' value 3 becomes "3". CreateContainerFromDataReader converts that text back
                    ' to the enum.
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.ETAT).ToString("d")
                Case GetType(Contenant.STATUT).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.STATUT).ToString("d")
                Case GetType(Contenant.TYPECONTENU).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.TYPECONTENU).ToString("d")
            End Select
            aCommand.Parameters.Add(genericParam)
        Next
        ' Yields "INSERT INTO SYGID_CONTENANT (IDCONTENANT, NOCONTENANT,...,IDDEPOT) VALUES
        ' (:idcontenant, :NoContenant,...,:IdDepot)". Only the final comma is trimmed.
        aCommand.CommandText = String.Format(insertClause, insertColumns.ToString.TrimEnd(","c), insertValues.ToString.TrimEnd(","c))
        Try
            ' The affected-row count returned by the non-query is discarded.
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf aCommand.ExecuteNonQuery), "CreerUneCirculation")
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps one row by ordinal in the order of the column list. Ordinal 0 is read without a null
    ''' check because the inner join on O.ID = C.IDCONTENANT never yields a null key.
    ''' </summary>
    Private Function CreateContainerFromDataReader(ByVal reader As IDataReader, ByVal loadAllInfos As Boolean) As Contenant
        Dim aContainer As New Contenant
        With reader
            aContainer.IdContenant = .GetInt64(0)
            If Not .IsDBNull(1) Then aContainer.NoContenant = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then aContainer.IdTypeDeContenant = .GetInt64(2)
            ' The stored text is converted to the enum by numeric conversion, so it must hold the
            ' digits written by the save methods, such as "2".
            If Not .IsDBNull(3) Then aContainer.TypeContenuCourant = CType(EncodeString(.GetString(3)), Contenant.TYPECONTENU)
            If Not .IsDBNull(4) Then aContainer.StatutCourant = CType(EncodeString(.GetString(4)), Contenant.STATUT)
            If Not .IsDBNull(5) Then aContainer.EtatCourant = CType(EncodeString(.GetString(5)), Contenant.ETAT)
            If Not .IsDBNull(6) Then aContainer.DispositionCourant = .GetInt64(6)
            If Not .IsDBNull(7) Then aContainer.DispositionPrevu = .GetDateTime(7)
            If Not .IsDBNull(8) Then aContainer.DateTransfert = .GetDateTime(8)
            If Not .IsDBNull(9) Then aContainer.DateReelle = .GetDateTime(9)
            If Not .IsDBNull(10) Then aContainer.DateExtreme = EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then aContainer.IdExpediteur = .GetInt64(11)
            If Not .IsDBNull(12) Then aContainer.Confidentiel = EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then aContainer.ConserverHistorique = EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then aContainer.IdSerieDeContenants = .GetInt64(14)
            If Not .IsDBNull(15) Then aContainer.IdLocalisationEtendue = .GetInt64(15)
            If Not .IsDBNull(16) Then aContainer.Capacite = EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then aContainer.EspaceDisponible = EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then aContainer.IdDepot = .GetInt64(18)
            ' Ordinal 20, D.CODE, is not read. CodeDepot is resolved by the lookups below instead.
            If Not .IsDBNull(19) Then aContainer.CodeLocalisation = EncodeString(.GetString(19))

            ' The container's own depot takes precedence. Otherwise the depot is reached through
            ' the extended location. For example, IdDepot 0 with IdLocalisationEtendue 12 loads
            ' location 12 and then its depot. Each row can issue one or two extra queries.
            If (aContainer.IdDepot > 0) Then
                aContainer.CodeDepot = DepotContexte.ObtenirUnDepot(Session, aContainer.IdDepot).Code
            Else
                If (aContainer.IdLocalisationEtendue > 0) Then
                    Dim localEtendue As LocalisationEtendue = (New LocalisationEtendueContexte).ObtenirLocalisationEtendue(aContainer.IdLocalisationEtendue, False)
                    Dim depot As Depot = DepotContexte.ObtenirUnDepot(Session, localEtendue.IdDepot)
                    If depot IsNot Nothing Then
                        aContainer.CodeDepot = depot.Code
                    End If
                Else
                    ' Neither a depot nor a location is set, so CodeDepot is set to empty rather
                    ' than left unset.
                    aContainer.CodeDepot = String.Empty
                End If

            End If

            ' loadAllInfos adds a FetchObjet call per row. When an admin unit is set, it also adds
            ' an admin-unit lookup to fill its code.
            If loadAllInfos Then
                FetchObjet(aContainer)
                If aContainer.IdUniteAdministrative <> 0 Then
                    aContainer.CodeUniteAdministrative = UniteAdministrative.GetUniteAdministrative(Session, aContainer.IdUniteAdministrative).Code
                End If
            End If
        End With
        Return aContainer
    End Function

    ''' <summary>
    ''' Free search over non-deleted containers. It can add a security fragment, a prefix match on
    ''' one chosen column, a convention and a content type. Results are not ordered. textSearch must
    ''' not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Function FindContainersBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long, ByVal contentType As String,
                                     ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant) Implements IContenantDAL.FindContainersBy
        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of Contenant)

        Dim clause As New StringBuilder

        Try

            command = New OracleCommand
            command.Connection = ConnextionOracle
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            For Each columnName As String In nomColumns
                clause.Append(aliasContenant & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsLocalisation
                clause.Append(aliasLocalisation & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsDepot
                clause.Append(aliasDepot & "." & columnName & ", ")
            Next

            selectClause = String.Format(selectClause, clause.ToString.TrimEnd(CChar(", "), CChar(" ")))
            ' The base text has no WHERE, so the deletion test opens it and every later filter
            ' starts with AND.
            command.CommandText = selectClause & " where O.SUPPRIME <> 'O' "

            ' An empty grant list adds no admin-unit restriction at all.
            If securUnitAdmGrantReadList.Count > 0 Then
                command.CommandText &= FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
            End If

            If (Not String.IsNullOrEmpty(textSearch.Trim())) Then
                command.CommandText &= " AND lower(c.noContenant) like :textSearch"
                ' The column is chosen by rewriting the default expression. "CodeDepot" gives
                ' "lower(D.Code) like :textSearch". Any other typeSearch keeps the container
                ' number.
                If (typeSearch = "Description") Then
                    command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(O.Description)")
                ElseIf (typeSearch = "CodeLocalisation") Then
                    command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(L.Code)")
                ElseIf (typeSearch = "CodeDepot") Then
                    command.CommandText = command.CommandText.Replace("lower(c.noContenant)", "lower(D.Code)")
                End If

                ' This makes a lowercase prefix match: "ABC" binds "abc%", and "ab%" is bound as
                ' "ab%" without adding another wildcard.
                If (textSearch(textSearch.Length - 1) <> "%") Then
                    AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower + "%")
                Else
                    AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
                End If
            End If

            ' 0 means no convention filter.
            If (idConvention <> 0) Then
                command.CommandText &= " AND O.IDCONVENTION = :IdConvention"
                AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)
            End If

            If (contentType <> "T") Then ' "T" = TOUS les contenus
                command.CommandText &= " AND C.TYPECONTENU = :contentType"
                AddParamToCommand(command, "contentType", OracleDbType.Varchar2, contentType)
            End If

            reader = command.ExecuteReader
            Do While reader.Read
                result.Add(CreateContainerFromDataReader(reader, True))
            Loop
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same filters as FindContainersBy but always on the depot code, using the two-branch UNION so
    ''' that depots reached either way are found. Filters are removed with Replace rather than
    ''' appended.
    ''' </summary>
    Public Function FindContainersByDeposit(ByVal textSearch As String, ByVal idConvention As Long, ByVal contentType As String, ByVal securUnitAdmGrantReadList As List(Of Long),
                                            ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant) Implements IContenantDAL.FindContainersByDeposit

        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of Contenant)
        Try
            command = New OracleCommand
            command.Connection = ConnextionOracle
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text
            ' Each placeholder appears in both branches of the union, so parameters are bound by name.
            command.BindByName = True
            command.CommandText = selectClauseForDeposit

            command.CommandText = command.CommandText.Replace("O.SUPPRIME <> 'O' ", "O.SUPPRIME <> 'O' ")

            ' Replace edits every occurrence, so the security fragment lands in both UNION
            ' branches.
            If securUnitAdmGrantReadList.Count > 0 Then
                command.CommandText = command.CommandText.Replace("O.SUPPRIME <> 'O' ", "O.SUPPRIME <> 'O' " & FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList))
            End If


            ' Blank text removes the depot-code filter from both branches. Otherwise the same
            ' prefix pattern as FindContainersBy is bound once and applies to both branches by
            ' name.
            If (Not String.IsNullOrEmpty(textSearch.Trim())) Then
                If (textSearch(textSearch.Length - 1) <> "%") Then
                    AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower + "%")
                Else
                    AddParamToCommand(command, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
                End If
            Else
                command.CommandText = command.CommandText.Replace(" AND lower(D.Code) like :textSearch", "")
            End If

            ' The convention is always bound, with no special case for 0.
            AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)
            ' "T" strips the content-type filter from both branches, so no contentType parameter
            ' is needed.
            If (contentType = "T") Then
                command.CommandText = command.CommandText.Replace(" AND C.TYPECONTENU = :contentType", "")
            Else
                AddParamToCommand(command, "contentType", OracleDbType.Varchar2, contentType)
            End If

            reader = command.ExecuteReader
            Do While reader.Read
                result.Add(CreateContainerFromDataReader(reader, True))
            Loop
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)

        Finally

            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Looks up one non-deleted container by number, ignoring case, with optional convention and
    ''' type filters. It returns Nothing when no row matches.
    ''' </summary>
    Public Function FindContainersByNumber(ByVal idConvention As Long, ByVal containerType As String, ByVal containerNumber As String) As Contenant Implements IContenantDAL.FindContainersByNumber
        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim result As Contenant = Nothing
        Dim clause As New StringBuilder

        Try
            command = New OracleCommand
            command.Connection = ConnextionOracle
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text

            For Each columnName As String In nomColumns
                clause.Append(aliasContenant & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsLocalisation
                clause.Append(aliasLocalisation & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsDepot
                clause.Append(aliasDepot & "." & columnName & ", ")
            Next

            selectClause = String.Format(selectClause, clause.ToString.TrimEnd(CChar(", "), CChar(" ")))

            command.CommandText = selectClause & " where O.SUPPRIME <> 'O' "

            ' lower on both sides makes "ab-1" match "AB-1".
            command.CommandText &= " AND lower(c.noContenant) = lower(:ContainerNumber)"
            AddParamToCommand(command, "ContainerNumber", OracleDbType.Varchar2, containerNumber)

            If (idConvention <> 0) Then
                command.CommandText &= " AND O.IDCONVENTION = :IdConvention"
                AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idConvention)
            End If

            If (containerType <> "T") Then
                command.CommandText &= " AND C.TYPECONTENU = :containerType"
                AddParamToCommand(command, "containerType", OracleDbType.Varchar2, containerType)
            End If
            ' SingleRow returns at most one row. With no ORDER BY, which row comes back when
            ' several share a number is not fixed.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                result = CreateContainerFromDataReader(reader, True)
            End If
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return result

    End Function


    ''' <summary>
    ''' Builds an " AND (...)" predicate over admin units. Example: grant [5, 7], units [5], levels
    ''' [2] gives " AND (O.IDUNITEADMINISTRATIVE IS NULL OR (O.IDUNITEADMINISTRATIVE=5 AND
    ''' (O.CONFIDENTIALITYLEVEL IS NULL OR O.CONFIDENTIALITYLEVEL &lt;=2)) OR
    ''' (O.IDUNITEADMINISTRATIVE=7))". The ids are Long values written as literals.
    ''' </summary>
    Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long)) As String

        Dim strUnitAdmSecurity As New StringBuilder
        Dim confidentialityLevel As Integer
        Dim index As Integer
        ' confidentialityLevelList is read by the same index as securUnitAdmList. An empty level
        ' list drops every confidentiality limit.
        Dim nbSecLevels As Integer = confidentialityLevelList.Count()

        ' Objects with no admin unit always pass this filter.
        strUnitAdmSecurity.Append(" AND (O.IDUNITEADMINISTRATIVE IS NULL")

        For Each idUnitAdm As Long In securUnitAdmGrantReadList

            ' A zero id adds no branch.
            If (idUnitAdm <> 0) Then
                strUnitAdmSecurity.Append(" OR (O.IDUNITEADMINISTRATIVE=" + idUnitAdm.ToString)

                If nbSecLevels > 0 Then

                    ' -1 means no level was found. A unit missing from securUnitAdmList gets no
                    ' confidentiality limit. IndexOf uses the first occurrence when an id appears
                    ' twice.
                    confidentialityLevel = -1

                    index = securUnitAdmList.IndexOf(idUnitAdm)
                    If (index > -1) Then
                        confidentialityLevel = confidentialityLevelList(index)
                    End If

                    ' A level of 0 still restricts, to rows with a null level or a level of 0.
                    If confidentialityLevel > -1 Then
                        strUnitAdmSecurity.Append(" AND (O.CONFIDENTIALITYLEVEL IS NULL OR O.CONFIDENTIALITYLEVEL <=" + confidentialityLevel.ToString + ")")
                    End If

                End If

                strUnitAdmSecurity.Append(")")
            End If

        Next

        ' Closes the group opened with "IS NULL", so the OR branches cannot escape the preceding
        ' AND filters.
        strUnitAdmSecurity.Append(")")
        Return strUnitAdmSecurity.ToString
    End Function

    ''' <summary>
    ''' Non-deleted containers of a convention, restricted by admin unit when a grant list is given,
    ''' loaded with full information and ordered by number.
    ''' </summary>
    Public Function GetListeContenantPar(ByVal idconvention As Long, ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of Contenant) Implements IContenantDAL.GetListeContenantPar
        Dim strSecurUnitAdmGrantRead As String = String.Empty

        If securUnitAdmGrantReadList.Count() > 0 Then
            strSecurUnitAdmGrantRead = FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If


        Dim query As New QueryList(idconvention, strSecurUnitAdmGrantRead)
        Return GenererEtExecuterSelectClause(New InjectCommand(AddressOf query.ObtenirList), True)
    End Function

    Public Function ObtenirListeContenantType(ByVal idconvention As Long, ByVal TypeContenu As Integer) As SortableBindingList(Of Contenant) Implements IContenantDAL.ObtenirListeContenantType
        Dim query As New QueryListType(idconvention, TypeContenu)
        Return GenererEtExecuterSelectClause(New InjectCommand(AddressOf query.ObtenirList), True)
    End Function

    ''' <summary>
    ''' Containers of one sender, with full information. This query has no SUPPRIME test, so deleted
    ''' containers are returned as well.
    ''' </summary>
    Public Function ObtenirListeContenantParExpediteur(idExpediteur As Long) As SortableBindingList(Of Contenant) Implements IContenantDAL.ObtenirListeContenantParExpediteur

        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        Dim result As New SortableBindingList(Of Contenant)
        Try
            Dim clause As New StringBuilder

            command = New OracleCommand
            command.Connection = ConnextionOracle
            Session.BindToTransaction(command)
            command.CommandType = CommandType.Text

            For Each columnName As String In nomColumns
                clause.Append(aliasContenant & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsLocalisation
                clause.Append(aliasLocalisation & "." & columnName & ", ")
            Next

            For Each columnName As String In nomColumnsDepot
                clause.Append(aliasDepot & "." & columnName & ", ")
            Next

            selectClause = String.Format(selectClause, clause.ToString.TrimEnd(CChar(", "), CChar(" ")))

            command.CommandText = selectClause & " where C.IDEXPEDITEUR = :IdExpediteur "
            AddParamToCommand(command, "IdExpediteur", OracleDbType.Int64, idExpediteur)

            reader = command.ExecuteReader
            Do While reader.Read
                result.Add(CreateContainerFromDataReader(reader, True))
            Loop
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates the OBJET part first, then every SYGID_CONTENANT column except the key. It uses the
    ''' same reflection and value conversions as CreerUnContenant, so a zero Long other than
    ''' Capacite is passed as Nothing.
    ''' </summary>
    Public Sub MettreAJourUnContenant(ByVal unite As Contenant) Implements IContenantDAL.MettreAJourUnContenant
        UpdateObjet(unite, unite.UpdateModifieLe, True)

        Dim aCommand As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(New Throwable(Of IDbCommand)(AddressOf Session.Connection.CreateCommand), "MettreAJOurUnContenant")
        Session.BindToTransaction(aCommand)

        Dim setClause As New StringBuilder
        For i As Integer = 1 To propertyNames.Length - 1
            Dim genericParam As IDataParameter = aCommand.CreateParameter
            Dim pInfo As PropertyInfo = unite.GetType.GetProperty(propertyNames(i))
            ' For i = 1 this appends "NOCONTENANT = :NoContenant, ".
            setClause.Append(nomColumns(i) & " = :" & pInfo.Name & ", ")
            genericParam.ParameterName = pInfo.Name
            Select Case pInfo.PropertyType.ToString
                Case GetType(String).ToString
                    genericParam.Value = pInfo.GetValue(unite, Nothing)
                Case GetType(Long).ToString
                    If pInfo.Name = "Capacite" Then
                        genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Long)
                    Else
                        genericParam.Value = IIf(CType(pInfo.GetValue(unite, Nothing), Long) = 0, Nothing, pInfo.GetValue(unite, Nothing))
                    End If
                Case GetType(Boolean).ToString
                    genericParam.Value = IIf(CType(pInfo.GetValue(unite, Nothing), Boolean), "1", "0")
                Case GetType(Date).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), DateTime)
                Case GetType(Contenant.ETAT).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.ETAT).ToString("d")
                Case GetType(Contenant.STATUT).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.STATUT).ToString("d")
                Case GetType(Contenant.TYPECONTENU).ToString
                    genericParam.Value = CType(pInfo.GetValue(unite, Nothing), Contenant.TYPECONTENU).ToString("d")
            End Select
            aCommand.Parameters.Add(genericParam)
        Next
        ' The key parameter is added after the SET parameters. Its name differs from every
        ' property name, so it cannot collide with them.
        Dim whereParam As IDataParameter = aCommand.CreateParameter
        whereParam.ParameterName = "idcontenant"
        whereParam.Value = unite.ID
        aCommand.Parameters.Add(whereParam)

        ' Trims the trailing ", " before the pairs go into {0}.
        aCommand.CommandText = String.Format(updateClause, setClause.ToString.TrimEnd(","c, " "c))
        Try
            MyTableConfiguration.Handler(Of Integer)(New Throwable(Of Integer)(AddressOf aCommand.ExecuteNonQuery), "CreerUneCirculation")
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Returns the first row, or Nothing when the id is missing or the container is deleted.
    ''' </summary>
    Public Function ObtenirUnContenant(ByVal id As Long, ByVal loadAllInfos As Boolean) As Contenant Implements IContenantDAL.ObtenirUnContenant
        Dim query As New Query(id)
        Dim results As SortableBindingList(Of Contenant) = GenererEtExecuterSelectClause(New InjectCommand(AddressOf query.ObtenirUnEntity), loadAllInfos)
        If results.Count > 0 Then
            Return results.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds only a deleted container and always loads full information, as a source for restore or
    ''' permanent deletion.
    ''' </summary>
    Public Function ObtenirUnContenantSupprime(ByVal id As Long) As Contenant Implements IContenantDAL.ObtenirUnContenantSupprime
        Dim query As New Query(id)
        Dim results As SortableBindingList(Of Contenant) = GenererEtExecuterSelectClause(New InjectCommand(AddressOf query.ObtenirUnEntitySupprime), True)
        If results.Count > 0 Then
            Return results.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Supprimer un contenant
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Public Sub SupprimerUnContenant(obj As GEDObjet) Implements IContenantDAL.SupprimerUnContenant
        ' The location link is cleared before the object is deleted. This call sits outside the
        ' Try, so its own DALException propagates without a second log entry.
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
    ''' <summary>
    ''' Permanently removes the summaries still attached to the deleted container, one by one,
    ''' before removing the object itself. The children go first.
    ''' </summary>
    Public Sub SupprimerUnContenantPermanently(obj As GEDObjet) Implements IContenantDAL.SupprimerUnContenantPermanently
        Try
            Dim listContenuSommaire As SortableBindingList(Of ContenuSommaire)
            Dim contenuSommaireDal As IContenuSommaireDAL = ContenuSommaire.GetIDAL(Session)
            listContenuSommaire = contenuSommaireDal.GetListeContenuSommaireParContenantSupprime(obj.ID)
            For Each item As ContenuSommaire In listContenuSommaire
                contenuSommaireDal.SupprimerUnContenuSommairePermanently(item)
            Next

            DeleteObjetPermanently(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SuprimerUnContenantPermanently'", ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Restaurer un contenant
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Public Sub RestaurerUnContenant(ByVal obj As GEDObjet) Implements IContenantDAL.RestaurerUnContenant
        Try
            ' Failures are logged and rethrown as they are.
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestaurerUnContenant'", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets IDLOCALISATIONETENDUE to null for one container by binding DBNull, and leaves every
    ''' other column untouched.
    ''' </summary>
    Public Sub DesassocierLocalisationDuContenant(idContenant As Long) Implements IContenantDAL.DesassocierLocalisationDuContenant
        Dim command As New OracleCommand
        Dim idcontenantParam As New OracleParameter
        Try
            command.CommandType = CommandType.Text
            command.Connection = ConnextionOracle
            Session.BindToTransaction(command)
            command.CommandText = "UPDATE SYGID_CONTENANT SET "
            command.CommandText &= "IDLOCALISATIONETENDUE = :DbNull"

            ' The parameter created at declaration is replaced here and never used.
            idcontenantParam = New OracleParameter
            idcontenantParam.OracleDbType = OracleDbType.Varchar2
            idcontenantParam.Value = DBNull.Value
            idcontenantParam.ParameterName = "DbNull"
            command.Parameters.Add(idcontenantParam)

            command.CommandText &= " WHERE IDCONTENANT = :idContenant"
            idcontenantParam = New OracleParameter
            idcontenantParam.OracleDbType = OracleDbType.Int64
            idcontenantParam.Value = idContenant
            idcontenantParam.ParameterName = "idContenant"
            command.Parameters.Add(idcontenantParam)

            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction DesassocierLocalisationDuContenant", ex)
            ' The message reads ERRORMESSAGE with this method's name, followed by the original
            ' message. The original is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "DesassocierLocalisationDuContenant") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Both interface members map to this method. Each call draws the next value of the sequence
    ''' rather than reading a maximum, so two calls never return the same number. On failure the
    ''' original exception is only logged, not attached.
    ''' </summary>
    Public Function ObtenirSequenceurMax() As Long Implements IContenantDAL.ObtenirSequenceurMax, IContenantDAL.ObtenirSequenceur
        Dim command As OracleCommand = Nothing
        Try
            command = CreateOracleTextCommand("SELECT seq_sygid_contenant.NEXTVAL AS newID FROM dual", ConnextionOracle)
            Session.BindToTransaction(command)
            Return Long.Parse(command.ExecuteScalar().ToString())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ObtenirSequenceurMax'", ex)
            Throw New DALException("An exception occured while trying to generate a new ID in the Oracle data source.")
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Function

End Class
