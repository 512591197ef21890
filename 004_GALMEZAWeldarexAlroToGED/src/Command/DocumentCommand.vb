' Clipboard commands that duplicate an electronic document into a destination folder, and that
' move or duplicate a physical document. Each Executer loads the object by ObjectID through the
' DAL that DALFactory returns for the session, then hands the destination folder and session to
' the object's own Dupliquer or Deplacer method. Selected domain exceptions reach the caller
' unchanged. Any other exception is wrapped in a CommandException whose message starts with the
' command name. None of these commands opens or commits a transaction itself.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.AbstractBO
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports GALMEZA.Weldarex.AlroTo.Commun.Compression
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.File
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Workflow
Imports System.Data.SqlClient

Namespace Command
    ''' <summary>
    ''' Commande dupliquant un document
    ''' </summary>
    Public Class DupliquerDocumentCommand
        Inherits ClipboardCommandBase

#Region "constructeurs"
        ''' <summary>
        ''' All arguments go straight to ClipboardCommandBase, which exposes them as ObjectID,
        ''' DossierDestinationID, Usager, ConserverClassification and Session.
        ''' </summary>
        Public Sub New(ByVal documentID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)
            MyBase.New(documentID, dossierDestinationID, usager, ConserverClassification, objSession)
        End Sub

#End Region

#Region "méthodes publiques"

        Public Overrides Sub Executer()
            Try
                ' If the DAL registered under "document" does not implement IDocumentDAL, the cast
                ' throws InvalidCastException. That exception lands in the final catch and is
                ' wrapped.
                Dim objDocument As Fichier = CType(DALFactory.GetDAL(Session, "document"), IDocumentDAL).FetchDocument(ObjectID, True, True)
                ' The copy is made under the same session as the fetch, so it runs inside whatever
                ' transaction the caller has open on that session.
                objDocument.Dupliquer(DossierDestinationID, Usager, ConserverClassification, Session, 0L)
            Catch ex As DossierGIDUnitAdmException
                ' A bare Throw keeps the original stack trace. The caller can then catch each of
                ' these domain exceptions by its own type instead of receiving a CommandException.
                Throw
            Catch ex As RecordInexistantException
                Throw
            Catch ex As UnitAdmInexistantException
                Throw
            Catch ex As RegleConservationValidationException
                Throw
            Catch ex As ErreurValidationMetadonneeException
                Throw
            Catch ex As DynamicFormClipboardException
                Throw
            Catch ex As OutOfMemoryException
                ' Out-of-memory failures are also passed through unwrapped rather than being
                ' turned into a CommandException.
                Throw
            Catch ex As Exception
                ' Example: an inner message "X" becomes "'DupliquerDocumentCommand': X", and the
                ' original exception is kept as InnerException.
                Throw New CommandException("'DupliquerDocumentCommand': " & ex.Message, ex)
            End Try
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Has no members of its own; it only groups the two physical-document commands as nested
    ''' classes.
    ''' </summary>
    Public Class DocumentPhysiqueCommand

        Public Class DeplacerDocumentPhysiqueCommand
            Inherits ClipboardCommandBase

#Region "constructeurs"
            Public Sub New(ByVal DocumentPhysiqueID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession)
                MyBase.New(DocumentPhysiqueID, dossierDestinationID, usager, ConserverClassification, objSession)
            End Sub
#End Region

#Region "méthodes publiques"
            Public Overrides Sub Executer()
                Try
                    Dim objDocumentPhysique As DocumentPhysique = CType(DALFactory.GetDAL(Session, "documentPhysique"), IDocumentPhysiqueDAL).ObtenirDocumentPhysique(ObjectID, True)
                    ' Only the destination and session are passed to the move, so Usager and
                    ' ConserverClassification from the base class play no part in it.
                    objDocumentPhysique.Deplacer(DossierDestinationID, Session)
                Catch ex As RecordInexistantException
                    Throw
                Catch ex As ErreurValidationMetadonneeException
                    Throw
                Catch ex As Exception
                    Throw New CommandException("'DeplacerDocumentPhysiqueCommand': " & ex.Message, ex)
                End Try
            End Sub
#End Region
        End Class

        Public Class DupliquerDocumentPhysiqueCommand
            Inherits ClipboardCommandBase
            Private copieReferences As Boolean
            Private mAlrotoPrincipal As AlrotoPrincipal
#Region "constructeurs"
            ''' <summary>
            ''' The principal is stored in a field. Because it is a reference type, the command
            ''' keeps using the same object even if the caller later reassigns its variable.
            ''' </summary>
            Public Sub New(ByVal DocumentPhysiqueID As Long, ByVal dossierDestinationID As Long, ByVal usager As String, ByVal ConserverClassification As Boolean, ByVal objSession As DALSession, ByVal copieReferences As Boolean, ByRef alrotoPrincipal As AlrotoPrincipal)
                MyBase.New(DocumentPhysiqueID, dossierDestinationID, usager, ConserverClassification, objSession)
                Me.copieReferences = copieReferences
                Me.mAlrotoPrincipal = alrotoPrincipal
            End Sub
#End Region

#Region "méthodes publiques"
            Public Overrides Sub Executer()
                Try
                    Dim objDocumentPhysique As DocumentPhysique = CType(DALFactory.GetDAL(Session, "documentPhysique"), IDocumentPhysiqueDAL).ObtenirDocumentPhysique(ObjectID, True)
                    ' Unlike the move, duplication also receives the user, the reference-copy flag
                    ' and the principal captured at construction.
                    objDocumentPhysique.Dupliquer(DossierDestinationID, Usager, Session, copieReferences, mAlrotoPrincipal)
                Catch ex As RecordInexistantException
                    Throw
                Catch ex As ErreurValidationMetadonneeException
                    Throw
                Catch ex As Exception
                    Throw New CommandException("'DupliquerDocumentPhysiqueCommand': " & ex.Message, ex)
                End Try
            End Sub
#End Region
        End Class
    End Class
End Namespace
