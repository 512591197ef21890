' Sets up log4net once from an XML file and hands out one shared logger. Configure loads the file,
' then for an appender named RemoteSyslogAppender reads level-to-severity pairs from a custom
' errorSeveritySettings section of the same file and registers them as mappings. GetLogger creates
' its Logger lazily, named after whichever type calls it first, and returns that same instance to
' every later caller. ApplException is only a shared slot that this class stores and returns.
Imports log4net.Appender
Imports log4net.Core
Imports log4net.Util
Imports System.Diagnostics
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Public Class LoggingManager

    Private Shared m_logger As Logger = Nothing
    Private Shared m_lock As New Object()
    ''' <summary>
    ''' This flag is set only after configuration succeeds, so a Configure call that threw can be
    ''' retried.
    ''' </summary>
    Private Shared m_initialized As Boolean = False
    Private Shared m_applException As Exception = Nothing

    Shared Property ApplException As Exception
        Get
            Return m_applException
        End Get
        Set(ByVal value As Exception)
            m_applException = value
        End Set
    End Property

    Public Shared Sub Configure(ByVal configFilePath As String)
        ' The check is done twice: the outer test skips the lock once configured, and the inner
        ' test stops a second thread that waited on the lock from configuring again.
        If Not m_initialized Then
            SyncLock m_lock
                If Not m_initialized Then
                    Try
                        log4net.Config.XmlConfigurator.Configure(New System.IO.FileInfo(configFilePath))
                        'Si le logger est un syslogappender on doit le renseigner avec les valeurs du fichier de config
                        Dim appenders As log4net.Appender.IAppender() = log4net.LogManager.GetRepository().GetAppenders()
                        For Each app As log4net.Appender.IAppender In appenders
                            If app.Name = "RemoteSyslogAppender" Then
                                Dim syslogAppender As log4net.Appender.RemoteSyslogAppender = CType(app, log4net.Appender.RemoteSyslogAppender)
                                'Récupération des niveaux dans le fichier de config
                                Dim log4netDoc As New Xml.XmlDocument()
                                log4netDoc.Load(configFilePath)
                                ' Each match is expected to hold the level as its first child and
                                ' the syslog severity as its second.
                                Dim appenderNodes As Xml.XmlNodeList = log4netDoc.SelectNodes("log4net/errorSeveritySettings/errorSeveritySetting")


                                Dim level As String = String.Empty
                                Dim severity As String = String.Empty

                                For Each appenderNode As Xml.XmlNode In appenderNodes
                                    Try
                                        Dim mapping As New log4net.Appender.RemoteSyslogAppender.LevelSeverity
                                        ' The level is uppercased so "warn" matches WARN; a level
                                        ' outside the five cases leaves mapping.Level unset.
                                        level = appenderNode.ChildNodes.Item(0).InnerText.ToUpper
                                        Select Case level
                                            Case "FATAL"
                                                mapping.Level = log4net.Core.Level.Fatal
                                            Case "ERROR"
                                                mapping.Level = log4net.Core.Level.Error
                                            Case "WARN"
                                                mapping.Level = log4net.Core.Level.Warn
                                            Case "INFO"
                                                mapping.Level = log4net.Core.Level.Info
                                            Case "DEBUG"
                                                mapping.Level = log4net.Core.Level.Debug
                                        End Select

                                        severity = appenderNode.ChildNodes.Item(1).InnerText
                                        ' ProperCase turns "ERROR" or "error" into "Error" to
                                        ' match the SyslogSeverity names; a value that does not
                                        ' parse throws into the inner Catch, which drops just that
                                        ' entry.
                                        severity = StrConv(severity, VbStrConv.ProperCase)
                                        mapping.Severity = CType([Enum].Parse(GetType(log4net.Appender.RemoteSyslogAppender.SyslogSeverity), severity), log4net.Appender.RemoteSyslogAppender.SyslogSeverity)
                                        mapping.ActivateOptions()
                                        syslogAppender.AddMapping(mapping)
                                    Catch ex As Exception
                                    End Try
                                Next
                                ' The appender is reactivated after the loop so the mappings just
                                ' added are applied.
                                syslogAppender.ActivateOptions()
                            End If
                        Next
                        m_initialized = True
                        Return
                    Catch e As Exception
                        ' Any failure, such as an unreadable file, is wrapped here, and
                        ' m_initialized stays False.
                        Throw New Exception("Impossible de configurer le system de logging", e)
                    End Try
                End If
            End SyncLock
        End If
    End Sub
    Public Shared Function GetLogger() As Logger
        If LoggingManager.m_logger Is Nothing Then
            ' Frame 1 is the method that called GetLogger; for a call from Foo.Bar.Run the logger
            ' is named "Foo.Bar", and later calls from other types reuse that name.
            Dim frame As StackFrame = New StackTrace(True).GetFrame(1)
            Dim methodeBase As Reflection.MethodBase = frame.GetMethod()
            Dim typeDeclarant As Type = methodeBase.DeclaringType
            Dim nomFullClass As String = typeDeclarant.FullName

            m_logger = New Logger(log4net.LogManager.GetLogger(nomFullClass))
        End If

        Return LoggingManager.m_logger
    End Function
End Class
