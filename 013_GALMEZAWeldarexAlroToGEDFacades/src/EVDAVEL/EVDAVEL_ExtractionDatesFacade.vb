Option Strict Off
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades

Namespace EVDAVEL
    ''' <summary>
    ''' Facade for extraction-date records. The generic base class gets its DAL through OnGetDal
    ''' below.
    ''' </summary>
    Public Class EVDAVEL_ExtractionDatesFacade
        Inherits GALMEZA.Weldarex.AlroTo.Commun.Facades.Facades(Of GED.DAL.IMEES_ExtractionDatesDAL, EVDAVEL_ExtractionDates)

        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()

        ''' <summary>
        ''' Gets the specific DAL object for this entity.
        ''' </summary>
        ''' <remarks>This allow to have a specific DAL for a given entity and still keep the Facade class as generic as possible.</remarks>
        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As GALMEZA.Weldarex.AlroTo.Commun.DAL.IBaseDal(Of EVDAVEL_ExtractionDates)
            Get
                ' "EVDAVEL_ExtractionDates" must match the key the DAL is registered under.
                ' DirectCast throws InvalidCastException if the DAL found does not implement
                ' IMEES_ExtractionDatesDAL, and it passes Nothing through unchanged.
                Return DirectCast(DALFactory.GetDAL(session, "EVDAVEL_ExtractionDates"), GALMEZA.Weldarex.AlroTo.GED.DAL.IMEES_ExtractionDatesDAL)
            End Get
        End Property

    End Class

End Namespace
