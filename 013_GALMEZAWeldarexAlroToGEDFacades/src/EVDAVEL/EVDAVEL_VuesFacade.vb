' Gives callers that hold a DALSession read access to the EVDAVEL views, as pairs of count and
' list queries for administrative units, individuals, their unit and function links, tasks,
' documents, dossiers and task recipients, plus one list of steps. Each method resolves the view
' DAL, calls the method of the same name once, and returns that result unchanged, so the facade
' adds no filtering, caching or error handling. Calls are independent of one another and need no
' particular order. The counts take no date, so a count and the list beside it may not cover the
' same rows when a list is given a lastDateExtraction.
Option Strict Off
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace EVDAVEL
    ''' <summary>
    ''' This class has no generic base, unlike the other facades. Each method looks up the
    ''' "EVDAVEL_Vues" DAL on every call and casts it to IMEES_VuesDAL. A DAL of another type
    ''' throws InvalidCastException, and a lookup returning Nothing throws NullReferenceException on
    ''' the member call.
    ''' </summary>
    Public Class EVDAVEL_VuesFacade

        ''' <summary>
        ''' Format template with a single {0} slot for a command name: String.Format(ERRORMESSAGE,
        ''' "GetAllTaches") yields the sentence with 'GetAllTaches' quoted and ends in a colon so
        ''' the exception text can follow.
        ''' </summary>
        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "
        ''' <summary>
        ''' Shared by every instance and set once when the class is first used, so all facades of
        ''' this type write through the same logger.
        ''' </summary>
        Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()

        ''' <summary>
        '''     Compte le nombre total d'unités administratifs
        ''' </summary>
        Public Function CountTotalUnitesAdmin(ByVal objSession As DALSession) As Long
            ' The session is handed to the factory, so the DAL resolved here is bound to the
            ' caller's session and transaction scope rather than held by the facade.
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalUnitesAdmin()
        End Function

        ''' <summary>
        ''' lastDateExtraction is forwarded untouched; passing Nothing leaves it to the DAL to
        ''' decide what an absent date means for the rows returned.
        ''' </summary>
        Public Function GetAllUnitesAdmin(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_UniteAdmin)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllUnitesAdmin(lastDateExtraction)
        End Function

        Public Function CountTotalIndividus(ByVal objSession As DALSession) As Long
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalIndividus()
        End Function

        ''' <summary>
        ''' Same lookup and pass-through as the other list methods; only the DAL member called and
        ''' the returned element type differ.
        ''' </summary>
        Public Function GetAllIndividus(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_Individu)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllIndividus(lastDateExtraction)
        End Function

        Public Function CountTotalIndividusUnitesAdmin(ByVal objSession As DALSession) As Long
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalIndividusUnitesAdmin()
        End Function

        ''' <summary>
        ''' Unlike most list methods here, this one takes no lastDateExtraction, so the unit links
        ''' are requested without any date argument.
        ''' </summary>
        Public Function GetAllIndividusUnitesAdmin(ByVal objSession As DALSession) As List(Of EVDAVEL_Vue_Individu_Unite_Admin)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllIndividusUnitesAdmin()
        End Function

        Public Function CountTotalIndividusFonctions(ByVal objSession As DALSession) As Long
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalIndividusFonctions()
        End Function

        ''' <summary>
        ''' The date argument is passed straight through, so incremental extraction of functions
        ''' depends on the DAL honouring it.
        ''' </summary>
        Public Function GetAllIndividusFonctions(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_Individu_Fonction)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllIndividusFonctions(lastDateExtraction)
        End Function

        Public Function CountTotalTaches(ByVal objSession As DALSession) As Long
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalTaches()
        End Function

        Public Function GetAllTaches(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_Tache)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllTaches(lastDateExtraction)
        End Function

        Public Function CountTotalDocuments(ByVal objSession As DALSession) As Long
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalDocuments()
        End Function

        Public Function GetAllDocuments(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_Document)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllDocuments(lastDateExtraction)
        End Function

        ''' <summary>
        '''     Compte tous les dossiers à exclure de la DL
        ''' </summary>
        ''' <param name="objSession"></param>
        ''' <returns></returns>
        Public Function CountTotalDossiers(ByVal objSession As DALSession) As Long
            ' Paired with GetAllDossiers below; the count receives no date even when the list is
            ' called with one.
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalDossiers()
        End Function

        ''' <summary>
        '''     Get tous les dossiers à exclure de la DL
        ''' </summary>
        ''' <param name="objSession"></param>
        ''' <returns></returns>
        Public Function GetAllDossiers(ByVal objSession As DALSession, ByVal lastDateExtraction As Nullable(Of Date)) As List(Of EVDAVEL_Vue_Dossier)
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllDossiers(lastDateExtraction)
        End Function

        ''' <summary>
        '''     Gets all EVDAVEL_SYST_Etape
        ''' </summary>
        ''' <returns></returns>
        Public Function GetAllEtape(ByVal objSession As DALSession) As List(Of EVDAVEL_SYST_ETAPE)
            ' Takes no date and has no count counterpart in this facade, so the whole step list is
            ' requested in one call.
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllEtape()
        End Function

        ''' <summary>
        '''     Gets all EVDAVEL_Vue_Destn_Tache
        ''' </summary>
        ''' <returns></returns>
        Public Function GetAllDestinatairesTaches(ByVal objSession As DALSession) As List(Of EVDAVEL_Vue_Destn_Tache)
            ' No date parameter here either; its matching count is CountTotalDestinatairesTaches
            ' below.
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).GetAllDestinatairesTaches()
        End Function

        Public Function CountTotalDestinatairesTaches(ByVal objSession As DALSession) As Long
            ' Closes the count/list pair for task recipients, with the same per-call DAL lookup
            ' and cast as every other method.
            Return DirectCast(GEDEntite.DALFactory.GetDAL(objSession, "EVDAVEL_Vues"), GED.DAL.IMEES_VuesDAL).CountTotalDestinatairesTaches()
        End Function

    End Class
End Namespace
