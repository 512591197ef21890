' Reads retention rules (REGLECONSERVATION) from SQL Server for the rule DAL. Two searches return
' the rules of one convention together with their twelve resolved delay codes, one lists distinct
' rule codes within a case-insensitive range, and one checks whether a rule is still referenced in
' sygid_contenusommaire. Each method builds a text SqlCommand on the shared DataSourceConnection,
' passes it to Session.BindToTransaction, adds named parameters through MssqlCommun and executes
' it inside a Try. Failures are logged through m_logger and rethrown as DALException, and the
' command and any open reader are released in Finally. Rows from the two searches become
' RegleConservationDelais objects through CreateRegleDelaisFromDataReader.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports System.Data.SqlClient
Imports System.Text

Partial Public Class MssqlRegleConservationDAL
  Inherits MssqlObjetDAL
  Implements IRegleConservationDAL

#Region "Constantes"

#End Region

#Region "Variables"

#End Region

#Region "Fonctions"
  ''' <summary>
  ''' Returns the non-specific rules of convention idconvention whose lowercased title matches Titre
  ''' as a LIKE pattern, ordered by code. Titre is only lowercased, never wrapped in wildcards, so
  ''' "abc" matches only a title equal to "abc" in any case, while "%abc%" matches any title
  ''' containing it. Rules with none of their twelve delay links resolving are left out, and an
  ''' empty list comes back when nothing matches.
  ''' </summary>
  Public Function FindReglesDelaisByTitre(ByVal idconvention As Long, ByVal Titre As String) As RegleConservationDelaisList Implements IRegleConservationDAL.FindReglesDelaisByTitre
    Dim listforReturn As New RegleConservationDelaisList
    Dim cmd As New SqlCommand
    Dim datareader As SqlDataReader = Nothing

    cmd.Connection = DataSourceConnection
    cmd.CommandType = System.Data.CommandType.Text
    Session.BindToTransaction(cmd)

    ' Twelve self-joins on DELAISCONSERVATION resolve the primary, secondary, NUM_ primary and
    ' NUM_ secondary delay ids for the active, semi-active and inactive stages. LEFT OUTER JOIN
    ' keeps a rule whose link is empty, giving a NULL code and description for that stage. The
    ' NOT(... all IS NULL) clause then drops a rule only when every one of the twelve joins found
    ' nothing. The unaliased DELAISCONSERVATION join is the secondary inactive delay
    ' (SINACTIFCODE), not _1.
    cmd.CommandText = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, RegleConservation.Titre, RegleConservation.Descripteur, " & _
     "       DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION, " & _
     "       DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION, " & _
     "       DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION, " & _
     "       CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION " & _
     " FROM  REGLECONSERVATION LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN " & _
     "       CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID " & _
     " WHERE REGLECONSERVATION.IDCONVENTION = @idconvention AND " & _
     "NOT(DELAISCONSERVATION_1.ID IS NULL AND " & _
     "DELAISCONSERVATION.ID IS NULL AND " & _
     "DELAISCONSERVATION_2.ID IS NULL AND " & _
     "DELAISCONSERVATION_3.ID IS NULL AND " & _
     "DELAISCONSERVATION_4.ID IS NULL AND " & _
     "DELAISCONSERVATION_5.ID IS NULL AND " & _
     "DELAISCONSERVATION_6.ID IS NULL AND " & _
     "DELAISCONSERVATION_7.ID IS NULL AND " & _
     "DELAISCONSERVATION_8.ID IS NULL AND " & _
     "DELAISCONSERVATION_9.ID IS NULL AND " & _
     "DELAISCONSERVATION_10.ID IS NULL AND " & _
     "DELAISCONSERVATION_11.ID IS NULL) AND " & _
     "lower(REGLECONSERVATION.TITRE) like @titre AND REGLECONSERVATION.IDCONVENTION = @IdConvention AND REGLECONSERVATION.SPECIFIQUE = '0' " & _
     " ORDER BY REGLECONSERVATION.CODE "

    ' Values go in as parameters, so the caller's text is never spliced into the SQL string.
    MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idconvention)

    ' ToLower pairs with lower(TITRE) in the query to make the match case-insensitive. A Nothing
    ' title throws here, before the Try, so the caller sees a NullReferenceException rather than a
    ' DALException.
    MssqlCommun.AddParamToCommand(cmd, "Titre", SqlDbType.NVarChar, Titre.ToLower)

    Try
      datareader = cmd.ExecuteReader()
      ' Each row becomes one RegleConservationDelais, appended in the ORDER BY CODE order.
      While datareader.Read

        Dim ruleToAdd As RegleConservationDelais = CreateRegleDelaisFromDataReader(datareader)

        listforReturn.Add(ruleToAdd)

      End While
    Catch ex As Exception
      ' The error is logged, then rethrown with ERRORMESSAGE formatted with the method name and
      ' followed by the original message. The original exception is kept as the inner exception.
      m_logger.Error("Erreur FindReglesDelaisByTitre", ex)
      Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByTitre") & ex.Message, ex)
    Finally
      ' Whether the loop ends normally or throws, the command is disposed and the reader is closed
      ' if it is still open. The connection from DataSourceConnection is left as it is.
      If Not cmd Is Nothing Then
        cmd.Dispose()
      End If

      If Not datareader Is Nothing Then
        If Not datareader.IsClosed Then
          datareader.Close()
        End If
      End If

    End Try

    Return listforReturn
  End Function

  ''' <summary>
  ''' Uses the same query and row mapping as FindReglesDelaisByTitre, except that the pattern is
  ''' matched against the lowercased NUMEROCALENDRIER column. noCalendrier is used unchanged as a
  ''' LIKE pattern, so any wildcard must come from the caller.
  ''' </summary>
  Public Function FindReglesDelaisByNoCalendrier(ByVal idconvention As Long, ByVal noCalendrier As String) As RegleConservationDelaisList Implements IRegleConservationDAL.FindReglesDelaisByNoCalendrier
    Dim listforReturn As New RegleConservationDelaisList
    Dim cmd As New SqlCommand
    Dim datareader As SqlDataReader = Nothing

    cmd.Connection = DataSourceConnection
    cmd.CommandType = System.Data.CommandType.Text
    Session.BindToTransaction(cmd)

    cmd.CommandText = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, RegleConservation.Titre, RegleConservation.Descripteur, " & _
     "       DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION, " & _
     "       DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION, " & _
     "       DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION, " & _
     "       DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION, " & _
     "       CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION " & _
     " FROM  REGLECONSERVATION LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN " & _
     "       DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN " & _
     "       CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID " & _
     " WHERE REGLECONSERVATION.IDCONVENTION = @idconvention AND " & _
     "NOT(DELAISCONSERVATION_1.ID IS NULL AND " & _
     "DELAISCONSERVATION.ID IS NULL AND " & _
     "DELAISCONSERVATION_2.ID IS NULL AND " & _
     "DELAISCONSERVATION_3.ID IS NULL AND " & _
     "DELAISCONSERVATION_4.ID IS NULL AND " & _
     "DELAISCONSERVATION_5.ID IS NULL AND " & _
     "DELAISCONSERVATION_6.ID IS NULL AND " & _
     "DELAISCONSERVATION_7.ID IS NULL AND " & _
     "DELAISCONSERVATION_8.ID IS NULL AND " & _
     "DELAISCONSERVATION_9.ID IS NULL AND " & _
     "DELAISCONSERVATION_10.ID IS NULL AND " & _
     "DELAISCONSERVATION_11.ID IS NULL) AND " & _
     "lower(REGLECONSERVATION.NUMEROCALENDRIER) like @numerocalendrier AND REGLECONSERVATION.IDCONVENTION = @IdConvention AND REGLECONSERVATION.SPECIFIQUE = '0' " & _
     " ORDER BY REGLECONSERVATION.CODE "

    MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idconvention)

    ' A Nothing noCalendrier throws on ToLower before the Try, so it escapes the DALException
    ' wrapping.
    MssqlCommun.AddParamToCommand(cmd, "numerocalendrier", SqlDbType.NVarChar, noCalendrier.ToLower)

    Try
      datareader = cmd.ExecuteReader()
      While datareader.Read

        Dim ruleToAdd As RegleConservationDelais = CreateRegleDelaisFromDataReader(datareader)

        listforReturn.Add(ruleToAdd)

      End While
    Catch ex As Exception
      m_logger.Error("Erreur FindReglesDelaisByNoCalendrier", ex)
      Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByNoCalendrier") & ex.Message, ex)
    Finally
      If Not cmd Is Nothing Then
        cmd.Dispose()
      End If

      If Not datareader Is Nothing Then
        If Not datareader.IsClosed Then
          datareader.Close()
        End If
      End If

    End Try

    Return listforReturn
  End Function
  ''' <summary>
  ''' Returns each distinct rule code whose uppercased value lies between fromCode and toCode
  ''' inclusive, compared as strings, and can be limited to the conventions in idConvList. Example:
  ''' "a10" and "a20" become "A10" and "A20". Both "a15" and "A100" then match, since string order
  ''' puts "A100" after "A10". Codes pass through BaseDAL.EncodeString and come back in reader
  ''' order, with no ORDER BY.
  ''' </summary>
  Public Function GetIntervalRulerCode(fromCode As String, toCode As String, idConvList As List(Of Long)) As List(Of String) Implements IRegleConservationDAL.GetIntervalRulerCode
    Dim listforReturn As New List(Of String)
    Dim cmd As New SqlCommand
    Dim datareader As SqlDataReader = Nothing

    cmd.CommandType = System.Data.CommandType.Text
    cmd.Connection = DataSourceConnection
    Session.BindToTransaction(cmd)

    cmd.CommandText = "SELECT DISTINCT CODE FROM REGLECONSERVATION WHERE upper(CODE) between @fromCode and @toCode"
    ' Blank bounds are replaced before ToUpper is called, so Nothing never reaches it. A missing
    ' fromCode becomes String.Empty, and a missing toCode becomes a fixed run of Z characters used
    ' as the upper limit.
    If String.IsNullOrEmpty(fromCode) Then
      fromCode = String.Empty
    End If
    If String.IsNullOrEmpty(toCode) Then
      toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"
    End If
    MssqlCommun.AddParamToCommand(cmd, "fromCode", SqlDbType.NVarChar, fromCode.ToUpper)
    MssqlCommun.AddParamToCommand(cmd, "toCode", SqlDbType.NVarChar, toCode.ToUpper)
    ' An empty idConvList adds no filter, so codes from every convention are returned. idConvList
    ' itself must not be Nothing, because Count is read outside the Try.
    If (idConvList.Count > 0) Then
      Dim iByIds As New StringBuilder
      For Each idConv As Long In idConvList
        ' Ids stay Long, so an id above the Integer range is written out in full.
        iByIds.Append("," + idConv.ToString)
      Next
      ' Each id was prefixed with a comma, and dropping the first character leaves a plain list.
      ' For example, ids 3 and 7 give ",3,7", then "3,7", then the clause " and idConvention in
      ' (3,7)". Appending this after the parameters were added is fine, because they bind by name.
      iByIds.Remove(0, 1)
      cmd.CommandText += " and idConvention in (" + iByIds.ToString + ")"
    End If

    Try
      datareader = cmd.ExecuteReader()
      While datareader.Read
        ' DISTINCT makes a code shared by rules of several conventions appear only once.
        listforReturn.Add(BaseDAL.EncodeString(datareader.GetString(0)))
      End While
    Catch ex As Exception
      m_logger.Error("Erreur D'executeNonQuery", ex)
      Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIntervalRulerCode") & ex.Message, ex)
    Finally
      If Not cmd Is Nothing Then
        cmd.Dispose()
      End If

      If Not datareader Is Nothing Then
        If Not datareader.IsClosed Then
          datareader.Close()
        End If
      End If

    End Try

    Return listforReturn
  End Function

  ''' <summary>
  ''' Test si une règle de conservation est utilisée pour la gestion des masses (regle dans sygid_contenusommaire)
  ''' </summary>
  Private Function CanDeleteRegleConservation(ByVal IDRegle As Long, ByRef objTitle As String) As Boolean Implements IRegleConservationDAL.CanDeleteRegleConservation
    ' Starts as True and turns False only when a referencing sygid_contenusommaire row is found.
    Dim result As Boolean = True
    Dim cmd As SqlCommand = Nothing
    Dim idObj As Long = 0

    ' objTitle is cleared first, so when the result is True, or when the call throws, it never
    ' keeps the caller's earlier value.
    objTitle = String.Empty
    Try
      ' TOP 1 is enough, because only the existence of one reference matters. With no ORDER BY,
      ' which referencing row comes back is not fixed.
      cmd = MssqlCommun.CreateMssqlTextCommand("select top 1 idContenuSommaire as idObj from sygid_contenusommaire where regle = @IDRegle ", DataSourceConnection)
      Session.BindToTransaction(cmd)

      MssqlCommun.AddParamToCommand(cmd, "IDRegle", SqlDbType.BigInt, IDRegle)
      ' ExecuteScalar gives Nothing when no row matches, and CLng(Nothing) is 0, so for an unused
      ' rule idObj stays 0 and the result stays True.
      idObj = CLng(cmd.ExecuteScalar)

      If (idObj > 0) Then
        result = False
        ' The referencing id is loaded through ObjetSysteme.GetObjet with the same Session so that
        ' its Titre can be reported. An exception from that call also ends in DALException.
        objTitle = ObjetSysteme.GetObjet(idObj, Session).Titre
      End If
    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRegleConservation'", ex)
      Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CanDeleteRegleConservation") & ex.Message, ex)
    Finally
      If Not cmd Is Nothing Then
        cmd.Dispose()
      End If
    End Try

    Return result
  End Function
#End Region

End Class
