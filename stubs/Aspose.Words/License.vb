' Stand-in for Aspose.Words (paid, not served). The licence class: no licence can be had here, so
' SetLicense always refuses; callers that guard it go on unlicensed.

Public Class License

    Public Sub SetLicense(licenseName As String)
        Throw New InvalidOperationException("No Aspose licence is available: """ & licenseName & """ was not applied (stand-in).")
    End Sub

    Public Sub SetLicense(stream As IO.Stream)
        Throw New InvalidOperationException("No Aspose licence is available (stand-in).")
    End Sub

End Class
