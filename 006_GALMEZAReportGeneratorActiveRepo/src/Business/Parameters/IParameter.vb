' Describes a report parameter: its name, its input kind, its DataType, its prompts, its current
' and interval values, its default, a description and whether it is mandatory. Inside this
' namespace, Type resolves to the local enum (None, Interval, Combo). IComboDefinition supplies
' the list source for combo input.
Imports System.Windows.Forms
Imports GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.Parameters
Imports System.ComponentModel
Namespace Business.Parameters

    Public Interface IParameter

        Property Name As String

        Property Type As Type

        Property DataType As DataType

        Property Prompt As String

        Property PromptInterval As String

        Property ComboDefinition As IComboDefinition

        Property Value As Object

        Property ValueInterval As Object

        Property DefaultValue As Object

        Property Mandatory As Boolean

        Property Description As String

    End Interface

    ''' <summary>
    ''' Holds the list source for a combo parameter, plus the member names used for the shown text
    ''' and for the stored value.
    ''' </summary>
    Public Interface IComboDefinition
        Property Datasource As Object
        Property DataTextField As String
        Property DataValueField As String
    End Interface
End Namespace
