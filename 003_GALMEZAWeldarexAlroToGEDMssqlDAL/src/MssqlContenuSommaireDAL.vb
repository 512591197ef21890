' Reads and writes summary-content records in the SYGID_CONTENUSOMMAIRE table of a SQL Server
' database, each joined to a base row in the objet table through IDCONTENUSOMMAIRE = objet.id.
' Create, update and permanent delete first work on the base object through inherited methods,
' then run this table's own SQL, inside the session transaction or one they open and close
' themselves. Every read builds a parameterised command and hands it to ObtenirItems, which maps
' each row to a ContenuSommaire and, when asked, loads the base object data as well. Dates older
' than 1753 are stored shifted 7000 years forward and shifted back on read. Failures are logged
' and rethrown as DALException with the command name in the message.
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Implémentation Mssql de la couche d'accès aux données concernant les contenus sommaires
''' </summary>

Public Class MssqlContenuSommaireDAL
    Inherits MssqlObjetDAL
    Implements IContenuSommaireDAL

#Region "Constantes"

    ''' <summary>
    ''' Erreur lors de l'exécution d'une requête SQL suivant le scénario décrit ci-dessous
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "Membres privés"

    ''' <summary>
    ''' Shared by every instance of the class, so all of them write to the same logger.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' Clause Select de base
    ''' </summary>
    Private selectClause As String = "SELECT IDCONTENUSOMMAIRE, IDCONTENANT, ANNEEFINANCIERE, " &
        "CLASSIFICATIONDEBUT, CLASSIFICATIONFIN, IDSERIEDEDOSSIERS, " &
        "SUPPORT, REGLE, QUANTITE, DATEOUVERTURE, DATEFERMETURE " &
        "FROM SYGID_CONTENUSOMMAIRE "

    ''' <summary>
    ''' Clause Insert de base
    ''' </summary>
    Private insertClause As String = "INSERT INTO SYGID_CONTENUSOMMAIRE " &
                    "(IDCONTENUSOMMAIRE, IDCONTENANT, ANNEEFINANCIERE, " &
                    "CLASSIFICATIONDEBUT, CLASSIFICATIONFIN, IDSERIEDEDOSSIERS, " &
                    "SUPPORT, REGLE, QUANTITE, DATEOUVERTURE, DATEFERMETURE) " &
                    "VALUES (@idcontenusommaire, @idcontenant, @anneefinanciere, " &
                    "@classifdebut, @classiffin , @idseriededossiers, " &
                    "@support, @regle, @quantite, @dateouverture, @datefermeture)"

    ''' <summary>
    ''' Clause Update de base
    ''' </summary>
    Private updateClause As String = "update SYGID_CONTENUSOMMAIRE set " &
                    "IDCONTENANT = @idcontenant, " &
                    "ANNEEFINANCIERE = @anneefinanciere, " &
                    "CLASSIFICATIONDEBUT = @classifdebut, " &
                    "CLASSIFICATIONFIN  = @classiffin, " &
                    "IDSERIEDEDOSSIERS = @idseriededossiers, " &
                    "SUPPORT = @support, " &
                    "REGLE = @regle, " &
                    "QUANTITE = @quantite, " &
                    "DATEOUVERTURE = @dateouverture, " &
                    "DATEFERMETURE = @datefermeture " &
                    "WHERE IDCONTENUSOMMAIRE = @idcontenusommaire"

    ''' <summary>
    ''' Clause Count de base
    ''' </summary>
    Private selectCountClause As String = "SELECT COUNT(*) FROM SYGID_CONTENUSOMMAIRE"
#End Region

#Region "Requetes SQL"

    ''' <summary>
    ''' Crée un contenu sommaire dans la base de données
    ''' </summary>
    ''' <param name="unite">Contenu sommaire à créer</param>
    Public Sub CreerUnContenuSommaire(ByVal unite As ContenuSommaire) Implements IContenuSommaireDAL.CreerUnContenuSommaire
        ' Set to True only when this method opens the transaction itself, so that commit and
        ' rollback below touch only a transaction it owns; when a caller already has one open, the
        ' flag stays False and the caller decides the outcome.
        Dim transactionExists As Boolean
        Dim icmd As IDbCommand = Nothing

        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            transactionExists = True
            Me.Session.BeginTransaction()
        End If

        Try
            'Appel de la fonction de sauvegarde de l'objet
            Me.SaveObjet(unite)
            ' The command is built only after SaveObjet has run, so the base object row is written
            ' first and unite.ID is read after that call; the reads join on objet.id, so a row
            ' here is only returned when its base row exists.
            icmd = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "CreerUnContenuSommaire")
            icmd.CommandText = Me.insertClause
            ' Enlists the command in the session transaction so that the insert commits or rolls
            ' back together with the SaveObjet work.
            Me.Session.BindToTransaction(icmd)
            Dim ptr As IDataParameter

            'Clé primaire de l'unité
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "idcontenusommaire"
            ptr.Value = unite.ID
            icmd.Parameters.Add(ptr)

            'Identifiant du sous-ensemble contenant le contenu sommaire.
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "idcontenant"
            ' Identifiers of zero or less mean no link and are written as NULL; the same rule
            ' applies to the classification, series, support and rule identifiers below.
            ptr.Value = IIf(unite.IdContenant > 0, unite.IdContenant, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'L'année financière relative au contenu sommaire.
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "anneefinanciere"
            ' In Visual Basic a string compared with Nothing also matches an empty string, so both
            ' an empty and a missing financial year are written as NULL.
            ptr.Value = IIf(unite.AnneeFinanciere <> Nothing, unite.AnneeFinanciere, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Identifiant DU CODE DE CLASSEMENT DEBUT
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "classifdebut"
            ptr.Value = IIf(unite.IdCodeClassificationDebut > 0, unite.IdCodeClassificationDebut, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Identifiant DU CODE DE CLASSEMENT FIN
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "classiffin"
            ptr.Value = IIf(unite.IdCodeClassificationFin > 0, unite.IdCodeClassificationFin, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Identifiant de la série de dossiers.

            ptr = icmd.CreateParameter()
            ptr.ParameterName = "idseriededossiers"
            ptr.Value = IIf(unite.IdSerieDeDossiers > 0, unite.IdSerieDeDossiers, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'lié a la table SYGID_TYPESUPPORT
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "support"
            ptr.Value = IIf(unite.IdSupport > 0, unite.IdSupport, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'lié a la table de regle
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "regle"
            ptr.Value = IIf(unite.IdRegle > 0, unite.IdRegle, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Quantité
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "quantite"
            ' The quantity is always written, even when zero.
            ptr.Value = unite.Quantite
            icmd.Parameters.Add(ptr)

            'Date d'ouverture
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "dateouverture"
            ' Nothing here is the default DateTime, 0001-01-01 00:00:00, which is stored as NULL
            ' rather than as a date.
            If unite.DateOuverture = Nothing Then
                ptr.Value = DBNull.Value
            Else
                'manage min date value
                If (unite.DateOuverture.Year < 1753) Then
                    ' Years below 1753, the lower limit of the SQL Server datetime type, are moved
                    ' forward 7000 years: 1500-06-01 is stored as 8500-06-01, and ObtenirItems
                    ' subtracts 7000 again because the stored year is above 7000.
                    ptr.Value = unite.DateOuverture.AddYears(7000)
                Else
                    ptr.Value = unite.DateOuverture
                End If
            End If
            icmd.Parameters.Add(ptr)

            'Date de fermeture
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "datefermeture"
            If unite.DateFermeture = Nothing Then
                ptr.Value = DBNull.Value
            Else
                'manage min date value
                If (unite.DateFermeture.Year < 1753) Then
                    ' Same 7000-year shift as the opening date, undone in ObtenirItems.
                    ptr.Value = unite.DateFermeture.AddYears(7000)
                Else
                    ptr.Value = unite.DateFermeture
                End If
            End If
            icmd.Parameters.Add(ptr)


            ' The insert runs through MyTableConfiguration.Handler with the operation name as its
            ' label, as the command creation does.
            MyTableConfiguration.Handler(Function() icmd.ExecuteNonQuery, "CreerUnContenuSommaire ")

            If transactionExists Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Only a transaction opened by this method is rolled back; with an outer transaction
            ' the exception is still rethrown so the caller can roll back.
            If transactionExists Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'CreerUnContenuSommaire'", ex)

            ' The wrapped message is ERRORMESSAGE with the command name filled in, followed by the
            ' original exception text; the original stays attached as the inner exception.
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CreerUnContenuSommaire") & ex.Message, ex)
        Finally
            ' Runs on success and on failure, so the command is released even when the insert
            ' throws.
            If (icmd IsNot Nothing) Then
                icmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Met à jour une unité de base de données
    ''' </summary>
    ''' <param name="unite"><c>ContenuSommaire</c> à modifier</param>
    Public Sub MettreAJourUnContenuSommaire(ByVal unite As ContenuSommaire) Implements IContenuSommaireDAL.MettreAJourUnContenuSommaire
        Dim transactionExists As Boolean
        Dim icmd As IDbCommand = Nothing

        ' Same transaction ownership rule as in CreerUnContenuSommaire: only a transaction begun
        ' here is committed or rolled back here.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            transactionExists = True
            Me.Session.BeginTransaction()
        End If

        Try
            'Appel de la fonction de sauvegarde de l'objet
            Me.UpdateObjet(unite, True, True)

            ' UpdateObjet has already updated the base object inside the same transaction before
            ' this table's row is changed.
            icmd = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "MettreAJourUnContenuSommaire")
            icmd.CommandText = Me.updateClause
            Me.Session.BindToTransaction(icmd)

            Dim ptr As IDataParameter

            'Identifiant du sous-ensemble contenant le contenu sommaire.
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "idcontenant"
            ptr.Value = IIf(unite.IdContenant > 0, unite.IdContenant, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'L'année financière relative au contenu sommaire.
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "anneefinanciere"
            ' Unlike the insert, a missing financial year is written here as an empty string, and
            ' an empty string is written as is, not turned into NULL.
            If unite.AnneeFinanciere Is Nothing Then
                ptr.Value = ""
            Else
                ptr.Value = unite.AnneeFinanciere
            End If
            icmd.Parameters.Add(ptr)

            'Identifiant DU CODE DE CLASSEMENT DEBUT
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "classifdebut"
            ptr.Value = IIf(unite.IdCodeClassificationDebut > 0, unite.IdCodeClassificationDebut, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Identifiant DU CODE DE CLASSEMENT FIN
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "classiffin"
            ptr.Value = IIf(unite.IdCodeClassificationFin > 0, unite.IdCodeClassificationFin, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Identifiant de la série de dossiers.
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "idseriededossiers"
            ptr.Value = IIf(unite.IdSerieDeDossiers > 0, unite.IdSerieDeDossiers, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'lié a la table SYGID_TYPESUPPORT
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "support"
            ptr.Value = IIf(unite.IdSupport > 0, unite.IdSupport, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'lié a la table de regle
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "regle"
            ptr.Value = IIf(unite.IdRegle > 0, unite.IdRegle, DBNull.Value)
            icmd.Parameters.Add(ptr)

            'Quantité
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "quantite"
            ptr.Value = unite.Quantite
            icmd.Parameters.Add(ptr)

            'Date d'ouverture
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "dateouverture"
            If unite.DateOuverture = Nothing Then
                ptr.Value = DBNull.Value
            Else
                'manage min date value
                If (unite.DateOuverture.Year < 1753) Then
                    ptr.Value = unite.DateOuverture.AddYears(7000)
                Else
                    ptr.Value = unite.DateOuverture
                End If
            End If
            icmd.Parameters.Add(ptr)

            'Date de fermeture
            ptr = icmd.CreateParameter()
            ptr.ParameterName = "datefermeture"
            If unite.DateFermeture = Nothing Then
                ptr.Value = DBNull.Value
            Else
                'manage min date value
                If (unite.DateFermeture.Year < 1753) Then
                    ptr.Value = unite.DateFermeture.AddYears(7000)
                Else
                    ptr.Value = unite.DateFermeture
                End If
            End If
            icmd.Parameters.Add(ptr)


            ptr = icmd.CreateParameter()
            ' The primary key is added last, and it matches the WHERE clause because the
            ' parameters are bound by name, not by position.
            ptr.ParameterName = "idcontenusommaire"
            ptr.Value = unite.ID
            icmd.Parameters.Add(ptr)


            ' When no row has this identifier, the update changes nothing and raises no error.
            MyTableConfiguration.Handler(Function() icmd.ExecuteNonQuery, "MettreAJourUnContenuSommaire ")
            If (transactionExists) Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (transactionExists) Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUnContenuSommaire'", ex)

            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "MettreAJourUnContenuSommaire") & ex.Message, ex)
        Finally
            If (icmd IsNot Nothing) Then
                icmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Obtient un contenu sommaire
    ''' </summary>
    ''' <param name="id">Identifiant du contenu sommaire</param>
    ''' <param name="loadAllInfos">Spécifie si l'on doit charger toutes les informations de la notice du
    ''' contenu sommaire ou simplement les informations de base</param>
    Public Function ObtenirUnContenuSommaire(ByVal id As Int64, ByVal loadAllInfos As Boolean) As ContenuSommaire Implements IContenuSommaireDAL.ObtenirUnContenuSommaire
        Dim unContenuSommaire As ContenuSommaire = Nothing

        Dim icmd As IDbCommand = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "ObtenirUnContenuSommaire")
        ' The comma join with objet adds the base object columns to the filter; Supprime <> 'O'
        ' leaves out soft-deleted records.
        icmd.CommandText = Me.selectClause & ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENUSOMMAIRE = @idcontenusommaire "
        Me.Session.BindToTransaction(icmd)

        Dim ptr As IDataParameter

        'Clé primaire du contenu sommaire
        ptr = icmd.CreateParameter()
        ptr.ParameterName = "idcontenusommaire"
        ptr.Value = id
        icmd.Parameters.Add(ptr)


        ' ObtenirItems runs the command; the identifier is the primary key, so at most one row is
        ' expected and the first one, if any, is returned, otherwise Nothing.
        Dim items As SortableBindingList(Of ContenuSommaire) = Me.ObtenirItems(icmd, loadAllInfos)
        If items.Count > 0 Then
            unContenuSommaire = items(0)
        End If

        ' ObtenirItems already disposes the command in its Finally block, so this is a second
        ' Dispose call on it.
        If (icmd IsNot Nothing) Then
            icmd.Dispose()
        End If

        Return unContenuSommaire
    End Function

    ''' <summary>
    ''' Counterpart of ObtenirUnContenuSommaire that finds only soft-deleted records (Supprime =
    ''' 'O') and always loads the full base object data; returns Nothing when the identifier is not
    ''' a deleted record.
    ''' </summary>
    Public Function ObtenirUnContenuSommaireSupprime(ByVal id As Int64) As ContenuSommaire Implements IContenuSommaireDAL.ObtenirUnContenuSommaireSupprime
        Dim unContenuSommaire As ContenuSommaire = Nothing

        Dim icmd As IDbCommand = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "ObtenirUnContenuSommaireSupprime")
        icmd.CommandText = Me.selectClause & ", objet WHERE idcontenusommaire = objet.id AND Supprime = 'O' AND IDCONTENUSOMMAIRE = @idcontenusommaire "
        Me.Session.BindToTransaction(icmd)

        Dim ptr As IDataParameter

        'Clé primaire du contenu sommaire
        ptr = icmd.CreateParameter()
        ptr.ParameterName = "idcontenusommaire"
        ptr.Value = id
        icmd.Parameters.Add(ptr)


        Dim items As SortableBindingList(Of ContenuSommaire) = Me.ObtenirItems(icmd, True)
        If items.Count > 0 Then
            unContenuSommaire = items(0)
        End If

        If (icmd IsNot Nothing) Then
            icmd.Dispose()
        End If

        Return unContenuSommaire
    End Function


    ''' <summary>
    ''' Supprime un  <c>ContenuSommaire</c>
    ''' </summary>
    ''' <param name="obj">Objet à supprimer</param>
    Public Sub SupprimerUnContenuSommaire(ByVal obj As GEDObjet) Implements IContenuSommaireDAL.SupprimerUnContenuSommaire
        ' Removes only through the inherited DeleteObjet and opens no transaction of its own.
        Try

            'Appel de la fonction de gestion de la suppression des objets
            Me.DeleteObjet(obj)

        Catch ex As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException
            ' A DALException from DeleteObjet is rethrown unchanged so that it is not wrapped
            ' twice; any other exception is logged and wrapped below.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenuSommaire'", ex)

            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SupprimerUnContenuSommaire") & ex.Message, ex)
        End Try
    End Sub



    ''' <summary>
    ''' Supprime un  <c>ContenuSommaire</c>
    ''' </summary>
    ''' <param name="obj">Objet à supprimer</param>
    Public Sub SupprimerUnContenuSommairePermanently(ByVal obj As GEDObjet) Implements IContenuSommaireDAL.SupprimerUnContenuSommairePermanently
        Dim transactionExists As Boolean
        ' Same ownership rule as in the other write methods: commit or rollback happens here only
        ' when this method started the transaction.
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            transactionExists = True
            Me.Session.BeginTransaction()
        End If
        Dim cc As CirculationContexte
        Try
            cc = New CirculationContexte
            ' Circulation records are removed first, through the current session, so they
            ' share its transaction.
            cc.Init(CType(GEDEntite.DALFactory.GetDAL(Me.Session, "ContenuSommaireCirculation"), ICirculationDAL))
            ' Every circulation tied to this object identifier is read and removed one by one,
            ' before the object itself, so no circulation is left pointing at a deleted record.
            Dim circulationList As List(Of Circulation) = cc.ObtenirListCirculationBy(obj.ID)
            For Each aCirculation As Circulation In circulationList
                cc.SupprimerUneCirculationId(aCirculation.Id)
            Next

            Dim rawRefContenuSommaire As ObjetRefList
            ' Reads the object references where this object is in first position; only the first
            ' reference returned is deleted, and an empty or missing list skips this step.
            rawRefContenuSommaire = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)

            If rawRefContenuSommaire IsNot Nothing AndAlso rawRefContenuSommaire.Count > 0 Then
                Dim refContenuSommaire As ObjetRef = rawRefContenuSommaire.Item(0)
                If refContenuSommaire IsNot Nothing Then
                    refContenuSommaire.Delete(Me.Session)
                End If
            End If


            'Appel de la fonction de gestion de la suppression des objets
            Me.DeleteObjetPermanently(obj)
            ' The base object is removed only after its circulations and reference, and everything
            ' is committed together when this method owns the transaction.
            If (transactionExists) Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (transactionExists) Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnContenuSommairePermanently'", ex)

            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SupprimerUnContenuSommairePermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restaure un  <c>ContenuSommaire</c>
    ''' </summary>
    ''' <param name="obj">Objet à restaurer</param>
    Public Sub RestaurerUnContenuSommaire(ByVal obj As GEDObjet) Implements IContenuSommaireDAL.RestaurerUnContenuSommaire
        ' Restores through the inherited RestoreObjet with no transaction handling here; any
        ' failure is logged and wrapped in a DALException.
        Try

            'Appel de la fonction de gestion de la restauration des objets
            Me.RestoreObjet(obj)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestaurerUnContenuSommaire'", ex)

            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "RestaurerUnContenuSommaire") & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Methode utilitaire utilisée pour charger une liste d'objets de la Base de données
    ''' </summary>
    ''' <param name="acommand">Commande de récupération des données</param>
    ''' <param name="loadAllInfos">Spécifie si l'on doit charger toutes les informations de la notice du
    ''' sous-ensemble ou simplement les informations de base</param>
    ''' <returns>Liste des objets</returns>
    Protected Function ObtenirItems(ByVal acommand As IDbCommand, ByVal loadAllInfos As Boolean) As SortableBindingList(Of ContenuSommaire)
        Dim datareader As IDataReader = Nothing
        Dim unContenuSommaire As ContenuSommaire
        Dim List As SortableBindingList(Of ContenuSommaire)

        Try
            List = New SortableBindingList(Of ContenuSommaire)()
            ' The command is executed here and disposed in the Finally block, so callers must not
            ' use it after this call.
            datareader = acommand.ExecuteReader()
            With datareader
                While .Read()

                    'Récupération des données de base du contenu sommaire
                    unContenuSommaire = New ContenuSommaire()
                    'unité de conservation
                    unContenuSommaire.ID = .GetInt64(0)
                    ' The column ordinals follow the column order of selectClause (0 is
                    ' IDCONTENUSOMMAIRE, 10 is DATEFERMETURE); changing that clause means changing
                    ' these indexes. NULL columns leave the property at its default value.
                    If Not .IsDBNull(1) Then unContenuSommaire.IdContenant = .GetInt64(1)
                    ' The financial year goes through BaseDAL.EncodeString before it is assigned.
                    If Not .IsDBNull(2) Then unContenuSommaire.AnneeFinanciere = BaseDAL.EncodeString(.GetString(2))
                    If Not .IsDBNull(3) Then unContenuSommaire.IdCodeClassificationDebut = .GetInt64(3)
                    If Not .IsDBNull(4) Then unContenuSommaire.IdCodeClassificationFin = .GetInt64(4)
                    If Not .IsDBNull(5) Then unContenuSommaire.IdSerieDeDossiers = .GetInt64(5)
                    If Not .IsDBNull(6) Then unContenuSommaire.IdSupport = .GetInt64(6)
                    If Not .IsDBNull(7) Then unContenuSommaire.IdRegle = .GetInt64(7)
                    ' QUANTITE is read as a decimal and converted with Convert.ToInt32, which
                    ' rounds to the nearest integer, with halves going to the even value, so 2.5
                    ' gives 2 and 3.5 gives 4.
                    If Not .IsDBNull(8) Then unContenuSommaire.Quantite = Convert.ToInt32(.GetDecimal(8))
                    If Not .IsDBNull(9) Then unContenuSommaire.DateOuverture = .GetDateTime(9)
                    If Not .IsDBNull(10) Then unContenuSommaire.DateFermeture = .GetDateTime(10)


                    'manage min date value
                    If (unContenuSommaire.DateOuverture.Year > 7000) Then
                        unContenuSommaire.DateOuverture = unContenuSommaire.DateOuverture.AddYears(-7000)
                    End If

                    If (unContenuSommaire.DateFermeture.Year > 7000) Then
                        unContenuSommaire.DateFermeture = unContenuSommaire.DateFermeture.AddYears(-7000)
                    End If


                    ' Without loadAllInfos only the table's own columns are filled; with it,
                    ' FetchObjet loads the base object and, when the object has an administrative
                    ' unit, its unit code is fetched with one extra lookup for each row.
                    If (loadAllInfos) Then
                        'Récupération des informations relatives à l'objet souche
                        Me.FetchObjet(unContenuSommaire)

                        'Récupération des informations relatives à l'unité administrative de l'objet
                        If unContenuSommaire.IdUniteAdministrative <> 0 Then
                            unContenuSommaire.CodeUniteAdministrative = UniteAdministrative.GetUniteAdministrative(
                                Me.Session, unContenuSommaire.IdUniteAdministrative).Code
                        End If
                    End If
                    List.Add(unContenuSommaire)
                End While
            End With

            Return List
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", ex)

            ' Any read or mapping error is logged and rethrown as a DALException built with the
            ' function name and the inner exception.
            Throw New DALException("ObtenirItems", ex)
        Finally
            ' The command is disposed before the reader is closed.
            If acommand IsNot Nothing Then
                acommand.Dispose()
            End If
            If datareader IsNot Nothing AndAlso Not datareader.IsClosed Then
                datareader.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Lists the non-deleted records of a container, ordered by base object title, limited by the
    ''' administrative-unit and confidentiality rules when a read-grant list is provided.
    ''' </summary>
    Public Function GetListeContenuSommaireParContenant(ByVal idContenant As Long, ByVal securUnitAdmGrantReadList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmList As List(Of Long)) As SortableBindingList(Of ContenuSommaire) Implements IContenuSommaireDAL.GetListeContenuSommaireParContenant
        Dim unitSecurityFilter As String = String.Empty
        ' With an empty read-grant list no security condition is added, so every non-deleted
        ' record of the container is returned; the list itself must not be Nothing, or Count
        ' throws.
        If (securUnitAdmGrantReadList.Count > 0) Then
            unitSecurityFilter = FormatUnitAdmSecurityString(securUnitAdmList, confidentialityLevelList, securUnitAdmGrantReadList)
        End If
        Dim icmd As IDbCommand = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        ' The security filter is joined as SQL text; it holds only numbers produced by ToString on
        ' Long and Integer values, while the container identifier goes through a parameter.
        icmd.CommandText = Me.selectClause & ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENANT = @idcontenant " & unitSecurityFilter
        icmd.CommandText = icmd.CommandText & " Order by objet.titre "
        Me.Session.BindToTransaction(icmd)
        Dim ptr As IDataParameter
        'Identifiant du contenant
        ptr = icmd.CreateParameter()
        ptr.ParameterName = "idcontenant"
        ptr.Value = idContenant
        icmd.Parameters.Add(ptr)

        ' The full base object data is loaded for each record.
        GetListeContenuSommaireParContenant = Me.ObtenirItems(icmd, True)
    End Function
    ''' <summary>
    ''' Builds an AND clause that keeps objects with no administrative unit, plus objects of each
    ''' nonzero unit in the read-grant list, capped for each unit at the confidentiality level found
    ''' at the same index as that unit in securUnitAdmList.
    ''' </summary>
    Private Function FormatUnitAdmSecurityString(ByVal securUnitAdmList As List(Of Long), ByVal confidentialityLevelList As List(Of Integer), ByVal securUnitAdmGrantReadList As List(Of Long)) As String
        Dim securunitCountMax As Integer
        Dim unitSecurity As StringBuilder = New StringBuilder()
        Dim confidentialityLevel, index As Integer
        ' When the confidentiality list is empty, no level condition is added for any unit.
        securunitCountMax = confidentialityLevelList.Count
        ' Example: grant list {5, 0, 9}, unit list {9}, levels {2} gives " AND
        ' (objet.IDUNITEADMINISTRATIVE IS NULL OR (objet.IDUNITEADMINISTRATIVE=5) OR
        ' (objet.IDUNITEADMINISTRATIVE=9 AND (objet.CONFIDENTIALITYLEVEL IS NULL OR
        ' objet.CONFIDENTIALITYLEVEL <=2)))".
        unitSecurity.Append(" AND (objet.IDUNITEADMINISTRATIVE IS NULL")
        For Each unitId As Long In securUnitAdmGrantReadList
            ' Unit identifier 0 is skipped and adds no OR branch.
            If (unitId <> 0) Then
                unitSecurity.Append(" OR (objet.IDUNITEADMINISTRATIVE=" & unitId.ToString())
                If (securunitCountMax > 0) Then
                    confidentialityLevel = -1
                    ' securUnitAdmList and confidentialityLevelList are read as parallel lists:
                    ' the level for a unit sits at the unit's index in securUnitAdmList.
                    index = securUnitAdmList.IndexOf(unitId)
                    If (index > -1) Then
                        confidentialityLevel = confidentialityLevelList.Item(index)
                    End If
                    ' A unit absent from securUnitAdmList keeps level -1 and gets no
                    ' confidentiality cap, so all of its objects match.
                    If (confidentialityLevel > -1) Then
                        unitSecurity.Append(" AND (objet.CONFIDENTIALITYLEVEL IS NULL OR objet.CONFIDENTIALITYLEVEL <=" & confidentialityLevel.ToString() & ")")
                    End If
                End If

                ' Closes the parenthesis opened for this unit's OR branch.
                unitSecurity.Append(")")
            End If

        Next
        ' Closes the parenthesis opened after AND, so the whole list of units forms a single
        ' condition.
        unitSecurity.Append(")")
        FormatUnitAdmSecurityString = unitSecurity.ToString()
    End Function
    ''' <summary>
    ''' Retourne la liste des contenus sommaires supprimés possédés par un sous-ensemble dont l'identifiant
    ''' est passé en paramètre
    ''' </summary>
    ''' <param name="idContenant">Identifiant du sous-ensemble concerné</param>
    Public Function GetListeContenuSommaireParContenantSupprime(ByVal idContenant As Long) As SortableBindingList(Of ContenuSommaire) Implements IContenuSommaireDAL.GetListeContenuSommaireParContenantSupprime
        ' Returns only the container's soft-deleted records, with no security filter and no ORDER
        ' BY, so the row order is whatever the database returns.
        Dim icmd As IDbCommand = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        icmd.CommandText = Me.selectClause & ", objet WHERE idcontenusommaire = objet.id AND Supprime = 'O' AND IDCONTENANT = @idcontenant "
        Me.Session.BindToTransaction(icmd)

        Dim ptr As IDataParameter
        'Identifiant du contenant
        ptr = icmd.CreateParameter()
        ptr.ParameterName = "idcontenant"
        ptr.Value = idContenant
        icmd.Parameters.Add(ptr)

        Return Me.ObtenirItems(icmd, True)
    End Function
    Public Function ObtenirNbrContenuSommaireParContenant(ByVal idContenant As Long) As Long Implements IContenuSommaireDAL.ObtenirNbrContenuSommaireParContenant
        Dim icmd As IDbCommand = MyTableConfiguration.Handler(Function() Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        ' Counts the same non-deleted records that GetListeContenuSommaireParContenant reads, but
        ' without the security filter.
        icmd.CommandText = Me.selectCountClause & ", objet WHERE idcontenusommaire = objet.id AND Supprime <> 'O' AND IDCONTENANT = @idcontenant "
        Dim resultCount As Long = 0
        Me.Session.BindToTransaction(icmd)

        Dim ptr As IDataParameter
        'Identifiant du contenant
        ptr = icmd.CreateParameter()
        ptr.ParameterName = "idcontenant"
        ptr.Value = idContenant
        icmd.Parameters.Add(ptr)
        ' COUNT(*) always returns one row; the result goes through ToString and is parsed, and
        ' anything that does not parse gives 0.
        If Not Long.TryParse(icmd.ExecuteScalar().ToString(), resultCount) Then
            resultCount = 0
        End If

        If icmd IsNot Nothing Then
            icmd.Dispose()
        End If
        Return resultCount
    End Function

    ''' <summary>
    ''' Returns False when any summary content uses the code as its start or end classification, and
    ''' then fills objTitle with the title followed by the identifier in parentheses, such as
    ''' "Title(123)", and codeTitle with the classification code. Both are reset to empty strings
    ''' first.
    ''' </summary>
    Public Function CanDeleteClassificationCode(ByVal idCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean Implements IContenuSommaireDAL.CanDeleteClassificationCode
        Dim ret As Boolean = True
        Dim cmd As SqlCommand = Nothing
        Dim retObjId As Long = 0
        objTitle = String.Empty
        codeTitle = String.Empty
        Try

            ' There is no Supprime filter here, so soft-deleted records also stop the code from
            ' being deleted.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT TOP 1 IDCONTENUSOMMAIRE AS idobj FROM SYGID_CONTENUSOMMAIRE WHERE CLASSIFICATIONDEBUT = @idCode OR CLASSIFICATIONFIN = @idCode", Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "idCode", SqlDbType.BigInt, idCode)

            ' With no matching row ExecuteScalar returns Nothing, and CLng(Nothing) is 0, so the
            ' method returns True.
            retObjId = CLng(cmd.ExecuteScalar())
            If retObjId > 0 Then
                ret = False
                ' The base object is looked up twice, once for its title and once for its
                ' identifier.
                objTitle = ObjetSysteme.GetObjet(retObjId, Me.Session).Titre + "(" + ObjetSysteme.GetObjet(retObjId, Me.Session).ID.ToString + ")"
                codeTitle = CodeClassification.GetCodeClassification(Me.Session, idCode).Code
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteClassificationCode'", ex)

            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CanDeleteClassificationCode") & ex.Message, ex)
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return ret
    End Function

#End Region

#Region "PROPRIETES"


    ''' <summary>
    ''' Casts the session connection to SqlConnection; a connection of any other type makes the cast
    ''' throw an InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            DataSourceConnection = CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

End Class
