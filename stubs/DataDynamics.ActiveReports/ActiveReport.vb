' Stand-in for DataDynamics ActiveReports (paid, served by no registry). Part 006 only names these two
' types in its interfaces (a report object, the barcode symbology enum); no member of them is called.

''' <summary>A report: the object that designers and viewers pass around.</summary>
Public Class ActiveReport
    Implements IDisposable

    Public Property Name As String

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>The symbology a barcode control draws.</summary>
Public Enum BarCodeStyle
    None = 0
    Code39 = 1
    Code128 = 2
    EAN13 = 3
    EAN8 = 4
    UPC_A = 5
    Interleaved2of5 = 6
    QRCode = 7
End Enum
