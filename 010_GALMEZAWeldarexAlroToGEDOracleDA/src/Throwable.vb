''' <summary>
''' Lambda utilisé pour les SELECT Count Oracle 
''' </summary>
Public Delegate Function Throwable(Of T)() As T
