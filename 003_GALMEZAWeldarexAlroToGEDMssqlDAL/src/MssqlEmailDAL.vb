' Stores and loads email documents in SQL Server. The Email table holds message metadata,
' AttachedFile holds attachments and MCE_FORM holds form text, while raw content goes either to
' disk or to datafichier rows depending on the StoreFileIntoFileSystem app setting. Write methods
' share one pattern: they open a session transaction only when none is active, bind every
' SqlCommand to the session's transaction, and commit or roll back only what they opened, so a
' caller can group several calls in one transaction. Reads turn reader rows into Email,
' AttachedFile and MCE_Form objects through positional helper functions, and full loads chain the
' object fetch, the attachment list and the form text. Errors are logged and rewrapped as
' DALException, except missing records, which surface as RecordInexistantException.
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Configuration
Imports System.Text.RegularExpressions

''' <summary>
''' Handles only the email-specific tables itself. Session and the object routines it calls without
''' qualification (SaveObjet, UpdateObjet, DeleteObjet, DeleteObjetPermanently, RestoreObjet,
''' FetchObjet) handle the shared object part of each email.
''' </summary>
Public Class MssqlEmailDAL
    Inherits MssqlObjetDAL
    Implements IEmailDAL

#Region "Variables privées"

    'Message d'erreur générique
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Shared by every instance, so all email DAL objects write to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Requetes SQL"
    ''' <summary>
    ''' The column order here is the order CreateEmailObjectFromDataReader reads by position,
    ''' OBJETID at 0 and TYPEEMAIL at 1 through UNIQUEFILENAMEBODYRTF at 18; the two Microsoft365
    ''' columns are read by name. The inline queries in FetchEmail, FetchEmail365,
    ''' GetEmailsListByDates and GetDuplicateEmailSequence repeat this list in the same order, and
    ''' any change must keep all of them aligned with the reader helper.
    ''' </summary>
    Private Const SQLFETCHEmail As String = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE  FROM Email"
    ''' <summary>
    ''' Same positional contract for CreateAttachedFileObjectFromDataReader, from ATTACHEDFILEID at
    ''' 0 to CONTENTTYPE at 6.
    ''' </summary>
    Private Const SQLFETCHAttachedFile As String = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile"
    ''' <summary>
    ''' Positional contract for CreateMCEFormObjectFromDataReader: ID 0, ID_EMAIL 1, TYPE 2,
    ''' FORMTEXT 3.
    ''' </summary>
    Private Const SQLFETCHFormText As String = "SELECT ID, ID_EMAIL, TYPE, FORMTEXT FROM MCE_FORM"

#End Region

    ''' <summary>
    ''' Every command in this class reaches the session's connection through this cast. A session
    ''' whose connection is not a SqlConnection fails here with an InvalidCastException the first
    ''' time a command is built.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property
#End Region

#Region "Constructeurs"

#End Region


#Region "Méthodes privées"

#End Region

#Region "Méthodes publiques"

#Region "IEmailDAL"


    ''' <summary>
    ''' Calls only DeleteObjet; no email-specific table is touched in this method, unlike
    ''' DeleteEmailPermanently.
    ''' </summary>
    Public Sub DeleteEmail(ByVal obj As GEDObjet) Implements IEmailDAL.DeleteEmail
        Try
            DeleteObjet(obj)
        Catch ex As DALException
            ' A DALException already carries the formatted message, so it is rethrown as is rather
            ' than wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is logged and wrapped with the formatted ERRORMESSAGE, and the
            ' original is kept as InnerException.
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEmail") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes an email for good, in this order: collect the datafichier ids and disk file names,
    ''' drop the first ObjetRef link, delete the object, log the event, commit, delete each
    ''' datafichier row, then delete the files on disk. Any failure along the way is wrapped in a
    ''' DALException.
    ''' </summary>
    Public Sub DeleteEmailPermanently(ByVal obj As GEDObjet) Implements IEmailDAL.DeleteEmailPermanently
        Dim sb As StringBuilder
        Dim sbFiles As StringBuilder
        Dim listeFile() As String
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        ' When the session has no open transaction, this method opens one and later commits or
        ' rolls it back. When a caller has already opened one, all work joins it and the caller
        ' decides the outcome. startedTransaction records which case applies.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' sb collects attachment datafichier ids and sbFiles collects disk file names, each
            ' item followed by a space. For example, attachments with RawDataID 12 and 0 give "12
            ' ", and an email file "a.eml" with an attachment "b.pdf" gives "a.eml b.pdf ".
            sb = New StringBuilder()
            sbFiles = New StringBuilder()
            ' The lists are gathered first, while the email and its attachment list can still be
            ' loaded through Email.GetEmail.
            Dim emailObj As Email = Email.GetEmail(obj.ID, Session)
            If Not String.IsNullOrEmpty(emailObj.UniqueFileName) Then
                sbFiles.Append(emailObj.UniqueFileName & " ")
            End If

            If emailObj.AttachedFileLst IsNot Nothing Then
                For Each obj3 As AttachedFile In emailObj.AttachedFileLst
                    ' A RawDataID of 0 means the attachment has no datafichier row, so nothing is
                    ' queued for it.
                    If obj3.RawDataID <> 0 Then
                        sb.Append(obj3.RawDataID.ToString() & " ")
                    End If
                    If Not String.IsNullOrEmpty(obj3.UniqueFileName) Then
                        sbFiles.Append(obj3.UniqueFileName & " ")
                    End If
                Next
            End If
            ' Only the collected ids and names are needed from here on.
            emailObj = Nothing

            'on supprime le lien avec le traitement s'il est present
            Dim ObjetRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            ' Only the first link returned by GetObjetRefObjet1 is deleted; the loop-free code
            ' ignores any further items.
            If ObjetRefList IsNot Nothing And ObjetRefList.Count > 0 Then
                Dim ObjetRef As ObjetRef = ObjetRefList.Item(0)
                If Not ObjetRef Is Nothing Then
                    ObjetRef.Delete(Session)
                End If
            End If

            'Suppression de l'objet
            DeleteObjetPermanently(obj)

            'Enregistrement de l'évènement
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GEDEntiteTypes.GEDObjet, obj.Titre, Session)
            ' The object delete and the event are committed before the datafichier and disk
            ' cleanup below, so that cleanup runs after the email is already gone from the object
            ' tables.
            If startedTransaction Then
                Session.CommitTransaction()
            End If

            'supprimer l'enregistrement de table attachement
            If Not String.IsNullOrEmpty(sb.ToString()) Then
                ' Drops the trailing space so that Split yields no empty last item: "12 40 "
                ' becomes "12 40", which splits into "12" and "40".
                sb.Remove(sb.Length - 1, 1)
                Dim dataIds As String = sb.ToString()
                Dim Ids = dataIds.Split(" "c)
                For Each id In Ids
                    ' When this method owns the transaction, each datafichier delete gets its own
                    ' transaction, opened here and committed right after ExecuteNonQuery. Inside a
                    ' caller's transaction, every delete joins that one.
                    If startedTransaction Then Session.BeginTransaction()

                    ' A fresh command is built for each id and bound to whatever transaction the
                    ' session holds at this point.
                    Mssqlcmd = New SqlCommand()
                    Mssqlcmd.CommandType = CommandType.Text
                    Mssqlcmd.Connection = ConnexionMssql
                    Session.BindToTransaction(Mssqlcmd)
                    Mssqlcmd.CommandText = "DELETE from datafichier WHERE id = @id"
                    ' The id text comes from a Long's ToString, so CLng converts it back without
                    ' loss.
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "id", SqlDbType.BigInt, CLng(id))
                    Mssqlcmd.ExecuteNonQuery()
                    If startedTransaction Then Session.CommitTransaction()

                Next
            End If


            'supprimer le fichier physique 
            If Not String.IsNullOrEmpty(sbFiles.ToString()) Then
                ' Uses the same trailing-space trim as the id list. The files are deleted last,
                ' after all database work has gone through.
                sbFiles.Remove(sbFiles.Length - 1, 1)
                listeFile = sbFiles.ToString().Split(" "c)
                ' Each name goes to DeleteFileFromDisk as it was stored in UNIQUEFILENAME.
                For Each file In listeFile
                    AlroToUtils.DeleteFileFromDisk(file)
                Next
            End If


        Catch ex As Exception
            ' Rolls back only a transaction this method opened; an error inside a caller's
            ' transaction is left for the caller to roll back.
            If startedTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteEmailPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteEmailPermanently") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Calls only RestoreObjet. Unlike DeleteEmail, any exception, including a DALException, is
    ''' wrapped again.
    ''' </summary>
    Public Sub RestoreEmail(ByVal obj As GEDObjet) Implements IEmailDAL.RestoreEmail
        Try
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreEmail") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one email by object id. With loadAllInfos False only the Email columns are filled.
    ''' With True, the reader helper also runs FetchObjet and FetchAttachedFileList, and this method
    ''' then adds the form text from MCE_FORM.
    ''' </summary>
    Public Function FetchEmail(ByVal EmailID As Long, ByVal loadAllInfos As Boolean) As Email Implements IEmailDAL.FetchEmail
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        Dim objEmail As Email = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        ' SqlClient refuses to run a command on a connection that has a pending local transaction
        ' unless the command is enlisted in it, so every command in this class is bound to the
        ' session first.
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE  FROM Email WHERE objetid = @dataid"

        MssqlCommun.AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, EmailID)

        Try
            ' SingleRow makes the reader return at most the first matching row.
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                objEmail = CreateEmailObjectFromDataReader(objReader, loadAllInfos)
            Else
                ' A missing row raises RecordInexistantException. The catch below passes it
                ' through unwrapped, so callers can tell "not found" apart from other failures.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au EMAIL ID #" & EmailID)
            End If

            If loadAllInfos Then
                ' FetchFormText returns a new empty MCE_Form when the email has no MCE_FORM row,
                ' so FormText takes that object's default instead of failing.
                objEmail.FormText = FetchFormText(objEmail.ID).FormText
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchEmail") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            ' The reader is closed only if it was opened and is still open; a failure in
            ' ExecuteReader leaves it Nothing.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        'Retour de la méthode
        Return objEmail

    End Function

    ''' <summary>
    ''' Inserts a new email. SaveObjet writes the object part first, then the raw content is stored,
    ''' then the Email row is inserted, then MCE_FORM. All of it runs under one transaction when
    ''' this method owns it. Returns the same instance, which now carries the storage ids or file
    ''' names assigned here.
    ''' </summary>
    Public Function InsertEmail(ByVal newEmail As Email) As Email Implements IEmailDAL.InsertEmail
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        ' Same ownership rule as in DeleteEmailPermanently: the method commits or rolls back only
        ' a transaction it opened itself.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If


        Try

            ' SaveObjet runs first because the Email row's objetid is taken from newEmail.ID
            ' afterward.
            SaveObjet(newEmail)

            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            Mssqlcmd.CommandText = "INSERT INTO Email (objetid, typeemail, rawdataid, delivereddate, from_, sentto, copyto, blindcopyto, principal, form, uniquefilename, checksum, posteddate, bodyrtfid, guidexternal, subject, message, dateDuDocument, uniquefilenamebodyrtf, microsoft365id, microsoft365file ) VALUES (@DataId, @typeemail, @rawdataid, @delivereddate, @from_, @sentto, @copyto, @blindcopyto, @principal, @form, @uniquefilename, @checksum, @posteddate, @bodyrtfid, @guidexternal, @subject, @message, @dateDuDocument, @uniquefilenamebodyrtf, @microsoft365id, @microsoft365file)"

            With newEmail
                ' Content is stored only when a stream is supplied and nothing has been stored yet
                ' (no datafichier id and no file name), so content that was already saved is not
                ' written twice.
                If (newEmail.StreamEmail IsNot Nothing) AndAlso (newEmail.IdRawData = 0) AndAlso (String.IsNullOrEmpty(newEmail.UniqueFileName)) Then
                    ' Only the exact value "TRUE" selects disk storage. Any other value, or a
                    ' missing key, selects the datafichier table.
                    If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                        ' Rewinds the stream so the whole content is written even if it was read
                        ' before.
                        .StreamEmail.Position = 0
                        .UniqueFileName = AlroToUtils.WriteFileToDisk(.StreamEmail)
                        ' Only the email file gets a checksum; the body RTF written to disk below
                        ' has none.
                        .Checksum = AlroToUtils.CalculateFileCheckSum(.UniqueFileName)
                    Else
                        Dim RawData As New DataFichier()
                        .StreamEmail.Position = 0
                        RawData.Data = .StreamEmail
                        RawData.Save(Session)
                        ' The new datafichier id becomes the RAWDATAID of the Email row.
                        .IdRawData = RawData.Id
                    End If
                End If
                ' Same storage choice for the RTF body. Its reference ends up in BODYRTFID or
                ' UNIQUEFILENAMEBODYRTF.
                If (.StreamBody IsNot Nothing) AndAlso (.IdBodyRTF = 0) AndAlso (String.IsNullOrEmpty(.UniqueFileNameBodyRTF)) Then
                    If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                        .StreamBody.Position = 0
                        .UniqueFileNameBodyRTF = AlroToUtils.WriteFileToDisk(.StreamBody)
                    Else
                        Dim RawData As New DataFichier()
                        .StreamBody.Position = 0
                        RawData.Data = .StreamBody
                        RawData.Save(Session)
                        .IdBodyRTF = RawData.Id
                    End If
                End If
                MssqlCommun.AddParamToCommand(Mssqlcmd, "dataId", SqlDbType.BigInt, .ID)
                MssqlCommun.AddParamToCommand(Mssqlcmd, "typeemail", SqlDbType.Int, .TypeEmail)

                ' Ids of 0 and DateTime.MinValue dates stand for "no value" and are written as
                ' NULL.
                If .IdRawData = 0 Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, .IdRawData)
                End If

                If .DeliveredDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "delivereddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "delivereddate", SqlDbType.DateTime, .DeliveredDate)
                End If

                ' In VB, a string compared with = to String.Empty is also True when it is Nothing,
                ' so both Nothing and "" are written as NULL. The "= Nothing" tests below behave
                ' the same way.
                If (.From = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "from_", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "from_", SqlDbType.VarChar, .From)
                End If

                If (.SentTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "sentto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "sentto", SqlDbType.VarChar, .SentTo)
                End If

                If (.CopyTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "copyto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "copyto", SqlDbType.VarChar, .CopyTo)
                End If

                If (.BlindCopyTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "blindcopyto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "blindcopyto", SqlDbType.VarChar, .BlindCopyTo)
                End If

                If (.Principal = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "principal", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "principal", SqlDbType.VarChar, .Principal)
                End If

                If (.Form = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "form", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "form", SqlDbType.VarChar, .Form)
                End If

                If (.UniqueFileName = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, .UniqueFileName)
                End If

                If (.Checksum = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checksum", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checksum", SqlDbType.VarChar, .Checksum)
                End If

                If .PostedDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "posteddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "posteddate", SqlDbType.DateTime, .PostedDate)
                End If

                If .IdBodyRTF = 0 Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "bodyrtfid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "bodyrtfid", SqlDbType.BigInt, .IdBodyRTF)
                End If

                If (.GuidExternal = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "guidexternal", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "guidexternal", SqlDbType.VarChar, .GuidExternal)
                End If

                If .Subject = String.Empty Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "subject", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "subject", SqlDbType.VarChar, .Subject)
                End If

                If .Message = String.Empty Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "message", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "message", SqlDbType.VarChar, .Message)
                End If

                If .DateDuDocument = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "dateDuDocument", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "dateDuDocument", SqlDbType.DateTime, .DateDuDocument)
                End If

                If (.UniqueFileNameBodyRTF = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilenamebodyrtf", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilenamebodyrtf", SqlDbType.VarChar, .UniqueFileNameBodyRTF)
                End If

                ' IsNullOrEmpty gives the same NULL mapping as the = String.Empty tests above.
                If String.IsNullOrEmpty(.Microsoft365ID) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365id", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365id", SqlDbType.VarChar, .Microsoft365ID)
                End If

                ' The flag is stored as one character, "1" for True and "0" for False.
                ' CreateEmailObjectFromDataReader turns it back through SetBooleanFromChar.
                MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365file", SqlDbType.Char, IIf(.Microsoft365File, 1, 0).ToString)
            End With

            ' After this point, the raw content rows, the object and the Email row exist together
            ' in the current transaction.
            Mssqlcmd.ExecuteNonQuery()
            ' When this method owns the transaction, it commits only after the form text is
            ' written. InsertFormText therefore runs inside it, and a failure there undoes
            ' the Email row as well.

            'insertion du formText
            If newEmail.FormText IsNot Nothing Then
                ' FormType and FormText are copied into a new MCE_Form keyed by the email id. Its
                ' re-read return value is not used here.
                InsertFormText(New MCE_Form(newEmail.ID, newEmail.FormType, newEmail.FormText))
            End If

            If startedTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' When this method owns the transaction, the rollback undoes the SaveObjet work, any
            ' datafichier rows and the Email row together.
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertEmail") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

        Return newEmail

    End Function

    ''' <summary>
    ''' Updates the object part through UpdateObjet, then the Email row and the form text, within
    ''' one transaction when this method owns it. Every Email column is rewritten from the object,
    ''' so properties left at Nothing, "", 0 or MinValue clear the stored value to NULL.
    ''' </summary>
    Public Sub UpdateEmail(ByVal objEmail As Email) Implements IEmailDAL.UpdateEmail
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            UpdateObjet(objEmail, True, True)

            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            Mssqlcmd.CommandText = "UPDATE Email SET typeemail=@typeemail, rawdataid=@rawdataid, delivereddate=@delivereddate, from_=@from_, sentto=@sentto, copyto=@copyto, blindcopyto=@blindcopyto, principal=@principal, form=@form, uniquefilename=@uniquefilename, checksum=@checksum, posteddate=@posteddate, bodyrtfid=@bodyrtfid, guidexternal=@guidexternal, subject=@subject, message=@message, dateDuDocument=@dateDuDocument, uniquefilenamebodyrtf=@uniquefilenamebodyrtf, microsoft365id=@microsoft365id, microsoft365file=@microsoft365file WHERE objetid = @dataId"

            With objEmail
                ' Same rule as in InsertEmail: a stream is stored only when no datafichier id and
                ' no file name are set yet. Supplying a new stream for an email whose content is
                ' already referenced therefore leaves the old reference in place.
                If (.StreamEmail IsNot Nothing) AndAlso (.IdRawData = 0) AndAlso (String.IsNullOrEmpty(.UniqueFileName)) Then
                    If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                        .StreamEmail.Position = 0
                        .UniqueFileName = AlroToUtils.WriteFileToDisk(.StreamEmail)
                        .Checksum = AlroToUtils.CalculateFileCheckSum(.UniqueFileName)
                    Else
                        Dim RawData As New DataFichier()
                        .StreamEmail.Position = 0
                        RawData.Data = .StreamEmail
                        RawData.Save(Session)
                        .IdRawData = RawData.Id
                    End If
                End If

                If (.StreamBody IsNot Nothing) AndAlso (.IdBodyRTF = 0) AndAlso (String.IsNullOrEmpty(.UniqueFileNameBodyRTF)) Then
                    If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                        .StreamBody.Position = 0
                        .UniqueFileNameBodyRTF = AlroToUtils.WriteFileToDisk(.StreamBody)
                    Else
                        Dim RawData As New DataFichier()
                        .StreamBody.Position = 0
                        RawData.Data = .StreamBody
                        RawData.Save(Session)
                        .IdBodyRTF = RawData.Id
                    End If
                End If

                MssqlCommun.AddParamToCommand(Mssqlcmd, "typeemail", SqlDbType.Int, .TypeEmail)

                If .IdRawData = 0 Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, .IdRawData)
                End If

                If .DeliveredDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "delivereddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "delivereddate", SqlDbType.DateTime, .DeliveredDate)
                End If

                If (.From = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "from_", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "from_", SqlDbType.VarChar, .From)
                End If

                If (.SentTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "sentto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "sentto", SqlDbType.VarChar, .SentTo)
                End If

                If (.CopyTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "copyto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "copyto", SqlDbType.VarChar, .CopyTo)
                End If

                If (.BlindCopyTo = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "blindcopyto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "blindcopyto", SqlDbType.VarChar, .BlindCopyTo)
                End If

                If (.Principal = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "principal", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "principal", SqlDbType.VarChar, .Principal)
                End If

                If (.Form = String.Empty) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "form", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "form", SqlDbType.VarChar, .Form)
                End If

                If (.UniqueFileName = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, .UniqueFileName)
                End If

                If (.Checksum = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checksum", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checksum", SqlDbType.VarChar, .Checksum)
                End If

                If .PostedDate = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "posteddate", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "posteddate", SqlDbType.DateTime, .PostedDate)
                End If

                If .IdBodyRTF = 0 Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "bodyrtfid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "bodyrtfid", SqlDbType.BigInt, .IdBodyRTF)
                End If

                If (.GuidExternal = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "guidexternal", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "guidexternal", SqlDbType.VarChar, .GuidExternal)
                End If

                If .Subject = String.Empty Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "subject", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "subject", SqlDbType.VarChar, .Subject)
                End If

                If .Message = String.Empty Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "message", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "message", SqlDbType.VarChar, .Message)
                End If

                If .DateDuDocument = DateTime.MinValue Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "dateDuDocument", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "dateDuDocument", SqlDbType.DateTime, .DateDuDocument)
                End If

                If (.UniqueFileNameBodyRTF = Nothing) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilenamebodyrtf", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilenamebodyrtf", SqlDbType.VarChar, .UniqueFileNameBodyRTF)
                End If

                If String.IsNullOrEmpty(.Microsoft365ID) Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365id", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365id", SqlDbType.VarChar, .Microsoft365ID)
                End If

                MssqlCommun.AddParamToCommand(Mssqlcmd, "microsoft365file", SqlDbType.Char, IIf(.Microsoft365File, 1, 0).ToString)

                ' This is the WHERE key. SqlClient matches parameters by name, so adding it last
                ' does not matter.
                MssqlCommun.AddParamToCommand(Mssqlcmd, "dataId", SqlDbType.BigInt, .ID)
            End With

            ' Only the row whose objetid equals objEmail.ID is changed; no matching row means
            ' nothing is written and no error is raised.
            Mssqlcmd.ExecuteNonQuery()

            'update du formText
            If objEmail.FormText IsNot Nothing Then
                ' UpdateFormText issues an UPDATE only, so an email with no MCE_FORM row yet does
                ' not get one here.
                UpdateFormText(New MCE_Form(objEmail.ID, objEmail.FormType, objEmail.FormText))
            End If

            If startedTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateEmail'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateEmail") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds an Email from the current reader row by column position, so the query must list the
    ''' columns in the order of SQLFETCHEmail. Extra trailing columns, like CREELE in
    ''' GetEmailsListByDates, are ignored. A NULL column leaves its property at the Email default.
    ''' With loadAllInfos, further queries fill the object part and the attachments.
    ''' </summary>
    Private Function CreateEmailObjectFromDataReader(ByRef objReader As SqlDataReader, _
                                                  loadAllInfos As Boolean) As Email
        Dim obj As New Email
        With objReader
            obj.ID = .GetInt64(0)
            ' TYPEEMAIL comes back as a decimal, so it is read with GetDecimal, converted to
            ' Integer and cast to the enum.
            obj.TypeEmail = CType(CInt(objReader.GetDecimal(1)), Email.EMAILTYPE)
            If Not .IsDBNull(2) Then
                obj.IdRawData = .GetInt64(2)
            End If
            If Not .IsDBNull(3) Then
                obj.DeliveredDate = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                obj.From = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                ' Double quotes and commas in the recipient list become spaces before encoding;
                ' for example, "Ann",Bob becomes " Ann  Bob". Only SENTTO gets this replacement.
                obj.SentTo = BaseDAL.EncodeString(Regex.Replace(.GetString(5), "["",]", " "))
            End If
            If Not .IsDBNull(6) Then
                obj.CopyTo = BaseDAL.EncodeString(.GetString(6))
            End If
            If Not .IsDBNull(7) Then
                obj.BlindCopyTo = BaseDAL.EncodeString(.GetString(7))
            End If
            If Not .IsDBNull(8) Then
                obj.Principal = BaseDAL.EncodeString(.GetString(8))
            End If
            If Not .IsDBNull(9) Then
                obj.Form = BaseDAL.EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                obj.UniqueFileName = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                obj.Checksum = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then
                obj.PostedDate = .GetDateTime(12)
            End If
            If Not .IsDBNull(13) Then
                obj.IdBodyRTF = .GetInt64(13)
            End If
            If Not .IsDBNull(14) Then
                obj.GuidExternal = BaseDAL.EncodeString(.GetString(14))
            End If
            If Not .IsDBNull(15) Then
                obj.Subject = BaseDAL.EncodeString(.GetString(15))
            End If
            If Not .IsDBNull(16) Then
                ' MESSAGE is the only text column taken without EncodeString.
                obj.Message = .GetString(16)
            End If
            If Not .IsDBNull(17) Then
                obj.DateDuDocument = .GetDateTime(17)
            End If
            If Not .IsDBNull(18) Then
                obj.UniqueFileNameBodyRTF = BaseDAL.EncodeString(.GetString(18))
            End If
            ' These two columns are looked up by name, so their position in the SELECT does not
            ' matter.
            If Not .IsDBNull(.GetOrdinal("Microsoft365File")) Then
                obj.Microsoft365File = MssqlCommun.SetBooleanFromChar(.GetString(.GetOrdinal("Microsoft365File")))
            End If
            If Not .IsDBNull(.GetOrdinal("Microsoft365Id")) Then
                obj.Microsoft365ID = .GetString(.GetOrdinal("Microsoft365Id"))
            End If
        End With

        If loadAllInfos Then
            ' FetchAttachedFileList returns Nothing when there are no attachments, so
            ' AttachedFileLst can be Nothing after a full load.
            FetchObjet(obj)
            obj.AttachedFileLst = FetchAttachedFileList(obj.ID)
        End If

        Return obj
    End Function

    ''' <summary>
    ''' Returns every AttachedFile row of the email, or Nothing when it has none. Callers such as
    ''' DeleteEmailPermanently test for Nothing before looping. Although private, it is reachable
    ''' through IEmailDAL.
    ''' </summary>
    Private Function FetchAttachedFileList(ByVal EmailID As Long) As AttachedFileList Implements IEmailDAL.FetchAttachedFileList
        Dim objList As New AttachedFileList
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile WHERE objetid = @dataid"
        MssqlCommun.AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, EmailID)

        Try
            ' Each row is mapped by CreateAttachedFileObjectFromDataReader, in the order the
            ' server returns them.
            objReader = cmd.ExecuteReader()
            While objReader.Read
                objList.Add(CreateAttachedFileObjectFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAttachedFileList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAttachedFileList") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
            ' Set in Finally, this turns an empty result into Nothing. When the query fails, the
            ' DALException propagates and this value is never returned.
            If objList.Count = 0 Then
                objList = Nothing
            End If
        End Try

        Return objList

    End Function

    ''' <summary>
    ''' Inserts one attachment row. If a stream is given, it is first stored on disk with a checksum
    ''' or in datafichier, depending on StoreFileIntoFileSystem. With no stream, the row is written
    ''' from whatever RawDataID, UniqueFileName and Checksum the object already holds. Returns True
    ''' on success; every failure throws a DALException, so False is never returned.
    ''' </summary>
    Public Function InsertAttachedFile(ByVal newAttachedFile As AttachedFile, ByVal fileStream As Stream) As Boolean Implements IEmailDAL.InsertAttachedFile
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            If fileStream IsNot Nothing Then
                If ConfigurationManager.AppSettings("StoreFileIntoFileSystem") = "TRUE" Then
                    newAttachedFile.UniqueFileName = AlroToUtils.WriteFileToDisk(fileStream)
                    newAttachedFile.Checksum = AlroToUtils.CalculateFileCheckSum(newAttachedFile.UniqueFileName)
                Else
                    Dim RawData As New DataFichier()
                    RawData.Data = fileStream
                    RawData.Save(Session)
                    newAttachedFile.RawDataID = RawData.Id
                End If
            End If
            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            Mssqlcmd.CommandText = "INSERT INTO ATTACHEDFILE (objetid, rawdataid, filename, uniquefilename, checksum, contenttype) VALUES (@DataId, @rawdataid, @filename, @uniquefilename, @checksum, @contenttype)"

            With newAttachedFile
                ' ObjetID links the attachment to its email; the caller must set it, because
                ' nothing here assigns it.
                MssqlCommun.AddParamToCommand(Mssqlcmd, "dataId", SqlDbType.BigInt, .ObjetID)

                If .RawDataID = 0 Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "rawdataid", SqlDbType.BigInt, .RawDataID)
                End If

                If .FileName = Nothing Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "filename", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "filename", SqlDbType.VarChar, .FileName)
                End If

                If .UniqueFileName = Nothing Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "uniquefilename", SqlDbType.VarChar, .UniqueFileName)
                End If

                If .Checksum = Nothing Then
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checkSum", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(Mssqlcmd, "checkSum", SqlDbType.VarChar, .Checksum)
                End If

                ' ContentType is passed as is, without the NULL mapping applied to the other text
                ' fields.
                MssqlCommun.AddParamToCommand(Mssqlcmd, "contenttype", SqlDbType.VarChar, .ContentType)
            End With

            ' When this method owns the transaction, a failure in the insert also rolls back the
            ' datafichier row saved above.
            Mssqlcmd.ExecuteNonQuery()
            If startedTransaction Then
                Session.CommitTransaction()
            End If
            Return True

        Catch ex As Exception
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertAttachedFile") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes an attachment row, then the datafichier row with id rawDataID. Returns True, or
    ''' throws a DALException.
    ''' </summary>
    Public Function DeleteAttachedFile(ByVal attachedFileID As Long, ByVal dataID As Long, ByVal rawDataID As Long) As Boolean Implements IEmailDAL.DeleteAttachedFile
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            ' All three IDs must match. A NULL rawdataid is compared as 0, so an attachment
            ' with no datafichier row is removed when rawDataID is 0.
            Mssqlcmd.CommandText = "delete from ATTACHEDFILE where attachedFileID= @attachedFileID AND objetid = @dataID and ISNULL(rawdataid, 0) = @rawDataID"

            MssqlCommun.AddParamToCommand(Mssqlcmd, "attachedFileID", SqlDbType.BigInt, attachedFileID)
            MssqlCommun.AddParamToCommand(Mssqlcmd, "dataID", SqlDbType.BigInt, dataID)
            MssqlCommun.AddParamToCommand(Mssqlcmd, "rawDataID", SqlDbType.BigInt, rawDataID)
            Mssqlcmd.ExecuteNonQuery()
            ' When this method owns the transaction, the ATTACHEDFILE delete is committed here and
            ' the datafichier delete runs in a second transaction. A failure in that second step
            ' then rolls back only that step.
            If startedTransaction Then
                Session.CommitTransaction()
            End If

            If Not String.IsNullOrEmpty(rawDataID.ToString()) Then
                'supprimer le pdf( la ligne dans la table datafichier)
                If startedTransaction Then Session.BeginTransaction()


                ' Rebinds to the session's current transaction, which is the newly opened one when
                ' this method owns the work.
                Mssqlcmd = New SqlCommand()
                Mssqlcmd.CommandType = CommandType.Text
                Mssqlcmd.Connection = ConnexionMssql
                Session.BindToTransaction(Mssqlcmd)

                Mssqlcmd.CommandText = "DELETE from datafichier WHERE id = @id"
                MssqlCommun.AddParamToCommand(Mssqlcmd, "id", SqlDbType.BigInt, rawDataID)
                ' Allows this datafichier delete up to 180 seconds.
                Mssqlcmd.CommandTimeout = 180
                Mssqlcmd.ExecuteNonQuery()
                If startedTransaction Then Session.CommitTransaction()

            End If
            Return True

        Catch ex As Exception
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAttachedFile") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Loads a single attachment by its own id. A miss throws RecordInexistantException, passed
    ''' through unwrapped. Although private, it is reachable through IEmailDAL.
    ''' </summary>
    Private Function FetchAttachedFile(ByVal attachedFileID As Long) As AttachedFile Implements IEmailDAL.FetchAttachedFile
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        ' The preset empty AttachedFile is replaced on a hit; on a miss the exception is thrown
        ' first, so it is never returned empty.
        Dim objEmailRTW As New AttachedFile

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT ATTACHEDFILEID, OBJETID, RAWDATAID, FILENAME, UNIQUEFILENAME, CHECKSUM, CONTENTTYPE FROM AttachedFile WHERE attachedfileid = @dataid"

        MssqlCommun.AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, attachedFileID)
        Try
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                objEmailRTW = CreateAttachedFileObjectFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au AttachedFile ID #" & attachedFileID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAttachedFile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAttachedFile") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return objEmailRTW

    End Function

    ''' <summary>
    ''' Returns True when the email has at least one AttachedFile row. COUNT(*) always yields one
    ''' row, so ExecuteScalar returns 0 rather than Nothing when there are none.
    ''' </summary>
    Public Function HasAttachedFiles(ByVal IdObjet As Long) As Boolean Implements IEmailDAL.HasAttachedFiles

        Dim resultCount As Boolean
        Dim M As SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) AS compte from AttachedFile where OBJETID = @IdObjet", ConnexionMssql)
        Session.BindToTransaction(M)

        MssqlCommun.AddParamToCommand(M, "IDOBJET", SqlDbType.BigInt, IdObjet)

        Try
            Dim nb As Long
            ' The integer count is converted to Long; any value above 0 sets the result, which
            ' otherwise stays at its default of False.
            nb = CType(M.ExecuteScalar(), Long)

            If nb > 0 Then
                resultCount = True
            End If
        Catch ex As Exception
            m_logger.Error("Erreur HasAttachedFiles", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasAttachedFiles") & ex.Message, ex)
        Finally
            If M IsNot Nothing Then
                M.Dispose()
            End If
        End Try

        Return resultCount


    End Function

    ''' <summary>
    ''' Positional mapping of the SQLFETCHAttachedFile columns. ATTACHEDFILEID and OBJETID are read
    ''' without a NULL test; the other fields keep their defaults when NULL.
    ''' </summary>
    Private Function CreateAttachedFileObjectFromDataReader(ByRef objReader As SqlDataReader) As AttachedFile

        Dim obj As New AttachedFile
        With objReader
            obj.ID = .GetInt64(0)
            obj.ObjetID = .GetInt64(1)
            If Not .IsDBNull(2) Then
                obj.RawDataID = .GetInt64(2)
            End If
            If Not .IsDBNull(3) Then
                obj.FileName = BaseDAL.EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                obj.UniqueFileName = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                obj.Checksum = BaseDAL.EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                obj.ContentType = BaseDAL.EncodeString(.GetString(6))
            End If
        End With
        Return obj

    End Function

    ''' <summary>
    ''' Lists the emails of a folder, ordered by id. The non-recursive query keeps direct children
    ''' with type 11 in the given convention whose supprime is not 'O'. The recursive query walks
    ''' down from the folder row and keeps the ids that have an Email row. Each id is then loaded in
    ''' full through Email.GetEmail, one load per row.
    ''' </summary>
    Public Function GetEMailsListFromFolder(idConvention As Long, idFolder As Long, recursiveInSubFolders As Boolean) As SortableBindingList(Of Email) Implements IEmailDAL.GetEMailsListFromFolder

        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim emailsList As New SortableBindingList(Of Email)
        Dim query As String

        Dim sql As String = "SELECT id, type, idparent FROM objet INNER JOIN EMAIL ON id = EMAIL.OBJETID WHERE idconvention = @idconvention and idparent = @idfolder AND type = 11 and supprime <> 'O' "
        ' The anchor is the folder row itself, which must match idconvention and be of type 11, 3
        ' or 13; otherwise the walk is empty and no email is returned. The recursive step does not
        ' recheck idconvention. A child of any other type, or with supprime 'O', stops the walk
        ' below it.
        Dim withRecursive As String = "WITH ObjParentAndChild (id, type, idparent, level) AS " _
        & "(SELECT a.id, a.type, a.idparent, 0 FROM objet a WHERE a.idconvention = @idconvention and a.id = @idfolder AND a.type IN (11, 3, 13) and a.supprime <> 'O'  " _
        & "UNION ALL " _
        & "SELECT a.id, a.type, a.idparent, b.level + 1  " _
        & "FROM objet a INNER JOIN ObjParentAndChild b ON a.idparent = b.id  WHERE a.type IN (11, 3, 13) and a.supprime <> 'O' ) " _
        & "SELECT id FROM ObjParentAndChild INNER JOIN EMAIL ON id = EMAIL.OBJETID "

        If recursiveInSubFolders Then
            query = withRecursive
        Else
            query = sql
        End If

        Try
            cmd = New SqlCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Session.BindToTransaction(cmd)
            cmd.CommandText = query
            ' The select timeout comes from Parametres.CommandTimeOutSelect rather than the
            ' command default.
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmd, "idFolder", SqlDbType.BigInt, idFolder)

            ' The ORDER BY is appended after the parameters are set. Both query strings end with a
            ' space, so the joined text stays valid.
            cmd.CommandText = cmd.CommandText + " order by id "

            Dim objId As Long
            reader = cmd.ExecuteReader()
            While reader.Read()
                objId = reader.GetInt64(reader.GetOrdinal("id"))
                ' Each Email.GetEmail call runs on the same session while this reader is still
                ' open.
                emailsList.Add(Email.GetEmail(objId, Session))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetEMailsListFromFolder'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEMailsListFromFolder") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return emailsList

    End Function


    ''' <summary>
    ''' Variant for mass export: a non-recursive folder listing with optional filters. unitAdm above
    ''' 0 keeps that administrative unit, -1 keeps objects with none, and 0 or other negative values
    ''' apply no unit filter. An etat of "-1" disables the state filter. For example, unitAdm 7 with
    ''' etat "-1" appends only the IDUNITEADMINISTRATIVE equality test.
    ''' </summary>
    Public Function GetEMailsListFromFolderExportMassif(idConvention As Long, idFolder As Long, recursiveInSubFolders As Boolean, unitAdm As Long, etat As String) As SortableBindingList(Of Email) Implements IEmailDAL.GetEMailsListFromFolderExportMassif

        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim emailsList As New SortableBindingList(Of Email)

        ' The LEFT OUTER JOIN keeps emails that have no CALENDRIER row until an etat filter is
        ' added; that filter drops them, because their ETAT is NULL. An email with several
        ' CALENDRIER rows is returned once per matching row.
        Dim sql As String = "SELECT id, type, idparent FROM objet INNER JOIN EMAIL ON id = EMAIL.OBJETID " _
        & "LEFT OUTER JOIN CALENDRIER ON CALENDRIER.IDOBJET = OBJET.ID " _
        & "WHERE idconvention = @idconvention and idparent = @idfolder AND type = 11 and supprime <> 'O' "

        Try
            cmd = New SqlCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Session.BindToTransaction(cmd)
            cmd.CommandText = sql
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmd, "idFolder", SqlDbType.BigInt, idFolder)

            If unitAdm > 0 Then
                cmd.CommandText += " and OBJET.IDUNITEADMINISTRATIVE = @iduniteadministrative"
                MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, unitAdm)
            ElseIf unitAdm = -1 Then
                cmd.CommandText += " and OBJET.IDUNITEADMINISTRATIVE is null"
            End If

            If etat <> "-1" Then
                cmd.CommandText += " and CALENDRIER.ETAT = @etat"
                MssqlCommun.AddParamToCommand(cmd, "etat", SqlDbType.VarChar, etat)
            End If

            ' The ORDER BY goes last, after every optional AND clause has been appended.
            cmd.CommandText = cmd.CommandText + " order by id "

            Dim objId As Long

            reader = cmd.ExecuteReader()
            While reader.Read()
                objId = reader.GetInt64(reader.GetOrdinal("id"))
                emailsList.Add(Email.GetEmail(objId, Session))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetEMailsListFromFolderExportMassif'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEMailsListFromFolderExportMassif") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return emailsList

    End Function


    ''' <summary>
    ''' Returns every email whose object was created at or after dateCreation, time of day included,
    ''' in server order. Each email is built with its object fields and attachments but without its
    ''' form text. CREELE is the 22nd column and is skipped by the positional reader.
    ''' </summary>
    Public Function GetEmailsListByDates(dateCreation As Date) As SortableBindingList(Of Email) Implements IEmailDAL.GetEmailsListByDates
        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim emailsList As New SortableBindingList(Of Email)

        Dim sql As String = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, " +
                            "UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE,DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, " +
                            "MICROSOFT365ID, MICROSOFT365FILE, CREELE  " +
                            "FROM Email INNER JOIN OBJET ON OBJETID = OBJET.ID WHERE CREELE >= @dateCreation"

        Try
            cmd = New SqlCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = ConnexionMssql
            Session.BindToTransaction(cmd)
            cmd.CommandText = sql
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "dateCreation", SqlDbType.DateTime, dateCreation)

            reader = cmd.ExecuteReader()
            While reader.Read()
                ' Passing True makes the reader helper run FetchObjet and FetchAttachedFileList
                ' for every row.
                emailsList.Add(CreateEmailObjectFromDataReader(reader, True))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction ' GetEmailsListByDates'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetEmailsListByDates") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try
        Return emailsList

    End Function

    ''' <summary>
    ''' Looks up an email by its Microsoft365ID; only the first matching row is read. The result has
    ''' no object fields, attachments or form text. A missing ID raises RecordInexistantException,
    ''' passed through unwrapped.
    ''' </summary>
    Public Function FetchEmail365(Id365 As String) As Email Implements IEmailDAL.FetchEmail365
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        Dim objEmail As Email = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE  FROM Email WHERE microsoft365ID = @microsoft365ID"

        MssqlCommun.AddParamToCommand(cmd, "microsoft365ID", SqlDbType.VarChar, Id365)


        Try
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                objEmail = CreateEmailObjectFromDataReader(objReader, False)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au EMAIL ID365 #" & Id365)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchEmail365'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchEmail365") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        'Retour de la méthode
        Return objEmail
    End Function

    ''' <summary>
    ''' Builds a readable list of the emails that share a checksum, with one "&lt;encoded
    ''' subject&gt;(#&lt;objet id&gt;) " item per row. For example, rows 5 "Hi" and 9 "Yo" give
    ''' "Hi(#5) Yo(#9) " when encoding leaves the subjects unchanged. Returns String.Empty when no
    ''' email has that checksum.
    ''' </summary>
    Public Function GetDuplicateEmailSequence(checkSum As String) As String Implements IEmailDAL.GetDuplicateEmailSequence
        Dim cmd As SqlCommand = Nothing
        Dim strSQL As String
        Dim reader As SqlDataReader = Nothing
        Dim result As String = String.Empty

        strSQL = "SELECT OBJETID, TYPEEMAIL, RAWDATAID, DELIVEREDDATE, FROM_, SENTTO, COPYTO, BLINDCOPYTO, PRINCIPAL, FORM, UNIQUEFILENAME, CHECKSUM, POSTEDDATE, BODYRTFID, GUIDEXTERNAL,SUBJECT, MESSAGE, DATEDUDOCUMENT,UNIQUEFILENAMEBODYRTF, MICROSOFT365ID, MICROSOFT365FILE  FROM Email Where CHECKSUM = @checksum"

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, ConnexionMssql)
            Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "checksum", SqlDbType.VarChar, checkSum)
            reader = cmd.ExecuteReader()

            While reader.Read()
                Dim subject As String = String.Empty
                ' Column 15 is SUBJECT and column 0 is OBJETID in this SELECT.
                If Not reader.IsDBNull(15) Then
                    subject = reader.GetString(15)
                End If
                result += BaseDAL.EncodeString(subject) & "(#" & reader.GetInt64(0) & ") "
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDuplicateEmailSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDuplicateEmailSequence") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If
        End Try

        Return result
    End Function


#Region "Form"
    ''' <summary>
    ''' Inserts the MCE_FORM row of an email and commits if it owns the transaction. It then
    ''' re-reads the row by email id, so the returned object carries the ID the database assigned.
    ''' Called from InsertEmail, whose transaction it joins.
    ''' </summary>
    Private Function InsertFormText(ByVal newFormText As MCE_Form) As MCE_Form
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If


        Try

            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            Mssqlcmd.CommandText = "INSERT INTO MCE_FORM (Id_Email, Type, FormText) VALUES (@Id_Email, @type, @FormText)"

            With newFormText
                MssqlCommun.AddParamToCommand(Mssqlcmd, "Id_Email", SqlDbType.BigInt, .Id_Email)
                MssqlCommun.AddParamToCommand(Mssqlcmd, "Type", SqlDbType.Int, .FormType)
                MssqlCommun.AddParamToCommand(Mssqlcmd, "FormText", SqlDbType.VarChar, .FormText)
            End With

            Mssqlcmd.ExecuteNonQuery()
            If startedTransaction Then
                Session.CommitTransaction()
            End If

            ' The re-read runs after the commit. When one email has several MCE_FORM rows,
            ' FetchFormText returns only the first.
            newFormText = FetchFormText(newFormText.Id_Email)

        Catch ex As Exception
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertFormText") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

        Return newFormText

    End Function

    ''' <summary>
    ''' Rewrites Type and FormText of every MCE_FORM row of the email. Zero rows affected is not
    ''' treated as an error.
    ''' </summary>
    Private Sub UpdateFormText(objformText As MCE_Form)
        Dim Mssqlcmd As SqlCommand = Nothing
        Dim startedTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Session.BeginTransaction()
        End If

        Try

            Mssqlcmd = New SqlCommand()
            Mssqlcmd.CommandType = CommandType.Text
            Mssqlcmd.Connection = ConnexionMssql
            Session.BindToTransaction(Mssqlcmd)

            Mssqlcmd.CommandText = "UPDATE MCE_FORM SET Type=@Type, FormText=@FormText WHERE Id_Email = @Id_Email"
            With objformText
                MssqlCommun.AddParamToCommand(Mssqlcmd, "Type", SqlDbType.Int, .FormType)
                MssqlCommun.AddParamToCommand(Mssqlcmd, "FormText", SqlDbType.VarChar, .FormText)
                MssqlCommun.AddParamToCommand(Mssqlcmd, "Id_Email", SqlDbType.BigInt, .Id_Email)
            End With

            Mssqlcmd.ExecuteNonQuery()
            If startedTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If startedTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateFormText") & ex.Message, ex)
        Finally
            If Mssqlcmd IsNot Nothing Then
                Mssqlcmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first MCE_FORM row of the email, or a new empty MCE_Form when there is none, so
    ''' callers never receive Nothing.
    ''' </summary>
    Private Function FetchFormText(ByVal EmailID As Long) As MCE_Form
        Dim cmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        Dim objMCE_Form As New MCE_Form

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnexionMssql
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT ID, ID_EMAIL, TYPE, FORMTEXT FROM MCE_FORM WHERE ID_Email = @EmailID"

        MssqlCommun.AddParamToCommand(cmd, "EmailID", SqlDbType.BigInt, EmailID)

        Try
            ' SingleRow limits the read to one row even if several forms exist for the email.
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                objMCE_Form = CreateMCEFormObjectFromDataReader(objReader)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchFormText'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchFormText") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        'Retour de la méthode
        Return objMCE_Form

    End Function

    ''' <summary>
    ''' Positional mapping for SQLFETCHFormText. TYPE is read as a 32-bit integer, unlike TYPEEMAIL,
    ''' which is read as a decimal.
    ''' </summary>
    Private Function CreateMCEFormObjectFromDataReader(ByRef objReader As SqlDataReader) As MCE_Form

        Dim obj As New MCE_Form
        With objReader
            obj.Id = .GetInt64(0)
            obj.Id_Email = .GetInt64(1)
            If Not .IsDBNull(2) Then
                obj.FormType = CType(.GetInt32(2), MCE_Form.eFORMTYPE)
            End If
            If Not .IsDBNull(3) Then
                obj.FormText = BaseDAL.EncodeString(.GetString(3))
            End If
        End With
        Return obj

    End Function
#End Region

#End Region

#End Region

End Class
