' Builds report and statistics data about file objects for one convention by running SQL against
' Oracle through the session's shared connection and transaction. GetFichierListeRapport assembles
' a filtered, ordered SELECT from the report parameters, and CreateFichierFromDataReader turns
' each row into a FichierReportEntity. GetStatsSpaceUnits runs aggregate queries per
' administrative unit (and, if asked, for files without a unit) to total files, versions and
' bytes. GetDoublonFichier keeps only rows for each file's current version and then returns those
' whose checksum appears more than once. Every public method logs a failure and rethrows it as a
' DALException built from ERRORMESSAGE.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Data access class for file reports. All SQL runs on the inherited Session's connection, and each
''' command is bound to that session's transaction before it executes.
''' </summary>
Public Class OracleFichierReportEntityDAL

    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IFichierReportEntityDAL

#Region "Private members"

    Private m_nbreEtiquette As Integer

    ''' <summary>
    ''' One logger shared by all instances. Each public method writes its caught exception here
    ''' before wrapping it in a DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region 'Private members

#Region "Constants "

    ''' <summary>
    ''' {0} receives the method name, and the caught exception's message is appended after the
    ''' colon. Example: "GetDoublonFichier" gives "...execute the 'GetDoublonFichier' command on the
    ''' Oracle data source: " followed by the message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' CreateFichierFromDataReader reads this result by column position (0 to 16), so columns must
    ''' only be appended at the end, never reordered. The text ends inside the WHERE clause so that
    ''' GetFichierListeRapport can append " and ..." filters and then an ORDER BY.
    ''' </summary>
    Private Const SQLFETCHFICHIER As String = " SELECT	CONVENTION.CODE, OBJET.TITRE, OBJET.CREELE, OBJET.MODIFIELE, VERSIONFICHIER.NOMFICHIER,        SYGID_UNITEADMINISTRATIVE.CODE,        CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.DATETRANSFERT, REGLECONSERVATION.CODE,        CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE,        CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION, OBJET.ID , VERSIONFICHIER.CHECKSUM" & _
        " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID        INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID        INNER JOIN VERSIONFICHIER ON OBJET.ID = VERSIONFICHIER.FICHIERID        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE        INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID        LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID WHERE	OBJET.IDCONVENTION = :IdConvention AND OBJET.TYPE = 2 AND OBJET.SUPPRIME <> 'O' "

    ''' <summary>
    ''' Same text as SQLFETCHFICHIER with VERSIONFICHIER.OBJETID appended as column 18. That is the
    ''' column layout CreateFichierDoublonFromDataReader reads by position, including the checksum
    ''' at 17 and the version id at 18.
    ''' </summary>
    Private Const SQLFETCHFICHIERDOUBLON As String = " SELECT	CONVENTION.CODE, OBJET.TITRE, OBJET.CREELE, OBJET.MODIFIELE, VERSIONFICHIER.NOMFICHIER,        SYGID_UNITEADMINISTRATIVE.CODE,        CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.DATETRANSFERT, REGLECONSERVATION.CODE,        CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE,        CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION, OBJET.ID , VERSIONFICHIER.CHECKSUM, VERSIONFICHIER.OBJETID" & _
        " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID        INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID        INNER JOIN VERSIONFICHIER ON OBJET.ID = VERSIONFICHIER.FICHIERID        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE        INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID        LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID WHERE	OBJET.IDCONVENTION = :IdConvention AND OBJET.TYPE = 2 AND OBJET.SUPPRIME <> 'O' "

#End Region 'Constants

#Region "Methods"

    ''' <summary>
    ''' Returns the report rows for a convention. It starts from SQLFETCHFICHIER and appends, in
    ''' this order, a range filter, a state group, a copy-type filter, the unit security clause and
    ''' an ORDER BY. The sentinels are compared case-sensitively: "TOUS" for de, a and exemplaire,
    ''' and "Tous" for state entries. An empty list is returned when nothing matches.
    ''' </summary>
    Public Function GetFichierListeRapport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String, _
                                          ByVal de As String, ByVal a As String, ByVal seqDe As String, ByVal seqA As String, ByVal etat As String(), _
                                          ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long)) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetFichierListeRapport

        Dim objFichierListeReportCollection As List(Of FichierReportEntity) = New List(Of FichierReportEntity)


        'Initialisation des objets OracleCommand et OracleDataReader
        Dim objCommand As New OracleCommand
        ' Starts as Nothing so the Finally block can tell whether ExecuteReader ever ran.
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        ' The command uses the inherited Session, while oSession is only handed to the created
        ' entities.
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = SQLFETCHFICHIER
        ' The parameter name must match the :IdConvention placeholder in SQLFETCHFICHIER. The
        ' filters below add their parameters under their own placeholder names.
        Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "IdConvention", OracleDbType.Int64, idConvention)

        ' Counts the accepted state entries, starting at 0. Its value also numbers the
        ' placeholders :etat1, :etat2 and so on, so each bound parameter has a distinct name.
        Dim cpt2 As Integer

        'sql pour les dates
        If (de <> "TOUS") And (a <> "TOUS") And (typeRapport = "Alpha") Then
            ' The range applies only when both bounds differ from "TOUS". If either is "TOUS", no
            ' range filter is added at all. BETWEEN is inclusive and both sides are upper-cased,
            ' so de="a", a="c" keeps titles from "A" through "C" in any case.
            objCommand.CommandText += " and UPPER(objet.titre) between UPPER(:de) and UPPER(:a) "
            Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "de", OracleDbType.Varchar2, de)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "a", OracleDbType.Varchar2, a)
        ElseIf (de <> "TOUS") And (a <> "TOUS") And (typeRapport = "Num") Then
            ' In "Num" mode the same inclusive, case-insensitive range applies to the
            ' classification code instead of the title. Any typeRapport other than "Alpha" or
            ' "Num" adds no range filter.
            objCommand.CommandText += " and UPPER(CODECLASSIFICATION.CODE) between UPPER(:de) and UPPER(:a) "
            Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "de", OracleDbType.Varchar2, de)
            Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "a", OracleDbType.Varchar2, a)

            ' The sequence range is used only in "Num" mode. Each bound is added only when it
            ' is non-empty.
            If (seqDe <> "") Then
                ' Lower sequence bound, inclusive. It can be given without an upper bound, and the
                ' reverse is also allowed.
                objCommand.CommandText += " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde) "
                Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "seqde", OracleDbType.Varchar2, seqDe)
            End If
            If (seqA <> "") Then
                objCommand.CommandText += " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa) "
                Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "seqa", OracleDbType.Varchar2, seqA)
            End If
        End If

        ' Each entry of etat may add one OR term, so a caller can ask for several states at once.
        For Each etatF As String In etat
            ' Empty entries and the "Tous" entry are skipped. With {"Tous","Actif","Inactif"} the
            ' loop yields " AND (CALENDRIER.ETAT = :etat1 OR CALENDRIER.ETAT = :etat2)", bound to
            ' 0 and 2.
            If (etatF <> "") And (etatF <> Nothing) And (etatF <> "Tous") Then
                cpt2 += 1
                If cpt2 > 1 Then
                    ' The first accepted state opens a parenthesised group. Each later state
                    ' appends an OR term, and the group is closed after the loop.
                    objCommand.CommandText += " OR CALENDRIER.ETAT = :etat" & cpt2

                Else
                    objCommand.CommandText += " AND (CALENDRIER.ETAT = :etat" & cpt2
                End If
                ' Maps the state label to its stored code: "Actif" to 0, "Semi-Actif" to 1 and
                ' "Inactif" to 2.
                If etatF = "Actif" Then
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "etat" & cpt2, OracleDbType.Int16, 0)
                ElseIf etatF = "Semi-Actif" Then
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "etat" & cpt2, OracleDbType.Int16, 1)
                ElseIf etatF = "Inactif" Then
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "etat" & cpt2, OracleDbType.Int16, 2)
                Else
                    ' Any other label binds NULL. An SQL equality with NULL is never true, so that
                    ' OR term matches no row.
                    Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "etat" & cpt2, OracleDbType.Int16, DBNull.Value)
                End If
            End If
        Next
        ' The parenthesis opened by the first accepted state is closed only if a group was opened.
        ' With no accepted state, no state filter is added.
        If cpt2 > 0 Then
            objCommand.CommandText += ")"
        End If


        ' Only a value other than "TOUS" filters by copy type.
        If exemplaire <> "TOUS" Then
            objCommand.CommandText += " and Calendrier.Exemplaire = :exemplaire"
            ' "P" selects stored value 2, and every other value selects 1.
            If (exemplaire = "P") Then
                Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "exemplaire", OracleDbType.Int16, 2)
            Else
                Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "exemplaire", OracleDbType.Int16, 1)
            End If
        End If

        'Ajout Sécurité
        If UnitAdmList.Count > 0 Then
            ' The clause embeds the unit ids as literals rather than parameters. It is appended
            ' only when the list is non-empty, matching the same check inside
            ' GetStringUnitAdmGrantRead.
            objCommand.CommandText += GetStringUnitAdmGrantRead(UnitAdmList)
        End If

        ' ORDER BY has to be the last text appended, after every filter. "Alpha" sorts by title,
        ' and any other type sorts by classification code and then sequence number.
        If typeRapport = "Alpha" Then
            objCommand.CommandText += " ORDER BY OBJET.TITRE "
        Else
            objCommand.CommandText += " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
        End If

        ' Only execution and reading are wrapped. A failure while building the command above is
        ' not logged or converted to a DALException.
        Try
            'Récupérer les curseurs suivant en exécutant un select sous forme de OracleDataReader
            objReader = objCommand.ExecuteReader()
            'Tant qu'on arrive pas à la fin des données
            While objReader.Read()
                ' Rows arrive in the ORDER BY order, and that order is kept in the returned list.
                objFichierListeReportCollection.Add(CreateFichierFromDataReader(oSession, objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFichierListeRapport'", ex)
            ' The original exception is kept as the inner exception, and its message is also
            ' appended to the text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierListeRapport") + ex.Message, ex)
        Finally
            ' The reader is closed only if it was opened and is still open. The command is
            ' disposed in every case.
            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return objFichierListeReportCollection
    End Function

    ''' <summary>
    ''' Returns one statistics entry per unit in lstAdminUnits, in list order. When loadNoUnitAdm is
    ''' set, it may add one more entry for files with no administrative unit. Each entry carries
    ''' counts of files and versions and a byte total, plus a thumbnail allowance when
    ''' params.AffichageMiniatures is on.
    ''' </summary>
    Public Function GetStatsSpaceUnits(ByVal oSession As Commun.DAL.DALSession, ByVal idConvention As Long, ByVal params As GED.DAL.Parametres, _
        ByVal lstAdminUnits As Commun.SortableBindingList(Of UniteAdministrative), ByVal loadNoUnitAdm As Boolean) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetStatsSpaceUnits

        Dim lstStatsUnitAdm As New List(Of FichierReportEntity)

        ' Declared outside the Try so the Finally block can dispose whichever commands exist and
        ' close the reader if a query fails partway.
        Dim commandReader As OracleDataReader = Nothing
        Dim commandCount As OracleCommand = Nothing
        Dim commandCountImages As OracleCommand = Nothing
        Dim commandNoUnitAdm As OracleCommand = Nothing
        Dim commandNoUnitAdmCountImages As OracleCommand = Nothing

        Try
            For Each unitAdm As UniteAdministrative In lstAdminUnits
                Dim fichierUnitAdm As New FichierReportEntity
                ' A new command is built for each unit. The one from the previous iteration is
                ' disposed first, and the last one is disposed in Finally.
                If commandCount IsNot Nothing Then commandCount.Dispose()
                commandCount = New OracleCommand()
                commandCount.CommandType = CommandType.Text
                commandCount.Connection = Me.Session.Connection
                Me.Session.BindToTransaction(commandCount)
                ' Counts distinct file objects and their versions, and sums version sizes, for one
                ' unit. Versions whose own OBJET row is marked deleted are excluded by the join
                ' condition, and deleted file objects by the WHERE clause.
                commandCount.CommandText = "select count(DISTINCT objF.id), count(v.objetid), sum(v.taillefichier) from OBJET objF" & _
                                            " inner join FICHIER f on objF.id = f.objetid inner join VERSIONFICHIER v ON f.objetid = v.fichierid" & _
                                            " inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O'" & _
                                            " where objF.idconvention = :idConvention and objF.type = 2 and objF.supprime <> 'O' and objF.iduniteadministrative = :idUniteAdm "

                Commun.Oracle.OracleCommon.AddParamToCommand(commandCount, "idConvention", OracleDbType.Int64, idConvention)
                Commun.Oracle.OracleCommon.AddParamToCommand(commandCount, "idUniteAdm", OracleDbType.Int64, unitAdm.Id)

                ' The reader variable is reused by every query in this method, so it must be
                ' closed before the next ExecuteReader assigns it.
                commandReader = commandCount.ExecuteReader()

                ' An aggregate without GROUP BY always returns one row, so Read succeeds even for
                ' a unit with no files. COUNT then gives 0 and SUM gives NULL, which is why the
                ' NULL branch sets TotalTaille to 0.
                If commandReader.Read Then
                    If Not commandReader.IsDBNull(0) Then
                        fichierUnitAdm.NbreFichiers = Long.Parse(commandReader.GetValue(0).ToString())
                    End If
                    If Not commandReader.IsDBNull(1) Then
                        fichierUnitAdm.NbreVersionsFichiers = Long.Parse(commandReader.GetValue(1).ToString())
                    End If
                    If Not commandReader.IsDBNull(2) Then
                        fichierUnitAdm.TotalTaille = Long.Parse(commandReader.GetValue(2).ToString())
                    Else
                        fichierUnitAdm.TotalTaille = 0
                    End If
                    ' The unit's code and description are copied only here, after a row was read.
                    fichierUnitAdm.UACode = unitAdm.Code
                    fichierUnitAdm.UADescription = unitAdm.Description
                End If

                ' Closes the reader before the thumbnail query or the next unit's query runs on
                ' the same connection.
                If commandReader IsNot Nothing AndAlso commandReader.IsClosed = False Then
                    commandReader.Close()
                End If

                ' Thumbnails are counted only when the display parameter enables them.
                If params.AffichageMiniatures Then
                    ' ajout de la taille des miniatures
                    If commandCountImages IsNot Nothing Then commandCountImages.Dispose()
                    commandCountImages = New OracleCommand()
                    commandCountImages.CommandType = CommandType.Text
                    commandCountImages.Connection = Me.Session.Connection
                    Me.Session.BindToTransaction(commandCountImages)
                    ' Counts non-deleted versions whose file name ends in one of the listed image
                    ' extensions. LIKE compares as written, so it matches only these lower-case
                    ' spellings unless the database compares strings case-insensitively.
                    commandCountImages.CommandText = "select count(v.objetid) from OBJET objF" & _
                                    " inner join FICHIER f on objF.id = f.objetid inner join VERSIONFICHIER v ON f.objetid = v.fichierid" & _
                                    " inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O'" & _
                                    " where objF.idconvention = :idConvention and objF.type = 2 and objF.supprime <> 'O' and objF.iduniteadministrative = :idUniteAdm " & _
                                    "and (v.nomfichier like '%.jpg' or v.nomfichier like '%.gif' or v.nomfichier like '%.tif' or v.nomfichier " & _
                                    "like '%.tiff' or v.nomfichier like '%.png' or v.nomfichier like '%.bmp' or v.nomfichier like '%.pcx' or v.nomfichier like " & _
                                    "'%.dib' or v.nomfichier like '%.jpeg')"

                    Commun.Oracle.OracleCommon.AddParamToCommand(commandCountImages, "idConvention", OracleDbType.Int64, idConvention)
                    Commun.Oracle.OracleCommon.AddParamToCommand(commandCountImages, "idUniteAdm", OracleDbType.Int64, unitAdm.Id)

                    ' A COUNT always yields a number, so the CLng conversion gets a value even
                    ' when no image matches.
                    Dim nbMiniatures As Long = CLng(commandCountImages.ExecuteScalar)
                    If nbMiniatures > 0 Then
                        ' calculer le nb "équivalent" de ko
                        ' prendre le nb moyen de ko
                        Dim nbMiniatKB As Long = nbMiniatures * 7168
                        ' Adds a fixed 7168 per image to the byte total. For example, 3 images add
                        ' 21504, so a unit with 100000 bytes reports 121504.
                        fichierUnitAdm.TotalTaille += nbMiniatKB
                    End If
                End If

                ' Each unit is added even when all its counts are zero.
                lstStatsUnitAdm.Add(fichierUnitAdm)
            Next

            ' Same aggregate as above, but for files whose administrative unit is NULL. It uses
            ' only the convention parameter.
            If loadNoUnitAdm Then
                Dim fichierNoUnitAdm As FichierReportEntity = Nothing
                commandNoUnitAdm = New OracleCommand()
                commandNoUnitAdm.CommandType = CommandType.Text
                commandNoUnitAdm.Connection = Me.Session.Connection
                Me.Session.BindToTransaction(commandNoUnitAdm)
                commandNoUnitAdm.CommandText = "select count(DISTINCT objF.id), count(v.objetid), sum(v.taillefichier) from OBJET objF" & _
                                " inner join FICHIER f on objF.id = f.objetid inner join VERSIONFICHIER v ON f.objetid = v.fichierid" & _
                                " inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O'" & _
                                " where objF.idconvention = :idConvention and objF.type = 2 and objF.supprime <> 'O' and objF.iduniteadministrative is null"
                Commun.Oracle.OracleCommon.AddParamToCommand(commandNoUnitAdm, "idConvention", OracleDbType.Int64, idConvention)

                ' Reuses commandReader, which was closed after the last unit's query.
                commandReader = commandNoUnitAdm.ExecuteReader()

                If commandReader.Read Then
                    fichierNoUnitAdm = New FichierReportEntity
                    If Not commandReader.IsDBNull(0) Then
                        fichierNoUnitAdm.NbreFichiers = Long.Parse(commandReader.GetValue(0).ToString())
                    End If
                    If Not commandReader.IsDBNull(1) Then
                        fichierNoUnitAdm.NbreVersionsFichiers = Long.Parse(commandReader.GetValue(1).ToString())
                    End If
                    If Not commandReader.IsDBNull(2) Then
                        fichierNoUnitAdm.TotalTaille = Long.Parse(commandReader.GetValue(2).ToString())
                    Else
                        fichierNoUnitAdm.TotalTaille = 0
                    End If
                End If

                If commandReader IsNot Nothing AndAlso commandReader.IsClosed = False Then
                    commandReader.Close()
                End If

                ' The thumbnail allowance is added only when the aggregate row was read into a new
                ' entity.
                If fichierNoUnitAdm IsNot Nothing AndAlso params.AffichageMiniatures Then
                    ' ajout de la taille des miniatures
                    commandNoUnitAdmCountImages = New OracleCommand()
                    commandNoUnitAdmCountImages.CommandType = CommandType.Text
                    commandNoUnitAdmCountImages.Connection = Me.Session.Connection
                    Me.Session.BindToTransaction(commandNoUnitAdmCountImages)
                    commandNoUnitAdmCountImages.CommandText = "select count(v.objetid) from OBJET objF" & _
                                                " inner join FICHIER f on objF.id = f.objetid inner join VERSIONFICHIER v ON f.objetid = v.fichierid" & _
                                                " inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O'" & _
                                                " where objF.idconvention = :idConvention and objF.type = 2 and objF.supprime <> 'O' and objF.iduniteadministrative is null " & _
                                                "and (v.nomfichier like '%.jpg' or v.nomfichier like '%.gif' or v.nomfichier like '%.tif' or v.nomfichier " & _
                                                "like '%.tiff' or v.nomfichier like '%.png' or v.nomfichier like '%.bmp' or v.nomfichier like '%.pcx' or v.nomfichier like " & _
                                                "'%.dib' or v.nomfichier like '%.jpeg')"
                    Commun.Oracle.OracleCommon.AddParamToCommand(commandNoUnitAdmCountImages, "idConvention", OracleDbType.Int64, idConvention)

                    Dim nbMiniatures As Long = CLng(commandNoUnitAdmCountImages.ExecuteScalar)
                    If nbMiniatures > 0 Then
                        ' calculer le nb "équivalent" de ko
                        ' prendre le nb moyen de ko
                        Dim nbMiniatKB As Long = nbMiniatures * 7168
                        fichierNoUnitAdm.TotalTaille += nbMiniatKB
                    End If
                End If

                ' The no-unit entry is added only if it holds at least one file, unlike the
                ' per-unit entries.
                If fichierNoUnitAdm.NbreFichiers > 0 Then
                    lstStatsUnitAdm.Add(fichierNoUnitAdm)
                End If
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsSpaceUnits'", ex)
            ' Any failure in any of the queries aborts the whole method. Entries built so far are
            ' discarded.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsSpaceUnits") + ex.Message, ex)
        Finally
            ' Disposes each command that was created and closes the shared reader if it was left
            ' open.
            If commandCount IsNot Nothing Then
                commandCount.Dispose()
            End If
            If commandCountImages IsNot Nothing Then
                commandCountImages.Dispose()
            End If
            If commandNoUnitAdm IsNot Nothing Then
                commandNoUnitAdm.Dispose()
            End If
            If commandNoUnitAdmCountImages IsNot Nothing Then
                commandNoUnitAdmCountImages.Dispose()
            End If
            If commandReader IsNot Nothing AndAlso commandReader.IsClosed = False Then
                commandReader.Close()
            End If
        End Try

        ' The list may be empty when lstAdminUnits is empty and no unit-less files exist.
        Return lstStatsUnitAdm
    End Function

#Region "Private methods"

    ''' <summary>
    ''' Builds one report entity from the current row of a reader over SQLFETCHFICHIER, reading
    ''' columns by position. NULL columns leave the matching properties at their defaults. State and
    ''' copy-type labels depend on the current UI culture.
    ''' </summary>
    Private Function CreateFichierFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As FichierReportEntity

        'Adaptation pour Reporting
        'Création d'un nouvel Objet et assignation des valeurs provenant de la base de données
        Dim objFichier As New FichierReportEntity()

        ' The culture name is compared exactly with "fr-CA". Any other culture, including other
        ' French cultures, takes the English branch.
        Dim langue As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name

        With objReader
            objFichier.OSession = oSession

            ' String columns pass through BaseDAL.EncodeString before being stored.
            If Not .IsDBNull(0) Then
                objFichier.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objFichier.TitreFichier = BaseDAL.EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objFichier.DateCreation = .GetDateTime(2)
            End If
            If Not .IsDBNull(3) Then
                objFichier.DateModification = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                objFichier.NomFichier = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                objFichier.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(5))
            End If

            ' Both branches map the same stored state and copy-type codes. Only the labels differ,
            ' and a code matching none of the constants leaves Etat or TypeExemplaire unset.
            If langue = "fr-CA" Then
                ' Column 6 is read without a NULL check, unlike the columns around it.
                Dim etatCalendrier As Decimal = .GetDecimal(6)
                If etatCalendrier = EtatsCalendrier.ACTIF Then
                    objFichier.Etat = "Actif"
                ElseIf etatCalendrier = EtatsCalendrier.SEMI_ACTIF Then
                    objFichier.Etat = "Semi-Actif"
                ElseIf etatCalendrier = EtatsCalendrier.INACTIF Then
                    objFichier.Etat = "Inactif"
                ElseIf etatCalendrier = EtatsCalendrier.DETRUIT Then
                    objFichier.Etat = "Détruit"
                ElseIf etatCalendrier = EtatsCalendrier.VERSE Then
                    objFichier.Etat = "Versé"
                End If

                Dim exempl As Decimal = .GetDecimal(7)
                If exempl = ExemplaireTypes.SECONDAIRE Then
                    objFichier.TypeExemplaire = "S"
                ElseIf exempl = ExemplaireTypes.PRIMAIRE Then
                    objFichier.TypeExemplaire = "P"
                End If
            Else
                Dim etatCalendrier As Decimal = .GetDecimal(6)
                If etatCalendrier = EtatsCalendrier.ACTIF Then
                    objFichier.Etat = "Active"
                ElseIf etatCalendrier = EtatsCalendrier.SEMI_ACTIF Then
                    objFichier.Etat = "S-Active"
                ElseIf etatCalendrier = EtatsCalendrier.INACTIF Then
                    objFichier.Etat = "Inactive"
                ElseIf etatCalendrier = EtatsCalendrier.DETRUIT Then
                    objFichier.Etat = "Destroyed"
                ElseIf etatCalendrier = EtatsCalendrier.VERSE Then
                    objFichier.Etat = "Transferred"
                End If

                Dim exempl As Decimal = .GetDecimal(7)
                If exempl = ExemplaireTypes.SECONDAIRE Then
                    objFichier.TypeExemplaire = "S"
                ElseIf exempl = ExemplaireTypes.PRIMAIRE Then
                    ' In the English branch the primary copy is labelled "M" instead of "P". The
                    ' secondary copy is "S" in both branches.
                    objFichier.TypeExemplaire = "M"
                End If
            End If
            If Not .IsDBNull(8) Then
                objFichier.DateTransfert = .GetDateTime(8)
            End If
            If Not .IsDBNull(9) Then
                objFichier.CodeRegle = BaseDAL.EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                objFichier.CodeClass = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                ' The sequence number is stored with a leading space. That spaced value is what
                ' FormaterCodeClassComplet receives below.
                objFichier.NumeroSequence = " " + BaseDAL.EncodeString(.GetString(11))
            End If


            ' Columns 12 to 15 are read into these four locals by position. A NULL column leaves
            ' its local at 0.
            Dim idUniteAdm As Long
            If Not .IsDBNull(12) Then
                idUniteAdm = .GetInt64(12)
            End If

            Dim idSubdUniforme As Long
            If Not .IsDBNull(13) Then
                idSubdUniforme = .GetInt64(13)
            End If

            Dim idSubdNominatif As Long
            If Not .IsDBNull(14) Then
                idSubdNominatif = .GetInt64(14)
            End If

            Dim IdSubdSpecifique As Long = 0
            If Not .IsDBNull(15) Then
                IdSubdSpecifique = .GetInt64(15)
            End If

            ' Must run after CodeClass and NumeroSequence are set, since it receives their stored
            ' values. It also receives the inherited Session.
            objFichier.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(objFichier.CodeClass, idUniteAdm, idSubdUniforme, idSubdNominatif, IdSubdSpecifique, objFichier.NumeroSequence, Me.Session)
            ' Column 16 is the file object's id.
            If Not .IsDBNull(16) Then
                objFichier.ID = .GetInt64(16)
            End If

        End With


        Return objFichier

    End Function

    ''' <summary>
    ''' Same row mapping as CreateFichierFromDataReader, extended with the checksum (column 17) and
    ''' version id (column 18). It returns Nothing unless the row describes the file's current
    ''' version with a non-empty checksum. GetDoublonFichier relies on this to drop older versions
    ''' before comparing checksums.
    ''' </summary>
    Private Function CreateFichierDoublonFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader) As FichierReportEntity

        'Adaptation pour Reporting
        'Création d'un nouvel Objet et assignation des valeurs provenant de la base de données
        Dim objFichier As New FichierReportEntity()

        Dim langue As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name

        With objReader
            objFichier.OSession = oSession

            If Not .IsDBNull(0) Then
                objFichier.Convention = BaseDAL.EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objFichier.TitreFichier = BaseDAL.EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                objFichier.DateCreation = .GetDateTime(2)
            End If
            If Not .IsDBNull(3) Then
                objFichier.DateModification = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                objFichier.NomFichier = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                objFichier.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(5))
            End If

            If langue = "fr-CA" Then
                Dim etatCalendrier As Decimal = .GetDecimal(6)
                If etatCalendrier = EtatsCalendrier.ACTIF Then
                    objFichier.Etat = "Actif"
                ElseIf etatCalendrier = EtatsCalendrier.SEMI_ACTIF Then
                    objFichier.Etat = "Semi-Actif"
                ElseIf etatCalendrier = EtatsCalendrier.INACTIF Then
                    objFichier.Etat = "Inactif"
                ElseIf etatCalendrier = EtatsCalendrier.DETRUIT Then
                    objFichier.Etat = "Détruit"
                ElseIf etatCalendrier = EtatsCalendrier.VERSE Then
                    objFichier.Etat = "Versé"
                End If

                Dim exempl As Decimal = .GetDecimal(7)
                If exempl = ExemplaireTypes.SECONDAIRE Then
                    objFichier.TypeExemplaire = "S"
                ElseIf exempl = ExemplaireTypes.PRIMAIRE Then
                    objFichier.TypeExemplaire = "P"
                End If
            Else
                Dim etatCalendrier As Decimal = .GetDecimal(6)
                If etatCalendrier = EtatsCalendrier.ACTIF Then
                    objFichier.Etat = "Active"
                ElseIf etatCalendrier = EtatsCalendrier.SEMI_ACTIF Then
                    objFichier.Etat = "S-Active"
                ElseIf etatCalendrier = EtatsCalendrier.INACTIF Then
                    objFichier.Etat = "Inactive"
                ElseIf etatCalendrier = EtatsCalendrier.DETRUIT Then
                    objFichier.Etat = "Destroyed"
                ElseIf etatCalendrier = EtatsCalendrier.VERSE Then
                    objFichier.Etat = "Transferred"
                End If

                Dim exempl As Decimal = .GetDecimal(7)
                If exempl = ExemplaireTypes.SECONDAIRE Then
                    objFichier.TypeExemplaire = "S"
                ElseIf exempl = ExemplaireTypes.PRIMAIRE Then
                    objFichier.TypeExemplaire = "M"
                End If
            End If
            If Not .IsDBNull(8) Then
                objFichier.DateTransfert = .GetDateTime(8)
            End If
            If Not .IsDBNull(9) Then
                objFichier.CodeRegle = BaseDAL.EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                objFichier.CodeClass = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                objFichier.NumeroSequence = " " + BaseDAL.EncodeString(.GetString(11))
            End If


            Dim idUniteAdm As Long
            If Not .IsDBNull(12) Then
                idUniteAdm = .GetInt64(12)
            End If

            Dim idSubdUniforme As Long
            If Not .IsDBNull(13) Then
                idSubdUniforme = .GetInt64(13)
            End If

            Dim idSubdNominatif As Long
            If Not .IsDBNull(14) Then
                idSubdNominatif = .GetInt64(14)
            End If

            Dim IdSubdSpecifique As Long = 0
            If Not .IsDBNull(15) Then
                IdSubdSpecifique = .GetInt64(15)
            End If

            objFichier.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(objFichier.CodeClass, idUniteAdm, idSubdUniforme, idSubdNominatif, IdSubdSpecifique, objFichier.NumeroSequence, Me.Session)
            If Not .IsDBNull(16) Then
                objFichier.ID = .GetInt64(16)
            End If
            If Not .IsDBNull(17) Then
                objFichier.Checksum = BaseDAL.EncodeString(.GetString(17))
            End If
            If Not .IsDBNull(18) Then
                objFichier.IdVersion = .GetInt64(18)
            End If

            ' Loads the file once per row through oSession to get its current version. This is an
            ' extra lookup per returned row.
            Dim objectVersion As VersionFichier = Fichier.GetFichier(objFichier.ID, oSession).VersionCourrante

            Dim isFichierDoublon As Boolean = False
            ' The row is kept only if the current version has a checksum and both the checksum and
            ' the version id equal this row's. Example: a file with versions 10 and 11, where 11
            ' is current, keeps only the row with IdVersion 11.
            If String.IsNullOrEmpty(objectVersion.CheckSum) = False Then
                If objFichier.Checksum = objectVersion.CheckSum AndAlso objFichier.IdVersion = objectVersion.ID Then
                    ' fichier pas doublon
                    isFichierDoublon = False
                Else
                    ' fichier doublon
                    isFichierDoublon = True
                End If
            Else
                isFichierDoublon = True
            End If

            ' Rows rejected above are returned as Nothing, and the caller skips them.
            If isFichierDoublon Then
                objFichier = Nothing
            End If

        End With

        Return objFichier

    End Function

    ''' <summary>
    ''' Builds the security clause: rows with no unit, or with one of the listed units. For {4, 9}
    ''' it returns " AND (OBJET.IDUNITEADMINISTRATIVE IS NULL OR OBJET.IDUNITEADMINISTRATIVE=4 OR
    ''' OBJET.IDUNITEADMINISTRATIVE=9)".
    ''' </summary>
    Private Function GetStringUnitAdmGrantRead(ByVal securUnitAdmGrantReadList As List(Of Long)) As String
        Dim strConditionUnitAdm As String = String.Empty

        ' An empty list returns String.Empty, so the query is left unchanged.
        If securUnitAdmGrantReadList.Count > 0 Then
            Dim sql As New StringBuilder
            sql.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IS NULL")
            For Each uaID As Long In securUnitAdmGrantReadList
                ' The ids are Long values written as decimal text straight into the SQL.
                sql.Append(" OR OBJET.IDUNITEADMINISTRATIVE=" + uaID.ToString)
            Next
            sql.Append(")")

            strConditionUnitAdm = sql.ToString
        End If

        Return strConditionUnitAdm
    End Function

    ''' <summary>
    ''' Returns current-version file rows of the convention that share their checksum with at least
    ''' one other such row. Rows come from an inline query ordered by file id, descending, and the
    ''' filtering happens in memory after all rows are read.
    ''' </summary>
    Public Function GetDoublonFichier(ByVal oSession As DALSession, ByVal idConvention As Long) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetDoublonFichier
        Dim objFichierListeReportCollection As List(Of FichierReportEntity) = New List(Of FichierReportEntity)

        Dim objFichierDoublonListeReportCollection As List(Of FichierReportEntity) = New List(Of FichierReportEntity)

        'Initialisation des objets OracleCommand et OracleDataReader
        Dim objCommand As New OracleCommand
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Session.Connection
        Session.BindToTransaction(objCommand)
        ' Same columns as SQLFETCHFICHIERDOUBLON, with an ORDER BY on file id, descending. That
        ' order carries through to the returned list.
        objCommand.CommandText = " SELECT	CONVENTION.CODE, OBJET.TITRE, OBJET.CREELE, OBJET.MODIFIELE, VERSIONFICHIER.NOMFICHIER,        SYGID_UNITEADMINISTRATIVE.CODE,        CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.DATETRANSFERT, REGLECONSERVATION.CODE,        CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE,        CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION, OBJET.ID , VERSIONFICHIER.CHECKSUM, VERSIONFICHIER.OBJETID" & _
                        " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID        INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID        INNER JOIN VERSIONFICHIER ON OBJET.ID = VERSIONFICHIER.FICHIERID        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE        INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID        LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID" & _
                        " WHERE	OBJET.IDCONVENTION = :IdConvention AND OBJET.TYPE = 2 AND OBJET.SUPPRIME <> 'O' " & _
                        " ORDER BY FICHIER.OBJETID DESC"
        Commun.Oracle.OracleCommon.AddParamToCommand(objCommand, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            'Récupérer les curseurs suivant en exécutant un select sous forme de OracleDataReader
            objReader = objCommand.ExecuteReader()
            'Tant qu'on arrive pas à la fin des données
            While objReader.Read()
                ' Returns Nothing for rows that are not the file's current version, and those rows
                ' are not collected.
                Dim objFichier As FichierReportEntity = Me.CreateFichierDoublonFromDataReader(oSession, objReader)
                If objFichier IsNot Nothing Then
                    objFichierListeReportCollection.Add(objFichier)
                End If
            End While

            ' Verification que c'est un fichier doublon (présence plusieurs fois ou présence avec fichier supprimé)
            For Each objFichier As FichierReportEntity In objFichierListeReportCollection
                ' Each entry is checked against the whole collected list, itself included. With
                ' checksums A, B, A the first and third entries are kept.
                If CheckIsDuplicate(objFichier.Checksum, objFichierListeReportCollection) Then
                    objFichierDoublonListeReportCollection.Add(objFichier)
                End If
            Next

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDoublonFichier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDoublonFichier") + ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If
        End Try

        ' The result list replaces the collected list. Rows with a unique checksum are dropped
        ' here.
        objFichierListeReportCollection = objFichierDoublonListeReportCollection

        ' Only a list with more than one entry is returned, and any other result becomes a new
        ' empty list.
        If objFichierListeReportCollection.Count > 1 Then
            Return objFichierListeReportCollection
        Else
            Return New List(Of FichierReportEntity)
        End If
    End Function

    ''' <summary>
    ''' Counts how many entries of lst carry the given checksum, with the entry being checked
    ''' counted too. A count above 1 means another entry shares it. Each call scans the full list,
    ''' so checking n entries costs n×n comparisons.
    ''' </summary>
    Private Function CheckIsDuplicate(ByVal checksum As String, ByVal lst As List(Of FichierReportEntity)) As Boolean
        Dim isDuplicate As Boolean = False

        Dim nbFichier As Integer = 0
        For Each fichier As FichierReportEntity In lst
            If fichier.Checksum = checksum Then
                nbFichier += 1
            End If
        Next

        If nbFichier > 1 Then
            isDuplicate = True
        End If

        Return isDuplicate
    End Function

#End Region 'Private methods

#End Region 'Methods

End Class
