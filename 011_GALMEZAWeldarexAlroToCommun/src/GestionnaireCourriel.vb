' Queues outgoing e-mail and sends it from one background thread through an SmtpClient built from
' appSettings. Every public Envoyer and EnvoyerHTML overload packs its arguments into an
' InfosCourriel and appends it to a shared list under a writer lock. The worker thread starts when
' the single instance is created; it reads the head of the list under a reader lock, sends it, and
' then removes it. Messages with recipient failures or non-SMTP errors are logged and dropped,
' while other SMTP errors leave the message at the head to be retried after 30 seconds. Callers
' never see send errors, and messages go out in the order they were queued.
Imports System.Net.Mail
Imports System.Threading
Imports System.Configuration

Public Class GestionnaireCourriel
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    Private m_SMTP As SmtpClient
    Private m_adresseEnvoyeur As String
    Private m_fileCourriels As List(Of InfosCourriel)
    Private m_threadMailing As Thread
    ''' <summary>
    ''' Guards m_fileCourriels, which caller threads append to and the worker thread reads and
    ''' trims.
    ''' </summary>
    Private m_rwLock As ReaderWriterLock

    ''' <summary>
    ''' The shared initializer runs the private constructor once, on first use of the class.
    ''' Settings are therefore read only once, and an exception raised there, such as from a
    ''' non-numeric PortSMTP, surfaces as a TypeInitializationException.
    ''' </summary>
    Private Shared ReadOnly m_instance As GestionnaireCourriel = New GestionnaireCourriel
    Private Sub New()

        Initialisation()
    End Sub

    Public Shared Function GetInstance() As GestionnaireCourriel
        ' Every caller gets the same instance, and with it the same queue and worker thread.
        Return m_instance
    End Function

    Private Sub Initialisation()
        m_SMTP = New SmtpClient(ConfigurationManager.AppSettings("ServeurSMTP"))
        ' In VB a missing key compares equal to "", so an absent or empty PortSMTP keeps
        ' SmtpClient's default port.
        If ConfigurationManager.AppSettings("PortSMTP") <> "" Then
            m_SMTP.Port = CInt(ConfigurationManager.AppSettings("PortSMTP"))
        End If
        ' Credentials are replaced only when both a user name and a password are configured;
        ' otherwise the client keeps its default credential settings.
        If ConfigurationManager.AppSettings("UsernameSMTP") <> "" AndAlso ConfigurationManager.AppSettings("PasswordSMTP") <> "" Then
            m_SMTP.UseDefaultCredentials = False
            m_SMTP.Credentials = New Net.NetworkCredential(ConfigurationManager.AppSettings("UsernameSMTP"), ConfigurationManager.AppSettings("PasswordSMTP"))
        End If

        ' Si SSL configuré (Serveur Gmail, SFR, EMS, Orange etc...)
        If ConfigurationManager.AppSettings("EnableSSL") IsNot Nothing AndAlso ConfigurationManager.AppSettings("EnableSSL").ToString.ToUpper = "TRUE" Then
            m_SMTP.EnableSsl = True
        End If

        ' This is read once and used as the From address of every message. If it is missing, the
        ' MailAddress built in EnvoyerCourriel throws, and the worker logs the message and drops
        ' it.
        m_adresseEnvoyeur = ConfigurationManager.AppSettings("AdresseEnvoyeur")

        m_fileCourriels = New List(Of InfosCourriel)
        m_rwLock = New ReaderWriterLock
        ' IsBackground is set, so this endless loop does not keep the process running on exit.
        m_threadMailing = New Thread(AddressOf Me.TraiterFileCourriels)
        m_threadMailing.IsBackground = True
        m_threadMailing.Name = "EnvoiCourriel"
        m_threadMailing.Start()

    End Sub

    Private Sub CumuleCourriel(ByVal infos As InfosCourriel)

        ' A timeout of -1 waits without limit, so a caller blocks briefly while the worker holds
        ' either lock.
        m_rwLock.AcquireWriterLock(-1)
        m_fileCourriels.Add(infos)
        m_rwLock.ReleaseWriterLock()

    End Sub

    Private Sub TraiterFileCourriels()

        Dim infos As InfosCourriel

        While True
            ' Only the head is read under the lock, and the lock is released before sending so
            ' that callers can keep queuing during a slow SMTP call. The head cannot change in the
            ' meantime because only this thread removes items.
            m_rwLock.AcquireReaderLock(-1)
            If m_fileCourriels.Count > 0 Then
                infos = m_fileCourriels(0)
            Else
                infos = Nothing
            End If
            m_rwLock.ReleaseReaderLock()

            If infos IsNot Nothing Then
                Try
                    EnvoyerCourriel(infos)
                    m_rwLock.AcquireWriterLock(-1)
                    m_fileCourriels.RemoveAt(0)
                    m_rwLock.ReleaseWriterLock()

                    ' Continues without sleeping, so a backlog is sent back to back; the 30-second
                    ' pause happens only on an empty queue or a retryable error.
                    Continue While
                Catch cEx As Net.Mail.SmtpFailedRecipientException
                    m_logger.Error("Erreur d'envoi de courriel", cEx)
                    m_rwLock.AcquireWriterLock(-1)
                    m_fileCourriels.RemoveAt(0)
                    m_rwLock.ReleaseWriterLock()
                    Continue While

                Catch cEx As Net.Mail.SmtpException
                    ' The message stays at the head and is retried every 30 seconds until it is
                    ' sent or fails in a way that drops it, and all later messages wait behind it.
                    m_logger.Error("Erreur d'envoi de courriel", cEx)
                    Thread.Sleep(30000)
                    Continue While

                Catch ex As Exception
                    ' Other failures, such as a malformed address rejected by MailAddress, are
                    ' logged and the message is removed.
                    m_logger.Error("Erreur d'envoi de courriel", ex)
                    m_rwLock.AcquireWriterLock(-1)
                    m_fileCourriels.RemoveAt(0)
                    m_rwLock.ReleaseWriterLock()
                    Continue While
                End Try
            Else
                ' With an empty queue the thread checks every 30 seconds, so a newly queued
                ' message can wait up to about 30 seconds before it is sent.
                Thread.Sleep(30000)
                Continue While
            End If
        End While

    End Sub

    ''' <summary>
    ''' Builds a MailMessage from the queued entry and sends it synchronously. Any exception goes
    ''' back to TraiterFileCourriels, which decides whether to drop or retry the message.
    ''' </summary>
    Private Sub EnvoyerCourriel(ByVal infos As InfosCourriel)
        Dim msg As MailMessage
        Dim i As Integer
        msg = New MailMessage
        Try

            ' UBound of an empty array is -1, so the empty CC arrays built by the overloads skip
            ' this loop. A Nothing array makes UBound throw, and the message is then dropped.
            For i = 0 To UBound(infos.Destinataires)
                msg.To.Add(New MailAddress(infos.Destinataires(i)))
            Next

            For i = 0 To UBound(infos.CopiesConformes)
                msg.CC.Add(New MailAddress(infos.CopiesConformes(i)))
            Next

            msg.Subject = infos.Objet
            msg.Body = infos.Message
            msg.IsBodyHtml = infos.IsHtml
            msg.From = New MailAddress(m_adresseEnvoyeur)

            ' When attachments exist they are added to this message, and disposing the MailMessage
            ' also disposes them. After a successful send or a dropped failure, a caller cannot
            ' reuse those attachment objects.
            If infos.PiecesJointes IsNot Nothing AndAlso infos.PiecesJointes.Count > 0 Then
                For Each pj As Attachment In infos.PiecesJointes
                    msg.Attachments.Add(pj)
                Next
            End If

            m_SMTP.Send(msg)

        Catch ex As Exception
            ' This test matches the worker's retry branch exactly: a plain SmtpException is
            ' retried, while a recipient failure or any other error drops the message, so its
            ' attachments can be disposed.
            If TypeOf ex Is SmtpException AndAlso Not TypeOf ex Is SmtpFailedRecipientException Then
                ' The message stays queued for a retry, so its attachments must not be disposed.
                msg.Attachments.Clear()
            End If
            ' Rethrows the original exception for the worker's Catch clauses; the Finally block
            ' still disposes the message.
            Throw

        Finally
            msg.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends to a single recipient as plain text, with an empty CC array and no attachments.
    ''' </summary>
    Public Sub Envoyer(ByVal destinataire As String, ByVal objet As String, ByVal message As String)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub Envoyer(ByVal destinataire As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub Envoyer(ByVal destinataires() As String, ByVal objet As String, ByVal message As String)

        Dim copiesConformes() As String = {}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub Envoyer(ByVal destinataires() As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim copiesConformes() As String = {}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    ''' <summary>
    ''' The single CC is wrapped in a one-element array. A Nothing copieConforme becomes {Nothing},
    ''' MailAddress rejects it, and the message is dropped.
    ''' </summary>
    Public Sub Envoyer(ByVal destinataire As String, ByVal copieConforme As String, ByVal objet As String, ByVal message As String)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {copieConforme}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub Envoyer(ByVal destinataire As String, ByVal copieConforme As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {copieConforme}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub Envoyer(ByVal destinataires() As String, ByVal copiesConformes() As String, ByVal objet As String, ByVal message As String)

        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    ''' <summary>
    ''' The most general plain-text form; every other Envoyer overload only builds the missing
    ''' arrays and then follows the same path with IsHtml set to False.
    ''' </summary>
    Public Sub Envoyer(ByVal destinataires() As String, ByVal copiesConformes() As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, False, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    ''' <summary>
    ''' The EnvoyerHTML overloads mirror the Envoyer ones one for one and differ only in passing
    ''' True, so the body is sent as HTML.
    ''' </summary>
    Public Sub EnvoyerHTML(ByVal destinataire As String, ByVal objet As String, ByVal message As String)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataire As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataires() As String, ByVal objet As String, ByVal message As String)

        Dim copiesConformes() As String = {}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataires() As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim copiesConformes() As String = {}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataire As String, ByVal copieConforme As String, ByVal objet As String, ByVal message As String)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {copieConforme}
        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataire As String, ByVal copieConforme As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim destinataires() As String = {destinataire}
        Dim copiesConformes() As String = {copieConforme}

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    Public Sub EnvoyerHTML(ByVal destinataires() As String, ByVal copiesConformes() As String, ByVal objet As String, ByVal message As String)

        Dim piecesJointes As ArrayList = Nothing

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    ''' <summary>
    ''' The most general HTML form; the shorter EnvoyerHTML overloads build their missing arguments
    ''' and end in the same call.
    ''' </summary>
    Public Sub EnvoyerHTML(ByVal destinataires() As String, ByVal copiesConformes() As String, ByVal objet As String, ByVal message As String, ByVal piecesJointes As ArrayList)

        Dim infos As New InfosCourriel(destinataires, copiesConformes, objet, message, True, piecesJointes)
        CumuleCourriel(infos)

    End Sub

    ''' <summary>
    ''' A read-only record of one queued message. It keeps references to the caller's arrays and
    ''' attachment list, so changing them before the send also changes what is sent.
    ''' </summary>
    Private Class InfosCourriel

        Private m_destinataires() As String     'Les adresses des destinataires
        Private m_copiesConformes() As String   'Les adresses des personnes en c.c.
        Private m_objet, m_message As String    'Objet et message du courriel
        Private m_isHtml As Boolean             'Le message est en format HTML
        Private m_piecesJointes As ArrayList    'Liste des pièces jointes au courriel

        Public Sub New(ByVal destinataires() As String, ByVal copiesConformes() As String, ByVal objet As String, ByVal message As String, ByVal isHtml As Boolean, ByVal piecesJointes As ArrayList)

            m_destinataires = destinataires
            m_copiesConformes = copiesConformes
            m_objet = objet
            m_message = message
            m_isHtml = isHtml
            m_piecesJointes = piecesJointes

        End Sub

        Public ReadOnly Property Destinataires() As String()
            Get
                Return m_destinataires
            End Get
        End Property

        Public ReadOnly Property CopiesConformes() As String()
            Get
                Return m_copiesConformes
            End Get
        End Property

        Public ReadOnly Property Objet() As String
            Get
                Return m_objet
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return m_message
            End Get
        End Property

        Public ReadOnly Property IsHtml() As Boolean
            Get
                Return m_isHtml
            End Get
        End Property

        Public ReadOnly Property PiecesJointes() As ArrayList
            Get
                Return m_piecesJointes
            End Get
        End Property
    End Class

End Class
