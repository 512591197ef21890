' Builds and runs SQL Server queries over the OBJET hierarchy and turns the rows into ObjetSysteme
' objects or id lists. The rows carry each object's calendar, classification code, administrative
' unit, physical-folder, container, file and email data. Every command built here runs on the
' session connection and is first passed to Session.BindToTransaction; database failures are
' logged and rethrown as DALException carrying the method name. Caller lists and sort columns
' pasted into SQL text are first checked by CheckSqlList or SQLCOLUMNPATTERN, while single values
' travel as parameters. Listing methods build a WHERE fragment, often count with it, then map rows
' through one of three mappers whose column ordinals must match the SELECT that fed them; several
' mappers reload each object, adding one query per row.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

''' <summary>
''' Implements IObjetSystemeDAL on top of MssqlObjetDAL, which supplies Session (connection and
''' transaction binding) and FetchObjet. Most queries skip rows with SUPPRIME = 'O'. The two
''' recycle-bin queries select only those rows, and GEDObjectExists ignores the flag.
''' </summary>
Public Class MssqlObjetSystemeDAL
    Inherits MssqlObjetDAL
    Implements IObjetSystemeDAL

#Region " Private constants "
    ' Mssql error messages
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    'Note: Ajouter 3 colonnes ("NoContenant", "CorbeilleLe", "CorbeillePar") pour le mode Suppression definitive and Corbeille
    'Note: Ajouter 1 colonnes ("volume") pour le mode detail homepage
    Private Const SQLFETCHOBJET As String = "SELECT objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, " & _
                                        "Sygid_UniteAdministrative.code , Calendrier.Etat, CodeClassification.Code as expr1, " & _
                                        "Calendrier.NumeroSequence, sygid_dossierphysique.volume, sygid_contenant.NoContenant, " & _
                                        "objet.CorbeilleLe, objet.CorbeillePar " & _
                                        "FROM objet " & _
                                        "LEFT OUTER JOIN sygid_UniteAdministrative On Sygid_UniteAdministrative.IDUniteAdministrative = objet.IDUniteAdministrative " & _
                                        "LEFT OUTER JOIN Calendrier ON Calendrier.IDOBJET = Objet.ID " & _
                                        " LEFT OUTER JOIN CodeClassification On CodeClassification.Id = Calendrier.IdCode " & _
                                        "LEFT OUTER JOIN Sygid_dossierphysique on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = 8" & _
                                        " LEFT OUTER JOIN sygid_contenant on objet.id = sygid_contenant.idcontenant and objet.type = 9" & _
                                        " LEFT OUTER JOIN Fichier on fichier.objetid = objet.id and objet.type = 2" & _
                                        " LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJET.ID"

    Private Const SQLDELETEOBJET As String = "SELECT objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, " & _
                                        "Sygid_UniteAdministrative.code , Calendrier.Etat, CodeClassification.Code as expr1, " & _
                                        "Calendrier.NumeroSequence, sygid_dossierphysique.volume, sygid_contenant.NoContenant, " & _
                                        "objet.CorbeilleLe, objet.CorbeillePar " & _
                                        "FROM objet " & _
                                        "LEFT OUTER JOIN sygid_UniteAdministrative On Sygid_UniteAdministrative.IDUniteAdministrative = objet.IDUniteAdministrative " & _
                                        "LEFT OUTER JOIN Calendrier ON Calendrier.IDOBJET = Objet.ID " & _
                                        " LEFT OUTER JOIN CodeClassification On CodeClassification.Id = Calendrier.IdCode " & _
                                        "LEFT OUTER JOIN Sygid_dossierphysique on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = 8" & _
                                        " LEFT OUTER JOIN sygid_contenant on objet.id = sygid_contenant.idcontenant and objet.type = 9 "

    ' Lists of values pasted into SQL: numbers or quoted words, separated by commas
    Private Const SQLLISTPATTERN As String = "^\s*(-?\d+|'[\w\-]*')(\s*,\s*(-?\d+|'[\w\-]*'))*\s*$"
    ' Sort column names pasted into SQL
    Private Const SQLCOLUMNPATTERN As String = "^[\w\.]+$"

    ''' <summary>
    ''' One shared logger serves every instance; each catch block logs the exception here before
    ''' wrapping it.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Private Properties "


    ''' <summary>
    ''' Every command in this class uses this connection, so one instance's queries all share the
    ''' session's connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return Session.Connection
        End Get
    End Property

#End Region


#Region " Public methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the list of direct childs of a parent
    ''' </summary>
    ''' <param name="idParent"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetParentListe(ByVal idParent As Long, ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long), ByVal countInTitle As Boolean, ByVal isAdmin As Boolean, ByRef params As Parametres, Optional loadFromIS As Boolean = False) As ParentListe Implements IObjetSystemeDAL.GetParentListe

        ' Returns the direct folder-type children of idParent sorted by title. Each child may be
        ' reloaded in full or built from five columns: id, titre, description, type and a live
        ' child count. The branch depends on HideDeniedObjects and isAdmin.
        Dim parentList As New ParentListe
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing
        Dim objParent As ObjetSysteme = Nothing
        Dim nbrChilds As Long
        Dim hideIMDFolder As Boolean = False
        ' HideIMDFolderGM is a comma-separated setting. Its split entries are matched against
        ' idParent below to choose which folder types are listed.
        Dim listIDHideIMDFolder() As String = params.HideIMDFolderGM.Split(Char.Parse(","))
        Dim strSQLFETCHOBJET As String

        sqlCmd.CommandType = CommandType.Text
        sqlCmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(sqlCmd)

        strSQLFETCHOBJET = String.Empty
        ' The caller decides which hide flag applies: the ALROTO-IS integration path reads
        ' HideIMDFolderAlrotoIS, and every other call reads HideIMDFolderHomePage.
        If loadFromIS Then
            hideIMDFolder = params.HideIMDFolderAlrotoIS
        Else
            hideIMDFolder = params.HideIMDFolderHomePage
        End If

        ' The three queries differ only in their type list: DossierGID is included only when the
        ' hide flag is off and idParent is not among the HideIMDFolderGM entries. The fifth column
        ' counts each row's non-deleted children. It skips children whose CSP_DYNAMICFORM row has
        ' HIDEFORM = '1', and ISNULL keeps children that have no form row.
        If hideIMDFolder Then
            'select pour mode affichage HomePage ou affichage integration ALROTO-IS
            strSQLFETCHOBJET = "SELECT objet.id, objet.titre, objet.description, objet.type, (SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " &
                "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' and ISNULL (HIDEFORM , '0') <> '1') " &
                "FROM objet " &
                "WHERE objet.idParent = @IdParent AND objet.Supprime <> 'O' AND objet.type in (" & CInt(GEDObjetTypes.Dossier) & "," & CInt(GEDObjetTypes.Dossier365) & ")"
        ElseIf Not listIDHideIMDFolder.Contains(idParent) Then
            strSQLFETCHOBJET = "SELECT objet.id, objet.titre, objet.description, objet.type, (SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " &
                "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' and ISNULL (HIDEFORM , '0') <> '1') " &
                "FROM objet " &
                "WHERE objet.idParent = @IdParent AND objet.Supprime <> 'O' AND objet.type in (" & CInt(GEDObjetTypes.Dossier) & "," & CInt(GEDObjetTypes.DossierGID) & "," & CInt(GEDObjetTypes.Dossier365) & ")"
        Else
            'select caché pour mode affichage popup ou gestion de modèle - ajout dossier existant de GM
            strSQLFETCHOBJET = "SELECT objet.id, objet.titre, objet.description, objet.type, (SELECT count(*) FROM objet OBJ2 LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID  = OBJ2.ID " &
                "WHERE OBJ2.idParent = objet.id AND OBJ2.SUPPRIME  <> 'O' and ISNULL (HIDEFORM , '0') <> '1') " &
                "FROM objet " &
                "WHERE objet.idParent = @IdParent AND objet.Supprime <> 'O' AND objet.type in (" & CInt(GEDObjetTypes.Dossier) & "," & CInt(GEDObjetTypes.Dossier365) & ")"
        End If

        sqlCmd.CommandText = strSQLFETCHOBJET

        ' The security fragment starts with AND, so it must be appended while the text still ends
        ' with the WHERE clause, before ORDER BY. It is skipped when permissive security is on or
        ' when the caller has no readable units.
        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            sqlCmd.CommandText &= Me.FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        MssqlCommun.AddParamToCommand(sqlCmd, "IdParent", SqlDbType.BigInt, idParent)
        ' The parameter is bound before ORDER BY is appended; that order is harmless because the
        ' parameter is looked up by name, not by position in the text.
        sqlCmd.CommandText &= " ORDER BY objet.titre"

        Try
            sqlDatareader = sqlCmd.ExecuteReader
            Do While sqlDatareader.Read()
                With sqlDatareader
                    ' For non-admins with HideDeniedObjects, each row is reloaded through
                    ' CreateObjectParentFromDataReaderDetail with loadAllInfos False, so only the
                    ' id and count columns of this reader are used. In that branch the count is
                    ' appended to the title whenever it is positive, whatever countInTitle says.
                    ' Otherwise the object is filled from the four columns read here.
                    If params.HideDeniedObjects AndAlso Not isAdmin Then
                        objParent = CreateObjectParentFromDataReaderDetail(.GetInt64(0), .GetInt32(4), False, sqlDatareader, params)
                    Else
                        objParent = New ObjetSysteme
                        objParent.ID = .GetInt64(0)

                        If Not .IsDBNull(1) Then
                            ' Every text column read in this class passes through
                            ' BaseDAL.EncodeString before reaching the object.
                            objParent.Titre = BaseDAL.EncodeString(.GetString(1))
                        End If
                        If Not .IsDBNull(2) Then
                            objParent.description = BaseDAL.EncodeString(.GetString(2))
                        End If
                        If Not .IsDBNull(3) Then
                            ' The type column is read with GetDecimal and cast to GEDObjetTypes.
                            ' The column must therefore be a decimal SQL type, or the reader
                            ' throws.
                            objParent.Type = CType(.GetDecimal(3), GEDObjetTypes)
                        End If

                        ' Example: a folder titled "Archives" with 3 live children and
                        ' countInTitle True becomes "Archives (3)". With 0 children the title is
                        ' left untouched.
                        nbrChilds = .GetInt32(4)
                        If nbrChilds > 0 Then
                            If countInTitle Then
                                objParent.Titre &= " (" & nbrChilds.ToString & ")"
                            End If
                        End If
                    End If
                End With

                parentList.Add(objParent)
            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetParentListe'", e)

            ' Reader and query errors end up here. The Finally block still disposes the command
            ' and closes the reader before the DALException propagates.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetParentListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

        Return parentList
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the detail list of the given parent.
    ''' </summary>
    ''' <param name="idParent"></param>
    ''' <param name="sortColumn">Column to sort by</param>
    ''' <param name="sortOrder">1 = Ascending; 0 = Descending</param>
    ''' <returns>ObjetSystemeParent</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetDetailParentListe( _
        ByVal idParent As Long, _
        ByVal pageIndex As Integer, _
        ByVal pageSize As Integer, _
        ByVal sortColumn As String, _
        ByVal sortOrder As Short, _
        ByVal securUnitAdmList As List(Of Long), _
        ByVal confidentialityLevelList As List(Of Integer), _
        ByVal securUnitAdmGrantReadList As List(Of Long), _
        ByRef params As Parametres, _
        ByVal filterByObjectType As String, _
        ByVal filterByObjectState As String, _
        ByVal TitleFilter As String, _
        ByVal formsOnlyFilter As Boolean, _
        ByVal filterByUnitAdm As String _
        ) As DetailParentListe Implements IObjetSystemeDAL.GetDetailParentListe

        ' Returns one page of idParent's children with full details, and sets TotalMatches to the
        ' number of filtered rows ignoring paging. A single WHERE string feeds both the count and
        ' the page query. A caller-chosen ORDER BY drives ROW_NUMBER inside the ObjetInfo CTE, and
        ' the page is cut from that CTE by RowNum.
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing
        Dim parentList As New DetailParentListe
        ' Default type list used when filterByObjectType is empty; it is pasted into IN (...) as
        ' is.
        Dim strObjTypes As String = "2, 3, 5, 6, 8, 11, 13, 14, 15 "
        Dim strCmdWhere As String

        ' All validation happens before any SQL is built. The three filters are pasted into IN
        ' lists and sortColumn into ORDER BY, so each must match its pattern; otherwise an
        ' ArgumentException, not a DALException, reaches the caller. Empty values pass and mean no
        ' filter, or ordering by id only.
        CheckSqlList(filterByObjectType, "filterByObjectType")
        CheckSqlList(filterByObjectState, "filterByObjectState")
        CheckSqlList(filterByUnitAdm, "filterByUnitAdm")
        If Not String.IsNullOrEmpty(sortColumn) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sortColumn, SQLCOLUMNPATTERN) Then
            Throw New ArgumentException("Invalid sort column.", "sortColumn")
        End If

        If Not String.IsNullOrEmpty(filterByObjectType) Then
            strObjTypes = filterByObjectType
        End If

        ' Base filter: direct children of @IdParent, of the allowed types, not in the recycle bin.
        ' Every later condition is ANDed onto this string.
        strCmdWhere = " WHERE objet.idParent = @IdParent AND objet.type IN (" & strObjTypes & ") AND objet.SUPPRIME <> 'O' "

        If Not String.IsNullOrEmpty(filterByObjectState) Then
            ' Calendrier is LEFT JOINed, so a state filter also drops every object that has no
            ' calendar row.
            strCmdWhere += " AND Calendrier.Etat in (" & filterByObjectState & ")"
        End If
        If Not String.IsNullOrEmpty(filterByUnitAdm) Then
            ' Example: filterByUnitAdm "4, 9" keeps objects of unit 4 or 9, plus objects of type
            ' Dossier that have no unit. Other objects without a unit are dropped.
            strCmdWhere += " AND (objet.IDUniteAdministrative IN (" & filterByUnitAdm & ") OR (objet.type = " & CInt(GEDObjetTypes.Dossier) & " AND objet.IDUniteAdministrative is NULL))"
        End If

        If Not String.IsNullOrEmpty(TitleFilter) Then
            ' French_CI_AI makes the comparison ignore case and accents. The parameter is wrapped
            ' in % further down, so the text matches anywhere in the title.
            strCmdWhere &= " AND objet.titre LIKE @titleFilter COLLATE French_CI_AI"
        End If

        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            strCmdWhere &= Me.FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        If formsOnlyFilter Then
            ' Fichier is joined only for rows of type Fichier, so this condition keeps only file
            ' objects whose DYNAMICFORM flag is '1'.
            strCmdWhere &= " AND fichier.DYNAMICFORM = '1'"
        End If

        ' HIDEFORM comes from CSP_DYNAMICFORM, which is joined on FICHIER.OBJETID. ISNULL keeps
        ' every row that has no form record.
        strCmdWhere &= " AND ISNULL (HIDEFORM, '0') <> '1' "
        ' ROW_NUMBER uses the requested ordering, so RowNum follows the display order and a RowNum
        ' window is exactly one display page.
        Dim sbSqlCmd As New StringBuilder("WITH ObjetInfo AS (SELECT Row_Number() Over(")
        Dim strOrderBy As String = " ORDER BY "

        ' Without a sortColumn, only the fixed "objet.id ASC" key appended below is used.
        If Not String.IsNullOrEmpty(sortColumn) Then
            ' dateOuvDoc is an alias of the select list and is not visible inside OVER(), so the
            ' same per-type CASE is repeated here to sort by that date.
            If sortColumn = "dateOuvDoc" Then
                strOrderBy &= "case objet.type when " & CInt(GEDObjetTypes.DossierGID) & " then dossier.dateouverture" & _
                " when " & CInt(GEDObjetTypes.Dossierphysique) & " then Sygid_dossierphysique.DateOuverture" & _
                " when " & CInt(GEDObjetTypes.Fichier) & " then fichier.datedudocument" & _
                " when " & CInt(GEDObjetTypes.Email) & " then email.datedudocument" & _
                " when " & CInt(GEDObjetTypes.Fichedescriptive) & " then fichedescriptive.datedudocument" & _
                " else null" & _
                " end"
            ElseIf sortColumn = "Calendrier.Etat" Then
                ' Objects of type Dossier sort as NULL, so folders stay grouped together; SQL
                ' Server places NULLs first in ascending order.
                strOrderBy &= "case objet.type when " & CInt(GEDObjetTypes.Dossier) & " then null else Calendrier.Etat end"
            Else
                ' Any other column name passed SQLCOLUMNPATTERN and is pasted verbatim, for
                ' example "objet.titre". It must be resolvable through the joins of the page
                ' query.
                strOrderBy &= sortColumn
            End If

            If sortOrder = 1 OrElse sortOrder = 0 Then
                strOrderBy &= " ASC"
            Else
                strOrderBy &= " DESC"
            End If

            'Si trier par cote rad, inclure le numéro de séquence pour gérer les séquences et contenants dans les dossiers physiques
            If sortColumn = "CodeClassification.Code" Then
                ' Sorting by classification code adds NumeroSequence and then volume as further
                ' keys, in the same direction as the main key.
                strOrderBy &= ", Calendrier.NumeroSequence "
                If sortOrder = 1 OrElse sortOrder = 0 Then
                    strOrderBy &= " ASC"
                Else
                    strOrderBy &= " DESC"
                End If
                strOrderBy &= ", sygid_dossierphysique.volume "
                If sortOrder = 1 OrElse sortOrder = 0 Then
                    strOrderBy &= " ASC"
                Else
                    strOrderBy &= " DESC"
                End If
            End If

            ' The trailing comma lets the fixed id key follow. Example: sortColumn "objet.titre"
            ' with sortOrder 2 produces " ORDER BY objet.titre DESC, objet.id ASC".
            strOrderBy &= ","
        End If

        ' The id key makes every RowNum unique and repeatable. Rows with equal sort values
        ' therefore cannot move between pages from one request to the next.
        strOrderBy &= " objet.id ASC"

        sbSqlCmd.Append(strOrderBy)

        ' This column order fixes the ordinals read by CreateObjectParentFromDataReaderDetail once
        ' three columns are prepended below: RowNum 3, id 4, UACode 16, volume 20 and dateOuvDoc
        ' 21. Adding or moving a column here requires updating those ordinals.
        Dim sqlTextCmd As String = sbSqlCmd.ToString & ") as RowNum, " & _
                                    "objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, " & _
                                    "objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, " & _
                                    "Sygid_UniteAdministrative.Code as UACode, Calendrier.Etat, CodeClassification.Code as ClassCode, " & _
                                    "Calendrier.NumeroSequence, sygid_dossierphysique.volume, " & _
                                    "(case objet.type when " & CInt(GEDObjetTypes.DossierGID) & " then dossier.dateouverture" & _
                                    " when " & CInt(GEDObjetTypes.Dossierphysique) & " then Sygid_dossierphysique.DateOuverture" & _
                                    " when " & CInt(GEDObjetTypes.Fichier) & " then fichier.datedudocument" & _
                                    " when " & CInt(GEDObjetTypes.Email) & " then email.datedudocument" & _
                                    " when " & CInt(GEDObjetTypes.Fichedescriptive) & " then fichedescriptive.datedudocument" & _
                                    " else null" & _
                                    " end) as dateOuvDoc" & _
                                    " FROM objet " & _
                                    "LEFT OUTER JOIN sygid_UniteAdministrative On Sygid_UniteAdministrative.IDUniteAdministrative = Objet.IDUniteAdministrative " & _
                                    "LEFT OUTER JOIN Calendrier ON Calendrier.IDOBJET = Objet.ID " & _
                                    "LEFT OUTER JOIN CodeClassification On CodeClassification.Id = Calendrier.IdCode " & _
                                    "LEFT OUTER JOIN Sygid_dossierphysique on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = " & CInt(GEDObjetTypes.Dossierphysique) & _
                                    " LEFT OUTER JOIN Dossier on Dossier.objetid = Objet.id and (objet.type = " & CInt(GEDObjetTypes.Dossier) & " or objet.type = " & CInt(GEDObjetTypes.DossierGID) & " or objet.type = " & CInt(GEDObjetTypes.Dossier365) & ") " & _
                                    "LEFT OUTER JOIN Fichier on Fichier.objetid = Objet.id and objet.type = " & CInt(GEDObjetTypes.Fichier) & _
                                    " LEFT OUTER JOIN Email on Email.objetid = Objet.id and objet.type = " & CInt(GEDObjetTypes.Email) & _
                                    " LEFT OUTER JOIN fichedescriptive on fichedescriptive.objetid = Objet.id and objet.type = " & CInt(GEDObjetTypes.Fichedescriptive) & _
                                    " LEFT OUTER JOIN CSP_DYNAMICFORM on CSP_DYNAMICFORM.OBJECTID = FICHIER.OBJETID" & _
                                    strCmdWhere

        ' pageIndex -1 returns every matching row and adds no paging parameters.
        If pageIndex = -1 Then
            sqlTextCmd &= ") SELECT ObjetInfo.* FROM ObjetInfo"
        Else
            sqlTextCmd &= ") SELECT ObjetInfo.* FROM ObjetInfo WHERE RowNum Between @minIndex and @maxIndex"
        End If
        sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlTextCmd, Me.DataSourceConnection)
        Session.BindToTransaction(sqlCmd)
        MssqlCommun.AddParamToCommand(sqlCmd, "idParent", SqlDbType.BigInt, idParent)

        ' The title parameter is bound before the count runs, because this command and its
        ' parameter collection serve the count first and the page query afterwards.
        If Not String.IsNullOrEmpty(TitleFilter) Then
            MssqlCommun.AddParamToCommand(sqlCmd, "titleFilter", SqlDbType.VarChar, "%" & TitleFilter & "%")
        End If

        Try
            ' The count uses the joins of SQLFETCHOBJET rather than those of the page query, which
            ' lack Dossier, Email and fichedescriptive. strCmdWhere must therefore only reference
            ' tables joined in both.
            Dim indexOfFrom As Integer = SQLFETCHOBJET.IndexOf("FROM")

            sqlCmd.CommandText = "SELECT COUNT(*) AS compte " & SQLFETCHOBJET.Substring(indexOfFrom) & strCmdWhere
            parentList.TotalMatches = CLng(sqlCmd.ExecuteScalar)

            ' The replacement prepends three scalar subqueries to the final SELECT. Ordinal 0
            ' counts live children, excluding hidden forms. Ordinal 1 is ID_OBJET1 of one
            ' OBJET_REF row involving this object on either side with both ends live, or NULL.
            ' Ordinal 2 is the status of one task whose principal reference is this object and
            ' whose status is not 4, or NULL. The mapper turns non-NULL ordinals 1 and 2 into
            ' HasReferences and HasAssociatedTasks.
            sqlTextCmd = sqlTextCmd.Replace("SELECT ObjetInfo.*", "SELECT (SELECT count(*) FROM objet OBJ2 " & _
                                "LEFT OUTER JOIN CSP_DYNAMICFORM On CSP_DYNAMICFORM.OBJECTID = OBJ2.ID " & _
                                "WHERE OBJ2.idParent = ObjetInfo.id AND OBJ2.SUPPRIME  <> 'O'  AND ISNULL (HIDEFORM, '0') <> '1') , " & _
                                    "(SELECT TOP 1 OBJ1.ID FROM OBJET_REF INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' " & _
                                    "INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' WHERE (ID_OBJET1 = ObjetInfo.id OR ID_OBJET2 = ObjetInfo.id)" & _
                                    ") , (SELECT TOP 1 STATUS FROM WOFL_TASK INNER JOIN OBJET OBJ3 ON WOFL_TASK.IDTASK = OBJ3.ID AND OBJ3.SUPPRIME <> 'O' where wofl_task.idrefprincipal = ObjetInfo.id and wofl_task.status <> 4), ObjetInfo.* ")
            sqlCmd.CommandText = sqlTextCmd

            ' Pages are 1-based. Example: pageIndex 3 and pageSize 20 give minIndex (3-1)*20+1 =
            ' 41 and maxIndex 60, so RowNum 41 to 60 are returned.
            If pageIndex >= 0 And pageSize >= 1 Then
                MssqlCommun.AddParamToCommand(sqlCmd, "minIndex", SqlDbType.Int, (pageIndex - 1) * pageSize + 1)
                MssqlCommun.AddParamToCommand(sqlCmd, "maxIndex", SqlDbType.Int, pageIndex * pageSize)
            End If

            sqlDatareader = sqlCmd.ExecuteReader

            Do While sqlDatareader.Read()
                ' The id is at ordinal 4 and the child count at ordinal 0 because of the three
                ' prepended columns.
                parentList.Add(CreateObjectParentFromDataReaderDetail(sqlDatareader.GetInt64(4), sqlDatareader.GetInt32(0), True, sqlDatareader, params))
            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetDetailParentListe'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailParentListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

        Return parentList

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode est utilisée pour retourner la liste des objets supprimés
    ''' </summary>
    ''' <returns>ParentListesupprimé</returns>
    ''' -----------------------------------------------------------------------------
    Private Function GetDetailObjetSupprimeListe(ByVal conventionID As Long, ByVal typeSearch As String, ByVal dtSearchDe As Date, ByVal dtSearchA As Date, ByVal textSearchDe As String, ByVal textSearchA As String) As DetailParentListe Implements IObjetSystemeDAL.GetDetailObjetSupprimeListe

        ' Lists one convention's recycle-bin objects, optionally filtered by deletion date or by
        ' the user who deleted them. CreateDeletedObjectFromDataReader reads ordinals 17 to 19
        ' directly, so its ordinals depend on this exact column list.
        Dim parentList As New DetailParentListe
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        sqlCmd = MssqlCommun.CreateMssqlTextCommand("SELECT objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, " & _
                                        "Sygid_UniteAdministrative.code , Calendrier.Etat, CodeClassification.Code as expr1, " & _
                                        "Calendrier.NumeroSequence, sygid_dossierphysique.volume, sygid_contenant.NoContenant, " & _
                                        "objet.CorbeilleLe, objet.CorbeillePar " & _
                                        "FROM objet " & _
                                        "LEFT OUTER JOIN sygid_UniteAdministrative On Sygid_UniteAdministrative.IDUniteAdministrative = objet.IDUniteAdministrative " & _
                                        "LEFT OUTER JOIN Calendrier ON Calendrier.IDOBJET = Objet.ID " & _
                                        " LEFT OUTER JOIN CodeClassification On CodeClassification.Id = Calendrier.IdCode " & _
                                        "LEFT OUTER JOIN Sygid_dossierphysique on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = " & CInt(GEDObjetTypes.Dossierphysique) & _
                                        " LEFT OUTER JOIN sygid_contenant on objet.id = sygid_contenant.idcontenant and objet.type = " & CInt(GEDObjetTypes.Contenant) & " " & _
                                        " WHERE SUPPRIME = 'O' AND OBJET.IDCONVENTION = @IdConvention ", Me.DataSourceConnection)

        Session.BindToTransaction(sqlCmd)
        MssqlCommun.AddParamToCommand(sqlCmd, "IdConvention", SqlDbType.BigInt, conventionID)

        ' Comparing a Date to Nothing compares it to the default Date value, so an unset date
        ' counts as absent. Filters apply only when a start date or start text is given; with
        ' neither, rows come back ordered by id. Any other typeSearch, or a case whose own start
        ' value is missing, adds neither a filter nor an ORDER BY.
        If dtSearchDe <> Nothing Or Not String.IsNullOrEmpty(textSearchDe) Then
            Select Case typeSearch
                'Ajouter Recherche date de suppression
                Case "DateSuppression"
                    ' A missing end date turns the search into a single day.
                    If (dtSearchA = Nothing) Then
                        dtSearchA = dtSearchDe
                    End If

                    If (dtSearchDe <> Nothing) Then
                        sqlCmd.CommandText &= " AND OBJET.CORBEILLELE between @dtSearchDe and @dtSearchA "
                        MssqlCommun.AddParamToCommand(sqlCmd, "dtSearchDe", SqlDbType.DateTime, dtSearchDe)
                        ' BETWEEN is inclusive, so the end is pushed one day to cover the whole
                        ' last day. Searching from day D to day D selects CORBEILLELE from D 00:00
                        ' through D+1 00:00.
                        MssqlCommun.AddParamToCommand(sqlCmd, "dtSearchA", SqlDbType.DateTime, dtSearchA.AddDays(1))

                        sqlCmd.CommandText &= " ORDER BY OBJET.CORBEILLELE "
                    End If

                Case "Usager"
                    ' Only a start text gives a prefix match, so "ab" matches any user name
                    ' beginning with "ab". Both texts give an inclusive alphabetical range of user
                    ' names.
                    If (Not String.IsNullOrEmpty(textSearchDe)) Then
                        If (String.IsNullOrEmpty(textSearchA)) Then
                            sqlCmd.CommandText &= " AND OBJET.CORBEILLEPAR LIKE @textSearchDe "
                            MssqlCommun.AddParamToCommand(sqlCmd, "textSearchDe", SqlDbType.VarChar, textSearchDe & "%")
                        Else
                            sqlCmd.CommandText &= " AND OBJET.CORBEILLEPAR BETWEEN @textSearchDe AND @textSearchA "
                            MssqlCommun.AddParamToCommand(sqlCmd, "textSearchDe", SqlDbType.VarChar, textSearchDe)
                            MssqlCommun.AddParamToCommand(sqlCmd, "textSearchA", SqlDbType.VarChar, textSearchA)
                        End If

                        sqlCmd.CommandText &= " ORDER BY OBJET.CORBEILLEPAR "
                    End If
            End Select
        Else
            sqlCmd.CommandText &= " ORDER BY OBJET.ID "
        End If

        Try
            sqlDatareader = sqlCmd.ExecuteReader

            Do While sqlDatareader.Read()
                parentList.Add(CreateDeletedObjectFromDataReader(sqlDatareader))
            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetDetailObjetSupprimeListe'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailObjetSupprimeListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

        Return parentList

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette methode est utilisée pour retourner la liste des IDs des objets supprimés
    ''' </summary>
    ''' <returns>List(of Long)</returns>
    Private Function GetObjetsSupprimesIDListe(ByVal conventionID As Long) As List(Of Long) Implements IObjetSystemeDAL.GetObjetsSupprimesIDListe
        ' Returns the ids of one convention's recycle-bin objects in ascending order, or an empty
        ' list when there are none. Unlike the other readers, the reader here is disposed rather
        ' than closed.
        Dim objetSupprimesIDListe As New List(Of Long)
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        sqlCmd = MssqlCommun.CreateMssqlTextCommand("SELECT ID FROM OBJET WHERE SUPPRIME = 'O' AND OBJET.IDCONVENTION = @IdConvention ORDER BY ID ", Me.DataSourceConnection)
        Session.BindToTransaction(sqlCmd)
        MssqlCommun.AddParamToCommand(sqlCmd, "IdConvention", SqlDbType.BigInt, conventionID)


        Try
            sqlDatareader = sqlCmd.ExecuteReader
            Do While sqlDatareader.Read()
                objetSupprimesIDListe.Add(sqlDatareader.GetInt64(0))
            Loop


        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetsSupprimesIDListe'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsSupprimesIDListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing Then
                sqlDatareader.Dispose()
            End If
        End Try

        Return objetSupprimesIDListe
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a deleted ObjetSysteme from a SqlDatareader
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function CreateDeletedObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As ObjetSysteme

        ' The calendar and its classification are created first, so the printable code can be
        ' stored on them near the end without a null check.
        Dim newObject As New ObjetSysteme
        With newObject
            .CalendrierConservation = New Calendrier
            .CalendrierConservation.CalendrierCodeClassification = New CodeClassification
        End With

        ' intIndex walks ordinals 0 to 12 in SELECT order. It must advance even when a column is
        ' NULL, so that later reads stay aligned.
        Dim intIndex As Integer = 0

        With objReader
            newObject.OSession = Me.Session
            newObject.ID = .GetInt64(intIndex)
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.IDParent = .GetInt64(intIndex)
            End If
            intIndex += 1

            ' ModifieLe, CreerLe and IdConvention are read without a null check. A NULL in those
            ' columns makes the reader throw, and the caller wraps that in a DALException.
            newObject.ModifieLe = .GetDateTime(intIndex)
            intIndex += 1

            newObject.CreerLe = .GetDateTime(intIndex)
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.Titre = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.description = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.CreerPar = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.ModifiePar = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.Type = CType(.GetDecimal(intIndex), GEDObjetTypes)
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.ObjetSecureSID = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            newObject.IdConvention = .GetInt64(intIndex)
            intIndex += 1
            ' Rows of type VersionFicher get the fixed icon name "VersionFichier" instead of the
            ' Icone column.
            If newObject.Type = GEDObjetTypes.VersionFicher Then
                newObject.NumeroIcone = "VersionFichier"
            Else
                If Not .IsDBNull(intIndex) Then
                    newObject.NumeroIcone = BaseDAL.EncodeString(.GetString(intIndex))
                End If
            End If
            intIndex += 1

            'valeurs supplémentaires mode affichage homepage
            If Not .IsDBNull(intIndex) Then
                ' Ordinal 12 holds the unit code, used in the home page detail display.
                newObject.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            'titre
            If newObject.Type = GEDObjetTypes.Contenant Then
                'Conserver le numéro de contenant dans la liste pour affichage du fichier info
                If Not .IsDBNull(17) Then
                    ' For containers, the title is replaced by NoContenant (ordinal 17) when that
                    ' column is not NULL.
                    newObject.Titre = BaseDAL.EncodeString(.GetString(17))
                End If
            End If

            'codeClass
            Dim strPrintCodeClass As String = Calendrier.GetCalendrierCodeClassComplet(newObject, Session)
            ' The printable classification code is computed by
            ' Calendrier.GetCalendrierCodeClassComplet from the object and the session, not read
            ' from the expr1 column. It is stored both as PrintCodeClass and as the calendar's
            ' classification code.
            newObject.PrintCodeClass = strPrintCodeClass
            intIndex += 1
            newObject.CalendrierConservation.CalendrierCodeClassification.Code = newObject.PrintCodeClass

            'CorbeilleLe
            If Not .IsDBNull(18) Then
                ' From here on, ordinals are fixed (18 for CorbeilleLe, 19 for CorbeillePar), so
                ' the intIndex increments no longer decide which column is read.
                newObject.CorbeilleLe = .GetDateTime(18)
            End If
            intIndex += 1

            'CorbeillePar
            If Not .IsDBNull(19) Then
                newObject.CorbeillePar = BaseDAL.EncodeString(.GetString(19))
            End If
            intIndex += 1
        End With

        Return newObject
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a ObjetSysteme from a SqlDatareader
    ''' </summary>
    ''' <param name="objReader">A DataReader which contains the table OBJET</param>
    ''' <returns></returns>
    Private Function CreateObjectParentFromDataReaderDetail(ByVal id As Long, ByVal nbrChilds As Integer, ByVal loadAllInfos As Boolean, ByRef objReader As SqlClient.SqlDataReader, ByRef params As Parametres) As ObjetSysteme
        ' Builds a listing entry by reloading the object through ObjetSysteme.GetObjetSimple, one
        ' extra query per row, then adds listing-only data from the reader. With loadAllInfos True
        ' the reader must have the detail layout of GetDetailParentListe or GetChildrens. With
        ' False only id and nbrChilds are used.
        Dim newObject As ObjetSysteme = New ObjetSysteme
        With objReader
            Dim gedObj As GEDObjet = ObjetSysteme.GetObjetSimple(id, Me.Session)
            ' The calendar and classification are created when missing, so the printable code can
            ' always be stored.
            If gedObj.CalendrierConservation Is Nothing Then
                gedObj.CalendrierConservation = New Calendrier
            End If
            If gedObj.CalendrierConservation.CalendrierCodeClassification Is Nothing Then
                gedObj.CalendrierConservation.CalendrierCodeClassification = New CodeClassification
            End If
            Dim strPrintCodeClass As String = Calendrier.GetCalendrierCodeClassComplet(gedObj, Me.Session)
            gedObj.CalendrierConservation.CalendrierCodeClassification.Code = strPrintCodeClass
            ' The cast requires GetObjetSimple to return an ObjetSysteme; any other GEDObjet
            ' subtype raises an InvalidCastException here.
            newObject = CType(gedObj, ObjetSysteme)

            ' The count is appended whenever it is positive, for example "Contrats (12)". A zero
            ' count leaves the title as loaded.
            If nbrChilds > 0 Then
                newObject.Titre &= " (" & nbrChilds.ToString & ")"
            End If

            If loadAllInfos Then
                newObject.OSession = Me.Session
                ' A non-NULL ordinal 1 means at least one live OBJET_REF link involves this
                ' object.
                If Not .IsDBNull(1) Then
                    newObject.HasReferences = True
                Else
                    newObject.HasReferences = False
                End If
                ' A non-NULL ordinal 2 means a task with this object as principal reference is not
                ' in status 4. In that case the task display settings from params are copied onto
                ' the object.
                If Not .IsDBNull(2) Then
                    newObject.HasAssociatedTasks = True
                    newObject.TaskNumberActivate = params.TaskNumberActivate
                    newObject.LabelForFirstLevelTask = params.LabelForFirstLevelTask

                    ' Any conversion error in this check is swallowed, which leaves PathImageTask
                    ' unset.
                    Try
                        If Convert.ToInt32(.GetDecimal(2)) = GEDObjetTypes.Task Then
                            newObject.PathImageTask = "~/Images/objects/task.gif"
                        End If
                    Catch exc As Exception
                        ' do nothing ..
                    End Try

                Else
                    newObject.HasAssociatedTasks = False
                End If

                ' Ordinal 16 is UACode, the administrative unit code.
                If Not .IsDBNull(16) Then
                    newObject.CodeUniteAdministrative = BaseDAL.EncodeString(.GetString(16))
                End If

                ' Volume is shown only for physical folders when IsGenAffichageDuVolume is on.
                ' Example: volume 12 displays as "(12)"; a volume whose text is "0" is blanked, so
                ' no parentheses appear.
                If newObject.Type = GEDObjetTypes.Dossierphysique Then
                    If params.IsGenAffichageDuVolume Then
                        If Not .IsDBNull(20) Then
                            newObject.VolumeAff = CStr(.GetDecimal(20))
                        End If
                        If newObject.VolumeAff = "0" Then
                            newObject.VolumeAff = ""
                        End If
                        If Not String.IsNullOrEmpty(newObject.VolumeAff) Then
                            newObject.VolumeAff = "(" & newObject.VolumeAff & ")"
                        End If
                    End If
                End If

                ' Ordinal 21 is the per-type opening or document date chosen by the CASE in the
                ' query.
                If Not .IsDBNull(21) Then
                    newObject.DateOuvDoc = .GetDateTime(21)
                End If
            End If
        End With

        Return newObject
    End Function

    ''' <summary>
    ''' Delegates to GetObjet with full loading and casts the result. An id of 0 yields Nothing,
    ''' because GetObjet returns Nothing for it.
    ''' </summary>
    Public Function GetParent(ByVal id As Long) As ObjetSysteme Implements IObjetSystemeDAL.GetParent
        Return CType(GetObjet(id, True), ObjetSysteme)
    End Function

    Public Function GetObjet(ByVal id As Long, ByVal loadAllInfos As Boolean) As GEDObjet Implements IObjetSystemeDAL.GetObjet
        ' Id 0 is treated as "no object" and answered without a query.
        If id = 0 Then
            Return Nothing
        End If

        Dim o As New ObjetSysteme
        o.ID = id
        ' FetchObjet from the base class fills the instance in place from its id. The session is
        ' attached afterwards.
        Me.FetchObjet(CType(o, GEDObjet), loadAllInfos)
        o.OSession = Me.Session
        Return CType(o, GEDObjet)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Return all objects that can be indexed.  Needs to stay re-redible by the 
    ''' ImportExport process.
    ''' </summary>
    ''' <returns></returns>
    Public Function FetchIndexableObjectsFromConvention( _
    ByVal conventionID As Long, _
    ByVal objTypeString As String, _
    ByVal creationDateFrom As DateTime, _
    ByVal creationDateTo As DateTime, _
    ByVal modifiedDateFrom As DateTime, _
    ByVal modifiedDateTo As DateTime, _
    ByVal createdBy As String, _
    ByVal modifiedBy As String, _
    ByVal classificationCodeFrom As String, _
    ByVal classificationCodeTo As String, _
    ByVal unitAdm As Long _
    ) As List(Of Long) Implements IObjetSystemeDAL.FetchIndexableObjectsFromConvention

        ' Returns the ids of one convention's live objects that match the optional filters, in
        ' ascending order. It returns Nothing rather than an empty list when nothing matches, so
        ' callers must test for Nothing.
        Dim objects As New List(Of Long)
        Dim sqlCmdStr As String = "SELECT OBJET.id FROM OBJET " & _
            "LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
            "LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
            "WHERE OBJET.IdConvention = @id AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                ' The default type list goes through the same check as a caller's list before
                ' String.Format puts it into IN ({0}).
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If
            CheckSqlList(objTypeString, "objTypeString")
            sqlCmdStr = String.Format(sqlCmdStr, objTypeString)
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlCmdStr, Me.DataSourceConnection)
            Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, conventionID)

            ' A date filter applies only when both bounds are set. The upper bound gets one extra
            ' day, so an end on day D includes everything up to D+1 00:00.
            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.CREELE between @dateCreationDe and @dateCreationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationDe", SqlDbType.DateTime, creationDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationA", SqlDbType.DateTime, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.MODIFIELE between @dateModificationDe and @dateModificationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationDe", SqlDbType.DateTime, modifiedDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationA", SqlDbType.DateTime, modifiedDateTo.AddDays(1))
            End If
            If Not String.IsNullOrEmpty(createdBy) Then
                sqlCmd.CommandText &= " and OBJET.CREEPAR = @creepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "creepar", SqlDbType.VarChar, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                sqlCmd.CommandText &= " and OBJET.MODIFIEPAR = @modifiepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "modifiepar", SqlDbType.VarChar, modifiedBy)
            End If
            ' The range applies only when both codes are given and compares strings, so for
            ' example "10" sorts before "9". Because CODECLASSIFICATION is LEFT JOINed, this
            ' filter also drops objects with no classification.
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                sqlCmd.CommandText &= " and CODECLASSIFICATION.CODE between @classificationCodeFrom and @classificationCodeTo"
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeFrom", SqlDbType.VarChar, classificationCodeFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeTo", SqlDbType.VarChar, classificationCodeTo)
            End If
            ' A positive unitAdm keeps one unit and -1 keeps only objects without a unit. Zero or
            ' any other negative value applies no unit filter.
            If unitAdm > 0 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE = @iduniteadministrative"
                MssqlCommun.AddParamToCommand(sqlCmd, "iduniteadministrative", SqlDbType.BigInt, unitAdm)
            ElseIf unitAdm = -1 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            sqlCmd.CommandText &= " ORDER BY OBJET.id"
            sqlDatareader = sqlCmd.ExecuteReader

            ' The Return inside the Try still runs the Finally block, which disposes the command
            ' and closes the reader.
            If Not sqlDatareader.HasRows Then
                Return Nothing
            End If

            While sqlDatareader.Read
                objects.Add(sqlDatareader.GetInt64(0))
            End While

            Return objects

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConvention'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConvention") & e.Message, e)
        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

    End Function


    Public Function FetchIndexableObjectsFromConventionExportMassif( _
        ByVal conventionID As Long, _
        ByVal objTypeString As String, _
        ByVal creationDateFrom As DateTime, _
        ByVal creationDateTo As DateTime, _
        ByVal modifiedDateFrom As DateTime, _
        ByVal modifiedDateTo As DateTime, _
        ByVal createdBy As String, _
        ByVal modifiedBy As String, _
        ByVal classificationCodeFrom As String, _
        ByVal classificationCodeTo As String, _
        ByVal unitAdm As Long, _
        ByVal etat As String _
        ) As List(Of Long) Implements IObjetSystemeDAL.FetchIndexableObjectsFromConventionExportMassif


        ' Applies the same filters as FetchIndexableObjectsFromConvention, plus a calendar state.
        ' It also returns Nothing instead of an empty list when nothing matches.
        Dim objects As New List(Of Long)
        Dim sqlCmdStr As String = "SELECT OBJET.id FROM OBJET " & _
            "LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
            "LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
            "WHERE OBJET.IdConvention = @id AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If
            CheckSqlList(objTypeString, "objTypeString")
            sqlCmdStr = String.Format(sqlCmdStr, objTypeString)
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlCmdStr, Me.DataSourceConnection)
            Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, conventionID)

            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.CREELE between @dateCreationDe and @dateCreationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationDe", SqlDbType.DateTime, creationDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationA", SqlDbType.DateTime, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.MODIFIELE between @dateModificationDe and @dateModificationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationDe", SqlDbType.DateTime, modifiedDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationA", SqlDbType.DateTime, modifiedDateTo.AddDays(1))
            End If
            If Not String.IsNullOrEmpty(createdBy) Then
                sqlCmd.CommandText &= " and OBJET.CREEPAR = @creepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "creepar", SqlDbType.VarChar, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                sqlCmd.CommandText &= " and OBJET.MODIFIEPAR = @modifiepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "modifiepar", SqlDbType.VarChar, modifiedBy)
            End If
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                sqlCmd.CommandText &= " and CODECLASSIFICATION.CODE between @classificationCodeFrom and @classificationCodeTo"
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeFrom", SqlDbType.VarChar, classificationCodeFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeTo", SqlDbType.VarChar, classificationCodeTo)
            End If
            If unitAdm > 0 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE = @iduniteadministrative"
                MssqlCommun.AddParamToCommand(sqlCmd, "iduniteadministrative", SqlDbType.BigInt, unitAdm)
            ElseIf unitAdm = -1 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            ' "-1" means no state filter. Because CALENDRIER is LEFT JOINed, any other value also
            ' drops objects that have no calendar row.
            If Not etat = "-1" Then
                sqlCmd.CommandText &= " and CALENDRIER.ETAT = @etat"
                MssqlCommun.AddParamToCommand(sqlCmd, "etat", SqlDbType.VarChar, etat)
            End If

            sqlCmd.CommandText &= " ORDER BY OBJET.id"
            sqlDatareader = sqlCmd.ExecuteReader

            If Not sqlDatareader.HasRows Then
                Return Nothing
            End If

            While sqlDatareader.Read
                objects.Add(sqlDatareader.GetInt64(0))
            End While

            Return objects

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConventionExportMassif'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConventionExportMassif") & e.Message, e)
        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

    End Function

    Public Function FetchCountIndexableObjectsFromConvention( _
    ByVal conventionID As Long, _
    ByVal objTypeString As String, _
    ByVal creationDateFrom As DateTime, _
    ByVal creationDateTo As DateTime, _
    ByVal modifiedDateFrom As DateTime, _
    ByVal modifiedDateTo As DateTime, _
    ByVal createdBy As String, _
    ByVal modifiedBy As String, _
    ByVal classificationCodeFrom As String, _
    ByVal classificationCodeTo As String, _
    ByVal unitAdm As Long _
    ) As Long Implements IObjetSystemeDAL.FetchCountIndexableObjectsFromConvention

        ' Counts what FetchIndexableObjectsFromConvention would return with the same filters. It
        ' needs no ORDER BY and returns 0 rather than Nothing when nothing matches.
        Dim sqlCmdStr As String = "SELECT COUNT(*) FROM OBJET " & _
            "LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " & _
            "LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
            "WHERE OBJET.IdConvention = @id AND OBJET.SUPPRIME <> 'O' AND OBJET.type IN ({0})"
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        Try
            If String.IsNullOrEmpty(objTypeString) Then
                objTypeString = "2, 3, 5, 6, 8, 9, 10, 11, 12, 13, 14, 15"
            End If
            CheckSqlList(objTypeString, "objTypeString")
            sqlCmdStr = String.Format(sqlCmdStr, objTypeString)
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlCmdStr, Me.DataSourceConnection)
            ' The command timeout is raised to 300 seconds because the count may scan a whole
            ' convention.
            sqlCmd.CommandTimeout = 300 'secondes
            Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, conventionID)

            If creationDateFrom <> Nothing AndAlso creationDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.CREELE between @dateCreationDe and @dateCreationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationDe", SqlDbType.DateTime, creationDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateCreationA", SqlDbType.DateTime, creationDateTo.AddDays(1))
            End If
            If modifiedDateFrom <> Nothing AndAlso modifiedDateTo <> Nothing Then
                sqlCmd.CommandText &= " and OBJET.MODIFIELE between @dateModificationDe and @dateModificationA"
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationDe", SqlDbType.DateTime, modifiedDateFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "dateModificationA", SqlDbType.DateTime, modifiedDateTo.AddDays(1))
            End If
            If Not String.IsNullOrEmpty(createdBy) Then
                sqlCmd.CommandText &= " and OBJET.CREEPAR = @creepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "creepar", SqlDbType.VarChar, createdBy)
            End If
            If Not String.IsNullOrEmpty(modifiedBy) Then
                sqlCmd.CommandText &= " and OBJET.MODIFIEPAR = @modifiepar"
                MssqlCommun.AddParamToCommand(sqlCmd, "modifiepar", SqlDbType.VarChar, modifiedBy)
            End If
            If Not String.IsNullOrEmpty(classificationCodeFrom) AndAlso Not String.IsNullOrEmpty(classificationCodeTo) Then
                sqlCmd.CommandText &= " and CODECLASSIFICATION.CODE between @classificationCodeFrom and @classificationCodeTo"
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeFrom", SqlDbType.VarChar, classificationCodeFrom)
                MssqlCommun.AddParamToCommand(sqlCmd, "classificationCodeTo", SqlDbType.VarChar, classificationCodeTo)
            End If
            If unitAdm > 0 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE = @iduniteadministrative"
                MssqlCommun.AddParamToCommand(sqlCmd, "iduniteadministrative", SqlDbType.BigInt, unitAdm)
            ElseIf unitAdm = -1 Then
                sqlCmd.CommandText &= " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            Return CLng(sqlCmd.ExecuteScalar)

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'FetchIndexableObjectsFromConvention'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "FetchIndexableObjectsFromConvention") & e.Message, e)
        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

    End Function

    Public Function CountObjectsInParent(ByVal idParent As Long, ByVal countAll As Boolean) As Long Implements IObjetSystemeDAL.CountObjectsInParent

        ' With countAll, returns the exact number of live children. Otherwise the TOP 1 subquery
        ' caps the result at 0 or 1, giving a cheap "has any live child" test.
        Dim sqlCmd As New SqlClient.SqlCommand

        sqlCmd.CommandType = CommandType.Text
        sqlCmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(sqlCmd)
        If countAll Then
            sqlCmd.CommandText = "SELECT count(*) FROM objet WHERE objet.idParent = @IdParent AND SUPPRIME  <> 'O'"
        Else
            sqlCmd.CommandText = "SELECT count(*) " & _
                                 "FROM objet obj1 " & _
                                 "WHERE obj1.id in (SELECT TOP 1 obj2.id FROM objet obj2 WHERE obj2.idParent = @IdParent AND obj2.SUPPRIME  <> 'O')"
        End If
        MssqlCommun.AddParamToCommand(sqlCmd, "IdParent", SqlDbType.BigInt, idParent)

        Try
            Return CLng(sqlCmd.ExecuteScalar)

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'CountObjectInParent'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "CountObjectInParent") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Counts rows with this id whatever their SUPPRIME flag, so objects in the recycle bin still
    ''' count as existing.
    ''' </summary>
    Public Function GEDObjectExists(ByVal objectID As Long) As Boolean Implements IObjetSystemeDAL.GEDObjectExists
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim count As Long = 0

        Try
            sqlCmd = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM objet WHERE id = @id", Me.DataSourceConnection)
            Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "id", SqlDbType.BigInt, objectID)
            count = CLng(sqlCmd.ExecuteScalar)
        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GEDObjectExists'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GEDObjectExists") & e.Message, e)
        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
        End Try

        ' True only when exactly one row has this id. Zero rows, for example, give False.
        Return (count = 1)
    End Function

    Public Function GetEnfantListe(ByVal idParent As Long) As ParentListe Implements IObjetSystemeDAL.GetEnfantListe

        ' Returns every live child of idParent of the listed types, without an ORDER BY, so their
        ' order is not fixed. CreateObjectEnfantFromDataReader maps them by position, so the 12
        ' selected columns must keep this order.
        Dim parentList As New ParentListe
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing

        sqlCmd.CommandType = CommandType.Text
        sqlCmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(sqlCmd)

        sqlCmd.CommandText = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid, IdConvention, Icone " & _
                "FROM objet " & _
                "WHERE idParent = @IdParent AND Supprime <> 'O' AND type in (2, 3, 4, 5, 6, 7, 8, 11, 12, 13, 14, 15)"
        MssqlCommun.AddParamToCommand(sqlCmd, "IdParent", SqlDbType.BigInt, idParent)

        Try
            sqlDatareader = sqlCmd.ExecuteReader
            ' With no rows the list is returned empty, never Nothing.
            If sqlDatareader.HasRows Then
                Do While sqlDatareader.Read()
                    parentList.Add(CreateObjectEnfantFromDataReader(sqlDatareader))
                Loop
            End If
        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetEnfantListe'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetEnfantListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

        Return parentList

    End Function

    Public Function GetObjectsFromFolderRecursive( _
            ByVal idConvention As Long, _
            ByVal idFolder As Long, _
            ByVal stateList() As Integer, _
            ByVal excludeTypeList() As Integer, _
            ByVal includeRefOnTasks As Boolean, _
            ByVal includePrincipalRefTask As Boolean _
        ) As List(Of ObjetSysteme) Implements IObjetSystemeDAL.GetObjectsFromFolderRecursive

        ' Returns live objects of the subtree rooted at idFolder that have a calendar row, the
        ' folder itself included. The query can filter by state and excluded type. Each object is
        ' then loaded in full and may be dropped for task links.
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing
        Dim objList As New List(Of ObjetSysteme)
        Dim whereClause As String = String.Empty
        Dim gedObj As GEDObjet
        Dim objSys As ObjetSysteme
        Dim includeobj As Boolean
        ' The recursive CTE starts from the folder, which must belong to idConvention and be live.
        ' Each step adds live objects whose parent is already in the set, so a deleted object
        ' hides its whole subtree, and only the starting folder is checked against the convention.
        ' The INNER JOIN drops objects with no calendar row, and DISTINCT collapses objects that
        ' have several calendar rows.
        Dim sqlTextCmd As String = "WITH ObjParentAndChild (id, type, idparent, level) " & _
                            "AS (" & _
                            "SELECT a.id, a.type, a.idparent, 0 " & _
                            "FROM objet a WHERE a.idconvention = @idconvention and a.id = @idfolder AND a.supprime <> 'O' " & _
                            " UNION ALL " & _
                            "SELECT a.id, a.type, a.idparent, b.level + 1  " & _
                            "FROM objet a INNER JOIN ObjParentAndChild b ON a.idparent = b.id " & _
                            " WHERE a.supprime <> 'O' " & _
                            ") " & _
                            "SELECT distinct id " & _
                            "FROM ObjParentAndChild INNER JOIN CALENDRIER ON id = CALENDRIER.IDOBJET " & _
                            " "

        Try

            'prepare command to fetch object of GED
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlTextCmd, Me.DataSourceConnection)
            sqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(sqlCmd, "idFolder", SqlDbType.BigInt, idFolder)

            'add object state
            If stateList.Count > 0 Then
                ' Example: stateList {1, 4} fills the builder with ",1,4". The leading comma is
                ' removed, giving CALENDRIER.ETAT in (1,4). The states are integers, so only
                ' digits and signs reach the SQL text.
                Dim sbStates As StringBuilder = New StringBuilder()
                For Each state As Integer In stateList
                    sbStates.Append("," & state.ToString())
                Next
                sbStates.Remove(0, 1)
                If Not String.IsNullOrEmpty(whereClause) Then
                    whereClause &= " AND "
                End If
                whereClause &= "CALENDRIER.ETAT in (" & sbStates.ToString() & ")"
            End If

            'add object type to exclude
            If excludeTypeList.Count > 0 Then
                'Exclure les objets de ce type (commit avec les dossiers physiques pour exclures les témoins)
                For Each state As Integer In excludeTypeList
                    ' Each excluded type adds its own ANDed condition; for example {5, 6} yields
                    ' "type <> 5 AND type <> 6".
                    If Not String.IsNullOrEmpty(whereClause) Then
                        whereClause &= " AND "
                    End If
                    whereClause &= "type <> " & state.ToString() & " "
                Next
            End If

            If Not String.IsNullOrEmpty(whereClause) Then
                ' This WHERE filters the final SELECT, not the recursion. Objects removed by state
                ' or type therefore still let their children into the result.
                sqlCmd.CommandText &= " WHERE " + whereClause
            End If

            sqlCmd.CommandText &= " order by id "

            ' execute command
            sqlDatareader = sqlCmd.ExecuteReader()

            Do While sqlDatareader.Read()

                ' Each id is loaded in full through ObjetSysteme.GetObjet while this reader is
                ' still open, one extra query per row.
                gedObj = ObjetSysteme.GetObjet(sqlDatareader.GetInt64(0), Me.Session)
                objSys = CType(gedObj, ObjetSysteme)
                includeobj = True

                ' When includeRefOnTasks is False, any object with a TaskObjectReference link in
                ' either direction is left out.
                If Not includeRefOnTasks Then
                    'exclude the objects that are referenced by a task
                    Dim objRefList As ObjetRefList = ObjetRef.GetObjetRefBiDirection(Me.Session, gedObj.ID)
                    If objRefList.Count > 0 Then
                        For Each oRef As ObjetRef In objRefList
                            If oRef.TypeRef = ObjetRefTypes.TaskObjectReference Then
                                includeobj = False
                                Exit For
                            End If
                        Next
                    End If
                End If

                If includeobj Then
                    ' With includeRefOnTasks True and includePrincipalRefTask False, objects with
                    ' HasAssociatedTasks are left out. With both True, every object the query
                    ' returned is kept.
                    If includeRefOnTasks AndAlso Not includePrincipalRefTask Then
                        If objSys.HasAssociatedTasks Then
                            includeobj = False
                        End If
                    End If
                End If

                If includeobj Then
                    objList.Add(objSys)
                End If

            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjectsFromFolderRecursive'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjectsFromFolderRecursive") & e.Message, e)

        Finally

            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If

        End Try

        Return objList

    End Function

    ''' <summary>
    ''' Cette méthode est utilisée pour récupérer la liste des sous-dossiers récursivement a partir d'un dossier donné.
    ''' Ca limite le problème des requêtes récursives sur les dossiers physiques
    ''' </summary>
    ''' <param name="idConvention"></param>
    ''' <param name="idFolder">Folder to look into to fetch the objects</param>
    ''' <returns>The list of subfolders</returns>
    ''' <remarks></remarks>
    Private Function GetSubFoldersFromFolderRecursive( _
         ByVal idConvention As Long, _
         ByVal idFolder As Long _
     ) As List(Of Long) Implements IObjetSystemeDAL.GetSubFoldersFromFolderRecursive

        ' Returns the ids of idFolder and of every folder below it, in ascending order. The walk
        ' passes only through Dossier and DossierGID objects.
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing
        Dim objList As New List(Of Long)
        Dim whereClause As String = String.Empty
        ' The type condition sits in both the anchor and the recursive step, so the walk never
        ' enters any other object type. If idFolder is not one of those types, is deleted or
        ' belongs to another convention, the list comes back empty.
        Dim sqlTextCmd As String = "WITH ObjParentAndChild (id, type, idparent, level) " & _
                            "AS (" & _
                            "SELECT a.id, a.type, a.idparent, 0 " & _
                            "FROM objet a WHERE a.idconvention = @idconvention and a.id = @idfolder AND a.supprime <> 'O' AND a.type IN (" & CInt(GEDObjetTypes.Dossier) & ", " & CInt(GEDObjetTypes.DossierGID) & ") " & _
                            " UNION ALL " & _
                            "SELECT a.id, a.type, a.idparent, b.level + 1  " & _
                            "FROM objet a INNER JOIN ObjParentAndChild b ON a.idparent = b.id " & _
                            " WHERE a.supprime <> 'O' AND a.type IN (" & CInt(GEDObjetTypes.Dossier) & ", " & CInt(GEDObjetTypes.DossierGID) & ") " & _
                            ") " & _
                            "SELECT id " & _
                            "FROM ObjParentAndChild order by id "

        Try

            'prepare command to fetch object of GED
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlTextCmd, Me.DataSourceConnection)
            sqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(sqlCmd)
            MssqlCommun.AddParamToCommand(sqlCmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(sqlCmd, "idFolder", SqlDbType.BigInt, idFolder)

            ' execute command
            sqlDatareader = sqlCmd.ExecuteReader()

            Do While sqlDatareader.Read()
                objList.Add(sqlDatareader.GetInt64(0))
            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetSubFoldersFromFolderRecursive'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjectsFromFolderRecursive") & e.Message, e)

        Finally

            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If

        End Try

        Return objList

    End Function

    ''' <summary>
    ''' Maps the 12 columns of GetEnfantListe by position. Unlike the other mappers it runs no extra
    ''' lookup, so it adds no query per row.
    ''' </summary>
    Private Function CreateObjectEnfantFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As ObjetSysteme

        Dim newObject As New ObjetSysteme
        Dim intIndex As Integer = 0

        With objReader
            newObject.OSession = Me.Session
            newObject.ID = .GetInt64(intIndex)
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.IDParent = .GetInt64(intIndex)
            End If
            intIndex += 1

            ' ModifieLe, CreerLe and IdConvention are read without a null check, so a NULL there
            ' makes the reader throw.
            newObject.ModifieLe = .GetDateTime(intIndex)
            intIndex += 1

            newObject.CreerLe = .GetDateTime(intIndex)
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.Titre = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.description = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.CreerPar = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.ModifiePar = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.Type = CType(.GetDecimal(intIndex), GEDObjetTypes)
            End If
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.ObjetSecureSID = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

            newObject.IdConvention = .GetInt64(intIndex)
            intIndex += 1

            If Not .IsDBNull(intIndex) Then
                newObject.NumeroIcone = BaseDAL.EncodeString(.GetString(intIndex))
            End If
            intIndex += 1

        End With

        Return newObject

    End Function

    ''' <summary>
    ''' Builds an " AND (...)" fragment that keeps objects without a unit, plus objects of each
    ''' granted unit, each capped by a confidentiality level when one is known. securUnitAdmList and
    ''' confidentialityLevelList are parallel lists: the level at index i belongs to the unit at
    ''' index i.
    ''' </summary>
    Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As List(Of Long), _
            ByVal confidentialityLevelList As List(Of Integer), _
            ByVal securUnitAdmGrantReadList As List(Of Long) _
            ) As String

        Dim strSecuUnitAdmString As New StringBuilder
        Dim nNiveauTemp As Integer
        Dim nIndex As Integer
        ' When the level list is empty, no unit gets a confidentiality limit.
        Dim nCount As Integer = confidentialityLevelList.Count

        strSecuUnitAdmString.Append(" AND (objet.IDUNITEADMINISTRATIVE IS NULL")

        For Each uaTemp As Long In securUnitAdmGrantReadList
            ' Unit id 0 is skipped. Example: grants {5, 7}, units {5} and levels {2} give " AND
            ' (objet.IDUNITEADMINISTRATIVE IS NULL OR (objet.IDUNITEADMINISTRATIVE=5 AND
            ' (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL <=2)) OR
            ' (objet.IDUNITEADMINISTRATIVE=7))". Unit 7 has no level entry, so it is unrestricted.
            If uaTemp <> 0 Then
                strSecuUnitAdmString.Append(" OR (objet.IDUNITEADMINISTRATIVE=" & uaTemp.ToString())
                If nCount > 0 Then
                    nNiveauTemp = -1
                    nIndex = securUnitAdmList.IndexOf(uaTemp)
                    If nIndex > -1 Then
                        nNiveauTemp = confidentialityLevelList.Item(nIndex)
                    End If
                    ' A level of -1 or less, or a unit missing from securUnitAdmList, adds no
                    ' confidentiality condition. Objects without a level always pass.
                    If nNiveauTemp > -1 Then
                        strSecuUnitAdmString.Append(" AND (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL <=" & nNiveauTemp.ToString() & ")")
                    End If
                End If
                strSecuUnitAdmString.Append(")")
            End If
        Next uaTemp

        ' If every granted id is 0, the fragment keeps only objects without a unit.
        strSecuUnitAdmString.Append(")")

        Return strSecuUnitAdmString.ToString()
    End Function

    ''' <summary>
    ''' Null or empty passes, because callers treat it as "no filter". Anything else must be a
    ''' comma-separated list of integers, possibly negative, or of single-quoted words of letters,
    ''' digits, underscores and hyphens. "2, 3, 15" and "'A-1','B'" pass, while "2)" or "'a b'"
    ''' throw an ArgumentException naming paramName.
    ''' </summary>
    Private Shared Sub CheckSqlList(ByVal value As String, ByVal paramName As String)
        If Not String.IsNullOrEmpty(value) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(value, SQLLISTPATTERN) Then
            Throw New ArgumentException("Invalid list of values.", paramName)
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the detail list of the objects which are direct childs of the given parent.
    ''' </summary>
    ''' <param name="idParent"></param>
    ''' <returns>DetailParentListe</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetChildrens(ByVal idParent As Long, ByVal securUnitAdmList As List(Of Long), _
            ByVal confidentialityLevelList As List(Of Integer), _
            ByVal securUnitAdmGrantReadList As List(Of Long), _
            ByRef params As Parametres, _
            ByVal filterByObjectType As String, _
            ByVal filterByObjectState As String, _
            ByVal TitleFilter As String, _
            ByVal formsOnlyFilter As Boolean _
        ) As DetailParentListe Implements IObjetSystemeDAL.GetChildrens

        ' Works like GetDetailParentListe but has no paging, no caller sort, no unit filter and no
        ' HIDEFORM condition on the rows. It fills TotalMatches the same way and maps rows with
        ' the same detail ordinals.
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlDatareader As SqlClient.SqlDataReader = Nothing
        Dim parentList As New DetailParentListe
        ' This default type list omits 14, which the GetDetailParentListe default includes.
        Dim strObjTypes As String = "2, 3, 5, 6, 8, 11, 13 , 15 "
        Dim strCmdWhere As String

        CheckSqlList(filterByObjectType, "filterByObjectType")
        CheckSqlList(filterByObjectState, "filterByObjectState")

        If Not String.IsNullOrEmpty(filterByObjectType) Then
            strObjTypes = filterByObjectType
        End If

        ' The filters were validated above before being pasted into these IN lists.
        strCmdWhere = " WHERE objet.idParent = @IdParent AND objet.type IN (" & strObjTypes & ") AND objet.SUPPRIME <> 'O' "

        If Not String.IsNullOrEmpty(filterByObjectState) Then
            strCmdWhere += " AND Calendrier.Etat in (" & filterByObjectState & ")"
        End If

        If Not String.IsNullOrEmpty(TitleFilter) Then
            strCmdWhere &= " AND objet.titre LIKE @titleFilter COLLATE French_CI_AI"
        End If

        If Not params.IsManagePermissiveSecurity AndAlso securUnitAdmGrantReadList.Count > 0 Then
            strCmdWhere &= Me.FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        If formsOnlyFilter Then
            ' fichier is joined in both the count and the row query, so this condition works in
            ' each.
            strCmdWhere &= " AND fichier.DYNAMICFORM = '1'"
        End If

        ' Rows are numbered by id only. RowNum is kept so that the column layout, and so the
        ' mapper's ordinals, match GetDetailParentListe.
        Dim sbSqlCmd As New StringBuilder("WITH ObjetInfo AS (SELECT Row_Number() Over(")
        Dim strOrderBy As String = " ORDER BY "
        strOrderBy += " objet.id ASC"
        sbSqlCmd.Append(strOrderBy)

        ' This CASE has no fichedescriptive branch, so those objects get a NULL DateOuvDoc here.
        Dim sqlTextCmd As String = sbSqlCmd.ToString & ") as RowNum, " & _
                                    "objet.id, objet.idparent, objet.modifiele, objet.creele, objet.titre, objet.description, " & _
                                    "objet.creepar, objet.modifiepar, objet.type, objet.objetsecuresid, objet.IdConvention, objet.Icone, " & _
                                    "Sygid_UniteAdministrative.Code as UACode, Calendrier.Etat, CodeClassification.Code as ClassCode, " & _
                                    "Calendrier.NumeroSequence, sygid_dossierphysique.volume, " & _
                                    "(case objet.type when " & CInt(GEDObjetTypes.DossierGID) & " then dossier.dateouverture" & _
                                    " when " & CInt(GEDObjetTypes.Dossierphysique) & " then Sygid_dossierphysique.DateOuverture" & _
                                    " when " & CInt(GEDObjetTypes.Fichier) & " then fichier.datedudocument" & _
                                    " when " & CInt(GEDObjetTypes.Email) & " then email.datedudocument" & _
                                    " else null" & _
                                    " end) as dateOuvDoc" & _
                                    " FROM objet " & _
                                    "LEFT OUTER JOIN sygid_UniteAdministrative On Sygid_UniteAdministrative.IDUniteAdministrative = Objet.IDUniteAdministrative " & _
                                    "LEFT OUTER JOIN Calendrier ON Calendrier.IDOBJET = Objet.ID " & _
                                    "LEFT OUTER JOIN CodeClassification On CodeClassification.Id = Calendrier.IdCode " & _
                                    "LEFT OUTER JOIN Sygid_dossierphysique on sygid_dossierphysique.iddossierphysique = objet.id and objet.type = " & CInt(GEDObjetTypes.Dossierphysique) & _
                                    " LEFT OUTER JOIN Dossier on Dossier.objetid = Objet.id and (objet.type = " & CInt(GEDObjetTypes.Dossier) & " or objet.type = " & CInt(GEDObjetTypes.DossierGID) & " or objet.type = " & CInt(GEDObjetTypes.Dossier365) & ") " & _
                                    "LEFT OUTER JOIN Fichier on Fichier.objetid = Objet.id and objet.type = " & CInt(GEDObjetTypes.Fichier) & _
                                    " LEFT OUTER JOIN Email on Email.objetid = Objet.id and objet.type = " & CInt(GEDObjetTypes.Email) & " " & _
                                    strCmdWhere

        sqlTextCmd &= ") SELECT ObjetInfo.* FROM ObjetInfo"

        sqlCmd = MssqlCommun.CreateMssqlTextCommand(sqlTextCmd, Me.DataSourceConnection)
        Session.BindToTransaction(sqlCmd)
        MssqlCommun.AddParamToCommand(sqlCmd, "idParent", SqlDbType.BigInt, idParent)

        If Not String.IsNullOrEmpty(TitleFilter) Then
            MssqlCommun.AddParamToCommand(sqlCmd, "titleFilter", SqlDbType.VarChar, "%" & TitleFilter & "%")
        End If

        Try
            ' The count reuses the joins of SQLFETCHOBJET with this WHERE string, so TotalMatches
            ' equals the number of rows read below.
            Dim indexOfFrom As Integer = SQLFETCHOBJET.IndexOf("FROM")

            sqlCmd.CommandText = "SELECT COUNT(*) AS compte " & SQLFETCHOBJET.Substring(indexOfFrom) & strCmdWhere
            parentList.TotalMatches = CLng(sqlCmd.ExecuteScalar)

            ' The same three columns are prepended as in GetDetailParentListe, except that this
            ' child count includes children whose form is hidden.
            sqlTextCmd = sqlTextCmd.Replace("SELECT ObjetInfo.*", "SELECT (SELECT count(*) FROM objet OBJ2 " & _
                                "WHERE OBJ2.idParent = ObjetInfo.id AND OBJ2.SUPPRIME  <> 'O') , " & _
                                    "(SELECT TOP 1 OBJ1.ID FROM OBJET_REF INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' " & _
                                    "INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' WHERE (ID_OBJET1 = ObjetInfo.id OR ID_OBJET2 = ObjetInfo.id)" & _
                                    ") , (SELECT TOP 1 STATUS FROM WOFL_TASK INNER JOIN OBJET OBJ3 ON WOFL_TASK.IDTASK = OBJ3.ID AND OBJ3.SUPPRIME <> 'O' where wofl_task.idrefprincipal = ObjetInfo.id and wofl_task.status <> 4), ObjetInfo.* ")
            sqlCmd.CommandText = sqlTextCmd

            ' execute command
            sqlDatareader = sqlCmd.ExecuteReader
            Do While sqlDatareader.Read()
                ' The id is at ordinal 4 and the child count at ordinal 0, as in
                ' GetDetailParentListe.
                parentList.Add(CreateObjectParentFromDataReaderDetail(sqlDatareader.GetInt64(4), sqlDatareader.GetInt32(0), True, sqlDatareader, params))
            Loop

        Catch e As Exception

            m_logger.Error("Erreur à l'exécution de la fonction 'GetDetailParentListe'", e)

            Throw New DALException(String.Format(ERRORMESSAGE, "GetDetailParentListe") & e.Message, e)

        Finally
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
            If sqlDatareader IsNot Nothing AndAlso Not (sqlDatareader.IsClosed) Then
                sqlDatareader.Close()
            End If
        End Try

        Return parentList

    End Function

    Public Function GetObjetsByTitle(ByVal conventionID As Long, ByVal title As String, ByVal objectsType As String) As List(Of GEDObjet) Implements IObjetSystemeDAL.GetObjetsByTitle

        ' Returns live objects of one convention and of the given types whose title equals title.
        ' The parameter is upper-cased and compared with TITREUPPER under French_CI_AI, so case
        ' and accents are ignored. Each match is loaded in full through ObjetSysteme.GetObjet.
        Dim objectList As New List(Of GEDObjet)
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDataReader As SqlClient.SqlDataReader = Nothing
        ' This check runs before the Try, so an invalid type list reaches the caller as an
        ' ArgumentException rather than a DALException.
        CheckSqlList(objectsType, "objectsType")
        Dim strWhere As String = " where objet.idconvention = @idconv and objet.type IN (" & objectsType & ") and objet.supprime <> 'O' "
        Dim objectId As Long
        Dim objet As GEDObjet

        Try
            sqlCmd = MssqlCommun.CreateMssqlTextCommand("SELECT objet.id FROM objet", Me.DataSourceConnection)
            sqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(sqlCmd)

            strWhere &= " AND objet.TITREUPPER = @title " & " COLLATE French_CI_AI"
            sqlCmd.CommandText &= strWhere & " ORDER BY ID"
            ' A null title fails inside the Try and therefore surfaces as a DALException.
            MssqlCommun.AddParamToCommand(sqlCmd, "title", SqlDbType.VarChar, title.ToUpper())
            MssqlCommun.AddParamToCommand(sqlCmd, "idconv", SqlDbType.BigInt, conventionID)

            ' execute command
            sqlDataReader = sqlCmd.ExecuteReader()

            Do While sqlDataReader.Read()
                ' The id column is found by name, so changing the SELECT list does not shift it.
                objectId = sqlDataReader.GetInt64(sqlDataReader.GetOrdinal("id"))
                objet = ObjetSysteme.GetObjet(objectId, Me.Session)
                objectList.Add(objet)
            Loop

        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetsByTitle'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsByTitle") & e.Message, e)
        Finally
            If sqlDataReader IsNot Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
        End Try
        Return objectList
    End Function

    Public Function GetObjetsByFilename(ByVal conventionID As Long, ByVal filename As String) As List(Of GEDObjet) Implements IObjetSystemeDAL.GetObjetsByFilename

        ' Returns live objects of one convention whose latest file version carries this file name.
        ' A name used only by an older version does not match.
        Dim objectList As New List(Of GEDObjet)
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlDataReader As SqlClient.SqlDataReader = Nothing
        ' liste des objets avec le même nom de fichier
        Dim strSelect As String = "select O.id from OBJET AS O INNER JOIN FICHIER AS F ON O.ID = F.OBJETID inner join VERSIONFICHIER AS VERSION on F.OBJETID = VERSION.FICHIERID "
        ' The correlated subquery keeps, for each file, only the version row with the highest
        ' NUMEROVERSION.
        Dim strWhere As String = " where VERSION.NUMEROVERSION = (SELECT MAX(NUMEROVERSION) FROM VERSIONFICHIER AS VERSION_TMP WHERE VERSION_TMP.FICHIERID = F.OBJETID) AND O.IDCONVENTION = @idconv AND O.SUPPRIME <> 'O' "
        Dim objectId As Long
        Dim objet As GEDObjet

        Try
            sqlCmd = MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            sqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(sqlCmd)

            ' Both sides are upper-cased and compared under French_CI_AI, so case and accents are
            ' ignored.
            strWhere &= " AND UPPER(VERSION.NOMFICHIER) = @filename " & " COLLATE French_CI_AI"
            sqlCmd.CommandText &= strWhere & " ORDER BY ID"
            MssqlCommun.AddParamToCommand(sqlCmd, "idconv", SqlDbType.BigInt, conventionID)
            MssqlCommun.AddParamToCommand(sqlCmd, "filename", SqlDbType.VarChar, filename.ToUpper())

            ' execute command
            sqlDataReader = sqlCmd.ExecuteReader()

            Do While sqlDataReader.Read()
                objectId = sqlDataReader.GetInt64(0)
                ' Each match is loaded in full through ObjetSysteme.GetObjet, one extra query per
                ' row while the reader is open.
                objet = ObjetSysteme.GetObjet(objectId, Me.Session)
                objectList.Add(objet)
            Loop

        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetsByFilename'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetsByFilename") & e.Message, e)
        Finally
            If sqlDataReader IsNot Nothing AndAlso Not sqlDataReader.IsClosed Then
                sqlDataReader.Close()
                sqlDataReader.Dispose()
            End If
            If sqlCmd IsNot Nothing Then
                sqlCmd.Dispose()
            End If
        End Try

        Return objectList
    End Function

#End Region

End Class
