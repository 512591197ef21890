''' <summary>
''' Visitor-pattern visitor: Visite receives the IVisitable host being visited.
''' </summary>
Public Interface IVisiteur
    Sub Visite(ByVal hote As IVisitable)
End Interface
