' Builds and runs parameterized Oracle queries that fetch physical dossier rows for the report
' list and for label printing, and turns each row into DossierPhysiqueReportEntity objects. Both
' methods start from the shared base SQL bound to a convention id, append optional filter clauses
' with matching named parameters (ranges, states, dates, administrative units, selections), add an
' ORDER BY, then read rows through CreateDossierPhysiqueFromDataReader. The label method also
' repeats rows: it adds padding entries from the first row and extra copies driven by the
' m_nbrEtiquette and m_nbrVC instance fields, which it resets after each row. Errors are logged
' and rethrown as DALException, and the reader and command are released in Finally.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Domain

Imports Oracle.DataAccess.Client

Partial Public Class OracleDossierPhysiqueReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueReportEntityDAL

    ''' <summary>
    ''' One logger shared by all instances of the class, used to log query failures before they are
    ''' wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger

#Region "Constantes"

#End Region
    ''' <summary>
    ''' Instance state read as the inner loop bound when labels are repeated per row; the label
    ''' method resets it to 1 after every row, so each row starts from the same value.
    ''' </summary>
    Private m_nbrVC As Integer = 1

#Region "Récupération des dossiers physique pour la liste des dossiers physique de la fenêtre rapport"

    ''' <summary>
    ''' Returns the report list for one convention, filtered by title or classification range,
    ''' states, copy type, opening dates and administrative units, and ordered by tri.
    ''' </summary>
    Private Function GetDossierPhysiqueListeRapport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String, ByVal de As String, ByVal a As String, ByVal seqDe As String, ByVal seqA As String, ByVal etat() As String, ByVal exemplaire As String, ByVal dateOuvDe As Date, ByVal dateOuvA As Date, ByVal UnitAdmList As List(Of Long), ByVal tri As Long) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueListeRapport
        Dim retour As New List(Of DossierPhysiqueReportEntity)
        Dim oCmd As New OracleCommand
        Dim oReader As OracleDataReader = Nothing
        Dim j As Integer

        oCmd.CommandType = CommandType.Text
        ' The command runs on Session's connection and is enlisted in its transaction; the
        ' oSession argument is only forwarded to the row builder.
        oCmd.Connection = Session.Connection
        Session.BindToTransaction(oCmd)

        ' Every clause appended below begins with AND or OR, so the base text must already end
        ' inside a WHERE clause that uses :IdConvention.
        oCmd.CommandText = SQLFETCHDOSSIERPHYSIQUE

        AddParamToCommand(oCmd, "IdConvention", OracleDbType.Int64, idConvention)

        ' "TOUS" in either bound turns the range off. For "Alpha" the range applies to the title,
        ' case-insensitively, and the sequence bounds are ignored.
        If de <> "TOUS" And a <> "TOUS" And typeRapport = "Alpha" Then
            oCmd.CommandText &= " and UPPER(objet.titre) between UPPER(:de) and UPPER(:a)"
            AddParamToCommand(oCmd, "de", OracleDbType.Varchar2, de)
            AddParamToCommand(oCmd, "a", OracleDbType.Varchar2, a)
        ElseIf de <> "TOUS" And a <> "TOUS" And typeRapport = "Num" Then
            ' For "Num" the range applies to the classification code. The optional sequence bounds
            ' are added only in this branch and compare text, so "10" sorts before "9".
            oCmd.CommandText &= " and UPPER(CODECLASSIFICATION.CODE) between UPPER(:de) and UPPER(:a)"
            AddParamToCommand(oCmd, "de", OracleDbType.Varchar2, de)
            AddParamToCommand(oCmd, "a", OracleDbType.Varchar2, a)

            'Ajout du critère de recherche de No séquentiel s'il est valorisé
            If seqDe <> "" Then
                oCmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                AddParamToCommand(oCmd, "seqde", OracleDbType.Varchar2, seqDe)
            End If
            If seqA <> "" Then
                oCmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                AddParamToCommand(oCmd, "seqa", OracleDbType.Varchar2, seqA)
            End If

        End If

        ' Empty, Nothing and "Tous" entries are skipped without advancing j, so placeholder
        ' numbers stay consecutive. The first accepted state opens a parenthesis, each later one
        ' adds an OR term, and the parenthesis is closed after the loop. etat must not be
        ' Nothing.
        For Each etatString As String In etat
            If etatString <> "" And etatString <> Nothing And etatString <> "Tous" Then
                j = j + 1
                If j > 1 Then
                    oCmd.CommandText &= " OR CALENDRIER.ETAT = :etat" & j
                Else
                    oCmd.CommandText &= " AND (CALENDRIER.ETAT = :etat" & j
                End If

                ' State labels map to stored codes: Actif 0, Semi-Actif 1, Inactif 2.
                If etatString = "Actif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 0)
                ElseIf etatString = "Semi-Actif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 1)
                ElseIf etatString = "Inactif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 2)
                End If


            End If
        Next
        If j > 0 Then
            oCmd.CommandText &= ")"
        End If
        ' Any value other than "TOUS" filters on copy type: "P" binds 2, and every other value
        ' binds 1.
        If exemplaire <> "TOUS" Then
            oCmd.CommandText &= " and Calendrier.Exemplaire = :exemplaire"
            If exemplaire = "P" Then
                AddParamToCommand(oCmd, "exemplaire", OracleDbType.Int16, 2)
            Else
                AddParamToCommand(oCmd, "exemplaire", OracleDbType.Int16, 1)
            End If
        End If
        ' An unset Date equals Nothing (its default value), so both opening bounds must be given;
        ' one bound alone adds no filter.
        If dateOuvDe <> Nothing And dateOuvA <> Nothing Then
            oCmd.CommandText &= " and SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE between :dateOuvDe and :dateOuvA"
            AddParamToCommand(oCmd, "dateOuvDe", OracleDbType.Date, dateOuvDe)
            AddParamToCommand(oCmd, "dateOuvA", OracleDbType.Date, dateOuvA)
        End If

        ' An empty list adds no restriction; otherwise the text from GetStringUnitAdmGrantRead is
        ' appended as is, built against OBJET.IDUNITEADMINISTRATIVE.
        If UnitAdmList.Count > 0 Then
            oCmd.CommandText &= GetStringUnitAdmGrantRead(UnitAdmList, "OBJET.IDUNITEADMINISTRATIVE")
        End If

        ' 1 sorts by title, 2 by code then sequence, 3 by opening date; any other value leaves the
        ' order to the database.
        Select Case tri
            Case 1
                oCmd.CommandText &= " ORDER BY OBJET.TITRE "
            Case 2
                oCmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
            Case 3
                oCmd.CommandText &= " ORDER BY SYGID_DOSSIERPHYSIQUE.DATEOUVERTURE "
        End Select

        Try
            oReader = oCmd.ExecuteReader

            While oReader.Read
                ' The report list passes empty display options, False and zeros, so each row
                ' yields exactly one entity.
                retour.Add(CreateDossierPhysiqueFromDataReader(oSession, oReader, "", "", "", "", False, 0, 0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListeRapport'", ex)
            ' The message is ERRORMESSAGE formatted with the method name, followed by the original
            ' message, and the original exception is kept as the inner one.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListeRapport") & ex.Message, ex)

        Finally
            ' Runs on success and on failure, so the reader and command are released even when the
            ' DALException is thrown.
            If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try
        Return retour
    End Function
#End Region

#Region "Récupération des dossiers dans le choix des étiquettes"
    ''' <summary>
    ''' Récupérer la liste des dossiers physique pour l'impression des étiquettes
    ''' </summary>
    ''' <param name="idConvention">Id de la convention</param>
    ''' <param name="deCode">Code de la classification de début</param>
    ''' <param name="aCode">Code de la classification de fin</param>
    ''' <param name="seqDe">No de séquentiel de début</param>
    ''' <param name="seqA">No de séquentiel de fin</param>
    ''' <param name="dateCreationDe">Date de création des dossiers de début</param>
    ''' <param name="dateCreationA">Date de création des dossiers de fin</param>
    ''' <param name="dateModificationDe">Date de modification des dossiers de début</param>
    ''' <param name="dateModificationA">Date de modification des dossiers de fin</param>
    ''' <returns>la liste des dossiers physique pour l'impression des étiquettes</returns>
    Private Function GetDossierPhysiqueLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal deCode As String, ByVal aCode As String, ByVal seqDe As String, ByVal seqA As String, _
    ByVal dateCreationDe As Date, ByVal dateCreationA As Date, ByVal dateModificationDe As Date, ByVal dateModificationA As Date, ByVal affVolume As String, ByVal affTitrePlan As String, ByVal affTitrePlanNiv1 As String, ByVal affTitrePlanNiv2 As String, ByVal LabelPosition As Integer, ByVal UnitAdmList As List(Of Long), ByVal selectionMult As List(Of String), ByVal choix As String, ByVal AnneeDossierRepetitif As Integer, ByVal etat() As String, ByVal sortColumn As String) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossierPhysiqueLabel
        ' Result list, filled in read order, including any padding entries placed at its head.
        Dim retour As New List(Of DossierPhysiqueReportEntity)
        Dim oCmd As New OracleCommand
        Dim oReader As OracleDataReader = Nothing
        ' Marks the first row read, the only one that produces the LabelPosition padding entries.
        Dim bFirst As Boolean = True
        ' j first counts accepted states and is then reused as a loop counter while rows are read;
        ' i holds the space index and then the inner loop counter.
        Dim j, i As Integer
        Dim sBuilder As Text.StringBuilder

        oCmd.CommandType = CommandType.Text
        oCmd.Connection = Session.Connection
        Session.BindToTransaction(oCmd)

        oCmd.CommandText = SQLFETCHDOSSIERPHYSIQUE

        AddParamToCommand(oCmd, "IdConvention", OracleDbType.Int64, idConvention)

        'Vérifie si les listes "sélection multiple" existent
        'Modif v 3.2 : Retourner l'ordre initiale des étiquettes dans la vignette "Choix des étiquettes pour impression"
        Select Case choix
            ' Each selected id becomes its own Varchar2 placeholder; two entries give " AND
            ' (OBJET.ID in (:id1,:id2)) ". An empty selection adds nothing.
            Case "No Sequentiel"
                If selectionMult.Count > 0 Then
                    Dim strListId As New Text.StringBuilder
                    Dim idIndex As Integer = 0

                    'Ajout de la liste des valeurs
                    strListId.Append(" AND (OBJET.ID in (")
                    For Each itemListeSelectionMult As String In selectionMult
                        idIndex += 1
                        strListId.Append(":id" & idIndex & ",")
                        AddParamToCommand(oCmd, "id" & idIndex, OracleDbType.Varchar2, itemListeSelectionMult.ToString())
                    Next
                    ' Drops the comma left after the last placeholder before the list is closed.
                    strListId.Remove(strListId.Length - 1, 1)
                    strListId.Append(")) ")

                    'Ajout du critère de recherche à la requête SQL
                    oCmd.CommandText &= strListId.ToString

                End If

            ' Each entry becomes one bracketed code-and-sequence group, and the groups are joined
            ' by OR inside one AND (...).
            Case "Code Classification"

                If selectionMult.Count > 0 Then
                    Dim codeIndex As Integer = 0
                    sBuilder = New Text.StringBuilder
                    sBuilder.Append(" AND (")

                    ' Parcourir la liste des "sélection multiple" afin de retrouver le "Code Class et Numéro de séquence"
                    'Modif v 3.2 : Retourner l'ordre initiale des étiquettes dans la vignette "Choix des étiquettes pour impression"
                    For Each itemListeSelectionMultiple As String In selectionMult
                        'Prendre le Code Class
                        Dim strCodeClass As String
                        'Prendre le No de séquence 
                        Dim strNoSequence As String

                        ' Splits at the first space: "A12 007" gives code "A12" and sequence
                        ' "007"; "B3 " gives code "B3" and an empty sequence.
                        i = itemListeSelectionMultiple.IndexOf(" ")
                        strCodeClass = Trim(itemListeSelectionMultiple.Substring(0, i))
                        strNoSequence = Trim((itemListeSelectionMultiple.Substring(i + 1)))

                        codeIndex += 1
                        sBuilder.Append(" (CODECLASSIFICATION.CODE = :codeclass" & codeIndex)
                        AddParamToCommand(oCmd, "codeclass" & codeIndex, OracleDbType.Varchar2, strCodeClass)

                        ' A sequence condition is added only when text precedes the space; an
                        ' empty sequence matches rows whose sequence is null.
                        If i > 0 Then
                            If strNoSequence = "" Then
                                sBuilder.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")

                            Else
                                sBuilder.Append(" AND CALENDRIER.NUMEROSEQUENCE = :noseq" & codeIndex)
                                AddParamToCommand(oCmd, "noseq" & codeIndex, OracleDbType.Varchar2, strNoSequence)

                            End If

                        End If

                        ' Each group ends with ") OR "; after the loop the last four characters "
                        ' OR " are removed, keeping that group's ")", and one more ")" closes the
                        ' AND.
                        sBuilder.Append(") OR ")

                    Next

                    ' Supprimer le dernier "OR"
                    sBuilder.Remove(sBuilder.Length - 4, 4)

                    ' Ajouter la dernière parenthèse
                    sBuilder.Append(")")

                    ' Ajout du filtre sur le CodeClass à la requête SQL
                    oCmd.CommandText = oCmd.CommandText & sBuilder.ToString

                End If

        End Select


        Dim De, A As String
        ' With both codes set and any sequence bound given, code and sequence are compared as one
        ' string: deCode "A1", seqDe "05", aCode "A3", seqA "" give BETWEEN "A105" AND "A3".
        If deCode <> "TOUS" And aCode <> "TOUS" And (seqDe <> "" Or seqA <> "") Then
            De = deCode & seqDe
            A = aCode & seqA
            oCmd.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) || UPPER(CALENDRIER.NUMEROSEQUENCE) BETWEEN UPPER(:de) AND UPPER(:a)"
            AddParamToCommand(oCmd, "de", OracleDbType.Varchar2, De)
            AddParamToCommand(oCmd, "a", OracleDbType.Varchar2, A)
        ElseIf deCode <> "TOUS" And aCode <> "TOUS" Then
            oCmd.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) BETWEEN UPPER(:de) AND UPPER(:a)"
            AddParamToCommand(oCmd, "de", OracleDbType.Varchar2, deCode)
            AddParamToCommand(oCmd, "a", OracleDbType.Varchar2, aCode)
        ElseIf seqDe <> "" Or seqA <> "" Then
            If seqDe <> "" Then
                oCmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                AddParamToCommand(oCmd, "seqde", OracleDbType.Varchar2, seqDe)
            End If
            If seqA <> "" Then
                oCmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                AddParamToCommand(oCmd, "seqa", OracleDbType.Varchar2, seqA)
            End If

        End If

        ' Same state handling as in the report list: skipped entries do not advance j, the first
        ' accepted state opens "AND (", and later ones add OR terms.
        For Each etatString As String In etat
            If etatString <> "" And etatString <> Nothing And etatString <> "Tous" Then
                j = j + 1
                If j > 1 Then
                    oCmd.CommandText &= " OR CALENDRIER.ETAT = :etat" & j
                Else
                    oCmd.CommandText &= " AND (CALENDRIER.ETAT = :etat" & j
                End If

                If etatString = "Actif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 0)
                ElseIf etatString = "Semi-Actif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 1)
                ElseIf etatString = "Inactif" Then
                    AddParamToCommand(oCmd, "etat" & j, OracleDbType.Int16, 2)
                End If


            End If
        Next
        If j > 0 Then
            oCmd.CommandText &= ")"
        End If

        'COMPLETE SQL STATEMENT
        If dateCreationDe <> Nothing And dateCreationA <> Nothing Then
            oCmd.CommandText &= " and OBJET.CREELE between :dateCreationDe and :dateCreationA"
            AddParamToCommand(oCmd, "dateCreationDe", OracleDbType.Date, dateCreationDe)
            AddParamToCommand(oCmd, "dateCreationA", OracleDbType.Date, dateCreationA.AddDays(1))
        End If
        If dateModificationDe <> Nothing And dateModificationA <> Nothing Then
            oCmd.CommandText &= " and OBJET.MODIFIELE between :dateModificationDe and :dateModificationA"
            AddParamToCommand(oCmd, "dateModificationDe", OracleDbType.Date, dateModificationDe)
            AddParamToCommand(oCmd, "dateModificationA", OracleDbType.Date, dateModificationA.AddDays(1))
        End If
        If UnitAdmList.Count > 0 Then
            oCmd.CommandText &= GetStringUnitAdmGrantRead(UnitAdmList, "OBJET.IDUNITEADMINISTRATIVE")
        End If

        '[Tri]
        If sortColumn = "Classification" Then
            oCmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE, SYGID_DOSSIERPHYSIQUE.VOLUME, OBJET.ID"
        ElseIf sortColumn = "NoSeq" Then
            oCmd.CommandText &= " ORDER BY OBJET.ID"
        ElseIf sortColumn = "Titre" Then
            ' The generic_m_ai linguistic sort ignores accents and case, so accented and plain
            ' titles interleave.
            oCmd.CommandText &= " ORDER BY NLSSORT(UPPER(OBJET.TITRE),'nls_sort = generic_m_ai'), OBJET.ID"
        Else
            oCmd.CommandText &= " ORDER BY SYGID_UNITEADMINISTRATIVE.CODE, OBJET.ID"
        End If

        Try
            oReader = oCmd.ExecuteReader

            While oReader.Read
                ' Only on the first row, LabelPosition extra entries built from it with True and 0
                ' go to the head of the list; zero or a negative value adds none.
                If bFirst Then
                    Dim nb As Integer = LabelPosition
                    For j = 1 To nb
                        retour.Add(CreateDossierPhysiqueFromDataReader(oSession, oReader, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, True, 0, AnneeDossierRepetitif))
                    Next
                    bFirst = False
                End If

                'Manage Titre et VC
                retour.Add(CreateDossierPhysiqueFromDataReader(oSession, oReader, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, False, 1, AnneeDossierRepetitif))

                ' Runs m_nbrEtiquette × m_nbrVC combinations and skips (1,1), which the entry just
                ' above already added. With 2 and 3, five more entries follow with i = 2,3,1,2,3,
                ' six per row; with 0 none are added.
                For j = 1 To m_nbrEtiquette
                    For i = 1 To m_nbrVC
                        If Not j = 1 Or Not i = 1 Then
                            retour.Add(CreateDossierPhysiqueFromDataReader(oSession, oReader, affVolume, affTitrePlan, affTitrePlanNiv1, affTitrePlanNiv2, False, i, AnneeDossierRepetitif))
                        End If
                    Next
                Next
                'Liberer les nbrEtiquette
                m_nbrEtiquette = 0
                ' Both counters return to their base values (0 and 1) after every row, so repeats
                ' for one row never carry over to the next.
                m_nbrVC = 1

            End While
        Catch ex As Exception
            ' Failures are logged and wrapped the same way as in the report list, under the name
            ' 'GetDossierPhysiqueLabelReport'.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueLabelReport'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueLabelReport") & ex.Message, ex)

        Finally
            If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
                oReader.Close()
                oReader.Dispose()
            End If
            If Not oCmd Is Nothing Then
                oCmd.Dispose()
            End If
        End Try
        ' Entries are returned in query order, after any padding entries, with each row's repeats
        ' kept next to it.
        Return retour
    End Function

#End Region

End Class
