' Builds and runs the SQL Server queries behind several report lists, each returning
' DossierPhysiqueReportEntity rows: a catalogue, correspondences, reminder notices and a transfer
' slip. Every method starts from a base SQL constant, appends AND clauses and parameters only for
' the filters the caller set, then appends an ORDER BY. Commands run on the class's Session
' connection after being bound through Session.BindToTransaction, and each row read is handed to a
' matching Create...FromDataReader helper along with the passed session. GetCorrespondances and
' GetAvisRelance run one query per object type and concatenate the results. Database errors are
' logged and rethrown as DALException.
Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.MssqlFacades.Reports
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Entities
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.Facades

Partial Public Class MssqlDossierPhysiqueReportEntityDAL
    Inherits MssqlObjetDAL

#Region " Fonctions de recherche"
#Region " Fonctions SQL"
    ''' <summary>
    ''' Returns the catalogue rows of one convention. Each pair of bounds forms an inclusive BETWEEN
    ''' range on a text column, applied only when neither bound is the "TOUS" sentinel. typeTri
    ''' picks the leading sort column, and the remaining columns follow as tie-breakers.
    ''' </summary>
    Public Function GetDossiersCatalographiques(ByVal osession As DALSession, _
                                   ByVal idconvention As Long, _
                                   ByVal typeTri As Long, _
                                   ByVal DeTitre As String, _
                                   ByVal ATitre As String, _
                                   ByVal DeAuteur As String, _
                                   ByVal AAuteur As String, _
                                   ByVal DeAnAcquisPubli As String, _
                                   ByVal AAnAcquisPubli As String, _
                                   ByVal DeCote As String, _
                                   ByVal ACote As String) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetDossiersCatalographiques
        ' Rows are appended in reader order, so the ORDER BY chosen below is the order of the
        ' returned list.
        Dim _list As New List(Of DossierPhysiqueReportEntity)
        Dim _cmd As New SqlClient.SqlCommand
        Dim _reader As SqlClient.SqlDataReader = Nothing
        _cmd.CommandType = CommandType.Text
        _cmd.Connection = Session.Connection

        Session.BindToTransaction(_cmd)

        _cmd.CommandText = SQLFETCHDOSSIERSCATALOGR
        _cmd.CommandTimeout = Parametres.CommandTimeOutSelect
        ' The convention filter is always present; the optional range clauses below are appended
        ' after it with AND.
        MssqlCommun.AddParamToCommand(_cmd, "IdConvention", _
                                       SqlDbType.Int, _
                                       idconvention)
        ' Both bounds must differ from "TOUS" for the range to apply; e.g. DeTitre "A" with ATitre
        ' "TOUS" drops the title filter entirely instead of giving an open-ended range from "A".
        If (DeTitre <> "TOUS" And ATitre <> "TOUS") Then
            _cmd.CommandText += " AND OBJET.TITRE BETWEEN @DeTitre AND @ATitre "
            MssqlCommun.AddParamToCommand(_cmd, "DeTitre", _
                                       SqlDbType.VarChar, _
                                       DeTitre)
            MssqlCommun.AddParamToCommand(_cmd, "ATitre", _
                                       SqlDbType.VarChar, _
                                       ATitre)
        End If
        If (DeAuteur <> "TOUS" And AAuteur <> "TOUS") Then
            ' The author bounds compare against the alias GED_INSTANCEMETADONNEE1; the year bounds
            ' use alias 2 and the cote bounds alias 3, and the sort cases below rely on the same
            ' numbering.
            _cmd.CommandText += " AND GED_INSTANCEMETADONNEE1.VALEURE BETWEEN @DeAuteur AND @AAuteur "
            MssqlCommun.AddParamToCommand(_cmd, "DeAuteur", _
                                       SqlDbType.VarChar, _
                                       DeAuteur)
            MssqlCommun.AddParamToCommand(_cmd, "AAuteur", _
                                       SqlDbType.VarChar, _
                                       AAuteur)
        End If
        ' The years are passed as VarChar, so the range is compared as text rather than as
        ' numbers.
        If (DeAnAcquisPubli <> "TOUS" And AAnAcquisPubli <> "TOUS") Then
            _cmd.CommandText += " AND GED_INSTANCEMETADONNEE2.VALEURE BETWEEN @DeAnAcquisPubli AND @AAnAcquisPubli "
            MssqlCommun.AddParamToCommand(_cmd, "DeAnAcquisPubli", _
                                       SqlDbType.VarChar, _
                                       DeAnAcquisPubli)
            MssqlCommun.AddParamToCommand(_cmd, "AAnAcquisPubli", _
                                       SqlDbType.VarChar, _
                                       AAnAcquisPubli)
        End If
        If (DeCote <> "TOUS" And ACote <> "TOUS") Then
            _cmd.CommandText += " AND GED_INSTANCEMETADONNEE3.VALEURE BETWEEN @deCote AND @aCote "
            MssqlCommun.AddParamToCommand(_cmd, "deCote", _
                                       SqlDbType.VarChar, _
                                       DeCote)
            MssqlCommun.AddParamToCommand(_cmd, "aCote", _
                                       SqlDbType.VarChar, _
                                       ACote)
        End If
        ' 1 sorts by title first, 2 by the alias 1 value, 3 by the alias 2 value, 4 by the alias 3
        ' value; any other typeTri appends no ORDER BY, leaving the row order to the server.
        Select Case (typeTri)
            Case 1
                _cmd.CommandText += " ORDER BY OBJET.TITRE, GED_INSTANCEMETADONNEE1.VALEURE, GED_INSTANCEMETADONNEE2.VALEURE, GED_INSTANCEMETADONNEE3.VALEURE "
            Case 2
                _cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE1.VALEURE, OBJET.TITRE, GED_INSTANCEMETADONNEE2.VALEURE, GED_INSTANCEMETADONNEE3.VALEURE "
            Case 3
                _cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE2.VALEURE, OBJET.TITRE, GED_INSTANCEMETADONNEE1.VALEURE, GED_INSTANCEMETADONNEE3.VALEURE "
            Case 4
                _cmd.CommandText += " ORDER BY GED_INSTANCEMETADONNEE3.VALEURE, OBJET.TITRE, GED_INSTANCEMETADONNEE1.VALEURE, GED_INSTANCEMETADONNEE2.VALEURE "
            Case Else

        End Select
        ' Execution and reading sit inside the Try so that both open and read failures are logged
        ' and wrapped; the Finally disposes the command and closes the reader on success and on
        ' failure alike.
        Try
            _reader = _cmd.ExecuteReader
            While (_reader.Read)
                _list.Add(CreateDossiersCatalographiquesFromDataReader(osession, _reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossiersCataloographiques'", ex)
            ' The new DALException keeps the original as its inner exception and appends the
            ' original message to the formatted ERRORMESSAGE text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossiersCatalographiques") & ex.Message, ex)
        Finally
            If _cmd IsNot Nothing Then _cmd.Dispose()
            If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
        End Try
        Return _list
    End Function


    ''' <summary>
    ''' Returns correspondence rows for three object types in turn and concatenates them. In task
    ''' mode (TraitementParGestionTaches True) only the ids from IdsTaches restrict each query and
    ''' every other filter argument is ignored; otherwise the convention, title, classification
    ''' code, sequence, state, copy and unit filters apply. Rows for which
    ''' CreateCorrespondancesFromDataReader returns Nothing are left out of the list.
    ''' </summary>
    Public Function GetCorrespondances(ByVal oSession As DALSession, ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long),
                                    ByVal idConvention As Long, ByVal deTitre As String, ByVal aTitre As String,
                                    ByVal deCodeClass As String, ByVal aCodeClass As String, ByVal deSeq As String, ByVal aSeq As String, ByVal etat() As String, ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long), ByVal tri As Long, ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetCorrespondances
        Dim i As Integer
        Dim _list As New List(Of DossierPhysiqueReportEntity)
        Dim _cmd As New SqlClient.SqlCommand
        Dim _reader As SqlClient.SqlDataReader = Nothing
        Dim executeCommand As Boolean
        ' The order of this array fixes the order of the blocks in the returned list.
        Dim arrayTypeTask As Integer() = {GEDObjetTypes.DocumentPhysique, GEDObjetTypes.Fichier, GEDObjetTypes.Email}
        Try

            For Each typeTask As Integer In arrayTypeTask
                executeCommand = True
                i = 0
                ' A fresh command per type is needed because parameter names such as @de, @a and
                ' @etat1 are reused on every pass and would collide on a shared command.
                _cmd = New SqlClient.SqlCommand
                _reader = Nothing

                _cmd.CommandType = Data.CommandType.Text
                _cmd.Connection = Session.Connection
                _cmd.CommandTimeout = Parametres.CommandTimeOutSelect
                Session.BindToTransaction(_cmd)

                Select Case typeTask
                    Case GEDObjetTypes.DocumentPhysique
                        _cmd.CommandText = SQLFETCHCORRESPONDANCES
                    Case GEDObjetTypes.Fichier
                        _cmd.CommandText = SQLFETCHCORRESPONDANCES_Fichier
                    Case GEDObjetTypes.Email
                        _cmd.CommandText = SQLFETCHCORRESPONDANCES_Courriel
                End Select

                If TraitementParGestionTaches Then
                    ' The ids are inlined as text into an IN clause. When GetIds yields an empty
                    ' string, executeCommand turns False and this type's query is skipped instead
                    ' of running with no id filter.
                    Dim ids As String = GetIds(IdsTaches, "-1")

                    If Not String.IsNullOrEmpty(ids) Then
                        _cmd.CommandText &= " AND OBJET1.ID in (" & ids & ")"
                    Else
                        executeCommand = False
                    End If
                Else

                    ' Outside task mode the convention is always a filter, so a query never spans
                    ' conventions.
                    _cmd.CommandText += " AND OBJET1.IDCONVENTION = @IdConvention "
                    MssqlCommun.AddParamToCommand(_cmd, "IdConvention", SqlDbType.Int, idConvention)

                    If (deTitre <> "TOUS" And aTitre <> "TOUS") Then
                        ' DocumentPhysique rows filter the title on OBJET2, while folder and mail rows
                        ' filter it on OBJET1. The unit filter and the sort follow the same split.
                        Select Case typeTask
                            Case GEDObjetTypes.DocumentPhysique
                                _cmd.CommandText += " AND OBJET2.TITRE BETWEEN @de AND @a "
                            Case GEDObjetTypes.Fichier
                                _cmd.CommandText += " AND OBJET1.TITRE BETWEEN @de AND @a "
                            Case GEDObjetTypes.Email
                                _cmd.CommandText += " AND OBJET1.TITRE BETWEEN @de AND @a "
                        End Select
                        MssqlCommun.AddParamToCommand(_cmd, "de", SqlDbType.VarChar, deTitre)
                        MssqlCommun.AddParamToCommand(_cmd, "a", SqlDbType.VarChar, aTitre)
                    End If

                    ' As with the title, both code bounds must differ from "TOUS" for the range to
                    ' apply.
                    If (deCodeClass <> "TOUS" And aCodeClass <> "TOUS") Then
                        _cmd.CommandText += " AND CODECLASSIFICATION.CODE BETWEEN @deCode AND @aCode "
                        MssqlCommun.AddParamToCommand(_cmd, "deCode", SqlDbType.VarChar, deCodeClass)
                        MssqlCommun.AddParamToCommand(_cmd, "aCode", SqlDbType.VarChar, aCodeClass)
                        ' The sequence range is only considered inside a code range. Each non-empty
                        ' sequence bound is applied on its own.
                        If deSeq <> "" Then
                            _cmd.CommandText += " AND CALENDRIER.NUMEROSEQUENCE >= @seqde "
                            MssqlCommun.AddParamToCommand(_cmd, "seqde", SqlDbType.VarChar, deSeq)
                        End If
                        If aSeq <> "" Then
                            _cmd.CommandText += " AND CALENDRIER.NUMEROSEQUENCE <= @seqa "
                            MssqlCommun.AddParamToCommand(_cmd, "seqa", SqlDbType.VarChar, aSeq)
                        End If
                    End If

                    ' Builds an OR group from the selected states. Example: etat
                    ' {"Actif","Inactif"} gives UBound 1, so the first match appends " AND
                    ' (CALENDRIER.ETAT = @etat1" with value 0 and the second appends " OR
                    ' CALENDRIER.ETAT = @etat2" with value 2; the closing parenthesis follows the
                    ' loop. Empty, Nothing and "Tous" entries are skipped without raising i.
                    For Each strEtat As String In etat
                        If (strEtat <> "" And strEtat <> Nothing And strEtat <> "Tous") Then
                            i += 1
                            If i > 1 Then
                                _cmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & i
                            ElseIf UBound(etat) > 0 Then
                                _cmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & i
                            Else
                                _cmd.CommandText &= " AND CALENDRIER.ETAT = @etat" & i
                            End If
                            ' "Actif" maps to 0, "Semi-Actif" to 1 and "Inactif" to 2.
                            If strEtat = "Actif" Then
                                MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 0)
                            ElseIf strEtat = "Semi-Actif" Then
                                MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 1)
                            ElseIf strEtat = "Inactif" Then
                                MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 2)
                            End If
                        End If
                    Next
                    ' Closes the parenthesis opened when the array has more than one element. A
                    ' one-element array such as {"Semi-Actif"} opened none, giving " AND
                    ' CALENDRIER.ETAT = @etat1" alone.
                    If i > 0 AndAlso UBound(etat) > 0 Then _cmd.CommandText &= ")"
                    ' "P" is sent as 2 and any other value except "TOUS" as 1.
                    If (exemplaire <> "TOUS") Then
                        _cmd.CommandText += " AND CALENDRIER.EXEMPLAIRE = @exemplaire "
                        If exemplaire = "P" Then
                            MssqlCommun.AddParamToCommand(_cmd, "exemplaire", SqlDbType.Int, 2)
                        Else
                            MssqlCommun.AddParamToCommand(_cmd, "exemplaire", SqlDbType.Int, 1)
                        End If
                    End If

                    ' An empty unit list means no unit filter. Example: {5, 9} appends " AND
                    ' OBJET2.IDUNITEADMINISTRATIVE IN (5,9) " for DocumentPhysique rows and the
                    ' same list on OBJET1 for the other two types.
                    If UnitAdmList.Count > 0 Then
                        Dim strUnitAdm As New StringBuilder
                        Select Case typeTask
                            Case GEDObjetTypes.DocumentPhysique
                                strUnitAdm.Append(" AND OBJET2.IDUNITEADMINISTRATIVE IN (")
                            Case GEDObjetTypes.Fichier
                                strUnitAdm.Append(" AND OBJET1.IDUNITEADMINISTRATIVE IN (")
                            Case GEDObjetTypes.Email
                                strUnitAdm.Append(" AND OBJET1.IDUNITEADMINISTRATIVE IN (")
                        End Select

                        For Each UnitAdm As Long In UnitAdmList
                            strUnitAdm.Append(UnitAdm.ToString & ",")
                        Next
                        ' Strips the comma after the last id; Count > 0 guarantees that at least
                        ' one comma is there to remove.
                        strUnitAdm.Remove(strUnitAdm.Length - 1, 1)
                        strUnitAdm.Append(") ")

                        _cmd.CommandText += strUnitAdm.ToString

                    End If

                End If

                If executeCommand Then
                    ' Results are appended in the order DocumentPhysique, Fichier, Email. Each
                    ' block is sorted on its own, so the final list is not sorted as a whole.
                    Select Case typeTask
                        Case GEDObjetTypes.DocumentPhysique
                            _cmd.CommandText += " ORDER BY OBJET2.TITRE, OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                        Case GEDObjetTypes.Fichier
                            _cmd.CommandText += " ORDER BY OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                        Case GEDObjetTypes.Email
                            _cmd.CommandText += " ORDER BY OBJET1.TITRE, WOFL_TASK.IDTASK, WOFL_TASK.idtasktype, WOFL_TASK.rank, WOFL_TASKASSIGNEDTO.CC, WOFL_TASKASSIGNEDTO.IDTASKASSIGNEDTO "
                    End Select

                    Dim dossierPhysiqueReportEntity As DossierPhysiqueReportEntity = Nothing

                    ' The reader is opened only when the block was not skipped, so a skipped type
                    ' contributes nothing to the list.
                    _reader = _cmd.ExecuteReader
                    While (_reader.Read)
                        dossierPhysiqueReportEntity = CreateCorrespondancesFromDataReader(oSession, _reader, typeTask, taskNumberActivate)
                        If dossierPhysiqueReportEntity IsNot Nothing Then
                            _list.Add(dossierPhysiqueReportEntity)
                        End If

                    End While
                End If

                ' The reader must be closed before the next type's command runs, since a
                ' SqlConnection without MARS allows only one open reader at a time.
                If _cmd IsNot Nothing Then _cmd.Dispose()
                If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
            Next
        Catch ex As Exception
            ' Errors are logged and wrapped under the name GetCorrespondancesRapport, not the
            ' method's own name, which matters when searching logs.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetCorrespondancesRapport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetCorrespondancesRapport") & ex.Message, ex)
        Finally
            ' On normal exit these objects were already released inside the loop; the IsClosed
            ' check keeps the reader from being closed twice.
            If _cmd IsNot Nothing Then _cmd.Dispose()
            If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
        End Try
        Return _list
    End Function

    ''' <summary>
    ''' Returns reminder-notice rows for the tasks in IdsTaches, looking those tasks up first when
    ''' not in task mode. One query per object type is run, all restricted to the same id list, and
    ''' rows for which CreateAvisRelanceFromDataReader returns Nothing are dropped. With no usable
    ''' ids the method returns an empty list without touching the database.
    ''' </summary>
    Public Function GetAvisRelance(ByVal osession As DALSession, _
                                   ByVal TraitementParGestionTaches As Boolean, ByVal IdsTaches As List(Of Long), _
                                   ByVal idconvention As Long, _
                                   ByVal usagerDeA As String, _
                                   ByVal IdUsager As Long, _
                                   ByVal IdUsagerFonction As Long, _
                                   ByVal typeTache As String, ByVal dateDe As Date, ByVal dateA As Date, ByVal idUniteAdm As Long, ByVal taskNumberActivate As Boolean) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetAvisRelance
        Dim _list As New List(Of DossierPhysiqueReportEntity)
        Dim _cmd As New SqlClient.SqlCommand
        Dim _reader As SqlClient.SqlDataReader = Nothing
        Dim requestIds As String = String.Empty
        Dim traitement As Boolean = False
        ' Unlike GetCorrespondances, Fichier rows come first in the returned list here.
        Dim arrayTypeTask As Integer() = {GEDObjetTypes.Fichier, GEDObjetTypes.DocumentPhysique, GEDObjetTypes.Email}


        If Not TraitementParGestionTaches Then
            ' Outside task mode the IdsTaches argument is replaced by ids found from the
            ' convention, the user and function, the task type, the date range and the de/a
            ' direction.
            IdsTaches = GetIdsTaches(idconvention, usagerDeA, IdUsager, IdUsagerFonction, typeTache, dateDe, dateA)
        End If

        If IdsTaches.Count > 0 Then
            ' The second argument is the text of Task.StatusType.Completed joined to 4 with a
            ' comma, passed to GetIds as-is. An empty id list or an empty result leaves traitement
            ' False, so no query runs.
            requestIds = GetIds(IdsTaches, Task.StatusType.Completed & "," & 4)
            If Not String.IsNullOrEmpty(requestIds) Then
                traitement = True
            End If
        End If

        If traitement Then

            Try
                For Each typeTask As Integer In arrayTypeTask
                    _cmd = New SqlClient.SqlCommand
                    _reader = Nothing

                    _cmd.CommandType = Data.CommandType.Text
                    _cmd.Connection = Session.Connection
                    Session.BindToTransaction(_cmd)
                    _cmd.CommandTimeout = Parametres.CommandTimeOutSelect

                    Select Case typeTask
                        Case GEDObjetTypes.Fichier
                            _cmd.CommandText = SQLFETCHAVIS_Fichier
                        Case GEDObjetTypes.DocumentPhysique
                            _cmd.CommandText = SQLFETCHAVIS_DocumentPhysique
                        Case GEDObjetTypes.Email
                            _cmd.CommandText = SQLFETCHAVIS_Courriel
                    End Select

                    ' The same inlined id list restricts all three queries.
                    _cmd.CommandText &= " AND OBJET1.ID in (" + requestIds + ")"


                    ' The unit filter is skipped in task mode and when idUniteAdm is 0. usagerDeA
                    ' "De" compares the unit of the SYGID_UNITEADMINISTRATIVE_de alias and "A"
                    ' that of the SYGID_UNITEADMINISTRATIVE_a alias.
                    If Not TraitementParGestionTaches And idUniteAdm <> 0 Then
                        Select Case usagerDeA
                            Case "De"
                                _cmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE_de.IDUNITEADMINISTRATIVE = @idUniteAdm "
                            Case "A"
                                _cmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE_a.IDUNITEADMINISTRATIVE = @idUniteAdm "
                        End Select
                        MssqlCommun.AddParamToCommand(_cmd, "idUniteAdm", SqlDbType.Int, idUniteAdm)
                    End If
                    ' Each sort keeps all rows of one object together and, within it, the rows of
                    ' each task in type and rank order.
                    Select Case typeTask
                        Case GEDObjetTypes.Fichier
                            _cmd.CommandText += " ORDER BY OBJET1.ID, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                        Case GEDObjetTypes.DocumentPhysique
                            _cmd.CommandText += " ORDER BY SYGID_DOCUMENTPHYSIQUE.IDDOCUMENTPHYSIQUE, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                        Case GEDObjetTypes.Email
                            _cmd.CommandText += " ORDER BY OBJET1.ID, WOFL_TASK.IDTASK, WOFL_TASK.IDTASKTYPE, WOFL_TASK.RANK "
                    End Select

                    Dim dossierPhysiqueReportEntity As DossierPhysiqueReportEntity = Nothing
                    _reader = _cmd.ExecuteReader
                    While (_reader.Read)
                        dossierPhysiqueReportEntity = CreateAvisRelanceFromDataReader(osession, _reader, typeTask, usagerDeA, taskNumberActivate)
                        If dossierPhysiqueReportEntity IsNot Nothing Then
                            _list.Add(dossierPhysiqueReportEntity)
                        End If
                    End While


                    ' Released per pass so the next type's command can open its own reader on the
                    ' same connection.
                    If _cmd IsNot Nothing Then _cmd.Dispose()
                    If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
                Next
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAvisRelance'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAvisRelance") & ex.Message, ex)
            Finally
                ' Only reached inside the traitement branch; when no query ran there is nothing to
                ' release.
                If _cmd IsNot Nothing Then _cmd.Dispose()
                If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
            End Try

        End If

        Return _list
    End Function

#End Region
#End Region

#Region "Bordereau"

    ''' <summary>
    ''' Returns the transfer-slip rows of one convention, optionally limited to a range of box
    ''' numbers, a set of states and one administrative unit, ordered by box, classification code
    ''' and sequence number. The state array and the unit id are also passed to the row builder with
    ''' each row.
    ''' </summary>
    Public Function GetBordereauTransfertCDSA(ByVal oSession As DALSession, _
                                   ByVal idconvention As Long, _
                                   ByVal deNoBoite As String, _
                                   ByVal aNoBoite As String, _
                                   ByVal etat() As String, ByVal idUniteAdm As Long, ByVal params As Parametres) As List(Of DossierPhysiqueReportEntity) Implements IDossierPhysiqueReportEntityDAL.GetBordereauTransfertCDSA
        Dim i As Integer
        Dim _list As New List(Of DossierPhysiqueReportEntity)
        Dim _cmd As New SqlClient.SqlCommand
        Dim _reader As SqlClient.SqlDataReader = Nothing
        Convention.GetConvention(idconvention, oSession)

        _cmd.CommandType = Data.CommandType.Text
        _cmd.Connection = Session.Connection
        Session.BindToTransaction(_cmd)

        _cmd.CommandText = SQLFETCHTRANSFERTDOCUMENTS
        MssqlCommun.AddParamToCommand(_cmd, "IdConvention", SqlDbType.Int, idconvention)
        ' Both box bounds must differ from "TOUS"; the bounds are sent as VarChar, so boxes are
        ' compared as text.
        If (deNoBoite <> "TOUS" And aNoBoite <> "TOUS") Then
            _cmd.CommandText += " AND SYGID_LOCALISATIONDEBASE.BOITE BETWEEN @deNoBoite AND @aNoBoite "
            MssqlCommun.AddParamToCommand(_cmd, "deNoBoite", SqlDbType.VarChar, deNoBoite)
            MssqlCommun.AddParamToCommand(_cmd, "aNoBoite", SqlDbType.VarChar, aNoBoite)
        End If
        ' Same state grouping as in GetCorrespondances: e.g. {"Tous","Actif"} has UBound 1, so the
        ' single match still opens " AND (CALENDRIER.ETAT = @etat1" and the parenthesis is closed
        ' after the loop.
        For Each strEtat As String In etat
            If (strEtat <> "" And strEtat <> Nothing And strEtat <> "Tous") Then
                i += 1
                If i > 1 Then
                    _cmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & i
                ElseIf UBound(etat) > 0 Then
                    _cmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & i
                Else
                    _cmd.CommandText &= " AND CALENDRIER.ETAT = @etat" & i
                End If
                If strEtat = "Actif" Then
                    MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 0)
                ElseIf strEtat = "Semi-Actif" Then
                    MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 1)
                ElseIf strEtat = "Inactif" Then
                    MssqlCommun.AddParamToCommand(_cmd, "etat" & i, SqlDbType.Int, 2)
                End If
            End If
        Next
        If i > 0 AndAlso UBound(etat) > 0 Then _cmd.CommandText &= ")"
        ' An idUniteAdm of 0 means no unit filter.
        If idUniteAdm <> 0 Then
            _cmd.CommandText += " AND SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE = @idUniteAdm "
            MssqlCommun.AddParamToCommand(_cmd, "idUniteAdm", SqlDbType.Int, idUniteAdm)
        End If

        ' The sort is fixed here; there is no sort argument as in the other reports.
        _cmd.CommandText += " ORDER BY SYGID_LOCALISATIONDEBASE.BOITE, CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
        Try
            _reader = _cmd.ExecuteReader
            While (_reader.Read)
                ' Each row gets the same etat, idUniteAdm and params values, forwarded unchanged
                ' to the row builder.
                _list.Add(CreateBordereauTransfertCDSAFromDataReader(oSession, _reader, etat, idUniteAdm, params))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetBordereauTransfertCDSA'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetBordereauTransfertCDSA") & ex.Message, ex)
        Finally
            If _cmd IsNot Nothing Then _cmd.Dispose()
            If _reader IsNot Nothing AndAlso Not _reader.IsClosed Then _reader.Close()
        End Try
        Return _list
    End Function


#End Region


End Class
