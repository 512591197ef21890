' Queries REGLECONSERVATION rows for the Oracle data layer: it searches rules by TITRE or
' NUMEROCALENDRIER together with their twelve linked DELAISCONSERVATION entries, lists codes in a
' range, and checks whether a rule is still referenced before deletion. Every method follows one
' pattern. It builds an OracleCommand on DataSourceConnection, enlists it with
' Session.BindToTransaction, binds parameters, reads the results, then disposes the reader and
' command in Finally and leaves the connection open. Failures raised inside each Try are logged
' through m_logger and rethrown as a DALException: ERRORMESSAGE is formatted with a method name,
' the original message is appended, and the original exception becomes the inner exception.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Partial Public Class OracleRegleConservationDAL
    Inherits OracleObjetDAL
    Implements IRegleConservationDAL

#Region "Attributes"

#End Region 'Attributes

#Region "Methods"

    ''' <summary>
    ''' Returns the rules of one convention with SPECIFIQUE = '0' whose lowercased TITRE matches the
    ''' Titre pattern, ordered by CODE. Each rule carries the code and description of every delay it
    ''' references. No match gives an empty list, not Nothing.
    ''' </summary>
    Public Function FindReglesDelaisByTitre(ByVal idconvention As Int64, ByVal Titre As String) As RegleConservationDelaisList _
        Implements IRegleConservationDAL.FindReglesDelaisByTitre
        Dim reglesList As New RegleConservationDelaisList
        Dim DataCommand As New OracleCommand
        Dim dr As OracleDataReader = Nothing

        DataCommand.Connection = DataSourceConnection
        ' Enlisting must happen before ExecuteReader so the query runs on the Session's
        ' transaction rather than outside it.
        Session.BindToTransaction(DataCommand)
        DataCommand.CommandType = CommandType.Text

        ' Each of the twelve delay columns of REGLECONSERVATION is joined to its own
        ' DELAISCONSERVATION alias and returned under a fixed column alias. The alias numbers do
        ' not follow column order: _1 is PRIMAIREDELAISINACTIF and the unnumbered alias is
        ' SECONDAIREDELAISINACTIF. LEFT OUTER JOINs keep a rule whose delay columns are partly
        ' empty, and the NOT(... IS NULL) block drops it only when all twelve joins miss. For
        ' example, a rule with only PRIMAIREDELAISACTIF set comes back with PACTIFCODE filled and
        ' the other eleven pairs NULL.
        DataCommand.CommandText = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, " & _
        "RegleConservation.Titre, RegleConservation.Descripteur,  " & _
        "      DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION,  " & _
        "      DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION,  " & _
        "      DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION,  " & _
        "      CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION " & _
        " FROM  REGLECONSERVATION LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN  " & _
        "      CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID  " & _
        "WHERE REGLECONSERVATION.IDCONVENTION = :idconvention AND NOT(DELAISCONSERVATION_1.ID IS NULL" & _
        " AND DELAISCONSERVATION.ID IS NULL" & _
        " AND DELAISCONSERVATION_2.ID IS NULL" & _
        " AND DELAISCONSERVATION_3.ID IS NULL" & _
        " AND DELAISCONSERVATION_4.ID IS NULL" & _
        " AND DELAISCONSERVATION_5.ID IS NULL" & _
        " AND DELAISCONSERVATION_6.ID IS NULL" & _
        " AND DELAISCONSERVATION_7.ID IS NULL" & _
        " AND DELAISCONSERVATION_8.ID IS NULL" & _
        " AND DELAISCONSERVATION_9.ID IS NULL" & _
        " AND DELAISCONSERVATION_10.ID IS NULL" & _
        " AND DELAISCONSERVATION_11.ID IS NULL)" & _
        " AND lower(REGLECONSERVATION.TITRE) like :titre AND REGLECONSERVATION.IDCONVENTION = :IdConvention AND REGLECONSERVATION.SPECIFIQUE = '0' " & _
        " ORDER BY REGLECONSERVATION.CODE "

        OracleCommon.AddParamToCommand(DataCommand, "IdConvention", OracleDbType.Int64, idconvention)
        ' Titre is lowercased and compared with LIKE against lower(TITRE), so the match ignores
        ' case and honours any % or _ the caller included. No wildcard is added here, so 'Contrat'
        ' matches only titles equal to 'contrat' in any case. A Nothing Titre throws on ToLower
        ' before the Try, so it reaches the caller as a NullReferenceException, not a
        ' DALException.
        OracleCommon.AddParamToCommand(DataCommand, "Titre", OracleDbType.Varchar2, Titre.ToLower)

        Try
            dr = DataCommand.ExecuteReader()
            While dr.Read
                ' Each row becomes one list entry through CreateRegleDelaisFromDataReader, in the
                ' CODE order set by the query.
                reglesList.Add(CreateRegleDelaisFromDataReader(dr))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur FindReglesDelaisByTitre", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByTitre") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed before the command; DataSourceConnection itself is
            ' not closed here.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
            End If
        End Try
        Return reglesList
    End Function

    ''' <summary>
    ''' Same joins, filters and ordering as FindReglesDelaisByTitre, but the pattern is matched
    ''' against lower(NUMEROCALENDRIER). noCalendrier is lowercased without added wildcards and,
    ''' like Titre, must not be Nothing because ToLower runs outside the Try.
    ''' </summary>
    Public Function FindReglesDelaisByNoCalendrier(ByVal idconvention As Int64, ByVal noCalendrier As String) As RegleConservationDelaisList _
        Implements IRegleConservationDAL.FindReglesDelaisByNoCalendrier
        Dim reglesList As New RegleConservationDelaisList
        Dim DataCommand As New OracleCommand
        Dim dr As OracleDataReader = Nothing

        DataCommand.Connection = DataSourceConnection
        DataCommand.CommandType = CommandType.Text
        Session.BindToTransaction(DataCommand)
        ' Only the NUMEROCALENDRIER filter line differs from the text in FindReglesDelaisByTitre,
        ' so any change to the joins or aliases has to be made in both queries.
        DataCommand.CommandText = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, " & _
        "RegleConservation.Titre, RegleConservation.Descripteur,  " & _
        "      DELAISCONSERVATION_2.CODE AS PACTIFCODE, DELAISCONSERVATION_2.DESCRIPTION AS PACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_3.CODE AS PSEMIACTIFCODE, DELAISCONSERVATION_3.DESCRIPTION AS PSEMIACTIDESCRIPTION,  " & _
        "      DELAISCONSERVATION_1.CODE AS PINACTIFCODE, DELAISCONSERVATION_1.DESCRIPTION AS PINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_4.CODE AS SACTIFCODE, DELAISCONSERVATION_4.DESCRIPTION AS SACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_5.CODE AS SSEMIACTIFCODE, DELAISCONSERVATION_5.DESCRIPTION AS SSEMINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION.CODE AS SINACTIFCODE, DELAISCONSERVATION.DESCRIPTION AS SINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_6.CODE AS NUMPACTIFCODE, DELAISCONSERVATION_6.DESCRIPTION AS NUMPACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_7.CODE AS NUMPSEMIACTIFCODE, DELAISCONSERVATION_7.DESCRIPTION AS NUMPSEMIACTIDESCRIPTION,  " & _
        "      DELAISCONSERVATION_8.CODE AS NUMPINACTIFCODE, DELAISCONSERVATION_8.DESCRIPTION AS NUMPINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_9.CODE AS NUMSACTIFCODE, DELAISCONSERVATION_9.DESCRIPTION AS NUMSACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_10.CODE AS NUMSSEMIACTIFCODE, DELAISCONSERVATION_10.DESCRIPTION AS NUMSSEMINACTIFDESCRIPTION,  " & _
        "      DELAISCONSERVATION_11.CODE AS NUMSINACTIFCODE, DELAISCONSERVATION_11.DESCRIPTION AS NUMSINACTIFDESCRIPTION,  " & _
        "      CONVENTION.OBJETID, CONVENTION.CODE AS CONVENTION " & _
        " FROM  REGLECONSERVATION LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_1 ON REGLECONSERVATION.PRIMAIREDELAISINACTIF = DELAISCONSERVATION_1.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION ON REGLECONSERVATION.SECONDAIREDELAISINACTIF = DELAISCONSERVATION.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_2 ON REGLECONSERVATION.PRIMAIREDELAISACTIF = DELAISCONSERVATION_2.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_3 ON REGLECONSERVATION.PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_3.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_4 ON REGLECONSERVATION.SECONDAIREDELAISACTIF = DELAISCONSERVATION_4.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_5 ON REGLECONSERVATION.SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_5.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_6 ON REGLECONSERVATION.NUM_PRIMAIREDELAISACTIF = DELAISCONSERVATION_6.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_7 ON REGLECONSERVATION.NUM_PRIMAIREDELAISSEMIACTIF = DELAISCONSERVATION_7.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_8 ON REGLECONSERVATION.NUM_PRIMAIREDELAISINACTIF = DELAISCONSERVATION_8.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_9 ON REGLECONSERVATION.NUM_SECONDAIREDELAISACTIF = DELAISCONSERVATION_9.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_10 ON REGLECONSERVATION.NUM_SECONDAIREDELAISSEMIACTIF = DELAISCONSERVATION_10.ID LEFT OUTER JOIN  " & _
        "      DELAISCONSERVATION DELAISCONSERVATION_11 ON REGLECONSERVATION.NUM_SECONDAIREDELAISINACTIF = DELAISCONSERVATION_11.ID LEFT OUTER JOIN  " & _
        "      CONVENTION ON REGLECONSERVATION.IDCONVENTION = CONVENTION.OBJETID  " & _
        "WHERE REGLECONSERVATION.IDCONVENTION = :idconvention AND NOT(DELAISCONSERVATION_1.ID IS NULL" & _
        " AND DELAISCONSERVATION.ID IS NULL" & _
        " AND DELAISCONSERVATION_2.ID IS NULL" & _
        " AND DELAISCONSERVATION_3.ID IS NULL" & _
        " AND DELAISCONSERVATION_4.ID IS NULL" & _
        " AND DELAISCONSERVATION_5.ID IS NULL" & _
        " AND DELAISCONSERVATION_6.ID IS NULL" & _
        " AND DELAISCONSERVATION_7.ID IS NULL" & _
        " AND DELAISCONSERVATION_8.ID IS NULL" & _
        " AND DELAISCONSERVATION_9.ID IS NULL" & _
        " AND DELAISCONSERVATION_10.ID IS NULL" & _
        " AND DELAISCONSERVATION_11.ID IS NULL)" & _
        " AND lower(REGLECONSERVATION.NUMEROCALENDRIER) like :numerocalendrier AND REGLECONSERVATION.IDCONVENTION = :IdConvention AND REGLECONSERVATION.SPECIFIQUE = '0' " & _
         " ORDER BY REGLECONSERVATION.CODE "

        OracleCommon.AddParamToCommand(DataCommand, "IdConvention", OracleDbType.Int64, idconvention)
        OracleCommon.AddParamToCommand(DataCommand, "numerocalendrier", OracleDbType.Varchar2, noCalendrier.ToLower)

        Try
            dr = DataCommand.ExecuteReader()
            While dr.Read
                reglesList.Add(CreateRegleDelaisFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FindReglesDelaisByNoCalendrier", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FindReglesDelaisByNoCalendrier") & ex.Message, ex)
        Finally
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
            End If

            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        ' Returns an empty list when no rule matches.
        Return reglesList

    End Function

    ''' <summary>
    ''' Returns the distinct CODE values whose uppercased form lies between the uppercased fromCode
    ''' and toCode, inclusive, so the range ignores case. For example, fromCode 'ab' and toCode 'ac'
    ''' keeps 'AB1', 'ab2' and 'AC' but not 'AC1', which sorts after 'AC'. Codes come back as
    ''' stored, then passed through BaseDAL.EncodeString.
    ''' </summary>
    Public Function GetIntervalRulerCode(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Int64)) As List(Of String) _
        Implements IRegleConservationDAL.GetIntervalRulerCode
        Dim codes As New List(Of String)
        Dim oraCmd As OracleCommand = Nothing
        Dim dr As OracleDataReader = Nothing
        oraCmd = New OracleCommand
        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = DataSourceConnection
        Session.BindToTransaction(oraCmd)
        ' DISTINCT collapses a code shared by several rules into one entry. With no ORDER BY, the
        ' list order is whatever Oracle returns.
        oraCmd.CommandText = "SELECT DISTINCT CODE FROM REGLECONSERVATION WHERE upper(CODE) " & _
                         "between :fromCode and :toCode"

        ' Replacing Nothing here lets the ToUpper call below run without throwing.
        If String.IsNullOrEmpty(fromCode) Then fromCode = String.Empty

        ' A missing upper bound becomes a run of Z, so any code of that length or shorter made of
        ' digits and A–Z falls inside the range.
        If String.IsNullOrEmpty(toCode) Then toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"

        OracleCommon.AddParamToCommand(oraCmd, "fromCode", OracleDbType.Varchar2, fromCode.ToUpper)
        OracleCommon.AddParamToCommand(oraCmd, "toCode", OracleDbType.Varchar2, toCode.ToUpper)

        ' An empty idConvList adds no convention filter, so codes of every convention qualify. A
        ' Nothing list throws on Count, outside the Try.
        If idConvList.Count > 0 Then
            Dim sb As New System.Text.StringBuilder
            For Each IdConv As Int64 In idConvList
                ' The id is kept as an Int64, so ids above 2,147,483,647 are written out
                ' in full.
                sb.Append("," + IdConv.ToString)
            Next
            ' Each id was appended with a leading comma, so removing the first character leaves a
            ' plain list: ids 3, 7 and 12 give ',3,7,12' and then '3,7,12'. The ids go into the
            ' SQL text as literals rather than as bind parameters.
            sb.Remove(0, 1)
            oraCmd.CommandText &= " and idConvention in (" + sb.ToString() + ")"
        End If

        Try
            dr = oraCmd.ExecuteReader
            While dr.Read
                ' A NULL CODE can never satisfy BETWEEN, so GetString(0) always reads a value
                ' here.
                codes.Add(BaseDAL.EncodeString(dr.GetString(0)))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur D'executeNonQuery", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIntervalRulerCode") & ex.Message, ex)
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            If Not oraCmd Is Nothing Then
                oraCmd.Dispose()
            End If
        End Try
        Return codes
    End Function

    ''' <summary>
    ''' Returns False when at least one sygid_contenusommaire row has IdRegle as its regle. In that
    ''' case objTitle is set to the Titre of the object whose id is that row's IdContenuSommaire,
    ''' loaded through ObjetSysteme.GetObjet with the same Session. objTitle is reset to
    ''' String.Empty first, so it is empty whenever True is returned.
    ''' </summary>
    Public Function CanDeleteRegleConservation(ByVal IdRegle As Int64, ByRef objTitle As String) As Boolean _
        Implements IRegleConservationDAL.CanDeleteRegleConservation

        Dim canDelete As Boolean = True
        Dim DataCommand As OracleCommand = Nothing
        Dim objId As Int64 = 0
        objTitle = String.Empty

        Try
            ' rownum = 1 stops at the first referencing row, so only one blocking object is
            ' reported even when several exist, and which one is not fixed.
            DataCommand = OracleCommon.CreateOracleTextCommand("select IdContenuSommaire as idObj from sygid_contenusommaire where regle = :IDRegle and rownum = 1 ", DataSourceConnection)
            Session.BindToTransaction(DataCommand)
            OracleCommon.AddParamToCommand(DataCommand, "IdRegle", OracleDbType.Int64, IdRegle)

            ' With no matching row, ExecuteScalar returns Nothing, which VB converts to 0 for the
            ' Int64, so the rule counts as deletable. An id of 0 or below is treated the same way.
            objId = DataCommand.ExecuteScalar
            If objId > 0 Then
                canDelete = False
                ' The title lookup sits inside the Try, so a failure there is also logged and
                ' rethrown as a DALException.
                objTitle = ObjetSysteme.GetObjet(objId, Session).Titre
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRegleConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteSupport") & ex.Message, ex)
        Finally
            ' Only the command needs disposing, because ExecuteScalar leaves no reader open.
            If Not DataCommand Is Nothing Then
                DataCommand.Dispose()
            End If
        End Try
        Return canDelete

    End Function
#End Region 'Methods

End Class 'OracleRegleConservationDAL
