' Builds and runs two Oracle report queries that return objects of one convention together with
' their classification codes, administrative unit, physical location, confidentiality level and a
' chosen set of metadata rows. Both methods build the same SELECT over the inherited Session
' connection, then optionally restrict it to a list of object ids and to uppercase value ranges on
' the 'Nom', 'Prénom' and 'Répondant%' metadata, using "TOUS" to mean no bound. Each returned row
' is turned into one ObjetsReportEntity by CreateObjetsFromDataReader, tagged "Bordereau" or
' "Résumé". The two methods differ only in the object types they accept and in that tag.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Classification.Entity
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.Classification.DAL.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Classification
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements IObjetsReportEntityDAL

    ''' <summary>
    ''' One logger shared by every instance; it records the failing method before the exception is
    ''' wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' The {0} placeholder receives the method name, and the original exception message is appended
    ''' after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Récuperation des Documents à partir d'un Document
    ''' </summary>
    ''' <returns>List(Of ObjetsReportEntity)</returns>
    Public Function GetBordereauTransmission(oSession As Commun.DAL.DALSession, idConvention As Long,
                                              selectionNoSeq As Generic.List(Of String),
                                              intervDeRepondant As String, intervARepondant As String,
                                              intervDeNom As String, intervANom As String,
                                              intervDePrenom As String, intervAPrenom As String) As Generic.List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetBordereauTransmission
        ' Rows are collected in query order, so one object yields several entries when it has
        ' several matching metadata rows or calendar rows. The command uses the inherited Session,
        ' not oSession; oSession is only passed on to CreateObjetsFromDataReader.
        Dim oObjetsReportEntities As New List(Of ObjetsReportEntity)
        Dim oSelectCommand As New OracleCommand
        Dim oDataReader As OracleDataReader = Nothing
        ' The command is attached to the session's connection and handed to BindToTransaction
        ' before any text or parameters are set, so later steps only add text and parameters.
        oSelectCommand.CommandType = CommandType.Text
        oSelectCommand.Connection = Session.Connection
        Session.BindToTransaction(oSelectCommand)


        ' Loop variable for the id selection below.
        Dim seq As String
        ' The metadata filter sits in the ON clause of a LEFT OUTER JOIN, so an object with none
        ' of the listed titles still gives one row with null metadata columns; moving it to WHERE
        ' would drop such objects. CALENDRIER2 and CODECLASSIFICATION2 give the parent's
        ' classification, and the location is read from the parent too. In the WHERE clause a null
        ' OBJET.SUPPRIME makes "<> 'O'" unknown, so those objects are left out.
        oSelectCommand.CommandText =
                              " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                                                   "       CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, " &
                                                   "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                                                   "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                                                   "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                                                   "       SYGID_LOCALISATIONDEBASE.DISPOSITION, SYGID_LOCALISATIONDEBASE.BOITE, " &
                                                   "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, OBJET.IDPARENT, " &
                                                   "       CONFIDENTIALITY.LLEVEL, CONFIDENTIALITY.DESCRIPTION " &
                                             "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                                                    "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                                                   "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                                                    "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
                                      " 		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & _
                                      "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " & _
                                                   "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.IDPARENT = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " &
                                               "       LEFT OUTER JOIN CONFIDENTIALITY On Objet.idconfidentiality = CONFIDENTIALITY.idconfidentiality " &
                                                   "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " &
                                              "      (GED_INSTANCEMETADONNEE.TITRE in ('Nom', 'Prénom', 'Titre_de_fonction', 'Organisme', 'Adresse', 'Ville', 'Province', " &
                                                                                    "'Code_postal', 'Téléphone', 'Télécopieur', 'Courriel', 'Date_réception', " &
                                                                                    "'Langue', 'Langue_de_correspondance', 'Date_du_Document', " &
                                                                                    "'Document_joint', 'Pays', 'Poste') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Appellation%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Répondant%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Index_Spécialisé%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_Suivi%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Provenance%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Localisation%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_géographique%'))) " &
                              " WHERE  OBJET.IDCONVENTION = :IdConvention AND " &
                                        "       OBJET.TYPE IN (2, 7, 11) AND " &
                                        "       OBJET.SUPPRIME <> 'O' "
        ' Added first because :IdConvention is the first placeholder in the text; every later
        ' parameter is added in the order its placeholder is appended.
        OracleCommon.AddParamToCommand(oSelectCommand, "IdConvention", OracleDbType.Int64, idConvention)

        ' An empty list adds no id restriction. Passing Nothing throws on Count before the query
        ' runs.
        If (selectionNoSeq.Count > 0) Then
            Dim strSelection As StringBuilder = New StringBuilder()
            Dim seqIndex As Integer = 0
            strSelection.Append(" AND (OBJET.ID in (")
            For Each seq In selectionNoSeq
                ' Each id gets its own placeholder and is bound as a string. For ["12", "15"] the
                ' builder holds " AND (OBJET.ID in (:Seq0,:Seq1," before the trim.
                strSelection.Append(":Seq" & seqIndex.ToString() & ",")
                OracleCommon.AddParamToCommand(oSelectCommand, "Seq" & seqIndex.ToString(), OracleDbType.Varchar2, seq)
                seqIndex += 1
            Next
            ' Drops the trailing comma, so the example above ends as " AND (OBJET.ID in
            ' (:Seq0,:Seq1)) ".
            strSelection.Remove(strSelection.Length - 1, 1)
            strSelection.Append(")) ")
            oSelectCommand.CommandText = oSelectCommand.CommandText & strSelection.ToString()
        End If

        ' The name filter applies only when none of the four name and first-name bounds is "TOUS";
        ' if any one is "TOUS", both name ranges are skipped together.
        If intervDeNom <> "TOUS" And intervANom <> "TOUS" And intervDePrenom <> "TOUS" And intervAPrenom <> "TOUS" Then
            ' This clause leaves the outer "Objet.ID IN (" parenthesis open; either the Répondant
            ' clause or the ") " below must close it. The ranges are inclusive and compare against
            ' UPPER(VALEURE) while the bounds are bound unchanged, so a lowercase bound compares
            ' against uppercase values. With bounds "A" and "C", "BRUNO" matches but "CARON" does
            ' not, because "CARON" sorts after "C".
            oSelectCommand.CommandText = oSelectCommand.CommandText & _
                 "And Objet.ID IN " &
                  "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " &
                  " from GED_INSTANCEMETADONNEE " &
                  " where (GED_INSTANCEMETADONNEE.titre = 'Nom' and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeNom" &
                  " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervANom)	AND " &
                  " GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN" &
                   "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where " & _
                    "GED_INSTANCEMETADONNEE.titre = 'Prénom' " &
                    "and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDePrenom" &
                    " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervAPrenom) "
            ' Bound in the same order as :intervDeNom, :intervANom, :intervDePrenom and
            ' :intervAPrenom appear in the text. Keep that order if clauses move, since a
            ' positional binding would pair values with the wrong placeholders.
            OracleCommon.AddParamToCommand(oSelectCommand, "intervDeNom", OracleDbType.Varchar2, intervDeNom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervANom", OracleDbType.Varchar2, intervANom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervDePrenom", OracleDbType.Varchar2, intervDePrenom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervAPrenom", OracleDbType.Varchar2, intervAPrenom)
            ' Appended inside the still-open subquery, so GED_INSTANCEMETADONNEE here refers to
            ' the outer subquery's rows, and its closing "))" also closes the "Objet.ID IN (" left
            ' open above. The title test has no UPPER, so only titles that start with 'Répondant'
            ' in exactly that case qualify.
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                oSelectCommand.CommandText = oSelectCommand.CommandText & _
                " AND GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN" &
                    "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where " & _
                        "GED_INSTANCEMETADONNEE.titre like ('Répondant%') " &
                        "and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeRepondant" &
                        " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervARepondant)) "
                OracleCommon.AddParamToCommand(oSelectCommand, "intervDeRepondant", OracleDbType.Varchar2, intervDeRepondant)
                OracleCommon.AddParamToCommand(oSelectCommand, "intervARepondant", OracleDbType.Varchar2, intervARepondant)
            Else
                ' Without a Répondant range, this closes the parenthesis the name clause left
                ' open.
                oSelectCommand.CommandText = oSelectCommand.CommandText & ") "
            End If
        Else
            ' With the name filter skipped, the Répondant range gets its own complete "Objet.ID IN
            ' (...)" clause with balanced parentheses. Again both Répondant bounds must differ
            ' from "TOUS".
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                oSelectCommand.CommandText = oSelectCommand.CommandText & _
                   " And Objet.ID IN " &
                  "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " &
                  " from GED_INSTANCEMETADONNEE" &
                  " where (GED_INSTANCEMETADONNEE.titre like ('Répondant%') and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeRepondant" &
                  " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervARepondant)) "
                OracleCommon.AddParamToCommand(oSelectCommand, "intervDeRepondant", OracleDbType.Varchar2, intervDeRepondant)
                OracleCommon.AddParamToCommand(oSelectCommand, "intervARepondant", OracleDbType.Varchar2, intervARepondant)
            End If
        End If


        ' Sorting by object id and then metadata id keeps all rows of one object together and in a
        ' stable order for the entity builder. Rows whose metadata is null sort last within their
        ' object.
        oSelectCommand.CommandText = oSelectCommand.CommandText & " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "

        Try
            ' Any failure while building entities is caught here as well as failures while
            ' executing the query.
            oDataReader = oSelectCommand.ExecuteReader()

            While oDataReader.Read()
                ' One entity per row; "Bordereau" is the tag passed to the row mapper for this
                ' report.
                oObjetsReportEntities.Add(CreateObjetsFromDataReader(oSession, oDataReader, "Bordereau"))
            End While

        Catch ex As Exception
            ' Logs the failure, then rethrows it as a DALException that carries the formatted
            ' message and keeps the original exception as the inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransmission'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransmission") & ex.Message, ex)
        Finally
            ' The reader exists only if ExecuteReader succeeded. It is closed and disposed only
            ' while still open.
            If Not oDataReader Is Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                    oDataReader.Dispose()
                End If
            End If

            ' The command is created with New, so it is always disposed here, on success or
            ' failure.
            If Not oSelectCommand Is Nothing Then
                oSelectCommand.Dispose()
            End If
        End Try
        ' An empty list means the query returned no rows; errors never reach this line because
        ' they are rethrown.
        Return oObjetsReportEntities
    End Function


    ''' <summary>
    ''' Récuperation des Documents à partir d'un Dossier
    ''' </summary>
    ''' <returns>List(Of ObjetsReportEntity)</returns>
    Public Function GetResumeDocument(oSession As Commun.DAL.DALSession, idConvention As Long,
                                              selectionNoSeq As Generic.List(Of String),
                                              intervDeRepondant As String, intervARepondant As String,
                                              intervDeNom As String, intervANom As String,
                                              intervDePrenom As String, intervAPrenom As String) As Generic.List(Of ObjetsReportEntity) Implements IObjetsReportEntityDAL.GetResumeDocument
        ' Same construction as GetBordereauTransmission, with two differences: type 8 objects are
        ' also accepted, and rows are tagged "Résumé".
        Dim oObjetsReportEntities As New List(Of ObjetsReportEntity)
        Dim oSelectCommand As New OracleCommand
        Dim oDataReader As OracleDataReader = Nothing
        oSelectCommand.CommandType = CommandType.Text
        oSelectCommand.Connection = Session.Connection
        Session.BindToTransaction(oSelectCommand)


        Dim seq As String
        ' Same joins and metadata filter as the other report; only the OBJET.TYPE list differs,
        ' with 8 added.
        oSelectCommand.CommandText =
                              " SELECT CONVENTION.CODE, OBJET.ID, OBJET.CREELE, OBJET.TITRE, OBJET.DESCRIPTION, OBJET.TYPE, " &
                                                   "       CALENDRIER.EXEMPLAIRE, CALENDRIER.NUMEROSEQUENCE, " &
                                                   "       CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, " &
                                                   "       CODECLASSIFICATION2.CODE, CODECLASSIFICATION2.TITRE, " &
                                                   "       SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION, " &
                                                   "       SYGID_LOCALISATIONDEBASE.DISPOSITION, SYGID_LOCALISATIONDEBASE.BOITE, " &
                                                   "       GED_INSTANCEMETADONNEE.ID, GED_INSTANCEMETADONNEE.TITRE, GED_INSTANCEMETADONNEE.VALEURE, OBJET.IDPARENT, " &
                                                   "       CONFIDENTIALITY.LLEVEL, CONFIDENTIALITY.DESCRIPTION " &
                                             "FROM   OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " &
                                                    "        LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " &
                                                   "       LEFT OUTER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET " &
                                                    "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
                                      " 		LEFT OUTER JOIN CALENDRIER CALENDRIER2 ON OBJET.IDPARENT = CALENDRIER2.IDOBJET " & _
                                      "		LEFT OUTER JOIN CODECLASSIFICATION CODECLASSIFICATION2 ON CALENDRIER2.IDCODE = CODECLASSIFICATION2.ID " & _
                                                   "       LEFT OUTER JOIN SYGID_LOCALISATIONDEBASE ON OBJET.IDPARENT = SYGID_LOCALISATIONDEBASE.IDDOSSIERPHYSIQUE " &
                                               "       LEFT OUTER JOIN CONFIDENTIALITY On Objet.idconfidentiality = CONFIDENTIALITY.idconfidentiality " &
                                                   "       LEFT OUTER JOIN GED_INSTANCEMETADONNEE ON (OBJET.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE AND " &
                                              "      (GED_INSTANCEMETADONNEE.TITRE in ('Nom', 'Prénom', 'Titre_de_fonction', 'Organisme', 'Adresse', 'Ville', 'Province', " &
                                                                                    "'Code_postal', 'Téléphone', 'Télécopieur', 'Courriel', 'Date_réception', " &
                                                                                    "'Langue', 'Langue_de_correspondance', 'Date_du_Document', " &
                                                                                    "'Document_joint', 'Pays', 'Poste') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Appellation%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Répondant%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Index_Spécialisé%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_Suivi%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Provenance%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Localisation%') OR " &
                                              "       UPPER(GED_INSTANCEMETADONNEE.TITRE) like UPPER('Code%_géographique%'))) " &
                              " WHERE  OBJET.IDCONVENTION = :IdConvention AND " &
                                        "       OBJET.TYPE IN (2, 7, 8, 11) AND " &
                                        "       OBJET.SUPPRIME <> 'O' "
        ' First placeholder in the text, so it is added first to keep parameters in text order.
        OracleCommon.AddParamToCommand(oSelectCommand, "IdConvention", OracleDbType.Int64, idConvention)

        ' Nothing skips the id restriction and Nothing throws on Count. Each id becomes a :SeqN
        ' string parameter, and the trailing comma is trimmed.
        If (selectionNoSeq.Count > 0) Then
            Dim strSelection As StringBuilder = New StringBuilder()
            Dim seqIndex As Integer = 0
            strSelection.Append(" AND (OBJET.ID in (")
            For Each seq In selectionNoSeq
                strSelection.Append(":Seq" & seqIndex.ToString() & ",")
                OracleCommon.AddParamToCommand(oSelectCommand, "Seq" & seqIndex.ToString(), OracleDbType.Varchar2, seq)
                seqIndex += 1
            Next
            strSelection.Remove(strSelection.Length - 1, 1)
            strSelection.Append(")) ")
            oSelectCommand.CommandText = oSelectCommand.CommandText & strSelection.ToString()
        End If

        ' Applies only when all four name and first-name bounds differ from "TOUS"; the
        ' parenthesis left open here is closed below.
        If intervDeNom <> "TOUS" And intervANom <> "TOUS" And intervDePrenom <> "TOUS" And intervAPrenom <> "TOUS" Then
            oSelectCommand.CommandText = oSelectCommand.CommandText & _
                 "And Objet.ID IN " &
                  "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " &
                  " from GED_INSTANCEMETADONNEE " &
                  " where (GED_INSTANCEMETADONNEE.titre = 'Nom' and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeNom" &
                  " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervANom)	AND " &
                  " GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN" &
                   "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where " & _
                    "GED_INSTANCEMETADONNEE.titre = 'Prénom' " &
                    "and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDePrenom" &
                    " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervAPrenom) "
            ' Bound in placeholder order, as in the other report.
            OracleCommon.AddParamToCommand(oSelectCommand, "intervDeNom", OracleDbType.Varchar2, intervDeNom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervANom", OracleDbType.Varchar2, intervANom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervDePrenom", OracleDbType.Varchar2, intervDePrenom)
            OracleCommon.AddParamToCommand(oSelectCommand, "intervAPrenom", OracleDbType.Varchar2, intervAPrenom)
            ' Nested inside the open subquery; its final "))" closes both its own subquery and the
            ' one opened by the name clause.
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                oSelectCommand.CommandText = oSelectCommand.CommandText & _
                " AND GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE IN" &
                    "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE from GED_INSTANCEMETADONNEE where " & _
                        "GED_INSTANCEMETADONNEE.titre like ('Répondant%') " &
                        "and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeRepondant" &
                        " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervARepondant)) "
                OracleCommon.AddParamToCommand(oSelectCommand, "intervDeRepondant", OracleDbType.Varchar2, intervDeRepondant)
                OracleCommon.AddParamToCommand(oSelectCommand, "intervARepondant", OracleDbType.Varchar2, intervARepondant)
            Else
                ' Closes the "Objet.ID IN (" opened by the name clause when no Répondant range is
                ' given.
                oSelectCommand.CommandText = oSelectCommand.CommandText & ") "
            End If

        Else
            ' Stand-alone Répondant range with its own balanced parentheses, used when the name
            ' filter is skipped.
            If intervDeRepondant <> "TOUS" And intervARepondant <> "TOUS" Then
                oSelectCommand.CommandText = oSelectCommand.CommandText & _
               " And Objet.ID IN " &
              "(select GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE " &
              " from GED_INSTANCEMETADONNEE" &
              " where (GED_INSTANCEMETADONNEE.titre like ('Répondant%') and UPPER(GED_INSTANCEMETADONNEE.VALEURE) >= :intervDeRepondant" &
              " and UPPER(GED_INSTANCEMETADONNEE.VALEURE) <= :intervARepondant)) "
                OracleCommon.AddParamToCommand(oSelectCommand, "intervDeRepondant", OracleDbType.Varchar2, intervDeRepondant)
                OracleCommon.AddParamToCommand(oSelectCommand, "intervARepondant", OracleDbType.Varchar2, intervARepondant)
            End If
        End If


        ' Keeps each object's rows together, ordered by metadata id.
        oSelectCommand.CommandText = oSelectCommand.CommandText & " ORDER BY OBJET.ID, GED_INSTANCEMETADONNEE.ID "

        Try
            oDataReader = oSelectCommand.ExecuteReader()

            While oDataReader.Read()
                ' Each row becomes one entity tagged "Résumé", so an object with several metadata
                ' rows appears several times.
                oObjetsReportEntities.Add(CreateObjetsFromDataReader(oSession, oDataReader, "Résumé"))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetResumeDocument'", ex)
            ' The name of this method goes into the message and the log entry, so errors from the
            ' two reports can be told apart.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetResumeDocument") & ex.Message, ex)
        Finally
            ' Closes and disposes the reader only if it was opened and is still open; the command
            ' is disposed in every case.
            If Not oDataReader Is Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                    oDataReader.Dispose()
                End If
            End If

            If Not oSelectCommand Is Nothing Then
                oSelectCommand.Dispose()
            End If
        End Try
        ' Returns the collected rows; the list is empty when nothing matched.
        Return oObjetsReportEntities
    End Function

End Class
