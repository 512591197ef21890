' Provides read queries over the REGLECONSERVATION table, each limited to one convention and to
' rows whose SPECIFIQUE is '0'. The three paged finders all work the same way. First a count query
' fills totalRecords. Then an ordered query with the same filter is read forward from its first
' row, rows before the requested page are skipped, and the command is cancelled once the page is
' full. Two unpaged queries return, respectively, code classifications matched through rule fields
' and rules with their resolved delay codes. Every command uses Me.DataSourceConnection, is passed
' to Session.BindToTransaction, and binds parameters by name. Search text is lowercased and
' compared with LIKE against lowercased columns.
Imports Oracle.DataAccess.Client
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Partial Public Class OracleRegleConservationDAL
    Inherits OracleObjetDAL
    Implements Ged.DAL.IRegleConservationDAL

#Region "Methodes Publiques"

    ''' <summary>
    ''' Récupere une liste des règles de conservation
    ''' </summary>
    ''' <param name="Code">code de la règle à rechecher</param>
    ''' <param name="pageSize">taille de la page</param>
    ''' <param name="pageIndex">index de la page</param>
    ''' <param name="totalRecords">nombre total d'enregistrements</param>
    ''' <returns>la liste des règles trouvés</returns>
    Public Function FindReglesByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements Ged.DAL.IRegleConservationDAL.FindReglesByCode

        ' The three objects start as Nothing so the Finally block can tell which ones were
        ' actually created. After an early return or a failure, only those are disposed.
        Dim objCmd As OracleCommand = Nothing
        Dim objCountCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Dim result As New RegleConservationList

        Try
            'Create the Count Command
            objCountCmd = New OracleCommand
            objCountCmd.Connection = Me.DataSourceConnection
            ' The count command and the page command are each passed to Session.BindToTransaction
            ' before they run, so both are handled the same way by the session.
            Me.Session.BindToTransaction(objCountCmd)
            objCountCmd.CommandType = CommandType.Text
            ' Binding by name lets IdConvention be added before Code even though :Code comes first
            ' in the SQL. With positional binding, the two values would be swapped.
            objCountCmd.BindByName = True
            ' This filter must stay identical to the one in the page query below, or totalRecords
            ' will not match the rows being paged. The pattern is used exactly as given, so the
            ' caller supplies any % wildcards. Both sides are lowercased, which makes the match
            ' case-insensitive: "ab%" matches a code "ABC-1".
            objCountCmd.CommandText = "select count(*) from REGLECONSERVATION " & _
                    " where lower(Code) like :Code" & _
                    " AND IDCONVENTION = :IdConvention" & _
                    " AND SPECIFIQUE = '0'"

            OracleCommon.AddParamToCommand(objCountCmd, "IdConvention", OracleDbType.Int64, idConvention)
            ' ToLower runs inside the Try, so a Nothing Code raises an exception that the Catch
            ' logs and rethrows as DALException.
            OracleCommon.AddParamToCommand(objCountCmd, "Code", OracleDbType.Varchar2, Code.ToLower)
            ' totalRecords is the number of matches across all pages, not the size of the returned
            ' page. It is set even when the method later fails while paging.
            totalRecords = CType(objCountCmd.ExecuteScalar(), Integer)
            ' When nothing matches, the page query is never built. An empty list is returned,
            ' objCmd stays Nothing, and Finally disposes only the count command.
            If (totalRecords <= 0) Then
                Return result
            End If

            objCmd = New OracleCommand
            objCmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(objCmd)
            objCmd.CommandType = CommandType.Text
            objCmd.BindByName = True
            ' These columns are what CreateRegleConservationFromDataReader reads from each row.
            ' Ordering by Code keeps a row on the same page from one call to the next, as long as
            ' the data does not change.
            objCmd.CommandText = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, " & _
                    "R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, " & _
                    "R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, " & _
                    "R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, " & _
                    "R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, " & _
                    "R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, " & _
                    "R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, " & _
                    "R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, " & _
                    "R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, " & _
                    "R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, " & _
                    "R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, " & _
                    "R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, " & _
                    "R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, " & _
                    "R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, " & _
                    "R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, " & _
                    "R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, " & _
                    "R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, " & _
                    "R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF," & _
                    " R.NUM_SECONDAIREREMARQUEINACTIF,R.REMARQUEGENERALE, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI, " & _
                    "R.TITRERECUEIL, R.RECUEILMANUEL,R.IDRECUEIL, R.IDREGLERECUEIL from REGLECONSERVATION R " & _
                    " where lower(Code) like :Code" & _
                    " AND IDCONVENTION = :IdConvention" & _
                    " AND SPECIFIQUE = '0'" & _
                    " order by Code asc"

            OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCmd, "Code", OracleDbType.Varchar2, Code.ToLower)

            objReader = objCmd.ExecuteReader()

            ' pageIndex is zero-based. With pageSize 10 and pageIndex 2, lowerBound is 20 and
            ' upperBound is 29, so rows 0 to 19 are read and discarded and rows 20 to 29 are
            ' added.
            Dim index As Integer = 0
            Dim lowerBound As Integer = pageSize * pageIndex
            Dim upperBound As Integer = lowerBound + pageSize - 1

            'process the data reader
            With objReader

                ' Every call reads from the first matching row, so a later page costs reading all
                ' the rows of the earlier pages through the reader. If the query runs out of rows
                ' before upperBound, Read returns False and a short last page is returned.
                Do While .Read

                    'ajout des objets si on est dans la bonne tranche
                    If index >= lowerBound Then
                        result.Add(Me.CreateRegleConservationFromDataReader(objReader))
                    End If

                    index += 1

                    'sortie de boucle si on a dépassé la limite 
                    If index > upperBound Then
                        ' Cancel asks the server to stop producing the rest of the result before
                        ' Finally closes the reader.
                        objCmd.Cancel()
                        Exit Do
                    End If
                Loop
            End With
        Catch ex As Exception
            ' The message is logged and then wrapped, with the original exception kept as the
            ' inner exception. The Return on an empty count does not pass through here.
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally

            ' The reader is Nothing when the count was zero or when the failure happened before
            ' ExecuteReader. It is closed and disposed only if it is still open.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

            If Not objCountCmd Is Nothing Then
                objCountCmd.Dispose()
            End If
        End Try

        ' The result holds only the rows from lowerBound to upperBound, while totalRecords counts
        ' every match.
        Return result
    End Function

    ''' <summary>
    ''' Récupere une liste des règles de conservation
    ''' </summary>
    ''' <param name="Titre">titre de la règle à rechecher</param>
    ''' <param name="pageSize">taille de la page</param>
    ''' <param name="pageIndex">index de la page</param>
    ''' <param name="totalRecords">nombre total d'enregistrements</param>
    ''' <returns>la liste des règles trouvés</returns>
    Public Function FindReglesByTitre(ByVal Titre As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements Ged.DAL.IRegleConservationDAL.FindReglesByTitre

        ' The lifecycle is the same as in FindReglesByCode: all three objects start as Nothing and
        ' are disposed in Finally only if created.
        Dim objCmd As OracleCommand = Nothing
        Dim objCountCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Dim result As New RegleConservationList

        Try
            'Create the Count Command
            objCountCmd = New OracleCommand
            objCountCmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(objCountCmd)
            objCountCmd.CommandType = CommandType.Text
            objCountCmd.BindByName = True
            ' Matching is on Titre instead of Code. The count and page queries share the same
            ' condition so that totalRecords and the paged rows agree.
            objCountCmd.CommandText = "select count(*) from REGLECONSERVATION " & _
                    " where lower(Titre) like :Titre" & _
                    " AND IDCONVENTION = :IdConvention" & _
                    " AND SPECIFIQUE = '0'"

            OracleCommon.AddParamToCommand(objCountCmd, "IdConvention", OracleDbType.Int64, idConvention)
            ' Titre.ToLower is inside the Try, so a Nothing title surfaces as DALException. The
            ' pattern carries whatever wildcards the caller put in it.
            OracleCommon.AddParamToCommand(objCountCmd, "Titre", OracleDbType.Varchar2, Titre.ToLower)
            totalRecords = CType(objCountCmd.ExecuteScalar(), Integer)
            ' A zero count returns the empty list without building objCmd, and Finally disposes
            ' only the count command.
            If (totalRecords <= 0) Then
                Return result
            End If
            ' Create the Command for the table values.
            objCmd = New OracleCommand
            objCmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(objCmd)
            objCmd.CommandType = CommandType.Text
            objCmd.BindByName = True
            ' The selected columns are the ones CreateRegleConservationFromDataReader maps. Rows
            ' are ordered by Titre, which decides which rules land on each page.
            objCmd.CommandText = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, " & _
                    "R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, " & _
                    "R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, " & _
                    "R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, " & _
                    "R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, " & _
                    "R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, " & _
                    "R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, " & _
                    "R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, " & _
                    "R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, " & _
                    "R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, " & _
                    "R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, " & _
                    "R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, " & _
                    "R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, " & _
                    "R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, " & _
                    "R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, " & _
                    "R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, " & _
                    "R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, " & _
                    "R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF," & _
                    " R.NUM_SECONDAIREREMARQUEINACTIF,R.REMARQUEGENERALE, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI, " & _
                    "R.TITRERECUEIL, R.RECUEILMANUEL,R.IDRECUEIL, R.IDREGLERECUEIL from REGLECONSERVATION R " & _
                    " where lower(Titre) like :Titre" & _
                    " AND IDCONVENTION = :IdConvention" & _
                    " AND SPECIFIQUE = '0'" & _
                    " order by Titre asc"

            OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCmd, "Titre", OracleDbType.Varchar2, Titre.ToLower)

            objReader = objCmd.ExecuteReader()

            Dim index As Integer = 0
            ' With pageSize 25 and pageIndex 0, lowerBound is 0 and upperBound is 24, so the first
            ' 25 rows are added and no row is skipped.
            Dim lowerBound As Integer = pageSize * pageIndex
            Dim upperBound As Integer = lowerBound + pageSize - 1

            'process the data reader
            With objReader

                Do While .Read

                    'ajout des objets si on est dans la bonne tranche
                    If index >= lowerBound Then
                        result.Add(Me.CreateRegleConservationFromDataReader(objReader))
                    End If

                    index += 1

                    'sortie de boucle si on a dépassé la limite 
                    If index > upperBound Then
                        ' Reaching index 25 in that example cancels the command, so the remaining
                        ' matches are never transferred.
                        objCmd.Cancel()
                        Exit Do
                    End If
                Loop
            End With
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            ' The caller always receives DALException, whether the failure came from the count,
            ' the page query or the row mapping.
            Throw New DALException(ex.Message, ex)
        Finally

            ' The checks mirror the other finders: the reader is closed only if it was opened, and
            ' each command is disposed only if it was created.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

            If Not objCountCmd Is Nothing Then
                objCountCmd.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Récupere une liste des règles de conservation
    ''' </summary>
    ''' <param name="GrpUniteAdm">groupe_unite administrative</param>
    ''' <param name="pageSize">taille de la page</param>
    ''' <param name="pageIndex">index de la page</param>
    ''' <param name="totalRecords">nombre total d'enregistrements</param>
    ''' <returns>la liste des règles trouvés</returns>
    Public Function FindReglesByGrpUniteAdm(ByVal GrpUniteAdm As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As RegleConservationList Implements Ged.DAL.IRegleConservationDAL.FindReglesByGrpUniteAdm

        Dim objCmd As OracleCommand = Nothing
        Dim objCountCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        Dim result As New RegleConservationList
        ' strRequeteAjout holds the shared joins and filter. The count query and the page query
        ' both append it, so totalRecords and the rows paged come from the same conditions.
        Dim strRequeteAjout As String

        ' The group title is reached through the link table. The WHERE test on U.TITRE fails for
        ' rules with no linked group, so only linked rules remain. A rule linked to two matching
        ' groups yields two rows, and it is counted twice in totalRecords as well.
        strRequeteAjout = " LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE GR" & _
                            " ON GR.IDREGLE = R.ID" & _
                            " LEFT OUTER JOIN SYGID_UNITEADMGROUPE U" & _
                            " ON GR.IDGROUPEUNITEADM = U.IDGROUPEUNITEADM" & _
                            " where lower(U.TITRE) like :grpUniteAdm" & _
                            " AND R.IDCONVENTION = :IDConvention" & _
                            " AND R.SPECIFIQUE = '0'"

        Try
            'Create the Count Command
            objCountCmd = New OracleCommand
            objCountCmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(objCountCmd)
            objCountCmd.CommandType = CommandType.Text
            objCountCmd.BindByName = True
            ' The alias R is required here because strRequeteAjout refers to R.ID, R.IDCONVENTION
            ' and R.SPECIFIQUE.
            objCountCmd.CommandText = "select count(*) from REGLECONSERVATION " & _
                                       " R " & _
                                       strRequeteAjout
            OracleCommon.AddParamToCommand(objCountCmd, "IdConvention", OracleDbType.Int64, idConvention)
            ' The group title pattern is lowercased to match lower(U.TITRE). Wildcards are
            ' whatever the caller passes.
            OracleCommon.AddParamToCommand(objCountCmd, "grpUniteAdm", OracleDbType.Varchar2, GrpUniteAdm.ToLower)
            totalRecords = CType(objCountCmd.ExecuteScalar(), Integer)
            If (totalRecords <= 0) Then
                Return result
            End If
            ' Create the Command for the table values.
            objCmd = New OracleCommand
            objCmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(objCmd)
            objCmd.CommandType = CommandType.Text
            objCmd.BindByName = True
            ' SQLFETCHREGLE must leave REGLECONSERVATION available as R, because the appended
            ' joins refer to it. Ordering by R.ID after R.CODE gives rules that share a code a
            ' fixed order across pages.
            objCmd.CommandText = SQLFETCHREGLE & strRequeteAjout & " ORDER BY R.CODE asc, R.ID asc"
            OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(objCmd, "grpUniteAdm", OracleDbType.Varchar2, GrpUniteAdm.ToLower)

            objReader = objCmd.ExecuteReader()

            Dim index As Integer = 0
            Dim lowerBound As Integer = pageSize * pageIndex
            ' The bounds are computed as in the other finders: for example, pageSize 5 and
            ' pageIndex 1 keep rows 5 to 9 of the ordered result.
            Dim upperBound As Integer = lowerBound + pageSize - 1

            'process the data reader
            With objReader

                Do While .Read

                    'ajout des objets si on est dans la bonne tranche
                    If index >= lowerBound Then
                        result.Add(Me.CreateRegleConservationFromDataReader(objReader))
                    End If

                    index += 1

                    'sortie de boucle si on a dépassé la limite 
                    If index > upperBound Then
                        ' The command is cancelled once the page is full, so the server stops
                        ' producing the remaining joined rows.
                        objCmd.Cancel()
                        Exit Do
                    End If
                Loop
            End With
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            ' The exception is logged and rethrown as DALException with the original as its inner
            ' exception, as in the other two finders.
            Throw New DALException(ex.Message, ex)
        Finally

            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If

            If Not objCountCmd Is Nothing Then
                objCountCmd.Dispose()
            End If
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Récupere une liste de Codes et classification
    ''' </summary>
    ''' <param name="typeSearch">type de recherche souhaitée</param>
    ''' <param name="textSearch">texte recherche</param>
    ''' <param name="idConvention">l'id de la convention</param>
    Public Function GetCodeClassListByRegle(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As CodeClassificationList Implements Ged.DAL.IRegleConservationDAL.GetCodeClassListByRegle
        ' This query has no count and no paging: every matching row becomes a CodeClassification
        ' in the returned list.
        Dim all As New CodeClassificationList
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim where As String = String.Empty
        Dim orderBy As String = String.Empty

        ' The command is built before the Try, so a failure while preparing it is not logged and
        ' not wrapped as DALException.
        objCmd = New OracleCommand
        objCmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(objCmd)
        objCmd.CommandType = CommandType.Text
        objCmd.BindByName = True

        orderBy = " ORDER BY CODECLASSIFICATION.CODE "

        ' typeSearch picks which columns textSearch is matched against. Any other value leaves
        ' where empty, so only SQLFETCHCODESCLASS and the ORDER BY form the query.
        Select Case typeSearch
            Case "ByRegle"
                ' Each fragment starts with AND, so SQLFETCHCODESCLASS must already end in a WHERE
                ' clause that an added condition can follow.
                where = " AND LOWER(REGLECONSERVATION.Code) like :textSearch AND " & _
                        "    REGLECONSERVATION.IDCONVENTION = :IdConvention AND " & _
                        "    REGLECONSERVATION.SPECIFIQUE = '0' "

            Case "ByRegleRemarque"
                ' The parentheses group the OR alternatives so that the convention and SPECIFIQUE
                ' conditions apply to every alternative, not only the last one.
                where = " AND (LOWER(REGLECONSERVATION.Code) like :textSearch OR " & _
                            "LOWER(CODECLASSIFICATION.Remarque) like :textSearch OR " & _
                            "LOWER(REGLECONSERVATION.Remarque) like :textSearch) AND " & _
                        "    REGLECONSERVATION.IDCONVENTION = :IdConvention AND " & _
                        "    REGLECONSERVATION.SPECIFIQUE = '0' "

            Case "ByRegleDescripteur"
                where = " AND (LOWER(REGLECONSERVATION.Code) like :textSearch OR " & _
                            "LOWER(CODECLASSIFICATION.DESCRIPTEUR) like :textSearch OR " & _
                            "LOWER(REGLECONSERVATION.DESCRIPTEUR) like :textSearch) AND " & _
                        "    REGLECONSERVATION.IDCONVENTION = :IdConvention AND " & _
                        "    REGLECONSERVATION.SPECIFIQUE = '0' "

            Case "ByRegleRemarqueDescripteur"
                ' This is the widest search: the code, or either table's Remarque or DESCRIPTEUR,
                ' can match the same pattern.
                where = " AND (LOWER(REGLECONSERVATION.Code) like :textSearch OR " & _
                            "LOWER(CODECLASSIFICATION.Remarque) like :textSearch OR " & _
                            "LOWER(REGLECONSERVATION.Remarque) like :textSearch OR " & _
                            "                                                        LOWER(CODECLASSIFICATION.DESCRIPTEUR) like :textSearch OR " & _
                            "LOWER(REGLECONSERVATION.DESCRIPTEUR) like :textSearch) AND " & _
                        "    REGLECONSERVATION.IDCONVENTION = :IdConvention AND " & _
                        "    REGLECONSERVATION.SPECIFIQUE = '0' "
        End Select

        objCmd.CommandText = SQLFETCHCODESCLASS & where & orderBy

        ' Binding by name lets the single textSearch parameter fill every :textSearch placeholder.
        ' ToLower runs outside the Try, so a Nothing textSearch raises its exception directly
        ' rather than as DALException.
        OracleCommon.AddParamToCommand(objCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
        OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            objReader = objCmd.ExecuteReader()

            While objReader.Read()
                ' Rows are mapped by CreateCodeClassificationFromDataReader, which reads by column
                ' position.
                all.Add(Me.CreateCodeClassificationFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur GetCodeClassListByRegle", ex)

            ' The message combines ERRORMESSAGE, formatted with the method name, and the original
            ' exception message. The original is also kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCodeClassListByRegle") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return all
    End Function

    ''' <summary>
    ''' crée un code classification à partie d'un dataReader 
    ''' </summary>
    ''' <param name="objReader">dataReader source</param>
    ''' <returns>un code classification</returns>
    Private Function CreateCodeClassificationFromDataReader(ByRef objReader As OracleDataReader) As CodeClassification
        ' The reader's current row must hold the ID in column 0 and Code, Titre and Remarque in
        ' columns 1 to 3, in the order SQLFETCHCODESCLASS selects them. A NULL in columns 1 to 3
        ' leaves that property at its default.
        Dim objTmp As New CodeClassification

        With objReader
            ' GetInt64 is called without an IsDBNull test, so column 0 must not be NULL.
            objTmp.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then objTmp.Code = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objTmp.Titre = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objTmp.Remarque = EncodeString(.GetString(3))

        End With
        Return objTmp
    End Function

    ''' <summary>
    ''' Récupére une liste de règles de conservation avec délais en lui passant un code de règle
    ''' </summary>
    ''' <param name="Code">code de règle </param>
    ''' <returns>liste de règles avec délais</returns>
    Public Function FindReglesDelaisByCode(ByVal idconvention As Long, ByVal Code As String) As RegleConservationDelaisList Implements Ged.DAL.IRegleConservationDAL.FindReglesDelaisByCode
        ' The command is created at its declaration, so the Nothing check in Finally always finds
        ' it set.
        Dim all As New RegleConservationDelaisList
        Dim objCmd As New OracleCommand
        Dim objReader As OracleDataReader = Nothing
        Dim sqlQuery As String

        ' DELAISCONSERVATION is joined once for each of the twelve delay columns of the rule, each
        ' under its own alias, and every alias supplies a code and description pair. The NOT(...
        ' IS NULL ...) test keeps only rules where at least one delay resolves to a row.
        ' CONVENTION is joined to add the convention code. The column aliases are the names
        ' CreateRegleDelaisFromDataReader receives for each row.
        sqlQuery = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, RegleConservation.Titre, RegleConservation.Descripteur, " & _
                   "       DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION, " & _
                   "       DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION, " & _
                   "       DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION, " & _
                   "       DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION, " & _
                   "       CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION " & _
                   " FROM  REGLECONSERVATION LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN " & _
                   "       DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN " & _
                   "       CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID " & _
                   " WHERE REGLECONSERVATION.IDCONVENTION = :idconvention AND " & _
                   "NOT(DELAISCONSERVATION_1.ID IS NULL AND DELAISCONSERVATION.ID IS NULL AND DELAISCONSERVATION_2.ID IS NULL AND DELAISCONSERVATION_3.ID IS NULL AND DELAISCONSERVATION_4.ID IS NULL AND DELAISCONSERVATION_5.ID IS NULL AND DELAISCONSERVATION_6.ID IS NULL AND DELAISCONSERVATION_7.ID IS NULL AND DELAISCONSERVATION_8.ID IS NULL AND DELAISCONSERVATION_9.ID IS NULL AND DELAISCONSERVATION_10.ID IS NULL AND DELAISCONSERVATION_11.ID IS NULL) AND " & _
                   "lower(REGLECONSERVATION.CODE) like :code AND " & _
                   "REGLECONSERVATION.IDCONVENTION = :IdConvention AND " & _
                   "REGLECONSERVATION.SPECIFIQUE = '0' " & _
                   " ORDER BY REGLECONSERVATION.CODE "

        ' Setup runs before the Try, so a Nothing Code makes ToLower throw outside the logging and
        ' DALException handling.
        objCmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(objCmd)
        objCmd.CommandType = CommandType.Text
        objCmd.BindByName = True
        objCmd.CommandText = sqlQuery

        ' Parameters are bound by name, so one IdConvention value and one Code value are added for
        ' the named placeholders. Code is lowercased to match lower(REGLECONSERVATION.CODE).
        OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, idconvention)
        OracleCommon.AddParamToCommand(objCmd, "Code", OracleDbType.Varchar2, Code.ToLower)


        Try
            ' The whole result is read without paging, in REGLECONSERVATION.CODE order.
            objReader = objCmd.ExecuteReader()

            While objReader.Read()
                all.Add(Me.CreateRegleDelaisFromDataReader(objReader))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur FindReglesDelaisByCode", ex)

            ' Failures inside the Try are logged under the method name and rethrown as
            ' DALException, with the original exception kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByCode") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If Not objCmd Is Nothing Then
                objCmd.Dispose()
            End If
        End Try

        Return all
    End Function

#End Region

End Class
