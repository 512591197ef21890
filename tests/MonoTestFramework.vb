Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Configuration.Internal
Imports System.Reflection
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: Xunit.TestFramework("Tests.MonoTestFramework", "Tests")>

''' <summary>
''' Test runner set-up, not a test. Under Mono, in the AppDomain that xunit creates for Tests.dll, the first
''' System.Web.HttpUtility call (made by part 002, the AntiXSS stand-in, 004, 012...) installs System.Web's
''' configuration system, after which ConfigurationManager no longer reads Tests.dll.config (no appSettings
''' but those written since, no "default" connection string): every test running after such a call, in a
''' random order of collections, lost the settings. Before any test runs, this lets System.Web do that once
''' and puts the application's configuration system back, its appSettings kept as one writable copy, as the
''' tests that switch a setting for a while expect (AntiXSSProtectionTests.WithSetting). A program's default
''' AppDomain is not affected.
''' </summary>
Public Class MonoTestFramework
    Inherits XunitTestFramework

    Public Sub New(messageSink As IMessageSink)
        MyBase.New(messageSink)
        Dim field As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
        If field Is Nothing Then Return
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        Dim own As IInternalConfigSystem = TryCast(field.GetValue(Nothing), IInternalConfigSystem)
        If own Is Nothing Then Return
        System.Web.HttpUtility.HtmlEncode(String.Empty)
        field.SetValue(Nothing, New SettingsKept(own))
    End Sub

    ''' <summary>The application's configuration, each section read once; appSettings as a writable copy.</summary>
    Private NotInheritable Class SettingsKept
        Implements IInternalConfigSystem

        Private ReadOnly m_inner As IInternalConfigSystem
        Private ReadOnly m_sections As New Dictionary(Of String, Object)

        Public Sub New(inner As IInternalConfigSystem)
            m_inner = inner
        End Sub

        Public ReadOnly Property SupportsUserConfig As Boolean Implements IInternalConfigSystem.SupportsUserConfig
            Get
                Return m_inner.SupportsUserConfig
            End Get
        End Property

        Public Function GetSection(configKey As String) As Object Implements IInternalConfigSystem.GetSection
            SyncLock m_sections
                Dim section As Object = Nothing
                If Not m_sections.TryGetValue(configKey, section) Then
                    section = m_inner.GetSection(configKey)
                    If configKey = "appSettings" AndAlso TypeOf section Is NameValueCollection Then
                        section = New NameValueCollection(DirectCast(section, NameValueCollection))
                    End If
                    m_sections(configKey) = section
                End If
                Return section
            End SyncLock
        End Function

        Public Sub RefreshConfig(sectionName As String) Implements IInternalConfigSystem.RefreshConfig
            SyncLock m_sections
                m_sections.Remove(sectionName)
            End SyncLock
            m_inner.RefreshConfig(sectionName)
        End Sub
    End Class

End Class
