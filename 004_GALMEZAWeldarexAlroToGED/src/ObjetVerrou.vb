''' <summary>
''' Lock record for one object: its id, who holds the lock and when it was taken.
''' </summary>
Public Class ObjetVerrou : Implements IDisposable

#Region "Constructeurs"
    Public Sub New()
        ' Nothing gives 0 for a Long and Date.MinValue for a Date, so an unset lock reads as
        ' object 0 locked at Date.MinValue.
        ObjetID = Nothing
        VerrouillePar = String.Empty
        VerrouilleLe = Nothing
    End Sub
    Public Sub New(ByVal ParamIdObjet As Long, ByVal ParamVerrouillePar As String, ByVal ParamVerrouilleLe As Date)
        ObjetID = ParamIdObjet
        VerrouillePar = ParamVerrouillePar
        VerrouilleLe = ParamVerrouilleLe
    End Sub
#End Region

#Region "Propriétés"
    Public Property ObjetID As Long

    Public Property VerrouillePar As String

    Public Property VerrouilleLe As Date
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
