''' <summary>
''' Visitor-pattern host: Accepte takes an IVisiteur, which visits IVisitable hosts.
''' </summary>
Public Interface IVisitable

    Sub Accepte(ByVal visiteur As IVisiteur)
End Interface
