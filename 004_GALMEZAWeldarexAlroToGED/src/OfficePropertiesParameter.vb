' Holds a named property setting with an Enabled flag and an Id_Modal link.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Public Class OfficePropertiesParameter : Inherits BusinessEntity
    Public Property Name As String

    Public Property Enabled As Boolean

    Public Property Id_Modal As Long
End Class
