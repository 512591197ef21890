Imports System.ComponentModel
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.Parameters

Namespace Services

    ''' <summary>
    ''' Unlike IEndUserDesigner, these Create and Open methods take no showDialog flag.
    ''' </summary>
    Public Interface IControllerDesigner

#Region "Properties"

        ReadOnly Property OnDataSource As Object

        ReadOnly Property OnParameters As IList(Of IParameter)

        ReadOnly Property OnFormIcon As Icon

        ReadOnly Property OnFormTitle As String

        Property Tag As Object

        ''' <summary>
        ''' Same type as OnParameters; both are read-only IList(Of IParameter).
        ''' </summary>
        ReadOnly Property Parameters As IList(Of IParameter)

        ReadOnly Property DesignLabel As Boolean

        ''' <summary>
        ''' Read-only, so callers cannot set it through this interface.
        ''' </summary>
        ReadOnly Property CreateReport As Boolean

#End Region

#Region "Methods"

        ''' <summary>
        ''' Show a form when it is empty.
        ''' </summary>
        ''' <remarks></remarks>
        Sub Create(owner As IWin32Window)

        ''' <summary>
        ''' Convert a stream to array of byte to save report to database
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ConvertStreamToByte(value As System.IO.Stream) As Byte()

        '// Design mode: open an existing report with no name
        Sub Create(owner As IWin32Window, report As System.IO.Stream)

        '// Design mode: create a new report
        Sub CreateLabel(owner As IWin32Window)

        '// Design mode: open an existing report with no name
        Sub CreateLabel(owner As IWin32Window, label As System.IO.Stream)

        '// Design mode: open an existing report with name
        Sub Open(owner As IWin32Window, report As IO.Stream, reportTitle As String)

        ''' <summary>
        ''' filename is a String. A literal Nothing fits both this overload and the Stream overload,
        ''' so the call is ambiguous.
        ''' </summary>
        Sub Open(owner As IWin32Window, filename As String, reportTitle As String)

        '// Design mode: open an existing report with name
        Sub OpenLabel(owner As IWin32Window, label As IO.Stream, reportTitle As String)

        ''' <summary>
        ''' A literal Nothing fits both this overload and the Stream overload, so the call is
        ''' ambiguous.
        ''' </summary>
        Sub OpenLabel(owner As IWin32Window, filename As String, reportTitle As String)

        ''' <summary>
        ''' Same signature as IEndUserDesigner.Save, so it can be attached with AddressOf as that
        ''' event's handler.
        ''' </summary>
        Sub OnSave(report As IO.Stream, reportTitle As String, args As System.ComponentModel.CancelEventArgs)

#End Region

    End Interface
End Namespace
