''' <summary>
''' Serializable pair of absence start and end dates.
''' </summary>
<System.Serializable()>
Public Class MinimalUserAbsence
    Public Property DateDebut As Date

    Public Property DateFin As Date

End Class
