' Moves one document into another folder. It loads the document through the document DAL and calls
' its Deplacer method with the destination, user, classification flag and session kept by
' ClipboardCommandBase. The listed domain exceptions pass through with their type, so callers can
' react to each. Any other error is wrapped in CommandException.
#Region " Imports "

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

#End Region

Namespace Command

    Public Class DéplacerDocumentCommand
        Inherits ClipboardCommandBase

#Region " Constructors "

        Public Sub New(documentID As Long, dossierDestinationID As Long, usager As String, ConserverClassification As Boolean, objSession As DALSession)
            ' All state lives in the base class; this constructor only forwards it.
            MyBase.New(documentID, dossierDestinationID, usager, ConserverClassification, objSession)
        End Sub

#End Region

#Region " Methods "

        Public Overrides Sub Executer()
            Try
                Dim documentDAL As IDocumentDAL
                documentDAL = CType(AbstractCommand.DALFactory.GetDAL(Session, "document"), IDocumentDAL)

                Dim objDocument As Fichier = documentDAL.FetchDocument(Me.ObjectID, True, True)
                ' The session is passed on, so the move runs in whatever transaction it holds.
                ' This command opens none itself.
                objDocument.Deplacer(Me.DossierDestinationID, Me.Usager, Me.ConserverClassification, Me.Session)

            Catch ex As DossierGIDUnitAdmException
                Throw
            Catch ex As RecordInexistantException
                Throw
            Catch ex As RegleConservationValidationException
                Throw
            Catch ex As UnitAdmInexistantException
                Throw
            Catch ex As LockedFileException
                Throw
            Catch ex As FormInUseInScheduleException
                Throw
            Catch ex As ErreurValidationMetadonneeException
                Throw
            Catch ex As OutOfMemoryException
                Throw
            Catch ex As DynamicFormClipboardException
                Throw
            Catch ex As Exception
                ' Only errors not listed above reach here; they are wrapped, with the original
                ' kept as inner exception.
                Throw New CommandException("'DéplacerDocumentCommand': " & ex.Message, ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
