' Reads and deletes rows of two SQL Server form tables, MCE_FORM_NOUSJOINDRE and MCE_FORM_VOEUX,
' turning each fetched row into a message object. Each public method opens its own SqlConnection
' from the string stored by SetConnectionString, so that method must be called first. Each method
' builds a text command through MssqlCommun, passes it to Session.BindToTransaction, runs it, and
' releases the command, reader and connection in Finally. The fetch methods read the whole table
' and map each row by column ordinal through the private Create...FromDataReader helpers. Errors
' raised inside Try are logged and rethrown as DALException, with the original exception kept as
' the inner exception.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class MssqlAlroToEmailServiceMessagesDAL
    Inherits BaseDAL
    Implements IAlroToEmailServiceMessages

#Region " Class Constants & Attributes "

    ''' <summary>
    ''' The column order here is the ordinal contract for CreateNousJoindreFromDataReader: 19
    ''' columns, ordinals 0 to 18. There is no WHERE clause, so every row of the table is returned.
    ''' Inserting or reordering a column shifts every later ordinal in the mapper.
    ''' </summary>
    Private Const SQLFETCHCNOUSJOINDREMESSAGE As String = "SELECT ID, OBJETID, DATERECEPTION, SEXE, PRENOM, NOM, COURRIEL, ORGANISME, VILLE, CODEPOSTAL, LIEURESIDENCE, TYPEMESSAGE, LANGUE, SUJET, MESSAGE, PUBLICINFO, FORMULAIRETEXTE, TELEPHONE, ADRESSE FROM MCE_FORM_NOUSJOINDRE"
    Private Const SQLDELETENOUSJOINDREMESSAGE As String = "DELETE MCE_FORM_NOUSJOINDRE WHERE ID = @ID"

    ''' <summary>
    ''' The column order is the ordinal contract for CreateVoeuxFromDataReader: 58 columns, ID at 0
    ''' through TYPEVOEUX at 57. Any change here must be mirrored ordinal by ordinal in that mapper.
    ''' </summary>
    Private Const SQLFETCHCVOEUXMESSAGE As String = "SELECT ID, OBJETID, DATERECEPTION, ANMARIAGE, ANNAISSANCE, ANRELIGION, ANAUTRE, DATEEVEN, DATEREQUIS, APPELLATION, PRENOM, NOM, APPELLATION2, PRENOM2, NOM2, NUMERO, RUE, APP, CASEPOSTAL, VILLE, PROVINCE, CODEPOSTAL, TELEPHONE, AUTAPPELLATION, AUTPRENOM, AUTNOM, AUTNUMERO, AUTRUE, AUTAPP, AUTCASEPOSTAL, AUTVILLE, AUTPROVINCE, AUTCODEPOSTAL, AUTTELEPHONE, ADRESSEMESSAGE, LANGUE, MESSAGE, ACCUSERECEPTION, COURRIEL, SUJET, FORMULAIRETEXTE, ADRESSEIP, ANAUTREprecisez, ANSERVICE, DATELIBERATION, DATECEREMONIE, RANG, AUTRANG, AUTPOSTETEL, AUTCOURRIEL, PERSRESSAPPELLATION, PERSRESSPRENOM, PERSRESSNOM, PERSRESSTELEPHONE, PERSRESSCOURRIEL, TITRE, PAROISSE,TYPEVOEUX FROM MCE_FORM_VOEUX"
    Private Const SQLDELETEVOEUXMESSAGE As String = "DELETE MCE_FORM_VOEUX WHERE ID = @ID"

    ''' <summary>
    ''' {0} receives the calling method's name, and the caught exception's message is appended after
    ''' the colon. For example, a failing delete yields "...execute the 'DeleteVoeuxMessage' command
    ''' on the Mssql data source: " followed by the SQL error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Shared, so one logger serves every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Written only by SetConnectionString or the private property setter, and read again at the
    ''' start of every fetch or delete.
    ''' </summary>
    Private mConnectionString As String

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns a new list on each call; it is empty when the table has no rows.
    ''' </summary>
    Public Function FetchNousJoindreMessageList() As AlroToEmailServiceMessageList Implements IAlroToEmailServiceMessages.FetchNousJoindreMessageList

        Dim oNousJoindreMsgList As New AlroToEmailServiceMessageList
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        ' The connection is created before Try. If no connection string was set, ToString on
        ' Nothing throws a NullReferenceException here, which is neither logged nor wrapped in
        ' DALException.
        Dim cn As New SqlConnection(ConnectionString.ToString())

        ' Open is also outside Try, so a connection failure propagates as the raw SqlException,
        ' and the Finally cleanup does not run.
        cn.Open()

        Try

            cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHCNOUSJOINDREMESSAGE, cn)
            ' The command is handed to Session.BindToTransaction before it executes, so whatever
            ' that call sets on the command is in place when the reader opens.
            Session.BindToTransaction(cmd)

            dr = cmd.ExecuteReader()

            ' If mapping throws for any row (for example a NULL ID, or a column whose SQL type
            ' does not match its Get call), the loop stops and the exception is rethrown, so the
            ' caller receives no partial list.
            While dr.Read()
                oNousJoindreMsgList.Add(CreateNousJoindreFromDataReader(dr))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchNousJoindreMessageList'", ex)
            ' Logging comes first, and the rethrow wraps the original exception so its stack stays
            ' available as InnerException.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchNousJoindreMessageList") & ex.Message, ex)
        Finally
            ' Cleanup order: dispose the command, close the reader if it is still open, then close
            ' and dispose the connection.
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cn.Close()
            If Not cn Is Nothing Then cn.Dispose()
        End Try

        ' Reached only when Try completed, because every caught error is rethrown.
        Return oNousJoindreMsgList

    End Function

    ''' <summary>
    ''' Deletes the row whose ID matches. If no row matches, ExecuteNonQuery affects zero rows and
    ''' no error is raised, because the affected count is discarded.
    ''' </summary>
    Public Sub DeleteNousJoindreMessage(ByVal ID As Long) Implements IAlroToEmailServiceMessages.DeleteNousJoindreMessage

        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim cn As New SqlConnection(ConnectionString.ToString())

        cn.Open()

        Try

            cmd = MssqlCommun.CreateMssqlTextCommand(SQLDELETENOUSJOINDREMESSAGE, cn)
            Session.BindToTransaction(cmd)

            ' The Long argument is sent as SqlDbType.BigInt, matching the ID column read with
            ' GetInt64 during fetches.
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, ID)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteNousJoindreMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteNousJoindreMessage") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cn.Close()
            If Not cn Is Nothing Then cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Maps the reader's current row by ordinal, matching SQLFETCHCNOUSJOINDREMESSAGE. ID (ordinal
    ''' 0) is read without a null check. Every other column is assigned only when it is not DBNull,
    ''' so NULL columns leave the property at the new object's default. The typed getters require an
    ''' exact SQL type match, for example bigint for GetInt64 and int for GetInt32; a mismatch
    ''' throws InvalidCastException.
    ''' </summary>
    Private Function CreateNousJoindreFromDataReader(ByRef objReader As SqlDataReader) As AlroToEmailServiceMessage

        Dim msg As AlroToEmailServiceMessage = New AlroToEmailServiceMessage()

        With objReader

            msg.ID = .GetInt64(0)

            If Not objReader.IsDBNull(1) Then
                msg.ObjectID = .GetInt64(1)
            End If

            If Not objReader.IsDBNull(2) Then
                msg.DateReception = .GetDateTime(2)
            End If

            If Not objReader.IsDBNull(3) Then
                msg.Sexe = EncodeString(.GetString(3))
            End If

            If Not objReader.IsDBNull(4) Then
                msg.Prenom = EncodeString(.GetString(4))
            End If

            If Not objReader.IsDBNull(5) Then
                msg.Nom = EncodeString(.GetString(5))
            End If

            If Not objReader.IsDBNull(6) Then
                msg.Courriel = EncodeString(.GetString(6))
            End If

            If Not objReader.IsDBNull(7) Then
                msg.Organisme = EncodeString(.GetString(7))
            End If

            If Not objReader.IsDBNull(8) Then
                msg.Ville = EncodeString(.GetString(8))
            End If

            If Not objReader.IsDBNull(9) Then
                msg.CodePostal = EncodeString(.GetString(9))
            End If

            If Not objReader.IsDBNull(10) Then
                msg.LieuResidence = EncodeString(.GetString(10))
            End If

            If Not objReader.IsDBNull(11) Then
                ' TYPEMESSAGE is read with GetInt32, so the column must be SQL int.
                msg.TypeMesssage = .GetInt32(11)
            End If

            If Not objReader.IsDBNull(12) Then
                msg.Langue = EncodeString(.GetString(12))
            End If

            If Not objReader.IsDBNull(13) Then
                msg.Sujet = EncodeString(.GetString(13))
            End If

            If Not objReader.IsDBNull(14) Then
                ' MESSAGE is stored as read; every other text column in this mapper passes through
                ' EncodeString.
                msg.Message = .GetString(14)
            End If

            If Not objReader.IsDBNull(15) Then
                msg.PublicInfo = EncodeString(.GetString(15))
            End If

            If Not objReader.IsDBNull(16) Then
                msg.FormText = EncodeString(.GetString(16))
            End If

            If Not objReader.IsDBNull(17) Then
                msg.Telephone = EncodeString(.GetString(17))
            End If

            If Not objReader.IsDBNull(18) Then
                msg.Adresse = EncodeString(.GetString(18))
            End If

        End With

        Return msg

    End Function

    ''' <summary>
    ''' Follows the same open, bind, read and clean-up sequence as FetchNousJoindreMessageList, but
    ''' for MCE_FORM_VOEUX.
    ''' </summary>
    Public Function FetchVoeuxMessageList() As AlroToEmailServiceVoeuxList Implements IAlroToEmailServiceMessages.FetchVoeuxMessageList

        Dim oVoeuxMsgList As New AlroToEmailServiceVoeuxList
        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim cn As New SqlConnection(ConnectionString.ToString())

        cn.Open()

        Try

            cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHCVOEUXMESSAGE, cn)
            Session.BindToTransaction(cmd)

            dr = cmd.ExecuteReader()

            While dr.Read()
                ' Each row is converted by CreateVoeuxFromDataReader, which expects the 58-column
                ' order of SQLFETCHCVOEUXMESSAGE.
                oVoeuxMsgList.Add(CreateVoeuxFromDataReader(dr))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchVoeuxMessageList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchVoeuxMessageList") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cn.Close()
            If Not cn Is Nothing Then cn.Dispose()
        End Try

        Return oVoeuxMsgList

    End Function

    ''' <summary>
    ''' Same pattern as DeleteNousJoindreMessage, but against MCE_FORM_VOEUX. A missing ID deletes
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub DeleteVoeuxMessage(ByVal ID As Long) Implements IAlroToEmailServiceMessages.DeleteVoeuxMessage

        Dim dr As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim cn As New SqlConnection(ConnectionString.ToString())

        cn.Open()

        Try

            cmd = MssqlCommun.CreateMssqlTextCommand(SQLDELETEVOEUXMESSAGE, cn)
            Session.BindToTransaction(cmd)

            ' The ID is sent as BigInt, matching the GetInt64 read of ordinal 0 in
            ' CreateVoeuxFromDataReader.
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, ID)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteVoeuxMessage'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteVoeuxMessage") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cn.Close()
            If Not cn Is Nothing Then cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Maps one row by ordinal, matching SQLFETCHCVOEUXMESSAGE. Integer columns are at 3–6, 34, 43
    ''' and 57. Date columns are at 2, 7, 8, 44 and 45. MESSAGE at 36 is kept as read, and all other
    ''' text goes through EncodeString. NULL handling is the same as in
    ''' CreateNousJoindreFromDataReader: ID is required, and other NULL columns leave the property
    ''' at its default.
    ''' </summary>
    Private Function CreateVoeuxFromDataReader(ByRef objReader As SqlDataReader) As AlroToEmailServiceVoeux

        Dim msg As AlroToEmailServiceVoeux = New AlroToEmailServiceVoeux()

        With objReader

            msg.ID = .GetInt64(0)

            If Not objReader.IsDBNull(1) Then
                msg.ObjectID = .GetInt64(1)
            End If

            If Not objReader.IsDBNull(2) Then
                msg.DateReception = .GetDateTime(2)
            End If

            If Not objReader.IsDBNull(3) Then
                ' The AN* flags at ordinals 3 to 6 are read with GetInt32, so those columns must
                ' be SQL int.
                msg.AnMariage = .GetInt32(3)
            End If

            If Not objReader.IsDBNull(4) Then
                msg.AnNaissance = .GetInt32(4)
            End If

            If Not objReader.IsDBNull(5) Then
                msg.AnReligion = .GetInt32(5)
            End If

            If Not objReader.IsDBNull(6) Then
                msg.AnAutre = .GetInt32(6)
            End If

            If Not objReader.IsDBNull(7) Then
                msg.DateEven = .GetDateTime(7)
            End If

            If Not objReader.IsDBNull(8) Then
                msg.DateRequis = .GetDateTime(8)
            End If

            If Not objReader.IsDBNull(9) Then
                msg.Apellation = EncodeString(.GetString(9))
            End If

            If Not objReader.IsDBNull(10) Then
                msg.Prenom = EncodeString(.GetString(10))
            End If

            If Not objReader.IsDBNull(11) Then
                msg.Nom = EncodeString(.GetString(11))
            End If

            If Not objReader.IsDBNull(12) Then
                msg.Apellation2 = EncodeString(.GetString(12))
            End If

            If Not objReader.IsDBNull(13) Then
                msg.Prenom2 = EncodeString(.GetString(13))
            End If

            If Not objReader.IsDBNull(14) Then
                msg.Nom2 = EncodeString(.GetString(14))
            End If

            If Not objReader.IsDBNull(15) Then
                msg.Numero = EncodeString(.GetString(15))
            End If

            If Not objReader.IsDBNull(16) Then
                msg.Rue = EncodeString(.GetString(16))
            End If

            If Not objReader.IsDBNull(17) Then
                msg.App = EncodeString(.GetString(17))
            End If

            If Not objReader.IsDBNull(18) Then
                msg.CasePostal = EncodeString(.GetString(18))
            End If

            If Not objReader.IsDBNull(19) Then
                msg.Ville = EncodeString(.GetString(19))
            End If

            If Not objReader.IsDBNull(20) Then
                msg.Province = EncodeString(.GetString(20))
            End If

            If Not objReader.IsDBNull(21) Then
                msg.CodePostal = EncodeString(.GetString(21))
            End If

            If Not objReader.IsDBNull(22) Then
                msg.Telephone = EncodeString(.GetString(22))
            End If

            If Not objReader.IsDBNull(23) Then
                msg.AutApellation = EncodeString(.GetString(23))
            End If

            If Not objReader.IsDBNull(24) Then
                msg.AutPrenom = EncodeString(.GetString(24))
            End If

            If Not objReader.IsDBNull(25) Then
                msg.AutNom = EncodeString(.GetString(25))
            End If

            If Not objReader.IsDBNull(26) Then
                msg.AutNumero = EncodeString(.GetString(26))
            End If

            If Not objReader.IsDBNull(27) Then
                msg.AutRue = EncodeString(.GetString(27))
            End If

            If Not objReader.IsDBNull(28) Then
                msg.AutApp = EncodeString(.GetString(28))
            End If

            If Not objReader.IsDBNull(29) Then
                msg.AutCasePostal = EncodeString(.GetString(29))
            End If

            If Not objReader.IsDBNull(30) Then
                msg.AutVille = EncodeString(.GetString(30))
            End If

            If Not objReader.IsDBNull(31) Then
                msg.AutProvince = EncodeString(.GetString(31))
            End If

            If Not objReader.IsDBNull(32) Then
                msg.AutCodePostal = EncodeString(.GetString(32))
            End If

            If Not objReader.IsDBNull(33) Then
                msg.AutTelephone = EncodeString(.GetString(33))
            End If

            If Not objReader.IsDBNull(34) Then
                ' ADRESSEMESSAGE is an int column, unlike the text address fields before it.
                msg.AdresseMessage = .GetInt32(34)
            End If

            If Not objReader.IsDBNull(35) Then
                msg.Langue = EncodeString(.GetString(35))
            End If

            If Not objReader.IsDBNull(36) Then
                ' As in the other mapper, the message body skips EncodeString.
                msg.Message = .GetString(36)
            End If

            If Not objReader.IsDBNull(37) Then
                msg.AccuseReception = EncodeString(.GetString(37))
            End If

            If Not objReader.IsDBNull(38) Then
                msg.Courriel = EncodeString(.GetString(38))
            End If

            If Not objReader.IsDBNull(39) Then
                msg.Sujet = EncodeString(.GetString(39))
            End If

            If Not objReader.IsDBNull(40) Then
                msg.FormText = EncodeString(.GetString(40))
            End If

            If Not objReader.IsDBNull(41) Then
                msg.AdresseIP = EncodeString(.GetString(41))
            End If

            If Not objReader.IsDBNull(42) Then
                ' Ordinal 42 is the column written as ANAUTREprecisez in the SELECT list.
                msg.AnAutPrecisez = EncodeString(.GetString(42))
            End If

            If Not objReader.IsDBNull(43) Then
                msg.AnService = .GetInt32(43)
            End If

            If Not objReader.IsDBNull(44) Then
                msg.DateLiberation = .GetDateTime(44)
            End If

            If Not objReader.IsDBNull(45) Then
                msg.DateCeremonie = .GetDateTime(45)
            End If

            If Not objReader.IsDBNull(46) Then
                msg.Rang = EncodeString(.GetString(46))
            End If

            If Not objReader.IsDBNull(47) Then
                msg.AutRang = EncodeString(.GetString(47))
            End If

            If Not objReader.IsDBNull(48) Then
                msg.AutPosteTel = EncodeString(.GetString(48))
            End If

            If Not objReader.IsDBNull(49) Then
                msg.AutCourriel = EncodeString(.GetString(49))
            End If

            If Not objReader.IsDBNull(50) Then
                msg.PersRessAppelation = EncodeString(.GetString(50))
            End If

            If Not objReader.IsDBNull(51) Then
                msg.PersRessPrenom = EncodeString(.GetString(51))
            End If

            If Not objReader.IsDBNull(52) Then
                msg.PersRessNom = EncodeString(.GetString(52))
            End If

            If Not objReader.IsDBNull(53) Then
                msg.PersRessTelephone = EncodeString(.GetString(53))
            End If

            If Not objReader.IsDBNull(54) Then
                msg.PersRessCourriel = EncodeString(.GetString(54))
            End If

            If Not objReader.IsDBNull(55) Then
                msg.Titre = EncodeString(.GetString(55))
            End If

            If Not objReader.IsDBNull(56) Then
                msg.Paroisse = EncodeString(.GetString(56))
            End If

            If Not objReader.IsDBNull(57) Then
                ' TYPEVOEUX, the last column at ordinal 57, is stored in Type as an int.
                msg.Type = .GetInt32(57)
            End If

        End With

        Return msg

    End Function

    ''' <summary>
    ''' The value is stored unvalidated and takes effect on the next fetch or delete. Calling this
    ''' again changes only later calls, since each call builds its own connection.
    ''' </summary>
    Public Sub SetConnectionString(ByVal ConnectionStr As String) Implements IAlroToEmailServiceMessages.SetConnectionString

        mConnectionString = ConnectionStr

    End Sub

#End Region

#Region " Private "

    ''' <summary>
    ''' Private wrapper over mConnectionString. Each public method reads it through the getter when
    ''' it creates its connection.
    ''' </summary>
    Private Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(value As String)
            mConnectionString = value
        End Set
    End Property

#End Region

End Class
