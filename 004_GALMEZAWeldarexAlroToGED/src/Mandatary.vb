' Holds one Mandatary row linking UserId to MandataryOf and MandataryOfUserFunction, with two
' names and an optional start and end date that decide IsActive. Shared methods wrap the
' IMandataryDAL from the GEDEntite factory: the read paths select rows by userId or by
' mandataryOf. The two bulk-save methods replace a whole set by deleting matching rows, then
' saving each item of the new list. When the ConserverHistoriqueDetaille setting allows it, the
' current rows are first read and compared with the new list through ProfileUserHistoUtils, so
' that comparison sees the state before deletion.
Imports System.Collections.Generic

Public Class Mandatary : Inherits Commun.GEDEntite
#Region "Variables"
    Private m_userid As Long
    Private m_mandataryOf As Long
    Private m_mandataryOfUserFunction As Long

    Private m_mandataryName As String

    Private m_mandataryOfName As String

    Private m_dateDebut As Nullable(Of Date)

    Private m_dateFin As Nullable(Of Date)
#End Region

#Region "Propriétés"
    Public Property UserId() As Long
        Get
            Return m_userid
        End Get
        Set(ByVal Value As Long)
            m_userid = Value
        End Set
    End Property

    Public Property MandataryOf() As Long
        Get
            Return m_mandataryOf
        End Get
        Set(ByVal Value As Long)
            m_mandataryOf = Value
        End Set
    End Property

    Public Property MandataryOfUserFunction() As Long
        Get
            Return m_mandataryOfUserFunction
        End Get
        Set(ByVal Value As Long)
            m_mandataryOfUserFunction = Value
        End Set
    End Property

    Public Property MandataryName() As String
        Get
            Return m_mandataryName
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing Nothing to an empty
            ' string does not mark the object dirty; only a real change calls MarkDirty.
            If m_mandataryName <> Value Then
                m_mandataryName = Value
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    Public Property MandataryOfName() As String
        Get
            Return m_mandataryOfName
        End Get
        Set(ByVal Value As String)
            If m_mandataryOfName <> Value Then
                m_mandataryOfName = Value
                MyBase.MarkDirty(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The id and date setters set no dirty flag; only the two name setters call MarkDirty.
    ''' </summary>
    Public Property DateDebut() As Nullable(Of Date)
        Get
            Return Me.m_dateDebut
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me.m_dateDebut = Value
        End Set
    End Property

    Public Property DateFin() As Nullable(Of Date)
        Get
            Return Me.m_dateFin
        End Get
        Set(ByVal Value As Nullable(Of Date))
            Me.m_dateFin = Value
        End Set
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Compares date parts only, so times are ignored and both bounds are inclusive. A
            ' start and end of today gives True; an end of yesterday gives False. If either date
            ' is missing the result is True, even when the other date is already past.
            Dim result As Boolean = False
            ' on test que la date de début ET la date de fin sont renseignées
            If m_dateDebut.HasValue AndAlso m_dateFin.HasValue Then
                ' Si la date de début est antérieur à la date du jour
                If m_dateDebut.Value.Date <= Date.Today Then
                    ' et la date de fin est postérieur à la date du jour
                    If m_dateFin.Value.Date >= Date.Today Then
                        result = True
                    End If
                End If
            Else
                ' Dans le cas ou l'une des deux dates manque on le considère tjs actif
                result = True
            End If
            Return result
        End Get
    End Property
#End Region

#Region "Méthodes"
    'Constructeur sans argument
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal mandataryOf As Long, ByVal mandataryOfUserFunction As Long)
        MyBase.New()
        ' Dates stay without value, so by IsActive's rule instances built this way count as
        ' active.
        Me.MandataryOf = mandataryOf
        Me.MandataryOfUserFunction = mandataryOfUserFunction
    End Sub
    Public Sub New(ByVal mandataryOf As Long, ByVal mandataryOfUserFunction As Long, ByVal pDateDebut As Nullable(Of Date), ByVal pDateFin As Nullable(Of Date))
        MyBase.New()
        Me.MandataryOf = mandataryOf
        Me.MandataryOfUserFunction = mandataryOfUserFunction
        Me.DateDebut = pDateDebut
        Me.DateFin = pDateFin
    End Sub
    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        ' Saves through the DAL whatever the dirty flag says; both bulk-save methods call this
        ' once per list item.
        DirectCast(MyBase.DALFactory.GetDAL(objSession, "Mandatary"), DAL.IMandataryDAL).SaveMandatary(Me)
    End Sub

    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Throw New NotImplementedException
    End Sub

    Public Shared Function GetAllMandatary(ByVal userId As Long, ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Mandatary)
        ' Passes 0 in the mandataryOf slot of the same DAL query that GetAllMandataryOf calls with
        ' 0 in the userId slot.
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Mandatary"), DAL.IMandataryDAL).GetAllMandatary(userId, 0, idConvention)
    End Function

    Public Shared Function GetAllMandatary(ByVal userId As Long, ByVal mandataryOf As Long, ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Mandatary)
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Mandatary"), DAL.IMandataryDAL).GetAllMandatary(userId, mandataryOf, idConvention)
    End Function

    Public Shared Sub DeleteAllMandatary(ByVal userId As Long, ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession, ByVal deleteAllMandatariesOf As Boolean)
        ' The flag goes to the DAL unchanged: SaveAllMandatary passes False and
        ' SaveAllMyMandataries passes True.
        DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Mandatary"), DAL.IMandataryDAL).DeleteAllMandatary(userId, idConvention, deleteAllMandatariesOf)
    End Sub

    Public Shared Sub SaveAllMandatary(ByVal objSession As Commun.DAL.DALSession, ByVal userId As Long, ByVal idConvention As Long, ByVal list As Commun.SortableBindingList(Of Mandatary), ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)

        ' A missing or empty setting counts as enabled, since VB's = treats Nothing and "" as
        ' equal; any value other than "TRUE" skips the history check.
        If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Notification sur changement de mandataire dans Mon Profil
            Dim listMandataries As Commun.SortableBindingList(Of Mandatary)
            ' Read before DeleteAllMandatary runs, so the history check compares the stored rows
            ' with the incoming list.
            listMandataries = GetAllMandatary(userId, idConvention, objSession)
            objProfileUserHistoUtils.VerificationModificationMendataire(objSession, listMandataries, list)
        End If

        DeleteAllMandatary(userId, idConvention, objSession, False)
        For Each obj In list
            ' Every saved item takes the given userId, whatever UserId it carried before.
            obj.UserId = userId
            obj.Save(objSession)
        Next

    End Sub

    Public Shared Sub SaveAllMyMandataries(ByVal objSession As Commun.DAL.DALSession, ByVal userId As Long, ByVal idConvention As Long, ByVal list As Commun.SortableBindingList(Of Mandatary), ByVal objProfileUserHistoUtils As ProfileUserHistoUtils)

        If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            ' Notification sur changement de mandataire dans Mon Profil
            Dim listMandataries As Commun.SortableBindingList(Of Mandatary)
            ' Reads the rows with userId in the mandataryOf slot, before the delete below removes
            ' them.
            listMandataries = Mandatary.GetAllMandataryOf(userId, idConvention, objSession)
            objProfileUserHistoUtils.VerificationModificationMesMendataires(objSession, listMandataries, list)

        End If
        DeleteAllMandatary(userId, idConvention, objSession, True)
        For Each obj In list
            ' Unlike SaveAllMandatary, UserId is not overwritten here, so each item is saved with
            ' the UserId and MandataryOf it already holds.
            obj.Save(objSession)
        Next

    End Sub
    Public Shared Function GetAllMandataryOf(ByVal mandataryOf As Long, ByVal idConvention As Long, ByVal objSession As Commun.DAL.DALSession) As Commun.SortableBindingList(Of Mandatary)
        Return DirectCast(Commun.GEDEntite.DALFactory.GetDAL(objSession, "Mandatary"), DAL.IMandataryDAL).GetAllMandatary(0, mandataryOf, idConvention)
    End Function

#End Region

#Region "IDisposable Support"
    Public Sub Dispose()
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
