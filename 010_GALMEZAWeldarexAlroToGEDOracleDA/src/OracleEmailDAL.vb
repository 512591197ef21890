' Reads and writes email records for the GED store in Oracle: the Email rows, their attachment
' rows in AttachedFile, and the MCE_FORM text linked to an email. Message, RTF body and attachment
' content is kept either as files on disk or as datafichier rows, depending on the
' StoreFileIntoFileSystem setting. Each command is built on the session's connection and bound to
' its transaction. Write methods open and commit a transaction only when the session has none, and
' otherwise join the caller's. Email inserts and updates first call the inherited object methods
' and only then write the Email row. Reader helpers map columns by position, and most failures are
' logged and rethrown as DALException.
Imports OracleClient = Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Objet

Public Class OracleEmailDAL
    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL

#Region "Constantes & variables membres "

    ''' <summary>
    ''' Format text for DALException messages. {0} receives the name of the failing method, and each
    ''' catch block appends the inner exception's Message after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' A single logger shared by every instance of this class. Each catch block writes the error
    ''' here before wrapping it.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Requêtes SQL"

    ''' <summary>
    ''' The column order here is the contract with CreateEmailObjectFromDataReader, which reads
    ''' ordinals 0 to 18 by position. A column inserted or moved before UNIQUEFILENAMEBODYRTF shifts
    ''' every later field. The two Microsoft365 columns are read by name, so their position does not
    ''' matter.
    ''' </summary>
    Private Const SQLFETCHEmail As String = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE FROM Email"
    Private Const SQLFETCHAttachedFile As String = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile"
    Private Const SQLFETCHFormText As String = "SELECT ID, ID_EMAIL, TYPE, FORMTEXT FROM MCE_FORM"

#End Region

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' retourne la connection à la base de données
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleClient.OracleConnection
        Get
            ' The session's connection, cast to the ODP.NET type. Every command in this class runs
            ' on it, and BindToTransaction then attaches the session's current transaction, if
            ' there is one.
            Return CType(MyBase.Session.Connection, OracleClient.OracleConnection)
        End Get
    End Property

#End Region

#Region "méthodes associés à la classe "
    ''' <summary>
    ''' Supprimer un objet Email
    ''' </summary>
    ''' <param name="obj">Object Email à supprimer </param>
    Public Sub DeleteEmail(ByVal obj As GED.GEDObjet) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.DeleteEmail
        ' Soft delete that is handled entirely by the inherited DeleteObjet. A DALException coming
        ' from it is passed through unchanged. Any other exception is logged and wrapped, so
        ' callers only ever see DALException.
        Try

            DeleteObjet(obj)

        Catch ex As DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEmail") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Permanent delete. It first collects every content reference of the email: datafichier ids
    ''' for the message, the RTF body and each attachment, and disk file names for the message and
    ''' each attachment. It then deletes the reference link and the object rows in one transaction.
    ''' After that it removes the datafichier rows one at a time, and removes the disk files last.
    ''' </summary>
    Public Sub DeleteEmailPermanently(ByVal obj As GED.GEDObjet) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.DeleteEmailPermanently

        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim raiseTransaction As Boolean
        ' The method owns the transaction only when the session has none open. When a caller
        ' already holds a transaction, every Begin, Commit and Rollback below is skipped and the
        ' caller decides the outcome.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            Dim sbRawData As System.Text.StringBuilder = New System.Text.StringBuilder()
            Dim sbFileData As System.Text.StringBuilder = New System.Text.StringBuilder()

            ' The email is loaded through Email.GetEmail before anything is deleted, because the
            ' ids and file names are unavailable once its rows are gone. Ids of 0 and empty names
            ' mean there is no stored content, so they are not collected.
            Dim objMail As Email = Email.GetEmail(obj.ID, Session)
            If Not objMail.IdRawData = 0 Then
                ' Entries are joined with a trailing space. For example, IdRawData 12, IdBodyRTF
                ' 15 and one attachment with RawDataID 20 produce "12 15 20 ", and this text is
                ' split again further down.
                sbRawData.Append(objMail.IdRawData.ToString() + " ")
            End If

            If Not String.IsNullOrEmpty(objMail.UniqueFileName) Then
                sbFileData.Append(objMail.UniqueFileName + " ")
            End If

            If Not objMail.IdBodyRTF = 0 Then
                sbRawData.Append(objMail.IdBodyRTF.ToString() + " ")
            End If

            If objMail.AttachedFileLst IsNot Nothing Then
                For Each fileJointe As AttachedFile In objMail.AttachedFileLst
                    If Not fileJointe.RawDataID = 0 Then
                        sbRawData.Append(fileJointe.RawDataID.ToString() + " ")
                    End If
                    If Not String.IsNullOrEmpty(fileJointe.UniqueFileName) Then
                        sbFileData.Append(fileJointe.UniqueFileName + " ")
                    End If
                Next
            End If
            objMail = Nothing

            Dim objRefList As ObjetRefList
            ' Only the first ObjetRef returned for this email as its first object is deleted. An
            ' empty or Nothing list skips this step.
            objRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            If Not objRefList Is Nothing AndAlso objRefList.Count > 0 Then
                Dim objRef As ObjetRef = objRefList(0)
                If Not objRef Is Nothing Then
                    objRef.Delete(MyBase.Session)
                End If
            End If

            'on supprime l'élement de la base de donnée
            DeleteObjetPermanently(obj)

            ' The email and its links are committed before the datafichier rows are touched. A
            ' later failure therefore rolls back only the per-row transaction that is open at that
            ' moment, and the email stays deleted.
            If raiseTransaction Then
                MyBase.Session.CommitTransaction()
            End If

            ' The trailing space is removed before splitting, because a final empty entry would
            ' make CLng fail. Continuing the example, "12 15 20" splits into "12", "15" and "20",
            ' and one DELETE runs for each.
            If Not String.IsNullOrEmpty(sbRawData.ToString) Then
                sbRawData.Remove(sbRawData.Length - 1, 1)
                Dim listRawDataToDelete As String() = sbRawData.ToString.Split(" "c)
                For Each rawDataTodelete As String In listRawDataToDelete

                    ' When this method owns the transaction, each datafichier row gets its own
                    ' transaction. If the third delete fails, the first two stay committed. Inside
                    ' a caller's transaction, all of them share the caller's outcome.
                    If raiseTransaction Then
                        MyBase.Session.BeginTransaction()
                    End If

                    ' The command variable is reused across iterations, so the previous command is
                    ' disposed before a new one is created. The Finally block disposes the last
                    ' one.
                    If Not oraCmd Is Nothing Then oraCmd.Dispose()
                    oraCmd = New OracleClient.OracleCommand
                    With oraCmd
                        .CommandType = System.Data.CommandType.Text
                        .Connection = Me.ConnexionOracle
                        MyBase.Session.BindToTransaction(oraCmd)
                        .CommandText = "DELETE from datafichier WHERE id = :id"
                        OracleCommon.AddParamToCommand(oraCmd, "id", OracleClient.OracleDbType.Int64, CLng(rawDataTodelete))
                        .ExecuteNonQuery()
                    End With

                    If raiseTransaction Then
                        MyBase.Session.CommitTransaction()
                    End If

                Next
            End If

            ' Disk files are removed only after every database delete has succeeded. An exception
            ' earlier in the method never reaches this step, so the files stay on disk.
            If Not String.IsNullOrEmpty(sbFileData.ToString) Then
                sbFileData.Remove(sbFileData.Length - 1, 1)
                Dim listFileDataToDelete As String() = sbFileData.ToString.Split(" "c)
                For Each uniqueFileName As String In listFileDataToDelete
                    'Suppression du fichier sur le disque , si il existe
                    AlroToUtils.DeleteFileFromDisk(uniqueFileName)
                Next
            End If

        Catch ex As Exception
            ' The rollback runs only when this method opened the transaction. In a caller's
            ' transaction the error is logged, wrapped and left for the caller to roll back.
            If raiseTransaction Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEmailPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEmailPermanently") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Retore un élement précedemment supprimé à la corbeille
    ''' </summary>
    ''' <param name="obj">Object à restaurer</param>
    Public Sub RestoreEmail(ByVal obj As GED.GEDObjet) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.RestoreEmail
        Try
            Me.RestoreObjet(obj)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreEmail") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Extraction d'un email
    ''' </summary>
    ''' <param name="EmailID">ID de l'email à extraire</param>
    ''' <returns>Retourne un objet EmailDocument</returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException">
    ''' Aucun record ne correspond au EmailID demandé.
    ''' </exception>
    Public Function FetchEmail(ByVal EmailID As Long, ByVal loadAllInfos As Boolean) As GALMEZA.Weldarex.AlroTo.GED.Email Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.FetchEmail
        ' Loads one Email row by object id. With loadAllInfos it also fills the generic object
        ' fields, the attachment list and the MCE form text. A missing row raises
        ' RecordInexistantException, which passes through unwrapped, and every other error becomes
        ' DALException.
        Dim objEmail As Email = Nothing
        Dim oraCmd As New OracleClient.OracleCommand
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        With oraCmd
            .CommandType = System.Data.CommandType.Text
            .Connection = Me.ConnexionOracle
            MyBase.Session.BindToTransaction(oraCmd)
            .CommandText = SQLFETCHEmail & " WHERE objetid = :dataid"
            OracleCommon.AddParamToCommand(oraCmd, "dataid", OracleClient.OracleDbType.Int64, EmailID)
        End With

        Try
            ' SingleRow lets the provider stop after the first row. objetid identifies a single
            ' email, so at most one row is expected.
            oraReader = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oraReader.Read Then
                objEmail = CreateEmailObjectFromDataReader(oraReader, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au EMAIL ID #" & EmailID)
            End If

            ' FetchFormText returns a new, empty MCE_Form when no MCE_FORM row exists, so the
            ' email then gets that object's default FormText instead of an error.
            If loadAllInfos Then
                objEmail.FormText = Me.FetchFormText(objEmail.ID).FormText
            End If

        Catch ex As RecordInexistantException
            ' Rethrown as is, so callers can tell a missing email apart from a data access
            ' failure.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchEmail") & ex.Message, ex)
        Finally
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
                oraReader.Dispose()
            End If
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return objEmail

    End Function


    ''' <summary>
    ''' Insertion d'un email
    ''' </summary>
    ''' <param name="newEmail">Objet Email à ajouter</param>
    Public Function InsertEmail(ByVal newEmail As Email) As Email Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.InsertEmail

        ' Same transaction ownership rule as the other write methods. The object row, any stored
        ' content, the Email row and the form text are all committed or rolled back together when
        ' this method owns the transaction.
        Dim raiseTransaction As Boolean
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            'Insertion des infos de base de l'email (la parti dans la GED )
            MyBase.SaveObjet(newEmail)

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = "INSERT INTO Email (objetid, typeemail, rawdataid, delivereddate, from_, sentto, copyto, blindcopyto, principal, form, uniquefilename, checksum, posteddate, bodyrtfid, guidexternal, subject, message, dateDuDocument, uniquefilenamebodyrtf, microsoft365id, microsoft365file ) VALUES (:DataId, :typeemail, :rawdataid, :delivereddate, :from_, :sentto, :copyto, :blindcopyto, :principal, :form, :uniquefilename, :checksum, :posteddate, :bodyrtfid, :guidexternal, :subject, :message, :dateDuDocument, :uniquefilenamebodyrtf, :microsoft365id, :microsoft365file )"
                With newEmail

                    ' Content is stored only for a new stream that has no storage yet, meaning
                    ' IdRawData is 0 and UniqueFileName is empty. An email that already points at
                    ' a datafichier row or a disk file is not written a second time.
                    If Not .StreamEmail Is Nothing AndAlso .IdRawData = 0 AndAlso String.IsNullOrEmpty(.UniqueFileName) Then
                        ' The setting must be exactly the text "TRUE". A missing key or any other
                        ' value, including "true", selects datafichier storage in the database.
                        If Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                            ' The stream is rewound to position 0 so that the whole message is
                            ' written even if the stream was read earlier.
                            .StreamEmail.Position = 0
                            .UniqueFileName = AlroToUtils.WriteFileToDisk(.StreamEmail)
                            .Checksum = AlroToUtils.CalculateFileCheckSum(.UniqueFileName)
                        Else
                            Dim rawData As New DataFichier
                            .StreamEmail.Position = 0
                            rawData.Data = .StreamEmail
                            rawData.Save(MyBase.Session)
                            .IdRawData = rawData.Id
                        End If
                    End If

                    ' The RTF body uses the same storage choice as the message. In file system
                    ' mode, though, only its file name is recorded: no checksum is computed for
                    ' the body.
                    If Not .StreamBody Is Nothing AndAlso .IdBodyRTF = 0 AndAlso String.IsNullOrEmpty(.UniqueFileNameBodyRTF) Then
                        If Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                            .StreamBody.Position = 0
                            .UniqueFileNameBodyRTF = AlroToUtils.WriteFileToDisk(.StreamBody)
                        Else
                            Dim rawData As New DataFichier
                            .StreamBody.Position = 0
                            rawData.Data = .StreamBody
                            rawData.Save(MyBase.Session)
                            .IdBodyRTF = rawData.Id
                        End If
                    End If

                    ' The :DataId value is read from newEmail.ID after SaveObjet has run.
                    ' Parameters are added in the same order as their placeholders in the INSERT,
                    ' and that order must be kept when editing the statement or this list.
                    OracleCommon.AddParamToCommand(oraCmd, "dataId", OracleClient.OracleDbType.Int64, .ID)
                    OracleCommon.AddParamToCommand(oraCmd, "typeemail", OracleClient.OracleDbType.Int16, .TypeEmail)

                    ' An id of 0 means no datafichier row, and it is written as NULL.
                    ' CreateEmailObjectFromDataReader skips NULL, which leaves 0 again when the
                    ' email is read back.
                    If .IdRawData = 0 Then
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, .IdRawData)
                    End If

                    ' Date.MinValue stands for no date and is stored as NULL. A NULL date read
                    ' back leaves the property at its default.
                    If .DeliveredDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "delivereddate", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "delivereddate", OracleClient.OracleDbType.Date, .DeliveredDate)
                    End If

                    ' In VB a string compared with String.Empty is also equal when it is Nothing.
                    ' Both an unset and an empty From are therefore stored as NULL, and the same
                    ' applies to the other text fields below.
                    If .From = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "from_", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "from_", OracleClient.OracleDbType.Varchar2, .From)
                    End If

                    If .SentTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "sentto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "sentto", OracleClient.OracleDbType.Varchar2, .SentTo)
                    End If

                    If .CopyTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "copyto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "copyto", OracleClient.OracleDbType.Varchar2, .CopyTo)
                    End If

                    If .BlindCopyTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "blindcopyto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "blindcopyto", OracleClient.OracleDbType.Varchar2, .BlindCopyTo)
                    End If

                    If .Principal = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "principal", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "principal", OracleClient.OracleDbType.Varchar2, .Principal)
                    End If

                    If .Form = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "form", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "form", OracleClient.OracleDbType.Varchar2, .Form)
                    End If

                    If .UniqueFileName = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, .UniqueFileName)
                    End If

                    If .Checksum = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "checksum", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "checksum", OracleClient.OracleDbType.Varchar2, .Checksum)
                    End If

                    If .PostedDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "posteddate", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "posteddate", OracleClient.OracleDbType.Date, .PostedDate)
                    End If

                    If .IdBodyRTF = 0 Then
                        OracleCommon.AddParamToCommand(oraCmd, "bodyrtfid", OracleClient.OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "bodyrtfid", OracleClient.OracleDbType.Int64, .IdBodyRTF)
                    End If

                    If .GuidExternal = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "guidexternal", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "guidexternal", OracleClient.OracleDbType.Varchar2, .GuidExternal)
                    End If

                    If .Subject = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "subject", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "subject", OracleClient.OracleDbType.Varchar2, .Subject)
                    End If

                    If .Message = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "message", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "message", OracleClient.OracleDbType.Varchar2, .Message)
                    End If

                    If .DateDuDocument = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "dateDuDocument", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "dateDuDocument", OracleClient.OracleDbType.Date, .DateDuDocument)
                    End If

                    If .UniqueFileNameBodyRTF = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilenamebodyrtf", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilenamebodyrtf", OracleClient.OracleDbType.Varchar2, .UniqueFileNameBodyRTF)
                    End If

                    If String.IsNullOrEmpty(.Microsoft365ID) Then
                        OracleCommon.AddParamToCommand(oraCmd, "microsoft365id", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "microsoft365id", OracleClient.OracleDbType.Varchar2, .Microsoft365ID)
                    End If

                    ' The flag is stored as the one-character text "1" or "0". On reading,
                    ' OracleCommon.SetBooleanFromChar turns it back into a Boolean.
                    OracleCommon.AddParamToCommand(oraCmd, "microsoft365file", OracleClient.OracleDbType.Char, IIf(.Microsoft365File, 1, 0).ToString())

                End With

                'Insertion de l'email dans la base de donnée
                .ExecuteNonQuery()

                ' The email row is committed only after the form text is written. When this
                ' method owns the transaction, a failure while writing the form text undoes
                ' the email as well.

                'Ecriture des informations de Formulaire avec traitement MCE
                If Not newEmail.FormText Is Nothing Then
                    ' FormText is inserted only when it is set. This runs inside the transaction
                    ' opened above, so InsertFormText does not commit on its own, and the MCE_Form
                    ' object it returns is not used here.
                    InsertFormText(New MCE_Form(newEmail.ID, newEmail.FormType, newEmail.FormText))
                End If

                If raiseTransaction Then
                    MyBase.Session.CommitTransaction()
                End If

            End With

        Catch ex As Exception
            ' Only the database work is rolled back. A file already written by WriteFileToDisk
            ' earlier in this call stays on disk.
            If raiseTransaction Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertEmail") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        ' The same instance is returned, now carrying the storage ids, file names and checksum
        ' assigned during the insert.
        Return newEmail
    End Function

    ''' <summary>
    ''' Mise à jour d'un email
    ''' </summary>
    ''' <param name="objEmail">Objet Email à mettre à jour</param>
    Public Sub UpdateEmail(ByVal objEmail As Email) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.UpdateEmail
        ' Same flow as InsertEmail, but UpdateObjet replaces SaveObjet and an UPDATE by objetid
        ' replaces the INSERT. Content is stored only for streams that have no storage yet.
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim raiseTransaction As Boolean
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            'Mise à jour des infos génériques de l'objet GED
            UpdateObjet(objEmail, True, True)
            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = "UPDATE Email SET typeemail=:typeemail, rawdataid=:rawdataid, delivereddate=:delivereddate, from_=:from_, sentto=:sentto, copyto=:copyto, blindcopyto=:blindcopyto, principal=:principal, form=:form, uniquefilename=:uniquefilename, checksum=:checksum, posteddate=:posteddate, bodyrtfid=:bodyrtfid, guidexternal=:guidexternal, subject=:subject, message=:message, dateDuDocument=:dateDuDocument, uniquefilenamebodyrtf=:uniquefilenamebodyrtf, microsoft365id=:microsoft365id, microsoft365file=:microsoft365file WHERE objetid = :dataId"

                With objEmail

                    ' An email that already has IdRawData or UniqueFileName keeps its existing
                    ' content, even when a new StreamEmail is supplied.
                    If Not .StreamEmail Is Nothing AndAlso .IdRawData = 0 AndAlso String.IsNullOrEmpty(.UniqueFileName) Then
                        If Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                            .StreamEmail.Position = 0
                            .UniqueFileName = AlroToUtils.WriteFileToDisk(.StreamEmail)
                            .Checksum = AlroToUtils.CalculateFileCheckSum(.UniqueFileName)
                        Else
                            Dim rawData As New DataFichier
                            .StreamEmail.Position = 0
                            rawData.Data = .StreamEmail
                            rawData.Save(MyBase.Session)
                            .IdRawData = rawData.Id
                        End If

                    End If

                    If Not .StreamBody Is Nothing AndAlso .IdBodyRTF = 0 AndAlso String.IsNullOrEmpty(.UniqueFileNameBodyRTF) Then

                        If Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                            .StreamBody.Position = 0
                            .UniqueFileNameBodyRTF = AlroToUtils.WriteFileToDisk(.StreamBody)
                        Else
                            Dim rawData As New DataFichier
                            .StreamBody.Position = 0
                            rawData.Data = .StreamBody
                            rawData.Save(MyBase.Session)
                            .IdBodyRTF = rawData.Id
                        End If
                    End If

                    OracleCommon.AddParamToCommand(oraCmd, "typeemail", OracleClient.OracleDbType.Int16, .TypeEmail)

                    If .IdRawData = 0 Then
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, .IdRawData)
                    End If

                    If .DeliveredDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "delivereddate", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "delivereddate", OracleClient.OracleDbType.Date, .DeliveredDate)
                    End If

                    If .From = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "from_", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "from_", OracleClient.OracleDbType.Varchar2, .From)
                    End If

                    If .SentTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "sentto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "sentto", OracleClient.OracleDbType.Varchar2, .SentTo)
                    End If

                    If .CopyTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "copyto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "copyto", OracleClient.OracleDbType.Varchar2, .CopyTo)
                    End If

                    If .BlindCopyTo = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "blindcopyto", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "blindcopyto", OracleClient.OracleDbType.Varchar2, .BlindCopyTo)
                    End If

                    If .Principal = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "principal", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "principal", OracleClient.OracleDbType.Varchar2, .Principal)
                    End If

                    If .Form = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "form", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "form", OracleClient.OracleDbType.Varchar2, .Form)
                    End If

                    If .UniqueFileName = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, .UniqueFileName)
                    End If

                    If .Checksum = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "checksum", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "checksum", OracleClient.OracleDbType.Varchar2, .Checksum)
                    End If

                    If .PostedDate = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "posteddate", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "posteddate", OracleClient.OracleDbType.Date, .PostedDate)
                    End If

                    If .IdBodyRTF = 0 Then
                        OracleCommon.AddParamToCommand(oraCmd, "bodyrtfid", OracleClient.OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "bodyrtfid", OracleClient.OracleDbType.Int64, .IdBodyRTF)
                    End If

                    If .GuidExternal = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "guidexternal", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "guidexternal", OracleClient.OracleDbType.Varchar2, .GuidExternal)
                    End If

                    If .Subject = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "subject", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "subject", OracleClient.OracleDbType.Varchar2, .Subject)
                    End If

                    If .Message = String.Empty Then
                        OracleCommon.AddParamToCommand(oraCmd, "message", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "message", OracleClient.OracleDbType.Varchar2, .Message)
                    End If

                    If .DateDuDocument = Date.MinValue Then
                        OracleCommon.AddParamToCommand(oraCmd, "dateDuDocument", OracleClient.OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "dateDuDocument", OracleClient.OracleDbType.Date, .DateDuDocument)
                    End If

                    If .UniqueFileNameBodyRTF = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilenamebodyrtf", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilenamebodyrtf", OracleClient.OracleDbType.Varchar2, .UniqueFileNameBodyRTF)
                    End If

                    If String.IsNullOrEmpty(.Microsoft365ID) Then
                        OracleCommon.AddParamToCommand(oraCmd, "microsoft365id", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "microsoft365id", OracleClient.OracleDbType.Varchar2, .Microsoft365ID)
                    End If

                    OracleCommon.AddParamToCommand(oraCmd, "microsoft365file", OracleClient.OracleDbType.Char, IIf(.Microsoft365File, 1, 0).ToString())

                    ' dataId is added last because :dataId is the last placeholder in the UPDATE,
                    ' in its WHERE clause.
                    OracleCommon.AddParamToCommand(oraCmd, "dataId", OracleClient.OracleDbType.Int64, .ID)

                End With

                .ExecuteNonQuery()

                'Mis à jour des informations de Formulaire dans le cas d'un traitement MCE
                If Not objEmail.FormText Is Nothing Then
                    ' UpdateFormText changes only an existing MCE_FORM row. If the email has none,
                    ' zero rows are updated, nothing is inserted and no error is raised.
                    UpdateFormText(New MCE_Form(objEmail.ID, objEmail.FormType, objEmail.FormText))
                End If

                If raiseTransaction Then
                    MyBase.Session.CommitTransaction()
                End If

            End With
        Catch ex As Exception
            If raiseTransaction Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateEmail") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Création d'un object Email depuis un OracleDataReader
    ''' </summary>
    ''' <param name="objReader">OracleDataReader à traiter</param>
    ''' <returns>Retourn un object Email</returns>
    Private Function CreateEmailObjectFromDataReader(ByRef objReader As OracleClient.OracleDataReader, ByVal loadAllInfos As Boolean) As Email

        ' Builds an Email from the current reader row. The reader must follow the SQLFETCHEmail
        ' column order for ordinals 0 to 18; any extra columns after those are ignored.
        Dim email As New Email

        With objReader
            email.ID = .GetInt64(0)
            ' TYPEEMAIL is read as Decimal, the type in which the provider returns this numeric
            ' column, and is then cast to the enum.
            email.TypeEmail = CType(.GetDecimal(1), Email.EMAILTYPE)

            ' A NULL column leaves the property at its default value, which reverses the mapping
            ' the insert and update methods apply when writing NULL.
            If Not .IsDBNull(2) Then email.IdRawData = .GetInt64(2)
            If Not .IsDBNull(3) Then email.DeliveredDate = .GetDateTime(3)
            If Not .IsDBNull(4) Then email.From = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then email.SentTo = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then email.CopyTo = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then email.BlindCopyTo = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then email.Principal = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then email.Form = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then email.UniqueFileName = BaseDAL.EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then email.Checksum = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then email.PostedDate = .GetDateTime(12)
            If Not .IsDBNull(13) Then email.IdBodyRTF = .GetInt64(13)
            If Not .IsDBNull(14) Then email.GuidExternal = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then email.Subject = BaseDAL.EncodeString(.GetString(15))
            ' Unlike the other text columns, MESSAGE is assigned without BaseDAL.EncodeString.
            If Not .IsDBNull(16) Then email.Message = .GetString(16)
            If Not .IsDBNull(17) Then email.DateDuDocument = .GetDateTime(17)
            If Not .IsDBNull(18) Then email.UniqueFileNameBodyRTF = BaseDAL.EncodeString(.GetString(18))
            ' These two columns are found by name with GetOrdinal, so their position in the SELECT
            ' does not matter. GetEmailsListByDates can therefore add CREELE without affecting
            ' them.
            If Not .IsDBNull(.GetOrdinal("Microsoft365File")) Then email.Microsoft365File = OracleCommon.SetBooleanFromChar(.GetString(.GetOrdinal("Microsoft365File")))
            If Not .IsDBNull(.GetOrdinal("Microsoft365Id")) Then email.Microsoft365ID = .GetString(.GetOrdinal("Microsoft365Id"))

        End With

        ' With loadAllInfos, two more queries run while the caller's reader is still open:
        ' FetchObjet for the generic object fields, and the attachment list. FetchAttachedFileList
        ' gives Nothing when the email has no attachments.
        If loadAllInfos Then
            MyBase.FetchObjet(email)
            email.AttachedFileLst = Me.FetchAttachedFileList(email.ID)
        End If

        Return email

    End Function


#Region "Attached File (Fichiers joints) "
    ''' <summary>
    ''' Charge une liste d'AttachedFile 
    ''' </summary>
    ''' <param name="EmailID">ID de l'Email</param>
    ''' <returns>Retourne AttachedFileList</returns>
    Private Function FetchAttachedFileList(ByVal EmailID As Long) As AttachedFileList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.FetchAttachedFileList
        ' Loads all attachments of one email, in the order the database returns them. This member
        ' is Private but implements the interface, so it can still be called through IEmailDAL.
        Dim lstAttachedFile = New AttachedFileList
        Dim oraCmd As New OracleClient.OracleCommand
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        With oraCmd
            .CommandType = System.Data.CommandType.Text
            .Connection = Me.ConnexionOracle
            MyBase.Session.BindToTransaction(oraCmd)
            .CommandText = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile WHERE objetid = :dataid"
            OracleCommon.AddParamToCommand(oraCmd, "dataid", OracleClient.OracleDbType.Int64, EmailID)
        End With

        Try
            oraReader = oraCmd.ExecuteReader
            While oraReader.Read
                lstAttachedFile.Add(Me.CreateAttachedFileObjectFromDataReader(oraReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAttachedFileList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAttachedFileList") & ex.Message, ex)
        Finally
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
                oraReader.Dispose()
            End If
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
            ' An empty list becomes Nothing, so callers test for Nothing and never see a
            ' zero-count list. Because this runs in Finally, it also runs when an exception is
            ' propagating.
            If lstAttachedFile.Count = 0 Then lstAttachedFile = Nothing
        End Try

        Return lstAttachedFile

    End Function

    ''' <summary>
    ''' Insert un nouveau fichier AttachedFile
    ''' </summary>
    ''' <param name="newAttachedFile">AttachedFile à ajouter</param>
    ''' <param name="fileStream">stream contenant les données du fichier</param>
    ''' <returns>True si ok sinon provoque une Exception</returns>
    Public Function InsertAttachedFile(ByVal newAttachedFile As AttachedFile, ByVal fileStream As System.IO.Stream) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.InsertAttachedFile
        ' Stores the attachment content when a stream is given, then inserts the AttachedFile row.
        ' It returns True on success and throws DALException otherwise, so False is never
        ' returned.
        Dim raiseTransaction As Boolean
        Dim result As Boolean
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            ' With no stream, nothing is stored, and the row keeps whatever RawDataID,
            ' UniqueFileName and Checksum the object already holds. In file system mode a checksum
            ' is computed from the written file.
            If fileStream IsNot Nothing Then
                If Configuration.ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                    newAttachedFile.UniqueFileName = AlroToUtils.WriteFileToDisk(fileStream)
                    newAttachedFile.Checksum = AlroToUtils.CalculateFileCheckSum(newAttachedFile.UniqueFileName)
                Else
                    Dim rawData As New DataFichier
                    rawData.Data = fileStream
                    rawData.Save(MyBase.Session)
                    newAttachedFile.RawDataID = rawData.Id
                End If
            End If

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                Session.BindToTransaction(oraCmd)
                .CommandText = "INSERT INTO ATTACHEDFILE (objetid, rawdataid, filename, uniquefilename, checksum, contenttype) VALUES (:DataId, :rawdataid, :filename, :uniquefilename, :checksum, :contenttype)"
                With newAttachedFile

                    OracleCommon.AddParamToCommand(oraCmd, "dataId", OracleClient.OracleDbType.Int64, .ObjetID)

                    If .RawDataID = 0 Then
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, .RawDataID)
                    End If

                    If .FileName = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "filename", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "filename", OracleClient.OracleDbType.Varchar2, .FileName)
                    End If

                    If .UniqueFileName = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "uniquefilename", OracleClient.OracleDbType.Varchar2, .UniqueFileName)
                    End If

                    If .Checksum = Nothing Then
                        OracleCommon.AddParamToCommand(oraCmd, "checkSum", OracleClient.OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(oraCmd, "checkSum", OracleClient.OracleDbType.Varchar2, .Checksum)
                    End If

                    ' ContentType is the only value passed without a Nothing-to-NULL check.
                    OracleCommon.AddParamToCommand(oraCmd, "contenttype", OracleClient.OracleDbType.Varchar2, .ContentType)

                End With

                'Insertion de l'attachedfile dans la base de donnée
                .ExecuteNonQuery()

                If raiseTransaction Then MyBase.Session.CommitTransaction()

                result = True

            End With
        Catch ex As Exception
            If raiseTransaction Then MyBase.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertAttachedFile") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        ' result is set to True only after the insert and the commit, when this method owns the
        ' transaction.
        Return result

    End Function

    ''' <summary>
    ''' Supprimer un AttachedFile 
    ''' </summary>
    ''' <param name="attachedFileID">ID du fichier joint</param>
    ''' <param name="dataID">ID de l'objet auquel est attaché le fichier joint.</param>
    ''' <returns>True si ok sinon provoque une exception</returns>
    Public Function DeleteAttachedFile(ByVal attachedFileID As Long, ByVal dataID As Long, ByVal rawDataID As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.DeleteAttachedFile
        ' Deletes one attachment row, then the datafichier row with id rawDataID. When this method
        ' owns the transaction, each delete is committed separately, so a failure in the second
        ' leaves the attachment row already removed.
        Dim raiseTransaction As Boolean
        Dim result As Boolean
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)

                ' All three keys must match. A NULL rawdataid is compared as 0, so an
                ' attachment with no datafichier row is removed when rawDataID is 0.
                .CommandText = "DELETE FROM ATTACHEDFILE WHERE attachedfileid=:attachedfileid AND objetid=:DataId AND NVL(rawdataid, 0)=:rawdataid"
                OracleCommon.AddParamToCommand(oraCmd, "attachedfileid", OracleClient.OracleDbType.Int64, attachedFileID)
                OracleCommon.AddParamToCommand(oraCmd, "dataId", OracleClient.OracleDbType.Int64, dataID)
                OracleCommon.AddParamToCommand(oraCmd, "rawdataid", OracleClient.OracleDbType.Int64, rawDataID)

                .ExecuteNonQuery()
                ' The attachment row is committed before the content row is deleted. The rollback
                ' in the catch block can only undo the second transaction.
                If raiseTransaction Then
                    MyBase.Session.CommitTransaction()
                End If

                If Not String.IsNullOrEmpty(rawDataID.ToString()) Then
                    ' A new transaction is opened only when this method owns them. Inside a
                    ' caller's transaction, both deletes share the caller's transaction.
                    If raiseTransaction Then
                        MyBase.Session.BeginTransaction()
                    End If

                    If Not oraCmd Is Nothing Then oraCmd.Dispose()
                    oraCmd = New OracleClient.OracleCommand
                    With oraCmd
                        .CommandType = System.Data.CommandType.Text
                        .Connection = Me.ConnexionOracle
                        MyBase.Session.BindToTransaction(oraCmd)
                        .CommandText = "DELETE from datafichier WHERE id = :id"
                        OracleCommon.AddParamToCommand(oraCmd, "id", OracleClient.OracleDbType.Int64, rawDataID)
                        ' Deleting the content row gets a 180-second timeout instead of the
                        ' command default.
                        .CommandTimeout = 180
                        .ExecuteNonQuery()
                        If raiseTransaction Then
                            MyBase.Session.CommitTransaction()
                        End If
                    End With
                End If

                result = True
            End With

        Catch ex As Exception
            If raiseTransaction Then MyBase.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAttachedFile") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' charge un object AttachedFile depuis la base de données
    ''' </summary>
    ''' <param name="attachedFileID">Identifiant du AttachedFile à charger</param>
    ''' <returns>Object AttachedFile</returns>
    Private Function FetchAttachedFile(ByVal attachedFileID As Long) As AttachedFile Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.FetchAttachedFile
        ' Loads one attachment by its own id. A missing row raises RecordInexistantException
        ' unwrapped, and other errors become DALException.
        Dim objAttachedFile As New AttachedFile
        Dim oraCmd As New OracleClient.OracleCommand
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        With oraCmd
            .CommandType = System.Data.CommandType.Text
            .Connection = Me.ConnexionOracle
            MyBase.Session.BindToTransaction(oraCmd)
            .CommandText = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile WHERE attachedfileid = :dataid"
            OracleCommon.AddParamToCommand(oraCmd, "dataid", OracleClient.OracleDbType.Int64, attachedFileID)
        End With

        Try
            oraReader = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oraReader.Read Then
                objAttachedFile = Me.CreateAttachedFileObjectFromDataReader(oraReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au AttachedFile ID #" & attachedFileID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAttachedFile") & ex.Message, ex)
        Finally
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
                oraReader.Dispose()
            End If
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return objAttachedFile

    End Function

    ''' <summary>
    ''' Indique qu'un objet EMAIL a des fichiers joints, pas d'objet AttachedFile car ca peut créer un bloquagge dans le cas des affichages d'information en list 
    ''' </summary>
    ''' <param name="IdObjet">Identifiant de l'email</param>
    ''' <returns>True s'il contient des fichiers joints</returns>
    Public Function HasAttachedFiles(ByVal IdObjet As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.HasAttachedFiles
        ' Answers with a COUNT(*) instead of loading AttachedFile objects, which the summary gives
        ' as the way to avoid blocking when lists are displayed. Any count above 0 gives True.
        Dim res As Boolean = False
        Dim cmd As OracleClient.OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) AS compte from AttachedFile where OBJETID = :IdObjet", Me.ConnexionOracle)
        MyBase.Session.BindToTransaction(cmd)
        OracleCommon.AddParamToCommand(cmd, "IDOBJET", OracleClient.OracleDbType.Int64, IdObjet)
        Try
            If CLng(cmd.ExecuteScalar()) > 0 Then res = True
        Catch ex As Exception
            m_logger.Error("Erreur HasAttachedFiles", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasAttachedFiles") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Création d'un objet AttachedFile depuis un OracleDataReader
    ''' </summary>
    ''' <param name="objReader">OracleDataReader à traiter</param>
    ''' <returns>Retourne un Object AttachedFile</returns>
    Private Function CreateAttachedFileObjectFromDataReader(ByRef objReader As OracleClient.OracleDataReader) As AttachedFile

        ' Reads AttachedFile columns by position, in the order ATTACHEDFILEID, OBJETID, RAWDATAID,
        ' FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE used by both attachment SELECTs. NULL
        ' columns leave their defaults.
        Dim objAttachedFile As New AttachedFile
        With objReader
            objAttachedFile.ID = .GetInt64(0)
            objAttachedFile.ObjetID = .GetInt64(1)
            If Not .IsDBNull(2) Then objAttachedFile.RawDataID = .GetInt64(2)
            If Not .IsDBNull(3) Then objAttachedFile.FileName = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objAttachedFile.UniqueFileName = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objAttachedFile.Checksum = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objAttachedFile.ContentType = BaseDAL.EncodeString(.GetString(6))
        End With

        Return objAttachedFile

    End Function

#End Region

    ''' <summary>
    ''' Retourne la liste des emails d'un dossier
    ''' </summary>
    ''' <returns>Liste des emails retrouvés</returns>
    Public Function GetEMailsListFromFolder(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Email) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.GetEMailsListFromFolder
        ' Finds email ids for a folder with one query, then loads each email in full through
        ' Email.GetEmail, ordered by id. A folder with no emails gives an empty list, never
        ' Nothing.
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        Dim lstEMailFound As SortableBindingList(Of Email) = New SortableBindingList(Of Email)

        ' Non-recursive case: direct children of idFolder in the given convention that have an
        ' EMAIL row, are of type 11 and are not flagged 'O' in supprime.
        Dim strSql As String = "SELECT id, type, idparent " &
            "FROM objet INNER JOIN EMAIL ON id = EMAIL.OBJETID " &
            "WHERE idconvention = :idconvention and idparent = :idfolder AND type = 11 and supprime <> 'O' "

        ' Recursive case: walks the object tree down from the folder row with CONNECT BY. The type
        ' and supprime filters are applied after the walk, so objects under a flagged subfolder
        ' are still returned when they are not flagged themselves. idconvention is checked only on
        ' the starting row.
        Dim strSqlrecurse As String = "SELECT id " &
            "FROM (SELECT id " &
            "FROM (SELECT id, idParent, type, supprime FROM objet " &
            "    START WITH idconvention = :idconvention and id = :idFolder " &
            "      CONNECT BY idParent = PRIOR id) WHERE type IN (11, 3, 13) and supprime <> 'O') " &
            "INNER JOIN EMAIL ON id = EMAIL.OBJETID "

        If recursiveInSubFolders Then
            strSql = strSqlrecurse
        End If
        Try

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = strSql
                .CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
                MyBase.Session.BindToTransaction(oraCmd)

                OracleCommon.AddParamToCommand(oraCmd, "idconvention", OracleClient.OracleDbType.Int64, idConvention)
                OracleCommon.AddParamToCommand(oraCmd, "idFolder", OracleClient.OracleDbType.Int64, idFolder)
                ' Both queries end without ORDER BY, so appending it here covers either one. The
                ' two parameters bind in the same order as :idconvention and :idFolder appear in
                ' both texts.
                .CommandText &= " order by id "
                oraReader = .ExecuteReader()
                Dim idObjet As Long
                While oraReader.Read()
                    idObjet = oraReader.GetInt64(oraReader.GetOrdinal("id"))
                    ' Each id triggers a separate Email.GetEmail load while this reader stays
                    ' open, so n emails cost n more queries.
                    lstEMailFound.Add(Email.GetEmail(idObjet, Me.Session))

                End While
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetFilesListFromFolder'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolder") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
            End If
        End Try

        Return lstEMailFound

    End Function

    ''' <summary>
    ''' Variant of the folder listing with optional filters on administrative unit and calendar
    ''' state. The query is always the non-recursive one.
    ''' </summary>
    Public Function GetEMailsListFromFolderExportMassif(ByVal idConvention As Long, ByVal idFolder As Long, ByVal recursiveInSubFolders As Boolean, ByVal unitAdm As Long, ByVal etat As String) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Email) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.GetEMailsListFromFolderExportMassif
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        Dim lstEMailFound As SortableBindingList(Of Email) = New SortableBindingList(Of Email)

        ' CALENDRIER is a LEFT OUTER JOIN, so emails without a calendar row are kept unless the
        ' etat filter below is applied.
        Dim strSql As String = "SELECT id, type, idparent " &
            "FROM objet INNER JOIN EMAIL ON id = EMAIL.OBJETID LEFT OUTER JOIN CALENDRIER ON CALENDRIER.IDOBJET = OBJET.ID " &
            "WHERE idconvention = :idconvention and idparent = :idfolder AND type = 11 and supprime <> 'O' "
        Try

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = strSql
                .CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
                MyBase.Session.BindToTransaction(oraCmd)

                OracleCommon.AddParamToCommand(oraCmd, "idconvention", OracleClient.OracleDbType.Int64, idConvention)
                OracleCommon.AddParamToCommand(oraCmd, "idFolder", OracleClient.OracleDbType.Int64, idFolder)
                ' unitAdm above 0 filters on that unit, and -1 keeps only objects with no unit. 0
                ' and other negative values add no filter. For example, unitAdm 7 appends "=
                ' :iduniteadministrative" bound to 7.
                If unitAdm > 0 Then
                    .CommandText &= " and OBJET.IDUNITEADMINISTRATIVE = :iduniteadministrative"
                    OracleCommon.AddParamToCommand(oraCmd, "iduniteadministrative", OracleClient.OracleDbType.Int64, unitAdm)
                ElseIf unitAdm = -1 Then
                    .CommandText &= " and OBJET.IDUNITEADMINISTRATIVE is null"
                End If
                ' Any etat other than "-1" requires an equal CALENDRIER.ETAT. Emails with no
                ' calendar row have a NULL ETAT, so they drop out whenever this filter is active.
                If Not etat = "-1" Then
                    .CommandText &= " and CALENDRIER.ETAT = :etat"
                    OracleCommon.AddParamToCommand(oraCmd, "etat", OracleClient.OracleDbType.Varchar2, etat)
                End If
                .CommandText &= " order by id "
                oraReader = .ExecuteReader()
                Dim idObjet As Long
                While oraReader.Read()
                    idObjet = oraReader.GetInt64(oraReader.GetOrdinal("id"))
                    lstEMailFound.Add(Email.GetEmail(idObjet, Me.Session))

                End While
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetFilesListFromFolderExportMassif'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFilesListFromFolderExportMassif") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
            End If
        End Try

        Return lstEMailFound

    End Function

    ''' <summary>
    ''' Retourne un Email à partir de ces dates de creation
    ''' </summary>
    ''' <param name="dateCreation">Date de création</param>
    ''' <returns>Liste de docs retrouvés</returns>
    Public Function GetEmailsListByDates(ByVal dateCreation As Date) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Email) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.GetEmailsListByDates
        ' Returns every email whose object was created on or after dateCreation, comparing against
        ' OBJET.CREELE. No ORDER BY is given, so the row order is the database's.
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        Dim lstEMailFound As SortableBindingList(Of Email) = New SortableBindingList(Of Email)

        Dim strSql As String = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE,DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE, CREELE  FROM Email" &
         " INNER JOIN OBJET ON OBJETID = OBJET.ID" &
         " WHERE CREELE >= :dateCreation"
        Try

            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = strSql
                .CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
                MyBase.Session.BindToTransaction(oraCmd)

                OracleCommon.AddParamToCommand(oraCmd, "dateCreation", OracleClient.OracleDbType.Date, dateCreation)

                oraReader = .ExecuteReader()
                While oraReader.Read()
                    ' Each row is built with loadAllInfos True, which loads the object fields and
                    ' attachments. MCE form text is not loaded here, unlike FetchEmail.
                    lstEMailFound.Add(Me.CreateEmailObjectFromDataReader(oraReader, True))
                End While
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetEmailsListByDates'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEmailsListByDates") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
            End If

        End Try

        Return lstEMailFound
    End Function

    ''' <summary>
    ''' Retourne une ligne contenant le sujet et l'identifiant '(#id)' s'il y a d'autres Emails, possedant la même empreinte (checksum)
    ''' </summary>
    ''' <param name="checkSum">checksum à verifier </param>
    ''' <returns>chaine vide s'il n'y a pas d'autres Emails possedant la même empreinte (checksum), sinon une ligne contenant le sujet et l'identifiant '(#id)'</returns>
    Public Function GetDuplicateEmailSequence(ByVal checkSum As String) As String Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.GetDuplicateEmailSequence
        ' Looks up emails with the given checksum and describes only the first row returned. With
        ' no ORDER BY, which match comes first is up to the database.
        Dim sqlText As String = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE FROM Email Where CHECKSUM = :checksum"
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim oraReader As OracleClient.OracleDataReader = Nothing
        Dim resultat As String = String.Empty
        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(sqlText, Me.ConnexionOracle)
            MyBase.Session.BindToTransaction(oraCmd)
            OracleCommon.AddParamToCommand(oraCmd, "checksum", OracleClient.OracleDbType.Varchar2, checkSum)
            oraReader = oraCmd.ExecuteReader()
            ' For subject "Invoice" and OBJETID 42 the result is "Invoice(#42) ". A NULL subject
            ' gives "(#42) ", and no match returns String.Empty.
            If oraReader.Read Then
                If Not oraReader.IsDBNull(15) Then resultat &= BaseDAL.EncodeString(oraReader.GetString(15))
                resultat &= "(#" & oraReader.GetInt64(0) & ") "
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDuplicateEmailSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDuplicateEmailSequence") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then oraReader.Close()
        End Try

        Return resultat
    End Function

#Region "Formulaire activé en GED : MCE_Form avec traitement MCE "

    ''' <summary>
    ''' Insertion des data du formulaire bénéficiant d'un traitement MCE depuis Scanning
    ''' </summary>
    ''' <param name="newFormText">Objet newFormText contenant toutes les infos à insérer</param>
    ''' <returns>MCE_Form object (representant ce que l'on a inséré)</returns>
    Private Function InsertFormText(ByVal newFormText As MCE_Form) As MCE_Form
        ' Inserts one MCE_FORM row, then returns it read back by email id. The ID column is not
        ' supplied by the insert. Called from InsertEmail, it joins that transaction and does not
        ' commit.
        Dim raiseTransaction As Boolean
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = "INSERT INTO MCE_FORM (Id_Email, Type, FormText) VALUES (:Id_Email, :type, :FormText)"
                With newFormText
                    OracleCommon.AddParamToCommand(oraCmd, "Id_Email", OracleClient.OracleDbType.Int64, .Id_Email)
                    OracleCommon.AddParamToCommand(oraCmd, "Type", OracleClient.OracleDbType.Int16, .FormType)
                    OracleCommon.AddParamToCommand(oraCmd, "FormText", OracleClient.OracleDbType.Varchar2, .FormText)
                End With
                'Insertion des FormTexts dans la base de données
                .ExecuteNonQuery()

                ' The read-back runs after the commit, or inside the caller's transaction, so it
                ' sees the row just written, including its ID.
                If raiseTransaction Then
                    MyBase.Session.CommitTransaction()
                End If

                'Recup des données du formulaire
                newFormText = Me.FetchFormText(newFormText.Id_Email)

            End With
        Catch ex As Exception
            If raiseTransaction Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertFormText") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return newFormText
    End Function

    ''' <summary>
    ''' Mise à jour des données d'un FormText bénéficiant du traitement MCE depuis Scanning
    ''' </summary>
    ''' <param name="objFormText">FormText à mettre à jour</param>
    Private Sub UpdateFormText(ByVal objFormText As MCE_Form)
        ' Updates Type and FormText of the MCE_FORM row matching Id_Email. The number of affected
        ' rows is not checked, so a missing row passes silently.
        Dim oraCmd As OracleClient.OracleCommand = Nothing
        Dim raiseTransaction As Boolean
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            raiseTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            oraCmd = New OracleClient.OracleCommand
            With oraCmd
                .CommandType = System.Data.CommandType.Text
                .Connection = Me.ConnexionOracle
                MyBase.Session.BindToTransaction(oraCmd)
                .CommandText = "UPDATE MCE_FORM SET Type=:Type, FormText=:FormText WHERE Id_Email = :Id_Email"
                With objFormText
                    OracleCommon.AddParamToCommand(oraCmd, "Type", OracleClient.OracleDbType.Int16, .FormType)
                    OracleCommon.AddParamToCommand(oraCmd, "FormText", OracleClient.OracleDbType.Varchar2, .FormText)
                    OracleCommon.AddParamToCommand(oraCmd, "Id_Email", OracleClient.OracleDbType.Int64, .Id_Email)
                End With
                'MAJ de l'objet FormText dans la base de données
                .ExecuteNonQuery()

                If raiseTransaction Then
                    MyBase.Session.CommitTransaction()
                End If

            End With
        Catch ex As Exception
            If raiseTransaction Then
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateFormText") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Récupération des données d'un FormText bénéficiant du traitement MCE depuis Scanning (via Email uniquement )
    ''' </summary>
    ''' <param name="EmailID">ID du Mail</param>
    ''' <returns>Retourn un object MCE_Form</returns>
    Private Function FetchFormText(ByVal EmailID As Long) As MCE_Form
        ' Reads the MCE_FORM row of an email. With no row, the freshly created MCE_Form is
        ' returned instead of Nothing or an exception.
        Dim objText As New MCE_Form
        Dim oraCmd As New OracleClient.OracleCommand
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        With oraCmd
            .CommandType = System.Data.CommandType.Text
            .Connection = Me.ConnexionOracle
            MyBase.Session.BindToTransaction(oraCmd)
            .CommandText = "SELECT ID, ID_EMAIL, TYPE, FORMTEXT FROM MCE_FORM WHERE ID_Email = :EmailID"
            OracleCommon.AddParamToCommand(oraCmd, "EmailID", OracleClient.OracleDbType.Int64, EmailID)
        End With

        Try
            oraReader = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            ' SingleRow reads at most one form per email. If several rows share an ID_EMAIL, only
            ' the first one the database returns is used.
            If oraReader.Read Then objText = Me.CreateMCEFormObjectFromDataReader(oraReader)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchFormText") & ex.Message, ex)
        Finally
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
                oraReader.Dispose()
            End If
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return objText
    End Function

    ''' <summary>
    '''  Méthode permettant de charger une instance de Form avec data et traitement MCE depuis Scanning 
    ''' </summary>
    ''' <param name="objReader">Object OracleDataReader a scanner pour la recup des infos</param>
    ''' <returns>Object Form</returns>
    Private Function CreateMCEFormObjectFromDataReader(ByRef objReader As OracleClient.OracleDataReader) As MCE_Form
        ' Maps ID, ID_EMAIL, TYPE and FORMTEXT by position. TYPE is read as Int32 and cast to the
        ' form type enum, and a NULL type or text leaves the default.
        Dim objText As New MCE_Form
        With objReader
            objText.Id = .GetInt64(0)
            objText.Id_Email = .GetInt64(1)
            If Not .IsDBNull(2) Then objText.FormType = CType(.GetInt32(2), MCE_Form.eFORMTYPE)
            If Not .IsDBNull(3) Then objText.FormText = BaseDAL.EncodeString(.GetString(3))
        End With

        Return objText
    End Function

#End Region

#Region "Office 365 "


    ''' <summary>
    ''' Extraction d'un email
    ''' </summary>
    ''' <param name="Id365">ID365 de l'email à extraire</param>
    ''' <returns>Retourne un objet EmailDocument</returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.RecordInexistantException">
    ''' Aucun record ne correspond au EmailID demandé.
    ''' </exception>
    Public Function FetchEmail365(ByVal Id365 As String) As GALMEZA.Weldarex.AlroTo.GED.Email Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IEmailDAL.FetchEmail365
        ' Finds an email by its Microsoft365 id instead of its object id. A missing row raises
        ' RecordInexistantException unwrapped.
        Dim objEmail As Email = Nothing
        Dim oraCmd As New OracleClient.OracleCommand
        Dim oraReader As OracleClient.OracleDataReader = Nothing

        With oraCmd
            .CommandType = System.Data.CommandType.Text
            .Connection = Me.ConnexionOracle
            MyBase.Session.BindToTransaction(oraCmd)
            .CommandText = SQLFETCHEmail & " WHERE microsoft365ID = :microsoft365ID"
            OracleCommon.AddParamToCommand(oraCmd, "microsoft365ID", OracleClient.OracleDbType.Varchar2, Id365)
        End With

        Try
            oraReader = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If oraReader.Read Then
                ' Built with loadAllInfos False: only the Email columns are filled, with no
                ' generic object fields, attachments or form text.
                objEmail = CreateEmailObjectFromDataReader(oraReader, False)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au EMAIL ID365 #" & Id365)
            End If


        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchEmail365'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchEmail365") & ex.Message, ex)
        Finally
            If Not oraReader Is Nothing AndAlso Not oraReader.IsClosed Then
                oraReader.Close()
                oraReader.Dispose()
            End If
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return objEmail

    End Function


#End Region

#End Region

End Class
