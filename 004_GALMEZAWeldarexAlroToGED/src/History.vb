' Represents one history line attached to an event. IdEvenement ties the line to the event, the
' column-name code says what changed, and the text holds the value. Save only inserts, and Delete
' removes by IdHistory. When given Nothing, each of them opens a session and disposes it
' afterwards. The shared getters read through the same history DAL. GetHistoryListByEvenement and
' GetHistoryModifByEvenement dispose the session passed to them. AddHistoryItem builds a line and
' saves it in one call.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class History
    Inherits GEDEntite


#Region "Declaration de varaibles"

#Region "Champs privés"
    Dim m_idHistory As Long = 0
    Dim m_idEvenement As Long = 0
    ''' <summary>
    ''' Starts at 0, which matches no HistoryColumnName member, until IdColumnName is set.
    ''' </summary>
    Dim m_idColumnName As HistoryColumnName
    ''' <summary>
    ''' Starts empty rather than Nothing, because ColumnValueHeight calls Contains on it. Setting
    ''' ColumnValue to Nothing would make that property throw.
    ''' </summary>
    Dim m_columnValue As String = String.Empty
    Dim m_columnTitle As String = String.Empty
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger
#End Region

    ''' <summary>
    ''' Every member has an explicit number from 1 to 18, so reordering the members keeps their
    ''' values.
    ''' </summary>
    Enum HistoryColumnName
        Repondant = 1
        Courriel = 2
        ModificationObjet = 3
        ModificationMétadonnées = 4
        ModificationLocalisationBase = 5
        ModificationProfileUsager = 6
        ModificationSecuriteUnitAdm = 7
        ModificationSecuriteConvention = 8
        ModificationGroupeUsager = 9
        ModificationProfileMenuSecurite = 10
        ModificationMendataire = 11
        ModificationFonctionUsager = 12
        ModificationSecuriteEtat = 13
        ModificationSecuriteTache = 14
        ModificationParametres = 15
        ModificationSecurite = 16
        ModificationUserDelegate = 17
        ModificationMesMendataires = 18
    End Enum

#End Region

#Region "Properties"

    Public Property IdHistory() As Long
        Get
            IdHistory = m_idHistory
        End Get
        Set(ByVal Value As Long)
            m_idHistory = Value
        End Set
    End Property

    Public Property IdEvenement() As Long
        Get
            IdEvenement = m_idEvenement
        End Get
        Set(ByVal Value As Long)
            m_idEvenement = Value
        End Set
    End Property

    Public Property IdColumnName() As HistoryColumnName
        Get
            IdColumnName = m_idColumnName
        End Get
        Set(ByVal Value As HistoryColumnName)
            m_idColumnName = Value
        End Set
    End Property

    Public Property ColumnValue() As String
        Get
            ColumnValue = m_columnValue
        End Get
        Set(ByVal Value As String)
            m_columnValue = Value
        End Set
    End Property

    Public Property ColumnTitle() As String
        Get
            ColumnTitle = m_columnTitle
        End Get
        Set(ByVal Value As String)
            m_columnTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 16 per newline, with a floor of 16. A value with no newline gives 16, one newline
    ''' also gives 16, and "a" &amp; vbNewLine &amp; "b" &amp; vbNewLine &amp; "c" gives 32.
    ''' </summary>
    Public ReadOnly Property ColumnValueHeight As Integer
        Get
            Dim vResultat As Integer = 16
            If m_columnValue.Contains(vbNewLine) Then
                Dim ind As Integer = 0
                Dim idx As Integer = 1

                While True
                    ind = m_columnValue.IndexOf(vbNewLine, ind)
                    ' Only a newline that is not found ends the count.
                    If (ind >= 0) Then
                        idx = idx + 1
                        ' Moving one character past the match restarts the search on the line
                        ' feed, so the same newline is not found twice.
                        ind = ind + 1
                    Else
                        Exit While
                    End If
                End While

                If idx > 1 Then
                    ' Each newline found raised idx from its start of 1. Subtracting one here
                    ' leaves idx equal to the newline count.
                    idx = idx - 1
                End If
                vResultat = vResultat * idx
            End If

            Return vResultat
        End Get
    End Property

    Public ReadOnly Property ColumnNameDescription() As String
        Get
            Dim vResultat As String = String.Empty
            ' Only the first five column codes map to resource strings. Every other code,
            ' including 0, returns String.Empty.
            Select Case m_idColumnName
                Case HistoryColumnName.Repondant
                    vResultat = My.Resources.History.ResourceManager.GetString("ColumnNameReplying")
                Case HistoryColumnName.Courriel
                    vResultat = My.Resources.History.ResourceManager.GetString("ColumnNameEmail")
                Case HistoryColumnName.ModificationObjet
                    vResultat = My.Resources.History.ResourceManager.GetString("ColumnNameObjet")
                Case HistoryColumnName.ModificationMétadonnées
                    vResultat = My.Resources.History.ResourceManager.GetString("ColumnNameMeta")
                Case HistoryColumnName.ModificationLocalisationBase
                    vResultat = My.Resources.History.ResourceManager.GetString("ColumnNameLocalisation")
            End Select
            Return vResultat
        End Get
    End Property

#End Region

#Region "Spécifie la fonction de suppression d'historique"
    Public Overrides Sub Delete(ByVal Session As DALSession)
        ' A session is opened only when the caller passes Nothing. The Finally block disposes only
        ' that self-opened session and never the caller's.
        Dim openSession As DALSession = If(Session, DALFactory.OpenSession)
        Try
            CreateDalHistory(openSession).DeleteHistory(IdHistory)
        Finally
            If Session Is Nothing Then openSession.Dispose()
        End Try
    End Sub
#End Region

#Region "Spécifie la fonction d'insertion d'historique"
    Public Overrides Sub Save(ByVal Session As DALSession)
        Dim openSession As DALSession = If(Session, DALFactory.OpenSession)
        Try
            Dim dalHistory As IHistoryDAL = CreateDalHistory(openSession)
            ' A positive IdHistory means the line already exists. Lines cannot be updated, only
            ' inserted with an id of 0 or less.
            If IdHistory > 0 Then
                Throw New NotImplementedException("Impossible de faire une modification d'un historique")
            Else
                dalHistory.InsertHistory(Me)
            End If
        Finally
            If Session Is Nothing Then openSession.Dispose()
        End Try

    End Sub
#End Region

#Region "Spécifie la fonction de création de la DAL"
    Private Function CreateDalHistory(ByVal session As DALSession) As IHistoryDAL
        Dim oFactory As DALFactory = DALFactory

        ' Failure to resolve the DAL is logged and rethrown unchanged, so callers still receive
        ' the original exception.
        Try
            Return CType(oFactory.GetDAL(session, "history"), IHistoryDAL)
        Catch ex As Exception
            m_logger.Error("Impossible de creer le DAL evenement")
            Throw
        End Try
    End Function
#End Region

#Region "Spécifie la fonction de récupération d'historique"
    Shared Function GetHistory(ByVal id As Long, ByVal objSession As DALSession) As History
        Return CType(DALFactory.GetDAL(objSession, "history"), IHistoryDAL).GetHistory(id)
    End Function

    Shared Function GetHistoryListByEvenement(ByVal id As Long, ByVal objSession As DALSession) As HistoryList
        Dim vResult As New HistoryList
        ' The Using block disposes objSession on return, so the caller cannot reuse that session
        ' afterwards. The HistoryList created above is replaced by the DAL result.
        Using objSession
            vResult = CType(DALFactory.GetDAL(objSession, "history"), IHistoryDAL).GetListHistoryByEvenement(id)
        End Using
        Return vResult
    End Function

    Shared Function GetHistoryModifByEvenement(ByVal idEvenement As Long, ByVal type As Integer, ByVal objSession As DALSession) As HistoryList
        Dim vResult As New HistoryList
        ' Here too, the caller's session is disposed when the method returns.
        Using objSession
            vResult = CType(DALFactory.GetDAL(objSession, "history"), IHistoryDAL).GetHistoryModifByEvenement(idEvenement, type)
        End Using
        Return vResult
    End Function

#End Region

#Region "Spécifie l'ajout d'un item dans l'historique"
    ''' <summary>
    ''' ColumnTitle stays empty on the new line. objSession may be Nothing, because Save then opens
    ''' and closes its own session.
    ''' </summary>
    Shared Function AddHistoryItem(ByVal idEvenement As Long, ByVal idColumnName As HistoryColumnName, ByVal columnValue As String, ByVal objSession As DALSession) As History
        Dim vItem As New History
        vItem.IdEvenement = idEvenement
        vItem.IdColumnName = idColumnName
        vItem.ColumnValue = columnValue
        vItem.Save(objSession)
        Return vItem
    End Function
#End Region

End Class
