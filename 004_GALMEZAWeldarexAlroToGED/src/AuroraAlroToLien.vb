' Represents a link record with a number, a description, a classification code and a
' declassification model. Its display values and its related structure and metadata lists are
' loaded from the database the first time they are read. Each of these lazy properties opens its
' own DAL session from DALFactory, so reading them needs no session from the caller. The shared
' Fetch methods, Save and Delete take the caller's session and go through one DAL resolved by
' GetGroupeDAL. Save picks insert or update from Id, so Id must stay 0 for a record not yet
' stored.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Utils

Public Class AuroraAlroToLien : Inherits GALMEZA.Weldarex.AlroTo.Commun.GEDEntite : Implements IDisposable

#Region "Attributes"
   Private m_id As Long = 0
   Private m_nolien As String = String.Empty
   Private m_descriptionlien As String = String.Empty
   Private m_icodeclass As Long = 0
   Private m_idModeleDeclassement As Long = 0
   ''' <summary>
   ''' Caches the formatted code read by CodeClass. An empty or whitespace value means it is not
   ''' loaded yet, so changing IdCodeClass after the first read does not refresh it.
   ''' </summary>
   Private m_CodeClass As String = String.Empty
   Private m_ModeleDeclassement As String = String.Empty
   Private m_idstructure As Long = 0
   Private m_metadonnees As String = String.Empty
   Private m_listeStructures As Commun.SortableBindingList(Of AuroraAlroToStructure) = Nothing
   Private m_listeMetadonnees As Commun.SortableBindingList(Of AuroraAlroToMetadonnee) = Nothing
#End Region

#Region "Properties"
   Public Property Id As Long
      Get
         Return m_id
      End Get
      Set(value As Long)
         m_id = value
      End Set
   End Property

   Public Property NoLien As String
      Get
         Return m_nolien
      End Get
      Set(value As String)
         m_nolien = value
      End Set
   End Property

   Public Property DescriptionLien As String
      Get
         Return m_descriptionlien
      End Get
      Set(value As String)
         m_descriptionlien = value
      End Set
   End Property

   Public Property IdModeleDeclassement As Long
      Get
         Return m_idModeleDeclassement
      End Get
      Set(value As Long)
         m_idModeleDeclassement = value
      End Set
   End Property

   Public Property IdCodeClass As Long
      Get
         Return m_icodeclass
      End Get
      Set(value As Long)
         m_icodeclass = value
      End Set
   End Property

   Public ReadOnly Property CodeClass As String
      Get
         ' The lookup runs whenever the cache is empty or whitespace, so a code whose format is
         ' blank causes a new session and query on every read.
         If String.IsNullOrWhiteSpace(m_CodeClass) Then
            Dim session As DALSession = DALFactory.OpenSession()

            Using session

               Dim code = CodeClassification.GetCodeClassification(session, IdCodeClass)

               m_CodeClass = code.CodeFormat

            End Using
         End If

         Return m_CodeClass

      End Get

   End Property

   Public ReadOnly Property ModeleDeclassement As String
      Get
         If String.IsNullOrWhiteSpace(m_ModeleDeclassement) Then
            Dim session As DALSession = DALFactory.OpenSession()

            Using session
               ' With a model id of 0 or less nothing is fetched, and the cache stays empty, so
               ' every later read opens and closes a fresh session again.
               If IdModeleDeclassement > 0 Then
                  Dim vm = VouteModeleDeclassement.FetchVouteModeleDeclassement(session, IdModeleDeclassement)
                  m_ModeleDeclassement = vm.Modele
               End If
            End Using
         End If

         Return m_ModeleDeclassement

      End Get

   End Property

   Public ReadOnly Property ListeStructures As Commun.SortableBindingList(Of AuroraAlroToStructure)
      Get
         ' 1. On initialise le conteneur
         If m_listeStructures Is Nothing Then
            m_listeStructures = New Commun.SortableBindingList(Of AuroraAlroToStructure)()

            ' 2. Déclaration
            Dim lstStructures As Commun.SortableBindingList(Of AuroraAlroToStructure) = Nothing

            ' 3. Remplissage 
            Dim session As DALSession = DALFactory.OpenSession()

            Using session
               lstStructures = AuroraAlroToStructure.FetchAuroraAlroToStructureListByLien(session, Id)

               For Each [structure] In lstStructures
                  ' Null entries are dropped and duplicates are skipped by IndexOf, which compares
                  ' using the element type's equality. For example, a fetch returning A, Nothing,
                  ' A gives a list holding only A.
                  If ([structure] IsNot Nothing) AndAlso (m_listeStructures.IndexOf([structure]) = -1) Then
                     m_listeStructures.Add([structure])
                  End If
               Next
            End Using

         End If

         Return m_listeStructures
      End Get
   End Property

   Public ReadOnly Property ListeMetadonnes As Commun.SortableBindingList(Of AuroraAlroToMetadonnee)
      Get
         ' 1. On initialise le conteneur
         If m_listeMetadonnees Is Nothing Then
            m_listeMetadonnees = New Commun.SortableBindingList(Of AuroraAlroToMetadonnee)()

            ' 2. Déclaration
            Dim lstmetas As Commun.SortableBindingList(Of AuroraAlroToMetadonnee) = Nothing

            ' 3. Remplissage
            Dim session As DALSession = DALFactory.OpenSession()

            Using session
               lstmetas = AuroraAlroToMetadonnee.FetchAuroraAlroToMetadonneeListByLien(session, Id)

               ' 4. Filtrer les doublons dans la liste des métadonnées
               For Each meta In lstmetas
                  ' Same filtering as ListeStructures: nulls are skipped, and an item equal to one
                  ' already added is kept once.
                  If (meta IsNot Nothing) AndAlso (m_listeMetadonnees.IndexOf(meta) = -1) Then
                     m_listeMetadonnees.Add(meta)
                  End If
               Next
            End Using

         End If
         Return m_listeMetadonnees
      End Get
   End Property

#End Region

   Public Shared Function FetchAuroraAlroToLienList(session As DALSession) As Commun.SortableBindingList(Of AuroraAlroToLien)
      Return GetGroupeDAL(session).FetchAuroraAlroToLienList()
   End Function

   Public Shared Function FetchAuroraAlroToLien(session As DALSession, id As Long) As AuroraAlroToLien
      Return GetGroupeDAL(session).FetchAuroraAlroToLien(id)
   End Function

   Public Shared Function FetchAuroraAlroToLienByNumber(session As DALSession, number As String) As AuroraAlroToLien
      Return GetGroupeDAL(session).FetchAuroraAlroToLienByNumber(number)
   End Function

   ''' <summary>
   ''' Only suppresses finalization and releases nothing, so disposing leaves the loaded lists and
   ''' cached values as they are.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      GC.SuppressFinalize(Me)
   End Sub

   Public Overrides Sub Delete(session As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
      GetGroupeDAL(session).DeleteAuroraAlroToLien(Me.Id)
   End Sub

   Public Overrides Sub Save(session As DALSession)
      Dim groupeDal = GetGroupeDAL(session)

      ' Id 0 marks a record not yet stored, so it is inserted; any other value updates the
      ' existing record.
      If Me.Id = 0 Then
         groupeDal.SaveLAuroraAlroToLien(Me)
      Else
         groupeDal.UpdateLAuroraAlroToLien(Me)
      End If
   End Sub

   Private Shared Function GetGroupeDAL(session As DALSession) As IAuroraAlroToLienDAL
      ' Resolves the DAL registered under this key. DirectCast throws InvalidCastException if the
      ' returned object does not implement IAuroraAlroToLienDAL.
      Return DirectCast(GALMEZA.Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(session, "AuroraAlroToLien"), IAuroraAlroToLienDAL)
   End Function

End Class
