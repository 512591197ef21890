' Reads and writes rows of the Oracle "objet" table for GEDObjet instances: fetch by ID, insert,
' full update, soft delete to the recycle bin, restore, permanent delete, and a few scalar
' lookups. Every command runs on the Session's connection and is bound to its transaction; each
' writing method opens its own transaction only when none is active, so calls nested inside a
' caller's transaction join it and leave the commit or rollback to that caller. Inserts, updates,
' deletes and restores also stamp the content dates of the parent folder through
' UpdateContentDatesOfParent, which reuses UpdateObjet. The deletion counter kept by Parametres
' and the retention calendar stored through ICalendrierDAL are kept in step with these writes.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Column values cross between Oracle and GEDObjet only in this class: parameters are bound by name
''' on writes, while reads go by column ordinal through CreateObjObjectFromDataReader.
''' </summary>
Public Class OracleObjetDAL
    Inherits BaseDAL
    Implements IObjetDAL

    ''' <summary>
    ''' The {0} slot takes the name of the failing method, and the inner exception's message is
    ''' appended after the colon, so a failed insert reads "...execute the 'SaveObjet' command..."
    ''' followed by the Oracle text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order is a contract with CreateObjObjectFromDataReader, which reads these 27
    ''' columns by ordinal 0 to 26; adding, removing or moving a column here means changing the
    ''' matching index there. There is no WHERE clause, so callers append their own filter.
    ''' </summary>
    Const SQLFETCHOBJET As String = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, confidentialitylevel, consultele, consultepar, contenuconsultele, contenuconsultepar, contenumodifiele, contenumodifiepar, marqueur, corbeilleLe, corbeillePar, modifmarqueurusager, jsonStructureTitre FROM objet"


    '******************************************************************************
    ' Private member declarations
    '******************************************************************************
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    '******************************************************************************
    ' Interface Methods
    '******************************************************************************
    Protected Sub FetchObjet(objObjet As GEDObjet) Implements IObjetDAL.FetchObjet
        ' Loads the row and then the retention calendar as well, the same as calling the
        ' two-argument overload with True.
        FetchObjet(objObjet, True)
    End Sub

    ''' <summary>
    ''' Fills the passed object in place from the row whose id equals objObjet.ID. A missing row
    ''' surfaces as RecordInexistantException; any other failure is logged and wrapped in
    ''' DALException.
    ''' </summary>
    Protected Sub FetchObjet(objObjet As GED.GEDObjet, loadAllInfos As Boolean) Implements IObjetDAL.FetchObjet
        Dim objGedObjet As GED.GEDObjet = objObjet
        Dim objDataReader As OracleDataReader = Nothing

        ' The base SELECT gets its filter here; "dataId" is the name used when the parameter is
        ' added below.
        Dim objDataCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHOBJET & " WHERE id = :dataId", DataSourceConnection)
        ' Binding to the session transaction lets this read see rows written earlier in the same
        ' transaction that are not yet committed.
        Session.BindToTransaction(objDataCommand)
        OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, objObjet.ID)
        Try
            ' SingleRow is enough because id is looked up by equality, and only the first row is
            ' read in any case.
            objDataReader = objDataCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objDataReader.Read() Then
                objGedObjet = CreateObjObjectFromDataReader(objDataReader, objGedObjet)
            Else
                ' Thrown inside the Try, this exception is caught by the first Catch and rethrown
                ' unchanged, so callers can tell "not found" apart from a database error, which
                ' becomes a DALException.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à l'objet ID #" & objObjet.ID)
            End If
        Catch notFoundEx As RecordInexistantException
            'REM : Propagation de l'exception !!!!
            Throw
        Catch ex As Exception
            ' Every failure other than "not found" is logged here before being wrapped, so the log
            ' holds the original exception and stack.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjet") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only when it is still open; the command is
            ' disposed on every path, including when the reader failed to open.
            If objDataReader IsNot Nothing Then
                If Not objDataReader.IsClosed Then
                    objDataReader.Close()
                    objDataReader.Dispose()
                End If
            End If
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try

        ' The calendar is read after the reader and command have been released. An error from that
        ' read is not wrapped by the Catch blocks above, and a missing calendar leaves
        ' CalendrierConservation set to Nothing.
        If loadAllInfos Then
            objGedObjet.CalendrierConservation = fetchCalendrierClassification(objGedObjet.ID)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new row, writes the generated id back into newObjet.ID, stamps the parent folder,
    ''' and saves the retention calendar if one is attached, all inside one transaction.
    ''' </summary>
    Protected Sub SaveObjet(newObjet As GED.GEDObjet) Implements IObjetDAL.SaveObjet
        ' Transaction gestion variables
        Dim transactionStarted As Boolean
        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        ' A transaction is opened only when the session has none. transactionStarted then records
        ' ownership, so commit and rollback below run only for the transaction this method began,
        ' and an outer caller's transaction is left to that caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        objDataCommand = New OracleCommand()
        objDataCommand.CommandType = CommandType.Text
        objDataCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objDataCommand)
        objDataCommand.BindByName = True

        ' An anonymous PL/SQL block is used so that the RETURNING clause can hand the new id back
        ' through the :IDRETURN output parameter. Supprime is written as the literal 'N', so every
        ' new row starts outside the recycle bin.
        objDataCommand.CommandText = " DECLARE IDRETURN NUMBER(16); " &
            "BEGIN INSERT INTO objet " &
            "(idparent, modifiele, creele, titre, description, type, creepar, modifiepar, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, marqueur, modifmarqueurusager, jsonStructureTitre) " &
            "VALUES (:idParent, :Modifiele, :Creele, :Titre, :Description, :Type, :CreerPar, :ModifierPar, :SID, :idConv, :icone, 'N', :iduniteadministrative, :idconfidentiality, :marqueur, :modifmarqueurusager, :jsonStructureTitre) returning ID into :IDRETURN; " &
            "END; "

        ' This runs before any date or user property is read, so whatever it sets on newObjet is
        ' what gets bound. A Microsoft 365 creation or modification date later than Date.MinValue
        ' then overrides CreerLe or ModifieLe, and the object keeps the overridden value.
        newObjet.ModifyDateCreeUserProperties()

        If newObjet.CreatedDateMicrosoft365 > Date.MinValue Then
            newObjet.CreerLe = newObjet.CreatedDateMicrosoft365
        End If
        OracleCommon.AddParamToCommand(objDataCommand, "Creele", OracleDbType.TimeStamp, newObjet.CreerLe)
        OracleCommon.AddParamToCommand(objDataCommand, "CreerPar", OracleDbType.Varchar2, newObjet.CreerPar)
        If newObjet.ModifiedDateMicrosoft365 > Date.MinValue Then
            newObjet.ModifieLe = newObjet.ModifiedDateMicrosoft365
        End If
        OracleCommon.AddParamToCommand(objDataCommand, "Modifiele", OracleDbType.TimeStamp, newObjet.ModifieLe)
        OracleCommon.AddParamToCommand(objDataCommand, "ModifierPar", OracleDbType.Varchar2, newObjet.ModifiePar)
        OracleCommon.AddParamToCommand(objDataCommand, "idParent", OracleDbType.Int64, newObjet.IDParent)
        OracleCommon.AddParamToCommand(objDataCommand, "Titre", OracleDbType.Varchar2, newObjet.Titre)
        OracleCommon.AddParamToCommand(objDataCommand, "Description", OracleDbType.Varchar2, newObjet.description)
        ' The enum is stored as its integer value; CreateObjObjectFromDataReader reads it back
        ' with GetInt32 from the same column.
        OracleCommon.AddParamToCommand(objDataCommand, "Type", OracleDbType.Int32, CInt(newObjet.Type))
        'ajouté pour la gestion par organisation
        OracleCommon.AddParamToCommand(objDataCommand, "SID", OracleDbType.Varchar2, newObjet.GetSID())
        OracleCommon.AddParamToCommand(objDataCommand, "idConv", OracleDbType.Int64, newObjet.IdConvention)

        ' A Nothing icon number is stored as NULL. Zero unit IDs and -1 confidentiality IDs get
        ' the same treatment below, and empty strings also become NULL. These sentinels are what
        ' the object holds when there is no value.
        If newObjet.NumeroIcone Is Nothing Then
            OracleCommon.AddParamToCommand(objDataCommand, "icone", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "icone", OracleDbType.Varchar2, newObjet.NumeroIcone)
        End If

        'ajouté pour le 4.1
        If newObjet.IdUniteAdministrative = 0 Then
            ' A unit ID of 0 is written as NULL, which is the case CheckDuplicateObject matches
            ' with ":idUniteAdmin = 0 AND IDUNITEADMINISTRATIVE IS NULL".
            OracleCommon.AddParamToCommand(objDataCommand, "iduniteadministrative", OracleDbType.Int64, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "iduniteadministrative", OracleDbType.Int64, newObjet.IdUniteAdministrative)
        End If
        ' -1 is the "no confidentiality" sentinel here, unlike the unit ID, where 0 plays that
        ' role; any other value, including 0, is stored as given.
        If newObjet.IdConfidentiality = -1 Then
            OracleCommon.AddParamToCommand(objDataCommand, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "idconfidentiality", OracleDbType.Int64, newObjet.IdConfidentiality)
        End If

        'fonctionnalité marqueur
        OracleCommon.AddParamToCommand(objDataCommand, "marqueur", OracleDbType.Int16, newObjet.Marqueur)

        If String.IsNullOrEmpty(newObjet.ModifMarqueurUsager) Then
            OracleCommon.AddParamToCommand(objDataCommand, "modifmarqueurusager", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "modifmarqueurusager", OracleDbType.Varchar2, newObjet.ModifMarqueurUsager)
        End If

        If String.IsNullOrEmpty(newObjet.JsonStructureTitre) Then
            OracleCommon.AddParamToCommand(objDataCommand, "jsonStructureTitre", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "jsonStructureTitre", OracleDbType.Varchar2, newObjet.JsonStructureTitre)
        End If

        ' Ajout du paramètre out
        Dim myParam As OracleParameter = New OracleParameter()
        ' The output parameter must be named IDRETURN to match the bind variable in the PL/SQL
        ' block, because the command binds by name.
        myParam.OracleDbType = OracleDbType.Int64
        myParam.ParameterName = "IDRETURN"
        myParam.Direction = ParameterDirection.Output
        objDataCommand.Parameters.Add(myParam)

        Try
            objDataCommand.ExecuteNonQuery()
            ' The generated id comes back as an Oracle-typed value, so it is turned into text and
            ' parsed into an Int64 before anything that needs the new ID runs.
            newObjet.ID = Int64.Parse(myParam.Value.ToString())
            ' An IDParent of 0 or less means a top-level object, so no parent row is touched.
            ' Otherwise the parent's content-modified date and user become this object's ModifieLe
            ' and ModifiePar.
            If newObjet.IDParent > 0 Then
                UpdateContentDatesOfParent(newObjet.IDParent, Nothing, String.Empty, newObjet.ModifieLe, newObjet.ModifiePar)
            End If
            ' The calendar is saved only after the new ID is known, because SauvegardeCalendrier
            ' keys the calendar on that ID.
            If newObjet.CalendrierConservation IsNot Nothing Then
                SauvegardeCalendrier(newObjet.CalendrierConservation, newObjet.ID)
            End If

            ' The insert, the parent stamp and the calendar save are committed together, so none
            ' of them persists without the others when this method owns the transaction.
            If transactionStarted Then Session.CommitTransaction()
        Catch ex As Exception
            ' When a caller's transaction is in use, nothing is rolled back here; the DALException
            ' thrown next leaves that decision to the caller.
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveObjet") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites every column in the SET list from objObjet, so the object should hold current
    ''' values for all of them, typically loaded through FetchObjet. Passing updateDates = False
    ''' keeps the modification stamp and skips the parent update; passing updateCalender = False
    ''' skips the calendar save.
    ''' </summary>
    Protected Sub UpdateObjet(objObjet As GEDObjet, Optional updateDates As Boolean = True, Optional updateCalender As Boolean = True) Implements IObjetDAL.UpdateObjet
        ' Transaction gestion variables
        Dim transactionStarted As Boolean
        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        ' This follows the same rule as SaveObjet: a transaction is opened only when none is
        ' active. The calls from UpdateContentDatesOfParent and UpdateViewingDate therefore join
        ' the transaction already in progress.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        objDataCommand = New OracleCommand()
        objDataCommand.CommandType = CommandType.Text
        objDataCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objDataCommand)
        objDataCommand.BindByName = True

        ' creele, creepar, idConvention, supprime and the recycle-bin columns are not in the list,
        ' so this update never changes them. idConvention is changed only through
        ' UpdateIdConvention, and supprime only through delete and restore.
        objDataCommand.CommandText = "UPDATE objet SET " &
        "idParent = :idParent, " &
        "modifiele = :Modifiele, " &
        "titre = :Titre, " &
        "description = :Description, " &
        "modifiepar = :ModifierPar, " &
        "type = :Type, " &
        "ObjetSecureSID = :SID, " &
        "Icone = :icone, " &
        "iduniteadministrative=:iduniteadministrative, " &
        "idconfidentiality=:idconfidentiality, " &
        "consultele=:consultele, " &
        "consultepar=:consultepar, " &
        "contenuconsultele=:contenuconsultele, " &
        "contenuconsultepar=:contenuconsultepar, " &
        "contenumodifiele=:contenumodifiele, " &
        "contenumodifiepar=:contenumodifiepar, " &
        "marqueur=:marqueur, " &
        "modifmarqueurusager=:modifmarqueurusager, " &
        "jsonStructureTitre=:jsonStructureTitre " &
        " WHERE id = :dataId"

        ' The Microsoft 365 override just below applies even when updateDates is False. A parent
        ' refreshed by UpdateContentDatesOfParent can therefore still have its ModifieLe replaced
        ' if it carries a Microsoft 365 modification date.
        If updateDates Then
            objObjet.ModifyDateModifUserProperties()
        End If

        If objObjet.ModifiedDateMicrosoft365 > Date.MinValue Then
            objObjet.ModifieLe = objObjet.ModifiedDateMicrosoft365
        End If
        OracleCommon.AddParamToCommand(objDataCommand, "Modifiele", OracleDbType.TimeStamp, objObjet.ModifieLe)
        OracleCommon.AddParamToCommand(objDataCommand, "ModifierPar", OracleDbType.Varchar2, objObjet.ModifiePar)
        OracleCommon.AddParamToCommand(objDataCommand, "idParent", OracleDbType.Int64, objObjet.IDParent)
        OracleCommon.AddParamToCommand(objDataCommand, "Titre", OracleDbType.Varchar2, objObjet.Titre)
        OracleCommon.AddParamToCommand(objDataCommand, "Description", OracleDbType.Varchar2, objObjet.description)
        OracleCommon.AddParamToCommand(objDataCommand, "Type", OracleDbType.Int32, CInt(objObjet.Type))
        'ajouté pour la gestion par organisation
        OracleCommon.AddParamToCommand(objDataCommand, "SID", OracleDbType.Varchar2, objObjet.GetSID())

        If objObjet.NumeroIcone Is Nothing Then
            OracleCommon.AddParamToCommand(objDataCommand, "icone", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "icone", OracleDbType.Varchar2, objObjet.NumeroIcone)
        End If

        'ajouté pour le 4.1
        If objObjet.IdUniteAdministrative = 0 Then
            OracleCommon.AddParamToCommand(objDataCommand, "iduniteadministrative", OracleDbType.Int64, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "iduniteadministrative", OracleDbType.Int64, objObjet.IdUniteAdministrative)
        End If
        If objObjet.IdConfidentiality = -1 Then
            OracleCommon.AddParamToCommand(objDataCommand, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "idconfidentiality", OracleDbType.Int64, objObjet.IdConfidentiality)
        End If

        ' Date.MinValue is the "never" value for the four viewing and content dates, and it is
        ' stored as NULL. CreateObjObjectFromDataReader skips NULL columns, so those properties
        ' keep whatever the object held before.
        If objObjet.ConsulteLe = Date.MinValue Then
            OracleCommon.AddParamToCommand(objDataCommand, "consultele", OracleDbType.TimeStamp, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "consultele", OracleDbType.TimeStamp, objObjet.ConsulteLe)
        End If
        If String.IsNullOrEmpty(objObjet.ConsultePar) Then
            OracleCommon.AddParamToCommand(objDataCommand, "consultepar", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "consultepar", OracleDbType.Varchar2, objObjet.ConsultePar)
        End If

        If objObjet.ContenuConsulteLe = Date.MinValue Then
            OracleCommon.AddParamToCommand(objDataCommand, "contenuconsultele", OracleDbType.TimeStamp, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "contenuconsultele", OracleDbType.TimeStamp, objObjet.ContenuConsulteLe)
        End If
        If String.IsNullOrEmpty(objObjet.ContenuConsultePar) Then
            OracleCommon.AddParamToCommand(objDataCommand, "contenuconsultepar", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "contenuconsultepar", OracleDbType.Varchar2, objObjet.ContenuConsultePar)
        End If
        If objObjet.ContenuModifieLe = Date.MinValue Then
            OracleCommon.AddParamToCommand(objDataCommand, "contenumodifiele", OracleDbType.TimeStamp, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "contenumodifiele", OracleDbType.TimeStamp, objObjet.ContenuModifieLe)
        End If

        If String.IsNullOrEmpty(objObjet.ContenuModifiePar) Then
            OracleCommon.AddParamToCommand(objDataCommand, "contenumodifiepar", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "contenumodifiepar", OracleDbType.Varchar2, objObjet.ContenuModifiePar)
        End If

        'fonctionnalité marqueur
        OracleCommon.AddParamToCommand(objDataCommand, "marqueur", OracleDbType.Int16, objObjet.Marqueur)
        If String.IsNullOrEmpty(objObjet.ModifMarqueurUsager) Then
            OracleCommon.AddParamToCommand(objDataCommand, "modifmarqueurusager", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "modifmarqueurusager", OracleDbType.Varchar2, objObjet.ModifMarqueurUsager)
        End If

        If String.IsNullOrEmpty(objObjet.JsonStructureTitre) Then
            OracleCommon.AddParamToCommand(objDataCommand, "jsonStructureTitre", OracleDbType.Varchar2, DBNull.Value)
        Else
            OracleCommon.AddParamToCommand(objDataCommand, "jsonStructureTitre", OracleDbType.Varchar2, objObjet.JsonStructureTitre)
        End If

        ' dataId selects the row to rewrite. An ID that matches no row updates nothing and raises
        ' no error here.
        OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, objObjet.ID)

        Try
            objDataCommand.ExecuteNonQuery()

            ' Propagation to the parent happens only when updateDates is True.
            ' UpdateContentDatesOfParent calls back into this method with False, so the stamp
            ' climbs exactly one level and does not recurse up the folder tree.
            If objObjet.IDParent > 0 Then
                If updateDates Then
                    UpdateContentDatesOfParent(objObjet.IDParent, Nothing, String.Empty, objObjet.ModifieLe, objObjet.ModifiePar)
                End If
            End If

            ' SauvegardeCalendrier inserts the calendar when none exists for this ID and updates
            ' it otherwise, so the same call serves both new and edited calendars.
            If updateCalender Then
                If objObjet.CalendrierConservation IsNot Nothing Then
                    SauvegardeCalendrier(objObjet.CalendrierConservation, objObjet.ID)
                End If
            End If

            If transactionStarted Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateObjet") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the parent and, only when it is a Dossier, copies across whichever content values were
    ''' supplied and saves it with UpdateObjet(parent, False, False). For any other parent type
    ''' nothing is written.
    ''' </summary>
    Private Sub UpdateContentDatesOfParent(idParent As Long, contenuConsulteLe As Date, contenuConsultePar As String, contenuModifieLe As Date, contenuModifiePar As String) Implements IObjetDAL.UpdateContentDatesOfParent
        ' The parent is re-read through ObjetSysteme on the same Session, so the full-row
        ' UpdateObjet below writes back its current values along with the changed ones.
        Dim parent As GEDObjet = ObjetSysteme.GetObjetSimple(idParent, Session)

        ' Callers leave a field unchanged by passing Nothing, which for a Date is Date.MinValue,
        ' or an empty string. For example, DeleteObjet passes (Nothing, "", now, user), so only
        ' the content-modified date and user change.
        Select Case parent.Type
            Case GEDObjetTypes.Dossier, GEDObjetTypes.Dossier, GEDObjetTypes.Dossier
                ' For a Date, "<> Nothing" compares against Date.MinValue, so only a real date
                ' replaces the parent's current value.
                If contenuConsulteLe <> Nothing Then
                    parent.ContenuConsulteLe = contenuConsulteLe
                End If
                If Not String.IsNullOrEmpty(contenuConsultePar) Then
                    parent.ContenuConsultePar = contenuConsultePar
                End If
                If contenuModifieLe <> Nothing Then
                    parent.ContenuModifieLe = contenuModifieLe
                End If
                If Not String.IsNullOrEmpty(contenuModifiePar) Then
                    parent.ContenuModifiePar = contenuModifiePar
                End If
                ' Passing False for both flags keeps the parent's own modification stamp, stops
                ' propagation at this level, and leaves its calendar untouched.
                UpdateObjet(parent, False, False)
        End Select
    End Sub

    ''' <summary>
    ''' Records that the current user viewed the object now, then records on the parent folder that
    ''' its content was viewed at the same moment.
    ''' </summary>
    Private Sub UpdateViewingDate(objObjet As GED.GEDObjet) Implements IObjetDAL.UpdateViewingDate
        Dim ConsulteLe As Date = Date.Now
        ' The user name comes from the thread's current principal, so this reflects whoever the
        ' calling code runs as. DeleteObjet and RestoreObjet use the same source.
        Dim ConsultePar As String = Threading.Thread.CurrentPrincipal.Identity.Name

        objObjet.ConsulteLe = ConsulteLe
        objObjet.ConsultePar = ConsultePar
        ' updateDates = False keeps a view from counting as a modification; the object's ModifieLe
        ' and ModifiePar are written back unchanged unless a Microsoft 365 date overrides them.
        UpdateObjet(objObjet, False, False)

        ' The parent gets the same timestamp and user as the object, with Nothing and "" so that
        ' the parent's content-modified values are left as they are.
        If objObjet.IDParent > 0 Then
            UpdateContentDatesOfParent(objObjet.IDParent, ConsulteLe, ConsultePar, Nothing, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Changes only the convention column of row id, joining the current transaction when there is
    ''' one or running in its own otherwise.
    ''' </summary>
    Protected Sub UpdateIdConvention(idConv As Long, id As Long) Implements IObjetDAL.UpdateIdConvention
        ' Transaction gestion variables
        Dim transactionStarted As Boolean
        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        ' With an unknown id, the update touches no row and completes without an error.
        objDataCommand = OracleCommon.CreateOracleTextCommand("UPDATE objet SET " &
                        "IdConvention = :idConv" &
                        " WHERE id = :dataId", DataSourceConnection)
        Session.BindToTransaction(objDataCommand)

        OracleCommon.AddParamToCommand(objDataCommand, "idConv", OracleDbType.Int64, idConv)
        OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, id)

        Try
            objDataCommand.ExecuteNonQuery()

            If transactionStarted Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIdConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIdConvention") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the object to the recycle bin by setting SUPPRIME to 'O' and recording when and by
    ''' whom; the row itself stays in the table. Inside one transaction this also counts the
    ''' deletion, removes referencing tasks and shortcuts, and stamps the parent folder.
    ''' </summary>
    Protected Sub DeleteObjet(obj As GEDObjet) Implements IObjetDAL.DeleteObjet
        ' Transaction gestion variables
        Dim transactionStarted As Boolean
        Dim tacheReferente As Task
        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        Try
            ' The permission check runs only when a principal is attached to the object; with
            ' AlrotoPrincipal set to Nothing the deletion goes ahead unchecked.
            If obj.AlrotoPrincipal IsNot Nothing Then
                If Not obj.AlrotoPrincipal.HasPermissions(Commun.ACL.PermissionType.DESTRUCTION, obj) Then
                    Throw New NoPermissionToDestroyException(DALException.GetErrorMessage("NoPermissionToDestroyException"))
                End If
            End If
            ' The convention's parameters supply both the deletion quota and the
            ' IsValidMainDocTask switch used further down.
            Dim param = Parametres.GetParameters(Session, obj.IdConvention)
            ' Tasks are never held to the quota, which matches UpdateNbrObjSupprParam never
            ' counting them.
            If obj.Type <> GEDObjetTypes.Task Then
                ' A MaxObjSuppr of 0 or less disables the quota. With MaxObjSuppr = 50 and
                ' NbrObjSuppr = 50, 50 <= 50 holds and the deletion is refused; at NbrObjSuppr =
                ' 49 it is allowed and the counter then becomes 50.
                If param.MaxObjSuppr > 0 AndAlso param.MaxObjSuppr <= param.NbrObjSuppr Then
                    Throw New MaxObjSupprException(DALException.GetErrorMessage("MaxObjSupprException"))
                End If
            End If

            objDataCommand = New OracleCommand()
            objDataCommand.CommandType = CommandType.Text
            objDataCommand.Connection = DataSourceConnection
            Session.BindToTransaction(objDataCommand)
            objDataCommand.BindByName = True

            ' This is a soft delete. RestoreObjet reverses it, and DeleteObjetPermanently removes
            ' the row.
            objDataCommand.CommandText = "UPDATE objet SET " &
                                        "SUPPRIME = 'O', " &
                                        "CORBEILLELE = :CorbeilleLe, " &
                                        "CORBEILLEPAR = :CorbeillePar " &
                                        " WHERE id = :DataId"

            ' One timestamp is taken and used for both CorbeilleLe and the parent's
            ' content-modified date, so the two match. It is bound as an Oracle DATE, which keeps
            ' whole seconds only.
            Dim corbeilleLe As Date = Date.Now
            Dim corbeillePar As String = Threading.Thread.CurrentPrincipal.Identity.Name
            ' The command binds by name, and Oracle parameter names here match the :CorbeilleLe,
            ' :CorbeillePar and :DataId placeholders.
            OracleCommon.AddParamToCommand(objDataCommand, "CorbeilleLe", OracleDbType.Date, corbeilleLe)
            OracleCommon.AddParamToCommand(objDataCommand, "CorbeillePar", OracleDbType.Varchar2, corbeillePar)
            OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, obj.ID)
            objDataCommand.ExecuteNonQuery()

            ' The counter is raised by 1 right after the update; UpdateNbrObjSupprParam does
            ' nothing for tasks.
            UpdateNbrObjSupprParam(obj, 1)

            'suppression physique des Tâches référentes pour tous types d'objets sauf les Tâches eux mêmes
            If obj.Type <> GEDObjetTypes.Fichier AndAlso obj.Type <> GEDObjetTypes.Task Then
                ' Files and tasks are skipped. For any other type, every task referencing the
                ' object is physically deleted, but only when the convention allows it through
                ' IsValidMainDocTask.
                Dim listeTaches As SortableBindingList(Of Task) = Task.GetTasksReferencesForDelete(Session, obj.ID)
                If listeTaches.Count > 0 Then
                    For Each tacheReferente In listeTaches
                        ' If even one referencing task exists and the switch is off, the exception
                        ' below aborts the whole deletion. When this method owns the transaction,
                        ' the earlier soft delete and counter change are rolled back with it.
                        If param.IsValidMainDocTask Then
                            tacheReferente.Delete(Session)
                        Else
                            ' The ID of the first blocking task is appended in parentheses so the
                            ' message identifies it.
                            Throw New TaskInProgressFoundException(DALException.GetErrorMessage("TaskInProgressFoundException") & " (" & tacheReferente.ID.ToString & ")")
                        End If
                    Next
                End If
            End If

            'Suppression des racourcis associés
            If Raccourci.HasRaccourci(obj.ID, Session) Then
                ' Shortcuts pointing at this object are removed within the same transaction, so
                ' they are undone together with the rest on rollback.
                Raccourci.DeleteAllRaccourci(obj.ID, Session)                                               ' Objet possedent des raccourcis associés a cet objet
                'supression physique des raccourci
            End If

            'Traitement Parent
            If obj.IDParent > 0 Then
                ' The parent's content-modified values are set to the recycle-bin time and user,
                ' so a folder shows a change when one of its children is deleted.
                UpdateContentDatesOfParent(obj.IDParent, Nothing, String.Empty, corbeilleLe, corbeillePar)
            End If

            If transactionStarted Then Session.CommitTransaction()
        Catch notPermittedEx As NoPermissionToDestroyException
            ' The three business exceptions are rethrown as they are, after rollback, so callers
            ' can react to the specific cause; only unexpected errors are logged and wrapped in
            ' DALException.
            If transactionStarted Then Session.RollbackTransaction()
            Throw
        Catch paramEx As MaxObjSupprException
            If transactionStarted Then Session.RollbackTransaction()
            Throw
        Catch paramEx As TaskInProgressFoundException
            If transactionStarted Then Session.RollbackTransaction()
            Throw
        Catch ex As Exception
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjet") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row for good, together with its shortcuts already in the recycle bin, and lowers
    ''' the deletion counter by one. No permission or quota check is made, and the parent is not
    ''' stamped.
    ''' </summary>
    Protected Sub DeleteObjetPermanently(obj As GEDObjet) Implements IObjetDAL.DeleteObjetPermanently
        ' Transaction gestion variables
        Dim transactionStarted As Boolean

        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        Try
            'Suppression des racourcis associés
            If Raccourci.HasRaccourciSupprime(obj.ID, Session) Then
                ' Shortcuts are deleted before the object row, within the same transaction.
                Raccourci.DeleteAllRaccourciPermanently(obj.ID, Session)                                               ' Objet possedent des raccourcis associés a cet objet
                'supression physique des raccourci
            End If

            objDataCommand = New OracleCommand()
            objDataCommand.CommandType = CommandType.Text
            objDataCommand.Connection = DataSourceConnection
            Session.BindToTransaction(objDataCommand)
            objDataCommand.BindByName = True

            ' This deletes the row unconditionally by id, whether or not it is marked SUPPRIME =
            ' 'O'.
            objDataCommand.CommandText = "DELETE objet WHERE id = :DataId"

            OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, obj.ID)
            objDataCommand.ExecuteNonQuery()

            ' Decrementing balances the increment made by DeleteObjet: an object deleted, then
            ' purged, leaves the counter where it started.
            UpdateNbrObjSupprParam(obj, -1)

            If transactionStarted Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetPermanently") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Takes an object out of the recycle bin by clearing the bin columns, stamps it as modified
    ''' now by the current user, and does the same for its parent folder.
    ''' </summary>
    Protected Sub RestoreObjet(obj As GEDObjet) Implements IObjetDAL.RestoreObjet
        ' Transaction gestion variables
        Dim transactionStarted As Boolean
        ' ADO.NET commands used to interact with the data source
        Dim objDataCommand As OracleCommand = Nothing

        ' CORBEILLELE and CORBEILLEPAR are set back to NULL, so a restored row reads exactly like
        ' one that was never deleted.
        Dim commandText As String = "UPDATE OBJET SET " &
            "SUPPRIME='N', CORBEILLELE=Null, CORBEILLEPAR=Null, " &
            "MODIFIELE=:Modifiele, " &
            "MODIFIEPAR=:Modifiepar " &
            " WHERE ID = :DataId "

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStarted = True
            Session.BeginTransaction()
        End If

        objDataCommand = OracleCommon.CreateOracleTextCommand(commandText, DataSourceConnection)
        Session.BindToTransaction(objDataCommand)

        ' The same timestamp and user are stored on the object and passed to its parent, so the
        ' two stamps match.
        Dim modifLe As Date = Date.Now
        Dim modifPar As String = Threading.Thread.CurrentPrincipal.Identity.Name
        OracleCommon.AddParamToCommand(objDataCommand, "Modifiele", OracleDbType.TimeStamp, modifLe)
        OracleCommon.AddParamToCommand(objDataCommand, "ModifiePar", OracleDbType.Varchar2, modifPar)
        OracleCommon.AddParamToCommand(objDataCommand, "dataId", OracleDbType.Int64, obj.ID)
        Try
            objDataCommand.ExecuteNonQuery()

            ' Restoring frees one slot of the quota checked in DeleteObjet; for example,
            ' NbrObjSuppr goes from 50 to 49.
            UpdateNbrObjSupprParam(obj, -1)

            'Traitement Parent
            If obj.IDParent > 0 Then
                ' Nothing and "" leave the parent's content-viewed values unchanged; only the
                ' content-modified pair is replaced.
                UpdateContentDatesOfParent(obj.IDParent, Nothing, String.Empty, modifLe, modifPar)
            End If

            If transactionStarted Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStarted Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreObjet'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreObjet") & ex.Message, ex)
        Finally
            If objDataCommand IsNot Nothing Then objDataCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the convention that owns objectID. When the object's convention column cannot be
    ''' read as a number, objectID is accepted if it is itself a convention's ID.
    ''' </summary>
    Public Function GetConventionID(objectID As Long) As Long Implements IObjetDAL.GetConventionID
        Dim conventionID As Long
        Dim sql As String

        sql = "SELECT IDCONVENTION FROM OBJET WHERE ID = :id"
        Dim command As OracleCommand = Nothing
        Try
            command = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(command)
            OracleCommon.AddParamToCommand(command, "id", OracleDbType.Int64, objectID)
            ' When no row matches, ExecuteScalar returns Nothing and CLng(Nothing) yields 0, so an
            ' unknown ID returns 0 here instead of raising an error.
            conventionID = CLng(command.ExecuteScalar)
        Catch ex As InvalidCastException
            ' Reached only when the value cannot be converted, for example a NULL IDCONVENTION.
            ' objectID is then accepted when it is itself the ID of a convention.
            command.CommandText = "SELECT COUNT(*) FROM convention WHERE id = :id"
            ' The same command object is reused with new text, so the :id parameter already bound
            ' to objectID serves the convention lookup. A count of exactly 1 accepts it.
            If CLng(command.ExecuteScalar) = 1 Then
                conventionID = objectID
            Else
                m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionID'", ex)
                ' The error text names the requested ID and keeps the InvalidCastException as the
                ' inner exception.
                Throw New DALException("No record matches ID #" & objectID.ToString, ex)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionID'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetConventionID") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
        End Try
        Return conventionID
    End Function

    ''' <summary>
    ''' Returns True when at least one row names objectID as its parent.
    ''' </summary>
    Public Function HasChildren(objectID As Long) As Boolean Implements IObjetDAL.HasChildren
        Dim result As Boolean

        ' There is no SUPPRIME filter, so children sitting in the recycle bin still count.
        Dim sql As String = "SELECT COUNT(*) FROM objet WHERE idParent = :idParent"
        Dim command As OracleCommand = Nothing
        Try
            command = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
            Session.BindToTransaction(command)
            OracleCommon.AddParamToCommand(command, "idParent", OracleDbType.Int64, objectID)
            ' COUNT(*) always returns one row, so the scalar is never Nothing; any count above 0
            ' gives True.
            result = CLng(command.ExecuteScalar) > 0
        Catch ex As DALException
            ' A DALException is logged and rethrown unchanged, so it is not wrapped a second time.
            m_logger.Error("Erreur à l'exécution de la fonction 'HasChildren'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'HasChildren'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "HasChildren") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then command.Dispose()
        End Try
        Return result
    End Function

    '******************************************************************************
    ' Class methods designed to aid in object creation
    '******************************************************************************
    Protected Function CreateObjObjectFromDataReader(ByRef objReader As OracleDataReader, ObjObjet As GEDObjet) As GEDObjet
        ' The passed object is filled in place and returned. Columns that are NULL are skipped, so
        ' those properties keep the values the object already held.
        Dim objGedObjet As GEDObjet = ObjObjet
        With objReader
            ' Indexes follow the column order of SQLFETCHOBJET, from 0 for id to 26 for
            ' jsonStructureTitre.
            objGedObjet.ID = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objGedObjet.IDParent = .GetInt64(1)
            End If
            ' modifiele, creele and idConvention are read without a NULL check, so a NULL in any
            ' of them makes the Get call throw and FetchObjet reports it as a DALException.
            objGedObjet.ModifieLe = .GetDateTime(2)
            objGedObjet.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then
                objGedObjet.Titre = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                objGedObjet.description = BaseDAL.EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objGedObjet.CreerPar = BaseDAL.EncodeString(.GetString(6))
            End If
            If Not .IsDBNull(7) Then
                objGedObjet.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            End If
            If Not .IsDBNull(8) Then
                objGedObjet.Type = .GetInt32(8)
            End If
            If Not .IsDBNull(9) Then
                objGedObjet.ObjetSecureSID = BaseDAL.EncodeString(.GetString(9))
            End If
            objGedObjet.IdConvention = .GetInt64(10)

            If Not .IsDBNull(11) Then
                objGedObjet.NumeroIcone = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then
                objGedObjet.Supprime = BaseDAL.EncodeString(.GetString(12))
            End If
            If Not .IsDBNull(13) Then
                objGedObjet.IdUniteAdministrative = .GetInt64(13)
            End If

            If Not .IsDBNull(14) Then
                objGedObjet.IdConfidentiality = .GetInt64(14)
            End If

            If Not .IsDBNull(15) Then
                ' confidentialitylevel is read as a decimal and narrowed to Int32; Convert.ToInt32
                ' rounds a fractional value and throws OverflowException when it is outside the
                ' Int32 range.
                objGedObjet.ConfidentialityLevel = Convert.ToInt32(.GetDecimal(15))
            End If

            If Not .IsDBNull(16) Then
                objGedObjet.ConsulteLe = .GetDateTime(16)
            End If
            If Not .IsDBNull(17) Then
                objGedObjet.ConsultePar = BaseDAL.EncodeString(.GetString(17))
            End If
            If Not .IsDBNull(18) Then
                objGedObjet.ContenuConsulteLe = .GetDateTime(18)
            End If
            If Not .IsDBNull(19) Then
                objGedObjet.ContenuConsultePar = BaseDAL.EncodeString(.GetString(19))
            End If
            If Not .IsDBNull(20) Then
                objGedObjet.ContenuModifieLe = .GetDateTime(20)
            End If
            If Not .IsDBNull(21) Then
                objGedObjet.ContenuModifiePar = BaseDAL.EncodeString(.GetString(21))
            End If

            'fonctionnalité marqueur
            If Not .IsDBNull(22) Then
                objGedObjet.Marqueur = .GetInt16(22)
            End If
            If Not .IsDBNull(23) Then
                objGedObjet.CorbeilleLe = .GetDateTime(23)
            End If
            If Not .IsDBNull(24) Then
                objGedObjet.CorbeillePar = BaseDAL.EncodeString(.GetString(24))
            End If
            If Not .IsDBNull(25) Then
                objGedObjet.ModifMarqueurUsager = BaseDAL.EncodeString(.GetString(25))
            End If

            If Not .IsDBNull(26) Then
                objGedObjet.JsonStructureTitre = BaseDAL.EncodeString(.GetString(26))
            End If

        End With
        ' The returned reference is the same object that was passed in, and FetchObjet relies on
        ' this when it reassigns it.
        Return objGedObjet
    End Function

    '******************************************************************************
    ' Private helper functions
    '******************************************************************************
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        'REM : Dans le bute d'utilisé la même connection a la base de donnee que la session ADO
        Get
            ' All commands use the session's own connection, so Session.BindToTransaction can
            ' attach them to the session's transaction. This cast requires that connection to be
            ' an OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns the retention calendar of the object with this ID, or Nothing when none exists; any
    ''' other error is logged and rethrown unchanged.
    ''' </summary>
    Private Function fetchCalendrierClassification(IdCode As Long) As Calendrier
        Dim objDalCalendrier As ICalendrierDAL = CType(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)

        Dim objCalendrier As Calendrier = Nothing
        Try
            ' The calendar DAL comes from the factory on the same Session, so its reads share this
            ' class's connection and transaction.
            objCalendrier = objDalCalendrier.FetchCalendrier(IdCode)
        Catch ex As RecordInexistantException
            'Pas de calendrier
            Return Nothing
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchCalendrierClassification'", ex)
            Throw
        End Try
        Return objCalendrier
    End Function

    ''' <summary>
    ''' Attaches the calendar to IdObjet, then inserts it when no calendar exists for that ID or
    ''' updates the existing one otherwise. It returns the inserted result or the updated input.
    ''' </summary>
    Private Function SauvegardeCalendrier(ByVal CalConservation As Calendrier, IdObjet As Long) As Calendrier
        Dim objDalCalendrier As ICalendrierDAL = CType(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)

        Dim objCalendrier As Calendrier = Nothing
        ' IdObjet is written onto the passed calendar before the lookup, so both the insert and
        ' the update target the given object.
        CalConservation.IdObjet = IdObjet

        Dim objetSupportId = CalConservation.IdObjet
        Try
            ' "Not found" here is what selects the insert branch; objCalendrier then stays
            ' Nothing, so the update below is skipped.
            objCalendrier = objDalCalendrier.FetchCalendrier(objetSupportId)

        Catch ex As RecordInexistantException
            'Pas de calendrier, on insere
            CalConservation = objDalCalendrier.InsertCalendrier(CalConservation)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SauvegardeCalendrier'", ex)
            Throw
        End Try

        ' A calendar found for the ID is overwritten with the caller's values; the fetched copy is
        ' used only to decide which branch to take.
        If objCalendrier IsNot Nothing Then
            Try
                objDalCalendrier.UpdateCalendrier(CalConservation)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction SauvegardeCalendrier'", ex)
                Throw
            End Try
        End If

        ' On insert, this is the object returned by InsertCalendrier; on update, it is the
        ' caller's calendar with IdObjet set.
        Return CalConservation

    End Function

    ''' <summary>
    ''' Delegates to the calendar DAL on this Session, logging any failure and rethrowing the
    ''' original exception.
    ''' </summary>
    Private Sub DeleteCalendrier(IdObjet As Long)
        Dim objDalCalendrier As ICalendrierDAL = CType(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)

        Try
            objDalCalendrier.DeleteCalendrier(IdObjet)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction DeleteCalendrier'", ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Delegates to the calendar DAL on this Session, logging any failure and rethrowing the
    ''' original exception.
    ''' </summary>
    Private Sub DeleteCalendrierPermanently(IdObjet As Long)
        Dim objDalCalendrier As ICalendrierDAL = CType(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)

        Try
            objDalCalendrier.DeleteCalendrierPermanently(IdObjet)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction DeleteCalendrierPermanently'", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds Incr to the convention's deletion counter: +1 from DeleteObjet, -1 from RestoreObjet
    ''' and DeleteObjetPermanently.
    ''' </summary>
    Private Sub UpdateNbrObjSupprParam(obj As GEDObjet, Incr As Integer)
        Try
            ' Tasks are left out of the count, matching the quota check in DeleteObjet, which also
            ' exempts them.
            If obj.Type <> GEDObjetTypes.Task Then
                Parametres.UpdateNbrObjSuppr(Session, obj.IdConvention, Incr)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNbrObjSupprParam'", ex)
            Throw
        End Try
    End Sub

    Private Function CheckDuplicateObject(objetId As Long, titreObjet As String, typeObjet As Integer, idUniteAdmin As Long) As Integer Implements IObjetDAL.CheckDuplicateObject
        Dim mycommand As OracleCommand = Nothing

        Try

            ' Objects in the recycle bin and the object itself (ID <> :objetID) are excluded, and
            ' titles must match exactly. A unit ID of 0 matches objects saved without a unit
            ' (stored as NULL).
            mycommand = OracleCommon.CreateOracleTextCommand("SELECT COUNT(*) AS NBR " &
                                                             "FROM    OBJET " &
                                                             "WHERE" & vbTab &
                                                             "TYPE = :typeObjet AND " &
                                                             "        SUPPRIME <> 'O' AND " &
                                                             "        TITRE = :titreObjet AND " &
                                                             "         (IDUNITEADMINISTRATIVE = :idUniteAdmin OR (:idUniteAdmin = 0 AND IDUNITEADMINISTRATIVE IS NULL)) AND " &
                                                             "        ID <> :objetID", DataSourceConnection)
            Session.BindToTransaction(mycommand)

            OracleCommon.AddParamToCommand(mycommand, "typeObjet", OracleDbType.Int64, typeObjet)
            OracleCommon.AddParamToCommand(mycommand, "titreObjet", OracleDbType.Varchar2, titreObjet)
            OracleCommon.AddParamToCommand(mycommand, "idUniteAdmin", OracleDbType.Int64, idUniteAdmin)
            OracleCommon.AddParamToCommand(mycommand, "objetId", OracleDbType.Int64, objetId)
            ' The returned count is the number of other live objects with the same type, title and
            ' unit; 0 means the title is free.
            Return CInt(mycommand.ExecuteScalar)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CheckDuplicateObject'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CheckDuplicateObject") & ex.Message, ex)
        Finally
            If mycommand IsNot Nothing Then mycommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when a row with id idParent exists, whether or not it sits in the recycle bin.
    ''' </summary>
    Public Function IsParentExist(idParent As Long) As Boolean Implements IObjetDAL.IsParentExist

        Dim result = False
        Dim mycommand As OracleCommand = Nothing
        Try
            ' SELECT * returns several columns, but ExecuteScalar keeps only the first column of
            ' the first row, which is id.
            mycommand = OracleCommon.CreateOracleTextCommand("select * from objet where id = :idPArent", DataSourceConnection)
            Session.BindToTransaction(mycommand)
            OracleCommon.AddParamToCommand(mycommand, "idParent", OracleDbType.Int64, idParent)
            ' With no matching row, ExecuteScalar gives Nothing and CLng(Nothing) is 0, so result
            ' stays False; an existing row gives its id, which is positive for the IDs this class
            ' writes.
            If CLng(mycommand.ExecuteScalar) > 0 Then
                result = True
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsParentExist'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsParentExist") & ex.Message, ex)
        Finally
            If mycommand IsNot Nothing Then mycommand.Dispose()
        End Try
        Return result
    End Function

End Class
