' Wraps the "ReportModel" DAL for report models: a DeleteAll and two GetAll overloads. One
' overload filters by the application's report generator type, the other by the ActiveReports
' report type, and both return a SortableBindingList. Every method catches any exception, logs it
' with the method name, and rethrows a DALException. That exception's message is ERRORMESSAGE
' formatted with the same name plus the original message, and the original is kept as the inner
' exception.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator
Namespace ReportsGenerator
    Public Class ReportModelFacade
        Inherits Facades(Of IReportModelDAL, ReportModel)

        ''' <summary>
        ''' The error message resource.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "


        ''' <summary>
        ''' The logger for this class.
        ''' </summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()


        ''' <summary>
        ''' On get DAL
        ''' </summary>
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator.ReportModel)
            Get
                ' Resolved under the key "ReportModel". The methods below cast CreateDal back to
                ' IReportModelDAL for operations outside the base DAL interface.
                Return DirectCast(DALFactory.GetDAL(session, "ReportModel"), IReportModelDAL)
            End Get
        End Property

        ''' <summary>
        ''' Removes every report model through the DAL in one call, with no filter. The session
        ''' passed in decides where the deletion runs.
        ''' </summary>
        Public Sub DeleteAll(session As DALSession)

            Try
                CType(CreateDal(session), IReportModelDAL).DeleteAll()
            Catch e As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", e)
                ' The error is logged before the rethrow, so a caller that also logs will record
                ' it twice.
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ReportModelFacade.ERRORMESSAGE, "DeleteAll") + e.Message, e)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the DAL's sortable list as is, filtered by ReportGeneratorType.
        ''' </summary>
        Public Function GetAll(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal CustomType As GALMEZA.Weldarex.AlroTo.Commun.Enums.ReportGeneratorType) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator.ReportModel)

            Try
                ' The argument's enum type selects the DAL's ReportGeneratorType overload.
                Return CType(CreateDal(session), IReportModelDAL).GetAll(CustomType)
            Catch e As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", e)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ReportModelFacade.ERRORMESSAGE, "GetAll") + e.Message, e)
            End Try
        End Function


        ''' <summary>
        ''' Get all fields by type
        ''' </summary>
        Public Function GetAll(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal Type As GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.ReportType) As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator.ReportModel)
            Try
                ' Forwards to the DAL overload taking the ActiveReports ReportType and returns its
                ' list unchanged.
                Return CType(CreateDal(session), IReportModelDAL).GetAll(Type)
            Catch e As System.Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", e)
                ' Wrapped like the other methods: the message names 'GetAll', and the original
                ' exception is kept as the inner one.
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ReportModelFacade.ERRORMESSAGE, "GetAll") + e.Message, e)
            End Try
        End Function

    End Class
End Namespace
