' Manages the agenda items of a council session and the per-councillor vote rows attached to them.
' Item storage goes through the item DAL, and vote-row storage goes through
' CouncilSessionItemVoteFacade. The vote methods keep three things in step: the item's in-memory
' LstItemVote list, its CountFor/CountAgainst/CountAbstention tallies, and the stored rows. Each
' time, they save the vote rows through SaveAll first and then the item itself through
' SaveInfosVote. A president's row is created without ParticipateVote or IsFor being set and adds
' nothing to any tally, while every other councillor defaults to a vote for, weighted by
' NumberOfVotes.
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Council
Imports GALMEZA.Weldarex.AlroTo.GED.Council

Namespace Council
Public Class CouncilSessionItemFacade
    Inherits Facades(Of ICouncilSessionItemDAL, CouncilSession_Item)

    Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As IBaseDal(Of CouncilSession_Item)
        Get
            Return CType(DALFactory.GetDAL(session, "CouncilSessionItem"), ICouncilSessionItemDAL)
        End Get
    End Property

    Public Function SaveInfosVote(ByVal objCouncilSessionItem As CouncilSession_Item, ByVal session As DALSession) As CouncilSession_Item
        ' Hands the whole item to the DAL. The vote methods below call this after changing
        ' CountFor, ResultVote and the like, so it is what carries those changes to storage.
        Return CType(CreateDal(session), ICouncilSessionItemDAL).SaveInfosVote(objCouncilSessionItem)
    End Function

    ''' <summary>
    ''' Get is bracketed because it is a keyword. loadListCouncilItemVote is passed on so the DAL
    ''' can decide whether to fill the item's vote list.
    ''' </summary>
    Public Function [Get](ByVal councilSession As CouncilSession, ByVal itemID As Long, ByVal loadListCouncilItemVote As Boolean, ByVal session As DALSession) As CouncilSession_Item
        Return CType(CreateDal(session), ICouncilSessionItemDAL).Get(councilSession, itemID, loadListCouncilItemVote)
    End Function

    Public Function GetByObjectId(ByVal councilSession As CouncilSession, ByVal objectid As Long, ByVal loadListCouncilItemVote As Boolean, ByVal session As DALSession) As CouncilSession_Item
        ' Works like Get, but the item is found by the id of the object it refers to rather than
        ' by the item id.
        Return CType(CreateDal(session), ICouncilSessionItemDAL).GetByObjectId(councilSession, objectid, loadListCouncilItemVote)
    End Function

    ''' <summary>
    ''' Fills in a unanimous vote for every item that refers to an object and has no votes yet.
    ''' Items that already have votes are left alone, so a second call does not count twice.
    ''' Example: councillors A (2 votes) and B (1 vote) plus a president give an item three vote
    ''' rows and CountFor = 3.
    ''' </summary>
    Public Sub GenerateUnanimousVote(ByVal councilSession As CouncilSession, ByVal idConvention As Long, ByVal descriptifVote As String, ByVal descriptifVote2 As String, ByVal session As DALSession)
        Dim tmpCouncilSessionItemVoteFacade As CouncilSessionItemVoteFacade
        Try
            tmpCouncilSessionItemVoteFacade = New CouncilSessionItemVoteFacade
            Dim councilSessionItem As CouncilSession_Item

            For Each councilSessionItem In councilSession.Items
                ' Only items linked to an object (ObjectId > 0) are voted on; all others are
                ' skipped.
                If councilSessionItem.ObjectId > 0 Then
                    If councilSessionItem.LstItemVote Is Nothing OrElse councilSessionItem.LstItemVote.Count = 0 Then
                        ' A Nothing list is replaced here so that the rows built below can be
                        ' added to it.
                        councilSessionItem.LstItemVote = New Commun.SortableBindingList(Of CouncilSession_ItemVote)
                        Dim countFor As Integer = 0
                        For Each currentCouncillor In councilSession.Councillors
                            Dim councilSessionItemVote As New CouncilSession_ItemVote
                            councilSessionItemVote.CouncilItemID = councilSessionItem.Id
                            councilSessionItemVote.CouncillorID = currentCouncillor.Id
                            If Not currentCouncillor.President Then
                                councilSessionItemVote.ParticipateVote = True
                                councilSessionItemVote.IsFor = True
                                ' The tally is weighted by each councillor's NumberOfVotes, not by
                                ' head count.
                                countFor += currentCouncillor.NumberOfVotes
                            End If
                            councilSessionItem.LstItemVote.Add(councilSessionItemVote)
                        Next
                        ' The vote rows are stored before the item. The count flag is True here,
                        ' which is the value the councillor methods below use for any mode other
                        ' than "Add".
                        tmpCouncilSessionItemVoteFacade.SaveAll(councilSessionItem.LstItemVote, councilSessionItem.Id, True, session)
                        ' This is assigned rather than added, because the item had no votes before
                        ' this pass.
                        councilSessionItem.CountFor = countFor
                        councilSessionItem.ResultVote = descriptifVote
                        councilSessionItem.ResultVote2 = descriptifVote2
                        Me.SaveInfosVote(councilSessionItem, session) 'Il faut sauvegarder le résultat le cas échéant !
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#Region "Councillor votes"

    ''' <summary>
    ''' Supprime le vote d'un élu pour la liste des points passés en paramètres
    ''' </summary>
    ''' <param name="CouncilSessionItems">liste des points</param>
    ''' <param name="myCouncillor">élu</param>
    ''' <param name="session">DALSession</param>
    ''' <remarks></remarks>
    Public Sub RemoveCouncillorVote(ByVal councilSessionItems As Commun.SortableBindingList(Of CouncilSession_Item), ByVal myCouncillor As Councillor, ByVal session As DALSession, ByVal mode As String)
        Dim tmpCouncilSessionItemVoteFacade As CouncilSessionItemVoteFacade
        Dim saveCountMode = True
        Try
            tmpCouncilSessionItemVoteFacade = New CouncilSessionItemVoteFacade
            ' Any mode other than exactly "Add", Nothing included, leaves the count flag True for
            ' SaveAll.
            If mode = "Add" Then
                saveCountMode = False
            Else
                saveCountMode = True
            End If
            ' Items with no vote list, or an empty one, are skipped entirely, so nothing is saved
            ' for them.
            For Each councilSessionItem As CouncilSession_Item In councilSessionItems
                'update anyway localy
                If councilSessionItem.LstItemVote IsNot Nothing AndAlso councilSessionItem.LstItemVote.Count > 0 Then

                    For Each councilSessionItemVote As CouncilSession_ItemVote In councilSessionItem.LstItemVote
                        ' Only the first row for this councillor is handled. Exit For ends the
                        ' loop right after the Remove, which also stops the For Each from going on
                        ' over a list it has just changed.
                        If councilSessionItemVote.CouncillorID = myCouncillor.Id Then
                            ' The councillor's current details are copied onto the row before the
                            ' tallies are adjusted. As a result, the subtraction uses the present
                            ' NumberOfVotes rather than what the row held. Example: a vote for,
                            ' cast by a councillor now weighted 2, takes 2 off CountFor.
                            councilSessionItemVote.CouncillorName = myCouncillor.CouncillorName
                            councilSessionItemVote.CouncillorNumber = myCouncillor.CouncillorNumber
                            councilSessionItemVote.CouncillorPresident = myCouncillor.President
                            councilSessionItemVote.CouncillorNumberOfVotes = myCouncillor.NumberOfVotes

                            'Il faut retier le vote du bon décompte ...
                            If councilSessionItemVote.ParticipateVote Then
                                If councilSessionItemVote.IsFor Then
                                    councilSessionItem.CountFor -= councilSessionItemVote.CouncillorNumberOfVotes
                                Else 'contre
                                    councilSessionItem.CountAgainst -= councilSessionItemVote.CouncillorNumberOfVotes
                                End If
                            Else 'abstention
                                ' Vote creation in this class adds nothing to any tally for a
                                ' president, so no abstention is taken off for one.
                                If Not councilSessionItemVote.CouncillorPresident Then 'les abstention disparaissent quand on delete un élu
                                    councilSessionItem.CountAbstention -= councilSessionItemVote.CouncillorNumberOfVotes
                                End If
                            End If

                            councilSessionItem.LstItemVote.Remove(councilSessionItemVote)
                            ' The row leaves the in-memory list first and is then deleted in
                            ' storage. SaveAll afterwards rewrites the remaining rows.
                            tmpCouncilSessionItemVoteFacade.DeleteCouncillorFromVote(councilSessionItem.Id, myCouncillor.Id, session)
                            Exit For
                        End If
                    Next
                    'si aucun élu en création, traiter tous pour réinserer les user restants de façon unique
                    'arpés la  suppression d'un element de la liste 
                    tmpCouncilSessionItemVoteFacade.SaveAll(councilSessionItem.LstItemVote, councilSessionItem.Id, saveCountMode, session)
                    ' This stores the reduced tallies. It also runs when the councillor had no row
                    ' on this item, in which case the item is rewritten unchanged.
                    Me.SaveInfosVote(councilSessionItem, session)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Ajoute un vote pour un élu pour la liste des points passés en paramètres
    ''' </summary>
    ''' <param name="CouncilSessionItems">liste des points</param>
    ''' <param name="myCouncillor">élu</param>
    ''' <param name="session">DALSession</param>
    ''' <remarks></remarks>
    Public Sub AddCouncillorVote(ByVal councilSessionItems As Commun.SortableBindingList(Of CouncilSession_Item), ByVal myCouncillor As Councillor, ByVal session As DALSession, ByVal mode As String)
        ' Adds a vote row for the councillor to each saved, votable item, unless storage already
        ' holds one for that councillor, so repeated calls do not duplicate rows.
        Dim tmpCouncilSessionItemVoteFacade As CouncilSessionItemVoteFacade
        Dim tmpCouncillorFacade As CouncillorFacade
        Dim saveCountMode = True
        Try
            tmpCouncilSessionItemVoteFacade = New CouncilSessionItemVoteFacade
            tmpCouncillorFacade = New CouncillorFacade
            If mode = "Add" Then
                saveCountMode = False
            Else
                saveCountMode = True
            End If

            For Each councilSessionItem As CouncilSession_Item In councilSessionItems
                ' New items are skipped, as are items whose vote list is Nothing. Unlike
                ' RemoveCouncillorVote, an empty list is accepted here.
                If councilSessionItem.LstItemVote IsNot Nothing AndAlso Not councilSessionItem.IsNew Then
                    ' Items that are not master sections always qualify, while master sections
                    ' qualify only when they refer to an object.
                    If Not councilSessionItem.IsMasterSection OrElse (councilSessionItem.IsMasterSection AndAlso councilSessionItem.ObjectId > 0) Then
                        ' Pas les menus , et pas le choix oui non
                        If Not councilSessionItem.IsNoneRow AndAlso Not tmpCouncilSessionItemVoteFacade.CouncillorPresentInVote(councilSessionItem.Id, myCouncillor.Id, session) Then
                            ' Whether the councillor is already present was checked against
                            ' storage through CouncillorPresentInVote, not against the in-memory
                            ' list.
                            Dim councilSessionItemVote As New CouncilSession_ItemVote
                            councilSessionItemVote.CouncilItemID = councilSessionItem.Id
                            councilSessionItemVote.CouncillorID = myCouncillor.Id
                            councilSessionItemVote.CouncillorName = myCouncillor.CouncillorName
                            councilSessionItemVote.CouncillorNumber = myCouncillor.CouncillorNumber
                            councilSessionItemVote.CouncillorPresident = myCouncillor.President
                            councilSessionItemVote.CouncillorNumberOfVotes = myCouncillor.NumberOfVotes
                            If Not myCouncillor.President Then
                                councilSessionItemVote.ParticipateVote = True
                                councilSessionItemVote.IsFor = True
                            End If
                            councilSessionItem.LstItemVote.Add(councilSessionItemVote)
                            'patch bug multi update, il faut traiter tout les user si Save ou SaveCountMode en création
                            tmpCouncilSessionItemVoteFacade.SaveAll(councilSessionItem.LstItemVote, councilSessionItem.Id, saveCountMode, session)

                            ' CountFor rises only after SaveAll, by the councillor's weight, and a
                            ' president adds nothing. Example: CountFor 5 plus a non-president
                            ' with 2 votes gives 7 before SaveInfosVote stores it.
                            If Not myCouncillor.President Then
                                councilSessionItem.CountFor += councilSessionItemVote.CouncillorNumberOfVotes
                            End If

                            Me.SaveInfosVote(councilSessionItem, session)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

    Public Function ExistsInACouncilSessionProcess(ByVal idObject As Long, ByVal session As DALSession) As Boolean
        ' The object id is forwarded to the item DAL, and its answer is returned unchanged.
        Return CType(CreateDal(session), ICouncilSessionItemDAL).ExistsInACouncilSessionProcess(idObject)
    End Function
End Class
End Namespace
