' Names the value type a computed field holds, each with a French Description text.
Imports System.ComponentModel


Namespace Business.Controls

    Public Enum FieldType
        <Description("Aucun")>
        None = 0
        <Description("Chaîne de caractère")>
        StringType = 1
        <Description("Date")>
        DateType = 2
        <Description("Nombre entier")>
        Int32Type = 3
        ''' <summary>
        ''' The numbering skips 4, so DoubleType is 5 and BooleanType is 6, and any cast from an
        ''' Integer must use these numbers.
        ''' </summary>
        <Description("Nombre avec décimal")>
        DoubleType = 5
        <Description("Vrai ou faux")>
        BooleanType = 6
    End Enum
End Namespace
