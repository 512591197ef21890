' Declares a contract for reading Office document metadata from a file path or a stream.
Imports System.IO

Public Interface IPGOfficePropertiesExtractor
    Function ExtractAllProperties(ByVal filepath As String) As List(Of OfficeProperty)
    Function ExtractAllProperties(ByVal file As Stream) As List(Of OfficeProperty)
End Interface
