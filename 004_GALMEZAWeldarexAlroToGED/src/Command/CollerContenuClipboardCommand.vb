Imports System
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.Command.DossierPhysiqueCommand
Imports GALMEZA.Weldarex.AlroTo.GED.Command.DocumentPhysiqueCommand

Namespace Command
    ''' <summary>
    ''' Commande permettant de coller le contenu du presse-papier (clipboard) de l'application AlroTo
    ''' </summary>
    Public Class CollerContenuClipboardCommand
        Inherits AbstractCommand

#Region "Attributs"
        Private Shared m_logger As Logger = LoggingManager.GetLogger()
        Private mObjClipboard As PressePapier
        Private mDossierDestinationID As Long
        Private mUsager As String
        Private mConserverClassification As Boolean
#End Region

#Region "Constructeurs"
        Public Sub New(ByVal objClipboard As PressePapier, ByVal dossierDestinationID As Long, _
        ByVal usager As String, ByVal ConserverClassification As Boolean)
            mObjClipboard = objClipboard
            mDossierDestinationID = dossierDestinationID
            mUsager = usager
            mConserverClassification = ConserverClassification
        End Sub
#End Region

#Region "Méthodes publiques"
        ''' <summary>
        ''' Méthode permettant d'exécuter une instance de la commande <code>CollerContenuClipboardCommand</code>.
        ''' </summary>
        ''' <exception cref="CommandException">Cette exception est levée lorsqu'aucune instance d'objet<code>PressePapier</code> n'est passé en paramètre
        ''' à la commande ou, de façon plus générale, lorsque la commande ne peut être exécutée correctement!</exception>
        Public Overrides Sub Executer()

            'Déclaration des variables...
            Dim objItem As ItemPressePapier
            Dim objCommand As AbstractCommand = Nothing
            Dim objSession As DALSession = Nothing

            'On s'assure que le paramètre requis soit bien fourni...
            If mObjClipboard Is Nothing Then
                ' This is checked before any session is opened.
                m_logger.Error("La commande ne peut être exécutée si la référence à l'objet 'PressePapier' vaut 'Nothing'.")
                Throw New CommandException("La commande ne peut être exécutée si la référence à l'objet 'PressePapier' vaut 'Nothing'.")
            End If

            'Déterminer s'il s'agit d'une opération de copie ou déplacement...
            Dim isCopy = mObjClipboard.ModeCollage = PressePapier.ModesCollage.Copier

            ' Copy or move is decided once for the whole clipboard, not per item. The session
            ' opened below belongs to this command and is handed to every sub-command, so one
            ' transaction covers all items and a failure rolls back the items already pasted.
            Try
                'On initialise une session de communication avec
                'la base de données à partir d'une UO de travail...
                objSession = AbstractCommand.DALFactory.OpenSession()

                'On débute une transaction avec la BD...
                objSession.BeginTransaction()

                ' With an empty clipboard the loop does nothing, an empty transaction is
                ' committed, and the clipboard is still cleared.
                For compteur As Integer = 0 To mObjClipboard.Count - 1

                    'Récupérer l'item courant de la liste...
                    objItem = mObjClipboard(compteur)

                    'Déterminer le type de l'objet à traiter...
                    Select Case objItem.Type

                        Case GEDObjetTypes.DossierPhysique  'Déplacement d'un dossier physique

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy Then
                                ' Every sub-command gets the same destination, user,
                                ' classification flag and session.
                                objCommand = New DupliquerDossierPhysiqueCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DeplacerDossierPhysiqueCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.Fichier  'Déplacement d'un document

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy Then
                                objCommand = New DupliquerDocumentCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DéplacerDocumentCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.Dossier, GEDObjetTypes.DossierGID, GEDObjetTypes.Dossier365 'Déplacement d'un dossier

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy AndAlso objItem.Type <> GEDObjetTypes.Dossier365 Then
                                objCommand = New DupliquerDossierCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DéplacerDossierCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.Email   'Déplacement d'un courriel

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy Then
                                objCommand = New DupliquerEmailCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DéplacerEmailCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.URL  'Déplacement d'une URL

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy Then
                                objCommand = New DupliquerURLCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DéplacerURLCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.Raccourci    'Déplacement d'un raccourci

                            'Décider s'il s'agit d'une opération de copie ou déplacement...
                            If isCopy Then
                                objCommand = New DupliquerRaccourciCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            Else
                                objCommand = New DéplacerRaccourciCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                            End If


                        Case GEDObjetTypes.DocumentPhysique 'Déplacement d'un document physique

                            'La destination doit être un dossier physique
                            If ObjetSysteme.GetObjetSimple(mDossierDestinationID, objSession).Type = GEDObjetTypes.DossierPhysique Then
                                'Décider s'il s'agit d'une opération de copie ou déplacement...
                                If isCopy Then
                                    objCommand = New DocumentPhysiqueCommand.DupliquerDocumentPhysiqueCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession, False, Nothing)
                                Else
                                    objCommand = New DocumentPhysiqueCommand.DeplacerDocumentPhysiqueCommand(objItem.ID, mDossierDestinationID, mUsager, mConserverClassification, objSession)
                                End If
                            End If
                    End Select

                    'Exécuter la commande adéquate...
                    If objCommand IsNot Nothing Then
                        ' A sub-command that throws ends the loop, and the remaining items are not
                        ' attempted.
                        objCommand.Executer()
                    End If

                    'Effacer la référence à l'objet 'AbstractCommand' créé...
                    objCommand = Nothing

                Next

                'On confirme la transaction avec la BD...
                objSession.CommitTransaction()


                'On vide le presse-papier...
                mObjClipboard.Clear()

            Catch ex As DossierGIDUnitAdmException
                ' These exception types are rolled back and rethrown without logging; only the
                ' general catch below logs. The clipboard is cleared only after the commit, so it
                ' keeps its items whenever a catch runs and the paste can be retried.
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As RecordInexistantException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As UnitAdmInexistantException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As LockedFileException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As FormInUseInScheduleException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As DynamicFormClipboardException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As OutOfMemoryException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As FactSheetException
                objSession.RollbackTransaction()
                Throw 'ON propage l'erreur
            Catch ex As Exception

                'On défait la transaction avec la BD...
                If objSession IsNot Nothing Then
                    objSession.RollbackTransaction()
                End If

                'On trace l'erreur...
                m_logger.Error("La commande 'CollerContenuClipboardCommand' n'a pu être exécutée correctement.", ex)

                'On lève l'erreur à nouveau...
                Throw

            Finally
                'On libère la ressource précédemment occupée...
                If objSession IsNot Nothing Then
                    ' The session is disposed whether the transaction was committed or rolled
                    ' back.
                    objSession.Dispose()
                End If

            End Try 'Base de données trans-actionnelle

        End Sub
#End Region

    End Class

End Namespace
