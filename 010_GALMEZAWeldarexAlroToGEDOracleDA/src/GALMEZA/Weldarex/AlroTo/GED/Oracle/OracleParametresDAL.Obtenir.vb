' Reads rows of the PGDOC_PARAMETRES table through the Oracle connection and session inherited
' from BaseDAL, and turns each row into a Parametres object with the shared mapper
' CreateParametresObjectFromDataReader. All four methods follow the same steps: build a text
' command with a bound :dataid value (or none), tie it to the session's transaction, run a reader,
' map the rows, then close the reader and dispose the command in a Finally block. One lookup
' filters on IDPARAMETRES, one returns every row, and two filter on IDCONVENTION with an explicit
' column list. Being Private, the methods are reachable only through an IParametresDAL reference.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
#Region " Imports "

Imports System.Data
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Configuration
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Xml.XPath
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Structures
Imports System.Linq

#End Region

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle
    Partial Public Class OracleParametresDAL
        Inherits BaseDAL
        Implements IParametresDAL

#Region " Declarations "

#End Region

#Region " Methods "

#Region " Get "

#Region " IParametresDAL implementation "

        ''' <summary>
        ''' Cette fontion privée retourne un objet Parametres basé sur son ID.
        ''' </summary>
        ''' <param name="ParametresID">Identifiant du Parametres à charger.</param>
        Private Function ObtenirUnParametre(ByVal ParametresID As Long) As Parametres Implements IParametresDAL.ObtenirUnParametre

            ' Stays Nothing until a row is mapped; because the no-row case throws, a normal return
            ' from this method never yields Nothing.
            Dim ParametresReturn As Parametres = Nothing
            ' Declared outside the Try so the Finally block can see it; it is still Nothing there
            ' if ExecuteReader failed.
            Dim myOracleDataReader As OracleDataReader = Nothing
            ' The ID goes in as a bind variable, not into the SQL text, so the statement is
            ' identical for every ID. The command is built before the Try, so a failure here
            ' escapes without logging or DALException wrapping.
            Dim prmOracleCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHPARAMETRES & " WHERE IDPARAMETRES = :dataid", Me.ConnexionOracle)

            ' Runs before the Try, like the command creation, so an exception here propagates
            ' unwrapped and the command is not disposed.
            Me.Session.BindToTransaction(prmOracleCommand)
            ' The name "dataid" must match the :dataid placeholder, and Int64 matches the Long
            ' argument.
            OracleCommon.AddParamToCommand(prmOracleCommand, "dataid", OracleDbType.Int64, ParametresID)

            Try

                ' SingleRow asks for at most one row, so if several rows shared an IDPARAMETRES
                ' only the first would be mapped.
                myOracleDataReader = prmOracleCommand.ExecuteReader(CommandBehavior.SingleRow)

                ' Read returning False means the ID matched nothing, which this method treats as
                ' an error rather than returning Nothing.
                If myOracleDataReader.Read() Then
                    ParametresReturn = CreateParametresObjectFromDataReader(myOracleDataReader)
                Else
                    Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & ParametresID & " in table PGDOC_Parametres.")
                End If

            Catch ex As RecordInexistantException
                ' Rethrown as-is so callers can tell "not found" from a data-access failure;
                ' without this clause the general Catch below would wrap it in DALException.
                Throw

            Catch ex As Exception
                ' The ID is logged before the exception is wrapped, so the log names the failing
                ' record.
                m_logger.Error("Erreur à la lecture du Parametres ID #" & ParametresID)
                ' The message is ERRORMESSAGE formatted with the operation name plus the original
                ' message, and the original exception is kept as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirParametres") + ex.Message, ex)

            Finally
                ' Skips the reader when ExecuteReader never returned one, and avoids closing it
                ' twice; Dispose is called only on this same path.
                If (Not myOracleDataReader Is Nothing) AndAlso (Not myOracleDataReader.IsClosed) Then
                    myOracleDataReader.Close()
                    myOracleDataReader.Dispose()
                End If
                ' The command was created before the Try, so it is normally non-Nothing here and
                ' gets disposed on every exit path.
                If (Not prmOracleCommand Is Nothing) Then
                    prmOracleCommand.Dispose()
                End If
            End Try

            ' Reached only after a row was mapped, since the other paths throw.
            Return ParametresReturn

        End Function

        ''' <summary>
        ''' Cette fontion privée retourne une liste d'objet Parametres.
        ''' </summary>
        Private Function ObtenirParametreList() As SortableBindingList(Of Parametres) Implements IParametresDAL.ObtenirParametreList

            ' Created up front so an empty table yields an empty list rather than Nothing.
            Dim ParametresReturn As New SortableBindingList(Of Parametres)
            Dim myOracleDataReader As OracleDataReader = Nothing
            ' No filter and no parameters, so every row the base query returns is loaded, in the
            ' order it returns them.
            Dim prmOracleCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHPARAMETRES, Me.ConnexionOracle)

            Me.Session.BindToTransaction(prmOracleCommand)

            Try

                ' Default behaviour, unlike the single-row lookups, so all result rows are read.
                myOracleDataReader = prmOracleCommand.ExecuteReader()

                ' Each row is mapped in turn; if mapping fails part-way, the partial list is
                ' discarded and the error is wrapped below.
                While myOracleDataReader.Read()
                    ParametresReturn.Add(CreateParametresObjectFromDataReader(myOracleDataReader))
                End While


            Catch ex As Exception
                m_logger.Error("Erreur à la lecture du premier Parametres ID")
                ' Reports the operation as "ObtenirParametres", the same name used by the
                ' single-ID lookup.
                Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirParametres") + ex.Message, ex)

            Finally
                ' Same cleanup as the single-ID lookup: close and dispose the reader only if it
                ' was opened and is still open.
                If (Not myOracleDataReader Is Nothing) AndAlso (Not myOracleDataReader.IsClosed) Then
                    myOracleDataReader.Close()
                    myOracleDataReader.Dispose()
                End If
                If (Not prmOracleCommand Is Nothing) Then
                    prmOracleCommand.Dispose()
                End If
            End Try

            ' Returns the filled list, possibly empty, never Nothing on normal exit.
            Return ParametresReturn

        End Function

        ''' <summary>Retourne les propriétés d'un seul paramètre de la couche de données</summary>
        ''' <param name="id">L'identifiant de la convention.</param>
        ''' <returns>Une classe contenant les propriétés d'un paraètre.</returns>
        Private Function ObtenirUnSeulParametre(ByVal id As Long) As Parametres Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IParametresDAL.ObtenirUnSeulParametre

            ' Stays Nothing when no row has this convention ID; callers must check for Nothing
            ' because this method does not throw in that case.
            Dim myParametres As Parametres = Nothing
            ' Built by hand instead of through CreateOracleTextCommand, so its type and connection
            ' are set explicitly below.
            Dim prmOracleCommand As New OracleCommand
            Dim myOracleDataReader As OracleDataReader = Nothing

            prmOracleCommand.CommandType = CommandType.Text
            prmOracleCommand.Connection = Me.ConnexionOracle
            Me.Session.BindToTransaction(prmOracleCommand)
            ' Filters on IDCONVENTION, not IDPARAMETRES, even though the argument is named id. The
            ' column list is written out here and repeated word for word in
            ' ObtenirParametreSelonConvention, and both feed the same mapper, so a column added to
            ' one query must be added to the other.
            prmOracleCommand.CommandText = "SELECT IDPARAMETRES, IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, MASQUECODECLASSIFICATION, " & _
                                               "VALIDCODEAVECPLAN, GENERERTITREPLAN, MODIFPERIODESCONSERVATION, VALIDDUREEAVECCALENDRIER, " & _
                                               "SUBDUNIFORME, SUBDNOMINATIVE, SUBDSPECIFIQUE, SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, " & _
                                               "SUBDSPECIFIQUEMASQUE, SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, MOISDEBUTANNEEFINANCIERE, " & _
                                               "CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, TYPESAISIEDATEOUVERTURE, " & _
                                               "TYPESAISIEDATEFERMETURE, TYPESAISIEANNEEFINANCIERE, MASQUELOCALISATION, DELAIEMPRUNT, " & _
                                               "GENERERNOCONTENANT, VALIDERLOCALISATION, NBRESEGMENTS, MASQUESEQUENCE, CREELE, " & _
                                               "CREEPAR, MODIFIELE, MODIFIEPAR, MASQUENOCONTENANT, SECUR_ONUNITEADM, SECUR_ONOBJECT, SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, " & _
                                               "MANAGECONTAINER, SECUR_ONCONVENTION, MODELTASK, SECUR_ONSTATE, ADDTASKONOBJET, " & _
                                               "AUTOLOCKTASK, VALIDMAINDOCTASK, MUSTHAVEOPENCLOSEDATE, NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, " & _
                                               "DESCORGANISMEPUBLIC, MAXOBJSUPPR, NBROBJSUPPR, GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, " & _
                                               "AUTOBUILDSENDEMAIL, ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, ACTIVERNOSEQ_FICHIER, NOMBREETIQUETTESDEFAUT, " & _
                                               "MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, DECLAS_CONFIDENT_ASA, DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, CSP_CONV, " & _
                                               "CSP_INBOXID, CSP_FORMSID, SECUR_PERMISSIVE, HIDEDENIEDOBJECTS, AUTOGENERATE_RESOLUTION_NUMBER, RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX, RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, " & _
                                               "CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, RESOLUTION_WORDING, START_TIME_AND_DURATION, MUNICIPALCOUNCIL, " & _
                                               "EXTRACT_CONTENT_FORM, LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION, " & _
                                               "RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, STYLESECTIONBOLD, STYLESECTIONUNDERLINE, STYLESECTIONITALIC, " & _
                                               "STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC, STYLEOTHERITEMBOLD, " & _
                                               "STYLEOTHERITEMUNDERLINE, STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION, DECLAS_CONFIDENT_ASA_ELEC, DECLAS_CONFIDENT_AINA_ELEC, " & _
                                               "DECLAS_CONFIDENT_SAINA_ELEC, GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, AUTO_LOCK_MODIFY_FILE, TEMPLATE_DIARYID, TITLEMODELMETACSP, " & _
                                               "SCHEDULEMETAVALUE, DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, " & _
                                               "CONVIDGD, CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2, TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, CREDITCERTIFICATE_WORDING, " & _
                                               "CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE, " & _
                                               "CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS, REPONSE_COURRIEL_PREDEFINI, " & _
                                               "ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD, CONVIDCSP, ACTIVATE_FILE_VIEWER_GC, ACTIVATE_TASKMODEL_METADATA, " & _
                                               "MAXLENGTHTITLEDOCPHYSIQUE , REGLEDELEGATION1, REGLEDELEGATION2, REGLEDELEGATION3, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS, OPNOSEQUENCECLASSIFICATION, OPNOSEQUENCEGLOBAL, " & _
                                               "CSP_INBOX_AFTER_NEWFORM_SAVE, CSP_FORCEVIEWINGBEFOREAPPROVAL, REGLEDELEGATION4 , SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, " & _
                                               "AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, " & _
                                               "CalCalDatObj365SAI, DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW, " & _
                                               "PROPAGATE_PERMISSIVE_SECURITY, BLOCKEDITFORMINAPPROVAL " & _
                                               "FROM PGDOC_PARAMETRES WHERE IDCONVENTION = :dataid"

            ' Added after the SQL text is set; the name "dataid" matches the :dataid placeholder
            ' in the WHERE clause.
            OracleCommon.AddParamToCommand(prmOracleCommand, "dataid", OracleDbType.Int64, id)
            Try

                ' With SingleRow and no ORDER BY, if several rows share a convention ID, only the
                ' first row the database returns is used, and which row that is is not fixed.
                myOracleDataReader = prmOracleCommand.ExecuteReader(CommandBehavior.SingleRow)

                ' A missing row leaves the result Nothing instead of raising
                ' RecordInexistantException, unlike ObtenirUnParametre.
                If myOracleDataReader.Read() Then
                    myParametres = CreateParametresObjectFromDataReader(myOracleDataReader)
                End If

            Catch ex As Exception
                ' Logs the convention ID, not a parameter ID, so failures can be traced to the
                ' convention looked up.
                m_logger.Error("Erreur à la lecture pour la convention ID #" & id)
                ' The operation name passed to ERRORMESSAGE is "ObtenirCONVENTION", which is what
                ' appears in the wrapped message.
                Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirCONVENTION") + ex.Message, ex)

            Finally
                ' Closes and disposes the reader only if it was opened and is still open, on both
                ' success and failure.
                If (Not myOracleDataReader Is Nothing) AndAlso (Not myOracleDataReader.IsClosed) Then
                    myOracleDataReader.Close()
                    myOracleDataReader.Dispose()
                End If
                ' The command was created with New at the top, so it is never Nothing here and is
                ' disposed on every path through the Try.
                If (Not prmOracleCommand Is Nothing) Then
                    prmOracleCommand.Dispose()
                End If
            End Try

            ' Either the mapped parameters of the matching convention or Nothing when none
            ' matched.
            Return myParametres

        End Function

        ''' <summary>Retourne les paramètres d'une convention selon l'ID de la convention.</summary>
        ''' <param name="idConvention">L'identifiant de la convention.</param>
        ''' <returns>Une classe contenant les paramètres associés à l'id convention.</returns>
        Private Function ObtenirParametreSelonConvention(ByVal idConvention As Long) As Parametres Implements IParametresDAL.ObtenirParametreSelonConvention

            ' Stays Nothing when no row has this convention ID, matching the behaviour of
            ' ObtenirUnSeulParametre.
            Dim ParametresReturn As Parametres = Nothing
            Dim myOracleDataReader As OracleDataReader = Nothing
            ' Same query and filter as ObtenirUnSeulParametre, but built with
            ' CreateOracleTextCommand; the two SQL texts must be kept identical so both methods
            ' return the same object for the same convention.
            Dim prmOracleCommand As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT IDPARAMETRES, IDCONVENTION, DUREECONSERVATION, AFFICHAGEDUVOLUME, MASQUECODECLASSIFICATION, " & _
                                               "VALIDCODEAVECPLAN, GENERERTITREPLAN, MODIFPERIODESCONSERVATION, VALIDDUREEAVECCALENDRIER, " & _
                                               "SUBDUNIFORME, SUBDNOMINATIVE, SUBDSPECIFIQUE, SUBUNIFORMEMASQUE, SUBDNOMINATIVEMASQUE, " & _
                                               "SUBDSPECIFIQUEMASQUE, SUBDUNIFORMENIVEAU, SUBDNOMINATIVENIVEAU, SUBDSPECIFIQUENIVEAU, MOISDEBUTANNEEFINANCIERE, " & _
                                               "CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, TYPESAISIEDATEOUVERTURE, " & _
                                               "TYPESAISIEDATEFERMETURE, TYPESAISIEANNEEFINANCIERE, MASQUELOCALISATION, DELAIEMPRUNT, " & _
                                               "GENERERNOCONTENANT, VALIDERLOCALISATION, NBRESEGMENTS, MASQUESEQUENCE, CREELE, " & _
                                               "CREEPAR, MODIFIELE, MODIFIEPAR, MASQUENOCONTENANT, SECUR_ONUNITEADM, SECUR_ONOBJECT, SECUR_WITHCONFIDENTIALITY, SEQUENCE_SEPARATOR, " & _
                                               "MANAGECONTAINER, SECUR_ONCONVENTION, MODELTASK, SECUR_ONSTATE, ADDTASKONOBJET, " & _
                                               "AUTOLOCKTASK, VALIDMAINDOCTASK, MUSTHAVEOPENCLOSEDATE, NOCALENDRIERCONSERVATION, NOORGANISMEPUBLIC, " & _
                                               "DESCORGANISMEPUBLIC, MAXOBJSUPPR, NBROBJSUPPR, GENERERTITREPLANNIV1, GENERERTITREPLANNIV2, " & _
                                               "AUTOBUILDSENDEMAIL, ACTIVERNOSEQ_DOSSIERPHYS, ACTIVERNOSEQ_DOSSIERGID, ACTIVERNOSEQ_FICHIER, NOMBREETIQUETTESDEFAUT, " & _
                                               "MANUALRULEONOBJECT, INFORMATIONSPARDEPOT, DECLAS_CONFIDENT_ASA, DECLAS_CONFIDENT_AINA, DECLAS_CONFIDENT_SAINA, CSP_CONV, " & _
                                               "CSP_INBOXID, CSP_FORMSID, SECUR_PERMISSIVE, HIDEDENIEDOBJECTS, AUTOGENERATE_RESOLUTION_NUMBER, RESOLUTION_NUMBER_STATIC_PART, RESOLUTION_NUMBER_NB_CHARACTER, RESOLUTION_NUMBER_IS_PREFIX, RESOLUTION_NUMBER_NEXT_NUMBER, NEXTNUMPAGE_MINUTES, " & _
                                               "CSP_LANGUAGE_1, RESOLUTION_NUMBER_PROPOSEDBY, RESOLUTION_WORDING, START_TIME_AND_DURATION, MUNICIPALCOUNCIL, " & _
                                               "EXTRACT_CONTENT_FORM, LIST_MEMBERS_FORMAT, TEMPLATE_MINUTESID, TEMPLATE_RESOLUTIONID, LIST_MEMBERS_FORMAT_RESOLUTION, " & _
                                               "RESOLUTION_WORDING_MINUTES, TEMPLATE_SCHEDULEID, STYLESECTIONBOLD, STYLESECTIONUNDERLINE, STYLESECTIONITALIC, " & _
                                               "STYLESECTIONWITHFORMBOLD, STYLESECTIONWITHFORMUNDERLINE, STYLESECTIONWITHFORMITALIC, STYLEOTHERITEMBOLD, " & _
                                               "STYLEOTHERITEMUNDERLINE, STYLEOTHERITEMITALIC, NEWLINEBEFOREMASTERSECTION, DECLAS_CONFIDENT_ASA_ELEC, DECLAS_CONFIDENT_AINA_ELEC, " & _
                                               "DECLAS_CONFIDENT_SAINA_ELEC, GENERATE_SUBSECTION_BOOKMARK, HIDE_IMDFOLDER_HOMEPAGE, AUTO_LOCK_MODIFY_FILE, TEMPLATE_DIARYID, TITLEMODELMETACSP, " & _
                                               "SCHEDULEMETAVALUE, DIARYMETAVALUE, RESOMETAVALUE, PVMETAVALUE, LINERETURN_COMMENT_RESO, " & _
                                               "CONVIDGD, CREDITCERTIF_CODE, CREDITCERTIF_NEXT_NUMBER, CSP_LANGUAGE_2, TASK_NUMBER_ACTIVATE, LABEL_FOR_FIRST_LEVEL_TASK, CREDITCERTIFICATE_WORDING, " & _
                                               "CREATE_FACT_SHEET, PDFPREVIEW_FOLDERBOOKMARK, SECURITYONTASKDATES, ADD_CHILD_TASK_AFTER_DUEDATE, " & _
                                               "CLOSE_TASK_ANYTIME, MANAGE_NUMERIC_COPY, HIDE_IMDFOLDER_GM, SHOW_FORM_PREVIEW, GENERATE_PRINCIPAL_POINTS, REPONSE_COURRIEL_PREDEFINI, " & _
                                               "ENVOIE_COURRIEL_PREDEFINI, ACTIVATE_FILE_VIEWER, VALIDATECLOSINGDATEOPENPERIOD, CONVIDCSP, ACTIVATE_FILE_VIEWER_GC, ACTIVATE_TASKMODEL_METADATA, " & _
                                               "MAXLENGTHTITLEDOCPHYSIQUE , REGLEDELEGATION1, REGLEDELEGATION2, REGLEDELEGATION3, DISABLE_FILE_ADD_ON_TASK, HIDE_IMDFOLDER_SYGEDIS, OPNOSEQUENCECLASSIFICATION, OPNOSEQUENCEGLOBAL, " & _
                                               "CSP_INBOX_AFTER_NEWFORM_SAVE, CSP_FORCEVIEWINGBEFOREAPPROVAL, REGLEDELEGATION4 , SIGNATUREAUTOMATIQUE, AFFICHERDATE, AFFICHERNOMTEXTE, " & _
                                               "AFFICHAGESIGNATURE1, AFFICHAGESIGNATURE2, CLOSESUBTASKSONCOMPLETE, CalCalDatObj365ASA, " & _
                                               "CalCalDatObj365SAI, DELEGATIONGRANTPERMISSIONS, ADDATTACHMENTSINMERGEPREVIEW, " & _
                                               "PROPAGATE_PERMISSIVE_SECURITY, BLOCKEDITFORMINAPPROVAL " & _
                                               "FROM PGDOC_PARAMETRES WHERE IDCONVENTION = :dataid", Me.ConnexionOracle)

            ' Called outside the Try, so an exception from binding is not logged or wrapped and
            ' the command is not disposed.
            Me.Session.BindToTransaction(prmOracleCommand)

            ' Binds the convention ID to :dataid as Int64, the same way as the other lookups.
            OracleCommon.AddParamToCommand(prmOracleCommand, "dataid", OracleDbType.Int64, idConvention)

            Try

                ' SingleRow means only one row per convention is mapped even if the table held
                ' duplicates.
                myOracleDataReader = prmOracleCommand.ExecuteReader(CommandBehavior.SingleRow)

                ' No row leaves ParametresReturn as Nothing; no exception is raised for a missing
                ' convention.
                If myOracleDataReader.Read() Then
                    ParametresReturn = CreateParametresObjectFromDataReader(myOracleDataReader)
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)

                ' Wraps any failure, including a mapping error, in DALException named after this
                ' method, keeping the original as the inner exception.
                Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirParametreSelonConvention") + ex.Message, ex)

            Finally
                ' Same guarded close and dispose of the reader as the other methods.
                If (Not myOracleDataReader Is Nothing) AndAlso (Not myOracleDataReader.IsClosed) Then
                    myOracleDataReader.Close()
                    myOracleDataReader.Dispose()
                End If
                ' Disposes the command whether the read succeeded or failed.
                If (Not prmOracleCommand Is Nothing) Then
                    prmOracleCommand.Dispose()
                End If
            End Try

            ' Returns the mapped parameters, or Nothing when the convention has no row.
            Return ParametresReturn

        End Function

#End Region

#End Region

#End Region

    End Class
End Namespace
