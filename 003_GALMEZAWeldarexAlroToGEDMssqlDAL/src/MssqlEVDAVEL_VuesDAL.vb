' Reads a set of SQL Server views over the connection held by Session and turns each row into a
' view object for callers that use IMEES_VuesDAL. Most views get a count member and a load member.
' The count runs a SELECT COUNT(*) with ExecuteScalar. The load runs a fixed column list,
' optionally filtered by a last-extraction timestamp, and passes each row to a matching
' Create...FromDataReader mapper. Every query creates a text command, binds it to the session
' transaction, executes it, then disposes the reader and command in Finally. Failures are logged
' and rethrown as DALException.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' All members are Private but implement IMEES_VuesDAL, so in VB they can be called only through an
''' interface reference, never on a variable typed as this class. The class keeps no per-call state
''' of its own. Connection and transaction come from Session, and the logger field is Shared, so one
''' logger serves every instance.
''' </summary>
Public Class MssqlEVDAVEL_VuesDAL
    Inherits BaseDAL

    Implements IMEES_VuesDAL

#Region " Membres Privees "
    ''' <summary>
    ''' Format template for every DALException message. {0} receives the name of the failing member,
    ''' and the caller appends ex.Message after the trailing colon and space. For example, a timeout
    ''' in GetAllTaches yields this text with 'GetAllTaches' inserted, followed by the driver's own
    ''' message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Column list for the administrative-unit view. None of these SELECT constants carries a WHERE
    ''' clause, because the load methods append ' WHERE ...' to CommandText at run time. Adding a
    ''' WHERE to any constant would produce two WHERE keywords and a SQL syntax error on every
    ''' filtered or full load that appends one.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_UNITE_ADMIN As String = _
        "SELECT ID_Unique, Convention, Code, Description, Remarque, Ancien_nom, Date_Inactive, Date_Creation, " + _
               "Date_Modification, Usager_Creation, Usager_Modification FROM VUE_EVDAVEL_UNITE_ADMIN"

    ''' <summary>
    ''' Column list for individuals. CreateIndividuFromDataReader reads ID_Unique_Usager and
    ''' Username without a null check, so the view must never return NULL in those two columns.
    ''' Niveau_Confidentialite_Defaut is read as a decimal and must stay a numeric column.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_INDIVIDU As String = _
        "SELECT Username, Nom, Prenom, Langage, Telephone, Poste, Courriel, Type_Usager, Niveau_Confidentialite_Defaut, " + _
               "Commentaire, Est_Approuve, Est_Barre, Date_Creation, Date_Modification, ID_Unique_Usager, ID_Unique_Profil, " + _
               "Usager_Creation, Usager_Modification FROM VUE_EVDAVEL_INDIVIDU"

    ''' <summary>
    ''' Only three columns and no modification date, so GetAllIndividusUnitesAdmin always returns
    ''' the whole view rather than a delta. The mapper null-checks each of the three.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_INDIVIDU_UNITE_ADMIN As String = _
       "SELECT Username, Convention, Unite_Admin_ID_unique FROM VUE_EVDAVEL_INDIVIDU_UNITE_ADMIN"

    ''' <summary>
    ''' Column list for the individual-function view. ID_Unique and Username are read unchecked by
    ''' CreateIndividuFonctionFromDataReader, and Date_Modification is the column the incremental
    ''' filter compares against.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_INDIVIDU_FONCTION As String = _
      "SELECT ID_Unique, Username, Titre, Unite_Admin_ID_unique, Convention, Date_Inactive, Courriel, " + _
             "Date_Creation, Date_Modification, Usager_Creation, Usager_Modification FROM VUE_EVDAVEL_INDIVIDU_FONCTION"


    ''' <summary>
    ''' Task columns. Date_Suppression is selected so that rows deleted after the last extraction
    ''' come back with their deletion date. It is also the column the count and full-load filters
    ''' test for NULL. Numeric codes such as Statut, Priorite, Niveau_Tache and Rang are read as
    ''' decimals and converted to Int32.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_TACHE As String = _
        "SELECT ID_Unique, Convention, ID_Parent, Type_Tache, Niveau_Tache, Modele, Statut, Priorite, Titre, Description, " + _
               "Remarque, ID_Fonction_De, Date_Transmis, Date_Echeance, Date_Report, Date_Completee, No_Suivi, ID_Document, " + _
               "Raison_Report, Report_Demande, Rang, ID_Groupe_Tache, Date_Creation, Date_Modification, Usager_Creation, " + _
               "Usager_Modification, Date_Suppression " + _
          "FROM VUE_EVDAVEL_TACHE"

    ''' <summary>
    ''' Document columns. Type, Etat and Niveau_Confidentialite are expected as decimal and
    ''' Taille_Document as bigint. Date_Suppression drives the same soft-deletion handling as tasks
    ''' and folders.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_DOCUMENT As String = _
        "SELECT ID_Unique, Convention, Type, Etat, ID_Parent, Titre, Description, Unite_Admin_ID_unique, Date_Document, " + _
               "Taille_Document, Nom_Fichier_Document, Classification, Niveau_Confidentialite, Date_Creation, " + _
               "Date_Modification, Usager_Creation, Usager_Modification, Date_Suppression " + _
          "FROM VUE_EVDAVEL_DOCUMENT"

    ''' <summary>
    ''' Folder columns. These add Volume, opening and closing dates, Annee_Financiere as text, and
    ''' the last consultation date and user to the document-like fields. Date_Suppression is handled
    ''' exactly as for tasks.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_DOSSIER As String = _
       "SELECT ID_Unique, Convention, Type, Etat, ID_Parent, Titre, Description, Unite_Admin_ID_unique, Classification, " + _
              "Volume, Date_Ouverture, Date_Fermeture, Annee_Financiere, Niveau_Confidentialite, Date_Creation, " + _
              "Date_Modification, Usager_Creation, Usager_Modification, Date_Consultation, Usager_Consultation, Date_Suppression " + _
         "FROM VUE_EVDAVEL_DOSSIER"

    ''' <summary>
    ''' Step view columns, mixing folder, document, respondent, command and action fields in one
    ''' row. There is no modification or deletion date, so GetAllEtape loads every row each time,
    ''' and the mapper treats no column as required.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_SYST_ETAPE As String = _
       "SELECT Convention_Code, ID_Dossier, Dossier_UniteAdm, Dossier_CodeClass, No_suivi, ID_Document, Document_Titre, " + _
              "Repondant_Usager, Suivi_Statut, Document_Etat, Repondant_Nom, Repondant_Prenom, Commande_Code, " + _
              "Commande_Date_Transmis, Commande_Date_Echeance, Commande_Date_Completee, Commande_Description, " + _
              "Commande_Modele, Commande_Sequence, Action_Sequence, Action_Code, Action_Date_Completee, Action_De, " + _
              "Action_A, Action_Date_Transmis, Action_Date_Echeance, Action_Description, Action_Modele " + _
         "FROM VUE_EVDAVEL_SYST_ETAPE"

    ''' <summary>
    ''' Task-recipient columns, with Copie_Conforme read as a string. Like the individual-to-unit
    ''' view, this view has no date column and is always loaded in full.
    ''' </summary>
    Private Const SQL_VUE_EVDAVEL_DESTN_TACHE As String = _
      "SELECT ID_Unique, ID_Tache, ID_Destinataire, ID_Fonction_Destinataire, Copie_Conforme " + _
        "FROM VUE_EVDAVEL_DESTN_TACHE"

    ''' <summary>Instance du journal</summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region " Membres Publiques "
    '***********************************************************************
    Private ReadOnly Property DataSourceConnection() As System.Data.SqlClient.SqlConnection
        Get
            ' Every command in this class runs on this connection. DirectCast throws
            ' InvalidCastException if Session.Connection holds any other kind of connection. That
            ' error surfaces inside the callers' Try blocks and is rethrown as DALException. This
            ' class neither opens nor closes the connection.
            Return DirectCast(Session.Connection, System.Data.SqlClient.SqlConnection)
        End Get
    End Property

#Region " Vue Unité Administrative "

    '***********************************************************************
    Private Function CountTotalUnitesAdmin() As Long Implements IMEES_VuesDAL.CountTotalUnitesAdmin
        ' Counts all rows of the administrative-unit view, with no deletion filter. ExecuteScalar
        ' returns the COUNT(*) value boxed as an Int32, and CType widens it to Long. Unlike the
        ' other queries, this one never assigns CommandTimeout, so it runs with whatever timeout
        ' CreateMssqlTextCommand left on the command.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_UNITE_ADMIN", Me.DataSourceConnection)
            ' Binding happens right after creation and before any execution, in every method here;
            ' keep that order when adding queries. If the session has a local transaction open,
            ' SqlClient refuses to run a command that is not enlisted in it.
            Session.BindToTransaction(cmdSelect)

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            ' The failure is logged here before wrapping, so the original exception and its stack
            ' trace are recorded even if a caller later swallows the DALException.
            m_logger.Error("Erreur CountTotalUnitesAdmin", ex)
            ' The original exception is passed in alongside the formatted text, and its Message is
            ' also concatenated into that text. Both the wrapper message and the inner exception
            ' therefore carry the driver's error.
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalUnitesAdmin") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                ' Finally runs even after the Return inside Try, so the command is disposed once
                ' ExecuteScalar has produced the count, and also after a failure. The Nothing test
                ' covers a failure inside CreateMssqlTextCommand, where no command exists to
                ' dispose.
                cmdSelect.Dispose()
            End If
        End Try
    End Function

    '***********************************************************************
    Private Function GetAllUnitesAdmin(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_UniteAdmin) Implements IMEES_VuesDAL.GetAllUnitesAdmin
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_UniteAdmin)
        ' Returns the administrative units as a new list, one object per row. When
        ' lastDateExtraction is empty, the whole view is returned. When it has a value, only rows
        ' whose DATE_MODIFICATION is strictly later are returned. An empty result gives an empty
        ' list, never Nothing.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_UNITE_ADMIN, Me.DataSourceConnection)
            ' No CommandTimeout is assigned here, unlike the other load methods. A full load of
            ' this view therefore runs under the timeout CreateMssqlTextCommand chose.
            Session.BindToTransaction(cmdSelect)

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' The filter is appended only when a timestamp is supplied, and the comparison is
                ' strict. A row modified at exactly the previous extraction instant is not
                ' returned again, while one modified a moment later is. Rows with a NULL
                ' DATE_MODIFICATION never satisfy the comparison, so they appear only in full
                ' loads.
                cmdSelect.CommandText &= " WHERE DATE_MODIFICATION > @lastDateExtraction"

                ' The timestamp travels as a DateTime parameter rather than being formatted into
                ' the SQL text, so regional date formats and quoting play no part. The parameter
                ' name given here corresponds to the @lastDateExtraction placeholder in the
                ' appended clause.
                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            End If

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                ' Each Read advances to the next row, and the mapper reads only that current row;
                ' the mapper must not call Read itself. If any row fails to map, the whole call
                ' aborts through the Catch.
                arrObjects.Add(CreateUniteAdminFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUnitesAdmin'", ex)
            ' Because this rethrows, the Return after End Try is reached only on success, and
            ' callers never receive a partially filled list.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUnitesAdmin") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                ' The reader is closed only if it was created and is still open. Closing it
                ' releases the result set, which the connection needs before it can run the next
                ' command.
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        ' Reached only when the Try block completed. The list is built fresh on each call, and
        ' this class keeps no reference to it afterwards.
        Return arrObjects

    End Function

#End Region

#Region " Individus & fonctions "

    '***********************************************************************
    Private Function CountTotalIndividus() As Long Implements IMEES_VuesDAL.CountTotalIndividus
        ' Counts every individual with no date filter, so the figure matches a full
        ' GetAllIndividus load, not an incremental one. From here on, each query sets
        ' CommandTimeout from Parametres.CommandTimeOutSelect, which SqlCommand interprets as
        ' seconds.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_INDIVIDU", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalIndividus", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalIndividus") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function

    '***********************************************************************
    Private Function GetAllIndividus(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_Individu) Implements IMEES_VuesDAL.GetAllIndividus
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_Individu)
        ' Loads individuals: all of them when lastDateExtraction is empty, otherwise only those
        ' whose DATE_MODIFICATION is later. The mapper then fills missing creation data from
        ' modification data, so returned objects can carry creation values that the view left
        ' NULL.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_INDIVIDU, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' Appended after the fixed column list, which ends with the FROM clause. The
                ' timeout is set before this branch, so the incremental and full variants share
                ' it.
                cmdSelect.CommandText &= " WHERE DATE_MODIFICATION > @lastDateExtraction"

                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            End If


            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                ' CreateIndividuFromDataReader throws on a NULL ID_Unique_Usager or Username, and
                ' that ends the whole load through the Catch below.
                arrObjects.Add(CreateIndividuFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllIndividus'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllIndividus") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

    '***********************************************************************
    Private Function CountTotalIndividusUnitesAdmin() As Long Implements IMEES_VuesDAL.CountTotalIndividusUnitesAdmin
        ' Row count of the individual-to-unit link view. GetAllIndividusUnitesAdmin always loads
        ' that view in full, so this count and that list cover the same rows.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_INDIVIDU_UNITE_ADMIN", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalIndividusUnitesAdmin", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalIndividusUnitesAdmin") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function

    '***********************************************************************
    Private Function GetAllIndividusUnitesAdmin() As System.Collections.Generic.List(Of EVDAVEL_Vue_Individu_Unite_Admin) Implements IMEES_VuesDAL.GetAllIndividusUnitesAdmin
        ' Loads every individual-to-unit link. There is no timestamp parameter because the view
        ' exposes no modification date. The query has no ORDER BY, so rows come back in whatever
        ' order the server produces.
        Dim liste As New System.Collections.Generic.List(Of EVDAVEL_Vue_Individu_Unite_Admin)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_INDIVIDU_UNITE_ADMIN, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                ' The mapper tolerates NULL in every column, so a row never fails for missing
                ' data. The resulting object may have no username or unit set.
                liste.Add(CreateIndividuUniteAdminFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllIndividusUnitesAdmin'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllIndividusUnitesAdmin") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return liste

    End Function
#End Region

#Region " Individus & fonctions "

    '***********************************************************************
    Private Function CountTotalIndividusFonctions() As Long Implements IMEES_VuesDAL.CountTotalIndividusFonctions
        ' Counts every row of the individual-function view regardless of dates, so it matches a
        ' full GetAllIndividusFonctions load.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_INDIVIDU_FONCTION", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalIndividusFonctions", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalIndividusFonctions") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function


    '***********************************************************************
    Private Function GetAllIndividusFonctions(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_Individu_Fonction) Implements IMEES_VuesDAL.GetAllIndividusFonctions
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_Individu_Fonction)
        ' Loads individual functions, optionally limited to rows modified strictly after
        ' lastDateExtraction. There is no deletion filter, because this view's column list has no
        ' Date_Suppression.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_INDIVIDU_FONCTION, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' Same strict-greater filter as the other incremental loads. A function whose
                ' DATE_MODIFICATION is NULL is returned only by a full load.
                cmdSelect.CommandText &= " WHERE DATE_MODIFICATION > @lastDateExtraction"

                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            End If

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                arrObjects.Add(CreateIndividuFonctionFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllIndividusFonctions'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllIndividusFonctions") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

#End Region

#Region " Taches "

    '***********************************************************************
    Private Function CountTotalTaches() As Long Implements IMEES_VuesDAL.CountTotalTaches
        ' Counts tasks whose Date_Suppression is NULL. That is the same set a full GetAllTaches
        ' returns. An incremental load may also include deleted rows, which this count leaves out.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_TACHE WHERE Date_Suppression IS NULL", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalTaches", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalTaches") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function


    '***********************************************************************
    Private Function GetAllTaches(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_Tache) Implements IMEES_VuesDAL.GetAllTaches
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_Tache)
        ' Loads tasks in one of two modes. A full load (no timestamp) returns only tasks whose
        ' Date_Suppression is NULL. An incremental load returns every task modified or deleted
        ' after the timestamp, deleted ones included, and their Date_Suppression is set on the
        ' returned objects.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_TACHE, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' Both comparisons reuse the same parameter. Take a previous extraction at time T.
                ' A task edited after T is returned. A task deleted after T is returned even if
                ' its DATE_MODIFICATION is older. A task deleted before T and untouched since is
                ' not returned. The parentheses keep the OR together if another condition is ever
                ' ANDed on.
                cmdSelect.CommandText &= " WHERE (DATE_MODIFICATION > @lastDateExtraction OR DATE_SUPPRESSION > @lastDateExtraction)"

                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            Else
                ' Without a timestamp, soft-deleted tasks are excluded entirely, matching
                ' CountTotalTaches. Each branch adds exactly one WHERE, which is why the base
                ' SELECT must have none.
                cmdSelect.CommandText &= " WHERE Date_Suppression IS NULL"
            End If


            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                ' Date_Suppression is copied onto each object when present, which is how
                ' incremental callers can tell a deletion from an update.
                arrObjects.Add(CreateTacheFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllTaches'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllTaches") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

#End Region

#Region " Documents "

    '***********************************************************************
    Private Function CountTotalDocuments() As Long Implements IMEES_VuesDAL.CountTotalDocuments
        ' Counts only documents whose Date_Suppression is NULL, the same set a full
        ' GetAllDocuments returns.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_DOCUMENT WHERE Date_Suppression IS NULL", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalDocuments", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalDocuments") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function


    '***********************************************************************
    Private Function GetAllDocuments(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_Document) Implements IMEES_VuesDAL.GetAllDocuments
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_Document)
        ' Loads documents in the same two modes as tasks. With lastDateExtraction empty, only rows
        ' with a NULL Date_Suppression come back. Otherwise every row modified or deleted strictly
        ' after the timestamp comes back.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_DOCUMENT, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' A document is skipped when DATE_MODIFICATION and DATE_SUPPRESSION are each
                ' either NULL or at or before the timestamp. Either one being later is enough to
                ' return it.
                cmdSelect.CommandText &= " WHERE (DATE_MODIFICATION > @lastDateExtraction OR DATE_SUPPRESSION > @lastDateExtraction)"

                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            Else
                ' Full loads leave out documents that carry a deletion date.
                cmdSelect.CommandText &= " WHERE Date_Suppression IS NULL"
            End If

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                arrObjects.Add(CreateDocumentFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDocuments'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllDocuments") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

#End Region

#Region " Dossiers "

    '***********************************************************************
    Private Function CountTotalDossiers() As Long Implements IMEES_VuesDAL.CountTotalDossiers
        ' Counts folders with a NULL Date_Suppression, mirroring the filter of a full
        ' GetAllDossiers.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_DOSSIER WHERE Date_Suppression IS NULL", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalDossiers", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalDossiers") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function


    '***********************************************************************
    Private Function GetAllDossiers(ByVal lastDateExtraction As System.Nullable(Of DateTime)) As System.Collections.Generic.List(Of EVDAVEL_Vue_Dossier) Implements IMEES_VuesDAL.GetAllDossiers
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_Vue_Dossier)
        ' Folder loading follows the task and document pattern. The full load drops soft-deleted
        ' folders, while the incremental load keeps them so their deletion dates reach the caller.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_DOSSIER, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Ajout des paramètres
            If lastDateExtraction.HasValue Then
                ' Date_Consultation is not part of the filter. A folder that was only consulted
                ' after the timestamp is not returned unless its modification or deletion date is
                ' also later.
                cmdSelect.CommandText &= " WHERE (DATE_MODIFICATION > @lastDateExtraction OR DATE_SUPPRESSION > @lastDateExtraction)"

                MssqlCommun.AddParamToCommand(cmdSelect, "lastDateExtraction", SqlDbType.DateTime, lastDateExtraction)
            Else
                cmdSelect.CommandText &= " WHERE Date_Suppression IS NULL"
            End If


            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                arrObjects.Add(CreateDossierFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDossiers'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllDossiers") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

#End Region

#Region " Systeme Etape "

    '***********************************************************************
    Private Function GetAllEtape() As System.Collections.Generic.List(Of EVDAVEL_SYST_ETAPE) Implements IMEES_VuesDAL.GetAllEtape
        ' Creation de la liste des objeta
        Dim arrObjects As New System.Collections.Generic.List(Of EVDAVEL_SYST_ETAPE)
        ' Loads every row of the step view on each call. There is no timestamp parameter, so
        ' repeated calls read the whole view again.
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_SYST_ETAPE, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                ' CreateEtapeFromDataReader null-checks every column, so mapping a row fails only
                ' on a column type mismatch, not on missing values.
                arrObjects.Add(CreateEtapeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllEtape'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllEtape") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return arrObjects

    End Function

#End Region

#Region " Destinataires Taches "

    '***********************************************************************
    Private Function CountTotalDestinatairesTaches() As Long Implements IMEES_VuesDAL.CountTotalDestinatairesTaches
        ' Counts every task-recipient row with no deletion filter, since that view's column list
        ' has no Date_Suppression.
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try

            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM VUE_EVDAVEL_DESTN_TACHE", Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete et du scalaire (nombre de document)
            Return CType(cmdSelect.ExecuteScalar, Long)

        Catch ex As Exception
            m_logger.Error("Erreur CountTotalDestinatairesTaches", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountTotalDestinatairesTaches") + ex.Message, ex)

        Finally
            ' Nettoyage de la commande s'il y a lieu
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try
    End Function


    '***********************************************************************
    Private Function GetAllDestinatairesTaches() As System.Collections.Generic.List(Of EVDAVEL_Vue_Destn_Tache) Implements IMEES_VuesDAL.GetAllDestinatairesTaches
        ' Always loads the whole task-recipient view. With no timestamp argument, every call reads
        ' every row again.
        Dim liste As New System.Collections.Generic.List(Of EVDAVEL_Vue_Destn_Tache)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim cmdSelect As SqlClient.SqlCommand = Nothing

        Try
            ' Creation de la commande de selection
            cmdSelect = MssqlCommun.CreateMssqlTextCommand(SQL_VUE_EVDAVEL_DESTN_TACHE, Me.DataSourceConnection)
            Session.BindToTransaction(cmdSelect)

            ' Timeout spécifique pour requêtes en lecture
            cmdSelect.CommandTimeout = Parametres.CommandTimeOutSelect

            ' Execution de la requete
            objReader = cmdSelect.ExecuteReader

            ' Creation des objets a partir du DataReader
            While objReader.Read()
                liste.Add(CreateDestinataireTacheFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllDestinatairesTaches'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllDestinatairesTaches") + ex.Message, ex)

        Finally
            ' Nettoyage de la connexion
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed) Then
                objReader.Close()
                objReader.Dispose()
            End If

            ' Nettoyage de la commande
            If (Not cmdSelect Is Nothing) Then
                cmdSelect.Dispose()
            End If
        End Try

        Return liste

    End Function

#End Region
#End Region

#Region " Membres Privees "

    '***********************************************************************
    Private Function CreateUniteAdminFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_UniteAdmin

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_UniteAdmin

        ' The mapper reads only the current row. objReader is ByRef but never reassigned, so the
        ' caller's reader is left positioned where it was. ID_Unique is read without IsDBNull, so
        ' a NULL there throws SqlNullValueException and aborts the load. Every other column is
        ' optional and leaves its property unassigned when NULL.
        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))

            ' GetOrdinal throws IndexOutOfRangeException when a name is absent. Every column
            ' read here must therefore appear in SQL_VUE_EVDAVEL_UNITE_ADMIN.
            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                ' Every string taken from the views passes through BaseDAL.EncodeString before
                ' being stored; any new string column should follow the same path so all text
                ' fields are handled alike. Each column name is looked up twice per row, once for
                ' IsDBNull and once for the getter.
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If

            If Not .IsDBNull(.GetOrdinal("Code")) Then
                obj.Code = BaseDAL.EncodeString(.GetString(.GetOrdinal("Code")))
            End If

            If Not .IsDBNull(.GetOrdinal("Description")) Then
                obj.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Remarque")) Then
                obj.Remarque = BaseDAL.EncodeString(.GetString(.GetOrdinal("Remarque")))
            End If

            If Not .IsDBNull(.GetOrdinal("Ancien_nom")) Then
                obj.Ancien_nom = BaseDAL.EncodeString(.GetString(.GetOrdinal("Ancien_nom")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Inactive")) Then
                ' GetDateTime requires the column to be a SQL date/time type. A character column
                ' would throw InvalidCastException instead of being parsed.
                obj.Date_Inactive = .GetDateTime(.GetOrdinal("Date_Inactive"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If
        End With

        Return obj

    End Function

    '***********************************************************************
    Private Function CreateIndividuFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Individu

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Individu

        ' Builds an individual from the current row. After all columns are read, two fallbacks
        ' fill creation data from modification data, so the order of the final blocks matters.
        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique_Usager = .GetInt64(.GetOrdinal("ID_Unique_Usager"))

            ' Username is stored without an IsDBNull test. GetString on a NULL raises
            ' SqlNullValueException, which GetAllIndividus turns into a DALException.
            obj.Username = BaseDAL.EncodeString(.GetString(.GetOrdinal("Username")))

            If Not .IsDBNull(.GetOrdinal("Nom")) Then
                obj.Nom = BaseDAL.EncodeString(.GetString(.GetOrdinal("Nom")))
            End If

            If Not .IsDBNull(.GetOrdinal("Prenom")) Then
                obj.Prenom = BaseDAL.EncodeString(.GetString(.GetOrdinal("Prenom")))
            End If

            If Not .IsDBNull(.GetOrdinal("Langage")) Then
                obj.Langage = BaseDAL.EncodeString(.GetString(.GetOrdinal("Langage")))
            End If

            If Not .IsDBNull(.GetOrdinal("Telephone")) Then
                obj.Telephone = BaseDAL.EncodeString(.GetString(.GetOrdinal("Telephone")))
            End If

            If Not .IsDBNull(.GetOrdinal("Poste")) Then
                obj.Poste = BaseDAL.EncodeString(.GetString(.GetOrdinal("Poste")))
            End If

            If Not .IsDBNull(.GetOrdinal("Courriel")) Then
                obj.Courriel = BaseDAL.EncodeString(.GetString(.GetOrdinal("Courriel")))
            End If

            If Not .IsDBNull(.GetOrdinal("Type_Usager")) Then
                obj.Type_Usager = BaseDAL.EncodeString(.GetString(.GetOrdinal("Type_Usager")))
            End If

            If Not .IsDBNull(.GetOrdinal("Niveau_Confidentialite_Defaut")) Then
                ' The confidentiality level comes back as a SQL decimal and is narrowed with
                ' Convert.ToInt32, which rounds halves to even: 2.5 becomes 2, 3.5 becomes 4, and
                ' 7.0 stays 7. A value beyond the Int32 range throws OverflowException.
                obj.Niveau_Confidentialite_Defaut = Convert.ToInt32(.GetDecimal(.GetOrdinal("Niveau_Confidentialite_Defaut")))
            End If

            If Not .IsDBNull(.GetOrdinal("Commentaire")) Then
                obj.Commentaire = BaseDAL.EncodeString(.GetString(.GetOrdinal("Commentaire")))
            End If

            If Not .IsDBNull(.GetOrdinal("Est_Approuve")) Then
                ' Est_Approuve and Est_Barre are kept as strings exactly as the view supplies
                ' them. Nothing here turns them into booleans, so callers compare the text
                ' themselves.
                obj.Est_Approuve = BaseDAL.EncodeString(.GetString(.GetOrdinal("Est_Approuve")))
            End If

            If Not .IsDBNull(.GetOrdinal("Est_Barre")) Then
                obj.Est_Barre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Est_Barre")))
            End If


            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Unique_Profil")) Then
                ' ID_Unique_Profil is optional and read as bigint. When it is NULL, the property
                ' keeps whatever the constructor gave it.
                obj.ID_Unique_Profil = .GetInt64(.GetOrdinal("ID_Unique_Profil"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If


            'date creation par  la modif si date création NULL et la modif renseigné
            ' méthode d'optimisation pour updateindividus.
            ' date modif permet de n'avoir une clé date modif, différente clé date creation.
            ' évite la double mise à jour en cas de modification individu, ou individu fonction.
            If Not obj.Date_Creation.HasValue Then
                ' Fallback example: a row with Date_Creation NULL and Date_Modification set to
                ' some instant M ends with Date_Creation also equal to M. If both are NULL, both
                ' stay empty. A row that already has a creation date keeps it. This runs after all
                ' columns are read, so the copied value comes from this same row.
                If obj.Date_Modification.HasValue Then
                    obj.Date_Creation = obj.Date_Modification
                End If
            End If


            'Usager création doit etre renseigné si usager modifcation renseigné, car process possede update.
            If String.IsNullOrEmpty(obj.Usager_Creation) Then
                ' The same rule applies to users. If Usager_Creation is NULL or empty and
                ' Usager_Modification holds a name X, Usager_Creation becomes X.
                ' String.IsNullOrEmpty treats an empty string like a missing value, so a blank
                ' creator is replaced too. If both are empty, nothing changes.
                If Not String.IsNullOrEmpty(obj.Usager_Modification) Then
                    obj.Usager_Creation = obj.Usager_Modification
                End If
            End If


        End With

        Return obj

    End Function


    Private Function CreateIndividuUniteAdminFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Individu_Unite_Admin

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Individu_Unite_Admin

        With objReader

            ' No column is treated as required here; each one is checked for NULL, so even an
            ' all-NULL row yields an object. Unite_Admin_ID_unique must be bigint for GetInt64 to
            ' accept it.
            If Not .IsDBNull(.GetOrdinal("Username")) Then
                obj.Username = BaseDAL.EncodeString(.GetString(.GetOrdinal("Username")))
            End If

            If Not .IsDBNull(.GetOrdinal("Unite_Admin_ID_unique")) Then
                obj.Unite_Admin_ID_unique = .GetInt64(.GetOrdinal("Unite_Admin_ID_unique"))
            End If

            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If



        End With

        Return obj

    End Function


    '***********************************************************************
    Private Function CreateIndividuFonctionFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Individu_Fonction

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Individu_Fonction

        ' ID_Unique and Username must be non-NULL, as in the individual mapper. Unlike that
        ' mapper, this one applies no creation-data fallback, so NULL creation values stay unset.
        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))

            obj.Username = BaseDAL.EncodeString(.GetString(.GetOrdinal("Username")))

            If Not .IsDBNull(.GetOrdinal("Titre")) Then
                obj.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Titre")))
            End If

            If Not .IsDBNull(.GetOrdinal("Unite_Admin_ID_unique")) Then
                obj.Unite_Admin_ID_unique = .GetInt64(.GetOrdinal("Unite_Admin_ID_unique"))
            End If

            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Inactive")) Then
                obj.Date_Inactive = .GetDateTime(.GetOrdinal("Date_Inactive"))
            End If

            If Not .IsDBNull(.GetOrdinal("Courriel")) Then
                obj.Courriel = BaseDAL.EncodeString(.GetString(.GetOrdinal("Courriel")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If
        End With

        Return obj

    End Function

    '***********************************************************************
    Private Function CreateTacheFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Tache

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Tache

        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))

            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Parent")) Then
                obj.ID_Parent = .GetInt64(.GetOrdinal("ID_Parent"))
            End If

            If Not .IsDBNull(.GetOrdinal("Type_Tache")) Then
                obj.Type_Tache = BaseDAL.EncodeString(.GetString(.GetOrdinal("Type_Tache")))
            End If

            If Not .IsDBNull(.GetOrdinal("Niveau_Tache")) Then
                ' Niveau_Tache, Statut, Priorite and Rang all arrive as decimals and are narrowed
                ' with Convert.ToInt32. Under round-half-to-even, 1.5 becomes 2 and 0.5 becomes 0,
                ' and an out-of-range value throws OverflowException.
                obj.Niveau_Tache = Convert.ToInt32(.GetDecimal(.GetOrdinal("Niveau_Tache")))
            End If

            If Not .IsDBNull(.GetOrdinal("Modele")) Then
                obj.Modele = BaseDAL.EncodeString(.GetString(.GetOrdinal("Modele")))
            End If

            If Not .IsDBNull(.GetOrdinal("Statut")) Then
                obj.Statut = Convert.ToInt32(.GetDecimal(.GetOrdinal("Statut")))
            End If

            If Not .IsDBNull(.GetOrdinal("Priorite")) Then
                obj.Priorite = Convert.ToInt32(.GetDecimal(.GetOrdinal("Priorite")))
            End If

            If Not .IsDBNull(.GetOrdinal("Titre")) Then
                obj.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Titre")))
            End If

            If Not .IsDBNull(.GetOrdinal("Description")) Then
                obj.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Remarque")) Then
                obj.Remarque = BaseDAL.EncodeString(.GetString(.GetOrdinal("Remarque")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Fonction_De")) Then
                obj.ID_Fonction_De = .GetInt64(.GetOrdinal("ID_Fonction_De"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Transmis")) Then
                obj.Date_Transmis = .GetDateTime(.GetOrdinal("Date_Transmis"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Echeance")) Then
                obj.Date_Echeance = .GetDateTime(.GetOrdinal("Date_Echeance"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Report")) Then
                obj.Date_Report = .GetDateTime(.GetOrdinal("Date_Report"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Completee")) Then
                obj.Date_Completee = .GetDateTime(.GetOrdinal("Date_Completee"))
            End If

            If Not .IsDBNull(.GetOrdinal("No_Suivi")) Then
                ' No_Suivi, ID_Document and the other ID_ fields are read with GetInt64, so their
                ' columns must be bigint. Each is left unset when NULL.
                obj.No_Suivi = .GetInt64(.GetOrdinal("No_Suivi"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Document")) Then
                obj.ID_Document = .GetInt64(.GetOrdinal("ID_Document"))
            End If

            If Not .IsDBNull(.GetOrdinal("Raison_Report")) Then
                obj.Raison_Report = BaseDAL.EncodeString(.GetString(.GetOrdinal("Raison_Report")))
            End If

            If Not .IsDBNull(.GetOrdinal("Report_Demande")) Then
                obj.Report_Demande = BaseDAL.EncodeString(.GetString(.GetOrdinal("Report_Demande")))
            End If

            If Not .IsDBNull(.GetOrdinal("Rang")) Then
                obj.Rang = Convert.ToInt32(.GetDecimal(.GetOrdinal("Rang")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Groupe_Tache")) Then
                obj.ID_Groupe_Tache = .GetInt64(.GetOrdinal("ID_Groupe_Tache"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Suppression")) Then
                ' Read last. It can be non-NULL only for rows from an incremental load, because a
                ' full load filters those rows out in SQL.
                obj.Date_Suppression = .GetDateTime(.GetOrdinal("Date_Suppression"))
            End If
        End With

        Return obj

    End Function


    '***********************************************************************
    Private Function CreateDocumentFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Document

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Document

        ' Builds a document from the current row, with only ID_Unique required. Type, Etat and
        ' Niveau_Confidentialite use the same decimal-to-Int32 conversion, with the same rounding
        ' and overflow rules as the task codes.
        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))

            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If

            If Not .IsDBNull(.GetOrdinal("Type")) Then
                obj.Type = Convert.ToInt32(.GetDecimal(.GetOrdinal("Type")))
            End If

            If Not .IsDBNull(.GetOrdinal("Etat")) Then
                obj.Etat = Convert.ToInt32(.GetDecimal(.GetOrdinal("Etat")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Parent")) Then
                obj.ID_Parent = .GetInt64(.GetOrdinal("ID_Parent"))
            End If

            If Not .IsDBNull(.GetOrdinal("Titre")) Then
                obj.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Titre")))
            End If

            If Not .IsDBNull(.GetOrdinal("Description")) Then
                obj.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Unite_Admin_ID_unique")) Then
                obj.Unite_Admin_ID_unique = .GetInt64(.GetOrdinal("Unite_Admin_ID_unique"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Document")) Then
                obj.Date_Document = .GetDateTime(.GetOrdinal("Date_Document"))
            End If

            If Not .IsDBNull(.GetOrdinal("Taille_Document")) Then
                ' Taille_Document is read with GetInt64, so the column must be bigint. An int or
                ' decimal column would throw InvalidCastException rather than widen.
                obj.Taille_Document = .GetInt64(.GetOrdinal("Taille_Document"))
            End If

            If Not .IsDBNull(.GetOrdinal("Nom_Fichier_Document")) Then
                obj.Nom_Fichier_Document = BaseDAL.EncodeString(.GetString(.GetOrdinal("Nom_Fichier_Document")))
            End If

            If Not .IsDBNull(.GetOrdinal("Classification")) Then
                obj.Classification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Classification")))
            End If

            If Not .IsDBNull(.GetOrdinal("Niveau_Confidentialite")) Then
                obj.Niveau_Confidentialite = Convert.ToInt32(.GetDecimal(.GetOrdinal("Niveau_Confidentialite")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Suppression")) Then
                obj.Date_Suppression = .GetDateTime(.GetOrdinal("Date_Suppression"))
            End If
        End With

        Return obj

    End Function

    '***********************************************************************
    Private Function CreateDossierFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Dossier

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Dossier

        ' Folder mapper with only ID_Unique required. The deletion, consultation and volume fields
        ' are copied only when present.
        With objReader
            ' Champs required, pas de verification
            obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))

            If Not .IsDBNull(.GetOrdinal("Convention")) Then
                obj.Convention = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention")))
            End If

            If Not .IsDBNull(.GetOrdinal("Type")) Then
                obj.Type = Convert.ToInt32(.GetDecimal(.GetOrdinal("Type")))
            End If

            If Not .IsDBNull(.GetOrdinal("Etat")) Then
                obj.Etat = Convert.ToInt32(.GetDecimal(.GetOrdinal("Etat")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Parent")) Then
                obj.ID_Parent = .GetInt64(.GetOrdinal("ID_Parent"))
            End If

            If Not .IsDBNull(.GetOrdinal("Titre")) Then
                obj.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Titre")))
            End If

            If Not .IsDBNull(.GetOrdinal("Description")) Then
                obj.Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Unite_Admin_ID_unique")) Then
                obj.Unite_Admin_ID_unique = .GetInt64(.GetOrdinal("Unite_Admin_ID_unique"))
            End If

            If Not .IsDBNull(.GetOrdinal("Classification")) Then
                obj.Classification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Classification")))
            End If

            If Not .IsDBNull(.GetOrdinal("Volume")) Then
                ' Volume is numeric in SQL but Int32 here: 3.0 becomes 3, and a value past
                ' Int32.MaxValue throws OverflowException.
                obj.Volume = Convert.ToInt32(.GetDecimal(.GetOrdinal("Volume")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Ouverture")) Then
                obj.Date_Ouverture = .GetDateTime(.GetOrdinal("Date_Ouverture"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Fermeture")) Then
                obj.Date_Fermeture = .GetDateTime(.GetOrdinal("Date_Fermeture"))
            End If

            If Not .IsDBNull(.GetOrdinal("Annee_Financiere")) Then
                ' Annee_Financiere is read with GetString, so the view must expose it as text
                ' rather than as a number.
                obj.Annee_Financiere = BaseDAL.EncodeString(.GetString(.GetOrdinal("Annee_Financiere")))
            End If

            If Not .IsDBNull(.GetOrdinal("Niveau_Confidentialite")) Then
                obj.Niveau_Confidentialite = Convert.ToInt32(.GetDecimal(.GetOrdinal("Niveau_Confidentialite")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Creation")) Then
                obj.Date_Creation = .GetDateTime(.GetOrdinal("Date_Creation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Modification")) Then
                obj.Date_Modification = .GetDateTime(.GetOrdinal("Date_Modification"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Creation")) Then
                obj.Usager_Creation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Creation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Modification")) Then
                obj.Usager_Modification = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Modification")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Consultation")) Then
                obj.Date_Consultation = .GetDateTime(.GetOrdinal("Date_Consultation"))
            End If

            If Not .IsDBNull(.GetOrdinal("Usager_Consultation")) Then
                obj.Usager_Consultation = BaseDAL.EncodeString(.GetString(.GetOrdinal("Usager_Consultation")))
            End If

            If Not .IsDBNull(.GetOrdinal("Date_Suppression")) Then
                obj.Date_Suppression = .GetDateTime(.GetOrdinal("Date_Suppression"))
            End If
        End With

        Return obj

    End Function

    '***********************************************************************
    Private Function CreateEtapeFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_SYST_ETAPE

        ' Creation de l'objet
        Dim obj As New EVDAVEL_SYST_ETAPE

        With objReader

            ' Every step column is optional, so an all-NULL row produces an object with nothing
            ' set. No column here is read as a key, so duplicate rows in the view become duplicate
            ' objects in the list.
            If Not .IsDBNull(.GetOrdinal("Convention_Code")) Then
                obj.Convention_Code = BaseDAL.EncodeString(.GetString(.GetOrdinal("Convention_Code")))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Dossier")) Then
                obj.ID_Dossier = .GetInt64(.GetOrdinal("ID_Dossier"))
            End If

            If Not .IsDBNull(.GetOrdinal("Dossier_UniteAdm")) Then
                obj.Dossier_UniteAdm = BaseDAL.EncodeString(.GetString(.GetOrdinal("Dossier_UniteAdm")))
            End If

            If Not .IsDBNull(.GetOrdinal("Dossier_CodeClass")) Then
                obj.Dossier_CodeClass = BaseDAL.EncodeString(.GetString(.GetOrdinal("Dossier_CodeClass")))
            End If

            If Not .IsDBNull(.GetOrdinal("No_suivi")) Then
                ' The view's column is spelled No_suivi while the property is No_Suivi. The name
                ' passed to GetOrdinal matches the SELECT text exactly.
                obj.No_Suivi = .GetInt64(.GetOrdinal("No_suivi"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Document")) Then
                obj.ID_Document = .GetInt64(.GetOrdinal("ID_Document"))
            End If

            If Not .IsDBNull(.GetOrdinal("Document_Titre")) Then
                obj.Document_Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("Document_Titre")))
            End If

            If Not .IsDBNull(.GetOrdinal("Repondant_Usager")) Then
                obj.Repondant_Usager = BaseDAL.EncodeString(.GetString(.GetOrdinal("Repondant_Usager")))
            End If

            If Not .IsDBNull(.GetOrdinal("Suivi_Statut")) Then
                obj.Suivi_Statut = BaseDAL.EncodeString(.GetString(.GetOrdinal("Suivi_Statut")))
            End If

            If Not .IsDBNull(.GetOrdinal("Document_Etat")) Then
                ' Document_Etat uses GetInt32, whereas Etat in the document mapper uses
                ' GetDecimal. This view must return an int here, or the getter throws
                ' InvalidCastException.
                obj.Document_Etat = .GetInt32(.GetOrdinal("Document_Etat"))
            End If

            If Not .IsDBNull(.GetOrdinal("Repondant_Nom")) Then
                obj.Repondant_Nom = BaseDAL.EncodeString(.GetString(.GetOrdinal("Repondant_Nom")))
            End If

            If Not .IsDBNull(.GetOrdinal("Repondant_Prenom")) Then
                obj.Repondant_Prenom = BaseDAL.EncodeString(.GetString(.GetOrdinal("Repondant_Prenom")))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Code")) Then
                obj.Commande_Code = BaseDAL.EncodeString(.GetString(.GetOrdinal("Commande_Code")))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Date_Transmis")) Then
                obj.Commande_Date_Transmis = .GetDateTime(.GetOrdinal("Commande_Date_Transmis"))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Date_Echeance")) Then
                obj.Commande_Date_Echeance = .GetDateTime(.GetOrdinal("Commande_Date_Echeance"))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Date_Completee")) Then
                obj.Commande_Date_Completee = .GetDateTime(.GetOrdinal("Commande_Date_Completee"))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Description")) Then
                obj.Commande_Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Commande_Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Modele")) Then
                obj.Commande_Modele = BaseDAL.EncodeString(.GetString(.GetOrdinal("Commande_Modele")))
            End If

            If Not .IsDBNull(.GetOrdinal("Commande_Sequence")) Then
                ' Command and action sequence numbers come back as decimals and are converted to
                ' Int32 with half-to-even rounding, so a fractional sequence would not survive
                ' unchanged.
                obj.Commande_Sequence = Convert.ToInt32(.GetDecimal(.GetOrdinal("Commande_Sequence")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Sequence")) Then
                obj.Action_Sequence = Convert.ToInt32(.GetDecimal(.GetOrdinal("Action_Sequence")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Code")) Then
                obj.Action_Code = BaseDAL.EncodeString(.GetString(.GetOrdinal("Action_Code")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Date_Completee")) Then
                obj.Action_Date_Completee = .GetDateTime(.GetOrdinal("Action_Date_Completee"))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_De")) Then
                obj.Action_De = BaseDAL.EncodeString(.GetString(.GetOrdinal("Action_De")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_A")) Then
                obj.Action_A = BaseDAL.EncodeString(.GetString(.GetOrdinal("Action_A")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Date_Transmis")) Then
                obj.Action_Date_Transmis = .GetDateTime(.GetOrdinal("Action_Date_Transmis"))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Date_Echeance")) Then
                obj.Action_Date_Echeance = .GetDateTime(.GetOrdinal("Action_Date_Echeance"))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Description")) Then
                obj.Action_Description = BaseDAL.EncodeString(.GetString(.GetOrdinal("Action_Description")))
            End If

            If Not .IsDBNull(.GetOrdinal("Action_Modele")) Then
                obj.Action_Modele = BaseDAL.EncodeString(.GetString(.GetOrdinal("Action_Modele")))
            End If

        End With

        Return obj

    End Function

    '***********************************************************************
    Private Function CreateDestinataireTacheFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As EVDAVEL_Vue_Destn_Tache

        ' Creation de l'objet
        Dim obj As New EVDAVEL_Vue_Destn_Tache

        With objReader

            ' Unlike the other mappers, this one null-checks ID_Unique, so a recipient row without
            ' an identifier still maps instead of aborting the load.
            If Not .IsDBNull(.GetOrdinal("ID_Unique")) Then
                obj.ID_Unique = .GetInt64(.GetOrdinal("ID_Unique"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Tache")) Then
                obj.ID_Tache = .GetInt64(.GetOrdinal("ID_Tache"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Destinataire")) Then
                obj.ID_Destinataire = .GetInt64(.GetOrdinal("ID_Destinataire"))
            End If

            If Not .IsDBNull(.GetOrdinal("ID_Fonction_Destinataire")) Then
                obj.ID_Fonction_Destinataire = .GetInt64(.GetOrdinal("ID_Fonction_Destinataire"))
            End If

            If Not .IsDBNull(.GetOrdinal("Copie_Conforme")) Then
                obj.Copie_Conforme = BaseDAL.EncodeString(.GetString(.GetOrdinal("Copie_Conforme")))
            End If

        End With

        Return obj

    End Function
#End Region


End Class
