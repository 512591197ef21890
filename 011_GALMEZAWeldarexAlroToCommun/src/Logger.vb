''' <summary>
''' The application's logger, handed out by LoggingManager.GetLogger. It is log4net's own logger
''' implementation over the named log4net logger: Debug, Info, Warn, Error and Fatal take a message
''' and an optional exception, and a Logger also serves where a log4net.ILog is expected.
''' </summary>
Public Class Logger
    Inherits log4net.Core.LogImpl

    Public Sub New(ByVal log As log4net.ILog)
        MyBase.New(log.Logger)
    End Sub

End Class
