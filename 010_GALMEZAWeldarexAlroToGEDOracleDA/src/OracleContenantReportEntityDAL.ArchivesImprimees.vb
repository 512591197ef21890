' Builds and runs a report query over the printed-archive subjects of one agreement, and offers
' two helpers that count or date the physical documents of a container. GetArchivesImprimees picks
' a base SELECT by report type, then appends status, range, administrative-unit and ORDER BY
' clauses to the same command text, binding a parameter for each placeholder as it goes. Each row
' read is turned into a ContenantReportEntity by CreateArchivesImprimeesFromDataReader and added
' to a sortable list. Every query runs on the Session connection bound through
' Session.BindToTransaction; errors are logged and rethrown as DALException, and commands are
' disposed in Finally blocks.
Imports OracleClient = Oracle.DataAccess.Client

Partial Public Class OracleContenantReportEntityDAL
  Inherits OracleObjetDAL
  Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL


  ''' <returns>contenants dont dateexpedition est non vide</returns>
  ''' <remarks>Archives imprimées</remarks>
  Public Function GetArchivesImprimees(ByVal osession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idconvention As Long, ByVal typeRapport As String, ByVal typeTri As Long,
                                       ByVal deNoContenant As String, ByVal aNoContenant As String, ByVal deCote As String, ByVal aCote As String,
                                       ByVal deCoteMicrofilm As String, ByVal aCoteMicrofilm As String, ByVal deAuteur As String, ByVal aAuteur As String,
                                       ByVal deTitre As String, ByVal aTitre As String, ByVal deCodeSupport As String, ByVal aCodeSupport As String,
                                       ByVal deSigleCours As String, ByVal aSigleCours As String, ByVal deOrganisme As String, ByVal aOrganisme As String,
                                       ByVal deAnneePublication As String, ByVal aAnneePublication As String, ByVal deDimension As String, ByVal aDimension As String,
                                       ByVal UnitAdmList As List(Of Long),
                                       statut() As String) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of ContenantReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL.GetArchivesImprimees

    ' Result list; it is returned empty when the query matches no row.
    Dim _resultats As New GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of ContenantReportEntity)
    Dim oCommand As New OracleClient.OracleCommand
    Dim oReader As OracleClient.OracleDataReader = Nothing

    ' Set once any status other than empty, Nothing or "Tous" has been appended, so the IN clause
    ' is added only when it holds at least one value.
    Dim isStatutPresent As Boolean = False
    Dim sbStatus As New Text.StringBuilder()

    oCommand.CommandType = CommandType.Text
    ' The command runs on the class's Session, not on osession; osession is only passed on to the
    ' row mapper.
    oCommand.Connection = CType(Session.Connection, OracleClient.OracleConnection)
    Session.BindToTransaction(oCommand)
    oCommand.CommandTimeout = GALMEZA.Weldarex.AlroTo.GED.DAL.Parametres.CommandTimeOutSelect

    ' Both report types share the same joins and filters; "Sujet" adds five more metadata columns
    ' (microfilm cote, support type, course sigle, organism, dimension) and their joins, while
    ' "UA" and "Cote" select only cote, publication year and author.
    Select Case typeRapport
      Case "Sujet"
        ' The comma-listed tables act as inner joins: a subject appears only if its SUPPRIME is
        ' not 'O', its container belongs to the agreement with SUPPRIME not 'O', it has a metadata
        ' row titled 'T' valued 'IMP', and it has a row for each of the eight titles compared
        ' case-insensitively; a title with two rows repeats the output row. The location join is
        ' outer, so containers without a location still appear with a null location code.
        oCommand.CommandText = "SELECT	CONVENTION.CODE, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, OBJET1.TITRE, " &
        "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE, " &
       "       GED_INSTANCEMETADONNEE1.VALEURE as Cote, " &
       "       GED_INSTANCEMETADONNEE2.VALEURE as AnneePublication, " &
       "       GED_INSTANCEMETADONNEE3.VALEURE as Auteur , " &
       "       GED_INSTANCEMETADONNEE4.VALEURE as CoteMicrofilm, " &
       "       GED_INSTANCEMETADONNEE5.VALEURE as TypeSupport, " &
       "       GED_INSTANCEMETADONNEE6.VALEURE as SigleCours, " &
       "       GED_INSTANCEMETADONNEE7.VALEURE as Organisme, " &
       "       GED_INSTANCEMETADONNEE8.VALEURE as Dimension" &
       " FROM	CONVENTION, OBJET, " &
       "       SYGID_CONTENANT " &
       "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE " &
       "ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE, " &
       "       OBJET OBJET1 " &
       "       INNER JOIN SYGID_UNITEADMINISTRATIVE " &
       "ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " &
       "       SYGID_CONTENUSOMMAIRE, " &
       "       GED_INSTANCEMETADONNEE, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE3 , " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE4, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE5, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE6, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE7, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE8 " &
       "WHERE	OBJET.IDCONVENTION = :IdConvention AND " &
       "       CONVENTION.OBJETID = OBJET.IDCONVENTION AND OBJET.SUPPRIME <> 'O' AND " &
       "       OBJET.ID = SYGID_CONTENANT.IDCONTENANT AND SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT AND " &
       "       OBJET1.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND OBJET1.SUPPRIME <> 'O' AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'IMP' AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Cote') AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('AnnéePublication') AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE3.TITRE) = UPPER('Auteur')   AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE4.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE4.TITRE) = UPPER('CoteMicrofilm') AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE5.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE5.TITRE) = UPPER('Type_Support')  AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE6.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE6.TITRE) = UPPER('SigleCours') AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE7.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE7.TITRE) = UPPER('Organisme') AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE8.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE8.TITRE) = UPPER('Dimension') "

      ' Same 'T' = 'IMP' requirement, but only Cote, AnnéePublication and Auteur rows must exist,
      ' so subjects lacking the other five metadata still qualify in these report types.
      Case "UA", "Cote"
        oCommand.CommandText = "SELECT	CONVENTION.CODE, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE, OBJET1.TITRE, " &
       "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, SYGID_LOCALISATIONETENDUE.CODE, " &
       "       GED_INSTANCEMETADONNEE1.VALEURE as Cote, " &
       "       GED_INSTANCEMETADONNEE2.VALEURE as AnneePublication, " &
       "       GED_INSTANCEMETADONNEE3.VALEURE as Auteur" &
       " FROM	CONVENTION, OBJET, " &
       "       SYGID_CONTENANT " &
       "       LEFT OUTER JOIN SYGID_LOCALISATIONETENDUE " &
       "ON SYGID_CONTENANT.IDLOCALISATIONETENDUE = SYGID_LOCALISATIONETENDUE.IDLOCALISATIONETENDUE, " &
       "       OBJET OBJET1 " &
       "       INNER JOIN SYGID_UNITEADMINISTRATIVE " &
       "ON OBJET1.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE, " &
       "       SYGID_CONTENUSOMMAIRE, " &
       "       GED_INSTANCEMETADONNEE, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE1, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE2, " &
       "       GED_INSTANCEMETADONNEE GED_INSTANCEMETADONNEE3 " &
       "WHERE	OBJET.IDCONVENTION = :IdConvention AND " &
       "       CONVENTION.OBJETID = OBJET.IDCONVENTION AND OBJET.SUPPRIME <> 'O' AND " &
       "       OBJET.ID = SYGID_CONTENANT.IDCONTENANT AND SYGID_CONTENANT.IDCONTENANT = SYGID_CONTENUSOMMAIRE.IDCONTENANT AND " &
       "       OBJET1.ID = SYGID_CONTENUSOMMAIRE.IDCONTENUSOMMAIRE AND OBJET1.SUPPRIME <> 'O' AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND GED_INSTANCEMETADONNEE.TITRE = 'T' AND GED_INSTANCEMETADONNEE.VALEURE = 'IMP' AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE1.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE1.TITRE) = UPPER('Cote') AND " &
       "       OBJET1.ID = GED_INSTANCEMETADONNEE2.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE2.TITRE) = UPPER('AnnéePublication') AND " &
       "		OBJET1.ID = GED_INSTANCEMETADONNEE3.IDOBJETPROPRIETAIRE AND UPPER(GED_INSTANCEMETADONNEE3.TITRE) = UPPER('Auteur')  "

    End Select

    ' Each placeholder is added in the order it appears in the text (IdConvention first, then each
    ' range pair), so the parameters line up whether they are bound by name or by position.
    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "IdConvention", OracleClient.OracleDbType.Int64, idconvention)

    'Critéres statuts
    sbStatus.Append(" AND SYGID_CONTENANT.STATUT in (")
    ' Maps display labels to stored status codes. Example: {"En entrepôt", "En transit"} gives "
    ' AND SYGID_CONTENANT.STATUT in (0,2) ". An array holding only "Tous" or blank entries adds no
    ' status filter.
    For Each statutElement As String In statut
      ' Comparing a String with Nothing in VB treats Nothing as an empty string, so this test and
      ' the first one both reject blank entries.
      If statutElement <> "" And statutElement <> Nothing And statutElement <> "Tous" Then
        Select Case statutElement
          Case "En entrepôt"
            sbStatus.Append("0")
          Case "En transit"
            sbStatus.Append("2")
          Case "En entrepôt externe"
            sbStatus.Append("1")
        End Select
        ' A comma follows every accepted entry; the trailing one is removed below before the list
        ' is closed.
        sbStatus.Append(",")
        isStatutPresent = True
      End If
    Next
    If isStatutPresent Then
      ' The last character is always the comma added in the loop, since isStatutPresent is only
      ' set right after appending it.
      sbStatus.Remove(sbStatus.Length - 1, 1) 'Pour enlever la "," de la fin
      sbStatus.Append(") ")
      oCommand.CommandText += sbStatus.ToString()
    End If

    'Critéres numéro de contenant
    If deNoContenant <> "TOUS" And aNoContenant <> "TOUS" Then
      ' Each range filter applies only when neither bound is the exact, case-sensitive string
      ' "TOUS"; if either bound is "TOUS" the criterion is dropped. Both sides are upper-cased so
      ' case is ignored, but the comparison stays textual: from "a10" to "B20" includes "B100"
      ' because "B1" sorts before "B2".
      oCommand.CommandText += " AND UPPER(SYGID_CONTENANT.NOCONTENANT) BETWEEN UPPER(:deNoContenant) AND UPPER(:aNoContenant) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deNoContenant", OracleClient.OracleDbType.Varchar2, deNoContenant)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aNoContenant", OracleClient.OracleDbType.Varchar2, aNoContenant)
    End If

    'Critéres cote
    If deCote <> "TOUS" And aCote <> "TOUS" Then
      ' Alias 1 carries the Cote metadata value in both queries.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE1.VALEURE) BETWEEN UPPER(:deCote) AND UPPER(:aCote) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deCote", OracleClient.OracleDbType.Varchar2, deCote)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aCote", OracleClient.OracleDbType.Varchar2, aCote)
    End If

    'Critéres côte microfilm
    If deCoteMicrofilm <> "TOUS" And aCoteMicrofilm <> "TOUS" Then
      ' Alias 4 carries the CoteMicrofilm metadata value.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE4.VALEURE) BETWEEN UPPER(:deCoteMicrofilm) AND UPPER(:aCoteMicrofilm) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deCoteMicrofilm", OracleClient.OracleDbType.Varchar2, deCoteMicrofilm)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aCoteMicrofilm", OracleClient.OracleDbType.Varchar2, aCoteMicrofilm)
    End If

    'Critéres auteur
    If deAuteur <> "TOUS" And aAuteur <> "TOUS" Then
      ' Alias 3 carries the Auteur metadata value.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE3.VALEURE) BETWEEN UPPER(:deAuteur) AND UPPER(:aAuteur) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deAuteur", OracleClient.OracleDbType.Varchar2, deAuteur)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aAuteur", OracleClient.OracleDbType.Varchar2, aAuteur)
    End If

    'Critéres titre
    If deTitre <> "TOUS" And aTitre <> "TOUS" Then
      ' The title comes from the subject object itself, not from a metadata row.
      oCommand.CommandText += " AND UPPER(OBJET1.TITRE) BETWEEN UPPER(:deTitre) AND UPPER(:aTitre) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deTitre", OracleClient.OracleDbType.Varchar2, deTitre)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aTitre", OracleClient.OracleDbType.Varchar2, aTitre)
    End If

    'Critéres code support
    If deCodeSupport <> "TOUS" And aCodeSupport <> "TOUS" Then
      ' Alias 5 carries the Type_Support metadata value.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE5.VALEURE) BETWEEN UPPER(:deCodeSupport) AND UPPER(:aCodeSupport) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deCodeSupport", OracleClient.OracleDbType.Varchar2, deCodeSupport)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aCodeSupport", OracleClient.OracleDbType.Varchar2, aCodeSupport)
    End If

    'Critéres sigle cours
    If deSigleCours <> "TOUS" And aSigleCours <> "TOUS" Then
      ' Alias 6 carries the SigleCours metadata value.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE6.VALEURE) BETWEEN UPPER(:deSigleCours) AND UPPER(:aSigleCours) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deSigleCours", OracleClient.OracleDbType.Varchar2, deSigleCours)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aSigleCours", OracleClient.OracleDbType.Varchar2, aSigleCours)
    End If

    'Critéres organisme
    If deOrganisme <> "TOUS" And aOrganisme <> "TOUS" Then
      ' Alias 7 carries the Organisme metadata value.
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE7.VALEURE) BETWEEN UPPER(:deOrganisme) AND UPPER(:aOrganisme) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deOrganisme", OracleClient.OracleDbType.Varchar2, deOrganisme)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aOrganisme", OracleClient.OracleDbType.Varchar2, aOrganisme)
    End If

    'Critéres année de publication
    If deAnneePublication <> "TOUS" And aAnneePublication <> "TOUS" Then
      ' Unlike the other ranges, publication year is compared without UPPER, as plain text: with
      ' bounds "1990" and "2000", "1995" matches but "995" does not, since "9" sorts after "2".
      oCommand.CommandText += " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN :deAnneePublication AND :aAnneePublication "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deAnneePublication", OracleClient.OracleDbType.Varchar2, deAnneePublication)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aAnneePublication", OracleClient.OracleDbType.Varchar2, aAnneePublication)
    End If

    'Critéres dimension
    If deDimension <> "TOUS" And aDimension <> "TOUS" Then
      oCommand.CommandText += " AND UPPER(GED_INSTANCEMETADONNEE8.VALEURE) BETWEEN UPPER(:deDimension) AND UPPER(:aDimension) "
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "deDimension", OracleClient.OracleDbType.Varchar2, deDimension)
      GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "aDimension", OracleClient.OracleDbType.Varchar2, aDimension)
    End If

    'Filtre unité admin
    If UnitAdmList.Count > 0 Then
      ' An empty list adds no administrative-unit restriction; otherwise the SQL fragment returned
      ' by GetStringUnitAdmGrantRead for OBJET1.IDUNITEADMINISTRATIVE is appended directly after
      ' the other conditions.
      oCommand.CommandText += GetStringUnitAdmGrantRead(UnitAdmList, "OBJET1.IDUNITEADMINISTRATIVE")
    End If


    ' ORDER BY is appended last, after every WHERE condition. Only "Sujet" gets a sort: typeTri 1
    ' to 5 each sort by unit code, then a chosen column, then cote; other typeTri values and the
    ' "UA" and "Cote" types add no ORDER BY, leaving row order to the database.
    Select Case typeRapport
      Case "Sujet"
        Select Case typeTri
          Case 1 ' Unité administrative, Cote
            oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE1.VALEURE "

          Case 2 ' Unité administrative, Auteur, Cote
            oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE3.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "

          Case 3 ' Unité administrative, Titre, Cote
            oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, OBJET1.TITRE, GED_INSTANCEMETADONNEE1.VALEURE "

          Case 4 ' Unité administrative, Année de publication, Cote
            oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE2.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "

          Case 5 ' Unité administrative, Organisme, Cote
            oCommand.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, GED_INSTANCEMETADONNEE7.VALEURE, GED_INSTANCEMETADONNEE1.VALEURE "
        End Select
      Case "UA", "Cote"
    End Select


    ' Execution and reading sit inside Try, so any error, including one raised by the row mapper,
    ' is logged and wrapped.
    Try
      oReader = oCommand.ExecuteReader
      While oReader.Read
        ' Rows map one-to-one to entities; the mapper receives typeRapport alongside the reader,
        ' whose column set depends on it.
        _resultats.Add(CreateArchivesImprimeesFromDataReader(osession, oReader, typeRapport))
      End While
    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetArchivesImprimees'", ex)
      ' The wrapped message is ERRORMESSAGE formatted with the function name, followed by the
      ' original message; the original exception is kept as the inner exception.
      Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetArchivesImprimees") + ex.Message, ex)
    Finally
      ' The reader is closed and disposed only if still open; the command is disposed on every
      ' path, including after an exception.
      If Not oReader Is Nothing Then
        If Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
      End If
      If Not oCommand Is Nothing Then
        oCommand.Dispose()
      End If
    End Try

    Return _resultats

  End Function

  ''' <returns>Nombre de document physique d'un contenant</returns>
  ''' <remarks>Archives imprimées</remarks>
  Private Function GetNbrDocumentsPhysiques(ByVal id As Long) As Long
    Dim oCommand As New OracleClient.OracleCommand
    Dim iNbrDocPhys As Long = 0

    oCommand.CommandType = CommandType.Text
    oCommand.Connection = CType(Session.Connection, OracleClient.OracleConnection)
    ' The statement receives the container id through the IdParent parameter bound below.
    oCommand.CommandText = SQLFETCHNBRDOCPHYS
    Session.BindToTransaction(oCommand)

    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "IdParent", OracleClient.OracleDbType.Int64, id)

    Try
      ' The scalar goes through ToString then Long.TryParse: a database NULL comes back as DBNull,
      ' whose text is empty, so the count falls back to 0; a numeric 12 becomes "12" and parses to
      ' 12. If no row comes back, ExecuteScalar gives Nothing and the ToString call throws, which
      ' the Catch turns into a DALException.
      If Not Long.TryParse(oCommand.ExecuteScalar().ToString(), iNbrDocPhys) Then
        iNbrDocPhys = 0
      End If
    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetNbrDocumentsPhysiques'", ex)
      ' This DALException carries a fixed message and does not wrap ex; the details are only in
      ' the log.
      Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException("An exception occured while trying to get Number of Documents physiques into table SYGID_DOCUMENTPHYSIQUE in the MSSQL data source.")
    Finally
      If Not oCommand Is Nothing Then
        oCommand.Dispose()
      End If
    End Try

    Return iNbrDocPhys
  End Function

  ''' <returns>Date minimale ou maximale des documents physiques d'un contenant</returns>
  ''' <remarks>Archives imprimées</remarks>
  Private Function GetDateDocumentsPhysiques(ByVal id As Long, ByVal dateType As String) As DateTime
    ' mindate holds the result for both "min" and "max"; it starts at DateTime.MinValue, which is
    ' also what callers get when no date can be parsed.
    Dim oCommand As New OracleClient.OracleCommand
    Dim mindate As DateTime = DateTime.MinValue

    oCommand.CommandType = CommandType.Text
    oCommand.Connection = CType(Session.Connection, OracleClient.OracleConnection)
    Session.BindToTransaction(oCommand)

    ' dateType must be exactly "min" or "max" in lower case; each selects its own statement, and
    ' both take the container id through IdParent.
    Select Case dateType
      Case "min"
        oCommand.CommandText = SQLFETCHDATEMINDOCPHYS
      Case "max"
        oCommand.CommandText = SQLFETCHDATEMAXDOCPHYS
    End Select

    GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon.AddParamToCommand(oCommand, "IdParent", OracleClient.OracleDbType.Int64, id)

    Try
      ' The scalar is round-tripped through text: DateTime.ToString and DateTime.TryParse both use
      ' the current culture, so a value read as DateTime parses back; DBNull yields empty text and
      ' leaves DateTime.MinValue.
      If Not DateTime.TryParse(oCommand.ExecuteScalar().ToString(), mindate) Then
        mindate = DateTime.MinValue
      End If
    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'GetDateDocumentsPhysiques'", ex)
      Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException("An exception occured while trying to get dateMin or dateMax into table SYGID_DOCUMENTPHYSIQUE in the MSSQL data source.")
    Finally
      If Not oCommand Is Nothing Then
        oCommand.Dispose()
      End If
    End Try

    ' DateTime.MinValue here means the query gave no parsable date for the container.
    Return mindate
  End Function


End Class
