Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Namespace Command

''' <summary>
''' Permet de créer des raccourcis vers les objets du presse-papier dans le dossier destination.
''' </summary>
''' <remarks></remarks>
Public Class LierContenuClipboardCommand
    Inherits AbstractCommand

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Private mObjClipboard As PressePapier
    Private mDossierDestinationID As Long
    Private mUser As String

    ''' <summary>
    ''' Instancie la commande.
    ''' </summary>
    ''' <param name="objClipboard">Réference au press-papier.</param>
    ''' <param name="dossierDestinationID">Identifiant du dossier dans lequel on doit créer les raccourcis</param>
    ''' <param name="user">Nom de l'utilisateur qui fait la copie.</param>
    ''' <remarks></remarks>
    Public Sub New(objClipboard As PressePapier, dossierDestinationID As Long, user As String)
        mObjClipboard = objClipboard
        mDossierDestinationID = dossierDestinationID
        mUser = user
    End Sub

    ''' <summary>
    ''' S'occupe de créer des raccourcis dans le dossier destination. 
    ''' L'appel déclenche la création de raccourci pour toutes les entrés du presse-papier.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Executer()
        Dim objItem As ItemPressePapier
        Dim objRaccourci As Raccourci
        Dim ObjSession As DALSession = Nothing

        ' The clipboard is checked before a session is opened, so a missing clipboard fails
        ' without touching the database.
        If mObjClipboard Is Nothing Then
            m_logger.Error("La commande ne peut être exécutée si la référence à l'objet 'PressePapier' vaut 'Nothing'.")
            Throw New CommandException("La commande ne peut être exécutée si la référence à l'objet 'PressePapier' vaut 'Nothing'.")
        End If

        Try
            ObjSession = DALFactory.OpenSession()
            ObjSession.BeginTransaction()

            ' All entries are saved in one transaction, so if any Save fails, no shortcut from
            ' this clipboard is kept.
            For j As Integer = 0 To mObjClipboard.Count - 1
                objItem = mObjClipboard.Item(j)
                objRaccourci = New Raccourci
                With objRaccourci
                    ' No shortcut to a shortcut is made. The new shortcut takes the existing one's
                    ' target, so links stay one level deep.
                    If objItem.Type = GEDObjetTypes.Raccourci Then
                        Dim RaccourciExist As Raccourci = Raccourci.GetRaccourci(objItem.ID, ObjSession)
                        .CibleId = RaccourciExist.CibleId
                        .CibleType = RaccourciExist.CibleType
                        ' The icon key is "GedObjet" followed by the new shortcut's own type
                        ' number and then the target type number.
                        .NumeroIcone = "GedObjet" & CInt(objRaccourci.Type) & CInt(RaccourciExist.CibleType)
                    Else
                        .CibleId = objItem.ID
                        .CibleType = objItem.Type
                        .NumeroIcone = "GedObjet" & CInt(objRaccourci.Type) & CInt(objItem.Type)
                    End If

                    .description = Nothing
                    .IDParent = mDossierDestinationID
                    .Titre = objItem.Titre
                    .IdConvention = objItem.IdConvention
                    .Save(ObjSession)
                End With
            Next

            ObjSession.CommitTransaction()
            ' The clipboard is emptied only after a successful commit, so after a failure its
            ' entries are still there for another try.
            mObjClipboard.Clear()
        Catch ex As Exception
            If ObjSession IsNot Nothing Then
                ObjSession.RollbackTransaction()
            End If
            m_logger.Error("La commande 'LierContenuClipboardCommand' n'a pu être exécutée correctement.", ex)
            Throw
        Finally
            If ObjSession IsNot Nothing Then
                ObjSession.Dispose()
            End If
        End Try
    End Sub

End Class

End Namespace
