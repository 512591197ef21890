' Builds and runs a query for the virtual folders of one convention (OBJET rows of TYPE 3 or 13
' not marked deleted), and turns each result row into a DossierVirtuelReportEntity for label
' printing. GetDossierVirtuelLabel starts from a fixed SELECT and appends an optional
' multi-selection filter, then an optional code and sequence range, and always ends with an ORDER
' BY. It then reads the rows through CreateDossierVirtuelFromDataReader. The command runs on the
' DAL session's connection and is bound to its transaction.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Public Class MssqlDossierVirtuelReportEntityDAL : Inherits MssqlObjetDAL : Implements IDossierVirtuelReportEntityDAL

    ' erreur
    Private Const ERRORMESSAGE As String = "The following exception has been thrown " + _
                                           "while attempting to execute the '{0}' command " + _
                                           "on the Mssql data source: "
    ''' <summary>
    ''' Column order matters: CreateDossierVirtuelFromDataReader reads ordinals 0 to 8 by position.
    ''' The LEFT JOIN lets CODECLASSIFICATION.CODE be NULL. The trailing space lets appended clauses
    ''' follow directly.
    ''' </summary>
    Private Const SQLFETCHDOSSIERVIRTUEL As String = _
     " SELECT" & vbTab & "CONVENTION.CODE, OBJET.TITRE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE, OBJET.ID," & _
     "        CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION " & _
     "FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID" & _
     "        INNER JOIN DOSSIER ON OBJET.ID = DOSSIER.OBJETID" & _
     "        INNER JOIN CALENDRIER ON DOSSIER.OBJETID = CALENDRIER.IDOBJET" & _
     "        LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
     "WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND (OBJET.TYPE = 3 OR OBJET.TYPE = 13) AND OBJET.SUPPRIME <> 'O' "

    ''' <summary>
    ''' Shared by all instances and used only to log query failures before they are rethrown.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger
    ''' <summary>
    ''' Récupartion des dossiers virtuels 
    ''' </summary>
    ''' <param name="oSession">Objet de session en cours</param>
    ''' <param name="idConvention">identifiant de l’élément convention auquel est associée l’étiquette</param>
    ''' <param name="Choix">Choix de generation etiquette "Code Classification" ou "Numero sequence"</param>
    ''' <param name="deCode">Code classification source du premier code classification à traiter </param>
    ''' <param name="aCode">Code classification source du dernier code classification à traiter</param>
    ''' <param name="seqDe">Numéro de séquence du premier dossier virtuel à traiter</param>
    ''' <param name="seqA">Numéro de séquence du dernier dossier virtuel à traiter</param>
    ''' <param name="selectionMult">liste des dossiers virtuels sélectionnés</param>
    ''' <param name="LabelPosition">Ccordonnee [1..10] de la position de la première étiquette sur la page A4</param>
    ''' <returns>le dataset </returns>
    Public Function GetDossierVirtuelLabel(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idConvention As Long,
    ByVal Choix As String, ByVal deCode As String, ByVal aCode As String, ByVal seqDe As String, ByVal seqA As String, ByVal selectionMult As List(Of String), LabelPosition As Integer) As List(Of DossierVirtuelReportEntity) Implements IDossierVirtuelReportEntityDAL.GetDossierVirtuelLabel
        Dim objDossierVirtuelList As New List(Of DossierVirtuelReportEntity)
        Dim objCommand As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim EmptyLine As Boolean = True

        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.Session.Connection
        ' Binding the command to the session's transaction lets it run inside a transaction
        ' already open on that connection.
        Me.Session.BindToTransaction(objCommand)
        objCommand.CommandText = SQLFETCHDOSSIERVIRTUEL
        ' Add the parameters.
        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.Int, idConvention)
        ' Only "No Sequentiel" and "Code Classification" add a selection filter; any other value
        ' leaves the selection unfiltered.
        Select Case Choix
            Case "No Sequentiel"
                Dim idObjets As StringBuilder
                ' An empty selection adds no clause. selectionMult must not be Nothing because
                ' Count is read.
                If selectionMult.Count > 0 Then
                    idObjets = New StringBuilder()
                    idObjets.Append(" AND (OBJET.ID in (")
                    Dim index As Integer = 0
                    For Each id As String In selectionMult
                        ' One parameter is added per id. Two ids give " AND (OBJET.ID in
                        ' (@id0,@id1)) " once the trailing comma is removed below.
                        idObjets.Append("@id" & index & ",")
                        MssqlCommun.AddParamToCommand(objCommand, "id" & index, SqlDbType.VarChar, id.ToString)
                        index += 1
                    Next
                    idObjets.Remove(idObjets.Length - 1, 1)
                    idObjets.Append(")) ")
                    objCommand.CommandText = objCommand.CommandText & idObjets.ToString()
                End If
            Case "Code Classification"
                If selectionMult.Count > 0 Then
                    Dim cci As StringBuilder = New StringBuilder
                    cci.Append(" AND (")
                    Dim codeClass As String
                    Dim index As Integer = 0
                    For Each ci As String In selectionMult
                        ' Each entry is split at its first space. "A 12" gives code "A" and
                        ' sequence "12". "A" gives the code alone. "A " gives code "A" with an
                        ' empty sequence, which matches a NULL sequence.
                        Dim pos As Integer = ci.IndexOf(" ")
                        codeClass = Trim(If(pos >= 0, ci.Substring(0, pos), ci))
                        Dim noSequence As String = If(pos >= 0, Trim(ci.Substring(pos + 1)), "")
                        cci.Append(" (CODECLASSIFICATION.CODE = ")
                        cci.Append("@cc" & index)
                        MssqlCommun.AddParamToCommand(objCommand, "cc" & index, SqlDbType.VarChar, codeClass)
                        ' With a leading space (pos = 0) the code is empty and the text after the
                        ' space is ignored, so only the code condition is added.
                        If pos > 0 Then
                            If noSequence = "" Then
                                cci.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")
                            Else
                                cci.Append(" AND CALENDRIER.NUMEROSEQUENCE = @seq" & index)
                                MssqlCommun.AddParamToCommand(objCommand, "seq" & index, SqlDbType.VarChar, noSequence)
                            End If
                        End If
                        ' Every term ends in ") OR ". Removing the last four characters strips the
                        ' final " OR ", and the appended ")" closes the " AND (" group. For
                        ' example, "A 1" and "B" give " AND ( (CODECLASSIFICATION.CODE = @cc0 AND
                        ' CALENDRIER.NUMEROSEQUENCE = @seq0) OR  (CODECLASSIFICATION.CODE =
                        ' @cc1))".
                        cci.Append(") OR ")
                        index += 1
                    Next
                    cci.Remove(cci.Length - 4, 4)
                    cci.Append(")")
                    objCommand.CommandText = objCommand.CommandText & cci.ToString()
                End If
        End Select
        ' Add code filter if specified
        If deCode <> "TOUS" And aCode <> "TOUS" And (seqDe <> "" Or seqA <> "") Then
            ' "TOUS" means no code bound. When both code bounds and a sequence bound are set, each
            ' bound is code plus sequence; for example, deCode "A" and seqDe "3" give "A3". The
            ' database compares this with the concatenated column values.
            Dim de As String = deCode & seqDe
            Dim a As String = aCode & seqA
            objCommand.CommandText = objCommand.CommandText & " AND CODECLASSIFICATION.CODE + CALENDRIER.NUMEROSEQUENCE BETWEEN @de AND @a"
            MssqlCommun.AddParamToCommand(objCommand, "de", SqlDbType.VarChar, de)
            MssqlCommun.AddParamToCommand(objCommand, "a", SqlDbType.VarChar, a)
        ElseIf deCode <> "TOUS" And aCode <> "TOUS" Then
            'filtre code seulement
            objCommand.CommandText = objCommand.CommandText & " AND CODECLASSIFICATION.CODE BETWEEN @de AND @a"
            ' This is a code-only range. Rows whose code is NULL from the outer join cannot
            ' satisfy BETWEEN and drop out.
            MssqlCommun.AddParamToCommand(objCommand, "de", SqlDbType.VarChar, deCode)
            MssqlCommun.AddParamToCommand(objCommand, "a", SqlDbType.VarChar, aCode)

        ElseIf seqDe <> "" Or seqA <> "" Then
            'filtre sequence seulement
            If seqA <> "" Then
                ' With no upper sequence bound, only a lower bound is applied. An empty seqDe is
                ' still bound and used as the lower limit.
                objCommand.CommandText = objCommand.CommandText & " and CALENDRIER.NUMEROSEQUENCE BETWEEN @seqde and @seqa"
                MssqlCommun.AddParamToCommand(objCommand, "seqa", SqlDbType.VarChar, seqA)
            Else
                objCommand.CommandText = objCommand.CommandText & " and CALENDRIER.NUMEROSEQUENCE >= @seqde"
            End If
            MssqlCommun.AddParamToCommand(objCommand, "seqde", SqlDbType.VarChar, seqDe)
        End If

        ' Ordering by code then sequence fixes the order in which labels fill the page.
        objCommand.CommandText = objCommand.CommandText & " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE"

        ' Fetch the data and create the appropriated DossierVirtuelReportEntity instances
        Try
            reader = objCommand.ExecuteReader()
            Dim i As Integer
            While reader.Read()
                ' The padding is done once, just before the first real row. LabelPosition blank
                ' entities make printing start at a later slot. For example, LabelPosition 3 and 5
                ' rows give 8 entries, with the first 3 blank. Zero or a negative value adds none,
                ' and no rows means no padding at all.
                If EmptyLine Then
                    For i = 1 To LabelPosition
                        objDossierVirtuelList.Add(CreateDossierVirtuelFromDataReader(oSession, reader, True))
                    Next
                    EmptyLine = False
                End If
                objDossierVirtuelList.Add(CreateDossierVirtuelFromDataReader(oSession, reader, False))
            End While
        Catch ex As Exception
            ' The failure is logged, then rethrown as a DALException that names the method,
            ' carries the original message and keeps the exception as inner.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierVirtuelLabel'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierVirtuelLabel") & ex.Message, ex)
        Finally
            ' This cleanup runs on both the success and failure paths, so a reader left open by an
            ' exception is closed.
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        ' An empty list is returned when nothing matches.
        Return objDossierVirtuelList
    End Function

    ''' <summary>
    ''' Creation de l''element de liste
    ''' </summary>
    ''' <param name="oSession">Objet de session</param>
    ''' <param name="objReader">Reader</param>
    Private Function CreateDossierVirtuelFromDataReader(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef objReader As SqlDataReader, ByVal EmptyLine As Boolean) As DossierVirtuelReportEntity
        ' Builds one entity from the reader's current row. When EmptyLine is True it builds a
        ' blank placeholder and reads no columns.
        Dim dossiervirtuelentity As New DossierVirtuelReportEntity()

        With objReader
            ' Every entity, blank or not, carries the caller's session.
            dossiervirtuelentity.OSession = oSession
            Dim IdConvention As Long
            Dim IdSubdUniforme As Long
            Dim IdSubNom As Long
            Dim IdSubdSpe As Long
            If EmptyLine = False Then
                ' NULL text columns leave the entity's default values. Text is passed through
                ' BaseDAL.EncodeString.
                If Not .IsDBNull(0) Then dossiervirtuelentity.Convention = BaseDAL.EncodeString(.GetString(0))
                If Not .IsDBNull(1) Then dossiervirtuelentity.TitreDossier = BaseDAL.EncodeString(.GetString(1))
                If Not .IsDBNull(2) Then dossiervirtuelentity.CodeClass = BaseDAL.EncodeString(.GetString(2))
                ' A space is prefixed to the sequence, so "12" becomes " 12". That spaced value is
                ' also what FormaterCodeClassComplet receives.
                If Not .IsDBNull(3) Then dossiervirtuelentity.NumeroSequence = " " & BaseDAL.EncodeString(.GetString(3))
                ' OBJET.ID is read without a NULL check.
                dossiervirtuelentity.ID = .GetInt64(4)
                ' Subdivision and convention ids stay 0 when their columns are NULL.
                If Not .IsDBNull(5) Then IdSubdUniforme = .GetInt64(5)
                If Not .IsDBNull(6) Then IdSubNom = .GetInt64(6)
                If Not .IsDBNull(7) Then IdSubdSpe = .GetInt64(7)
                If Not .IsDBNull(8) Then IdConvention = .GetInt64(8)
                ' The full code is formatted from the code, the subdivision ids, the convention id
                ' and the spaced sequence. This uses the DAL's own Session, not the oSession
                ' parameter.
                dossiervirtuelentity.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(dossiervirtuelentity.CodeClass,
                                                                                                          IdSubdUniforme, IdSubNom, IdSubdSpe, IdConvention, dossiervirtuelentity.NumeroSequence, Session)
            Else
                ' Blank placeholders get empty strings and keep the default ID and full code, so
                ' they print as empty labels.
                dossiervirtuelentity.Convention = String.Empty
                dossiervirtuelentity.TitreDossier = String.Empty
                dossiervirtuelentity.CodeClass = String.Empty
                dossiervirtuelentity.NumeroSequence = String.Empty
            End If
        End With

        Return dossiervirtuelentity
    End Function

End Class
