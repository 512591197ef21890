' Loads label rows for the virtual folders of one convention. GetDossierVirtuelLabel starts from a
' base query and appends bind-parameter filters: an optional multi-selection by object id or by
' classification code and sequence, then an optional code/sequence range. It runs the query
' ordered by code and sequence and maps each row through CreateDossierVirtuelFromDataReader.
' Before the first real row it inserts LabelPosition blank entries, so results begin at that label
' offset. Failures are logged and rethrown as DALException.
Imports System.Text
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleDossierVirtuelReportEntityDAL
    Inherits OracleObjetDAL
    Implements IDossierVirtuelReportEntityDAL

#Region "Members Attributes"
    Private m_nbreEtiquette As Integer
    ''' <summary>
    ''' Formatted with the command name; the inner exception message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

#End Region

#Region "SQL commands"


    ''' <summary>
    ''' Selects objects of type 3 or 13 that are not marked 'O' in SUPPRIME, for the :IdConvention
    ''' convention. The outer join on CODECLASSIFICATION keeps folders with no classification code,
    ''' which then have a null code column. CreateDossierVirtuelFromDataReader reads these nine
    ''' columns by position, so their order must stay as written.
    ''' </summary>
    Private Const SQLFETCHDOSSIERVIRTUEL As String = " SELECT	CONVENTION.CODE, " & _
    "OBJET.TITRE, " & _
    "CODECLASSIFICATION.CODE, " & _
    "CALENDRIER.NUMEROSEQUENCE, " & _
    "OBJET.ID, " & _
    "       CALENDRIER.IDSUBDUNIFORME, " & _
    "CALENDRIER.IDSUBDNOMINATIVE, " & _
    "CALENDRIER.IDSUBDSPECIFIQUE, " & _
    "OBJET.IDCONVENTION " & _
    "FROM	OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID " & _
    "       INNER JOIN DOSSIER ON OBJET.ID = DOSSIER.OBJETID " & _
    "       INNER JOIN CALENDRIER ON DOSSIER.OBJETID = CALENDRIER.IDOBJET " & _
    "       LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID " & _
    "WHERE	OBJET.IDCONVENTION = :IdConvention AND (OBJET.TYPE = 3 OR OBJET.TYPE = 13) AND OBJET.SUPPRIME <> 'O' "
#End Region

#Region "DAO Methods"

    Private Shared m_logger As Logger = LoggingManager.GetLogger
    ''' <summary>
    ''' The command uses the session's connection and joins its current transaction. All user values
    ''' are passed as bind parameters, and every filter is appended to the WHERE clause before ORDER
    ''' BY.
    ''' </summary>
    Private Function GetDossierVirtuelLabel(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal choix As String,
            ByVal deCode As String,
            ByVal aCode As String,
            ByVal seqDe As String,
            ByVal seqA As String,
            ByVal selectionMult As List(Of String),
            LabelPosition As Integer) As List(Of DossierVirtuelReportEntity) Implements IDossierVirtuelReportEntityDAL.GetDossierVirtuelLabel
        Dim lstOfDossierVirtuelReportEntity As New List(Of DossierVirtuelReportEntity)
        Dim cmd As New OracleCommand
        Dim objReader As OracleDataReader = Nothing
        Dim firstline As Boolean = True
        Dim i As Integer

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.Session.Connection
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHDOSSIERVIRTUEL

        AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        Select Case choix
            ' "No Sequentiel" turns each selected id into its own bind variable. Ids "12" and "15"
            ' give " AND (OBJET.ID in (:seqid0,:seqid1)) " once the trailing comma is removed. An
            ' empty selection, or any other choix value, adds no selection filter.
            Case "No Sequentiel"
                If selectionMult.Count > 0 Then
                    Dim seqSelected As New StringBuilder
                    Dim paramIndex As Integer = 0

                    seqSelected.Append(" AND (OBJET.ID in (")
                    For Each id As String In selectionMult
                        seqSelected.Append(":seqid" & paramIndex.ToString & ",")
                        AddParamToCommand(cmd, "seqid" & paramIndex.ToString, OracleDbType.Varchar2, id)
                        paramIndex += 1
                    Next
                    seqSelected.Remove(seqSelected.Length - 1, 1)
                    seqSelected.Append(")) ")

                    cmd.CommandText &= seqSelected.ToString
                End If

            Case "Code Classification"
                If selectionMult.Count > 0 Then
                    Dim dcSelected As New StringBuilder
                    Dim paramIndex As Integer = 0

                    dcSelected.Append(" AND (")
                    For Each dc As String In selectionMult
                        ' Each entry is split at its first space into a code and a sequence. "A100
                        ' 2" becomes (CODECLASSIFICATION.CODE = :cc0 AND CALENDRIER.NUMEROSEQUENCE
                        ' = :ns0). An empty remainder matches a null sequence instead. The
                        ' sequence condition is added only when the space is past the first
                        ' character.
                        Dim index As Integer = dc.IndexOf(" ")
                        Dim codeClass As String = Trim(dc.Substring(0, index))
                        Dim noSequence As String = Trim(dc.Substring(index + 1))

                        dcSelected.Append(" (CODECLASSIFICATION.CODE = :cc" & paramIndex.ToString)
                        AddParamToCommand(cmd, "cc" & paramIndex.ToString, OracleDbType.Varchar2, codeClass)
                        If index > 0 Then
                            If noSequence = String.Empty Then
                                dcSelected.Append(" AND CALENDRIER.NUMEROSEQUENCE IS Null ")
                            Else
                                dcSelected.Append(" AND CALENDRIER.NUMEROSEQUENCE = :ns" & paramIndex.ToString)
                                AddParamToCommand(cmd, "ns" & paramIndex.ToString, OracleDbType.Varchar2, noSequence)
                            End If
                        End If
                        dcSelected.Append(") OR ")
                        paramIndex += 1
                    Next

                    ' Removes the last " OR " (four characters) before closing the parenthesis.
                    dcSelected.Remove(dcSelected.Length - 4, 4)
                    dcSelected.Append(")")

                    cmd.CommandText &= dcSelected.ToString
                End If
        End Select

        ' "TOUS" in either code means no code bound. With both codes and at least one sequence
        ' bound, the upper-cased code and sequence joined together are compared. For example, "A1"
        ' + "3" through "B2" + "" gives BETWEEN "A13" AND "B2". With both codes and no sequence,
        ' only the code is ranged. Otherwise each non-empty sequence bound is applied on its own.
        If deCode <> "TOUS" And aCode <> "TOUS" And (seqDe <> "" Or seqA <> "") Then
            Dim de As String = deCode & seqDe
            Dim a As String = aCode & seqA
            cmd.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) || UPPER(CALENDRIER.NUMEROSEQUENCE) BETWEEN UPPER(:de) AND UPPER(:a)"
            AddParamToCommand(cmd, "de", OracleDbType.Varchar2, de)
            AddParamToCommand(cmd, "a", OracleDbType.Varchar2, a)
        ElseIf deCode <> "TOUS" And aCode <> "TOUS" Then
            cmd.CommandText &= " AND UPPER(CODECLASSIFICATION.CODE) BETWEEN UPPER(:de) AND UPPER(:a)"
            AddParamToCommand(cmd, "de", OracleDbType.Varchar2, deCode)
            AddParamToCommand(cmd, "a", OracleDbType.Varchar2, aCode)
        ElseIf seqDe <> "" Or seqA <> "" Then
            If seqDe <> "" Then
                cmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) >= UPPER(:seqde)"
                AddParamToCommand(cmd, "seqde", OracleDbType.Varchar2, seqDe)
            End If
            If seqA <> "" Then
                cmd.CommandText &= " and UPPER(CALENDRIER.NUMEROSEQUENCE) <= UPPER(:seqa)"
                AddParamToCommand(cmd, "seqa", OracleDbType.Varchar2, seqA)
            End If
        End If


        cmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE"

        Try
            objReader = cmd.ExecuteReader()

            While objReader.Read()

                ' Blank entries are added only once, before the first real row, and only when the
                ' query returns at least one row. LabelPosition 3 with two rows yields five
                ' entries, the first three blank. A value of 0 or less adds none.
                If firstline Then
                    For i = 1 To LabelPosition
                        lstOfDossierVirtuelReportEntity.Add(CreateDossierVirtuelFromDataReader(oSession, objReader, True))
                    Next
                    firstline = False
                End If

                lstOfDossierVirtuelReportEntity.Add(CreateDossierVirtuelFromDataReader(oSession, objReader, False))

            End While

        Catch ex As Exception
            ' The log and the exception both name the command 'GetDossierVirtuelLabelReport'.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierVirtuelLabelReport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierVirtuelLabelReport") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only if it is still open. The command is disposed
            ' in every case.
            If (objReader IsNot Nothing) Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return lstOfDossierVirtuelReportEntity
    End Function
#End Region

#Region "Internal Functions"

    ''' <summary>
    ''' Creates a DossierVirtuelReportEntity instance from the contents of the current
    ''' IDataReader record.
    ''' </summary>
    ''' <param name="objReader">A reference to an instance of IDataReader from which the data will be
    ''' copied to the DossierVirtuelReportEntity instance.</param>
    ''' <returns>An instance of DossierVirtuelReportEntity</returns>
    Private Function CreateDossierVirtuelFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal EmptyLine As Boolean) As DossierVirtuelReportEntity
        ' When EmptyLine is set, the row's values are ignored. The text fields become empty
        ' strings, while ID and CalendrierCodeClassComplet keep their defaults.
        Dim oDossierVirtuelReportEntity As New DossierVirtuelReportEntity

        ' Obtenir des références pour des raisons de lisibilité
        With objReader

            oDossierVirtuelReportEntity.OSession = oSession

            If Not EmptyLine Then

                If Not .IsDBNull(0) Then
                    oDossierVirtuelReportEntity.Convention = BaseDAL.EncodeString(.GetString(0))
                End If

                If Not .IsDBNull(1) Then
                    oDossierVirtuelReportEntity.TitreDossier = BaseDAL.EncodeString(.GetString(1))
                End If

                If Not .IsDBNull(2) Then
                    oDossierVirtuelReportEntity.CodeClass = BaseDAL.EncodeString(.GetString(2))
                End If

                If Not .IsDBNull(3) Then
                    ' The sequence number is stored with a leading space, and that spaced value is
                    ' also what FormaterCodeClassComplet receives below.
                    oDossierVirtuelReportEntity.NumeroSequence = " " & BaseDAL.EncodeString(.GetString(3))
                End If

                ' Unlike the other columns, ID is read without a null check.
                oDossierVirtuelReportEntity.ID = .GetInt64(4)

                Dim sp1 As Long, sp2 As Long, sp6 As Long, convention As Long
                If Not .IsDBNull(5) Then
                    sp1 = .GetInt64(5)
                End If

                If Not .IsDBNull(6) Then
                    sp2 = .GetInt64(6)
                End If

                If Not .IsDBNull(7) Then
                    sp6 = .GetInt64(7)
                End If
                If Not .IsDBNull(8) Then
                    convention = .GetInt64(8)
                End If

                ' Null subdivision and convention columns reach this call as 0. The call uses the
                ' class's Session property, not the oSession argument.
                oDossierVirtuelReportEntity.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(oDossierVirtuelReportEntity.CodeClass, sp1, sp2, sp6, convention, oDossierVirtuelReportEntity.NumeroSequence, Session)
            Else
                oDossierVirtuelReportEntity.Convention = String.Empty
                oDossierVirtuelReportEntity.TitreDossier = String.Empty
                oDossierVirtuelReportEntity.CodeClass = String.Empty
                oDossierVirtuelReportEntity.NumeroSequence = String.Empty

            End If


        End With

        Return oDossierVirtuelReportEntity

    End Function


#End Region

End Class
