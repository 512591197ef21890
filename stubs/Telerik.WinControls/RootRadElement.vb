' Stand-in for Telerik UI for WinForms' RootRadElement (Telerik.WinControls), which no registry
' serves: the control's root element, of which the designer sets only ControlBounds.

Imports System.Drawing

Namespace Telerik.WinControls

    Public Class RootRadElement

        ''' <summary>The bounds the designer recorded for the control.</summary>
        Public Property ControlBounds As Rectangle

    End Class

End Namespace
