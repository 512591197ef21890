' Stand-in for the StringTemplate 3 library (Antlr.StringTemplate), which no registry serves.
' It has only the members PGTemplate calls: a group of template files in a directory, GetInstanceOf,
' SetAttribute, RemoveAttribute and ToString. The template text keeps StringTemplate 3's $...$
' delimiters and is rendered by the served StringTemplate 4 package (Antlr4.StringTemplate).
Imports System.IO

''' <summary>
''' A group of templates read from one directory: template "a\b" is the file rootDir/a/b.st.
''' </summary>
Public Class StringTemplateGroup

    Private ReadOnly m_name As String
    Private ReadOnly m_rootDir As String

    Public Sub New(ByVal name As String, ByVal rootDir As String)
        m_name = name
        m_rootDir = If(rootDir, String.Empty)
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_name
        End Get
    End Property

    ''' <summary>
    ''' A new instance of the template, read from its file; ArgumentException when there is none.
    ''' </summary>
    Public Function GetInstanceOf(ByVal name As String) As StringTemplate
        Dim relative As String = name.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar) & ".st"
        Dim fileName As String = Path.Combine(m_rootDir, relative)
        If Not File.Exists(fileName) Then
            Throw New ArgumentException("Can't find template " & relative & " in group " & m_name & " (" & m_rootDir & ")")
        End If
        Return New StringTemplate(File.ReadAllText(fileName))
    End Function

End Class

''' <summary>
''' One template and its attributes. An attribute set twice holds both values, rendered one after
''' the other; an attribute never set renders as nothing, as in StringTemplate 3. Other template
''' errors throw instead of being written to the console.
''' </summary>
Public Class StringTemplate

    Private Shared ReadOnly m_listener As New ErrorListener()
    Private ReadOnly m_template As Antlr4.StringTemplate.Template

    Shared Sub New()
        Antlr4.StringTemplate.Misc.ErrorManager.DefaultErrorListener = m_listener
    End Sub

    Public Sub New(ByVal template As String)
        m_template = New Antlr4.StringTemplate.Template(template, "$"c, "$"c)
    End Sub

    Public Sub SetAttribute(ByVal name As String, ByVal value As Object)
        m_template.Add(name, value)
    End Sub

    ''' <summary>
    ''' Drops every value of the attribute; an attribute never set is left as it is.
    ''' </summary>
    Public Sub RemoveAttribute(ByVal name As String)
        If m_template.GetAttribute(name) IsNot Nothing Then m_template.Remove(name)
    End Sub

    Public Overrides Function ToString() As String
        Using writer As New StringWriter()
            m_template.Write(writer, m_listener)
            Return writer.ToString()
        End Using
    End Function

    Private Class ErrorListener
        Implements Antlr4.StringTemplate.ITemplateErrorListener

        Public Sub CompiletimeError(ByVal msg As Antlr4.StringTemplate.Misc.TemplateMessage) Implements Antlr4.StringTemplate.ITemplateErrorListener.CompiletimeError
            Throw New ArgumentException(msg.ToString())
        End Sub

        Public Sub RuntimeError(ByVal msg As Antlr4.StringTemplate.Misc.TemplateMessage) Implements Antlr4.StringTemplate.ITemplateErrorListener.RuntimeError
            If msg.Error IsNot Antlr4.StringTemplate.Misc.ErrorType.NO_SUCH_ATTRIBUTE Then
                Throw New InvalidOperationException(msg.ToString())
            End If
        End Sub

        Public Sub IOError(ByVal msg As Antlr4.StringTemplate.Misc.TemplateMessage) Implements Antlr4.StringTemplate.ITemplateErrorListener.IOError
            Throw New IOException(msg.ToString())
        End Sub

        Public Sub InternalError(ByVal msg As Antlr4.StringTemplate.Misc.TemplateMessage) Implements Antlr4.StringTemplate.ITemplateErrorListener.InternalError
            Throw New InvalidOperationException(msg.ToString())
        End Sub
    End Class

End Class
