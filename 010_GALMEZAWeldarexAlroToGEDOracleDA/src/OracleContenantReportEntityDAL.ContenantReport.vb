' Builds and runs one Oracle query that returns the containers of a convention for a report,
' filtered by an optional code range, by administrative units and by selected states. The command
' text is assembled in two passes: first the summary query, then the detailed query appended to
' it. Each pass adds its own convention parameter, range condition, unit restriction and state
' list. After both passes, a sort chosen by report type is added, the command runs on the
' session's connection, and each row becomes an entity through CreateContenantFromDataReader.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Logger

Partial Public Class OracleContenantReportEntityDAL
    Inherits GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL.OracleObjetDAL
    Implements IContenantReportEntityDAL

    ''' <summary>
    ''' Shared by all instances; used only to record a query failure before it is rethrown.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region " Private members "

    Private lstTypeDocument As String() = {}
    Private lstResponsable As String() = {}
    Private lstVide As String() = {}

#Region "Common Sql Strings"

#End Region

#End Region


#Region "IContenantReportEntityDAL Implementation"

    ''' <summary>
    ''' Gets a list of contenant based on filter parameters
    ''' </summary>
    ''' <param name="oSession">The DALSession object.</param>
    ''' <param name="idConvention">The object's convention identifier.</param>
    ''' <param name="typeRapport">The report type.</param>
    ''' <param name="de">The lower bound of the filtered range.</param>
    ''' <param name="a">The upper bound of the filtered range.</param>
    ''' <param name="etat">The selected states.</param>
    ''' <param name="unitAdmList">The object's unit administrative.</param>
    ''' <returns> List of contenant </returns>
    Public Function GetContenantReport(ByVal oSession As DALSession, ByVal idConvention As Long, ByVal typeRapport As String, ByVal de As String, ByVal a As String, ByVal etat As String(), ByVal unitAdmList As List(Of Long)) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContenantReport

        Dim Filtered As New List(Of ContenantReportEntity)
        Dim cmd As OracleCommand = New OracleCommand
        Dim reader As OracleDataReader = Nothing
        ' Order matters: "S" must run first because it assigns CommandText, while "D" appends to
        ' it.
        Dim Typecontenu() As String = {"S", "D"} '"S:Sommaire" --- "D:Détaillé"

        cmd.CommandType = CommandType.Text
        cmd.Connection = CType(Session.Connection, OracleConnection)
        Session.BindToTransaction(cmd)

        For Each Dispatch As String In Typecontenu
            Select Case Dispatch
                Case "S"
                    cmd.CommandText = SQLFETCHCONTENANTContSomm
                    OracleCommon.AddParamToCommand(cmd, "IdConvention1", OracleDbType.Int64, idConvention)

                    ' The range applies only when both bounds are given; if either is "TOUS", no
                    ' range condition is added. Matching is case-insensitive through UPPER and
                    ' uses string order, so with de "C100" and a "C200" the code "C1500" also
                    ' matches, since "C15" sorts between "C10" and "C20".
                    If de <> "TOUS" And a <> "TOUS" Then
                        Select Case typeRapport
                            Case "Contenant"
                                cmd.CommandText += " and UPPER(SYGID_CONTENANT.NOCONTENANT) between UPPER(:de1) and UPPER(:a1) "
                            Case "Adresse"
                                cmd.CommandText += " and UPPER(SYGID_LOCALISATIONETENDUE.CODE) between UPPER(:de1) and UPPER(:a1) "
                            Case "Unité Administrative"
                                cmd.CommandText += " and UPPER(SYGID_UNITEADMINISTRATIVE2.CODE) between UPPER(:de1) and UPPER(:a1) "
                            Case "Dépôt"
                                cmd.CommandText += "and UPPER (SYGID_DEPOT.CODE) between UPPER(:de1) and UPPER(:a1)"

                        End Select
                        ' The bounds are bound as parameters rather than spliced into the text.
                        ' Their names end in 1 here and in 2 in the detailed pass, so both parts
                        ' of the single command carry distinct placeholders.
                        OracleCommon.AddParamToCommand(cmd, "de1", OracleDbType.Varchar2, de)
                        OracleCommon.AddParamToCommand(cmd, "a1", OracleDbType.Varchar2, a)
                    End If

                    'case D : Condition recouvre en plus liée à l'union
                Case "D"
                    ' Appended to the summary text built in the first pass, filters included, so
                    ' both parts form one statement that is executed once.
                    cmd.CommandText += SQLFETCHCONTENANTContDet

                    OracleCommon.AddParamToCommand(cmd, "IdConvention2", OracleDbType.Int64, idConvention)

                    If de <> "TOUS" And a <> "TOUS" Then
                        Select Case typeRapport
                            Case "Contenant"
                                cmd.CommandText += " and UPPER(SYGID_CONTENANT.NOCONTENANT) between UPPER(:de2) and UPPER(:a2) "
                            Case "Adresse"
                                cmd.CommandText += " and UPPER(SYGID_LOCALISATIONETENDUE.CODE) between UPPER(:de2) and UPPER(:a2) "
                            Case "Unité Administrative"
                                cmd.CommandText += " and UPPER(SYGID_UNITEADMINISTRATIVE2.CODE) between UPPER(:de2) and UPPER(:a2) "
                            Case "Dépôt"
                                cmd.CommandText += "and UPPER (SYGID_DEPOT.CODE) between UPPER(:de2) and UPPER(:a2)"
                        End Select
                        OracleCommon.AddParamToCommand(cmd, "de2", OracleDbType.Varchar2, de)
                        OracleCommon.AddParamToCommand(cmd, "a2", OracleDbType.Varchar2, a)
                    End If
            End Select

            ' Runs once per pass, so the unit restriction on OBJET2.IDUNITEADMINISTRATIVE reaches
            ' both the summary and the detailed parts; an empty list adds no restriction.
            If unitAdmList.Count > 0 Then
                cmd.CommandText += GetStringUnitAdmGrantRead(unitAdmList, "OBJET2.IDUNITEADMINISTRATIVE")
            End If

            ' The state filter is also built per pass. Only "Inactif", "Semi-Actif" and "Détruit"
            ' map to codes 0, 1 and 3. If nothing maps, no state condition is added. Example:
            ' {"Inactif", "Détruit"} gives " AND SYGID_CONTENANT.ETAT in (0,3) ".
            Dim isEtatChecked As Boolean = False
            Dim strEtatQuery As StringBuilder = New StringBuilder
            strEtatQuery.Append(" AND SYGID_CONTENANT.ETAT in (")

            For Each Selection As String In etat
                If Selection <> "" And Selection <> Nothing And Selection <> "Tous" Then
                    Select Case Selection
                        Case "Inactif"
                            strEtatQuery.Append("0")
                        Case "Semi-Actif"
                            strEtatQuery.Append("1")
                        Case "Détruit"
                            strEtatQuery.Append("3")
                        Case Else
                            ' Skips to the next selection, so an unknown label adds no comma and
                            ' leaves the flag unset.
                            Continue For
                    End Select
                    strEtatQuery.Append(",")
                    isEtatChecked = True
                End If
            Next
            If isEtatChecked Then
                strEtatQuery.Remove(strEtatQuery.Length - 1, 1) ' to remove the last char added during checking loop
                strEtatQuery.Append(") ")
                cmd.CommandText += strEtatQuery.ToString()
            End If

        Next

        ' Added once after both passes, so the sort covers the whole combined result. ORDER BY
        ' uses column positions in the select list, so these numbers must follow the column order
        ' of both queries. Any other report type leaves the result unsorted.
        Select Case typeRapport
            Case "Contenant"
                cmd.CommandText += " ORDER BY 9 "
            Case "Adresse"
                cmd.CommandText += " ORDER BY 20 "
            Case "Unité Administrative"
                cmd.CommandText += " ORDER BY 23 "
            Case "Dépôt"
                cmd.CommandText += " ORDER BY 25 "
        End Select

        Try
            ' Only execution and reading sit inside Try; errors while building the text propagate
            ' unwrapped and unlogged.
            reader = (cmd.ExecuteReader())

            While reader.Read()

                ' Rows are kept in the order the database returns them, each mapped with "C" and
                ' False.
                Filtered.Add(CreateContenantFromDataReader(oSession, reader, "C", False))

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetContenantReport'", ex)
            ' The wrapped message is ERRORMESSAGE formatted with the method name, followed by the
            ' original message, and the original exception is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetContenantReport") & ex.Message, ex)
        Finally
            ' always close the data reader (need 'IsClosed' condition to avoid an exception in this finally
            ' if the User provided a datareader and a select that does not return rows, as in
            ' this case, the reader will already be closed)
            If Not (reader) Is Nothing AndAlso (Not (reader.IsClosed)) Then
                reader.Close()
                reader.Dispose()
            End If

            'Dispose of the command object
            If Not (cmd Is Nothing) Then
                ' The command is created locally for this call, so it is disposed here on both
                ' success and failure.
                cmd.Dispose()
            End If
        End Try

        ' Returns an empty list when no row matches.
        Return Filtered

    End Function

#End Region

End Class
