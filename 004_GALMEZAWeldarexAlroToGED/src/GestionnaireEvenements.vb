' Records events through a single overloaded LoguerEvenement. Each overload builds an Evenement,
' saves it with the caller's DALSession and returns it, so the session must already be open. Two
' overloads take the user name from the current thread principal, and the third takes it from the
' caller. Only the first takes an occurrence date, and it leaves the entity fields empty.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Threading
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL


Public Class GestionnaireEvenements

#Region "Enregistrement d'une session vide"
    Public Shared Function LoguerEvenement(ByVal typeEve As TypeEvenement, ByVal survenuLe As Date, ByVal session As DALSession) As Evenement
        ' The two zeros and String.Empty leave the entity id, entity type and title empty, so the
        ' event points to no object.
        Dim l_result As New Evenement(typeEve, Thread.CurrentPrincipal.Identity.Name, survenuLe, 0, 0, String.Empty)
        l_result.Save(session)
        Return l_result
    End Function
#End Region

#Region "Enregistrement de la création d'un objet"
    ''' <summary>
    ''' Pour logger par ex. la création d'un objet
    ''' </summary>
    Public Shared Function LoguerEvenement(ByVal typeEve As TypeEvenement, ByVal idEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal titreEntitre As String, ByVal session As DALSession) As Evenement
        ' The user comes from Thread.CurrentPrincipal, so the caller's thread must carry the
        ' intended identity.
        Dim l_result As New Evenement(typeEve, Thread.CurrentPrincipal.Identity.Name, idEntite, typeEntite, titreEntitre)
        l_result.Save(session)
        Return l_result
    End Function
#End Region

#Region "Enregistrement de la création d'un objet avec une session d'Usager"
    ''' <summary>
    ''' Pour logger par ex. la création d'un objet avec une session usager
    ''' </summary>
    Public Shared Function LoguerEvenement(ByVal typeEve As TypeEvenement, ByVal idEntite As Long, ByVal typeEntite As GEDEntiteTypes, ByVal titreEntitre As String, ByVal session As DALSession, ByVal username As String) As Evenement
        ' Same as the previous overload, except the given username is stored in place of the
        ' thread principal.
        Dim l_result As New Evenement(typeEve, username, idEntite, typeEntite, titreEntitre)
        l_result.Save(session)
        Return l_result
    End Function
#End Region

End Class
