' Turns one dynamic form control into a survey element definition held in public fields. The main
' constructor picks the element type from the control type, then prepares the default value,
' validators, choices or matrix columns for that type, and finally copies the label, code,
' required and enabled state. The other classes hold nested parts (dropdown choices, validators,
' matrix columns, triggers) and taxonomy panel settings. Their values come only from constructor
' arguments or field assignments.
Imports System.Web
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Public Class SurveyJsonObject
    Public type As String
    Public title As String
    Public name As String
    Public defaultValue As Object
    Public isRequired As Boolean
    Public description As String


    ''' <summary>
    ''' Set only for LstValues controls. It is the caller's list, assigned as is, and it stays
    ''' Nothing for every other type.
    ''' </summary>
    Public choices As List(Of DropDownChoices)
    Public validators As New List(Of SurveyJsonObjectValidator)
    Public inputType As String
    Public titleLocation As String

    Public defaultValueExpression As String

    Public acceptedTypes As String
    Public maxSize As Integer = 5048576

    Public cellType As String

    Public columns As List(Of SurveyJsonMatrixColumn)

    Public [readOnly] As Boolean

    Public startWithNewLine As Boolean = True

    Public width As String

    Public minWidth As String = "300px"

    Public placeHolder As String

    Public visible As Boolean = True

    Public maxLength As Integer = 0

    Public minLength As Integer = 0

    ''' <summary>
    ''' The type-specific Select runs first, then the shared fields are set. The LstValues and
    ''' Tableau branches after it depend on choices and columns having been filled. Any language
    ''' other than "FR-CA" (compared upper-cased) gets the English validator messages. editFormat is
    ''' used only by Date controls.
    ''' </summary>
    Sub New(ByVal dfc As GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl, ByVal _defaultValue As String, ByVal _language As String, ByVal bilingue As Boolean, ByVal item As List(Of DropDownChoices), ByVal editFormat As String, ByVal tableauBilingue As Boolean)
        Dim _description As String

        Select Case dfc.ControlType
            Case ControlTypeEnum.[String]
                ' Only String, Multiline, RTF and Tableau defaults are JavaScript-string encoded. Image and
                ' LstValues defaults are used as given.
                _defaultValue = System.Web.HttpUtility.JavaScriptStringEncode(_defaultValue)
                type = "text"
            Case ControlTypeEnum.Multiline
                _defaultValue = System.Web.HttpUtility.JavaScriptStringEncode(_defaultValue)
                ' JavaScriptStringEncode has already written each line feed as backslash-n. For
                ' example, a typed literal backslash-n becomes "\\n" after encoding, and the next
                ' line turns it back into "\n", so it also reads as a line break.
                _defaultValue = _defaultValue.Replace(vbLf, "\n")
                _defaultValue = _defaultValue.Replace("\\n", "\n")
                type = "comment"

            Case ControlTypeEnum.RTF
                type = "rtfediteur"
                _defaultValue = System.Web.HttpUtility.JavaScriptStringEncode(_defaultValue)

            Case ControlTypeEnum.[Integer]
                type = "text"
                inputType = "number"
                If _language.ToUpper = "FR-CA" Then
                    ' The pattern accepts digits only, so a minus sign or a decimal separator
                    ' fails. An empty value also matches, which leaves emptiness to isRequired.
                    validators.Add(New SurveyJsonObjectValidator("regex", "La valeur du champ doit être un nombre entier.", "^[0-9]*$"))
                Else
                    validators.Add(New SurveyJsonObjectValidator("regex", "The value of the field must be a whole number.", "^[0-9]*$"))
                End If

            Case ControlTypeEnum.[Decimal]
                type = "text"
                inputType = "number"
                If _language.ToUpper = "FR-CA" Then
                    ' Both language variants use the same pattern, and only the message differs.
                    ' The optional group means an empty value matches as well.
                    validators.Add(New SurveyJsonObjectValidator("regex", "Le nombre ne peut pas être supérieur à 999 999 999 et doit avoir un maximum de 2 décimales.", "^[0-9]{0,9}(\\.[0-9]{1,2})?$"))
                Else
                    validators.Add(New SurveyJsonObjectValidator("regex", "The number cannot be greater than 999,999,999 and must have a maximum of 2 decimal.", "^[0-9]{0,9}(\\.[0-9]{1,2})?$"))
                End If
            Case ControlTypeEnum.LstValues
                type = "dropdown"
                choices = item
            Case ControlTypeEnum.Date
                type = "kdatepicker"
                defaultValueExpression = editFormat
                If _language.ToUpper = "FR-CA" Then
                    ' For any language other than FR-CA or EN-US, inputType stays Nothing.
                    inputType = "fr-CA"
                ElseIf _language.ToUpper = "EN-US" Then
                    inputType = "en-US"

                End If

            Case ControlTypeEnum.Image
                type = "file"
                If _defaultValue.Contains("<img") AndAlso _defaultValue.IndexOf("data") >= 0 Then
                    ' Only applies when "data" appears. Otherwise the value is kept as given.
                    ' Everything from the first "data" onward is kept, and the closing
                    ' quote and tag end are stripped below.
                    _defaultValue = _defaultValue.Remove(0, _defaultValue.IndexOf("data"))
                    _defaultValue = _defaultValue.Replace("""" & " />", String.Empty)
                    _defaultValue = _defaultValue.Replace("""" & "/>", String.Empty)
                    _defaultValue = _defaultValue.Replace("""" & ">", String.Empty)
                End If
                acceptedTypes = ".jpg, .jpeg, .jpe, .jif, .jfif, .jfi, .png, .gif, .webp, .tiff, .tif, .bmp, .dib, .raw, .arw, .cr2, .nrw, .k25, .svg, .svgz"
            Case ControlTypeEnum.Tableau
                type = "matrixdynamic"
                cellType = "text"
                columns = New List(Of SurveyJsonMatrixColumn)
                Dim columnTitles() As String
                If tableauBilingue Then
                    ' VB Split on an empty string gives one empty element, so that produces a
                    ' single unnamed column. A trailing ";" adds an empty-named column too.
                    columnTitles = Split(dfc.BilingualColumnsTitles, ";")
                Else
                    columnTitles = Split(dfc.ColumnsTitles, ";")
                End If

                For Each columnTitle As String In columnTitles
                    Dim column As New SurveyJsonMatrixColumn
                    column.name = columnTitle
                    columns.Add(column)
                Next

        End Select

        Me.title = dfc.Label
        Me.name = dfc.Code

        Me.isRequired = dfc.Require
        ' The field is the inverse of Enabled, so a disabled control becomes read-only.
        Me.readOnly = Not dfc.Enabled

        ' Dropdown names get a "Controle" suffix. The default text is matched against textVal, and
        ' the matching value is stored. If no choice matches, defaultValue stays Nothing. If
        ' several match, the last one wins.
        If dfc.ControlType = ControlTypeEnum.LstValues Then
            Me.name += "Controle"
            For Each item2 As DropDownChoices In choices
                If _defaultValue = item2.textVal Then
                    Me.defaultValue = item2.value
                End If
            Next
            ' A required dropdown shows "*" in its title but is not marked required, so this
            ' object enforces nothing for it.
            If Me.isRequired Then
                Me.title += "*"
                Me.isRequired = False
            End If
        ElseIf dfc.ControlType = ControlTypeEnum.Tableau Then
            Dim jsonConverter As New System.Web.Script.Serialization.JavaScriptSerializer()
            _defaultValue = System.Web.HttpUtility.JavaScriptStringEncode(_defaultValue)
            _defaultValue = _defaultValue.Replace("\\t", String.Empty)
            _defaultValue = _defaultValue.Replace("\""", """")
            Me.defaultValue = jsonConverter.DeserializeObject(_defaultValue)
        Else
            Me.defaultValue = _defaultValue
        End If

        ' Every element's description is its code in parentheses, with a leading space, e.g. "
        ' (CODE1)".
        _description = " (" & dfc.Code & ")"
        Me.description = _description
    End Sub

    ''' <summary>
    ''' With no arguments, only the field initializers apply: startWithNewLine and visible are True,
    ''' minWidth is "300px", and validators is an empty list.
    ''' </summary>
    Sub New()

    End Sub


End Class

''' <summary>
''' The constructor compares a LstValues default against textVal and stores value as the element
''' default.
''' </summary>
Public Class DropDownChoices
    Public value As String
    Public text As String
    Public textVal As String
End Class

Public Class SurveyTrigger
    Public type As String
    Public expression As String
    Public setToName As String
    Public setValue As String

    Public Sub New(_type As String, _expression As String, _setToName As String, _setValue As String)
        type = _type
        expression = _expression
        setToName = _setToName
        setValue = _setValue

    End Sub


End Class

''' <summary>
''' The three-argument constructor leaves minLength and maxLength at 0. Set them separately when a
''' length rule is needed.
''' </summary>
Public Class SurveyJsonObjectValidator
    Public type As String = String.Empty
    Public text As String = String.Empty
    Public regex As String = String.Empty
    Public minLength As Integer = 0
    Public maxLength As Integer = 0

    Public Sub New(ByVal _type As String, ByVal _text As String, ByVal _regex As String)
        type = _type
        text = _text
        regex = _regex
    End Sub

    Public Sub New()

    End Sub

End Class

Public Class SurveyJsonMatrixColumn
    Public name As String

End Class

Public Class SurveyTaxonomyMainObject
    Public TitleStructureName As String
    ''' <summary>
    ''' Not initialized here, so panel is Nothing until a caller assigns a list.
    ''' </summary>
    Public panel As List(Of SurveyTaxonomyPanelObject)
    Public Sub New()

    End Sub
End Class

Public Class SurveyTaxonomyPanelObject
    Public Size As Integer = 0
    Public SizeMin As Integer = 0
    Public SeparatorType As String = String.Empty
    Public havePlaceHolder As Boolean = False
    Public DataType As String = String.Empty
    Public Name As String = String.Empty
    Public PlaceHolderText As String = String.Empty
    Public ConstantValue As String = String.Empty
    Public defaultValue As String = String.Empty
    ''' <summary>
    ''' Unlike validators, this list is not created, so it starts as Nothing.
    ''' </summary>
    Public ValueList As List(Of DropDownChoices)
    Public required As Boolean = False
    Public validators As New List(Of SurveyJsonObjectValidator)
End Class
