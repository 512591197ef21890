' Builds and runs the report queries for physical files: binder labels, iconographic files,
' deliberation minutes and bibliographic references. Each fetch method starts from a base SQL text
' and binds the command to the session's connection and transaction. It then appends one " AND
' ..." fragment per active filter with its named parameters and may add an ORDER BY. Every row is
' read through a matching Create...FromDataReader mapper into a list of
' DossierPhysiqueReportEntity. Paired from/to ranges are skipped when either bound is the literal
' "TOUS", and failures while executing or reading are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun

Imports System.Collections.Generic
Imports System.Text

Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDossierPhysiqueReportEntityDAL

#Region "Fetch"
    ''' <summary>
    ''' Returns label entries for the physical files of a convention, filtered by selection mode,
    ''' code and sequence range, state and administrative units, and sorted by classification code
    ''' then sequence. The list starts with LabelPosition filler entries, and a row can be repeated
    ''' according to m_nbrEtiquette and m_nbrVC.
    ''' </summary>
    Public Function GetDossierPhysiqueLabelBinder(ByVal oSession As DALSession,
                                     ByVal idConvention As Long, ByVal Codede As String, ByVal Codea As String,
                                     ByVal seqDe As String, ByVal seqA As String, ByVal affVolume As String, ByVal UnitAdmList As List(Of Long), ByVal selectionMult As List(Of String),
                                     ByVal Choix As String, ByVal etat() As String, ByVal LabelPosition As Integer) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueLabelBinder

        Dim l_oDossierPhysiqueReportEntitys As New List(Of DossierPhysiqueReportEntity)
        Dim l_oSqlCmd As New SqlClient.SqlCommand
        Dim l_SqlDataReader As SqlClient.SqlDataReader = Nothing
        ' Counts kept states; it numbers the @etatN parameters and decides whether a state opens
        ' the clause with AND or joins it with OR.
        Dim nbEtat As Integer
        Dim vc As Integer
        ' Set to False after the first row so the filler entries are added only once.
        Dim firstFile As Boolean = True

        l_oSqlCmd.CommandType = CommandType.Text
        ' The connection and transaction come from this instance's Session; the oSession argument
        ' is only passed on to the row mapper.
        l_oSqlCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(l_oSqlCmd)

        ' Every fragment appended below begins with AND and the ORDER BY comes last, so the base
        ' text must already end inside a WHERE clause.
        l_oSqlCmd.CommandText = SQLFETCHDOSSIERPHYSIQUE


        mssqlCommun.AddParamToCommand(l_oSqlCmd, "IdConvention", SqlDbType.Int, idConvention)


        ' Ajout du critere restriction sur la conservation
        Select Case Choix

            ' Each selected value becomes its own VarChar parameter in an IN list; three values
            ' give " AND (OBJET.ID in (@numseq1,@numseq2,@numseq3)) ". An empty selection, or a
            ' Choix other than the two handled values, adds no condition.
            Case "No Sequentiel"

                If selectionMult.Count > 0 Then
                    Dim sbNumSeq As StringBuilder
                    sbNumSeq = New StringBuilder

                    sbNumSeq.Append(" AND (OBJET.ID in (")
                    Dim str As String
                    Dim nbNumSeq As Integer = 0
                    For Each str In selectionMult
                        nbNumSeq += 1
                        sbNumSeq.Append("@numseq" & nbNumSeq & ",")
                        mssqlCommun.AddParamToCommand(l_oSqlCmd, "numseq" & nbNumSeq, SqlDbType.VarChar, str.ToString())
                    Next
                    ' Drops the trailing comma left by the loop.
                    sbNumSeq.Remove(sbNumSeq.Length - 1, 1)
                    sbNumSeq.Append(")) ")

                    l_oSqlCmd.CommandText += sbNumSeq.ToString
                End If
            ' Each entry holds a code, a space, then an optional sequence, and becomes one
            ' parenthesized group; the groups are joined with OR.
            Case "Code Classification"

                If selectionMult.Count > 0 Then
                    Dim sbClassification As StringBuilder
                    sbClassification = New StringBuilder
                    sbClassification.Append(" AND (")
                    Dim nbSpace As Integer
                    Dim nbClassif As Integer = 0
                    Dim strClassif, strSequence As String
                    For Each strCodeAndSequence As String In selectionMult
                        nbClassif += 1
                        ' "A10 005" splits into code "A10" and sequence "005" and yields
                        ' (CODECLASSIFICATION.CODE = @classif1 AND CALENDRIER.NUMEROSEQUENCE =
                        ' @seqclassif1); "A10 " leaves an empty sequence and yields the IS Null
                        ' test instead.
                        nbSpace = strCodeAndSequence.IndexOf(" ")
                        strClassif = Trim(strCodeAndSequence.Substring(0, nbSpace))
                        strSequence = Trim(strCodeAndSequence.Substring(nbSpace + 1))
                        sbClassification.Append(" (CODECLASSIFICATION.CODE = @classif" & nbClassif)
                        mssqlCommun.AddParamToCommand(l_oSqlCmd, "classif" & nbClassif, SqlDbType.VarChar, strClassif)
                        ' When the space is the first character the code part is empty and no
                        ' sequence test is added, so the group compares the code only.
                        If nbSpace > 0 Then
                            If strSequence = "" Then
                                sbClassification.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")
                            Else
                                sbClassification.Append(" AND CALENDRIER.NUMEROSEQUENCE = @seqclassif" & nbClassif)
                                mssqlCommun.AddParamToCommand(l_oSqlCmd, "seqclassif" & nbClassif, SqlDbType.VarChar, strSequence)
                            End If
                        End If
                        sbClassification.Append(") OR ")
                    Next
                    ' Each group ended with ") OR "; removing the last four characters strips " OR
                    ' " but keeps the group's ")", and the next Append closes the outer
                    ' parenthesis opened after AND.
                    sbClassification.Remove(sbClassification.Length - 4, 4)
                    sbClassification.Append(")")

                    l_oSqlCmd.CommandText += sbClassification.ToString()
                End If

        End Select

        Dim l_codeDe As String
        Dim l_codeA As String
        ' With both codes given and at least one sequence, code and sequence are concatenated and
        ' compared as one string. For example, Codede "A10", seqDe "005", Codea "A20" and seqA ""
        ' give BETWEEN 'A10005' AND 'A20', with both ends included.
        If Codede <> "TOUS" And Codea <> "TOUS" And (seqDe <> "" Or seqA <> "") Then
            l_codeDe = Codede & seqDe
            l_codeA = Codea & seqA

            l_oSqlCmd.CommandText &= " AND CODECLASSIFICATION.CODE + CALENDRIER.NUMEROSEQUENCE BETWEEN @de AND @a"
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "de", SqlDbType.VarChar, l_codeDe)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "a", SqlDbType.VarChar, l_codeA)
        Else

            ' Both codes given without any sequence: only the code range applies.
            If Codede <> "TOUS" And Codea <> "TOUS" Then

                l_oSqlCmd.CommandText &= " AND CODECLASSIFICATION.CODE BETWEEN @de AND @a"
                mssqlCommun.AddParamToCommand(l_oSqlCmd, "de", SqlDbType.VarChar, Codede)
                mssqlCommun.AddParamToCommand(l_oSqlCmd, "a", SqlDbType.VarChar, Codea)
            Else

                ' Each sequence bound is applied on its own; a missing bound adds no condition.
                If seqDe <> "" Then
                    l_oSqlCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE >= @seqde"
                    mssqlCommun.AddParamToCommand(l_oSqlCmd, "seqde", SqlDbType.VarChar, seqDe)
                End If
                If seqA <> "" Then
                    l_oSqlCmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE <= @seqa"
                    mssqlCommun.AddParamToCommand(l_oSqlCmd, "seqa", SqlDbType.VarChar, seqA)
                End If

            End If

        End If

        'Si TOUS je ne ramene pas sauf si c est null
        For Each stateSearch As String In etat

            ' Empty and "Tous" entries are skipped without advancing the counter, so the parameter
            ' numbers stay consecutive over the kept states.
            If stateSearch <> "" And stateSearch <> Nothing And stateSearch <> "Tous" Then

                nbEtat += 1
                ' Every later kept state is joined with OR inside the same parenthesis.
                If nbEtat > 1 Then
                    l_oSqlCmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & nbEtat

                Else
                    ' The first kept state starts the clause with AND and opens a parenthesis,
                    ' which is closed after the loop.
                    l_oSqlCmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & nbEtat
                End If

                ' State labels map to stored codes: Actif 0, Semi-Actif 1, Inactif 2.
                ' {"Tous","Actif","Inactif"} produces " AND (CALENDRIER.ETAT = @etat1 OR
                ' CALENDRIER.ETAT = @etat2)" with values 0 and 2.
                If stateSearch = "Actif" Then

                    mssqlCommun.AddParamToCommand(l_oSqlCmd, "etat" & nbEtat, SqlDbType.Int, 0)

                ElseIf stateSearch = "Semi-Actif" Then

                    mssqlCommun.AddParamToCommand(l_oSqlCmd, "etat" & nbEtat, SqlDbType.Int, 1)

                ElseIf stateSearch = "Inactif" Then

                    mssqlCommun.AddParamToCommand(l_oSqlCmd, "etat" & nbEtat, SqlDbType.Int, 2)

                End If

            End If
        Next
        ' The parenthesis is closed only when a kept state opened it; with no kept state, no state
        ' filter is applied.
        If nbEtat > 0 Then
            l_oSqlCmd.CommandText &= ")"
        End If

        'UnityAdm
        If UnitAdmList.Count > 0 Then
            Dim sbUnityAdm As StringBuilder
            sbUnityAdm = New StringBuilder

            ' Ids are written into the SQL as literal numbers rather than parameters; {3, 7} gives
            ' " AND OBJET.IDUNITEADMINISTRATIVE IN (3,7)". An empty list adds no unit filter.
            sbUnityAdm.Append(" AND OBJET.IDUNITEADMINISTRATIVE IN (")
            For Each l As Long In UnitAdmList
                sbUnityAdm.Append(l.ToString() & ",")
            Next
            ' Drops the trailing comma after the last id.
            sbUnityAdm.Remove(sbUnityAdm.Length - 1, 1)
            sbUnityAdm.Append(")")

            l_oSqlCmd.CommandText += sbUnityAdm.ToString()
        End If

        'Trier par code de classif et numero sequence
        l_oSqlCmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE"

        Try
            ' Only execution and reading sit inside the Try, so only their failures are logged and
            ' wrapped.
            l_SqlDataReader = l_oSqlCmd.ExecuteReader()

            While l_SqlDataReader.Read
                ' Before the first row only, LabelPosition entries are built from that row with
                ' the True flag and zero counts, so the real labels start after that many
                ' positions. A LabelPosition of 0 or less adds none, and an empty result adds
                ' nothing at all.
                If firstFile Then
                    For vc = 1 To LabelPosition
                        l_oDossierPhysiqueReportEntitys.Add(CreateDossierPhysiqueFromDataReader(oSession, l_SqlDataReader, affVolume, "", "", "", True, 0, 0))
                    Next
                    firstFile = False
                End If

                ' Each row gives one entry with count 1, plus one more for every (label, VC) pair
                ' over 1..m_nbrEtiquette by 1..m_nbrVC except (1,1), which the first entry stands
                ' for. With 2 and 3 the row gives 6 entries; with m_nbrEtiquette 0 it gives only
                ' the first.
                l_oDossierPhysiqueReportEntitys.Add(CreateDossierPhysiqueFromDataReader(oSession, l_SqlDataReader, affVolume, "", "", "", False, 1, 0))
                For nbEtiquette As Integer = 1 To m_nbrEtiquette
                    For nbVCGlobal As Integer = 1 To m_nbrVC
                        If Not (nbEtiquette = 1 And nbVCGlobal = 1) Then
                            l_oDossierPhysiqueReportEntitys.Add(CreateDossierPhysiqueFromDataReader(oSession, l_SqlDataReader, affVolume, "", "", "", False, nbVCGlobal, 0))
                        End If
                    Next
                Next
                ' Resets the repeat counts to 0 and 1 after each row, so a later row repeats only
                ' if these fields change again before its loops run.
                m_nbrEtiquette = 0
                m_nbrVC = 1
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueLabelBinder'", ex)
            ' The message is ERRORMESSAGE formatted with the method name, followed by the original
            ' exception text, which is also kept as the inner exception.
            Throw New DALException(String.Format(MssqlDossierPhysiqueReportEntityDAL.ERRORMESSAGE, "GetDossierPhysiqueLabelBinder") & ex.Message, ex)
        Finally
            ' Runs on success and on failure: the command is disposed, and the reader is closed if
            ' it was opened.
            If Not (l_oSqlCmd Is Nothing) Then
                l_oSqlCmd.Dispose()
            End If

            If Not (l_SqlDataReader Is Nothing) Then
                If Not l_SqlDataReader.IsClosed Then
                    l_SqlDataReader.Close()
                End If
            End If
        End Try

        ' When no row matches, the list is empty, not Nothing.
        Return l_oDossierPhysiqueReportEntitys

    End Function

    ''' <summary>
    ''' Returns the iconographic files of a convention, optionally limited to a cote range on
    ''' metadata instance 1 and to administrative units. Each row is mapped by
    ''' CreateDossiersIconographiquesFromDataReader, and no ORDER BY is appended here.
    ''' </summary>
    Function GetDossiersIconographiques(ByVal osession As DALSession, ByVal idconvention As Long, ByVal deCote As String, ByVal aCote As String, ByVal UnitAdmList As List(Of Long)) As List(Of GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDossierPhysiqueReportEntityDAL.GetDossiersIconographiques

        Dim l_oDossierPhysiqueReportEntity As New List(Of DossierPhysiqueReportEntity)
        Dim l_oSqlCmd As New SqlClient.SqlCommand
        Dim l_SqlDataReader As SqlClient.SqlDataReader = Nothing

        l_oSqlCmd.CommandType = CommandType.Text
        l_oSqlCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(l_oSqlCmd)


        l_oSqlCmd.CommandText = SQLFETCHDOSSIERSICONOGR
        l_oSqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect

        mssqlCommun.AddParamToCommand(l_oSqlCmd, "IdConvention", SqlDbType.Int, idconvention)

        'Ajout du test sur le critère cote de
        If deCote <> "TOUS" And aCote <> "TOUS" Then

            ' Both bounds must differ from "TOUS"; if only one does, the whole range is dropped
            ' rather than left open on one side.
            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @deCote AND @aCote "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deCote", SqlDbType.VarChar, deCote)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aCote", SqlDbType.VarChar, aCote)

        End If

        'UnityAdm
        If UnitAdmList.Count > 0 Then
            Dim sbUnityAdm As StringBuilder
            sbUnityAdm = New StringBuilder

            ' Same literal id list as in the label query; an empty list means no unit filter.
            sbUnityAdm.Append(" AND OBJET.IDUNITEADMINISTRATIVE IN (")
            For Each l As Long In UnitAdmList
                sbUnityAdm.Append(l.ToString() & ",")
            Next
            sbUnityAdm.Remove(sbUnityAdm.Length - 1, 1)
            sbUnityAdm.Append(")")

            l_oSqlCmd.CommandText += sbUnityAdm.ToString()
        End If

        Try

            l_SqlDataReader = l_oSqlCmd.ExecuteReader()

            While l_SqlDataReader.Read
                l_oDossierPhysiqueReportEntity.Add(CreateDossiersIconographiquesFromDataReader(osession, l_SqlDataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersIconographiques'", ex)
            Throw New DALException(String.Format(MssqlDossierPhysiqueReportEntityDAL.ERRORMESSAGE, "GetDossiersIconographiques") & ex.Message, ex)
        Finally
            If Not (l_oSqlCmd Is Nothing) Then
                l_oSqlCmd.Dispose()
            End If

            If Not (l_SqlDataReader Is Nothing) Then
                If Not l_SqlDataReader.IsClosed Then
                    l_SqlDataReader.Close()
                End If
            End If
        End Try

        Return l_oDossierPhysiqueReportEntity

    End Function
    ''' <summary>
    ''' Returns the deliberation minutes of a convention, filtered by up to six independent from/to
    ''' ranges and sorted by the tri code. Each row is mapped by
    ''' CreateDossiersDeliberationProcesVerbauxFromDataReader.
    ''' </summary>
    Function GetDossiersDeliberationProcesVerbaux(ByVal osession As DALSession, ByVal idconvention As Long,
                                         ByVal deUA As String, ByVal aUA As String, ByVal deCote As String, ByVal aCote As String, ByVal deAvis As String, ByVal aAvis As String, ByVal deDescripteur As String, ByVal aDescripteur As String,
                                         ByVal deDateDeliberation As String, ByVal aDateDeliberation As String, ByVal deIdentificateur As String, ByVal aIdentificateur As String, ByVal tri As Long) As List(Of GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDossierPhysiqueReportEntityDAL.GetDossiersDeliberationProcesVerbaux

        Dim l_oDossierPhysiqueReportEntity As New List(Of DossierPhysiqueReportEntity)
        Dim l_oSqlCmd As New SqlClient.SqlCommand
        Dim l_SqlDataReader As SqlClient.SqlDataReader = Nothing

        l_oSqlCmd.CommandType = CommandType.Text
        l_oSqlCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(l_oSqlCmd)

        l_oSqlCmd.CommandText = SQLFETCHDOSSIERPROCESVERBAUX
        l_oSqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect

        mssqlCommun.AddParamToCommand(l_oSqlCmd, "IdConvention", SqlDbType.Int, idconvention)

        'Ajout du test sur le critère de
        If deUA <> "TOUS" And aUA <> "TOUS" Then

            ' Unit codes are compared as text, so "A10" falls before "A2" in the range.
            l_oSqlCmd.CommandText &= " AND SYGID_UNITEADMINISTRATIVE.CODE BETWEEN @deUA AND @aUA "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deUA", SqlDbType.VarChar, deUA)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aUA", SqlDbType.VarChar, aUA)

        End If

        'Ajout du test sur le critère cote de
        If deCote <> "TOUS" And aCote <> "TOUS" Then

            ' Each metadata criterion targets its own numbered GED_INSTANCEMETADONNEE alias: cote
            ' 1, avis 2, descripteur 3, identificateur 4 and date of deliberation 5.
            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @deCote AND @aCote "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deCote", SqlDbType.VarChar, deCote)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aCote", SqlDbType.VarChar, aCote)

        End If

        'Ajout du test sur le critère avis
        If deAvis <> "TOUS" And aAvis <> "TOUS" Then

            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN @deAvis AND @aAvis "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deAvis", SqlDbType.VarChar, deAvis)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aAvis", SqlDbType.VarChar, aAvis)

        End If

        'Ajout du test sur le critère descripteur
        If deDescripteur <> "TOUS" And aDescripteur <> "TOUS" Then

            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE3.VALEURE BETWEEN @deDescripteur AND @aDescripteur "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deDescripteur", SqlDbType.VarChar, deDescripteur)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aDescripteur", SqlDbType.VarChar, aDescripteur)

        End If

        'Ajout du test sur le critère date délibération
        If deDateDeliberation <> "TOUS" And aDateDeliberation <> "TOUS" Then

            ' Date bounds are bound as VarChar like every other range here.
            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE5.VALEURE BETWEEN @deDateDeliberation AND @aDateDeliberation "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deDateDeliberation", SqlDbType.VarChar, deDateDeliberation)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aDateDeliberation", SqlDbType.VarChar, aDateDeliberation)

        End If

        'Ajout du test sur le critère identificateur
        If deIdentificateur <> "TOUS" And aIdentificateur <> "TOUS" Then

            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE4.VALEURE BETWEEN @deIdentificateur AND @aIdentificateur "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deIdentificateur", SqlDbType.VarChar, deIdentificateur)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aIdentificateur", SqlDbType.VarChar, aIdentificateur)

        End If

        'permet de trier
        If tri = 1 Then
            ' tri 1 sorts by deliberation date and tri 2 by unit code then date; any other value
            ' appends no ORDER BY.
            l_oSqlCmd.CommandText &= " order by DATEDELIBERATION "
        ElseIf tri = 2 Then
            l_oSqlCmd.CommandText &= " order by SYGID_UNITEADMINISTRATIVE.CODE, DATEDELIBERATION "
        End If

        Try

            l_SqlDataReader = l_oSqlCmd.ExecuteReader()

            While l_SqlDataReader.Read
                l_oDossierPhysiqueReportEntity.Add(CreateDossiersDeliberationProcesVerbauxFromDataReader(osession, l_SqlDataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersDeliberationProcesVerbaux'", ex)
            Throw New DALException(String.Format(MssqlDossierPhysiqueReportEntityDAL.ERRORMESSAGE, "GetDossiersDeliberationProcesVerbaux") & ex.Message, ex)
        Finally
            If Not (l_oSqlCmd Is Nothing) Then
                l_oSqlCmd.Dispose()
            End If

            If Not (l_SqlDataReader Is Nothing) Then
                If Not l_SqlDataReader.IsClosed Then
                    l_SqlDataReader.Close()
                End If
            End If
        End Try

        Return l_oDossierPhysiqueReportEntity

    End Function
    ''' <summary>
    ''' Returns the bibliographic references of a convention, filtered by author, title and
    ''' bibliographic address ranges, with an ordering chosen by typeTri. Each row is mapped by
    ''' CreateReferencesBibliographiquesFromDataReader.
    ''' </summary>
    Function GetReferencesBibliographiques(ByVal osession As DALSession, ByVal idconvention As Long, ByVal typeTri As Long, ByVal deAuteur As String, ByVal aAuteur As String, ByVal DeTitre As String, ByVal ATitre As String,
                                   ByVal DeAdrBiblio As String, ByVal AAdrBiblio As String) As List(Of GALMEZA.Weldarex.AlroTo.GED.DossierPhysiqueReportEntity) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDossierPhysiqueReportEntityDAL.GetReferencesBibliographiques

        Dim l_oDossierPhysiqueReportEntity As New List(Of DossierPhysiqueReportEntity)
        Dim l_oSqlCmd As New SqlClient.SqlCommand
        Dim l_SqlDataReader As SqlClient.SqlDataReader = Nothing

        l_oSqlCmd.CommandType = CommandType.Text
        l_oSqlCmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(l_oSqlCmd)

        l_oSqlCmd.CommandText = SQLFETCHREFBIBLIO
        l_oSqlCmd.CommandTimeout = Parametres.CommandTimeOutSelect

        mssqlCommun.AddParamToCommand(l_oSqlCmd, "IdConvention", SqlDbType.Int, idconvention)

        'Ajout du test sur le critère auteur
        If deAuteur <> "TOUS" And aAuteur <> "TOUS" Then

            ' The author comes from metadata instance 1 and the address from instance 2; the title
            ' is read from OBJET directly.
            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @deAuteur AND @aAuteur "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deAuteur", SqlDbType.VarChar, deAuteur)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aAuteur", SqlDbType.VarChar, aAuteur)

        End If

        'Ajout du test sur le critère de
        If DeTitre <> "TOUS" And ATitre <> "TOUS" Then

            l_oSqlCmd.CommandText &= " AND OBJET.TITRE BETWEEN @deTitre AND @aTitre "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deTitre", SqlDbType.VarChar, DeTitre)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aTitre", SqlDbType.VarChar, ATitre)

        End If

        'Ajout du test sur le critère de
        If DeAdrBiblio <> "TOUS" And AAdrBiblio <> "TOUS" Then

            l_oSqlCmd.CommandText &= " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN @deAdrBiblio AND @aAdrBiblio "
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "deAdrBiblio", SqlDbType.VarChar, DeAdrBiblio)
            mssqlCommun.AddParamToCommand(l_oSqlCmd, "aAdrBiblio", SqlDbType.VarChar, AAdrBiblio)

        End If


        ' Each ordering puts the chosen field first and uses the other two as tie-breakers: 1
        ' author, 2 title, 3 address. Any other value appends no ORDER BY.
        Select Case typeTri

            Case 1
                l_oSqlCmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE1.VALEURE, OBJET.TITRE, GED_INSTANCEMETADONNEE2.VALEURE "
            Case 2
                l_oSqlCmd.CommandText += " ORDER BY OBJET.TITRE, GED_INSTANCEMETADONNEE1.VALEURE, GED_INSTANCEMETADONNEE2.VALEURE "
            Case 3
                l_oSqlCmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE2.VALEURE, OBJET.TITRE, GED_INSTANCEMETADONNEE1.VALEURE "
            Case Else

        End Select

        Try

            l_SqlDataReader = l_oSqlCmd.ExecuteReader()

            While l_SqlDataReader.Read
                l_oDossierPhysiqueReportEntity.Add(CreateReferencesBibliographiquesFromDataReader(osession, l_SqlDataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetReferencesBibliographiques'", ex)
            Throw New DALException(String.Format(MssqlDossierPhysiqueReportEntityDAL.ERRORMESSAGE, "GetReferencesBibliographiques") & ex.Message, ex)
        Finally
            If Not (l_oSqlCmd Is Nothing) Then
                l_oSqlCmd.Dispose()
            End If

            If Not (l_SqlDataReader Is Nothing) Then
                If Not l_SqlDataReader.IsClosed Then
                    l_SqlDataReader.Close()
                End If
            End If
        End Try

        Return l_oDossierPhysiqueReportEntity

    End Function

#End Region

End Class
