' Lists the variants a string lookup can ask for, including demonstrative adjective forms for each
' gender.
Namespace Resources

    Public Enum StringStyle
        None
        OpenDialog
        Label
        InProgress
        DemonstrativeAdjectiveFeminineGender
        DemonstrativeAdjectiveMasculineGender
        Enumeration
    End Enum
End Namespace
