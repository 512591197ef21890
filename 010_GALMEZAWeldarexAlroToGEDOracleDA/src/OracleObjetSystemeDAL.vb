' Oracle data access for the document tree: it lists the children of a parent object, pages and
' sorts detail lists, finds the deleted objects of a convention, walks folder hierarchies and
' looks objects up by id, title or file name. Each method builds its SQL text, attaches the
' command to the session's connection and transaction, runs it and maps rows into ObjetSysteme
' instances. Several list methods map rows through CreateObjectParentFromDataReaderDetail, which
' loads each object again by id. Caller-supplied comma lists pass through ValidateIdList, and free
' sort columns through ValidateColumnName, before they are spliced into SQL; scalar values go in
' as bind parameters. Failures are logged through the shared logger and rethrown as DALException
' built from ERRORMESSAGE.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports System.Text
Imports System.Text.RegularExpressions

Public Class OracleObjetSystemeDAL : Inherits OracleObjetDAL : Implements IObjetSystemeDAL

#Region "Propriétés"
    ''' <summary>
    ''' Format template for the DALException messages thrown here: {0} takes the method name, and
    ''' the caught exception's message is appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Shared select for the detail and deleted-object queries; callers append a WHERE clause.
    ''' Readers use fixed positions: 0 id, 1 idparent, 2 modifiele, 3 creele, 4 titre, 5
    ''' description, 6 creepar, 7 modifiepar, 8 type, 9 objetsecuresid, 10 IdConvention, 11 Icone,
    ''' 12 unit code, 13 Etat, 14 classification code, 15 NumeroSequence, 16 Volume, 17 NoContenant,
    ''' 18 CorbeilleLe, 19 CorbeillePar, 20 dateOuvDoc, so reordering columns breaks them.
    ''' Type-specific tables join only for a matching objet.type, and dateOuvDoc takes its date from
    ''' the table joined for types 13, 8, 2, 11 or 14, else null.
    ''' </summary>
    Private Const SQLFETCHOBJET As String = "SELECT objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, Sygid_UniteAdministrative.code, Calendrier.Etat, CodeClassification.Code as expr1, Calendrier.NumeroSequence, sygid_dossierphysique.Volume, sygid_contenant.NoContenant, objet.CorbeilleLe, objet.CorbeillePar, (case objet.type when 13 then dossier.dateouverture when 8 then Sygid_dossierphysique.DateOuverture when 2 then fichier.datedudocument when 11 then email.datedudocument when 14 then fichedescriptive.datedudocument else null end) as dateOuvDoc " & _
                                            " FROM objet LEFT OUTER JOIN sygid_UniteAdministrative" & _
                                            " On Sygid_UniteAdministrative.IDUniteAdministrative = objet.IDUniteAdministrative LEFT OUTER JOIN Calendrier" & _
                                            " ON Calendrier.IDOBJET = Objet.ID LEFT OUTER JOIN CodeClassification" & _
                                            " On CodeClassification.Id = Calendrier.IdCode LEFT OUTER JOIN Sygid_dossierphysique" & _
                                            " on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = 8 LEFT OUTER JOIN sygid_contenant" & _
                                            " on sygid_contenant.idcontenant = objet.id and objet.type = 9 LEFT OUTER JOIN Dossier" & _
                                            " on Dossier.objetid = Objet.id and (objet.type = 3 or objet.type = 13 or objet.type = 15) LEFT OUTER JOIN Fichier" & _
                                            " on Fichier.objetid  = Objet.id and objet.type = 2 LEFT OUTER JOIN Email" & _
                                            " on Email.objetid = Objet.id and objet.type = 11 LEFT OUTER JOIN fichedescriptive" & _
                                            " on fichedescriptive.objetid = Objet.id and objet.type = 14 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJET.ID"
    ''' <summary>
    ''' Shared by all instances; each catch block in this class logs through it before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Objets / Services / Transactions"

    ''' <summary>
    ''' Session comes from the base class; CType throws InvalidCastException if its connection is
    ''' not an ODP.NET OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Builds the tree-level child list of idParent. Each row carries id, title, description, type
    ''' and a count of that row's own visible children, and the list is ordered by title. Which
    ''' types come back depends on the hide switches and on HideIMDFolderGM. How each row is mapped
    ''' depends on HideDeniedObjects and isAdmin.
    ''' </summary>
    Function GetParentListe(ByVal idParent As Long, ByVal securUnitAdmList As Generic.List(Of Long), ByVal confidentialityLevelList As Generic.List(Of Integer), ByVal securUnitAdmGrantReadList As Generic.List(Of Long), ByVal countInTitle As Boolean, ByVal isAdmin As Boolean, ByRef params As Parametres, Optional loadFromIS As Boolean = False) As ParentListe Implements IObjetSystemeDAL.GetParentListe
        Const ERRMSGGETPARENTLISTE As String = "Erreur à l'exécution de la fonction 'GetParentListe'"

        Dim objParentList As New ParentListe()
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing
        Dim objObjetSysteme As ObjetSysteme = Nothing
        Dim nbrChilds As Integer
        Dim HideFolderVisible As Boolean = False
        ' HideIMDFolderGM holds comma-separated entries; Split leaves each entry untrimmed, and
        ' the result is checked against idParent to choose the type list.
        Dim array() As String = params.HideIMDFolderGM.Split(Char.Parse(","))
        Dim query As String = String.Empty

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection

        Session.BindToTransaction(objCommand)

        ' The home-page and IS hide settings are separate switches; loadFromIS picks which one
        ' decides whether type 13 rows can appear.
        If Not loadFromIS Then
            HideFolderVisible = params.HideIMDFolderHomePage
        Else
            HideFolderVisible = params.HideIMDFolderAlrotoIS
        End If
        ' Récupération des parents visibles dans l'imd des détails
        If HideFolderVisible = True Then
            ' The three queries differ only in their type list: type 13 rows appear only when the
            ' chosen hide switch is off and idParent is not in HideIMDFolderGM; otherwise only
            ' types 3 and 15 come back. The correlated subquery counts children not marked
            ' deleted. It treats a missing CSP_DYNAMICFORM row as HIDEFORM '0', so children
            ' without a form are counted and only forms flagged '1' are skipped.
            query = "SELECT objet.id, objet.titre, objet.description, objet.type, " & _
                    "(SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " & _
                    "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' " & _
                    " and NVL (HIDEFORM , '0') <> '1' ) " & _
                    "FROM objet WHERE objet.idParent = :IdParent AND objet.Supprime <> 'O' AND objet.type in (3,15)"
        Else
            If Not array.Contains(idParent) Then
                'Moins Plateforme et administration + le dossier Administration ++
                query = "SELECT objet.id, objet.titre, objet.description, objet.type, " & _
                        "(SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " & _
                        "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' and NVL (HIDEFORM , '0') <> '1' ) " & _
                        "FROM objet WHERE objet.idParent = :IdParent AND objet.Supprime <> 'O' AND objet.type in (3,13,15)"
            Else
                'Plateforme et administration + le dossier Administration ++
                query = "SELECT objet.id, objet.titre, objet.description, objet.type, " & _
                        "(SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " & _
                        "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' " & _
                        "and NVL (HIDEFORM , '0') <> '1' ) " & _
                        "FROM objet WHERE objet.idParent = :IdParent AND objet.Supprime <> 'O' AND objet.type in (3,15)"
            End If
        End If
        objCommand.CommandText = query

        ' Ajout du paramètre
        OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)

        ' Ajout des droits d'accès si nécessaire
        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            ' The security fragment starts with " AND (", so it must follow the WHERE clause and
            ' come before the ORDER BY appended next. It is skipped when permissive security is on
            ' or the caller has no granted units, and the child list is then not restricted by
            ' unit.
            objCommand.CommandText &= FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        objCommand.CommandText &= " ORDER BY objet.titre"
        Try
            objReader = objCommand.ExecuteReader()
            Do While objReader.Read()

                With objReader

                    ' Non-admin users with HideDeniedObjects get a fully reloaded object from
                    ' CreateObjectParentFromDataReaderDetail, which costs extra lookups per row
                    ' and uses column 4 as the child count. That path appends the count to the
                    ' title whatever countInTitle says. Everyone else gets a lightweight object
                    ' built from columns 0 to 4.
                    If params.HideDeniedObjects AndAlso Not isAdmin Then
                        objObjetSysteme = CreateObjectParentFromDataReaderDetail(.GetInt64(0), Convert.ToInt32(.GetValue(4)), False, objReader, params)
                    Else
                        objObjetSysteme = New ObjetSysteme
                        objObjetSysteme.ID = .GetInt64(0)

                        If Not .IsDBNull(1) Then
                            ' Title and description pass through BaseDAL.EncodeString, as in the
                            ' other row mappers here.
                            objObjetSysteme.Titre = BaseDAL.EncodeString(.GetString(1))
                        End If
                        If Not .IsDBNull(2) Then
                            objObjetSysteme.description = BaseDAL.EncodeString(.GetString(2))
                        End If

                        If Not .IsDBNull(3) Then
                            ' NUMBER columns come back as Decimal, so the type is read as Decimal,
                            ' narrowed to Int32 and cast to the enum.
                            objObjetSysteme.Type = CType(Convert.ToInt32(.GetDecimal(3)), GEDObjetTypes)
                        End If

                        ' COUNT(*) also arrives as a Decimal, hence GetValue plus Convert. For
                        ' example, "Archives" with 4 visible children becomes "Archives (4)" when
                        ' countInTitle is set, and a count of 0 leaves the title alone.
                        nbrChilds = Convert.ToInt32(.GetValue(4))
                        If nbrChilds > 0 Then
                            If countInTitle Then
                                objObjetSysteme.Titre &= " (" & nbrChilds.ToString() & ")"
                            End If
                        End If

                    End If

                End With
                ' Rows reach the list in title order because ORDER BY objet.titre was the last
                ' clause appended.
                objParentList.Add(objObjetSysteme)
            Loop

        Catch ex As Exception
            m_logger.Error(ERRMSGGETPARENTLISTE, ex)
            ' Any failure, including a bad conversion on one row, is logged and rethrown as
            ' DALException with the original as inner exception; the partly filled list is not
            ' returned.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetParentListe") & ex.Message, ex)
        Finally
            ' The Finally runs on success and failure alike, closing the reader before the command
            ' is disposed.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return objParentList

    End Function

    ''' <summary>
    ''' Returns one page of the detail view of idParent's children, with a total count, sorting and
    ''' filters. The WHERE clause is built once in strCmdWhere and feeds two statements on the same
    ''' command. The first is a COUNT(*) over the same joins, which sets TotalMatches. The second is
    ''' the sorted select, wrapped with extra columns and optionally paged, whose rows go through
    ''' CreateObjectParentFromDataReaderDetail. Filter lists arrive as comma strings and are
    ''' validated before being inlined, while idParent and the title filter are bound.
    ''' </summary>
    Public Function GetDetailParentListe(ByVal idParent As Long, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortColumn As String, ByVal sortOrder As Short, ByVal securUnitAdmList As Generic.List(Of Long), ByVal confidentialityLevelList As Generic.List(Of Integer), ByVal securUnitAdmGrantReadList As Generic.List(Of Long), ByRef params As Parametres, ByVal filterByObjectType As String, ByVal filterByObjectState As String, ByVal TitleFilter As String, ByVal formsOnlyFilter As Boolean, ByVal filterByUnitAdm As String) As DetailParentListe Implements IObjetSystemeDAL.GetDetailParentListe
        Const ERRMSGGETDETAILPARENTLISTE As String = "Erreur à l'exécution de la fonction 'GetDetailParentListe'"
        Dim objDetailParentList As New DetailParentListe
        Dim objCommand As OracleCommand
        Dim objReader As OracleDataReader = Nothing
        ' Default type list used when filterByObjectType is empty; a supplied list replaces it
        ' entirely rather than narrowing it.
        Dim types As String = "2, 3, 5, 6, 8, 11, 13, 14, 15"

        If Not String.IsNullOrEmpty(filterByObjectType) Then
            ' ValidateIdList throws ArgumentException here, before any SQL runs, if the list holds
            ' anything other than digits, minus signs, spaces and commas.
            types = ValidateIdList(filterByObjectType)
        End If
        ' Every detail row is a child of idParent that is not marked deleted and whose type is in
        ' the inlined list.
        Dim strCmdWhere As String = " WHERE objet.idParent = :IdParent AND objet.type IN (" & types & ") AND objet.SUPPRIME <> 'O' "

        ' Si filtre d'états pour les détails
        If Not String.IsNullOrEmpty(filterByObjectState) Then
            ' Etat comes from the outer join on Calendrier, so a state filter also drops children
            ' with no calendar row, whose Etat is null.
            strCmdWhere &= " AND Calendrier.Etat IN (" & ValidateIdList(filterByObjectState) & ")"
        End If

        ' Filtre sur les unités administratives
        If Not String.IsNullOrEmpty(filterByUnitAdm) Then
            ' Type 3 rows with no unit are kept even under a unit filter: "4,7" returns the
            ' children of units 4 or 7 plus unassigned type 3 rows.
            strCmdWhere &= " AND (objet.IDUniteAdministrative IN (" & ValidateIdList(filterByUnitAdm) & ") OR (objet.type = 3 AND objet.IDUniteAdministrative is NULL))"
        End If

        'filtre sur titre
        If Not String.IsNullOrEmpty(TitleFilter) Then
            ' Title and filter are both uppercased and converted to US7ASCII to drop accents,
            ' as a contains match. The filter is bound, not inlined.
            strCmdWhere &= " AND CONVERT(upper(objet.titre), 'US7ASCII') LIKE '%' || CONVERT(:titleFilter, 'US7ASCII') || '%'"
        End If

        ' Ajout des droits d'accès si nécessaire
        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            strCmdWhere &= FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        'filtre uniquement sur les formulaires dynamiques dans les detailslist de la bascul. d'administration documentaire
        If formsOnlyFilter Then
            ' Fichier is joined only for type 2 rows, so this filter also removes every child of
            ' any other type.
            strCmdWhere &= " AND fichier.DYNAMICFORM = '1'"
        End If

        ' HIDEFORM comes from the unconditional CSP_DYNAMICFORM join; NVL keeps children with no
        ' form row and drops only those flagged '1'.
        strCmdWhere &= " AND NVL (HIDEFORM, '0') <> '1' "

        ' The sort clauses are appended to query only; the count statement below is rebuilt from
        ' strCmdWhere, so it carries no ORDER BY.
        Dim query As String = SQLFETCHOBJET & strCmdWhere

        ' Tri
        If Not String.IsNullOrEmpty(sortColumn) Then
            ' Known columns get tailored ordering. For Etat, type 3 rows and rows without a state
            ' both sort as -1, so they come first when ascending. Null codes sort as '-'. A
            ' missing dateOuvDoc is replaced by a fixed early date, so it sorts first when
            ' ascending. Titles sort on their first 700 characters. Any other column name must
            ' pass ValidateColumnName.
            If sortColumn = "Calendrier.Etat" Then
                query &= " ORDER BY NVL((case objet.type when 3 then -1 else Calendrier.Etat end), -1)"
            ElseIf sortColumn = "CodeClassification.Code" OrElse sortColumn = "Sygid_UniteAdministrative.Code" Then
                query &= " ORDER BY NVL(" & sortColumn & ", '-')"
            ElseIf sortColumn = "dateOuvDoc" Then
                query &= " ORDER BY NVL(" & sortColumn & ", TO_DATE('18000101', 'YYYYMMDD'))"
            ElseIf sortColumn = "objet.titre" Then
                query &= " ORDER BY SUBSTR (objet.titre,0,700)"
            Else
                query &= " ORDER BY " & ValidateColumnName(sortColumn)
            End If

            ' sortOrder 0 and 1 both mean ascending and any other value means descending; the
            ' classification sort applies the same direction to its tie-breakers.
            If sortOrder = 1 OrElse sortOrder = 0 Then
                query &= " ASC"
            Else
                query &= " DESC"
            End If

            ' Sorting by classification code breaks ties by calendar sequence number and then by
            ' volume, so rows sharing a code come out in sequence, then volume order.
            If sortColumn = "CodeClassification.Code" Then
                query &= ", Calendrier.NumeroSequence"
                If sortOrder = 1 OrElse sortOrder = 0 Then
                    query &= " ASC"
                Else
                    query &= " DESC"
                End If
                query &= ", sygid_dossierphysique.volume "
                If sortOrder = 1 OrElse sortOrder = 0 Then
                    query &= " ASC"
                Else
                    query &= " DESC"
                End If
            End If

            ' objet.id is always the last key, so rows with equal sort values keep the same
            ' relative order from one page request to the next; the ROWNUM paging below relies on
            ' that.
            query &= ", objet.id ASC"
        Else
            query &= " ORDER BY objet.id ASC"
        End If

        ' Parameters are attached once and stay on the command while its text is swapped for the
        ' count, the wrapped select and the paged select. Each of those texts uses :IdParent, and
        ' :titleFilter when a title filter is set.
        objCommand = OracleCommon.CreateOracleTextCommand(query, DataSourceConnection)
        Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)
        If Not String.IsNullOrEmpty(TitleFilter) Then
            ' The filter is uppercased before binding so that it lines up with upper(objet.titre)
            ' in the LIKE.
            OracleCommon.AddParamToCommand(objCommand, "titleFilter", OracleDbType.Varchar2, TitleFilter.ToUpper)
        End If
        Try
            ' The count takes SQLFETCHOBJET from its first upper-case FROM onward, which keeps the
            ' same joins and WHERE clause without the select list or any ORDER BY.
            Dim index As Integer = SQLFETCHOBJET.IndexOf("FROM")
            objCommand.CommandText = "SELECT COUNT(*) AS compte " & SQLFETCHOBJET.Substring(index) & strCmdWhere

            ' ExecuteScalar returns the count as a Decimal, and CType converts it to Long.
            objDetailParentList.TotalMatches = CType(objCommand.ExecuteScalar(), Long)

            ' The wrapper puts four columns in front of the sorted rows. Column 0 is the visible
            ' child count. Column 1 is an id from the first OBJET_REF row in which this object is
            ' either side, with both sides undeleted. Column 2 is the status of one task whose
            ' principal reference is this object and whose status is not 4. Column 3 is ROWNUM.
            ' SQLFETCHOBJET's columns follow from position 4, so id is 4, unit code 16, Volume 20
            ' and dateOuvDoc 24, the positions CreateObjectParentFromDataReaderDetail reads.
            objCommand.CommandText = "SELECT (SELECT count(*) FROM objet OBJ2" & vbCrLf & New String(ControlChars.Tab, 9) & _
                                            "LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID = OBJ2.ID" & vbCrLf & New String(ControlChars.Tab, 9) & _
                                            "WHERE OBJ2.idParent = P.id AND OBJ2.SUPPRIME  <> 'O' and NVL (HIDEFORM , '0') <> '1' ), " & _
                              "(SELECT OBJ1.ID FROM OBJET_REF INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' WHERE (ID_OBJET1 = P.id OR ID_OBJET2 = P.id) AND ROWNUM = 1) , " & _
                              "(SELECT STATUS FROM WOFL_TASK INNER JOIN OBJET OBJ3 ON WOFL_TASK.IDTASK = OBJ3.ID AND OBJ3.SUPPRIME <> 'O' where wofl_task.idrefprincipal = P.id and wofl_task.status <> 4 and ROWNUM = 1) , " & _
                              "ROWNUM, P.* FROM (" & query & ") p"

            ' Pagination
            If Not (pageIndex < 0 Or pageSize < 1) Then
                ' Pages are 1-based: pageIndex 3 with pageSize 20 gives maxIndex 60 and minIndex
                ' 41, that is, rows 41 to 60. ROWNUM is applied on top of the already sorted
                ' subquery, and rNum is added as the last column, so the positions above do not
                ' move. A negative pageIndex or a pageSize below 1 skips paging and returns every
                ' row.
                objCommand.CommandText = "SELECT * FROM (SELECT R.*, ROWNUM AS rNum FROM (" & objCommand.CommandText & " WHERE ROWNUM <= :maxIndex) R ) WHERE (rNum >= :minIndex)"
                OracleCommon.AddParamToCommand(objCommand, "minIndex", OracleDbType.Int32, (pageIndex - 1) * pageSize + 1)
                OracleCommon.AddParamToCommand(objCommand, "maxIndex", OracleDbType.Int32, pageIndex * pageSize)
            End If

            objReader = objCommand.ExecuteReader()
            Do While objReader.Read()
                ' Column 0 supplies the child count appended to the title, and column 4 the id
                ' that the mapper reloads.
                objDetailParentList.Add(CreateObjectParentFromDataReaderDetail(objReader.GetInt64(4), Convert.ToInt32(objReader.GetValue(0)), True, objReader, params))
            Loop

        Catch ex As Exception
            m_logger.Error(ERRMSGGETDETAILPARENTLISTE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailParentListe") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
        Return objDetailParentList
    End Function

    ''' <summary>
    ''' Lists the objects of a convention that are marked deleted (SUPPRIME 'O'), optionally
    ''' filtered by deletion date range or by the user who deleted them. Each row is mapped by
    ''' CreateDeletedObjectFromDataReader from the SQLFETCHOBJET column layout.
    ''' </summary>
    Private Function GetDetailObjetSupprimeListe(ByVal conventionID As Long, ByVal typeSearch As String, ByVal dtSearchDe As Date, ByVal dtSearchA As Date, ByVal textSearchDe As String, ByVal textSearchA As String) As DetailParentListe Implements IObjetSystemeDAL.GetDetailObjetSupprimeListe
        Const ERRMSGGETDETAILPARENTLISTE As String = "Erreur à l'exécution de la fonction 'GetDetailParentListe'"

        Dim objDetailParentList As New DetailParentListe
        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        objCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHOBJET & " WHERE SUPPRIME = 'O' AND OBJET.IDCONVENTION = :IdConvention", DataSourceConnection)
        Session.BindToTransaction(objCommand)

        'requete avec criteres
        OracleCommon.AddParamToCommand(objCommand, "IdConvention", OracleDbType.Int64, conventionID)

        ' A Date equal to Nothing is Date.MinValue, so the filters run only when a start date or a
        ' start text was given; otherwise rows come ordered by id. Suppose the outer test passes
        ' but typeSearch matches neither case, or the matching case lacks its own start value.
        ' Then no clause and no ORDER BY is added, and all deleted objects of the convention come
        ' back in no set order.
        If dtSearchDe <> Nothing Or Not String.IsNullOrEmpty(textSearchDe) Then
            Select Case typeSearch
                Case "DateSuppression"
                    ' A missing end date falls back to the start date, and the bound is pushed one
                    ' day later so the whole last day is covered. Searching a single day D matches
                    ' CorbeilleLe from midnight on D up to midnight on D+1.
                    If dtSearchA = Nothing Then dtSearchA = dtSearchDe
                    If dtSearchDe <> Nothing Then
                        objCommand.CommandText = objCommand.CommandText + " and OBJET.CORBEILLELE between :dtSearchDe and :dtSearchA"
                        OracleCommon.AddParamToCommand(objCommand, "dtSearchDe", OracleDbType.Date, dtSearchDe)
                        OracleCommon.AddParamToCommand(objCommand, "dtSearchA", OracleDbType.Date, dtSearchA.AddDays(1))
                        objCommand.CommandText = objCommand.CommandText + " ORDER BY OBJET.CORBEILLELE "
                    End If
                Case "Usager"
                    If Not String.IsNullOrEmpty(textSearchDe) Then
                        If String.IsNullOrEmpty(textSearchA) Then
                            objCommand.CommandText = objCommand.CommandText + " and OBJET.CORBEILLEPAR LIKE :textSearchDe "
                            ' With only a start text the search is a prefix match, so "dup" is
                            ' bound as "dup%". With both texts it is an inclusive string range.
                            OracleCommon.AddParamToCommand(objCommand, "textSearchDe", OracleDbType.Varchar2, textSearchDe & "%")
                        Else
                            objCommand.CommandText = objCommand.CommandText + " and OBJET.CORBEILLEPAR BETWEEN :textSearchDe AND :textSearchA "
                            OracleCommon.AddParamToCommand(objCommand, "textSearchDe", OracleDbType.Varchar2, textSearchDe)
                            OracleCommon.AddParamToCommand(objCommand, "textSearchA", OracleDbType.Varchar2, textSearchA)
                        End If
                        ' Both user searches return rows ordered by the name of the user who
                        ' deleted the object.
                        objCommand.CommandText = objCommand.CommandText + " ORDER BY OBJET.CORBEILLEPAR "
                    End If
            End Select
        Else
            objCommand.CommandText = objCommand.CommandText + " ORDER BY OBJET.ID "
        End If

        Try
            objReader = objCommand.ExecuteReader()
            Do While objReader.Read()
                objDetailParentList.Add(CreateDeletedObjectFromDataReader(objReader))
            Loop

        Catch ex As Exception
            m_logger.Error(ERRMSGGETDETAILPARENTLISTE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailParentListe") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return objDetailParentList
    End Function

    ''' <summary>
    ''' Returns only the ids of the convention's deleted objects, in ascending order, or an empty
    ''' list when there are none.
    ''' </summary>
    Private Function GetObjetsSupprimesIDListe(ByVal conventionID As Long) As List(Of Long) Implements IObjetSystemeDAL.GetObjetsSupprimesIDListe
        Const ERRMSGGETOBJETSSUPPRIMESIDLISTE As String = "Erreur à l'exécution de la fonction 'GetObjetsSupprimesIDListe'"

        Dim objList As New List(Of Long)()
        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        objCommand = OracleCommon.CreateOracleTextCommand("SELECT ID FROM OBJET WHERE SUPPRIME = 'O' AND OBJET.IDCONVENTION = :IdConvention ORDER BY ID ", DataSourceConnection)
        Session.BindToTransaction(objCommand)

        'requete avec criteres
        OracleCommon.AddParamToCommand(objCommand, "IdConvention", OracleDbType.Int64, conventionID)

        Try
            objReader = objCommand.ExecuteReader()
            Do While objReader.Read()
                objList.Add(objReader.GetInt64(0))
            Loop
        Catch ex As Exception
            m_logger.Error(ERRMSGGETOBJETSSUPPRIMESIDLISTE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsSupprimesIDListe") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Maps one SQLFETCHOBJET row from the deleted-object query. ModifieLe, CreerLe and
    ''' IdConvention are read without a null check, so a null in column 2, 3 or 10 throws and fails
    ''' the whole list. The calendar and classification objects are created first because the
    ''' computed classification code is written into them further down.
    ''' </summary>
    Private Function CreateDeletedObjectFromDataReader(ByRef objReader As OracleDataReader) _
        As ObjetSysteme

        Dim objObjetSysteme As New ObjetSysteme
        objObjetSysteme.CalendrierConservation = New Calendrier
        objObjetSysteme.CalendrierConservation.CalendrierCodeClassification = New CodeClassification

        With objReader
            objObjetSysteme.OSession = Session
            objObjetSysteme.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objObjetSysteme.IDParent = .GetInt64(1)
            objObjetSysteme.ModifieLe = .GetDateTime(2)
            objObjetSysteme.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objObjetSysteme.Titre = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetSysteme.description = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objObjetSysteme.CreerPar = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objObjetSysteme.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objObjetSysteme.Type = CType(Convert.ToInt32(.GetDecimal(8)), GEDObjetTypes)
            If Not .IsDBNull(9) Then objObjetSysteme.ObjetSecureSID = BaseDAL.EncodeString(.GetString(9))
            objObjetSysteme.IdConvention = .GetInt64(10)

            ' Type Fichier always gets the fixed icon key "VersionFichier"; other types use column
            ' 11 when it is not null.
            If objObjetSysteme.Type = GEDObjetTypes.Fichier Then
                objObjetSysteme.NumeroIcone = "VersionFichier"
            ElseIf Not .IsDBNull(11) Then
                objObjetSysteme.NumeroIcone = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then objObjetSysteme.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(12))
            ' Pour la contenant, c'est le code après:
            If objObjetSysteme.Type = GEDObjetTypes.Contenant AndAlso Not .IsDBNull(17) Then
                objObjetSysteme.Titre = BaseDAL.EncodeString(.GetString(17))
            End If
            ' The upcast refers to the same object, so the code written through objGEDObjet lands
            ' on objObjetSysteme's calendar. GetCalendrierCodeClassComplet is called once per row
            ' against the session.
            Dim objGEDObjet As GEDObjet = objObjetSysteme
            objObjetSysteme.PrintCodeClass = Calendrier.GetCalendrierCodeClassComplet(objGEDObjet, Session)
            objGEDObjet.CalendrierConservation.CalendrierCodeClassification.Code = objObjetSysteme.PrintCodeClass
            If Not .IsDBNull(18) Then objObjetSysteme.CorbeilleLe = .GetDateTime(18)
            If Not .IsDBNull(19) Then objObjetSysteme.CorbeillePar = BaseDAL.EncodeString(.GetString(19))
        End With

        Return objObjetSysteme
    End Function
    ''' <summary>
    ''' Builds a display object for one child row. It ignores most reader columns and reloads the
    ''' object by id through ObjetSysteme.GetObjetSimple, so each row costs further lookups. The
    ''' instance returned is that reloaded object, not the ObjetSysteme created on entry. With
    ''' loadAllInfos, the reader must have the wrapped layout of GetDetailParentListe or
    ''' GetChildrens: 1 is the reference probe, 2 the task status, 16 the unit code, 20 the volume
    ''' and 24 dateOuvDoc.
    ''' </summary>
    Private Function CreateObjectParentFromDataReaderDetail(ByVal id As Long, ByVal nbrChilds As Integer, ByVal loadAllInfos As Boolean, ByRef objReader As OracleDataReader, ByRef params As Parametres) As ObjetSysteme

        Dim objObjetSysteme As New ObjetSysteme()
        Dim objObjetSimple As GEDObjet
        'Récupérer le code du calendrier
        objObjetSimple = ObjetSysteme.GetObjetSimple(id, Session)
        ' The loaded object may lack a calendar or a classification; creating empty ones lets the
        ' computed code be stored without a null reference.
        If objObjetSimple.CalendrierConservation Is Nothing Then
            objObjetSimple.CalendrierConservation = New Calendrier
        End If
        If objObjetSimple.CalendrierConservation.CalendrierCodeClassification Is Nothing Then
            objObjetSimple.CalendrierConservation.CalendrierCodeClassification = New CodeClassification
        End If
        objObjetSimple.CalendrierConservation.CalendrierCodeClassification.Code = Calendrier.GetCalendrierCodeClassComplet(objObjetSimple, Session)
        objObjetSysteme = objObjetSimple

        ' The count is appended unconditionally: "Reports" with 3 children becomes "Reports (3)",
        ' and 0 leaves the title unchanged.
        If nbrChilds > 0 Then
            objObjetSysteme.Titre &= " (" & nbrChilds.ToString() & ")"
        End If

        If loadAllInfos Then
            objObjetSysteme.OSession = Session
            ' Only nullness matters here: any id from the OBJET_REF probe sets HasReferences.
            If Not objReader.IsDBNull(1) Then
                objObjetSysteme.HasReferences = True
            Else
                objObjetSysteme.HasReferences = False
            End If

            ' A non-null task status marks the object as having associated tasks and copies the
            ' task display settings from params. A status of 1 also selects the task image. A
            ' failed conversion is swallowed and leaves PathImageTask unset.
            If Not objReader.IsDBNull(2) Then
                objObjetSysteme.HasAssociatedTasks = True
                objObjetSysteme.TaskNumberActivate = params.TaskNumberActivate
                objObjetSysteme.LabelForFirstLevelTask = params.LabelForFirstLevelTask
                Try
                    If Convert.ToInt32(objReader.GetDecimal(2)) = 1 Then
                        objObjetSysteme.PathImageTask = "~/Images/objects/task.gif"
                    End If
                Catch ex As Exception
                End Try
            Else
                objObjetSysteme.HasAssociatedTasks = False
            End If

            If Not objReader.IsDBNull(16) Then objObjetSysteme.CodeUniteAdministrative = BaseDAL.EncodeString(objReader.GetString(16))

            ' Applies only to DossierPhysique objects with the volume display option on: a volume
            ' of 0 is blanked and any other value is wrapped in parentheses, for example 2 becomes
            ' "(2)".
            If objObjetSysteme.Type = GEDObjetTypes.DossierPhysique Then
                If params.IsGenAffichageDuVolume Then

                    If Not objReader.IsDBNull(20) Then objObjetSysteme.VolumeAff = objReader.GetDecimal(20)

                    If objObjetSysteme.VolumeAff = "0" Then objObjetSysteme.VolumeAff = ""
                    If Not String.IsNullOrEmpty(objObjetSysteme.VolumeAff) Then objObjetSysteme.VolumeAff = "(" & objObjetSysteme.VolumeAff & ")"

                End If
            End If

            ' dateOuvDoc is the per-type date chosen by the CASE expression in SQLFETCHOBJET.
            If Not objReader.IsDBNull(24) Then
                objObjetSysteme.DateOuvDoc = objReader.GetDateTime(24)
            End If
        End If

        Return objObjetSysteme
    End Function
    ''' <summary>
    ''' Same mapping of the first twelve SQLFETCHOBJET columns as CreateObjectEnfantFromDataReader.
    ''' Nullable text columns are checked and encoded, while id, the two dates and IdConvention are
    ''' read directly.
    ''' </summary>
    Private Function CreateObjectSupprimeFromDataReader(ByRef objReader As OracleDataReader) As ObjetSysteme

        Dim objObjetSysteme As New ObjetSysteme()

        With objReader
            objObjetSysteme.OSession = Session
            objObjetSysteme.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objObjetSysteme.IDParent = .GetInt64(1)
            objObjetSysteme.ModifieLe = .GetDateTime(2)
            objObjetSysteme.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objObjetSysteme.Titre = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetSysteme.description = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objObjetSysteme.CreerPar = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objObjetSysteme.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objObjetSysteme.Type = CType(Convert.ToInt32(.GetDecimal(8)), GEDObjetTypes)
            If Not .IsDBNull(9) Then objObjetSysteme.ObjetSecureSID = BaseDAL.EncodeString(.GetString(9))
            objObjetSysteme.IdConvention = .GetInt64(10)
            If Not .IsDBNull(11) Then objObjetSysteme.NumeroIcone = BaseDAL.EncodeString(.GetString(11))

        End With

        Return objObjetSysteme
    End Function

    ''' <summary>
    ''' Loads the object with all its information and casts it; for id 0 it returns Nothing because
    ''' GetObjet does.
    ''' </summary>
    Function GetParent(ByVal id As Long) As ObjetSysteme Implements IObjetSystemeDAL.GetParent
        Return CType(GetObjet(id, True), ObjetSysteme)
    End Function

    ''' <summary>
    ''' Id 0 returns Nothing without a query. Otherwise the new object's id is set first because the
    ''' inherited FetchObjet fills the object from that id, and the session is attached only after
    ''' the fetch.
    ''' </summary>
    Function GetObjet(ByVal id As Long, ByVal loadAllInfos As Boolean) As GEDObjet Implements IObjetSystemeDAL.GetObjet
        If id = 0 Then
            Return Nothing
        End If

        ' Initialiser un Parent en utilisant les infos de base de l'objet à partir de la DB
        Dim obj As New ObjetSysteme
        obj.ID = id

        FetchObjet(obj, loadAllInfos)

        obj.OSession = Session

        Return obj
    End Function

    ''' <summary>
    ''' Returns the ids of the undeleted objects of a convention that match optional type, date,
    ''' author, classification and unit filters, ordered by id. It returns Nothing, not an empty
    ''' list, when no row matches. FetchCountIndexableObjectsFromConvention and the ExportMassif
    ''' variant repeat the same filter block, so the three stay consistent only if they are changed
    ''' together.
    ''' </summary>
    Function FetchIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objTypeString As String _
                                            , ByVal creationDateFrom As Date, ByVal creationDateTo As Date _
                                            , ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date _
                                            , ByVal createdBy As String, ByVal modifiedBy As String _
                                            , ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As List(Of Long) Implements IObjetSystemeDAL.FetchIndexableObjectsFromConvention

        ' {0} is filled with the validated type list. Calendrier and CodeClassification are
        ' outer-joined, so objects without a calendar still match unless a classification range is
        ' given.
        Dim GetIndexableObjectsFromConventionQuery As String = "SELECT OBJET.id, OBJET.type FROM OBJET LEFT OUTER JOIN " & _
         "CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET LEFT OUTER JOIN CODECLASSIFICATION " & _
         "ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID WHERE " & _
         "OBJET.IdConvention = :id AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                ' Par default, tous les types d'objet sauf image
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If

            GetIndexableObjectsFromConventionQuery = String.Format(GetIndexableObjectsFromConventionQuery, ValidateIdList(objTypeString))

            objCmd = OracleCommon.CreateOracleTextCommand(GetIndexableObjectsFromConventionQuery, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "id", OracleDbType.Int64, conventionID)

            ' A date range applies only when both ends are set (neither is Date.MinValue). The end
            ' is moved one day later so that objects created on the last day are included.
            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREELE between :dateCreationDe and " & _
                                ":dateCreationA"
                OracleCommon.AddParamToCommand(objCmd, "dateCreationDe", OracleDbType.Date, creationDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateCreationA", OracleDbType.Date, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIELE between :dateModificationDe and " & _
                                ":dateModificationA"
                OracleCommon.AddParamToCommand(objCmd, "dateModificationDe", OracleDbType.Date, modifiedDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateModificationA", OracleDbType.Date, modifiedDateTo.AddDays(1))
            End If
            ' Creator and modifier filters are equality tests on the bound text, with no wildcard.
            If Not String.IsNullOrEmpty(createdBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREEPAR = :creepar"
                OracleCommon.AddParamToCommand(objCmd, "creepar", OracleDbType.Varchar2, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIEPAR = :modifiepar"
                OracleCommon.AddParamToCommand(objCmd, "modifiepar", OracleDbType.Varchar2, modifiedBy)
            End If
            ' Both classification bounds are required. The range is an inclusive string
            ' comparison, so "10" to "20" also takes "100".
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                objCmd.CommandText = objCmd.CommandText + " and CODECLASSIFICATION.CODE between :classificationCodeFrom and :classificationCodeTo"
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeFrom", OracleDbType.Varchar2, classificationCodeFrom)
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeTo", OracleDbType.Varchar2, classificationCodeTo)
            End If

            ' unitAdm above 0 selects one unit, -1 selects objects with no unit, and 0 or any
            ' other negative value adds no unit filter.
            If unitAdm > 0 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE = :iduniteadministrative"
                OracleCommon.AddParamToCommand(objCmd, "iduniteadministrative", OracleDbType.Int64, unitAdm)
            ElseIf unitAdm = -1 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            objCmd.CommandText = objCmd.CommandText + " ORDER BY OBJET.id"
            objReader = objCmd.ExecuteReader()
            ' With no rows the method returns Nothing; the Finally still closes the reader and
            ' disposes the command.
            If Not objReader.HasRows Then
                Return Nothing
            End If

            Dim objIDList As New List(Of Long)

            Do While objReader.Read
                objIDList.Add(objReader.GetInt64(0))
            Loop

            Return objIDList

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConvention") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Applies the same filters and ordering as FetchIndexableObjectsFromConvention plus a calendar
    ''' state filter, and likewise returns Nothing when no row matches.
    ''' </summary>
    Public Function FetchIndexableObjectsFromConventionExportMassif(ByVal conventionID As Long, ByVal objTypeString As String _
                                            , ByVal creationDateFrom As Date, ByVal creationDateTo As Date _
                                            , ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date _
                                            , ByVal createdBy As String, ByVal modifiedBy As String _
                                            , ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String _
                                            , ByVal unitAdm As Long, ByVal etat As String) As List(Of Long) Implements IObjetSystemeDAL.FetchIndexableObjectsFromConventionExportMassif

        Dim GetIndexableObjectsFromConventionQuery As String = "SELECT OBJET.id, OBJET.type FROM OBJET LEFT OUTER JOIN " & _
         "CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET LEFT OUTER JOIN CODECLASSIFICATION " & _
         "ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID WHERE " & _
         "OBJET.IdConvention = :id AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                ' Par default, tous les types d'objet sauf image
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If

            GetIndexableObjectsFromConventionQuery = String.Format(GetIndexableObjectsFromConventionQuery, ValidateIdList(objTypeString))

            objCmd = OracleCommon.CreateOracleTextCommand(GetIndexableObjectsFromConventionQuery, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "id", OracleDbType.Int64, conventionID)

            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREELE between :dateCreationDe and " & _
                                ":dateCreationA"
                OracleCommon.AddParamToCommand(objCmd, "dateCreationDe", OracleDbType.Date, creationDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateCreationA", OracleDbType.Date, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIELE between :dateModificationDe and " & _
                                ":dateModificationA"
                OracleCommon.AddParamToCommand(objCmd, "dateModificationDe", OracleDbType.Date, modifiedDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateModificationA", OracleDbType.Date, modifiedDateTo.AddDays(1))
            End If
            If Not String.IsNullOrEmpty(createdBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREEPAR = :creepar"
                OracleCommon.AddParamToCommand(objCmd, "creepar", OracleDbType.Varchar2, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIEPAR = :modifiepar"
                OracleCommon.AddParamToCommand(objCmd, "modifiepar", OracleDbType.Varchar2, modifiedBy)
            End If
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                objCmd.CommandText = objCmd.CommandText + " and CODECLASSIFICATION.CODE between :classificationCodeFrom and :classificationCodeTo"
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeFrom", OracleDbType.Varchar2, classificationCodeFrom)
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeTo", OracleDbType.Varchar2, classificationCodeTo)
            End If

            If unitAdm > 0 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE = :iduniteadministrative"
                OracleCommon.AddParamToCommand(objCmd, "iduniteadministrative", OracleDbType.Int64, unitAdm)
            ElseIf unitAdm = -1 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If
            ' etat "-1" means any state. Any other value is bound as text and compared to
            ' CALENDRIER.ETAT, which also drops objects that have no calendar row.
            If Not (etat = "-1") Then
                objCmd.CommandText = objCmd.CommandText + " and CALENDRIER.ETAT = :etat"
                OracleCommon.AddParamToCommand(objCmd, "etat", OracleDbType.Varchar2, etat)
            End If
            objCmd.CommandText = objCmd.CommandText + " ORDER BY OBJET.id"
            objReader = objCmd.ExecuteReader()
            If Not objReader.HasRows Then
                Return Nothing
            End If

            Dim objIDList As New List(Of Long)

            Do While objReader.Read
                objIDList.Add(objReader.GetInt64(0))
            Loop

            Return objIDList

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConventionExportMassif'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConventionMassif") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Counts the rows that pass the same filters as FetchIndexableObjectsFromConvention, without
    ''' ordering; unlike the id list, a count of 0 is returned rather than Nothing.
    ''' </summary>
    Function FetchCountIndexableObjectsFromConvention(ByVal conventionID As Long, ByVal objTypeString As String _
                                            , ByVal creationDateFrom As Date, ByVal creationDateTo As Date _
                                            , ByVal modifiedDateFrom As Date, ByVal modifiedDateTo As Date _
                                            , ByVal createdBy As String, ByVal modifiedBy As String _
                                            , ByVal classificationCodeFrom As String, ByVal classificationCodeTo As String, ByVal unitAdm As Long) As Long Implements IObjetSystemeDAL.FetchCountIndexableObjectsFromConvention
        Dim GetIndexableObjectsFromConventionQuery As String = "SELECT COUNT(*) FROM OBJET LEFT OUTER JOIN " & _
         "CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET LEFT OUTER JOIN CODECLASSIFICATION " & _
         "ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID WHERE OBJET.IdConvention = :id" & _
         " AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                ' Par default, tous les types d'objet sauf image
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If

            GetIndexableObjectsFromConventionQuery = String.Format(GetIndexableObjectsFromConventionQuery, ValidateIdList(objTypeString))

            objCmd = OracleCommon.CreateOracleTextCommand(GetIndexableObjectsFromConventionQuery, DataSourceConnection)

            Session.BindToTransaction(objCmd)
            ' CommandTimeout is in seconds, so this count may run for up to five minutes.
            objCmd.CommandTimeout = 300

            OracleCommon.AddParamToCommand(objCmd, "id", OracleDbType.Int64, conventionID)

            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREELE between :dateCreationDe and " & _
                                ":dateCreationA"
                OracleCommon.AddParamToCommand(objCmd, "dateCreationDe", OracleDbType.Date, creationDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateCreationA", OracleDbType.Date, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIELE between :dateModificationDe and " & _
                                ":dateModificationA"
                OracleCommon.AddParamToCommand(objCmd, "dateModificationDe", OracleDbType.Date, modifiedDateFrom)
                OracleCommon.AddParamToCommand(objCmd, "dateModificationA", OracleDbType.Date, modifiedDateTo.AddDays(1))
            End If
            If Not String.IsNullOrEmpty(createdBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.CREEPAR = :creepar"
                OracleCommon.AddParamToCommand(objCmd, "creepar", OracleDbType.Varchar2, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.MODIFIEPAR = :modifiepar"
                OracleCommon.AddParamToCommand(objCmd, "modifiepar", OracleDbType.Varchar2, modifiedBy)
            End If
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                objCmd.CommandText = objCmd.CommandText + " and CODECLASSIFICATION.CODE between :classificationCodeFrom and :classificationCodeTo"
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeFrom", OracleDbType.Varchar2, classificationCodeFrom)
                OracleCommon.AddParamToCommand(objCmd, "classificationCodeTo", OracleDbType.Varchar2, classificationCodeTo)
            End If

            If unitAdm > 0 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE = :iduniteadministrative"
                OracleCommon.AddParamToCommand(objCmd, "iduniteadministrative", OracleDbType.Int64, unitAdm)
            ElseIf unitAdm = -1 Then
                objCmd.CommandText = objCmd.CommandText + " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If


            ' ExecuteScalar yields a Decimal, which ToString followed by Long.Parse turns into a
            ' Long. The reader variable is never opened here, so in practice the Finally only
            ' disposes the command.
            Return Long.Parse(objCmd.ExecuteScalar().ToString())

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConvention") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Compter le nombre d'objets dans un parent
    ''' </summary>
    ''' <param name="idParent">L'identificateur du parent dont on compte les objets enfants</param>
    ''' <param name="countAll"> Si true, comptera tout les objets
    '''                           Si false, ne comptera qu'un seul objet enfant</param>
    Function CountObjectsInParent(ByVal idParent As Long, ByVal countAll As Boolean) As Long Implements IObjetSystemeDAL.CountObjectsInParent
        Const ERROR_MESSAGE As String = "Erreur à l'exécution de la fonction 'CountObjectsInParent'"
        Dim objCommand As OracleCommand = New OracleCommand()

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection

        Session.BindToTransaction(objCommand)

        ' Both forms count undeleted children of every type; neither excludes hidden forms, unlike
        ' the child counts in the list queries. With countAll false the inner ROWNUM limit caps
        ' the result at 0 or 1.
        If countAll Then
            objCommand.CommandText = "SELECT count(*) FROM objet WHERE objet.idParent = :IdParent AND SUPPRIME <> 'O'"
        Else
            ' For Tree view DB optimization
            objCommand.CommandText = "SELECT count(*) FROM objet obj1 WHERE obj1.id in (SELECT obj2.id FROM objet obj2 WHERE obj2.idParent = :IdParent AND obj2.SUPPRIME <> 'O' AND ROWNUM <= 1)"
        End If

        OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)
        Try
            Return Long.Parse(objCommand.ExecuteScalar().ToString())
        Catch ex As Exception
            m_logger.Error(ERROR_MESSAGE, ex)
            Throw New Commun.DAL.DALException(System.String.Format(ERRORMESSAGE, "CountObjectsInParent") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts rows with the id regardless of SUPPRIME, so an object marked deleted still counts as
    ''' existing; the result is true only when the count is exactly 1.
    ''' </summary>
    Function GEDObjectExists(ByVal objectID As Long) As Boolean Implements IObjetSystemeDAL.GEDObjectExists
        Const ERRMSGGEDOBJECTEXISTS As String = "Erreur à l'exécution de la fonction 'GEDObjectExists'"

        Dim objCmd As OracleCommand = Nothing
        Dim count As Long = 0

        Try
            objCmd = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) FROM objet WHERE id = :id", DataSourceConnection)

            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "id", OracleDbType.Int64, objectID)

            count = CType(objCmd.ExecuteScalar(), Long)

        Catch ex As Exception
            m_logger.Error(ERRMSGGEDOBJECTEXISTS, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GEDObjectExists") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return (count = 1)

    End Function

    ''' <summary>
    ''' Returns the undeleted direct children of idParent whose type is in the fixed list (which
    ''' skips 9 and 10 between 2 and 15). Rows are mapped from twelve columns without reloading each
    ''' object. There is no ORDER BY, so the order is whatever the database returns.
    ''' </summary>
    Function GetEnfantListe(ByVal idParent As Long) As ParentListe Implements IObjetSystemeDAL.GetEnfantListe
        Const ERRMSGGETENFANTLISTE As String = "Erreur à l'exécution de la fonction 'GetEnfantListe'"

        Dim objParentList As New ParentListe()
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid, IdConvention, Icone FROM objet WHERE idParent = :IdParent AND Supprime <> 'O' AND type in (2, 3, 4, 5, 6, 7, 8, 11, 12, 13, 14, 15)"
        OracleCommon.AddParamToCommand(objCommand, "IdParent", OracleDbType.Int64, idParent)

        Try
            objReader = objCommand.ExecuteReader()
            If objReader.HasRows Then
                Do While objReader.Read()
                    objParentList.Add(CreateObjectEnfantFromDataReader(objReader))
                Loop
            End If
        Catch ex As Exception
            m_logger.Error(ERRMSGGETENFANTLISTE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEnfantListe") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return objParentList
    End Function

    ''' <summary>
    ''' Obtenir la liste des objets qui sont dans un dossier de façon recursive
    ''' </summary>
    ''' <param name="idFolder">Id du Dossier ludique</param>
    ''' <param name="stateList">Liste des états ludique (optionnel)</param>
    ''' <param name="excludeTypeList">Liste des type GEDObjet à exclure (optionnel)</param>
    ''' <returns>Liste d'objet retrouve</returns>
    ''' <remarks></remarks>
    Function GetObjectsFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long, ByVal stateList As Integer(), ByVal excludeTypeList As Integer(), ByVal includeRefOnTasks As Boolean, ByVal includePrincipalRefTask As Boolean) As List(Of ObjetSysteme) Implements IObjetSystemeDAL.GetObjectsFromFolderRecursive
        Const ERRMSGGETOBJECTSFROMFOLDERRECURSIVE As String = "Erreur à l'exécution de la fonction 'GetObjectsFromFolderRecursive'"
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim objObjList As New List(Of ObjetSysteme)
        Dim whereClause As String = String.Empty
        ' The CONNECT BY walk starts at idFolder within the convention and descends through
        ' idParent, and the start folder is itself part of the result. The deleted filter sits
        ' outside the walk, so a deleted node is dropped while its undeleted descendants are still
        ' returned. The inner join keeps only objects that have a Calendrier row, and DISTINCT
        ' collapses duplicate ids that the join can produce.
        Dim query As String = "SELECT distinct id " & _
                                 "FROM (SELECT id, type " & _
                                       "FROM (SELECT id, idParent, type, supprime" & _
                                             " FROM objet " & _
                                             "    START WITH idconvention = :idconvention and id = :idFolder " & _
                                              "      CONNECT BY idParent = PRIOR id) " & _
                                       "WHERE supprime <> 'O') " & _
                                 "INNER JOIN CALENDRIER ON id = CALENDRIER.IDOBJET  "

        Try

            objCmd = OracleCommon.CreateOracleTextCommand(query, DataSourceConnection)
            objCmd.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect

            'Ajout a une transaction s'il y a lieu
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "idconvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCmd, "idFolder", OracleDbType.Int64, idFolder)

            ' States are inlined as integers: {2, 5} builds ",2,5", and Remove drops the leading
            ' comma, giving "CALENDRIER.ETAT in (2,5)".
            If stateList.Count > 0 Then
                Dim sbString As New StringBuilder()
                For Each stateID As Integer In stateList
                    sbString.Append("," & stateID.ToString)
                Next
                sbString.Remove(0, 1)
                If Not String.IsNullOrEmpty(whereClause) Then whereClause = whereClause & " AND "
                whereClause = whereClause & "CALENDRIER.ETAT in (" & sbString.ToString & ")"
            End If

            ' One "type <> n" term is added per excluded type, joined with AND to any state
            ' clause, and the resulting WHERE applies to the joined result.
            If excludeTypeList.Count > 0 Then
                For Each objectType As Integer In excludeTypeList
                    If Not String.IsNullOrEmpty(whereClause) Then whereClause = whereClause & " AND "
                    whereClause = whereClause & "type <> " & objectType.ToString & " "
                Next
            End If

            If Not String.IsNullOrEmpty(whereClause) Then
                objCmd.CommandText = objCmd.CommandText & " WHERE " & whereClause
            End If

            objCmd.CommandText = objCmd.CommandText & " order by id "

            objReader = objCmd.ExecuteReader()

            Dim objGEDObjet As GEDObjet
            Dim objObjetSysteme As ObjetSysteme
            Dim AddResult As Boolean
            While objReader.Read()
                objGEDObjet = ObjetSysteme.GetObjet(objReader.GetInt64(0), Session)
                objObjetSysteme = CType(objGEDObjet, ObjetSysteme)

                ' Vérifier si l'objet se retrouve dans une tâche associé et si oui, vérifier si il doit être inclut dans la liste
                AddResult = True

                If Not includeRefOnTasks Then
                    ' References are read in both directions, and a single link of type
                    ' TaskObjectReference is enough to exclude the object.
                    Dim objRefList As ObjetRefList = ObjetRef.GetObjetRefBiDirection(Session, objGEDObjet.ID)
                    If objRefList.Count > 0 Then
                        For Each objRef As ObjetRef In objRefList
                            If objRef.TypeRef = Convert.ToInt16(GED.ObjetRefTypes.TaskObjectReference) Then
                                AddResult = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                If AddResult Then
                    ' Vérifier si une tâche référe à l'objet et si oui est ce la tâche principale de l'objet ?
                    If includeRefOnTasks AndAlso Not includePrincipalRefTask Then

                        ' N'inclure avec les objets qui n'ont pas de tâche associé ou qui n'est pas le référant principal
                        If objObjetSysteme.HasAssociatedTasks Then
                            AddResult = False
                        End If

                    End If
                End If


                If AddResult Then objObjList.Add(objObjetSysteme)
            End While

            Return objObjList

        Catch ex As Exception
            m_logger.Error(ERRMSGGETOBJECTSFROMFOLDERRECURSIVE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjectsFromFolderRecursive") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Obtenir la liste des objets qui sont dans un dossier de façon recursive
    ''' </summary>
    ''' <param name="idConvention">Id de la convention</param>
    ''' <param name="idFolder">Id du Dossier ludique</param>
    ''' <returns>Liste d'id de dossier retrouve</returns>
    ''' <remarks></remarks>
    Private Function GetSubFoldersFromFolderRecursive(ByVal idConvention As Long, ByVal idFolder As Long) As List(Of Long) Implements IObjetSystemeDAL.GetSubFoldersFromFolderRecursive
        Const ERRMSGGETSUBFOLDERSFROMFOLDERRECURSIVE As String = "Erreur à l'exécution de la fonction 'GetSubFoldersFromFolderRecursive'"
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim objObjList As New List(Of Long)
        Dim query As String = "SELECT id FROM (SELECT id, idParent, type FROM objet START WITH idconvention = :idconvention and id = :idFolder CONNECT BY idParent = PRIOR id) WHERE type IN (3, 13) "

        Try

            objCmd = OracleCommon.CreateOracleTextCommand(query, DataSourceConnection)
            objCmd.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect

            'Ajout a une transaction s'il y a lieu
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "idconvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCmd, "idFolder", OracleDbType.Int64, idFolder)

            objReader = objCmd.ExecuteReader()

            While objReader.Read()
                objObjList.Add(objReader.GetInt64(0))
            End While

            Return objObjList

        Catch ex As Exception
            m_logger.Error(ERRMSGGETSUBFOLDERSFROMFOLDERRECURSIVE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjectsFromFolderRecursive") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Maps the twelve columns of GetEnfantListe's select, whose positions match the first twelve
    ''' of SQLFETCHOBJET. ModifieLe, CreerLe and IdConvention must be non-null or the read throws.
    ''' </summary>
    Private Function CreateObjectEnfantFromDataReader(ByRef objReader As OracleDataReader) _
        As ObjetSysteme

        Dim objObjetSysteme As New ObjetSysteme()

        With objReader
            objObjetSysteme.OSession = Session
            objObjetSysteme.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objObjetSysteme.IDParent = .GetInt64(1)
            objObjetSysteme.ModifieLe = .GetDateTime(2)
            objObjetSysteme.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objObjetSysteme.Titre = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objObjetSysteme.description = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objObjetSysteme.CreerPar = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objObjetSysteme.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objObjetSysteme.Type = CType(Convert.ToInt32(.GetDecimal(8)), GEDObjetTypes)
            If Not .IsDBNull(9) Then objObjetSysteme.ObjetSecureSID = BaseDAL.EncodeString(.GetString(9))
            objObjetSysteme.IdConvention = .GetInt64(10)
            If Not .IsDBNull(11) Then objObjetSysteme.NumeroIcone = BaseDAL.EncodeString(.GetString(11))

        End With
        Return objObjetSysteme
    End Function
    ''' <summary>
    ''' Builds the access fragment appended after a WHERE: objects with no unit are visible, plus
    ''' one OR term per granted unit other than 0. securUnitAdmList and confidentialityLevelList are
    ''' parallel by index; a granted unit found there has its level cap CONFIDENTIALITYLEVEL, with
    ''' nulls allowed. For example, grants {5, 0, 9}, units {5, 7} and levels {2, 3} give " AND
    ''' (objet.IDUNITEADMINISTRATIVE IS NULL OR (objet.IDUNITEADMINISTRATIVE=5 AND
    ''' (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL &lt;=2)) OR
    ''' (objet.IDUNITEADMINISTRATIVE=9))".
    ''' </summary>
    Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As Generic.List(Of Long), ByVal confidentialityLevelList As Generic.List(Of Integer), ByVal securUnitAdmGrantReadList As Generic.List(Of Long)) As String
        Dim sbOut As New StringBuilder
        Dim unitAdmindex As Integer
        Dim confLevel As Integer
        Dim confCnt As Integer = confidentialityLevelList.Count

        ' Ajouter un test dans la clause Where afin de ne retourner que les objets auquels l'usager a droit
        sbOut.Append(" AND (objet.IDUNITEADMINISTRATIVE IS NULL")
        For Each unitAdm As Long In securUnitAdmGrantReadList
            If unitAdm <> 0 Then
                sbOut.Append(" OR (objet.IDUNITEADMINISTRATIVE=" & unitAdm.ToString)
                ' An empty level list, or a granted unit missing from securUnitAdmList, adds no
                ' level cap, so objects of every level in that unit are visible.
                If confCnt > 0 Then
                    confLevel = -1
                    unitAdmindex = securUnitAdmList.IndexOf(unitAdm)
                    If unitAdmindex > -1 Then
                        confLevel = confidentialityLevelList.Item(unitAdmindex)
                    End If
                    If confLevel > -1 Then
                        sbOut.Append(" AND (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL <=" & confLevel.ToString & ")")
                    End If
                End If
                sbOut.Append(")")
            End If
        Next
        sbOut.Append(")")

        Return sbOut.ToString
    End Function

    ''' <summary>
    ''' Vérifie qu'une liste de valeurs insérée dans une requête ne contient que des nombres séparés par des virgules
    ''' </summary>
    Private Shared Function ValidateIdList(ByVal value As String) As String
        ' Null or empty input is returned unchanged. Otherwise only digits, minus signs, spaces
        ' and commas pass, so "2, 3" is accepted and "3a" throws ArgumentException before it
        ' reaches any SQL.
        If Not String.IsNullOrEmpty(value) AndAlso Not Regex.IsMatch(value, "^[-0-9 ,]*$") Then
            Throw New ArgumentException("Invalid list of values.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Vérifie qu'un nom de colonne inséré dans une requête est un identifiant simple
    ''' </summary>
    Private Shared Function ValidateColumnName(ByVal value As String) As String
        ' Accepts letters, digits, underscores and dots, which is enough for a qualified name such
        ' as "objet.creele"; anything else, spaces included, throws ArgumentException. Empty input
        ' is returned unchanged.
        If Not String.IsNullOrEmpty(value) AndAlso Not Regex.IsMatch(value, "^[A-Za-z0-9_.]+$") Then
            Throw New ArgumentException("Invalid column name.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns all the matching children of idParent, unpaged and ordered by id, with TotalMatches
    ''' from a separate count. It follows GetDetailParentListe's steps and row mapping, but it has
    ''' no unit filter or sort options and does not exclude hidden forms. Its default type list
    ''' leaves out 14, and its per-row child count includes every undeleted child.
    ''' </summary>
    Function GetChildrens(ByVal idParent As Long, ByVal securUnitAdmList As Generic.List(Of Long), ByVal confidentialityLevelList As Generic.List(Of Integer), ByVal securUnitAdmGrantReadList As Generic.List(Of Long), ByRef params As Parametres, ByVal filterByObjectType As String, ByVal filterByObjectState As String, ByVal TitleFilter As String, ByVal formsOnlyFilter As Boolean) As DetailParentListe Implements IObjetSystemeDAL.GetChildrens
        Const ERRMSGGETDETAILPARENTLISTE As String = "Erreur à l'exécution de la fonction 'GetDetailParentListe'"
        Dim objDetailParentList As New DetailParentListe
        Dim objCommand As OracleCommand
        Dim objReader As OracleDataReader = Nothing
        Dim types As String = "2, 3, 5, 6, 8, 11, 13 ,15"


        If Not String.IsNullOrEmpty(filterByObjectType) Then
            types = ValidateIdList(filterByObjectType)
        End If
        Dim strCmdWhere As String = " WHERE objet.idParent = :IdParent AND objet.type IN (" & types & ") AND objet.SUPPRIME <> 'O' "

        ' Si filtre d'états pour les détails
        If Not String.IsNullOrEmpty(filterByObjectState) Then
            strCmdWhere &= " AND Calendrier.Etat IN (" & ValidateIdList(filterByObjectState) & ")"
        End If

        'filtre sur titre
        If Not String.IsNullOrEmpty(TitleFilter) Then
            strCmdWhere &= " AND CONVERT(upper(objet.titre), 'US7ASCII') LIKE '%' || CONVERT(:titleFilter, 'US7ASCII') || '%'"
        End If

        ' Ajout des droits d'accès si nécessaire
        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            strCmdWhere &= FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If


        'filtre uniquement sur les formulaires dynamiques dans les detailslist de la bascul. d'administration documentaire
        If formsOnlyFilter Then
            strCmdWhere &= " AND fichier.DYNAMICFORM = '1'"
        End If

        Dim query As String = SQLFETCHOBJET & strCmdWhere
        query &= " ORDER BY objet.id ASC"

        objCommand = OracleCommon.CreateOracleTextCommand(query, DataSourceConnection)
        Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "idParent", OracleDbType.Int64, idParent)
        If Not String.IsNullOrEmpty(TitleFilter) Then
            ' As in the paged method, the title filter is uppercased before binding so that it
            ' compares against upper(objet.titre).
            OracleCommon.AddParamToCommand(objCommand, "titleFilter", OracleDbType.Varchar2, TitleFilter.ToUpper)
        End If
        Try
            Dim index As Integer = SQLFETCHOBJET.IndexOf("FROM")
            objCommand.CommandText = "SELECT COUNT(*) AS compte " & SQLFETCHOBJET.Substring(index) & strCmdWhere

            objDetailParentList.TotalMatches = CType(objCommand.ExecuteScalar(), Long)


            ' This is the same four-column wrapper as in the paged detail query, so the mapper's
            ' positions hold: id at 4, unit code 16, Volume 20, dateOuvDoc 24. Column 0 here
            ' counts every undeleted child, hidden forms included.
            objCommand.CommandText = "SELECT (SELECT count(*) FROM objet OBJ2 " & _
                                            "WHERE OBJ2.idParent = P.id AND OBJ2.SUPPRIME  <> 'O'), " & _
                              "(SELECT OBJ1.ID FROM OBJET_REF INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' WHERE (ID_OBJET1 = P.id OR ID_OBJET2 = P.id) AND ROWNUM = 1) , " & _
                              "(SELECT STATUS FROM WOFL_TASK INNER JOIN OBJET OBJ3 ON WOFL_TASK.IDTASK = OBJ3.ID AND OBJ3.SUPPRIME <> 'O' where wofl_task.idrefprincipal = P.id and wofl_task.status <> 4 and ROWNUM = 1) , " & _
                              "ROWNUM, P.* FROM (" & query & ") p"

            objReader = objCommand.ExecuteReader()
            Do While objReader.Read()
                objDetailParentList.Add(CreateObjectParentFromDataReaderDetail(objReader.GetInt64(4), Convert.ToInt32(objReader.GetValue(0)), True, objReader, params))
            Loop

        Catch ex As Exception
            m_logger.Error(ERRMSGGETDETAILPARENTLISTE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailParentListe") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
        Return objDetailParentList
    End Function

    ''' <summary>
    ''' Finds the undeleted objects of the given types in a convention whose title equals title,
    ''' ignoring case and accents. Each match is loaded in full through ObjetSysteme.GetObjet, in id
    ''' order.
    ''' </summary>
    Public Function GetObjetsByTitle(ByVal conventionID As Long, ByVal title As String, ByVal objectsType As String) As Generic.List(Of GEDObjet) Implements IObjetSystemeDAL.GetObjetsByTitle
        Const ERRMSGGETOBJETSBYTITLE As String = "Erreur à l'exécution de la fonction 'GetObjetsByTitle'"

        Dim objObjetList As New List(Of GEDObjet)
        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim whereClause As String = " where objet.idconvention = :idconv and objet.type IN (" & ValidateIdList(objectsType) & ") and objet.supprime <> 'O' "
        Dim id As Long

        Try
            objCommand = OracleCommon.CreateOracleTextCommand("SELECT objet.id FROM objet", DataSourceConnection)
            objCommand.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
            Session.BindToTransaction(objCommand)

            ' NLSSORT with generic_m_ai produces case- and accent-insensitive keys, so comparing
            ' keys lets "Été" match "ETE". The whole title must match, not a substring.
            whereClause &= "AND NLSSORT(UPPER(OBJET.TITRE),'nls_sort = generic_m_ai') = " & _
                           "(NLSSORT(:title, 'nls_sort = generic_m_ai'))"

            objCommand.CommandText &= whereClause & " ORDER BY ID"
            OracleCommon.AddParamToCommand(objCommand, "idconv", OracleDbType.Int64, conventionID)
            OracleCommon.AddParamToCommand(objCommand, "title", OracleDbType.Varchar2, title.ToUpper)

            objReader = objCommand.ExecuteReader()

            While objReader.Read()

                ' The column is looked up by name; "id" resolves to objet.id, the only column
                ' selected.
                id = objReader.GetInt64(objReader.GetOrdinal("id"))
                objObjetList.Add(ObjetSysteme.GetObjet(id, Session))

            End While

        Catch ex As Exception
            m_logger.Error(ERRMSGGETOBJETSBYTITLE, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsByTitle") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return objObjetList
    End Function

    ''' <summary>
    ''' Finds the undeleted objects in a convention whose latest file version has the given file
    ''' name, compared ignoring case and accents as in GetObjetsByTitle. Each match is loaded
    ''' through ObjetSysteme.GetObjet.
    ''' </summary>
    Public Function GetObjetsByFilename(ByVal conventionID As Long, ByVal filename As String) As Generic.List(Of GEDObjet) Implements IObjetSystemeDAL.GetObjetsByFilename
        Const ERRMSGGETOBJETSBYFILENAME As String = "Erreur à l'exécution de la fonction 'GetObjetsByFilename'"

        Dim objObjetList As New List(Of GEDObjet)
        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim query As String = "select O.id from OBJET O INNER JOIN FICHIER F ON O.ID = F.OBJETID inner join VERSIONFICHIER VERSION on F.OBJETID = VERSION.FICHIERID "
        ' The subquery keeps only the highest NUMEROVERSION of each file, so a name used only by
        ' an older version finds nothing. For example, a file renamed from "a.pdf" to "b.pdf" in
        ' version 2 is found by "b.pdf" only.
        Dim whereClause As String = " where VERSION.NUMEROVERSION = (SELECT MAX(NUMEROVERSION) FROM VERSIONFICHIER VERSION_TMP WHERE VERSION_TMP.FICHIERID = F.OBJETID) AND O.IDCONVENTION = :idconv AND O.SUPPRIME <> 'O' "
        Dim id As Long

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(query, DataSourceConnection)
            objCommand.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
            Session.BindToTransaction(objCommand)

            whereClause &= " AND NLSSORT(UPPER(VERSION.NOMFICHIER),'nls_sort = generic_m_ai') = " & _
                           "(NLSSORT(:filename, 'nls_sort = generic_m_ai'))"

            objCommand.CommandText &= whereClause & " ORDER BY ID"
            OracleCommon.AddParamToCommand(objCommand, "idconv", OracleDbType.Int64, conventionID)
            OracleCommon.AddParamToCommand(objCommand, "filename", OracleDbType.Varchar2, filename.ToUpper)

            objReader = objCommand.ExecuteReader()

            While objReader.Read()

                id = objReader.GetInt64(0)
                objObjetList.Add(ObjetSysteme.GetObjet(id, Session))

            End While

        Catch ex As Exception
            m_logger.Error(ERRMSGGETOBJETSBYFILENAME, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsByFilename") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return objObjetList
    End Function
#End Region
End Class
