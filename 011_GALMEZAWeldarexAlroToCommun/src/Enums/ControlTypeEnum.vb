Namespace Enums
    ''' <summary>
    ''' L'énuméré qui donne tous les types de contrôle
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ControlTypeEnum As Integer
        ''' <summary>
        ''' Brackets let the keywords String, Date, Integer and Decimal be member names.
        ''' </summary>
        [String] = 1
        [Date] = 2
        [Integer] = 3
        [Decimal] = 4
        Multiline = 5
        LstValues = 6
        RTF = 7
        Tableau = 8
        Image = 9
        ''' <summary>
        ''' The four kinds below are named by the facades (bilingual forms): a custom search field,
        ''' a button, a signature and a calculated field.
        ''' </summary>
        RecherchePersonnalisee = 10
        Bouton = 11
        Signature = 12
        Calculated = 13
    End Enum
End Namespace
