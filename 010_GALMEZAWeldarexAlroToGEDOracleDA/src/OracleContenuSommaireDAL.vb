' Reads and writes rows of SYGID_CONTENUSOMMAIRE on Oracle. Each row is tied by the same id to a
' row of the objet table, which the OracleObjetDAL base handles through SaveObjet, UpdateObjet,
' DeleteObjet, RestoreObjet and FetchObjet. The create, update and permanent-delete methods open a
' transaction on the shared Session only when none is active, and only then commit or roll it
' back; otherwise they join the caller's transaction. Reads build a command on Session.Connection,
' bind it to the current transaction and hand it to ObtenirItems, which maps columns by position
' and disposes the command. Soft deletion is shown by objet.Supprime = 'O', and the read queries
' filter on it.
Option Strict On
Option Explicit On

Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun

Imports Oracle.DataAccess.Client

''' <summary>
''' All SQL text lives in instance fields filled by the constructor, so the clauses cannot be used
''' before an instance exists.
''' </summary>
Public Class OracleContenuSommaireDAL
    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenuSommaireDAL

#Region "Declarations"
    ''' <summary>
    ''' One logger is shared by every instance, and each failure path logs to it before throwing a
    ''' DALException.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' The column order here is the contract ObtenirItems reads by index, so a column added,
    ''' removed or moved must be changed in both places.
    ''' </summary>
    Private selectClause As String
    Private insertClause As String
    Private updateClause As String
    Private selectCountClause As String
    ''' <summary>
    ''' {0} receives the method name and callers then append ex.Message, giving for example
    ''' "...execute the 'CreerUnContenuSommaire' command on the Oracle data source: " followed by
    ''' the provider's message.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
#End Region

#Region "Constructors"

    Sub New()
        ' The trailing space lets callers append ", objet WHERE ..." directly to join the objet
        ' table.
        selectClause = "SELECT IDCONTENUSOMMAIRE, IDCONTENANT, ANNEEFINANCIERE, CLASSIFICATIONDEBUT, CLASSIFICATIONFIN, IDSERIEDEDOSSIERS, SUPPORT, REGLE, QUANTITE, DATEOUVERTURE, DATEFERMETURE FROM SYGID_CONTENUSOMMAIRE "
        ' The id is the first placeholder, so CreerUnContenuSommaire adds the idcontenusommaire
        ' parameter first; parameters are added in the same order as their placeholders, which
        ' matters if the provider binds by position.
        insertClause = "INSERT INTO SYGID_CONTENUSOMMAIRE (IDCONTENUSOMMAIRE, IDCONTENANT, ANNEEFINANCIERE, CLASSIFICATIONDEBUT, CLASSIFICATIONFIN, IDSERIEDEDOSSIERS, SUPPORT, REGLE, QUANTITE, DATEOUVERTURE, DATEFERMETURE)" & _
                            " VALUES (:idcontenusommaire, :idcontenant, :anneefinanciere, :classifdebut, :classiffin , :idseriededossiers, :support, :regle, :quantite, :dateouverture, :datefermeture)"
        ' The id comes last, in the WHERE clause, so MettreAJourUnContenuSommaire adds that
        ' parameter after all the SET values to keep the placeholder order.
        updateClause = "update SYGID_CONTENUSOMMAIRE set IDCONTENANT = :idcontenant, ANNEEFINANCIERE = :anneefinanciere, CLASSIFICATIONDEBUT = :classifdebut, CLASSIFICATIONFIN  = :classiffin, IDSERIEDEDOSSIERS = :idseriededossiers, " & _
                            "SUPPORT = :support, REGLE = :regle, QUANTITE = :quantite, DATEOUVERTURE = :dateouverture, DATEFERMETURE = :datefermeture " & _
                            "WHERE IDCONTENUSOMMAIRE = :idcontenusommaire"
        ' No trailing space is needed because callers append ", objet WHERE ..." to turn this into
        ' a join.
        selectCountClause = "SELECT COUNT(*) FROM SYGID_CONTENUSOMMAIRE"
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Writes the objet part through SaveObjet and then inserts the content row with unite.Id. Both
    ''' steps sit in one Try, so an exception from either rolls back a transaction this method
    ''' opened.
    ''' </summary>
    Public Sub CreerUnContenuSommaire(ByVal unite As ContenuSommaire) Implements GED.DAL.IContenuSommaireDAL.CreerUnContenuSommaire
        Dim shouldCommit As Boolean
        Dim aCommand As System.Data.IDbCommand = Nothing
        ' If a caller already began a transaction, shouldCommit stays False, and commit or
        ' rollback is left to that caller. Called with no transaction, this method begins one and
        ' also ends it.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            shouldCommit = True
            Session.BeginTransaction()
        End If
        Try

            ' Reads join on idcontenusommaire = objet.id, so the inserted row is found only while
            ' an objet row with the same id exists.
            Me.SaveObjet(unite)

            ' The command is created through MyTableConfiguration.Handler, which receives the
            ' factory delegate and an operation name.
            aCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "CreerUnContenuSommaire")
            ' Binding attaches the command to the Session's current transaction, so the insert
            ' commits or rolls back together with SaveObjet's work.
            Session.BindToTransaction(aCommand)
            aCommand.CommandText = insertClause

            Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
            parameter.ParameterName = "idcontenusommaire"
            parameter.Value = unite.Id
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "idcontenant"
            ' IIf returns Object: an IdContenant of 0 or less becomes Nothing instead of the
            ' number, while 42 is passed as 42. The reference ids below follow the same rule.
            parameter.Value = IIf(unite.IdContenant > 0, unite.IdContenant, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "anneefinanciere"
            ' AnneeFinanciere, Quantite and the two dates are passed exactly as held on the
            ' object, with no zero-to-Nothing rule.
            parameter.Value = unite.AnneeFinanciere
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "classifdebut"
            parameter.Value = IIf(unite.IdCodeClassificationDebut > 0, unite.IdCodeClassificationDebut, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "classiffin"
            parameter.Value = IIf(unite.IdCodeClassificationFin > 0, unite.IdCodeClassificationFin, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "idseriededossiers"
            parameter.Value = IIf(unite.IdSerieDeDossiers > 0, unite.IdSerieDeDossiers, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "support"
            parameter.Value = IIf(unite.IdSupport > 0, unite.IdSupport, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "regle"
            parameter.Value = IIf(unite.IdRegle > 0, unite.IdRegle, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "quantite"
            parameter.Value = unite.Quantite
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "dateouverture"
            parameter.Value = unite.DateOuverture
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "datefermeture"
            parameter.Value = unite.DateFermeture
            aCommand.Parameters.Add(parameter)

            ' The affected-row count returned by ExecuteNonQuery is discarded.
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "CreerUnContenuSommaire ")

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' A rollback happens only for a transaction this method began; the original exception
            ' is kept as the inner exception of the DALException.
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'CreerUnContenuSommaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CreerUnContenuSommaire") + ex.Message, ex)
        Finally
            ' The command is disposed on both the success path and the failure path.
            If (aCommand IsNot Nothing) Then
                aCommand.Dispose()
                aCommand = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Updates the objet part through UpdateObjet and then the content row, following the same
    ''' transaction-ownership rule as CreerUnContenuSommaire.
    ''' </summary>
    Public Sub MettreAJourUnContenuSommaire(ByVal unite As ContenuSommaire) Implements GED.DAL.IContenuSommaireDAL.MettreAJourUnContenuSommaire
        Dim shouldCommit As Boolean
        Dim aCommand As System.Data.IDbCommand = Nothing
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            shouldCommit = True
            Session.BeginTransaction()
        End If
        Try

            ' This call sits inside the Try, so its failure also rolls back a transaction this
            ' method owns.
            Me.UpdateObjet(unite, True, True)

            aCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAJourUnContenuSommaire")
            Session.BindToTransaction(aCommand)
            aCommand.CommandText = updateClause

            ' Parameters follow the placeholder order of updateClause: the SET values first, then
            ' the id used by the WHERE clause.
            Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
            parameter.ParameterName = "idcontenant"
            ' A non-positive IdContenant writes Nothing, the same mapping as on insert, so create
            ' and update store these references alike.
            parameter.Value = IIf(unite.IdContenant > 0, unite.IdContenant, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "anneefinanciere"
            parameter.Value = unite.AnneeFinanciere
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "classifdebut"
            parameter.Value = IIf(unite.IdCodeClassificationDebut > 0, unite.IdCodeClassificationDebut, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "classiffin"
            parameter.Value = IIf(unite.IdCodeClassificationFin > 0, unite.IdCodeClassificationFin, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "idseriededossiers"
            parameter.Value = IIf(unite.IdSerieDeDossiers > 0, unite.IdSerieDeDossiers, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "support"
            parameter.Value = IIf(unite.IdSupport > 0, unite.IdSupport, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "regle"
            parameter.Value = IIf(unite.IdRegle > 0, unite.IdRegle, Nothing)
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "quantite"
            parameter.Value = unite.Quantite
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "dateouverture"
            parameter.Value = unite.DateOuverture
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "datefermeture"
            parameter.Value = unite.DateFermeture
            aCommand.Parameters.Add(parameter)

            parameter = aCommand.CreateParameter()
            parameter.ParameterName = "idcontenusommaire"
            parameter.Value = unite.Id
            aCommand.Parameters.Add(parameter)

            ' The row count is not checked here, so an id that matches no row produces no error at
            ' this point.
            MyTableConfiguration.Handler(Of Integer)(AddressOf aCommand.ExecuteNonQuery, "MettreAJourUnContenuSommaire ")

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUnContenuSommaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUnContenuSommaire") + ex.Message, ex)
        Finally
            If (aCommand IsNot Nothing) Then
                aCommand.Dispose()
                aCommand = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no live row has this id. loadAllInfos decides whether ObtenirItems also
    ''' fills the objet fields and the unit code.
    ''' </summary>
    Public Function ObtenirUnContenuSommaire(ByVal id As Long, ByVal loadAllInfos As Boolean) As ContenuSommaire Implements GED.DAL.IContenuSommaireDAL.ObtenirUnContenuSommaire
        Dim obj As ContenuSommaire = Nothing
        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirUnContenuSommaire")
        Session.BindToTransaction(aCommand)
        ' In SQL a NULL Supprime fails both "<> 'O'" and "= 'O'", so such rows are returned
        ' neither here nor by the deleted-item queries.
        aCommand.CommandText = Me.selectClause + ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENUSOMMAIRE = :idcontenusommaire "

        Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
        parameter.ParameterName = "idcontenusommaire"
        parameter.Value = id
        aCommand.Parameters.Add(parameter)

        ' ObtenirItems executes the command and disposes it in its Finally; only the first row
        ' returned is kept.
        Dim contenusommaireList As SortableBindingList(Of ContenuSommaire) = ObtenirItems(aCommand, loadAllInfos)
        If (contenusommaireList.Count > 0) Then
            obj = contenusommaireList(0)
        End If

        If (aCommand IsNot Nothing) Then
            aCommand.Dispose()
            aCommand = Nothing
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Same lookup as ObtenirUnContenuSommaire, but it matches only rows whose objet is marked
    ''' Supprime = 'O', and it always loads the full information.
    ''' </summary>
    Public Function ObtenirUnContenuSommaireSupprime(ByVal id As Long) As ContenuSommaire Implements GED.DAL.IContenuSommaireDAL.ObtenirUnContenuSommaireSupprime
        Dim obj As ContenuSommaire = Nothing
        Dim aCommand As System.Data.IDbCommand = MyTableConfiguration.Handler(Of System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirUnContenuSommaireSupprime")
        Session.BindToTransaction(aCommand)
        aCommand.CommandText = Me.selectClause + ", objet WHERE idcontenusommaire = objet.id AND Supprime = 'O' AND IDCONTENUSOMMAIRE = :idcontenusommaire "

        Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
        parameter.ParameterName = "idcontenusommaire"
        parameter.Value = id
        aCommand.Parameters.Add(parameter)

        Dim contenusommaireList As SortableBindingList(Of ContenuSommaire) = ObtenirItems(aCommand, True)
        If (contenusommaireList.Count > 0) Then
            obj = contenusommaireList(0)
        End If

        If (aCommand IsNot Nothing) Then
            aCommand.Dispose()
            aCommand = Nothing
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Soft-deletes through the base DeleteObjet and opens no transaction of its own.
    ''' </summary>
    Public Sub SupprimerUnContenuSommaire(ByVal obj As GEDObjet) Implements GED.DAL.IContenuSommaireDAL.SupprimerUnContenuSommaire
        Try
            Me.DeleteObjet(obj)
        Catch aex As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenuSommaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUnContenuSommaire") + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Supprimer un contenu et ses relations
    ''' </summary>
    ''' <param name="obj">the object to delete</param>
    Public Sub SupprimerUnContenuSommairePermanently(ByVal obj As GEDObjet) Implements GED.DAL.IContenuSommaireDAL.SupprimerUnContenuSommairePermanently
        ' The order is circulations first, then the first ObjetRef, then the object itself. The
        ' whole sequence runs in one transaction when this method owns it, so a failure part-way
        ' leaves nothing deleted.
        Dim shouldCommit As Boolean
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            shouldCommit = True
            Session.BeginTransaction()
        End If
        Try
            ' Delete circulations
            Dim contexteCirculation As CirculationContexte = New CirculationContexte()
            ' Circulations are read and deleted through Session, so they share its
            ' transaction.
            contexteCirculation.Init(CType(GEDEntite.DALFactory.GetDAL(Me.Session, "ContenuSommaireCirculation"), GALMEZA.Weldarex.AlroTo.GED.DAL.ICirculationDAL))
            ' Circulations are read by the object's id and then deleted one at a time by their own
            ' id; an empty list skips the loop.
            Dim listeCirculation As List(Of Circulation) = contexteCirculation.ObtenirListCirculationBy(obj.Id)
            For Each uneCirculation As Circulation In listeCirculation
                contexteCirculation.SupprimerUneCirculationId(uneCirculation.Id)
            Next

            ' Delete ObjetRef
            Dim objetRefs As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.Id)
            ' Only the first ObjetRef returned for obj.Id is deleted. A Nothing or empty list, or
            ' a Nothing first element, skips this step.
            If Not objetRefs Is Nothing AndAlso objetRefs.Count > 0 Then
                Dim premierObjetRef As ObjetRef = objetRefs(0)
                If Not premierObjetRef Is Nothing Then
                    premierObjetRef.Delete(Me.Session)
                End If
            End If

            ' Delete object
            Me.DeleteObjetPermanently(obj)

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenuSommairePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUnContenuSommairePermanently") + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike SupprimerUnContenuSommaire, this method wraps every exception, including a
    ''' DALException, in a new DALException.
    ''' </summary>
    Public Sub RestaurerUnContenuSommaire(ByVal obj As GEDObjet) Implements GED.DAL.IContenuSommaireDAL.RestaurerUnContenuSommaire
        Try
            Me.RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestaurerUnContenuSommaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestaurerUnContenuSommaire") + ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Runs the given reader command and builds one ContenuSommaire per row, taking ownership of
    ''' the command: it disposes the command in Finally, so callers must not reuse it.
    ''' </summary>
    Protected Function ObtenirItems(ByVal acommand As System.Data.IDbCommand, ByVal loadAllInfos As Boolean) As SortableBindingList(Of ContenuSommaire)
        Dim reader As System.Data.IDataReader = Nothing
        Dim liste As New SortableBindingList(Of ContenuSommaire)()
        Try
            reader = acommand.ExecuteReader()
            With reader
                While reader.Read()

                    Dim obj As ContenuSommaire = New ContenuSommaire
                    ' Column 0 is read without a null check, so the id column must never be NULL.
                    obj.Id = reader.GetInt64(0)

                    ' A NULL column leaves the property at its value on a new ContenuSommaire;
                    ' columns 1 to 10 follow selectClause order.
                    If Not .IsDBNull(1) Then obj.IdContenant = .GetInt64(1)
                    ' AnneeFinanciere is the only text column, and it passes through
                    ' BaseDAL.EncodeString before it is stored.
                    If Not .IsDBNull(2) Then obj.AnneeFinanciere = BaseDAL.EncodeString(.GetString(2))
                    If Not .IsDBNull(3) Then obj.IdCodeClassificationDebut = .GetInt64(3)
                    If Not .IsDBNull(4) Then obj.IdCodeClassificationFin = .GetInt64(4)
                    If Not .IsDBNull(5) Then obj.IdSerieDeDossiers = .GetInt64(5)
                    If Not .IsDBNull(6) Then obj.IdSupport = .GetInt64(6)
                    If Not .IsDBNull(7) Then obj.IdRegle = .GetInt64(7)
                    ' Quantite is read as a 32-bit integer, while every id column is read as
                    ' 64-bit.
                    If Not .IsDBNull(8) Then obj.Quantite = .GetInt32(8)
                    If Not .IsDBNull(9) Then obj.DateOuverture = .GetDateTime(9)
                    If Not .IsDBNull(10) Then obj.DateFermeture = .GetDateTime(10)

                    If loadAllInfos Then
                        ' FetchObjet is called for every row, so loadAllInfos adds per-row work.
                        ' The unit code is looked up only when FetchObjet leaves a nonzero
                        ' IdUniteAdministrative.
                        Me.FetchObjet(obj)
                        If (obj.IdUniteAdministrative <> 0) Then
                            obj.CodeUniteAdministrative = UniteAdministrative.GetUniteAdministrative(Me.Session, obj.IdUniteAdministrative).Code
                        End If
                    End If
                    liste.Add(obj)
                End While
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", ex)
            ' The message here is just "ObtenirItems" rather than ERRORMESSAGE; callers see the
            ' provider error only as the inner exception.
            Throw New DALException("ObtenirItems", ex)
        Finally
            ' The reader is closed only when it is still open, and the command passed in is
            ' disposed whether or not reading succeeded.
            If reader IsNot Nothing AndAlso (Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If
            If acommand IsNot Nothing Then
                acommand.Dispose()
            End If
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Returns the live items of one container, ordered by objet.titre and restricted by the
    ''' unit-security filter.
    ''' </summary>
    Public Function GetListeContenuSommaireParContenant(ByVal idContenant As Long, ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of ContenuSommaire) Implements GED.DAL.IContenuSommaireDAL.GetListeContenuSommaireParContenant
        Dim unitAdmSecurityString As String = String.Empty
        ' When the grant list is empty, no security clause is added, and every live item of the
        ' container is returned whatever its unit or confidentiality level.
        If (securUnitAdmGrantReadList.Count > 0) Then
            unitAdmSecurityString = FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If

        Dim aCommand As Global.System.Data.IDbCommand = MyTableConfiguration.Handler(Of Global.System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(aCommand)
        ' unitAdmSecurityString is either empty or begins with " AND (", so it can sit between the
        ' container filter and ORDER BY.
        aCommand.CommandText = Me.selectClause + ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENANT = :idcontenant " & unitAdmSecurityString & " Order by objet.titre "

        Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
        parameter.ParameterName = "idcontenant"
        parameter.Value = idContenant
        aCommand.Parameters.Add(parameter)

        Return Me.ObtenirItems(aCommand, True)
    End Function

    ''' <summary>
    ''' Example: grant [5, 0, 7], units [5] and levels [2] give " AND (objet.IDUNITEADMINISTRATIVE
    ''' IS NULL OR (objet.IDUNITEADMINISTRATIVE=5 AND (objet.CONFIDENTIALITYLEVEL IS NULL OR
    ''' objet.CONFIDENTIALITYLEVEL &lt;=2)) OR (objet.IDUNITEADMINISTRATIVE=7))". Objects with no
    ''' unit always pass.
    ''' </summary>
    Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long)) As String
        Dim unitAdmSecurityString As New StringBuilder
        Dim indexOfUnitAdm As Integer
        Dim confLvlInt As Integer
        Dim confidentialityLevelCount As Integer = confidentialityLevelList.Count

        unitAdmSecurityString.Append(" AND (objet.IDUNITEADMINISTRATIVE IS NULL")
        For Each securUnitAdmGrantRead As Long In securUnitAdmGrantReadList
            ' A zero unit id is skipped and adds no OR branch.
            If (securUnitAdmGrantRead <> 0) Then
                unitAdmSecurityString.Append(" OR (objet.IDUNITEADMINISTRATIVE=" & securUnitAdmGrantRead.ToString)
                ' With an empty level list, no granted unit gets a confidentiality condition, so
                ' each OR branch matches on the unit alone.
                If (confidentialityLevelCount > 0) Then
                    confLvlInt = -1
                    ' securUnitAdmList and confidentialityLevelList are parallel: the level at
                    ' index i applies to the unit at index i, so the level list must be at least
                    ' as long as any matched index.
                    indexOfUnitAdm = securUnitAdmList.IndexOf(securUnitAdmGrantRead)
                    If (indexOfUnitAdm > -1) Then
                        confLvlInt = confidentialityLevelList(indexOfUnitAdm)
                    End If
                    ' confLvlInt stays -1 when the unit is absent from securUnitAdmList, and that
                    ' unit then matches at any confidentiality level.
                    If (confLvlInt > -1) Then
                        unitAdmSecurityString.Append(" AND (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL <=" & confLvlInt.ToString & ")")
                    End If
                End If
                unitAdmSecurityString.Append(")")
            End If
        Next
        ' This closes the parenthesis opened by " AND (" so the OR branches stay grouped under the
        ' AND.
        unitAdmSecurityString.Append(")")
        Return unitAdmSecurityString.ToString
    End Function

    ''' <summary>
    ''' Soft-deleted items of one container, with no security filter and no ordering; full
    ''' information is always loaded.
    ''' </summary>
    Public Function GetListeContenuSommaireParContenantSupprime(ByVal idContenant As Long) As SortableBindingList(Of ContenuSommaire) Implements GED.DAL.IContenuSommaireDAL.GetListeContenuSommaireParContenantSupprime
        Dim aCommand As Global.System.Data.IDbCommand = MyTableConfiguration.Handler(Of Global.System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(aCommand)
        aCommand.CommandText = Me.selectClause + ", objet WHERE idcontenusommaire = objet.id AND Supprime = 'O' AND IDCONTENANT = :idcontenant "

        Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
        parameter.ParameterName = "idcontenant"
        parameter.Value = idContenant
        aCommand.Parameters.Add(parameter)

        Return Me.ObtenirItems(aCommand, True)
    End Function


    ''' <summary>
    ''' Counts the live items of one container with the same join and Supprime rule as
    ''' GetListeContenuSommaireParContenant, but without its security filter.
    ''' </summary>
    Public Function ObtenirNbrContenuSommaireParContenant(ByVal idContenant As Long) As Long Implements GED.DAL.IContenuSommaireDAL.ObtenirNbrContenuSommaireParContenant
        Dim aCommand As Global.System.Data.IDbCommand = MyTableConfiguration.Handler(Of Global.System.Data.IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Session.BindToTransaction(aCommand)

        Dim resultCount As Long = 0
        ' Appending ", objet WHERE ..." to selectCountClause makes the FROM list
        ' "SYGID_CONTENUSOMMAIRE, objet".
        aCommand.CommandText = Me.selectCountClause + ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENANT = :idcontenant "
        Session.BindToTransaction(aCommand)

        Dim parameter As System.Data.IDataParameter = aCommand.CreateParameter()
        parameter.ParameterName = "idcontenant"
        parameter.Value = idContenant
        aCommand.Parameters.Add(parameter)

        Try
            ' A scalar whose text does not parse as a Long yields 0. There is no Catch, so
            ' provider exceptions reach the caller unwrapped rather than as a DALException.
            If Not Long.TryParse(aCommand.ExecuteScalar().ToString, resultCount) Then
                resultCount = 0
            End If
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
                aCommand = Nothing
            End If
        End Try

        Return resultCount
    End Function

    ''' <summary>
    ''' Returns False when a content row still references the code as its start or end
    ''' classification. In that case the ByRef outputs describe the blocking object and the code;
    ''' otherwise both stay empty.
    ''' </summary>
    Public Function CanDeleteClassificationCode(ByVal idCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean Implements GED.DAL.IContenuSommaireDAL.CanDeleteClassificationCode
        Dim canDelete As Boolean = True
        Dim aCommand As OracleCommand = Nothing
        Dim result As Long = 0
        objTitle = String.Empty
        codeTitle = String.Empty

        Try
            ' The command is created on DataSourceConnection, so this method needs
            ' Session.Connection to be an OracleConnection.
            aCommand = OracleCommon.CreateOracleTextCommand("SELECT IDCONTENUSOMMAIRE AS idobj FROM SYGID_CONTENUSOMMAIRE WHERE CLASSIFICATIONDEBUT = :idCode OR CLASSIFICATIONFIN = :idCode AND ROWNUM = 1", DataSourceConnection)
            Session.BindToTransaction(aCommand)
            OracleCommon.AddParamToCommand(aCommand, "idCode", OracleDbType.Int64, idCode)
            result = CType(aCommand.ExecuteScalar(), Long)
            ' For blocking object 123 titled "Boîte", objTitle becomes "Boîte(123)" and codeTitle
            ' becomes the classification's Code.
            If (result > 0) Then
                canDelete = False
                objTitle = ObjetSysteme.GetObjet(result, Me.Session).Titre & "(" & ObjetSysteme.GetObjet(result, Me.Session).Id.ToString & ")"
                codeTitle = CodeClassification.GetCodeClassification(Me.Session, idCode).Code
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteClassificationCode'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteClassificationCode") + ex.Message, ex)
        Finally
            If aCommand IsNot Nothing Then
                aCommand.Dispose()
                aCommand = Nothing
            End If
        End Try

        Return canDelete
    End Function

#End Region

#Region "Private Properties"
    ''' <summary>
    ''' CType on Session.Connection throws InvalidCastException when the session's connection is not
    ''' an OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region

End Class
