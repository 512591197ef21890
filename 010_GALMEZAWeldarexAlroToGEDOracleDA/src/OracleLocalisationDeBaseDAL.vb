' Reads and writes rows of the SYGID_LOCALISATIONDEBASE table through the Oracle connection of the
' inherited session, and maps each row to a LocalisationDeBase entity. The insert, update and
' delete methods open their own transaction only when the session has none, and in that case they
' commit or roll it back themselves. Otherwise they run inside the caller's transaction and leave
' its outcome to the caller. The three read methods also bind their commands to the current
' transaction, and all of them build entities through one reader-mapping function that depends on
' the fixed column order of their SELECT lists. Failures are logged and rethrown as DALException
' with the method name, except the missing-record case of the read by id, which passes through
' unchanged.
Imports System.Data
Imports System.Text
Imports Oracle.DataAccess.Client

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED

''' <summary>
''' Couche Dal de la class LocalisationDeBase
''' </summary>
''' <remarks></remarks>
Public Class OracleLocalisationDeBaseDAL

    Inherits OracleObjetDAL
    Implements ILocalisationDeBaseDAL

    ''' <summary>
    ''' Format template for DALException messages. {0} receives the method name and the caller
    ''' appends the original exception text, giving for example "...execute the
    ''' 'SupprimerUneLocalisationDeBase' command on the Oracle data source: " followed by the Oracle
    ''' message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command " & _
    "on the Oracle data source: "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne l'ensemble des colonnes de la table LocalisationDeBase
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Private Const SQLFETCHLOCALISATIONDEBASE As String = _
    "SELECT IDLOCALISATIONDEBASE, " & _
           "IDCONVENTION, " & _
           "IDDOSSIERPHYSIQUE, " & _
           "DESCRIPTION, " & _
           "LOCAL, " & _
           "RANGEE, " & _
           "ETAGERE, " & _
           "TABLETTE, " & _
           "CLASSEUR, " & _
           "TIROIR, " & _
           "BOITE, " & _
           "MICROFILM, " & _
           "DISPOSITION, " & _
           "REFERENCE, " & _
           "IDDEPOT, " & _
           "CREELE, " & _
           "CREEPAR, " & _
           "MODIFIELE, " & _
           "MODIFIEPAR " & _
    "FROM SYGID_LOCALISATIONDEBASE"

    ''' <summary>
    ''' Member containing the logger
    ''' </summary>
    ''' <remarks></remarks>
    Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Exposes the session's connection typed as an OracleConnection. The CType conversion throws
    ''' InvalidCastException if the session holds any other kind of connection, so this class only
    ''' works with an Oracle session.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode permettant a l'utilisateur d'insérer une Localisation de Base
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <param name="NewLocalisationDeBase"></param>
    ''' -----------------------------------------------------------------------------

    Public Sub InsererUneLocalisationDeBase(ByVal NewLocalisationDeBase As LocalisationDeBase) Implements ILocalisationDeBaseDAL.InsererUneLocalisationDeBase

        ' Declared outside the Try so the Finally block can dispose it. It stays Nothing if
        ' construction is never reached.
        Dim cmdToExecute As OracleCommand = Nothing
        Dim blnTransactionFlag As Boolean

        ' The flag records that this call opened the transaction. Only in that case does the call
        ' commit or roll back. When a caller has already opened a transaction, the insert joins it
        ' and the caller decides the outcome.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnTransactionFlag = True
            Session.BeginTransaction()
        End If

        ' BeginTransaction runs before this Try, so a failure to open the transaction propagates
        ' as thrown, without logging or DALException wrapping.
        Try
            cmdToExecute = New OracleCommand
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = ConnexionOracle
            ' Enlists the command in the session's current transaction, whether it was just opened
            ' above or inherited from the caller.
            Session.BindToTransaction(cmdToExecute)

            ' The INSERT sits in an anonymous PL/SQL block so its RETURNING clause can hand the
            ' value stored in IDLOCALISATIONDEBASE back through the :IDRETURN bind variable. That
            ' column is absent from the column list because this code never supplies it.
            cmdToExecute.CommandText = _
                " DECLARE IDRETURN NUMBER(16); BEGIN " & _
                "INSERT INTO SYGID_LOCALISATIONDEBASE " & _
                       "(IDCONVENTION, " & _
                        "IDDOSSIERPHYSIQUE, " & _
                        "DESCRIPTION, " & _
                        "LOCAL, " & _
                        "RANGEE, " & _
                        "ETAGERE, " & _
                        "TABLETTE, " & _
                        "CLASSEUR, " & _
                        "TIROIR, " & _
                        "BOITE, " & _
                        "MICROFILM, " & _
                        "DISPOSITION, " & _
                        "REFERENCE, " & _
                        "IDDEPOT, " & _
                        "CREELE, " & _
                        "CREEPAR, " & _
                        "MODIFIELE, " & _
                        "MODIFIEPAR) " & _
                "VALUES (:idConvention, " & _
                        ":idDosPhys, " & _
                        ":description, " & _
                        ":local, " & _
                        ":rangee, " & _
                        ":etagere, " & _
                        ":tablette, " & _
                        ":classeur, " & _
                        ":tiroir, " & _
                        ":boite, " & _
                        ":microfilm, " & _
                        ":disposition, " & _
                        ":reference, " & _
                        ":idDepot, " & _
                        ":Creele, " & _
                        ":CreePar, " & _
                        ":Modifiele, " & _
                        ":ModifiePar" & _
                       ") returning IDLOCALISATIONDEBASE into :IDRETURN; " & _
                       "END; "

            ' Parameters are added in the same order as their placeholders appear in the
            ' statement, and the output parameter comes last. A new column should therefore be
            ' placed at the matching position in both.
            With NewLocalisationDeBase
                OracleCommon.AddParamToCommand(cmdToExecute, "idConvention", OracleDbType.Int64, .IdConvention)

                OracleCommon.AddParamToCommand(cmdToExecute, "idDosPhys", OracleDbType.Int64, .IdDossierPhysique)

                OracleCommon.AddParamToCommand(cmdToExecute, "description", OracleDbType.Varchar2, .Description)

                OracleCommon.AddParamToCommand(cmdToExecute, "local", OracleDbType.Varchar2, .Local)

                OracleCommon.AddParamToCommand(cmdToExecute, "rangee", OracleDbType.Varchar2, .Rangee)

                OracleCommon.AddParamToCommand(cmdToExecute, "etagere", OracleDbType.Varchar2, .Etagere)

                OracleCommon.AddParamToCommand(cmdToExecute, "tablette", OracleDbType.Varchar2, .Tablette)

                OracleCommon.AddParamToCommand(cmdToExecute, "classeur", OracleDbType.Varchar2, .Classeur)

                OracleCommon.AddParamToCommand(cmdToExecute, "tiroir", OracleDbType.Varchar2, .Tiroir)

                OracleCommon.AddParamToCommand(cmdToExecute, "boite", OracleDbType.Varchar2, .Boite)

                OracleCommon.AddParamToCommand(cmdToExecute, "microfilm", OracleDbType.Varchar2, .MicroFilm)

                OracleCommon.AddParamToCommand(cmdToExecute, "disposition", OracleDbType.Varchar2, .Disposition)

                OracleCommon.AddParamToCommand(cmdToExecute, "reference", OracleDbType.Varchar2, .Reference)

                ' A depot id of zero is treated as no depot and stored as NULL. An IdDepot of 0
                ' converts to "0" and binds DBNull, while 42 converts to "42" and binds 42
                ' unchanged.
                If (CType(.IdDepot, String) = "0") Then
                    OracleCommon.AddParamToCommand(cmdToExecute, "idDepot", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmdToExecute, "idDepot", OracleDbType.Int64, .IdDepot)
                End If

                ' Called before the four audit parameters are bound, so the creation and
                ' modification values sent are those the entity holds after this call.
                .ModifyDateCreeUserProperties()

                OracleCommon.AddParamToCommand(cmdToExecute, "Creele", OracleDbType.TimeStamp, .CreerLe)

                OracleCommon.AddParamToCommand(cmdToExecute, "CreePar", OracleDbType.Varchar2, .CreerPar)

                OracleCommon.AddParamToCommand(cmdToExecute, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)

                OracleCommon.AddParamToCommand(cmdToExecute, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                ' Output parameter that receives the new key from the RETURNING clause. Its name
                ' must match the :IDRETURN placeholder in the block.
                Dim prmIdReturn As OracleParameter = New OracleParameter()
                prmIdReturn.OracleDbType = OracleDbType.Int64
                prmIdReturn.ParameterName = "IDRETURN"
                prmIdReturn.Direction = ParameterDirection.Output
                cmdToExecute.Parameters.Add(prmIdReturn)

                ' The output parameter holds a value only after this executes. Its Value is turned
                ' into text and parsed into a Long so the caller's entity carries its new id.
                ' Inside a caller's transaction, that id refers to a row that is not yet
                ' committed.
                cmdToExecute.ExecuteNonQuery()
                'on récupère la valeur du nouvel ID après insertion
                .IdLocalisationDeBase = Long.Parse(prmIdReturn.Value.ToString())

            End With

            ' Commits only a transaction this call opened.
            If (blnTransactionFlag = True) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rollback is limited to a transaction opened here. A caller's transaction is left for
            ' the caller to roll back after catching the DALException.
            If (blnTransactionFlag = True) Then
                Session.RollbackTransaction()
            End If

            ' Logs with the exception attached before wrapping, so the database error is recorded
            ' even if callers discard the rethrown one.
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneLocalisationDeBase' ", ex)
            ' Every failure, including a failure to parse the returned id, becomes a DALException.
            ' Its message combines ERRORMESSAGE with the original text, and it keeps the original
            ' as inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneLocalisationDeBase") & ex.Message, ex)
        Finally
            ' Runs on both the success and failure paths, after the commit or rollback.
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try
    End Sub


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode permettant a l'utilisateur de mettre a jour une Localisation de Base
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <param name="oLocalisationDeBase"></param>
    ''' -----------------------------------------------------------------------------
    Public Sub MettreAJourUneLocalisationDeBase(ByVal oLocalisationDeBase As LocalisationDeBase) Implements ILocalisationDeBaseDAL.MettreAJourUneLocalisationDeBase
        Dim cmdToExecute As OracleCommand = Nothing
        Dim blnTransactionFlag As Boolean

        ' Same transaction ownership rule as the insert: begin, commit and roll back only when no
        ' transaction was active on entry.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnTransactionFlag = True
            Session.BeginTransaction()
        End If

        Try
            cmdToExecute = New OracleCommand
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = ConnexionOracle
            Session.BindToTransaction(cmdToExecute)

            ' CREELE and CREEPAR are absent from the SET list, so an update never alters the
            ' creation audit columns and keeps the values stored at insert.
            cmdToExecute.CommandText = _
                "UPDATE SYGID_LOCALISATIONDEBASE SET " & _
                        "IDCONVENTION = :idConvention, " & _
                        "IDDOSSIERPHYSIQUE = :idDosPhys, " & _
                        "DESCRIPTION = :description, " & _
                        "LOCAL = :local, " & _
                        "RANGEE = :rangee, " & _
                        "ETAGERE = :etagere, " & _
                        "TABLETTE = :tablette, " & _
                        "CLASSEUR = :classeur, " & _
                        "TIROIR = :tiroir, " & _
                        "BOITE = :boite, " & _
                        "MICROFILM = :microfilm, " & _
                        "DISPOSITION = :disposition, " & _
                        "REFERENCE = :reference, " & _
                        "IDDEPOT = :idDepot, " & _
                        "MODIFIELE=:Modifiele, " & _
                        "MODIFIEPAR=:ModifiePar " & _
                "WHERE IDLOCALISATIONDEBASE = :idLocDeBase"

            With oLocalisationDeBase
                OracleCommon.AddParamToCommand(cmdToExecute, "idConvention", OracleDbType.Int64, .IdConvention)

                OracleCommon.AddParamToCommand(cmdToExecute, "idDosPhys", OracleDbType.Int64, .IdDossierPhysique)

                OracleCommon.AddParamToCommand(cmdToExecute, "description", OracleDbType.Varchar2, .Description)

                OracleCommon.AddParamToCommand(cmdToExecute, "local", OracleDbType.Varchar2, .Local)

                OracleCommon.AddParamToCommand(cmdToExecute, "rangee", OracleDbType.Varchar2, .Rangee)

                OracleCommon.AddParamToCommand(cmdToExecute, "etagere", OracleDbType.Varchar2, .Etagere)

                OracleCommon.AddParamToCommand(cmdToExecute, "tablette", OracleDbType.Varchar2, .Tablette)

                OracleCommon.AddParamToCommand(cmdToExecute, "classeur", OracleDbType.Varchar2, .Classeur)

                OracleCommon.AddParamToCommand(cmdToExecute, "tiroir", OracleDbType.Varchar2, .Tiroir)

                OracleCommon.AddParamToCommand(cmdToExecute, "boite", OracleDbType.Varchar2, .Boite)

                OracleCommon.AddParamToCommand(cmdToExecute, "microfilm", OracleDbType.Varchar2, .MicroFilm)

                OracleCommon.AddParamToCommand(cmdToExecute, "disposition", OracleDbType.Varchar2, .Disposition)

                OracleCommon.AddParamToCommand(cmdToExecute, "reference", OracleDbType.Varchar2, .Reference)

                ' Same zero-to-NULL rule for the depot as in the insert, so a depot of 0 clears
                ' the column.
                If (CType(.IdDepot, String) = "0") Then
                    OracleCommon.AddParamToCommand(cmdToExecute, "idDepot", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmdToExecute, "idDepot", OracleDbType.Int64, .IdDepot)
                End If

                ' Called before ModifieLe and ModifiePar are bound, so the modification values
                ' sent are those on the entity after this call.
                .ModifyDateModifUserProperties()

                OracleCommon.AddParamToCommand(cmdToExecute, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)

                OracleCommon.AddParamToCommand(cmdToExecute, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                ' Bound last, matching the position of the WHERE placeholder at the end of the
                ' statement.
                OracleCommon.AddParamToCommand(cmdToExecute, "idLocDeBase", OracleDbType.Int64, .IdLocalisationDeBase)

            End With

            ' The affected-row count is not examined, so an id matching no row finishes without
            ' error and nothing changes.
            cmdToExecute.ExecuteNonQuery()

            If (blnTransactionFlag = True) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (blnTransactionFlag = True) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneLocalisationDeBase'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneLocalisationDeBase") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode permettant a l'utilisateur de récupérer une Localisation de Base
    ''' </summary>
    ''' <param name="idLocalisationDeBase">ID de la Localisation de Base à récupérer</param>
    ''' <returns>La Localisation de Base demandée</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Function ObtenirUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) As LocalisationDeBase Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBase
        ' Stays Nothing until a row is read. The path with no matching row throws instead of
        ' returning it.
        Dim objEntiteRetour As LocalisationDeBase = Nothing
        Dim cmdToExecute As OracleCommand = New OracleCommand()
        Dim drResult As OracleDataReader = Nothing

        cmdToExecute.CommandType = CommandType.Text
        cmdToExecute.Connection = ConnexionOracle
        ' Runs the read in the session's active transaction, if any, so it shares that transaction
        ' with preceding writes on the same session.
        Session.BindToTransaction(cmdToExecute)

        ' The column order of this list must match the ordinals used by
        ' CreateLocDeBaseObjectFromDataReader.
        cmdToExecute.CommandText = _
            "SELECT IDLOCALISATIONDEBASE, " & _
                   "IDCONVENTION, " & _
                   "IDDOSSIERPHYSIQUE, " & _
                   "DESCRIPTION, " & _
                   "LOCAL, " & _
                   "RANGEE, " & _
                   "ETAGERE, " & _
                   "TABLETTE, " & _
                   "CLASSEUR, " & _
                   "TIROIR, " & _
                   "BOITE, " & _
                   "MICROFILM, " & _
                   "DISPOSITION, " & _
                   "REFERENCE, " & _
                   "IDDEPOT, " & _
                   "CREELE, " & _
                   "CREEPAR, " & _
                   "MODIFIELE, " & _
                   "MODIFIEPAR " & _
            "FROM SYGID_LOCALISATIONDEBASE " & _
            "WHERE IDLOCALISATIONDEBASE = :idLocDeBase"

        OracleCommon.AddParamToCommand(cmdToExecute, "idLocBase", OracleDbType.Int64, idLocalisationDeBase)

        Try
            ' SingleRow lets the provider stop after the first row, and only that row is mapped.
            drResult = cmdToExecute.ExecuteReader(CommandBehavior.SingleRow)
            If drResult.Read() = True Then
                objEntiteRetour = CreateLocDeBaseObjectFromDataReader(drResult)
            Else
                ' An absent id is reported with a dedicated exception rather than a Nothing
                ' return, unlike the lookup by physical file below.
                Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & idLocalisationDeBase & " in table LocalisationDeBase.")
            End If
        Catch recordInexistant As RecordInexistantException
            ' Rethrown unchanged so the general handler does not wrap it in a DALException.
            ' Callers can then tell a missing record from a database error.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du SubdGroupe ID #" & idLocalisationDeBase)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBase") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only if it was opened and is still open.
            If Not drResult Is Nothing Then
                If Not drResult.IsClosed Then
                    drResult.Close()
                    drResult.Dispose()
                End If
            End If
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try

        ' Reached only when a row was read, since every other path leaves through a throw.
        Return objEntiteRetour
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode permettant a l'utilisateur de récupérer toutes les Localisations de Base
    ''' </summary>
    ''' <returns>La liste des localisations de Base</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Function ObtenirUneLocalisationDeBaseList() As LocalisationDeBaseList Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBaseList
        ' Created before the query so an empty table yields an empty list rather than Nothing.
        Dim objResultList As LocalisationDeBaseList = New LocalisationDeBaseList()
        Dim cmdToExecute As OracleCommand = New OracleCommand()
        Dim drResult As OracleDataReader = Nothing

        cmdToExecute.CommandType = CommandType.Text
        cmdToExecute.Connection = ConnexionOracle
        Session.BindToTransaction(cmdToExecute)

        ' Reuses the shared unfiltered SELECT, whose column order matches the mapping function.
        ' Every row of the table is returned, in no guaranteed order since there is no ORDER BY.
        cmdToExecute.CommandText = SQLFETCHLOCALISATIONDEBASE

        Try
            drResult = cmdToExecute.ExecuteReader()
            ' One entity per row, appended in the order the reader delivers them.
            Do While drResult.Read() = True
                objResultList.Add(CreateLocDeBaseObjectFromDataReader(drResult))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du SubdGroupe ID #")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBaseList") & ex.Message, ex)
        Finally
            If Not drResult Is Nothing Then
                If Not drResult.IsClosed Then
                    drResult.Close()
                    drResult.Dispose()
                End If
            End If
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try

        ' The returned list may be empty but is never Nothing.
        Return objResultList
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne la LocalisationDeBase associé à un dosPhys
    ''' </summary>
    ''' <param name="idDosPhysique">id du dosPhys</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Function ObtenirUneLocalisationDeBaseSelonDosPhys(ByVal idDosPhysique As Long) As LocalisationDeBase Implements ILocalisationDeBaseDAL.ObtenirUneLocalisationDeBaseSelonDosPhys
        ' Remains Nothing when no row matches. Callers must test for Nothing, since this lookup
        ' throws no missing-record exception.
        Dim objEntiteRetour As LocalisationDeBase = Nothing
        Dim cmdToExecute As OracleCommand = New OracleCommand()
        Dim drResult As OracleDataReader = Nothing

        cmdToExecute.CommandType = CommandType.Text
        cmdToExecute.Connection = ConnexionOracle
        Session.BindToTransaction(cmdToExecute)

        ' Filters on the physical file id instead of the key. The column list keeps the same order
        ' so the shared mapping function applies.
        cmdToExecute.CommandText = _
            "SELECT IDLOCALISATIONDEBASE, " & _
                   "IDCONVENTION, " & _
                   "IDDOSSIERPHYSIQUE, " & _
                   "DESCRIPTION, " & _
                   "LOCAL, " & _
                   "RANGEE, " & _
                   "ETAGERE, " & _
                   "TABLETTE, " & _
                   "CLASSEUR, " & _
                   "TIROIR, " & _
                   "BOITE, " & _
                   "MICROFILM, " & _
                   "DISPOSITION, " & _
                   "REFERENCE, " & _
                   "IDDEPOT, " & _
                   "CREELE, " & _
                   "CREEPAR, " & _
                   "MODIFIELE, " & _
                   "MODIFIEPAR " & _
            "FROM SYGID_LOCALISATIONDEBASE " & _
            "WHERE IDDOSSIERPHYSIQUE = :idDosPhysique"

        OracleCommon.AddParamToCommand(cmdToExecute, "idDosPhysique", OracleDbType.Int64, idDosPhysique)

        Try
            ' SingleRow with no ORDER BY means that if several rows share the physical file id,
            ' only one is read, and the query does not determine which.
            drResult = cmdToExecute.ExecuteReader(CommandBehavior.SingleRow)
            If drResult.Read() = True Then
                objEntiteRetour = CreateLocDeBaseObjectFromDataReader(drResult)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du Dossier physique ID #" & idDosPhysique)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneLocalisationDeBase") & ex.Message, ex)
        Finally
            If Not drResult Is Nothing Then
                If Not drResult.IsClosed Then
                    drResult.Close()
                    drResult.Dispose()
                End If
            End If
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try

        Return objEntiteRetour
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode permettant a l'utilisateur de supprimer une Localisation de Base
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <param name="idLocalisationDeBase">ID de la Localisation de Base a supprimer</param>
    ''' -----------------------------------------------------------------------------

    Public Sub SupprimerUneLocalisationDeBase(ByVal idLocalisationDeBase As Long) Implements ILocalisationDeBaseDAL.SupprimerUneLocalisationDeBase

        Dim cmdToExecute As OracleCommand = Nothing
        Dim blnTransactionFlag As Boolean

        ' Same transaction ownership rule as the insert and update.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnTransactionFlag = True
            Session.BeginTransaction()
        End If

        Try
            cmdToExecute = New OracleCommand
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = ConnexionOracle
            Session.BindToTransaction(cmdToExecute)

            ' The FROM keyword is optional in an Oracle DELETE, so this form targets the table
            ' directly.
            cmdToExecute.CommandText = _
               "DELETE SYGID_LOCALISATIONDEBASE " & _
               "WHERE IDLOCALISATIONDEBASE = :idLocDeBase"

            OracleCommon.AddParamToCommand(cmdToExecute, "idLocBase", OracleDbType.Int64, idLocalisationDeBase)

            ' As with the update, the row count is ignored, so deleting an id that does not exist
            ' completes silently.
            cmdToExecute.ExecuteNonQuery()

            If (blnTransactionFlag = True) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (blnTransactionFlag = True) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUneLocalisationDeBase'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUneLocalisationDeBase") & ex.Message, ex)
        Finally
            If Not cmdToExecute Is Nothing Then cmdToExecute.Dispose()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fonction permettant d'encapuler la création de l'objet du 
    ''' </summary>
    ''' <param name="objReader">DataReader</param>
    ''' <returns>Objet LocalisationDeBase</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function CreateLocDeBaseObjectFromDataReader(ByRef objReader As OracleDataReader) As LocalisationDeBase
        ' A new entity whose properties keep their initial values for each NULL column.
        Dim objResultEntite As LocalisationDeBase = New LocalisationDeBase

        With objReader
            ' Ordinals 0 to 18 follow the SELECT lists used by the three read methods. Reordering
            ' those columns without changing these indexes would assign values to the wrong
            ' properties or make the typed getters fail.
            If Not .IsDBNull(0) Then objResultEntite.IdLocalisationDeBase = .GetInt64(0)
            If Not .IsDBNull(1) Then objResultEntite.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then objResultEntite.IdDossierPhysique = .GetInt64(2)
            ' Text columns go through BaseDAL.EncodeString before being stored on the entity,
            ' while numeric and date columns are assigned directly.
            If Not .IsDBNull(3) Then objResultEntite.Description = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objResultEntite.Local = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objResultEntite.Rangee = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objResultEntite.Etagere = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objResultEntite.Tablette = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objResultEntite.Classeur = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objResultEntite.Tiroir = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objResultEntite.Boite = BaseDAL.EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then objResultEntite.MicroFilm = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objResultEntite.Disposition = BaseDAL.EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objResultEntite.Reference = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objResultEntite.IdDepot = .GetInt64(14)
            ' Dates are read with GetDateTime, the counterpart of the TimeStamp parameters bound
            ' when writing.
            If Not .IsDBNull(15) Then objResultEntite.CreerLe = .GetDateTime(15)
            If Not .IsDBNull(16) Then objResultEntite.CreerPar = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objResultEntite.ModifieLe = .GetDateTime(17)
            If Not .IsDBNull(18) Then objResultEntite.ModifiePar = BaseDAL.EncodeString(.GetString(18))
        End With

        ' Returned to the read methods, which own the reader and close it afterwards.
        Return objResultEntite
    End Function
End Class
