Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace DAL

  ''' <summary>
  ''' Report queries for circulation. Every method takes a DALSession supplied by the caller, and
  ''' most also take the convention id.
  ''' </summary>
  Public Interface ICirculationReportEntityDAL

    ''' <summary>
    ''' Many parameters share a type, so a swapped argument still compiles. Keep the declared order.
    ''' Bounds come in pairs: CodeDe/CodeA, seqDe/seqA and dateDu/dateAu. etat and etatReservation
    ''' are both String arrays. nbrJours is passed as a String, not a number, and critere and tri
    ''' are both Long.
    ''' </summary>
    Function GetCirculationReport(ByVal oSession As DALSession,
                                  ByVal idConvention As Long,
                                  ByVal choixRapport As String,
                                  ByVal typeRapport As String,
                                  ByVal CodeDe As String,
                                  ByVal CodeA As String,
                                  ByVal seqDe As String,
                                  ByVal seqA As String,
                                  ByVal etatReservation() As String,
                                  ByVal etat() As String,
                                  ByVal critere As Long,
                                  ByVal nbrJours As String,
                                  ByVal dateDu As System.DateTime,
                                  ByVal dateAu As System.DateTime,
                                  ByVal tri As Long,
                                  ByVal unitAdmList As List(Of Long)
) As List(Of CirculationReportEntity)
    ''' <summary>
    ''' Gets the list of users for the circulation report entities
    ''' </summary>
    ''' <param name="oSession"></param>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    Function GetUsagersCirculation(ByVal oSession As DALSession,
                                  ByVal idConvention As Long
) As List(Of CirculationReportEntity)
    ''' <summary>
    ''' Get a list of stats that matches the user search
    ''' </summary>
    ''' <param name="osession">The session database</param>
    ''' <param name="idconvention">User's convention Id</param>
    ''' <param name="typeObjet">Type des Objets</param>
    ''' <param name="etat">Etat de circulation</param>
    ''' <param name="etatReservation">Etat reservation</param>
    ''' <param name="ucDateEmpruntDe">Date de l'Emprunte du de stats </param>
    ''' <param name="ucDateEmpruntA">Date de l'Emprunte de stats a</param>
    ''' <returns></returns>
    Function GetStatsEmprunt(ByVal osession As DALSession,
                               ByVal idconvention As Long,
                               ByVal typeObjet() As Integer,
                               ByVal etat() As String,
                               ByVal etatReservation() As String,
                               ByVal ucDateEmpruntDe As DateTime,
                               ByVal ucDateEmpruntA As DateTime
       ) As List(Of CirculationReportEntity)

    ''' <summary>
    ''' Get borderau emprus for document physique
    ''' </summary>
    ''' <param name="osession"></param>
    ''' <param name="typeTraitement"></param>
    ''' <param name="idconvention"></param>
    ''' <param name="selectionMult"></param>
    ''' <param name="selectionUniteAdm"></param>
    ''' <param name="etatCirculation"></param>
    ''' <param name="DateEmpruntDe"></param>
    ''' <param name="DateEmpruntA"></param>
    ''' <returns></returns>
    Function GetBordereauEmprunt(ByVal osession As DALSession,
                                    ByVal typeTraitement As Boolean,
                                    ByVal idconvention As Long,
                                    ByVal selectionMult As List(Of String),
                                    ByVal selectionUniteAdm As List(Of Long),
                                    ByVal etatCirculation() As String,
                                    ByVal DateEmpruntDe As DateTime,
                                    ByVal DateEmpruntA As DateTime,
                                    ByVal etat() As String
       ) As List(Of CirculationReportEntity)

  End Interface
End Namespace
