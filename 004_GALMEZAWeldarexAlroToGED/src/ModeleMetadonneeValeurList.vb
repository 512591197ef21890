' Loads, builds and saves lists of metadata model values for a model id. Loading and bulk deletion
' go through the DAL object that the factory returns under "metadataModeleValeur". The user list
' is turned into values keyed by profile id. Saving writes each item through its own Save call.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Collections.ObjectModel
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

''' <summary>
''' Collection of ModeleMetadonneeValeur
''' </summary>
Public Class ModeleMetadonneeValeurList
    Inherits Commun.SortableBindingList(Of ModeleMetadonneeValeur)
    Implements IDisposable

#Region " Lists "
    Public Shared Function GetModeleMetadonneeValeurList(ByVal session As DALSession, idModele As Long) As ModeleMetadonneeValeurList
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataModeleValeur"), IMetadataModeleValeurDAL).FetchModeleMetadonneeValeurList(idModele, False)
    End Function

    ''' <summary>
    ''' insertBlankItem is passed straight to the DAL; the overload above always passes False.
    ''' </summary>
    Public Shared Function GetModeleMetadonneeValeurList(ByVal session As DALSession, idModele As Long, insertBlankItem As Boolean) As ModeleMetadonneeValeurList
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataModeleValeur"), IMetadataModeleValeurDAL).FetchModeleMetadonneeValeurList(idModele, insertBlankItem)
    End Function

    Public Shared Function GetModeleMetadonneeUsagerList(ByVal session As DALSession, isAddMode As Boolean, insertBlankItem As Boolean) As ModeleMetadonneeValeurList
        Dim listValeur As New ModeleMetadonneeValeurList()

        Dim listUser As Commun.UserDataList
        listUser = Commun.UserData.GetListUserMeta(session, isAddMode, insertBlankItem)
        For Each user As Commun.UserData In listUser
            ' Only users with a positive IdProfil get suffixes, and the name is changed on the
            ' source user object. For example, Nom "Smith" with FunctionTitle "Manager" and
            ' UnitAdminCode "U1" becomes "Smith, Manager, U1".
            If user.IdProfil > 0L Then
                If Not String.IsNullOrEmpty(user.FunctionTitle) Then
                    user.Nom &= ", " & user.FunctionTitle
                End If

                If Not String.IsNullOrEmpty(user.UnitAdminCode) Then
                    user.Nom &= ", " & user.UnitAdminCode
                End If
            End If
            listValeur.Add(New ModeleMetadonneeValeur(user.IdProfil, user.Nom))
        Next

        If listUser IsNot Nothing Then
            ' The source list is emptied once its users have been copied into listValeur.
            listUser.Clear()
        End If

        Return listValeur

    End Function

#End Region

#Region "save & delete"

    Public Shared Function DeleteListModele(ByVal Session As Commun.DAL.DALSession, ByVal idModele As Long) As Boolean

        DirectCast(Commun.GEDEntite.DALFactory.GetDAL(Session, "metadataModeleValeur"), IMetadataModeleValeurDAL).DeleteAllMetadataModeleValeur(idModele)
        ' Returns True whenever the DAL call returns without throwing.
        Return True
    End Function

    Public Shared Function SaveAllModeleMetadonneeValeur(ByVal Session As Commun.DAL.DALSession, ByVal idModele As Long, ByVal valeursList As ModeleMetadonneeValeurList) As Boolean

        For Each valeur As ModeleMetadonneeValeur In valeursList.Items
            ' Each item's Id is zeroed and its IdModele is set to idModele before its own Save, so
            ' all items are written under the target model.
            valeur.Id = 0
            valeur.IdModele = idModele
            valeur.Save(Session)
        Next
    End Function

#End Region

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only suppresses finalization; nothing is released.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
