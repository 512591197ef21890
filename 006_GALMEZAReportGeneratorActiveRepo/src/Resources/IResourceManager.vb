' Looks up localized resources by name: plain objects, strings, format strings filled from
' arguments, images and icons. Each string lookup has overloads that add a CultureInfo, a
' StringStyle or both, so callers pass only the parameters they need.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms


Namespace Resources

    Public Interface IResourceManager

#Region "Properties"

#End Region

#Region "Methods"

        Function GetObject(ByVal name As String) As Object

        Function GetObject(ByVal name As String, ByVal culture As CultureInfo) As Object

        Function GetString(ByVal name As String) As String

        Function GetString(ByVal name As String, ByVal culture As CultureInfo) As String

        Function GetString(ByVal name As String, ByVal style As StringStyle) As String

        Function GetString(ByVal name As String, ByVal style As StringStyle, ByVal culture As CultureInfo) As String

        Function GetStringFormat(ByVal name As String, ByVal ParamArray args() As Object) As String

        ''' <summary>
        ''' The culture parameter comes before args because a ParamArray parameter must be the last
        ''' parameter; callers list the format arguments inline after the culture.
        ''' </summary>
        Function GetStringFormat(ByVal name As String, ByVal culture As CultureInfo, ByVal ParamArray args() As Object) As String

        Function GetStringFormat(ByVal name As String, ByVal style As StringStyle, ByVal ParamArray args() As Object) As String

        Function GetStringFormat(ByVal name As String, ByVal style As StringStyle, ByVal culture As CultureInfo, ByVal ParamArray args() As Object) As String

        Function GetImage(ByVal name As String) As Image

        Function GetIcon(ByVal name As String) As Icon

#End Region

    End Interface
End Namespace
