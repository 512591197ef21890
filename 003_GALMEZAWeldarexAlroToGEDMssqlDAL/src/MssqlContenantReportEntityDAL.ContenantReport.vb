' Builds and runs a single text SQL command that returns container rows for a report, ordered by
' the chosen report key. It makes two passes over one SqlCommand: the first pass sets the summary
' query, and the second appends the detailed query to the same text. On each pass it adds a bound
' range filter, an administrative unit filter and a state filter. The reader fills a list of
' ContenantReportEntity, and any failure while reading is logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.GED.[DAL]
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Partial Public Class MssqlContenantReportEntityDAL
   Inherits MssqlObjetDAL
   Implements IContenantReportEntityDAL
   Dim lstTypeDocument() As String = {}
   Dim lstResponsable() As String = {}
   Dim lstVide() As String = {}

   ''' <summary>
   ''' Shared by all instances; the catch block uses it to log the error before wrapping it.
   ''' </summary>
   Private Shared m_logger As Logger = LoggingManager.GetLogger()


   Public Function GetContenantReport(oSession As DALSession, idConvention As Long, typeRapport As String, de As String, a As String, etat() As String, unitAdmList As List(Of Long)) As List(Of ContenantReportEntity) Implements IContenantReportEntityDAL.GetContenantReport
      'Initialisation
      Dim _oReturnValue As New List(Of ContenantReportEntity)
      Dim mySqlCmd As New System.Data.SqlClient.SqlCommand
      Dim dr As SqlDataReader = Nothing
      ' Pass "S" must come first because only it assigns CommandText; pass "D" appends to whatever
      ' the first pass built.
      Dim _tabTypeContenu As String() = New String(1) {}
      _tabTypeContenu(0) = "S"
      _tabTypeContenu(1) = "D"

      mySqlCmd.CommandType = CommandType.Text
      mySqlCmd.Connection = CType(Session.Connection, SqlConnection)
      Session.BindToTransaction(mySqlCmd)
      For Each _typeContenu As String In _tabTypeContenu
         If _typeContenu = "S" Then
            ' This assignment replaces the text instead of appending, so the summary query always
            ' starts the command.
            mySqlCmd.CommandText = SQLFETCHCONTENANTContSomm
            Call MssqlCommun.AddParamToCommand(mySqlCmd, "IdConvention1", SqlDbType.BigInt, idConvention)
            ' The range applies only when neither bound is "TOUS". If typeRapport matches no case,
            ' the parameters are still added but no clause uses them.
            If de <> "TOUS" And a <> "TOUS" Then
               Select Case typeRapport
                  Case "Contenant"
                     mySqlCmd.CommandText += " and SYGID_CONTENANT.NOCONTENANT between @de1 and @a1 "
                  Case "Adresse"
                     mySqlCmd.CommandText += " and SYGID_LOCALISATIONETENDUE.CODE between @de1 and @a1 "
                  Case "Unité Administrative"
                     mySqlCmd.CommandText += " and SYGID_UNITEADMINISTRATIVE2.CODE between @de1 and @a1 "
                  Case "Dépôt"
                     mySqlCmd.CommandText += "and SYGID_DEPOT.CODE between @de1 and @a1"
               End Select
               Call MssqlCommun.AddParamToCommand(mySqlCmd, "de1", SqlDbType.VarChar, de)
               Call MssqlCommun.AddParamToCommand(mySqlCmd, "a1", SqlDbType.VarChar, a)
            End If
         Else
            'Conteneur Detaille
            mySqlCmd.CommandText += SQLFETCHCONTENANTContDet
            ' The "2" suffix keeps these parameter names distinct from the first pass's names,
            ' since both sets live on the same command.
            Call MssqlCommun.AddParamToCommand(mySqlCmd, "IdConvention2", SqlDbType.BigInt, idConvention)
            If de <> "TOUS" And a <> "TOUS" Then
               Select Case typeRapport
                  Case "Contenant"
                     mySqlCmd.CommandText += " and SYGID_CONTENANT.NOCONTENANT between @de2 and @a2 "
                  Case "Adresse"
                     mySqlCmd.CommandText += " and SYGID_LOCALISATIONETENDUE.CODE between @de2 and @a2 "
                  Case "Unité Administrative"
                     mySqlCmd.CommandText += " and SYGID_UNITEADMINISTRATIVE2.CODE between @de2 and @a2 "
                  Case "Dépôt"
                     mySqlCmd.CommandText += "and SYGID_DEPOT.CODE between @de2 and @a2"
               End Select
               Call MssqlCommun.AddParamToCommand(mySqlCmd, "de2", SqlDbType.VarChar, de)
               Call MssqlCommun.AddParamToCommand(mySqlCmd, "a2", SqlDbType.VarChar, a)
            End If

         End If
         'tableau des unités admin
         If unitAdmList.Count > 0 Then
            Dim _sb As New System.Text.StringBuilder
            _sb.Append(" AND (OBJET2.IDUNITEADMINISTRATIVE IS NULL OR OBJET2.IDUNITEADMINISTRATIVE IN (")
            For Each unitAdm As Long In unitAdmList
               _sb.Append(unitAdm.ToString() + ",")
            Next
            ' Drops the trailing comma left by the loop.
            _sb.Remove(_sb.Length - 1, 1)
            _sb.Append("))")
            mySqlCmd.CommandText += _sb.ToString()
         End If

         'tableau d'état
         Dim _atLeastOne As Boolean = False
         Dim _sb2 As New System.Text.StringBuilder
         _sb2.Append(" AND SYGID_CONTENANT.ETAT in (")

         ' etat must not be Nothing, and this runs before the Try, so errors here are not wrapped
         ' in DALException. For example, {"Tous", "Inactif", "Détruit"} gives " AND
         ' SYGID_CONTENANT.ETAT in (0,3) ".
         For Each _etat As String In etat
            If _etat <> "" And _etat <> Nothing And _etat <> "Tous" Then
               Select Case _etat
                  Case "Inactif"
                     _sb2.Append("0")
                  Case "Semi-Actif"
                     _sb2.Append("1")
                  Case "Détruit"
                     _sb2.Append("3")
                  Case Else
                     ' Skips the comma and the flag, so unknown labels leave no empty entry in the
                     ' list.
                     Continue For
               End Select
               _sb2.Append(",")
               _atLeastOne = True
            End If
         Next
         ' With no recognised state, the clause is dropped entirely rather than emitting "in ()".
         If _atLeastOne Then
            _sb2.Remove(_sb2.Length - 1, 1)
            _sb2.Append(") ")
            mySqlCmd.CommandText += _sb2.ToString()
         End If
      Next

      ' The ORDER BY is appended once, after both passes, so it ends the combined text. An
      ' unmatched typeRapport leaves the rows unordered.
      Select Case typeRapport
         Case "Contenant"
            mySqlCmd.CommandText += " ORDER BY SYGID_CONTENANT.NOCONTENANT "
         Case "Adresse"
            mySqlCmd.CommandText += " ORDER BY SYGID_LOCALISATIONETENDUE.CODE "
         Case "Unité Administrative"
            mySqlCmd.CommandText += " ORDER BY SYGID_UNITEADMINISTRATIVE2.CODE "
         Case "Dépôt"
            mySqlCmd.CommandText += " ORDER BY SYGID_DEPOT.CODE "
      End Select

      Try
         'Traitement
         dr = mySqlCmd.ExecuteReader()
         While dr.Read
            ' The caller's oSession is passed to the row mapper, while the connection comes from
            ' Session.
            _oReturnValue.Add(CreateContenantFromDataReader(oSession, dr, "C", False))
         End While

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'GetContenantReport'", ex)
         ' Keeps the original exception as the inner exception and appends its message to the
         ' formatted text.
         Throw New DALException(String.Format(ERRORMESSAGE, "GetContenantReport") & ex.Message, ex)
      Finally
         'Fermer la connection
         If Not dr Is Nothing Then
            ' The reader is only closed and disposed if it is still open. The command is always
            ' disposed.
            If Not dr.IsClosed Then
               dr.Close()
               dr.Dispose()
            End If
         End If
         If Not mySqlCmd Is Nothing Then
            mySqlCmd.Dispose()
         End If
      End Try
      Return _oReturnValue
   End Function

End Class
