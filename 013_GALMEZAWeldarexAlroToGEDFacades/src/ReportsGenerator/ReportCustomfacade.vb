' Wraps the "ReportCustom" DAL for report customisations. Two GetAll overloads filter either by
' the application's report generator type or by the ActiveReports report type. Each forwards to
' the matching DAL overload, logs any failure, and rethrows it as a DALException. That exception's
' message is ERRORMESSAGE formatted with the method name, followed by the original message, and
' the original exception is kept as the inner exception.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.ReportsGenerator
Imports Newtonsoft.Json

Namespace ReportsGenerator

    Public Class ReportCustomfacade
        Inherits Facades(Of IReportCustomDAL, ReportCustom)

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
        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of GALMEZA.Weldarex.AlroTo.GED.ReportsGenerator.ReportCustom)
            Get
                ' Resolved under the key "ReportCustom". CreateDal in the overloads below is cast
                ' back to IReportCustomDAL to reach the filtered queries.
                Return DirectCast(DALFactory.GetDAL(session, "ReportCustom"), IReportCustomDAL)
            End Get
        End Property


        ''' <summary>
        ''' Get All Fields
        ''' </summary>
        Public Function GetAll(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal CustomType As GALMEZA.Weldarex.AlroTo.Commun.Enums.ReportGeneratorType) As IList(Of ReportCustom)

            Try
                ' The overload is chosen by the enum type of the argument, so this call goes to
                ' the DAL's ReportGeneratorType filter.
                Return CType(CreateDal(session), IReportCustomDAL).GetAll(CustomType)
            Catch e As System.Exception
                m_logger.[Error]("Erreur à l'exécution de la fonction 'GetAll'", e)
                ' Example message: "...execute the 'GetAll' command on the facade class : "
                ' followed by the inner exception's message.
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ReportCustomfacade.ERRORMESSAGE, "GetAll") + e.Message, e)
            End Try
        End Function


        ''' <summary>
        ''' Get all fields by type
        ''' </summary>
        Public Function GetAll(ByVal session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal Type As GALMEZA.ReportGenerator.ActiveReports.Interfaces.Business.ReportType) As IList(Of ReportCustom)
            Try
                ' This resolves to the DAL overload taking the ActiveReports ReportType. Its
                ' errors are wrapped exactly like those of the other GetAll.
                Return CType(CreateDal(session), IReportCustomDAL).GetAll(Type)
            Catch e As System.Exception
                m_logger.[Error]("Erreur à l'exécution de la fonction 'GetAll'", e)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ReportCustomfacade.ERRORMESSAGE, "GetAll") + e.Message, e)
            End Try

        End Function

    End Class
End Namespace
