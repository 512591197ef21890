' Reads conservation rules from SQL Server and returns one RegleConservation per lookup. Each
' lookup filters SQLFETCHREGLE by ID, by code and convention, or by code and convention ignoring
' case and accents, and builds the result from the first row with
' CreateRegleConservationFromDataReader. Every lookup creates a command on DataSourceConnection,
' binds it to the inherited Session's transaction before executing it, and closes its reader and
' disposes its command in a Finally block. A missing row raises RecordInexistantException, which
' passes through untouched, while any other failure is logged and rethrown as a DALException
' wrapping the original.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Partial Public Class MssqlRegleConservationDAL
    Inherits GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL.MssqlObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IRegleConservationDAL


#Region "CONSTANTES"
    ' Message d'erreur
    'sql

    Const SQLCOUNTREGLE = "select count(*) from REGLECONSERVATION "

    ''' <summary>
    ''' Links each rule to its classification codes through the CODEREGLE join table; the text ends
    ''' inside its WHERE clause, so any condition appended to it has to begin with AND.
    ''' </summary>
    Const SQLFETCHCODESCLASS = "SELECT CODEREGLE.IDCODECLASSIFICATION, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, CODECLASSIFICATION.REMARQUE " & _
        "FROM REGLECONSERVATION, CODEREGLE, CODECLASSIFICATION " & _
        "WHERE REGLECONSERVATION.ID = CODEREGLE.IDREGLECONSERVATION AND       CODEREGLE.IDCODECLASSIFICATION = CODECLASSIFICATION.ID "

    Const SQLFETCHREGLEDELAI As String = "SELECT REGLECONSERVATION.ID,REGLECONSERVATION.CODE, RegleConservation.Titre, RegleConservation.Descripteur, " & _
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
    " WHERE REGLECONSERVATION.IDCONVENTION = @idconvention AND NOT(DELAISCONSERVATION_1.ID IS NULL AND DELAISCONSERVATION.ID IS NULL AND DELAISCONSERVATION_2.ID IS NULL AND DELAISCONSERVATION_3.ID IS NULL AND DELAISCONSERVATION_4.ID IS NULL AND DELAISCONSERVATION_5.ID IS NULL AND DELAISCONSERVATION_6.ID IS NULL AND DELAISCONSERVATION_7.ID IS NULL AND DELAISCONSERVATION_8.ID IS NULL AND DELAISCONSERVATION_9.ID IS NULL AND DELAISCONSERVATION_10.ID IS NULL AND DELAISCONSERVATION_11.ID IS NULL)"

#End Region

#Region "variables"
    ''' <summary>
    ''' Shared, so one logger serves every instance of the class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
#End Region
#Region "Constructeur"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "GetRegleConservation(regleID As Long) As RegleConservation"
    ''' <summary>
    ''' Looks a rule up by its primary key; regleID is sent as a BigInt parameter, not concatenated
    ''' into the SQL text.
    ''' </summary>
    Function GetRegleConservation(ByVal regleID As Long) As RegleConservation Implements IRegleConservationDAL.GetRegleConservation
        Dim fetchReaderCommand As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim regle As RegleConservation
        ' The ID filter is appended directly to SQLFETCHREGLE, so that text must end where a WHERE
        ' clause can follow.
        fetchReaderCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHREGLE & " WHERE ID = @ID", DataSourceConnection)
        ' The command is bound to the session transaction before it executes, so the read runs
        ' inside that transaction.
        MyBase.Session.BindToTransaction(fetchReaderCommand)
        MssqlCommun.AddParamToCommand(fetchReaderCommand, "ID", SqlDbType.BigInt, regleID)
        Try
            ' SingleRow tells the provider that only one row is wanted, and only the first row is
            ' read in any case.
            reader = fetchReaderCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                regle = CreateRegleConservationFromDataReader(reader)
            Else
                ' When no row has this ID, the method throws a not-found exception rather than
                ' returning Nothing.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la regle de conservation ID #" & regleID)
            End If
        Catch exp As RecordInexistantException
            ' Rethrown as is so callers can tell a missing rule from a database failure; without
            ' this clause the general handler below would wrap it in a DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRegleConservation'", ex)
            ' The new message is ERRORMESSAGE formatted with the method name, followed by the
            ' original message, and the original exception is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRegleConservation") & ex.Message, ex)
        Finally
            ' reader is still Nothing when ExecuteReader itself failed, hence the null check
            ' before closing.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not fetchReaderCommand Is Nothing Then
                fetchReaderCommand.Dispose()
            End If
        End Try
        ' regle is always assigned here, since the only path that skips the assignment throws.
        Return regle
    End Function
#End Region
#Region "GetRegleConservation(codeRegle As String) As RegleConservation"
    ''' <summary>
    ''' Looks a rule up by its code within one convention; both values travel as parameters.
    ''' </summary>
    Function GetIdRegleConservation(ByVal codeRegle As String, ByVal idConvention As Long) As RegleConservation Implements IRegleConservationDAL.GetIdRegleConservation
        Dim reader As SqlDataReader = Nothing
        Dim regle As RegleConservation
        ' Built by hand instead of through CreateMssqlTextCommand, but it is configured the same
        ' way: a text command on DataSourceConnection bound to the session transaction.
        Dim fetchReaderCommand As New SqlClient.SqlCommand
        fetchReaderCommand.CommandType = CommandType.Text
        fetchReaderCommand.Connection = DataSourceConnection
        MyBase.Session.BindToTransaction(fetchReaderCommand)
        ' When several rules of the convention share the code, only the first row the server
        ' returns is read, and with no ORDER BY, which row that is is not fixed.
        fetchReaderCommand.CommandText = SQLFETCHREGLE & " WHERE CODE = @Code AND IDCONVENTION = @IDConvention "
        MssqlCommun.AddParamToCommand(fetchReaderCommand, "Code", SqlDbType.NVarChar, codeRegle)
        MssqlCommun.AddParamToCommand(fetchReaderCommand, "IDConvention", SqlDbType.NVarChar, idConvention)
        Try
            reader = fetchReaderCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                regle = CreateRegleConservationFromDataReader(reader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la règle de conservation Code #" & codeRegle)
            End If
        Catch exp As RecordInexistantException
            ' As in GetRegleConservation, a not-found case escapes unwrapped while any other error
            ' becomes a DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdRegleConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdRegleConservation") & ex.Message, ex)
        Finally
            If Not fetchReaderCommand Is Nothing Then
                fetchReaderCommand.Dispose()
            End If
            ' Closing matters because a connection cannot carry another command while a reader is
            ' still open on it.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return regle
    End Function
    ''' <summary>
    ''' Same lookup as GetIdRegleConservation, but it tolerates case and accent differences in the
    ''' code.
    ''' </summary>
    Function GetIdRegleConservationMinuscule(ByVal codeRegle As String, ByVal idConvention As Long) As RegleConservation Implements IRegleConservationDAL.GetIdRegleConservationMinuscule
        Dim reader As SqlDataReader = Nothing
        Dim regle As RegleConservation
        Dim fetchReaderCommand As New SqlClient.SqlCommand
        fetchReaderCommand.CommandType = CommandType.Text
        fetchReaderCommand.Connection = DataSourceConnection
        MyBase.Session.BindToTransaction(fetchReaderCommand)
        ' The explicit COLLATE French_CI_AI makes the comparison ignore both case and accents, so
        ' a stored code "Archivé" matches a passed "ARCHIVE" or "archive"; lower() on the column
        ' does not change the outcome under that collation.
        fetchReaderCommand.CommandText = SQLFETCHREGLE & " WHERE lower(CODE) = @Code COLLATE French_CI_AI AND IDCONVENTION = @IDConvention "
        MssqlCommun.AddParamToCommand(fetchReaderCommand, "Code", SqlDbType.NVarChar, codeRegle)
        MssqlCommun.AddParamToCommand(fetchReaderCommand, "IDConvention", SqlDbType.NVarChar, idConvention)
        Try
            reader = fetchReaderCommand.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                regle = CreateRegleConservationFromDataReader(reader)
            Else
                ' Only reached when no code in the convention matches even after ignoring case and
                ' accents.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la règle de conservation Code #" & codeRegle)
            End If
        Catch exp As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdRegleConservation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdRegleConservation") & ex.Message, ex)
        Finally
            If Not fetchReaderCommand Is Nothing Then
                fetchReaderCommand.Dispose()
            End If
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        ' As in the other lookups, reaching this line means a row was read and regle was set.
        Return regle
    End Function
#End Region

End Class
