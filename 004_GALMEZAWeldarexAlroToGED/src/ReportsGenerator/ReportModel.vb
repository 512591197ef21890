' Holds the data of a report model: a description, a report type, a generator type and the model
' file as a stream. Of the members declared here, only Description and ModelType are written and
' read by XmlSerializer, so the stream has to be passed around separately from the XML form.
Imports System.Xml.Serialization
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business

Namespace ReportsGenerator
<Serializable()> _
Public Class ReportModel
    Inherits BusinessEntity

#Region "Accesseurs"

    Private m_Description As String
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    Private m_Type As ReportType
    ''' <summary>
    ''' XmlSerializer skips Type, so an object read back from XML keeps the field's default value
    ''' here until it is set again.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Type() As ReportType
        Get
            Return m_Type
        End Get
        Set(ByVal value As ReportType)
            m_Type = value
        End Set
    End Property

    Private m_ModelType As ReportGeneratorType

    Public Property ModelType() As ReportGeneratorType
        Get
            Return m_ModelType
        End Get
        Set(ByVal value As ReportGeneratorType)
            m_ModelType = value
        End Set
    End Property

    Private m_ReportFile As IO.Stream
    ''' <summary>
    ''' The stream is not serialized to XML; the setter keeps the reference it is given, and nothing
    ''' in this class reads, rewinds or closes it, so the caller owns its position and lifetime.
    ''' </summary>
    <XmlIgnore()> _
    Public Property ReportFile() As IO.Stream
        Get
            Return m_ReportFile
        End Get
        Set(ByVal value As IO.Stream)
            m_ReportFile = value
        End Set
    End Property

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' A public parameterless constructor lets XmlSerializer create instances; every field starts
    ''' at its default, so Description and ReportFile are Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

End Class
End Namespace
