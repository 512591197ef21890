' Looks up a container name by link number through the DAL registered as containerlink; the class
' itself holds no data.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils

Public Class ContainerLink
    Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite : Implements IDisposable
    Public Shared Function FetchContainerLinkNameWithLinkNo(ByVal session As DALSession, ByVal linkNo As Integer) As String
        Return GetGroupeDAL(session).FetchContainerLinkNameWithLinkNo(linkNo)
    End Function
    ''' <summary>
    ''' Save and Delete are empty overrides, so calling them changes no data.
    ''' </summary>
    Public Overrides Sub Save(ByVal objSession As DALSession)
    End Sub
    Public Overrides Sub Delete(ByVal objSession As DALSession)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
    Private Shared Function GetGroupeDAL(ByVal objSession As DALSession) As IContainerLinkDAL
        Return DirectCast(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "containerlink"), IContainerLinkDAL)
    End Function
End Class
