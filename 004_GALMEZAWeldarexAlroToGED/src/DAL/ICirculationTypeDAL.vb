Namespace DAL
    ''' <summary>
    ''' Circulation DAL of one kind of physical object. Circulation reaches each one by name
    ''' ("DossierPhysiqueCirculation", ...); the members are those of ICirculationDAL.
    ''' </summary>
    Public Interface IDossierPhysiqueCirculation
        Inherits ICirculationDAL
    End Interface

    Public Interface IContenuSommaireCirculation
        Inherits ICirculationDAL
    End Interface

    Public Interface IDocumentPhysiqueCirculation
        Inherits ICirculationDAL
    End Interface
End Namespace
