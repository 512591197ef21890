' Declares a text box that is bound to a DataField or shows fixed Text, with an output format and
' multiline and grow flags. The Group region adds summary settings that name the group, the
' aggregate function and the total scope.
Imports DataDynamics.ActiveReports

Namespace Business.Controls

    Public Interface ITextBox
        Inherits IPGControl

        Property Visible As YesNo

        Property DataField As String

        Property OutputFormat As String

        Property Text As String

        Property Multiline As YesNo

        Property CanGrow As YesNo

#Region "Group"
        Property SummaryGroup As String

        Property SummaryFunction As SummaryFunction

        Property SummaryType As SummaryType

#End Region


    End Interface
End Namespace
