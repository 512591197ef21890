Imports DataDynamics.ActiveReports

Namespace Windows

    Public Interface IEndUserDesigner

#Region "Events"

        ''' <summary>
        ''' args is a CancelEventArgs, so a handler can set Cancel to True to ask for the save to be
        ''' abandoned.
        ''' </summary>
        Event Save(report As IO.Stream, reportTitle As String, args As System.ComponentModel.CancelEventArgs)

        Event SelectionControlChange(control As Object, report As ActiveReport)

#End Region

#Region "Properties"

        ''' <summary>
        ''' To define the datasource of report
        ''' </summary>
        WriteOnly Property DataSource As Object

        ''' <summary>
        ''' Write-only, like DataSource, so the value cannot be read back through this interface.
        ''' </summary>
        WriteOnly Property SelectedObjectForProperty As Object

#End Region

#Region "Methods"

        '// Design mode: create a new report
        Sub Create(owner As IWin32Window, showDialog As Boolean)

        '// Design mode: open an existing report with no name
        Sub Create(owner As IWin32Window, report As IO.Stream, showDialog As Boolean)

        ''' <summary>
        ''' Open takes a report title; the Create overloads do not.
        ''' </summary>
        Sub Open(owner As IWin32Window, report As IO.Stream, showDialog As Boolean, reportTitle As String)

        ''' <summary>
        ''' The report argument is a String here and a Stream in the other Open. A literal Nothing
        ''' fits both, so the call is ambiguous.
        ''' </summary>
        Sub Open(owner As IWin32Window, report As String, showDialog As Boolean, reportTitle As String)

        '// Design mode: create a new report
        Sub CreateLabel(owner As IWin32Window, showDialog As Boolean)

        '// Design mode: open an existing report with no name
        Sub CreateLabel(owner As IWin32Window, label As IO.Stream, showDialog As Boolean)

        Sub OpenLabel(owner As IWin32Window, label As IO.Stream, showDialog As Boolean, reportTitle As String)

        ''' <summary>
        ''' The label argument is a String here and a Stream in the other OpenLabel. A literal
        ''' Nothing fits both, so the call is ambiguous.
        ''' </summary>
        Sub OpenLabel(owner As IWin32Window, label As String, showDialog As Boolean, reportTitle As String)

#End Region

    End Interface
End Namespace
