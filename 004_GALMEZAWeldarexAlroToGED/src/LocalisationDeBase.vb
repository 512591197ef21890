' Represents a stored location record made of text location fields, linked to a convention, a
' physical dossier and a depot, and persists it through a DAL that DALFactory resolves by name.
' Save inserts when the id is zero and updates otherwise. Before writing, if the
' ConserverHistoriqueDetaille setting allows it, Save fills one of two history lists: the creation
' list gets every field, and the modification list gets only the fields that differ from the
' stored row, read through LocalisationDeBaseContexte. Save and Delete both finish by running an
' indexing request for the dossier and convention. CopyInfosLocation merges non-empty fields from
' one instance onto another, and a sentinel text tells it to clear a field.
Imports System.Configuration
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Command

Public Class LocalisationDeBase
    Inherits GEDEntite
    Implements IDisposable

#Region "Attributs"
    ''' <summary>
    ''' Zero means the record has not been inserted yet, and Save relies on this to choose between
    ''' insert and update.
    ''' </summary>
    Private m_idLocalisationDeBase As Int64 = 0
    Private m_idConvention As Int64 = 0
    Private m_idDossierPhysique As Int64 = 0
    Private m_description As String = String.Empty
    Private m_local As String = String.Empty
    Private m_rangee As String = String.Empty
    Private m_etagere As String = String.Empty
    Private m_tablette As String = String.Empty
    Private m_classeur As String = String.Empty
    Private m_tiroir As String = String.Empty
    Private m_boite As String = String.Empty
    Private m_microFilm As String = String.Empty
    Private m_disposition As String = String.Empty
    Private m_reference As String = String.Empty
    ''' <summary>
    ''' Zero means no depot. The history builders look up a depot code only when the value is above
    ''' zero, and CopyInfosLocation treats -1 in its source as "reset to 0".
    ''' </summary>
    Private m_idDepot As Int64 = 0
    ''' <summary>
    ''' Only ValiderModificationsLocalisationBase, called from Save on an existing record, adds to
    ''' this list. Nothing in this class removes entries, so each Save adds to what is already here.
    ''' </summary>
    Private m_historiqueModifications As HistoryList = New HistoryList()
    ''' <summary>
    ''' ConserverHistoriqueCreationLocalisationBase fills this list during Save of a new record (id
    ''' 0), with one entry per field.
    ''' </summary>
    Private m_historiqueCreation As HistoryList = New HistoryList()

#End Region

#Region "Proprietes"
    Public Property IdLocalisationDeBase() As Int64
        Get
            Return m_idLocalisationDeBase
        End Get
        Set(ByVal Value As Int64)
            ' The comparison only skips an identical assignment. No change flag or event follows,
            ' so this setter behaves like plain assignment, as do the setters below.
            If m_idLocalisationDeBase <> Value Then
                m_idLocalisationDeBase = Value
            End If
        End Set
    End Property
    Public Property IdConvention() As Int64
        Get
            Return m_idConvention
        End Get
        Set(ByVal Value As Int64)
            If m_idConvention <> Value Then
                m_idConvention = Value
            End If
        End Set
    End Property

    Public Property IdDossierPhysique() As Int64
        Get
            Return m_idDossierPhysique
        End Get
        Set(ByVal Value As Int64)
            If m_idDossierPhysique <> Value Then
                m_idDossierPhysique = Value
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing as equal to an empty string. Assigning Nothing
            ' while the field holds String.Empty therefore leaves String.Empty in place, and the
            ' same holds for every string property here.
            If m_description <> Value Then
                m_description = Value
            End If
        End Set
    End Property

    Public Property Local() As String
        Get
            Return m_local
        End Get
        Set(ByVal Value As String)
            If m_local <> Value Then
                m_local = Value
            End If
        End Set
    End Property

    Public Property Rangee() As String
        Get
            Return m_rangee
        End Get
        Set(ByVal Value As String)
            If m_rangee <> Value Then
                m_rangee = Value
            End If
        End Set
    End Property

    Public Property Etagere() As String
        Get
            Return m_etagere
        End Get
        Set(ByVal Value As String)
            If m_etagere <> Value Then
                m_etagere = Value
            End If
        End Set
    End Property

    Public Property Tablette() As String
        Get
            Return m_tablette
        End Get
        Set(ByVal Value As String)
            If m_tablette <> Value Then
                m_tablette = Value
            End If
        End Set
    End Property

    Public Property Classeur() As String
        Get
            Return m_classeur
        End Get
        Set(ByVal Value As String)
            If m_classeur <> Value Then
                m_classeur = Value
            End If
        End Set
    End Property
    Public Property Tiroir() As String
        Get
            Return m_tiroir
        End Get
        Set(ByVal Value As String)
            If m_tiroir <> Value Then
                m_tiroir = Value
            End If
        End Set
    End Property

    Public Property Boite() As String
        Get
            Return m_boite
        End Get
        Set(ByVal Value As String)
            If m_boite <> Value Then
                m_boite = Value
            End If
        End Set
    End Property

    Public Property MicroFilm() As String
        Get
            Return m_microFilm
        End Get
        Set(ByVal Value As String)
            If m_microFilm <> Value Then
                m_microFilm = Value
            End If
        End Set
    End Property

    Public Property Disposition() As String
        Get
            Return m_disposition
        End Get
        Set(ByVal Value As String)
            If m_disposition <> Value Then
                m_disposition = Value
            End If
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return m_reference
        End Get
        Set(ByVal Value As String)
            If m_reference <> Value Then
                m_reference = Value
            End If
        End Set
    End Property

    Public Property IdDepot() As Int64
        Get
            Return m_idDepot
        End Get
        Set(ByVal Value As Int64)
            If m_idDepot <> Value Then
                m_idDepot = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so entries added by a later Save show through a
    ''' reference obtained earlier.
    ''' </summary>
    Public ReadOnly Property Historique() As HistoryList
        Get
            Return m_historiqueModifications
        End Get
    End Property

    Public ReadOnly Property HistoriqueCreation() As HistoryList
        Get
            Return m_historiqueCreation
        End Get
    End Property
#End Region

#Region "Methodes"

    ''' <summary>
    ''' Resolves the DAL registered under the key "localisationDeBase" for the given session.
    ''' DirectCast throws InvalidCastException if the returned object does not implement
    ''' ILocalisationDeBaseDAL. LocalisationDeBaseContexte also uses this to get its DAL.
    ''' </summary>
    Public Shared Function GetIDAL(ByVal objSession As DALSession) As GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationDeBaseDAL
        Return DirectCast(DALFactory.GetDAL(objSession, "localisationDeBase"), GALMEZA.Weldarex.AlroTo.GED.DAL.ILocalisationDeBaseDAL)
    End Function

    ''' <summary>
    ''' Deletes by IdLocalisationDeBase, then requests reindexing. The indexing command reads
    ''' IdDossierPhysique and IdConvention from this instance, so both must still hold the deleted
    ''' row's values when this is called.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As DALSession)
        'Supprime la localisation de base
        GetIDAL(objSession).SupprimerUneLocalisationDeBase(IdLocalisationDeBase)
        'Creer la commande d'indexation
        Dim sendIndexingRequestCommand = New SendIndexingRequestCommand(IdDossierPhysique, IdConvention, objSession)
        ' Runs only after the delete call returns; if the DAL throws, no indexing request is sent.
        sendIndexingRequestCommand.Executer()
    End Sub

    Public Overrides Sub Save(ByVal objSession As DALSession)
        ' A nonzero id takes the update path; zero takes the insert path.
        If Me.IdLocalisationDeBase <> 0 Then
            ' History is kept when the setting is absent or exactly "TRUE". Because a VB string
            ' compared with Nothing is also equal when it is empty, an empty value enables history
            ' too. The comparison is case-sensitive, so "true" or "FALSE" disables it.
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                ' This must run before the update, because it compares this instance with the row
                ' still stored. Run after the update, it would find no difference and record
                ' nothing.
                ValiderModificationsLocalisationBase(objSession)
            End If
            GetIDAL(objSession).MettreAJourUneLocalisationDeBase(Me)
        Else
            If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
                ' Recorded before insertion, while IdLocalisationDeBase is still zero. The
                ' creation list does not depend on the stored row.
                ConserverHistoriqueCreationLocalisationBase(objSession)
            End If
            GetIDAL(objSession).InsererUneLocalisationDeBase(Me)
        End If
        'Creer la commande d'indexation
        Dim sendIndexingRequestCommand = New SendIndexingRequestCommand(IdDossierPhysique, IdConvention, objSession)
        ' Runs after both the insert and the update paths, using the dossier and convention
        ' currently set on this instance.
        sendIndexingRequestCommand.Executer()
    End Sub

    ''' <summary>
    ''' Only suppresses finalization; this class holds nothing to release.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Copies each text field of locInfosToCopy onto locationObj only when the source value is
    ''' non-empty. A source value equal to clearTextMsg sets the target to String.Empty instead. For
    ''' example, with source Local "A", Boite empty and Rangee equal to clearTextMsg, the target
    ''' gets Local "A", keeps its Boite and has Rangee cleared. locationObj must not be Nothing;
    ''' only its properties change.
    ''' </summary>
    Public Shared Function CopyInfosLocation(ByVal clearTextMsg As String, ByVal locInfosToCopy As LocalisationDeBase, ByVal containerToCopy As String, ByRef locationObj As LocalisationDeBase, ByRef idContainerObj As Int64) As Boolean
        ' The result is True only when a container value was supplied. Field copying does not
        ' affect it.
        CopyInfosLocation = False
        ' Reset first, so that with no container text the caller receives 0.
        idContainerObj = 0
        With locInfosToCopy
            If Not String.IsNullOrEmpty(.Description) Then
                If .Description = clearTextMsg Then
                    locationObj.Description = String.Empty
                Else
                    locationObj.Description = .Description
                End If
            End If
            If Not String.IsNullOrEmpty(.Local) Then
                If .Local = clearTextMsg Then
                    locationObj.Local = String.Empty
                Else
                    locationObj.Local = .Local
                End If
            End If
            If Not String.IsNullOrEmpty(.Boite) Then
                If .Boite = clearTextMsg Then
                    locationObj.Boite = String.Empty
                Else
                    locationObj.Boite = .Boite
                End If
            End If
            If Not String.IsNullOrEmpty(.Rangee) Then
                If .Rangee = clearTextMsg Then
                    locationObj.Rangee = String.Empty
                Else
                    locationObj.Rangee = .Rangee
                End If
            End If
            If Not String.IsNullOrEmpty(.MicroFilm) Then
                If .MicroFilm = clearTextMsg Then
                    locationObj.MicroFilm = String.Empty
                Else
                    locationObj.MicroFilm = .MicroFilm
                End If
            End If
            If Not String.IsNullOrEmpty(.Etagere) Then
                If .Etagere = clearTextMsg Then
                    locationObj.Etagere = String.Empty
                Else
                    locationObj.Etagere = .Etagere
                End If
            End If
            If Not String.IsNullOrEmpty(.Disposition) Then
                If .Disposition = clearTextMsg Then
                    locationObj.Disposition = String.Empty
                Else
                    locationObj.Disposition = .Disposition
                End If
            End If
            If Not String.IsNullOrEmpty(.Tablette) Then
                If .Tablette = clearTextMsg Then
                    locationObj.Tablette = String.Empty
                Else
                    locationObj.Tablette = .Tablette
                End If
            End If
            If Not String.IsNullOrEmpty(.Reference) Then
                If .Reference = clearTextMsg Then
                    locationObj.Reference = String.Empty
                Else
                    locationObj.Reference = .Reference
                End If
            End If
            If Not String.IsNullOrEmpty(.Classeur) Then
                If .Classeur = clearTextMsg Then
                    locationObj.Classeur = String.Empty
                Else
                    locationObj.Classeur = .Classeur
                End If
            End If
            ' The depot uses numbers instead of text. 0 means "leave unchanged" and -1 means
            ' "clear to 0"; any other value is copied as is.
            If .IdDepot <> 0 Then
                If .IdDepot = -1 Then
                    locationObj.IdDepot = 0
                Else
                    locationObj.IdDepot = .IdDepot
                End If
            End If
            If Not String.IsNullOrEmpty(.Tiroir) Then
                If .Tiroir = clearTextMsg Then
                    locationObj.Tiroir = String.Empty
                Else
                    locationObj.Tiroir = .Tiroir
                End If
            End If
        End With
        ' An empty or Nothing containerToCopy leaves the result False and idContainerObj at 0.
        If Not String.IsNullOrEmpty(containerToCopy) Then
            CopyInfosLocation = True
            ' The clear sentinel yields True with id 0, so the caller can tell "clear the
            ' container" apart from "no container given".
            If containerToCopy = clearTextMsg Then
                idContainerObj = 0
            Else
                ' CType throws InvalidCastException when the text is not a number that fits in
                ' Int64.
                idContainerObj = CType(containerToCopy, Int64)
            End If
        End If
    End Function

    ''' <summary>
    ''' Compares each field with the stored row and adds an entry for each one that differs. Each
    ''' entry holds the new value and a localized column title; the old value is not recorded. The
    ''' stored row is read through a new LocalisationDeBaseContexte, which opens its own DAL session
    ''' rather than using objSession.
    ''' </summary>
    Private Sub ValiderModificationsLocalisationBase(ByVal objSession As DALSession)
        Dim ctx As LocalisationDeBaseContexte = New LocalisationDeBaseContexte
        ' If the lookup yields Nothing, the first property comparison below throws
        ' NullReferenceException.
        Dim LocalisationDeBaseCourante As LocalisationDeBase = ctx.ObtenirUneLocalisationDeBase(Me.IdLocalisationDeBase)

        'Vérifier les modifications
        If Me.Description <> LocalisationDeBaseCourante.Description Then
            ' Every entry, for every field, uses the same ModificationLocalisationBase column
            ' name. The field is identified only by ColumnTitle.
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Description
            ' The title comes from the LocalisationDeBase resource file under a key named after
            ' the field. GetString returns Nothing if the key is missing.
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Description")
            m_historiqueModifications.Add(histo)
        End If


        If Me.Local <> LocalisationDeBaseCourante.Local Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Local
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Local")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Boite <> LocalisationDeBaseCourante.Boite Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Boite
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Boite")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Rangee <> LocalisationDeBaseCourante.Rangee Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Rangee
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Rangee")
            m_historiqueModifications.Add(histo)
        End If

        If Me.MicroFilm <> LocalisationDeBaseCourante.MicroFilm Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.MicroFilm
            ' The resource key is "Microfilm", spelled differently from the property name
            ' MicroFilm.
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Microfilm")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Etagere <> LocalisationDeBaseCourante.Etagere Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Etagere
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Etagere")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Disposition <> LocalisationDeBaseCourante.Disposition Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Disposition
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Disposition")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Tablette <> LocalisationDeBaseCourante.Tablette Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Tablette
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Tablette")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Reference <> LocalisationDeBaseCourante.Reference Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Reference
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Reference")
            m_historiqueModifications.Add(histo)
        End If

        If Me.Classeur <> LocalisationDeBaseCourante.Classeur Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Classeur
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Classeur")
            m_historiqueModifications.Add(histo)
        End If

        ' The stored depot id is compared, but the recorded value is the depot's code, or the
        ' localized "NA" for ids of zero or below. For example, a change from 5 to 0 records "NA",
        ' and a change from 0 to 7 records the code of depot 7.
        If Me.IdDepot <> LocalisationDeBaseCourante.IdDepot Then
            Dim histo As History = New History
            If Me.IdDepot > 0 Then
                Dim ctxDepot = New DepotContexte()
                Dim depot As Depot = ctxDepot.ObtenirUnDepot(Me.IdDepot)
                ' If no depot is found for the id, ColumnValue keeps its default, but the entry is
                ' still added.
                If Not depot Is Nothing Then
                    histo.ColumnValue = depot.Code
                End If
            Else
                histo.ColumnValue = My.Resources.LocalisationDeBase.ResourceManager.GetString("NA")
            End If
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Depot")
            m_historiqueModifications.Add(histo)
        End If


        ' The drawer field is checked last; the order of checks is the order of entries in the
        ' list.
        If Me.Tiroir <> LocalisationDeBaseCourante.Tiroir Then
            Dim histo As History = New History
            histo.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
            histo.ColumnValue = Me.Tiroir
            histo.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Tiroir")
            m_historiqueModifications.Add(histo)
        End If
    End Sub

    ''' <summary>
    ''' Adds exactly 12 entries, one per location field plus the depot, whether or not a value is
    ''' empty. They follow the same order, titles and depot rule as the modification check.
    ''' </summary>
    Private Sub ConserverHistoriqueCreationLocalisationBase(ByVal objSession As DALSession)
        Dim histoDescription As History = New History
        histoDescription.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoDescription.ColumnValue = Me.Description
        histoDescription.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Description")
        m_historiqueCreation.Add(histoDescription)

        Dim histoLocal As History = New History
        histoLocal.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoLocal.ColumnValue = Me.Local
        histoLocal.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Local")
        m_historiqueCreation.Add(histoLocal)

        Dim histoBoite As History = New History
        histoBoite.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoBoite.ColumnValue = Me.Boite
        histoBoite.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Boite")
        m_historiqueCreation.Add(histoBoite)

        Dim histoRangee As History = New History
        histoRangee.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoRangee.ColumnValue = Me.Rangee
        histoRangee.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Rangee")
        m_historiqueCreation.Add(histoRangee)

        Dim histoMicroFilm As History = New History
        histoMicroFilm.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoMicroFilm.ColumnValue = Me.MicroFilm
        histoMicroFilm.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Microfilm")
        m_historiqueCreation.Add(histoMicroFilm)

        Dim histoEtagere As History = New History
        histoEtagere.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoEtagere.ColumnValue = Me.Etagere
        histoEtagere.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Etagere")
        m_historiqueCreation.Add(histoEtagere)

        Dim histoDisposition As History = New History
        histoDisposition.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoDisposition.ColumnValue = Me.Disposition
        histoDisposition.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Disposition")
        m_historiqueCreation.Add(histoDisposition)

        Dim histoTablette As History = New History
        histoTablette.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoTablette.ColumnValue = Me.Tablette
        histoTablette.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Tablette")
        m_historiqueCreation.Add(histoTablette)

        Dim histoReference As History = New History
        histoReference.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoReference.ColumnValue = Me.Reference
        histoReference.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Reference")
        m_historiqueCreation.Add(histoReference)

        Dim histoClasseur As History = New History
        histoClasseur.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoClasseur.ColumnValue = Me.Classeur
        histoClasseur.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Classeur")
        m_historiqueCreation.Add(histoClasseur)

        ' A positive IdDepot records the depot code through a separate DepotContexte, or the
        ' default value if no depot is found. Zero or a negative id records the localized "NA".
        Dim histoDepot As History = New History
        If Me.IdDepot > 0 Then
            Dim ctxDepot = New DepotContexte()
            Dim depot As Depot = ctxDepot.ObtenirUnDepot(Me.IdDepot)
            If Not depot Is Nothing Then
                histoDepot.ColumnValue = depot.Code
            End If
        Else
            histoDepot.ColumnValue = My.Resources.LocalisationDeBase.ResourceManager.GetString("NA")
        End If
        histoDepot.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoDepot.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Depot")
        m_historiqueCreation.Add(histoDepot)

        Dim histoTiroir As History = New History
        histoTiroir.IdColumnName = History.HistoryColumnName.ModificationLocalisationBase
        histoTiroir.ColumnValue = Me.Tiroir
        histoTiroir.ColumnTitle = My.Resources.LocalisationDeBase.ResourceManager.GetString("Tiroir")
        m_historiqueCreation.Add(histoTiroir)
    End Sub

#End Region

End Class
