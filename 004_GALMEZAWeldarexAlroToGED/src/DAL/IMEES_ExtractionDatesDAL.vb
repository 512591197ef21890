Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL

    ''' <summary>
    ''' The dates of the EVDAVEL extractions, kept through the plain IBaseDal operations.
    ''' </summary>
    Public Interface IMEES_ExtractionDatesDAL
        Inherits Commun.DAL.IBaseDal(Of EVDAVEL_ExtractionDates)

    End Interface
End Namespace
