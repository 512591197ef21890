' Represents one classification code belonging to a convention, with its titles, remarks, dates
' and associated retention rules, and funnels all persistence through an ICodeClassificationDAL
' obtained from DALFactory under the "CodeClassification" key. Shared lookup functions and
' Save/Delete use the session the caller passes in, so the caller owns its lifetime and any
' transaction. The rule list, the child check and the uniqueness check in Validate open and
' dispose their own sessions instead. The rule list is loaded once and then cached, and
' AssocierRegle and Dispose both work on that cache.
Imports GALMEZA.Weldarex.AlroTo.Commun.Command
Imports System
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class CodeClassification
    Inherits GEDEntite
    Implements ICloneable
    Implements IDisposable

    ''' <summary>
    ''' One logger is shared by all instances and by the shared functions.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    ''' <summary>
    ''' Cache behind ListeRegleConservation; it stays Nothing until that property is first read, and
    ''' Dispose only walks it once loaded.
    ''' </summary>
    Private m_listeRegleConservation As RegleConservationList = Nothing

    ''' <summary>
    ''' Dates start as Nothing, which is the Date default; IsActive treats that default as "no
    ''' inactivation date". Uniqueness checking is off until a caller turns it on.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        Me.ValidationCodeUnique = False
        Me.InactiveDate = Nothing
        Me.ApprobationDate = Nothing
        Me.Titre2 = String.Empty
        Me.Remarque2 = String.Empty
        Me.TypeIntervention = String.Empty
    End Sub

    ''' <summary>
    ''' Copies every field except the cached rule list, so the copy reloads its rules lazily from
    ''' its own ID on first access.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim objNew As New CodeClassification
        ' A specific code is cloned with ID 0, so Save on the copy inserts a new row; a
        ' non-specific copy keeps the ID, so Save updates the same row.
        If Me.Specifique = False Then
            objNew.ID = Me.ID
        Else
            objNew.ID = 0
        End If
        objNew.IdConvention = Me.IdConvention
        objNew.Code = Me.Code
        objNew.Titre = Me.Titre
        objNew.Remarque = Me.Remarque
        objNew.Descripteur = Me.Descripteur
        objNew.Specifique = Me.Specifique
        objNew.ValidationCodeUnique = Me.ValidationCodeUnique
        objNew.Titre2 = Me.Titre2
        objNew.Remarque2 = Me.Remarque2
        objNew.IdCodeClassificationParent = Me.IdCodeClassificationParent
        objNew.InactiveDate = Me.InactiveDate
        objNew.ApprobationDate = Me.ApprobationDate
        objNew.TypeIntervention = Me.TypeIntervention

        Return objNew
    End Function

    ''' <summary>
    ''' ID 0 marks an unsaved code: Save inserts instead of updating, and CodeAvecDesEnfants returns
    ''' False without querying.
    ''' </summary>
    Private _ID As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal Value As Long)
            _ID = Value
        End Set
    End Property

    Private _IdConvention As Long
    Public Property IdConvention() As Long
        Get
            Return _IdConvention
        End Get
        Set(ByVal value As Long)
            _IdConvention = value
        End Set
    End Property

    Private _IdCodeClassificationParent As Long
    Public Property IdCodeClassificationParent() As Long
        Get
            Return _IdCodeClassificationParent
        End Get
        Set(ByVal value As Long)
            _IdCodeClassificationParent = value
        End Set
    End Property

    Private _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Private _Titre As String
    Public Property Titre() As String
        Get
            Return _Titre
        End Get
        Set(ByVal value As String)
            _Titre = value
        End Set
    End Property

    Private _Remarque As String
    Public Property Remarque() As String
        Get
            Return _Remarque
        End Get
        Set(ByVal value As String)
            _Remarque = value
        End Set
    End Property

    Private _Descripteur As String
    Public Property Descripteur() As String
        Get
            Return _Descripteur
        End Get
        Set(ByVal value As String)
            _Descripteur = value
        End Set
    End Property

    ''' <summary>
    ''' Drives Clone: True makes the clone a new record (ID 0).
    ''' </summary>
    Private _Specifique As Boolean
    Public Property Specifique() As Boolean
        Get
            Return _Specifique
        End Get
        Set(ByVal value As Boolean)
            _Specifique = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Save throws and Validate records an error if FetchNomCodeExistant reports the
    ''' code as already taken in the same convention.
    ''' </summary>
    Private _ValidationCodeUnique As Boolean
    Public Property ValidationCodeUnique() As Boolean
        Get
            Return _ValidationCodeUnique
        End Get
        Set(ByVal value As Boolean)
            _ValidationCodeUnique = value
        End Set
    End Property

    Private _InactiveDate As Date
    Public Property InactiveDate() As Date
        Get
            Return _InactiveDate
        End Get
        Set(ByVal value As Date)
            _InactiveDate = value
        End Set
    End Property

    Private _ApprobationDate As Date
    Public Property ApprobationDate() As Date
        Get
            Return _ApprobationDate
        End Get
        Set(ByVal value As Date)
            _ApprobationDate = value
        End Set
    End Property

    Private _Titre2 As String
    Public Property Titre2() As String
        Get
            Return _Titre2
        End Get
        Set(ByVal value As String)
            _Titre2 = value
        End Set
    End Property

    Private _Remarque2 As String
    Public Property Remarque2() As String
        Get
            Return _Remarque2
        End Get
        Set(ByVal value As String)
            _Remarque2 = value
        End Set
    End Property

    Private _TypeIntervention As String
    Public Property TypeIntervention() As String
        Get
            Return _TypeIntervention
        End Get
        Set(ByVal value As String)
            _TypeIntervention = value
        End Set
    End Property

    Public ReadOnly Property CodeFormat() As String
        Get
            ' Only when both are null or empty is the result empty; e.g. Code "A1", Titre
            ' "Dossiers" gives "A1 - Dossiers", while Code "A1" with an empty Titre gives "A1 - ".
            If String.IsNullOrEmpty(Me.Code) AndAlso String.IsNullOrEmpty(Me.Titre) Then
                Return String.Empty
            Else
                Return Me.Code & " - " & Me.Titre
            End If
        End Get
    End Property

    Public ReadOnly Property ListeRegleConservation() As RegleConservationList
        Get
            ' Loads only on first access, with a session opened and disposed here; later database
            ' changes are not seen until a new instance is used.
            If m_listeRegleConservation Is Nothing Then
                m_listeRegleConservation = New RegleConservationList
                Dim listeDeRegle As RegleConservationList = Nothing
                Using session As DALSession = DALFactory.OpenSession()
                    listeDeRegle = FetchReglesAssociees(ID, session)
                    For Each item As RegleConservation In listeDeRegle
                        ' Skips Nothing entries and entries the list already contains according to
                        ' IndexOf, so duplicate rows from the DAL appear once.
                        If item IsNot Nothing AndAlso m_listeRegleConservation.IndexOf(item) = -1 Then
                            m_listeRegleConservation.Add(item)
                        End If
                    Next
                End Using
            End If
            Return m_listeRegleConservation
        End Get
    End Property

    Public ReadOnly Property CodeAvecDesEnfants() As Boolean
        Get
            Dim bRet As Boolean = False

            ' An unsaved code cannot have children in the database, so the query is skipped.
            If Me.ID = 0 Then
                Return bRet
            End If

            Dim dalFact = DALFactory
            ' Each read of this property opens a new session; the Finally disposes it even when
            ' the DAL call throws.
            Dim objSession As DALSession = dalFact.OpenSession
            Dim dal As ICodeClassificationDAL = dalFact.GetDAL(objSession, "CodeClassification")

            Try
                bRet = dal.CodeAvecDesEnfants(Me.ID)
            Catch ex As Exception
                m_logger.Error("Erreur Proriete CodeAvecDesEnfants", ex)
                Throw
            Finally
                If objSession IsNot Nothing Then
                    objSession.Dispose()
                End If
            End Try

            Return bRet
        End Get
    End Property

    ''' <summary>
    ''' These shared lookups only resolve the DAL on the caller's session and forward the arguments;
    ''' they neither open nor dispose the session.
    ''' </summary>
    Public Shared Function GetCodeClassification(ByVal ObjSession As DALSession, ByVal CodeClassificationID As Long) As CodeClassification
        Dim dal As ICodeClassificationDAL = DALFactory.GetDAL(ObjSession, "CodeClassification")
        Return dal.FetchCodeClassification(CodeClassificationID)
    End Function

    Public Shared Function GetCodeClassificationList(ByVal conventionID As Long, ByVal session As DALSession) As CodeClassificationList
        Dim dal As ICodeClassificationDAL = DALFactory.GetDAL(session, "CodeClassification")
        Return dal.FetchCodeClassificationList(conventionID)
    End Function

    ''' <summary>
    ''' codeClassification is passed by reference so the DAL call can write back into the caller's
    ''' variable.
    ''' </summary>
    Public Shared Function IsAssociateToClassificationPlan(ByVal idRegle As Long, ByVal Objsession As DALSession, ByRef codeClassification As String) As Boolean
        Dim dal As ICodeClassificationDAL = DALFactory.GetDAL(Objsession, "CodeClassification")
        Return dal.IsAssociateToClassificationPlan(idRegle, codeClassification)
    End Function

    ''' <summary>
    ''' Permet d'aller chercher la liste des codes de classification en essayant d'éviter de lazy loader pour
    ''' le plan de classification.
    ''' </summary>
    ''' <returns>La liste des <see cref="CodeClassification">codes de classification </see></returns>
    Public Shared Function GetCodeClassListCopyPlan(ByVal idConvention As Long, _
                                         ByVal objSession As DALSession, ByVal ExclureSpecifique As Boolean) As CodeClassificationList
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.FetchCodeClassListCopyPlan(idConvention, ExclureSpecifique)
    End Function

    Public Shared Function FetchReglesAssociees(ByVal idCodeClassification As Long, _
                                       ByVal objSession As DALSession) As RegleConservationList
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.FetchReglesAssociees(idCodeClassification)
    End Function



    Public Shared Function GetEnfantsCodesClassificationList(ByVal IDConvention As Long, ByVal IdParent As Long, ByVal objSession As DALSession, ByVal loadOnlyActiveCode As Boolean) As CodeClassificationList
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.FetchEnfantCodeClassificationList(IDConvention, IdParent, loadOnlyActiveCode)
    End Function


    Public Function IsActive() As Boolean
        ' Inactive only when an inactivation date is set and today has reached it; e.g. an
        ' InactiveDate of yesterday or today gives False, while tomorrow or an unset date gives
        ' True.
        If Today >= Me.InactiveDate AndAlso Me.InactiveDate <> Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function GetIntervalCodeClass(ByVal objSession As DALSession, ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.GetIntervalCodeClass(fromCode, toCode, idConvList)
    End Function

    Public Shared Function GetIdCodeClassification(ByVal objSession As DALSession, ByVal CodeClass As String, _
                                                 ByVal idConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassification
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.GetIdCodeClassification(CodeClass, idConvention, ExclureSpecifique)
    End Function
    ''' <summary>
    ''' Uses no instance state; the result depends only on the arguments.
    ''' </summary>
    Public Function GetAllCodeClass(ByVal objSession As DALSession, ByVal IDConvention As Long, ByVal exclureSpecifique As Boolean) As List(Of String)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.GetAllCodeClass(IDConvention, exclureSpecifique)
    End Function

    ''' <summary>
    ''' Removes the row by ID only; the cached rule list in memory is left as it is.
    ''' </summary>
    Public Overrides Sub Delete(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        objDAL.DeleteCodeClassification(Me.ID)
    End Sub

    Public Overrides Sub Save(ByVal objSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")

        ' The check runs on the caller's session before any write, so a duplicate code stops the
        ' save before insert or update.
        If Me.ValidationCodeUnique = True Then
            Try
                ' Passing the current ID lets the DAL exclude this code itself, so updating an
                ' existing code without changing it does not count as a duplicate.
                If objDAL.FetchNomCodeExistant(Me.Code, Me.ID, Me.IdConvention) = True Then
                    Throw New CodeClassificationValidationCodeExistantException("Code : " & Me.ID.ToString & " déjà éxistant dans la base de donnée")
                End If
            Catch ex As CodeClassificationValidationCodeExistantException
                m_logger.Error(ex.Message)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur de lecture du FetchNomCodeExistant", ex)
                Throw
            End Try
        End If


        ' ID 0 is the only test for insert versus update; a non-specific clone keeps its ID and so
        ' updates the original row.
        If Me.ID = 0 Then
            objDAL.InsertCodeClassification(Me)
        Else
            objDAL.UpdateCodeClassification(Me)
        End If
    End Sub

    Protected Overrides Sub Validate()
        ' Rules are only checked when the entity is dirty. Each failure is added through
        ' AjouterErreurValidation rather than thrown, so one pass can report several problems.
        If Me.IsDirty Then
            If Me.IdConvention = 0 Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("IdConventionZero"))
            End If

            ' In Visual Basic a Nothing string compares equal to String.Empty, so a null Code is
            ' reported as empty too.
            If Me.Code = String.Empty Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("CodeEmpty"))
            End If

            ' Len returns 0 for Nothing, so the length limits (50, 250 and 1000 characters) only
            ' catch strings that are set.
            If Len(Me.Code) > 50 Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("CodeLength"))
            End If

            If Me.Titre = String.Empty Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("TitreEmpty"))
            End If

            If Len(Me.Titre) > 250 Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("TitreLength"))
            End If

            If Len(Me.Remarque) > 1000 Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("RemarqueLength"))
            End If

            If Len(Me.Descripteur) > 1000 Then
                MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("DescripteurLength"))
            End If

            If Me.ValidationCodeUnique = True Then
                Dim dalFact = DALFactory
                ' Unlike Save, this check opens its own session, so it does not run inside a
                ' caller's transaction.
                Dim objSession As DALSession = dalFact.OpenSession()
                Dim dal As ICodeClassificationDAL = dalFact.GetDAL(objSession, "CodeClassification")
                Try
                    If dal.FetchNomCodeExistant(Me.Code, Me.ID, Me.IdConvention) = True Then
                        MyBase.AjouterErreurValidation(My.Resources.RegleConservation.ResourceManager.GetString("CodeExistant"))
                    End If
                Catch ex As Exception
                    m_logger.Error("Erreur de lecture du FetchNomCodeExistant", ex)
                    Throw
                Finally
                    If objSession IsNot Nothing Then
                        objSession.Dispose()
                    End If
                End Try

            End If
        End If
    End Sub

    Public Sub AssocierRegle(ByVal objSession As DALSession, ByVal IDRegle As Long)
        ' Reading ListeRegleConservation triggers the lazy load, so a rule already associated in
        ' the database is found and not added twice.
        Dim objReg As RegleConservation = ListeRegleConservation.GetRegleConservationById(IDRegle)
        Try
            ' The rule is fetched on the caller's session and only added to the in-memory list;
            ' nothing here writes the association to the database.
            If objReg Is Nothing Then
                Dim objDAL As IRegleConservationDAL = DALFactory.GetDAL(objSession, "RegleConservation")
                objReg = objDAL.GetRegleConservation(IDRegle)
                Me.ListeRegleConservation.Add(objReg)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'association d'une règle à un Code", ex)
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes the rules only if the list was ever loaded; an unloaded cache stays Nothing and
        ' is not created here.
        If m_listeRegleConservation IsNot Nothing AndAlso m_listeRegleConservation.Count > 0 Then
            For Each uneRegle As RegleConservation In m_listeRegleConservation
                uneRegle.Dispose()
            Next
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public Shared Function GetCodeClassBy(ByVal objSession As DALSession, ByVal typeSearch As String, _
                                                ByVal textSearch As String, ByVal idconvention As Long) As SortableBindingList(Of CodeClassification)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return objDAL.GetCodeClassBy(typeSearch, textSearch, idconvention)
    End Function

    Public Shared Function GetCodeClassList(ByVal conventionID As Long, ByVal session As DALSession) As CodeClassificationList
        Dim dal As ICodeClassificationDAL = DALFactory.GetDAL(session, "CodeClassification")
        Return dal.GetCodeClassList(conventionID)
    End Function

    Public Shared Function GetCodeClassListBy(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As CodeClassificationList
        Dim obj As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Return obj.GetCodeClassListBy(typeSearch, textSearch, idconvention)
    End Function

    ''' <summary>
    ''' Retourne les identifieurs de toutes les CodeClassification dont le
    ''' code ou le titre correspondent au critère de recherche
    ''' </summary>
    ''' <param name="objSession">objet de demande de connexion à un provider</param>
    ''' <param name="typeSearch">Type de recherche</param>
    ''' <param name="textSearch">Terme ou autres paramètres de recherche</param>
    ''' <param name="idconvention">identifieur de la convention</param>
    ''' <returns>liste de long</returns>
    Public Shared Function GetIdCodeClassificationListBy(ByVal objSession As DALSession, ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As IList(Of Long)
        Dim objDAL As ICodeClassificationDAL = DALFactory.GetDAL(objSession, "CodeClassification")
        Dim codeClassList As CodeClassificationList = objDAL.GetCodeClassListBy(typeSearch, textSearch, idconvention)
        ' Sorting by Code ascending sets the order of the returned IDs; e.g. codes "B2", "A1" with
        ' IDs 7, 3 yield 3, 7.
        If codeClassList.Count > 0 Then codeClassList.SortList("Code", System.ComponentModel.ListSortDirection.Ascending)
        Dim idCodeClassList As IList(Of Long) = New List(Of Long)
        For Each objCodeClass As CodeClassification In codeClassList
            idCodeClassList.Add(objCodeClass.ID)
        Next
        Return idCodeClassList
    End Function
End Class
