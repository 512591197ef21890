' Holds the full metadata set of one owner object as a sortable binding list of
' InstanceMetadonnee, with shared fetchers that delegate to the "metadataInstance" DAL. The three
' save methods replace the owner's stored set. Inside a transaction they either join or open, they
' delete all existing rows and re-insert every item with ID 0, rolling back and rethrowing on
' failure. ValiderModificationsMetadonnees matches items to stored rows through OriginalID to
' write history entries for deleted, changed and added values.
' ConserverHistoriqueMetaDonneeCreation writes one history entry per item.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class InstanceMetadonneeList
    Inherits SortableBindingList(Of InstanceMetadonnee)
    Implements IDisposable

    ''' <summary>
    ''' Used only by the save methods, to log unexpected failures before rethrowing them.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Methodes"

    Public Shared Function GetInstanceMetadonneeList(ByVal session As DALSession, ByVal GEDObjectID As Long) As InstanceMetadonneeList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL).FetchInstanceMetadonneeList(GEDObjectID)
    End Function

    Public Shared Function GetInstanceMetadonneeListTaskModel(ByVal session As DALSession, ByVal GEDObjectID As Long) As InstanceMetadonneeList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL).FetchInstanceMetadonneeListTaskModel(GEDObjectID)
    End Function

    Public Shared Function GetInstanceMetadonneeListFromParent(ByVal session As DALSession, ByVal objParentID As Long, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL).GetInstanceMetadonneeListFromParent(objParentID, objType)
    End Function

    Public Shared Function GetInstanceMetadonneeListTaskModelFromParent(ByVal session As DALSession, ByVal objParentID As Long, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList
        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL).GetInstanceMetadonneeListTaskModelFromParent(objParentID, objType)
    End Function

    ''' <summary>
    ''' Returns Long identifiers rather than instances, for rows matching a title and value within a
    ''' convention.
    ''' </summary>
    Public Shared Function GetInstanceMetadonneeListByValeur(ByVal session As DALSession, ByVal titre As String, ByVal valeur As String, ByVal convention As Long) As List(Of Long)

        Return CType(Commun.GEDEntite.DALFactory.GetDAL(session, "metadataInstance"), IMetadataInstanceDAL).FetchInstanceMetadonneeListByValeur(titre, valeur, convention)
    End Function

    Public Shared Function GetValeurInstanceMetadonnee(ByVal objsession As DALSession, ByVal titre As String, ByVal convention As Long) As List(Of String)

        Return CType(Commun.GEDEntite.DALFactory.GetDAL(objsession, "metadataInstance"), IMetadataInstanceDAL).FetchValeurInstanceMetadonnee(titre, convention)

    End Function

    ''' <summary>
    ''' Matches names case-insensitively through ToLower, so neither metaTitle nor any item's Nom
    ''' may be Nothing. Every matching item gets the new value, not just the first. When nothing
    ''' matches, the method looks up a model by title and appends a new instance built from it. That
    ''' instance has ID 0 and owner 0 until one of the save methods stamps and inserts it. If no
    ''' model is found, the list is left unchanged.
    ''' </summary>
    Public Shared Sub UpdateMetaDataValue(ByVal session As DALSession, ByVal metaTitle As String, ByVal metaValue As String, ByRef objInstanceList As InstanceMetadonneeList)
        Dim found As Boolean
        For Each objInstMetadonnee In objInstanceList
            If objInstMetadonnee.Nom.ToLower = metaTitle.ToLower Then
                If objInstMetadonnee.Valeur <> metaValue Then
                    objInstMetadonnee.Valeur = metaValue
                End If
                found = True
            End If
        Next
        If Not found Then
            ' Only reached when no existing item matched, so an item is never added twice for the
            ' same title in one call.
            Dim objModeleMetadonnee = ModeleMetadonnee.FetchModeleMetadonneeTitle(session, metaTitle)
            If objModeleMetadonnee IsNot Nothing Then
                Dim objInstMetadonnee = New InstanceMetadonnee()
                objInstMetadonnee.Nom = objModeleMetadonnee.Nom
                objInstMetadonnee.Type = objModeleMetadonnee.Type
                objInstMetadonnee.IDModeleMetadonnee = objModeleMetadonnee.Id
                objInstMetadonnee.Valeur = metaValue
                objInstanceList.Add(objInstMetadonnee)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves without a creation event, passing 0 as idCreatedEvent.
    ''' </summary>
    Public Sub SaveListAsMetadataSet(ByVal objSession As DALSession, ByVal objetProprietaireID As Long)
        SaveListAsMetadataSet(objSession, objetProprietaireID, 0)
    End Sub

    Public Sub SaveListAsMetadataSetTaskModel(ByVal objSession As DALSession, ByVal objetProprietaireID As Long)
        SaveListAsMetadataSetTaskModel(objSession, objetProprietaireID, 0)
    End Sub
    ''' <summary>
    ''' Replaces the owner's stored metadata with the contents of this list. If the caller already
    ''' opened a transaction, this call joins it and leaves commit and rollback to the caller. Each
    ''' item goes through InstanceMetadonnee.Save, so each one also triggers the owner update (when
    ''' flagged) and an indexing request inside the same transaction.
    ''' </summary>
    Public Sub SaveListAsMetadataSet(ByVal objSession As DALSession, ByVal objetProprietaireID As Long, ByVal idCreatedEvent As Long)
        Dim bIsTransactionOwner As Boolean

        Try
            If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bIsTransactionOwner = True
                objSession.BeginTransaction()
            End If

            ' Delete-then-insert: an item removed from the list disappears from storage because
            ' its row is deleted here and never written back.
            CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataInstance"), IMetadataInstanceDAL).DeleteAllInstanceMetadonnee(objetProprietaireID)
            For Each objInstMetadonnee As InstanceMetadonnee In Me
                ' Forces the insert path in Save, since the row an old ID pointed to was just
                ' deleted. The previous ID held in memory is overwritten.
                objInstMetadonnee.ID = 0
                objInstMetadonnee.IdObjetProprietaire = objetProprietaireID
                objInstMetadonnee.IdCreatedEvent = idCreatedEvent
                objInstMetadonnee.Save(objSession)
            Next

            If bIsTransactionOwner Then
                objSession.CommitTransaction()
            End If

        Catch exVal As ErreurValidationMetadonneeException
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If

            m_logger.Error("L'erreur suivante s'est produite lors de l'exécution de la méthode 'SaveListAsMetadataSet':" & ex.Message)

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Unlike SaveListAsMetadataSet, this variant writes through the task-model DAL calls directly
    ''' and never calls InstanceMetadonnee.Save. No owner-object update and no indexing request
    ''' happen here.
    ''' </summary>
    Public Sub SaveListAsMetadataSetTaskModel(ByVal objSession As DALSession, ByVal objetProprietaireID As Long, ByVal idCreatedEvent As Long)
        Dim bIsTransactionOwner As Boolean
        Dim InstanceMetadonneeDAL As IMetadataInstanceDAL
        Try
            If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bIsTransactionOwner = True
                objSession.BeginTransaction()
            End If

            InstanceMetadonneeDAL = CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataInstance"), IMetadataInstanceDAL)
            InstanceMetadonneeDAL.DeleteAllInstanceMetadonneeTaskModel(objetProprietaireID)
            For Each objInstMetadonnee As InstanceMetadonnee In Me
                objInstMetadonnee.ID = 0
                objInstMetadonnee.IdObjetProprietaire = objetProprietaireID
                objInstMetadonnee.IdCreatedEvent = idCreatedEvent
                InstanceMetadonneeDAL.SaveInstanceMetadonneeTaskModel(objInstMetadonnee)
            Next

            If bIsTransactionOwner Then
                objSession.CommitTransaction()
            End If

        Catch exVal As ErreurValidationMetadonneeException
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If

            m_logger.Error("L'erreur suivante s'est produite lors de l'exécution de la méthode ' SaveListAsMetadataSetTaskModel':" & ex.Message)

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Same replace-all save as SaveListAsMetadataSet, but each item's Valeur is first taken from
    ''' metadataListValue. Each entry pairs a model ID in item(0) with a value in item(1). Entries
    ''' are consumed from the caller's list. For example, with entries ("12","A") and ("12","B") and
    ''' two items whose model ID is 12, the first item gets "A" and the second gets "B". An item
    ''' without a matching entry keeps its current value.
    ''' </summary>
    Public Sub SaveListAsMetadataSetWithValue(ByVal objSession As DALSession, ByVal objetProprietaireID As Long, ByVal idCreatedEvent As Long, ByVal metadataListValue As List(Of String()))
        Dim bIsTransactionOwner As Boolean

        Try
            If objSession.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bIsTransactionOwner = True
                objSession.BeginTransaction()
            End If

            CType(Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataInstance"), IMetadataInstanceDAL).DeleteAllInstanceMetadonnee(objetProprietaireID)
            For Each objInstMetadonnee As InstanceMetadonnee In Me
                objInstMetadonnee.ID = 0
                objInstMetadonnee.IdObjetProprietaire = objetProprietaireID
                objInstMetadonnee.IdCreatedEvent = idCreatedEvent
                Dim index As Integer = 0
                For Each item As String() In metadataListValue
                    ' item(0) must convert with CInt. A non-numeric or out-of-range string throws,
                    ' which rolls back, logs and rethrows like any other failure.
                    If CInt(item(0)) = objInstMetadonnee.IDModeleMetadonnee Then
                        objInstMetadonnee.Valeur = item(1)
                        ' Removing the matched entry stops it being reused. Exit For follows at
                        ' once, so enumeration does not continue over the changed list.
                        metadataListValue.RemoveAt(index)
                        Exit For
                    End If
                    index += 1
                Next
                objInstMetadonnee.Save(objSession)
            Next

            If bIsTransactionOwner Then
                objSession.CommitTransaction()
            End If

        Catch exVal As ErreurValidationMetadonneeException
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If bIsTransactionOwner And objSession.TransactionState = DALSession.TransactionStates.InTransaction Then
                objSession.RollbackTransaction()
            End If

            m_logger.Error("L'erreur suivante s'est produite lors de l'exécution de la méthode 'SaveListAsMetadataSetWithValue':" & ex.Message)

            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Only suppresses finalization; the contained instances are not disposed here.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Compares this list against the rows currently stored for object id and records the
    ''' differences as history entries under idEvent. An item is linked to a stored row when its
    ''' OriginalID equals that row's ID. Because the stored rows are read at call time, calling this
    ''' before the list is saved captures the pending changes. For example, with stored IDs {5, 7}
    ''' and items with OriginalID {5, 0}, row 5 is checked for a changed value, row 7 is recorded as
    ''' deleted, and the item with OriginalID 0 is recorded as added.
    ''' </summary>
    Public Sub ValiderModificationsMetadonnees(ByVal objSession As DALSession, ByVal id As Long, ByVal idEvent As Long)
        Dim historyList As New HistoryList

        ' Récupération des données de la base.
        Dim metadataListFromDB = Me.GetInstanceMetadonneeList(objSession, id)

        ' Va rechercher la liste des originalID des instances du collectionNR.
        Dim metadataOriginalIDListFromDB As New List(Of Long)

        ' The positions in this list match the positions in Me, which is what lets
        ' Me.Item(indexNR) below find the item for a stored row.
        For Each instMetadonneeNR In Me
            metadataOriginalIDListFromDB.Add(instMetadonneeNR.OriginalID)
        Next

        ' Vérifie si une valeur a été modifiée dans la base de données.
        Dim historyEntry As History
        For Each instMetadonneeDB In metadataListFromDB
            ' IndexOf returns the first match, so if two items share an OriginalID, only the first
            ' is compared.
            Dim indexNR As Integer = metadataOriginalIDListFromDB.IndexOf(instMetadonneeDB.ID)
            If indexNR = -1 Then 'L'instance n'existe plus dans DB, elle a donc été supprimée. 
                historyEntry = New History()
                historyEntry.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
                historyEntry.ColumnValue = My.Resources.InstanceMetadonneeList.Suppression
                historyEntry.ColumnTitle = instMetadonneeDB.Nom
                historyList.Add(historyEntry)
            Else
                ' VB string equality treats Nothing and an empty string as equal, so a change
                ' between those two produces no entry.
                If Not instMetadonneeDB.Valeur = Me.Item(indexNR).Valeur Then
                    historyEntry = New History()
                    historyEntry.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
                    historyEntry.ColumnValue = Me.Item(indexNR).Valeur
                    historyEntry.ColumnTitle = Me.Item(indexNR).Nom
                    historyList.Add(historyEntry)
                End If
            End If
        Next

        ' Va rechercher la liste des id des instances du collectionDB.
        Dim metadataIDListFromDB As New List(Of Long)

        For Each instMetadonneeDB In metadataListFromDB
            metadataIDListFromDB.Add(instMetadonneeDB.ID)
        Next

        ' Vérifie si une instance a été ajoutée dans la base de données.
        For Each instMetadonneeNR In Me
            ' Covers items with no stored counterpart, including new items whose OriginalID
            ' matches no stored ID.
            If metadataIDListFromDB.IndexOf(instMetadonneeNR.OriginalID) = -1 Then
                historyEntry = New History()
                historyEntry.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
                historyEntry.ColumnValue = instMetadonneeNR.Valeur
                historyEntry.ColumnTitle = instMetadonneeNR.Nom
                historyList.Add(historyEntry)
            End If
        Next

        If historyList.Count > 0 Then
            For Each hist In historyList
                ' Entries are built without an event and stamped here, just before each one is
                ' saved.
                hist.IdEvenement = idEvent
                hist.Save(objSession)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes one history entry per item, whether or not it has a value. An empty list saves
    ''' nothing.
    ''' </summary>
    Public Sub ConserverHistoriqueMetaDonneeCreation(ByVal objSession As DALSession, ByVal idEvenement As Long)
        Dim historyList As New HistoryList
        Dim historyEntry As History
        For Each instMetadonnee In Me
            historyEntry = New History()
            historyEntry.IdColumnName = History.HistoryColumnName.ModificationMétadonnées
            historyEntry.ColumnValue = instMetadonnee.Valeur
            historyEntry.ColumnTitle = instMetadonnee.Nom
            historyList.Add(historyEntry)

        Next

        If historyList.Count > 0 Then
            For Each hist In historyList
                hist.IdEvenement = idEvenement
                hist.Save(objSession)
            Next
        End If
    End Sub

#End Region

End Class
