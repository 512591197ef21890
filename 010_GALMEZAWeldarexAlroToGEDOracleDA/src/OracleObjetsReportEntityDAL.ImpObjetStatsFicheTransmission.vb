' Reads report data for one convention from Oracle and turns each result row into an
' ObjetsReportEntity: an object listing, respondent statistics, elimination statistics and
' transmission sheets. Each public method follows the same path. It creates a text OracleCommand
' on the Session connection and binds it to the session transaction. It then takes a base SELECT,
' either inline or from a named constant, appends optional filters with their bind parameters,
' adds an ORDER BY last, and reads rows through a matching From-DataReader helper. Failures during
' execution or reading are logged and rethrown as DALException, and an opened reader and its
' command are closed in a Finally block.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.Model
Imports GALMEZA.Weldarex.AlroTo.GED.Model
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Collections.Generic
Imports System.Text
Imports System.Data
Imports System.Linq
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements IObjetsReportEntityDAL

    ''' <summary>
    ''' Lists the non-deleted objects of one convention whose OBJET.TYPE equals objectType,
    ''' optionally limited to the ids in selectionNoSeq, with their parent, classification codes,
    ''' administrative unit and metadata instances. Metadata, calendars and codes are left-joined,
    ''' so one object can yield several rows. An object with three GED_INSTANCEMETADONNEE rows gives
    ''' three entries in the returned list, and one with none gives a single entry with null
    ''' metadata columns.
    ''' </summary>
    Public Function GetImpObjet(ByVal oSession As DALSession,
                                ByVal idConvention As Long,
                                ByVal selectionNoSeq As List(Of String),
                                ByVal objectType As String) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetImpObjet

        Dim liste As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand, nOrd As OracleDataReader = Nothing
        cmd.CommandType = CommandType.Text
        ' The query runs on the connection and transaction of the Session member; the oSession
        ' argument plays no part in the query and only reaches CreateObjetFromDataReader.
        cmd.Connection = DirectCast(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)

        ' objectType both picks the SELECT shape and is bound as :ObjetType; a value matching no
        ' case falls to Case Else and still filters OBJET.TYPE by that text. Every branch starts
        ' with the same eighteen columns in the same order and differs only in the columns after
        ' them and their joins. The mapper receives the same objectType, so a column change here
        ' has to be matched there.
        Select Case objectType
            ' Files add the calendar state and the document date from FICHIER. The predicate
            ' SUPPRIME <> 'O' also drops rows whose SUPPRIME is null, since a comparison with null
            ' is not true in SQL.
            Case GEDObjetTypes.Fichier
                cmd.CommandText &=
                    " SELECT	" &
                    "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                    "       OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE, " &
                    "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                    "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                    "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                    "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE " &
                    " , CALENDRIER.ETAT, FICHIER.DATEDUDOCUMENT " &
                    " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                    "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                    "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                    "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " &
                    "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " &
                    "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " &
                    "       LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID " &
                    "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE)  " &
                    "LEFT OUTER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID " &
                    " WHERE " &
                    " OBJET.IDCONVENTION = :IdConvention AND " &
                    "       OBJET.TYPE = :ObjetType  AND " &
                    "       OBJET.SUPPRIME <> 'O' "
            ' Physical folders add calendar state and copy, opening and closing dates, the base
            ' location fields, the depot code and the container number and description. The
            ' container path goes through SYGID_CONTENUDETAILLE, so a folder with several detail
            ' rows is returned once per row, multiplied again by its metadata rows.
            Case GEDObjetTypes.DossierPhysique
                cmd.CommandText &=
                    " SELECT	" &
                    "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                    "       OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE, " &
                    "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                    "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                    "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                    "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE " &
                    " , CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE, SYGID_DOSSIERPHYSIQUE.DATEFERMETURE, " &
                    " SYGID_LOCALISATIONDEBASE.DESCRIPTION, SYGID_LOCALISATIONDEBASE.LOCAL, SYGID_LOCALISATIONDEBASE.RANGEE, " &
                    " SYGID_LOCALISATIONDEBASE.ETAGERE, SYGID_LOCALISATIONDEBASE.TABLETTE, SYGID_LOCALISATIONDEBASE.CLASSEUR, " &
                    " SYGID_LOCALISATIONDEBASE.TIROIR, SYGID_LOCALISATIONDEBASE.BOITE, SYGID_LOCALISATIONDEBASE.MICROFILM, " &
                    " SYGID_LOCALISATIONDEBASE.DISPOSITION, SYGID_LOCALISATIONDEBASE.REFERENCE, " &
                    " SYGID_DEPOT.CODE, SYGID_CONTENANT.NOCONTENANT, OBJETCONTENANT.DESCRIPTION " &
                    " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                    "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                    "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                    "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " &
                    "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " &
                    "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " &
                    "       LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID " &
                    "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) " &
                    " LEFT OUTER JOIN SYGID_DOSSIERPHYSIQUE ON OBJET.ID = SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE " &
                    " LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.ID = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " &
                    " LEFT OUTER JOIN SYGID_DEPOT ON SYGID_LOCALISATIONDEBASE.IDDEPOT = SYGID_DEPOT.IDDEPOT " &
                    " LEFT OUTER JOIN SYGID_CONTENUDETAILLE ON SYGID_DOSSIERPHYSIQUE.IDDOSSIERPHYSIQUE = SYGID_CONTENUDETAILLE.IDDOSSIERPHYSIQUE " &
                    " LEFT OUTER JOIN SYGID_CONTENANT ON SYGID_CONTENUDETAILLE.IDCONTENANT = SYGID_CONTENANT.IDCONTENANT " &
                    " LEFT OUTER JOIN OBJET OBJETCONTENANT ON SYGID_CONTENANT.IDCONTENANT = OBJETCONTENANT.ID " &
                    " WHERE " &
                    " OBJET.IDCONVENTION = :IdConvention AND " &
                    "       OBJET.TYPE = :ObjetType  AND " &
                    "       OBJET.SUPPRIME <> 'O' "
            ' Emails add sender, message and the delivered and posted dates, left-joined on the
            ' object id so an object without an EMAIL row still appears with nulls there.
            Case GEDObjetTypes.Email
                cmd.CommandText &=
                    " SELECT	" &
                    "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                    "       OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE, " &
                    "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                    "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                    "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                    "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE " &
                    " , EMAIL.FROM_, EMAIL.MESSAGE, EMAIL.DELIVEREDDATE, EMAIL.POSTEDDATE " &
                    " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                    "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                    "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                    "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " &
                    "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " &
                    "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " &
                    "       LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID " &
                    "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) " &
                    " LEFT OUTER JOIN EMAIL ON (OBJET.ID = EMAIL.OBJETID) " &
                    " WHERE " &
                    " OBJET.IDCONVENTION = :IdConvention AND " &
                    "       OBJET.TYPE = :ObjetType  AND " &
                    "       OBJET.SUPPRIME <> 'O' "
            ' Folders add the code and description of the parent object's administrative unit,
            ' through a second alias of SYGID_UNITEADMINISTRATIVE joined on OBJETPARENT rather
            ' than on OBJET.
            Case GEDObjetTypes.Dossier
                cmd.CommandText &=
                           " SELECT	" &
                           "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                           "       OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE, " &
                           "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                           "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                           "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                           "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE " &
                           " , SYGID_UNITEADMINISTRATIVE2.CODE, SYGID_UNITEADMINISTRATIVE2.DESCRIPTION " &
                           " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                           "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                           "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                           "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " &
                           "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " &
                           "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " &
                           "       LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID " &
                           "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) " &
                           " LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE SYGID_UNITEADMINISTRATIVE2 ON OBJETPARENT.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE2.IDUNITEADMINISTRATIVE  " & ' Récupération des informations de la classe de rattachement dans le cas d'un dossier 
                           " WHERE " &
                           " OBJET.IDCONVENTION = :IdConvention AND " &
                           "       OBJET.TYPE = :ObjetType  AND " &
                           "       OBJET.SUPPRIME <> 'O' "
            ' Any other type gets only the eighteen shared columns and the shared joins.
            Case Else
                cmd.CommandText &=
                    " SELECT	" &
                    "CONVENTION.CODE, OBJET.ID, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                    "       OBJETPARENT.ID, OBJETPARENT.TITRE, OBJETPARENT.DESCRIPTION, OBJETPARENT.TYPE, " &
                    "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                    "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                    "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                    "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE " &
                    " FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                    "       LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                    "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                    "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID  " &
                    "		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " &
                    "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " &
                    "       LEFT OUTER JOIN OBJET OBJETPARENT ON OBJET.IDPARENT = OBJETPARENT.ID " &
                    "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE) " &
                    " WHERE " &
                    " OBJET.IDCONVENTION = :IdConvention AND " &
                    "       OBJET.TYPE = :ObjetType  AND " &
                    "       OBJET.SUPPRIME <> 'O' "
        End Select
        ' Parameters are added in the order their placeholders appear in the text: IdConvention,
        ' ObjetType, then NoSeq0, NoSeq1 and so on.
        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)
        AddParamToCommand(cmd, "ObjetType", OracleDbType.Varchar2, objectType)
        ' An empty selection adds no id filter, so every matching object of the convention is
        ' returned. A null list fails on Count here, outside the Try, so it surfaces as a
        ' NullReferenceException rather than a DALException.
        If selectionNoSeq.Count > 0 Then
            Dim builder As New StringBuilder
            ' Construction de la chaîne de requete. On créé une première partie (voir plus haut) qui sera fixe et une 2ième partie qui sera créé au fur et à mesure.
            builder.Append(" AND (OBJET.ID in (")
            Dim index As Integer = 0
            For Each i As String In selectionNoSeq
                ' Each id gets its own placeholder and Varchar2 parameter instead of being written
                ' into the text. For the ids "12" and "40", the builder holds " AND (OBJET.ID in
                ' (:NoSeq0,:NoSeq1," before the last comma is removed and the closing brackets are
                ' added.
                builder.Append(":NoSeq" & index.ToString() & ",")
                AddParamToCommand(cmd, "NoSeq" & index.ToString(), OracleDbType.Varchar2, i)
                index += 1
            Next
            ' On vire la derniere virgule
            builder.Remove(builder.Length - 1, 1)
            builder.Append(")) ")
            cmd.CommandText &= builder.ToString
        End If
        ' The sort goes last because the text is built by appending; a filter appended after this
        ' line would land after ORDER BY and break the statement.
        cmd.CommandText &= " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "
        Try
            ' Each row read becomes its own entity, with no merging of rows of the same object. An
            ' exception from execution or from the mapper ends the loop, and nothing read so far
            ' is returned.
            nOrd = cmd.ExecuteReader()
            While nOrd.Read()
                liste.Add(CreateObjetFromDataReader(oSession, nOrd, objectType))
            End While
        Catch ex As Exception
            ' The failure is logged with its exception. It is then rethrown as a DALException
            ' whose message is ERRORMESSAGE formatted with the method name followed by the
            ' original message, with the original kept as inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetImpObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetImpObjet") & ex.Message, ex)
        Finally
            ' The reader is still Nothing when ExecuteReader threw, hence the check before
            ' closing; the command is disposed on both success and error.
            If Not nOrd Is Nothing AndAlso Not nOrd.IsClosed Then
                nOrd.Close()
                nOrd.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Gives one entity per row of SQLFETCHSTATSREPONDANT for a convention, sorted by META1.VALEURE
    ''' and optionally limited to a reception-date range held as text in META2.VALEURE. The
    ''' convention id and both dates are also handed to CreateStatsRepondantFromDataReader for every
    ''' row.
    ''' </summary>
    Public Function GetStatsRepondant(ByVal oSession As DALSession,
                                ByVal idConvention As Long,
                                ByVal ucDateReceptionDe As Date, ByVal ucDateReceptionA As Date) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetStatsRepondant

        Dim liste As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand, nOrd As OracleDataReader = Nothing
        cmd.CommandType = CommandType.Text
        cmd.Connection = DirectCast(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)

        ' The appended clauses begin with "and" and use the aliases META1 and META2, so the base
        ' statement has to end inside a WHERE clause that defines those aliases.
        cmd.CommandText = SQLFETCHSTATSREPONDANT
        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        ' Comparing a Date with Nothing compares it with the default Date.MinValue, so the range
        ' applies only when both bounds are set; if either is left at the default, no date filter
        ' is added. And evaluates both sides, which has no side effect here.
        If ucDateReceptionDe <> Nothing And ucDateReceptionA <> Nothing Then
            cmd.CommandText &= " and META2.VALEURE between :deDateReception and :aDateReception "
            ' The bounds are sent as text in the current culture's short date pattern and compared
            ' with VALEURE as strings. BETWEEN therefore matches only when stored values use that
            ' same text form and their text order follows date order.
            AddParamToCommand(cmd, "deDateReception", OracleDbType.Varchar2, String.Format("{0:d}", ucDateReceptionDe))
            AddParamToCommand(cmd, "aDateReception", OracleDbType.Varchar2, String.Format("{0:d}", ucDateReceptionA))
        End If

        cmd.CommandText &= " ORDER BY META1.VALEURE "
        Try
            nOrd = cmd.ExecuteReader()
            While nOrd.Read()
                liste.Add(CreateStatsRepondantFromDataReader(oSession, nOrd, idConvention, ucDateReceptionDe, ucDateReceptionA))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsRepondant'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsRepondant") & ex.Message, ex)
        Finally
            If Not nOrd Is Nothing AndAlso Not nOrd.IsClosed Then
                nOrd.Close()
                nOrd.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Gives one entity per row of SQLFETCHSTATSELIMINATION for a convention, ordered by
    ''' administrative unit code and optionally limited to calendar entries whose DATEDISPOSITION
    ''' lies in a range.
    ''' </summary>
    Public Function GetStatsElimination(ByVal oSession As DALSession,
                                    ByVal idConvention As Long,
                                    ByVal ucDateDispositionDe As Date, ByVal ucDateDispositionA As Date) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetStatsElimination

        Dim liste As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand, nOrd As OracleDataReader = Nothing
        cmd.CommandType = CommandType.Text
        cmd.Connection = DirectCast(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHSTATSELIMINATION
        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)
        ' The same idConvention value is bound under four distinct names, IdConvention through
        ' IdConvention4, one parameter per name.
        AddParamToCommand(cmd, "IdConvention2", OracleDbType.Int64, idConvention)
        AddParamToCommand(cmd, "IdConvention3", OracleDbType.Int64, idConvention)
        AddParamToCommand(cmd, "IdConvention4", OracleDbType.Int64, idConvention)

        ' As in GetStatsRepondant, the range applies only when both dates differ from the default
        ' Date value.
        If ucDateDispositionDe <> Nothing And ucDateDispositionA <> Nothing Then
            cmd.CommandText &= " AND CALENDRIER.DATEDISPOSITION BETWEEN :deDateDisposition AND :aDateDisposition "
            ' Here the bounds are bound as Oracle DATE values, not text, so the comparison is by
            ' date. BETWEEN includes both bounds, so a DATEDISPOSITION with a time later than
            ' aDateDisposition's time part on the same day falls outside.
            AddParamToCommand(cmd, "deDateDisposition", OracleDbType.Date, ucDateDispositionDe)
            AddParamToCommand(cmd, "aDateDisposition", OracleDbType.Date, ucDateDispositionA)
        End If
        ' The ORDER BY names SYGID_UNITEADMINISTRATIVE, so the base statement has to join that
        ' table for the query to run.
        cmd.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE "
        Try
            nOrd = cmd.ExecuteReader()
            While nOrd.Read()
                liste.Add(CreateStatsEliminationFromDataReader(oSession, nOrd))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsElimination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsElimination") & ex.Message, ex)
        Finally
            If Not nOrd Is Nothing AndAlso Not nOrd.IsClosed Then
                nOrd.Close()
                nOrd.Dispose()
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Builds transmission sheet rows for a convention in one of two modes. With
    ''' TraitementParGestionTaches, the objects come from the ids in IdsTaches. Otherwise they are
    ''' found by search: an optional id list plus optional author and recipient ranges over metadata
    ''' values. Each row becomes one entity through GetFicheTransmissionFromDataReader, which also
    ''' receives taskNumberActivate.
    ''' </summary>
    Public Function GetFicheTransmission(ByVal oSession As DALSession,
                                ByVal idConvention As Long, ByVal TraitementParGestionTaches As Boolean,
                                ByVal IdsTaches As List(Of Long),
                                ByVal selectionNoSeq As List(Of String),
                                ByVal intervDeAuteur As String,
                                ByVal intervAAuteur As String,
                                ByVal intervDeDestinataire As String,
                                ByVal intervADestinataire As String, ByVal taskNumberActivate As Boolean) As List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetFicheTransmission
        Dim liste As New List(Of ObjetsReportEntity)
        Dim cmd As New OracleCommand, nOrd As OracleDataReader = Nothing
        Dim strIds As String = String.Empty
        ' traitementOk decides whether the query runs at all. It stays False only in task mode
        ' when IdsTaches is empty or GetIds returns an empty string, and the method then returns
        ' an empty list without executing anything.
        Dim traitementOk As Boolean = False
        cmd.CommandType = CommandType.Text
        cmd.Connection = DirectCast(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHFICHES
        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        If TraitementParGestionTaches Then ' Cas du traitement par gestion des Tâches
            If IdsTaches.Count > 0 Then

                ' The ids from GetIds are written straight into the SQL text, not bound, so the
                ' string has to be a list Oracle accepts inside IN ( ).
                strIds = GetIds(IdsTaches)
                If Not String.IsNullOrEmpty(strIds) Then
                    cmd.CommandText &= " AND OBJET.ID in (" + strIds + ")"
                    traitementOk = True
                End If
            End If
        Else ' Cas du traitement par recherche
            ' Search mode always runs the query: with no selected ids and both ranges at TOUS,
            ' every sheet the base statement returns for the convention is listed.
            If selectionNoSeq.Count > 0 Then
                Dim builder As New StringBuilder
                ' Construction de la chaîne de requete. On créé une première partie (voir plus haut) qui sera fixe et une 2ième partie qui sera créé au fur et à mesure.
                builder.Append(" AND (OBJET.ID in (")
                Dim index As Integer = 0
                For Each i As String In selectionNoSeq
                    ' Same placeholder scheme as GetImpObjet, with one :NoSeqN Varchar2 parameter
                    ' per selected id.
                    builder.Append(":NoSeq" & index.ToString() & ",")
                    AddParamToCommand(cmd, "NoSeq" & index.ToString(), OracleDbType.Varchar2, i)
                    index += 1
                Next
                ' On vire la derniere virgule
                builder.Remove(builder.Length - 1, 1)
                builder.Append(")) ")
                cmd.CommandText &= builder.ToString
            End If
            'Intervalle de recherche selon l'auteur
            If intervDeAuteur <> "TOUS" And intervAAuteur <> "TOUS" Then
                ' The author range is skipped when either bound is the literal TOUS, and only
                ' metadata titled Nom_auteur_organisme counts. VALEURE is uppercased but the
                ' bounds are used as given, so they need to be upper case to match. The test is
                ' textual and inclusive: with bounds A and M, the value M matches while MA does
                ' not, since MA sorts after M.
                cmd.CommandText &= "AND OBJET.ID IN (SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " _
                & " FROM GED_INSTANCEMETADONNEE " _
                & " WHERE (GED_INSTANCEMETADONNEE.TITRE = 'Nom_auteur_organisme' AND UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeAuteur and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervAAuteur))"

                ' These bounds are added after any NoSeq parameters, following the order their
                ' placeholders take in the text.
                AddParamToCommand(cmd, "intervDeAuteur", OracleDbType.Varchar2, intervDeAuteur)
                AddParamToCommand(cmd, "intervAAuteur", OracleDbType.Varchar2, intervAAuteur)

            End If
            'Intervalle de recherche selon le destinataire
            If intervDeDestinataire <> "TOUS" And intervADestinataire <> "TOUS" Then
                ' Recipients are filtered the same way, except that any metadata whose title
                ' begins with Destinataire counts, so an object matches if any one of those values
                ' falls in the range.
                cmd.CommandText &= " AND OBJET.ID IN (SELECT GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE   " &
                 " FROM    GED_INSTANCEMETADONNEE   " &
                 " WHERE   (GED_INSTANCEMETADONNEE.TITRE like ('Destinataire%') AND UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeDestinataire and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervADestinataire)) "
                AddParamToCommand(cmd, "intervDeDestinataire", OracleDbType.Varchar2, intervDeDestinataire)
                AddParamToCommand(cmd, "intervADestinataire", OracleDbType.Varchar2, intervADestinataire)
            End If
            traitementOk = True
        End If

        If traitementOk Then
            ' Sorting by GED_INSTANCEMETADONNEE.ID requires SQLFETCHFICHES to include that table,
            ' and keeps the rows of one object next to each other.
            cmd.CommandText &= " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "
            Try
                nOrd = cmd.ExecuteReader()
                While nOrd.Read()
                    liste.Add(GetFicheTransmissionFromDataReader(oSession, nOrd, taskNumberActivate))
                End While
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetFicheTransmission'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetFicheTransmission") & ex.Message, ex)
            Finally
                If Not nOrd Is Nothing AndAlso Not nOrd.IsClosed Then
                    nOrd.Close()
                    nOrd.Dispose()
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If
        ' In task mode with no usable ids, this is the empty list created at the start.
        Return liste
    End Function

End Class
