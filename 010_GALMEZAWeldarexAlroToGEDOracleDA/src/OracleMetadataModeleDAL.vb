' Reads and writes metadata model rows of the ged_modeleMetadonnee table through the Oracle
' connection held by the inherited session, and implements IMetadataModeleDAL. Every row-returning
' query uses the same 26-column list and runs on a command bound to the session transaction. Each
' row becomes a ModeleMetadonnee through CreateModeleMetadonneeFromDataReader, which reads columns
' by position. Save and update first check the title with IsValid, then bind each property as a
' named parameter, turning Boolean flags into characters through OracleCommon and sentinel values
' into NULL. Most failures are logged and rethrown as DALException with the ERRORMESSAGE text, and
' Finally blocks dispose of commands and readers.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Data
Imports Oracle.DataAccess.Client

''' <summary>
''' Classe permettant de se connecter au datasource afin de réaliser diverses opérations de gestion des modèles de métadonnées
''' </summary>
Public Class OracleMetadataModeleDAL
    Inherits BaseDAL
    Implements IMetadataModeleDAL

    ''' <summary>
    ''' Format template for DALException messages: {0} receives the method name, and the caught
    ''' exception's message is appended right after the trailing space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Base SELECT with no WHERE clause, so callers append their own filter. Its column order, with
    ''' id at ordinal 0 through idconfidentiality at 25, must match the ordinals read in
    ''' CreateModeleMetadonneeFromDataReader, and so must every copy of this column list written out
    ''' in the other queries.
    ''' </summary>
    Private Const SQLFETCHMETADATAMODELE As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, " & _
                                                     "editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, " & _
                                                     "applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality FROM ged_modeleMetadonnee"
    ''' <summary>
    ''' Shared by all instances of the class; the methods log through it before rethrowing or
    ''' wrapping a failure.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Obtenir la propriété Connection afin de l'utiliser dans les différentes méthodes de 
    ''' la classe. Lors de l'appel, caste la propriété Connection de la base en objet OracleConnection
    ''' </summary>
    ''' <returns>Objet OracleConnection</returns>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The cast throws InvalidCastException when the session's connection is not an
            ' OracleConnection, so this class works only with sessions opened on Oracle.
            Return CType(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Lists models, optionally keeping only those that apply to one object type, those still
    ''' active, and those flagged for automatic creation. Filters are gathered in conditions and
    ''' joined with AND, and only a non-empty conditions adds the WHERE clause. With All, False,
    ''' False the base SELECT runs unfiltered and returns every row.
    ''' </summary>
    Public Function FetchModeleMetadonneeList(ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean, ByVal getCreationAuto As Boolean) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeList

        Dim metadonneeModeleList As New ModeleMetadonneeList()
        Dim strSQL = SQLFETCHMETADATAMODELE
        Dim conditions As String = String.Empty

        Dim modeleMetadonneeReader As OracleDataReader = Nothing
        Dim modeleMetadonneeCmd As OracleCommand = Nothing

        Try
            ' GEDObjetTypes.All skips the type filter. A value with no matching Case below leaves
            ' field empty, so it adds no filter either.
            If typeObj <> GEDObjetTypes.All Then
                Dim field As String = String.Empty

                Select Case typeObj
                    Case GEDObjetTypes.Dossier
                        field = "applyto_folder"
                    Case GEDObjetTypes.DossierGID
                        field = "applyto_imdfolder"
                    Case GEDObjetTypes.Fichier
                        field = "applyto_file"
                    Case GEDObjetTypes.DossierPhysique
                        field = "applyto_physdoss"
                    Case GEDObjetTypes.DocumentPhysique
                        field = "applyto_physdoc"
                    Case GEDObjetTypes.Url
                        field = "applyto_url"
                    Case GEDObjetTypes.Email
                        field = "applyto_email"
                    Case GEDObjetTypes.ContenuSommaire
                        field = "applyto_contsummary"
                    Case GEDObjetTypes.Task
                        field = "applyto_task"
                    Case GEDObjetTypes.Dossier365
                        field = "applyto_dos365"
                End Select

                If Not String.IsNullOrEmpty(field) Then
                    If Not String.IsNullOrEmpty(conditions) Then
                        conditions &= " AND "
                    End If

                    ' Compares against the character OracleCommon produces for True, the same
                    ' conversion SaveMetadataModele and UpdateMetadataModele use when they store
                    ' these columns. For example, Fichier adds a test that applyto_file equals
                    ' that character.
                    conditions &= field & " = '" & OracleCommon.GetCharFromBoolean(True) & "'"
                End If

            End If

            If manageInactiveDate Then
                If Not String.IsNullOrEmpty(conditions) Then
                    conditions &= " AND "
                End If

                ' Keeps models with no inactivation date, or with one not yet passed by the
                ' database clock (Sysdate) rather than the application clock.
                conditions &= " (INACTIVEDATE IS NULL OR INACTIVEDATE >= Sysdate)"
            End If

            If getCreationAuto Then
                If Not String.IsNullOrEmpty(conditions) Then
                    conditions &= " AND "
                End If

                ' Uses the literal '1' rather than GetCharFromBoolean, so this filter matches only
                ' rows whose creationauto holds that exact character.
                conditions &= " CREATIONAUTO = '1'"
            End If

            ' Example: typeObj Fichier, manageInactiveDate True and getCreationAuto False produce
            ' the applyto_file test, then AND, then the INACTIVEDATE test, and the query ends with
            ' " where " followed by them; the doubled space before the parenthesis is harmless to
            ' Oracle.
            If Not String.IsNullOrEmpty(conditions) Then
                strSQL &= " where " & conditions
            End If

            ' The command is created only once the SQL text is final; the flag and date filters
            ' are literals in that text, so this command carries no parameters.
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            ' Binds the command to the session's transaction before it executes; every command in
            ' this class does this right after it is created.
            Session.BindToTransaction(modeleMetadonneeCmd)

            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader()
            Do While modeleMetadonneeReader.Read()
                ' One model is added per row, in whatever order Oracle returns them, since no
                ' ORDER BY is added.
                metadonneeModeleList.Add(CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeList'", ex)
            ' Any failure, including a column conversion error raised by the row mapper, reaches
            ' the caller as DALException with the original as inner exception, and the partly
            ' filled list is discarded.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeList") & ex.Message, ex)
        Finally
            ' Closes the reader only if it was opened and is still open; a failure before
            ' ExecuteReader leaves it Nothing, and this step is skipped.
            If Not modeleMetadonneeReader Is Nothing AndAlso Not modeleMetadonneeReader.IsClosed Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If

            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try
        ' Reached only without an exception. An empty result gives an empty list, never Nothing.
        Return metadonneeModeleList
    End Function

    ''' <summary>
    ''' Finds models whose title, or whose creator when typeSearch is "creerpar" in any letter case,
    ''' starts with textSearch, ignoring case. An empty or Nothing textSearch runs the base SELECT
    ''' unfiltered, which returns every model and never reads typeSearch.
    ''' </summary>
    Public Function FetchModeleMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeListBy

        Dim metadonneeModeleList As New ModeleMetadonneeList()
        ' The command is built and its parameters added before the Try, so an exception raised
        ' here, such as the one from a Nothing typeSearch at ToLower, reaches the caller as raised
        ' rather than as DALException.
        Dim modeleMetadonneeCmd As New OracleCommand()
        Dim modeleMetadonneeReader As OracleDataReader = Nothing

        modeleMetadonneeCmd.CommandType = System.Data.CommandType.Text
        modeleMetadonneeCmd.Connection = DataSourceConnection
        MyBase.Session.BindToTransaction(modeleMetadonneeCmd)

        modeleMetadonneeCmd.CommandText = SQLFETCHMETADATAMODELE

        If Not String.IsNullOrEmpty(textSearch) Then
            ' The pattern is bound as a parameter; lowering both the column and the pattern makes
            ' the LIKE ignore case.
            modeleMetadonneeCmd.CommandText &= " WHERE lower(Titre) like :textSearch "
            If typeSearch.ToLower() = "creerpar" Then
                ' Changes the searched column by rewriting the text already built, so the replaced
                ' fragment must stay identical to the one added just above.
                modeleMetadonneeCmd.CommandText = modeleMetadonneeCmd.CommandText.Replace("lower(Titre)", "lower(Creepar)")
            End If

            ' textSearch is non-empty here, so its last character exists. Example: "Date" becomes
            ' the pattern "date%", a starts-with match, while "%date%" is kept as is and matches
            ' anywhere; "da%te" still gets one % appended.
            If textSearch(textSearch.Length - 1) <> "%" Then
                OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower() & "%")
            Else
                OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())
            End If
        End If

        Try
            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader
            Do While modeleMetadonneeReader.Read
                metadonneeModeleList.Add(CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchModeleMetadonneeListBy.")
            ' Execution and mapping failures are wrapped in DALException; Finally disposes of the
            ' reader and command either way.
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeListBy") & ex.Message, ex)
        Finally
            If Not modeleMetadonneeReader Is Nothing AndAlso Not modeleMetadonneeReader.IsClosed Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If

            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try

        Return metadonneeModeleList
    End Function

    ''' <summary>
    ''' Loads one model by id regardless of its inactivation date. A missing id raises
    ''' RecordInexistantException, which the dedicated Catch lets through unchanged, so callers can
    ''' tell "not found" apart from a DALException for a data source failure.
    ''' </summary>
    Public Function FetchModeleMetadonnee(ByVal metadataModeleID As Long) As ModeleMetadonnee Implements IMetadataModeleDAL.FetchModeleMetadonnee
        Dim strSQL As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality FROM ged_modeleMetadonnee WHERE id = :MetaDataModeleID"
        Dim modeleMetadonneeReader As OracleDataReader = Nothing
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        Dim modeleMetadonnee As New ModeleMetadonnee

        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)
            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "MetaDataModeleID", OracleDbType.Int64, metadataModeleID)
            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader()
            ' Only the first matching row is read; any further row with the same id would be
            ' ignored.
            If modeleMetadonneeReader.Read() Then
                modeleMetadonnee = CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader)
            Else
                ' The message carries the requested id, e.g. a call with 17 ends in "Metadata
                ' model ID #17".
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Metadata model ID #" & metadataModeleID)
            End If
        Catch RecordNonExistantEx As RecordInexistantException
            ' Rethrows with the original stack trace; without this Catch, the general handler
            ' below would wrap the exception in DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonnee") & ex.Message, ex)
        Finally
            If Not modeleMetadonneeReader Is Nothing AndAlso Not modeleMetadonneeReader.IsClosed Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If

            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try
        Return modeleMetadonnee
    End Function

    ''' <summary>
    ''' Finds an active model by exact title, ignoring case. It returns Nothing rather than throwing
    ''' when none matches, and maps only the first row when several match.
    ''' </summary>
    Public Function FetchModeleMetadonneeTitle(ByVal titre As String) As ModeleMetadonnee Implements IMetadataModeleDAL.FetchModeleMetadonneeTitle
        Dim strSQL As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality FROM ged_modeleMetadonnee WHERE (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE) and lower(TITRE) = :titre"
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        Dim modeleMetadonneeReader As OracleDataReader = Nothing
        Dim modeleMetadonnee As ModeleMetadonnee = Nothing

        ' This Try has no Catch. Database and mapping errors, and the NullReferenceException from
        ' a Nothing titre at ToLower, propagate as raised rather than as DALException, and Finally
        ' still releases the reader and command.
        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)

            ' Lowering the argument mirrors lower(TITRE) in the SQL, so "Montant" and "MONTANT"
            ' compare equal.
            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "titre", OracleDbType.Varchar2, titre.ToLower())

            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader()
            If modeleMetadonneeReader.Read() Then
                modeleMetadonnee = CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader)
            End If
        Finally
            If Not modeleMetadonneeReader Is Nothing AndAlso Not (modeleMetadonneeReader.IsClosed) Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If
            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try
        Return modeleMetadonnee
    End Function

    ''' <summary>
    ''' Uses the same active, case-insensitive exact-title filter as FetchModeleMetadonneeTitle, but
    ''' returns every matching row, an empty list when none match, and wraps failures in
    ''' DALException.
    ''' </summary>
    Public Function FetchModelMetaListWithSpecificTitle(title As String) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModelMetaListWithSpecificTitle
        Dim strSQL As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality FROM ged_modeleMetadonnee WHERE (INACTIVEDATE IS NULL OR INACTIVEDATE >= SYSDATE) and lower(TITRE) = :titre"
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        Dim modeleMetadonneeReader As OracleDataReader = Nothing
        Dim modeleMetadonneeList As New ModeleMetadonneeList()

        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)

            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "titre", OracleDbType.Varchar2, title.ToLower())

            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader()
            Do While modeleMetadonneeReader.Read
                modeleMetadonneeList.Add(CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader))
            Loop

        Catch ex As Exception
            m_logger.Error("Erreur FetchModelMetaListWithSpecificTitle", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModelMetaListWithSpecificTitle") & ex.Message, ex)

        Finally
            If Not modeleMetadonneeReader Is Nothing AndAlso Not (modeleMetadonneeReader.IsClosed) Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If

            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try

        Return modeleMetadonneeList
    End Function

    ''' <summary>
    ''' Counts all models with the given title, ignoring case and including inactive ones, whereas
    ''' the two title fetches above skip inactive models. It is Private but still reachable through
    ''' the IMetadataModeleDAL member it implements.
    ''' </summary>
    Private Function CountModeleMetaWithSpecificTitle(title As String) As Short Implements IMetadataModeleDAL.CountModeleMetaWithSpecificTitle

        Dim strSQL As String = "SELECT COUNT(*) FROM ged_modeleMetadonnee WHERE lower(TITRE) = :titre"
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        Dim nbOccurence As Short

        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)

            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "titre", OracleDbType.Varchar2, title.ToLower())

            ' COUNT(*) comes back as an Oracle number and is converted to Short; a count above
            ' 32767 makes the conversion fail, and the failure surfaces as DALException.
            nbOccurence = CType(modeleMetadonneeCmd.ExecuteScalar(), Short)

        Catch ex As Exception
            m_logger.Error("Erreur CountModeleMetaWithTitleSpecific", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountModeleMetaWithTitleSpecific") & ex.Message, ex)

        Finally
            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try

        Return nbOccurence
    End Function

    ''' <summary>
    ''' Inserts a new model and returns the same instance with Id set from the database. The insert
    ''' runs inside an anonymous PL/SQL block so that its RETURNING clause can fill the IDRETURN
    ''' output parameter with the new row's id.
    ''' </summary>
    Public Function SaveMetadataModele(ByVal newMDModele As ModeleMetadonnee) As ModeleMetadonnee Implements IMetadataModeleDAL.SaveMetadataModele
        Dim modeleCmd As OracleCommand = Nothing

        ' Validation happens before the Try, so an invalid title throws
        ' ModeleMetadonneeValidationException directly, without wrapping, and nothing is sent to
        ' the database.
        If Not IsValid(newMDModele) Then
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMetadataModele',field 'Name' contains an invalid character")
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            With newMDModele
                modeleCmd = OracleCommon.CreateOracleTextCommand(" DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO ged_modeleMetadonnee " & _
                                                                 "(titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, " & _
                                                                 "obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality) " & _
                                                                 "VALUES (:titre, :type, :taille, :Creele, :CreePar, :Modifiele, :ModifiePar, :editMask, :obligatoire, :uppercase, :applyto_folder, :applyto_imdfolder, :applyto_physdoss, " & _
                                                                 ":applyto_physdoc, :applyto_file, :applyto_task, " & _
                                                                 ":applyto_email, :applyto_contsummary, :applyto_url, :creationauto, :inactivedate, :uniqueMeta, :multiline, :applyto_dos365, :idconfidentiality) returning ID into :IDRETURN; END; ",
                                                                 DataSourceConnection)
                Session.BindToTransaction(modeleCmd)
                OracleCommon.AddParamToCommand(modeleCmd, "titre", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(modeleCmd, "type", OracleDbType.Int32, .Type)
                OracleCommon.AddParamToCommand(modeleCmd, "taille", OracleDbType.Int32, .Taille)
                ' Runs before CreerLe, CreerPar, ModifieLe and ModifiePar are read for the next
                ' parameters, so the inserted audit columns carry the values this call sets.
                newMDModele.ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(modeleCmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
                OracleCommon.AddParamToCommand(modeleCmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(modeleCmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(modeleCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                ' In Visual Basic a Nothing string also equals String.Empty, so both an empty mask
                ' and an unset mask are stored as NULL.
                If (.EditMask = String.Empty) Then
                    OracleCommon.AddParamToCommand(modeleCmd, "editMask", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "editMask", OracleDbType.Varchar2, .EditMask)
                End If
                ' Obligatoire is passed through as text, not converted by GetCharFromBoolean like
                ' the flags below.
                OracleCommon.AddParamToCommand(modeleCmd, "obligatoire", OracleDbType.Varchar2, .Obligatoire)
                ' Each Boolean flag is stored as the character GetCharFromBoolean yields and is
                ' read back with SetBooleanFromChar in CreateModeleMetadonneeFromDataReader; the
                ' two must stay consistent.
                OracleCommon.AddParamToCommand(modeleCmd, "uppercase", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.UpperCase))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_folder", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToFolder))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_imdfolder", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToImdFolder))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_physdoss", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToPhysDoss))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_physdoc", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToPhysDoc))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_file", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToFile))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_task", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToTask))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_email", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToEmail))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_contsummary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToContSummary))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_url", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToUrl))
                OracleCommon.AddParamToCommand(modeleCmd, "creationauto", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.CreationAuto))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_dos365", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToDos365))

                ' Date.MinValue means no inactivation date and is stored as NULL, which the active
                ' filters in this class treat as never inactive.
                If .InactiveDate = Date.MinValue Then
                    OracleCommon.AddParamToCommand(modeleCmd, "inactivedate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "inactivedate", OracleDbType.TimeStamp, .InactiveDate)
                End If

                OracleCommon.AddParamToCommand(modeleCmd, "uniqueMeta", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.Unique))
                OracleCommon.AddParamToCommand(modeleCmd, "multiline", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.MultiLine))

                ' -1 means no confidentiality level and becomes NULL; any other value is stored as
                ' given.
                If .IdConfidentiality = -1 Then
                    OracleCommon.AddParamToCommand(modeleCmd, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "idconfidentiality", OracleDbType.Int64, .IdConfidentiality)
                End If

                ' Int64 output parameter that receives the id which the RETURNING clause writes
                ' into :IDRETURN.
                Dim param As OracleParameter = New OracleParameter()
                param.OracleDbType = OracleDbType.Int64
                param.ParameterName = "IDRETURN"
                param.Direction = ParameterDirection.Output
                modeleCmd.Parameters.Add(param)

                modeleCmd.ExecuteNonQuery()
                ' The value is read only after ExecuteNonQuery has run; parsing its string form
                ' gives the generated id, so an output of 42 sets Id to 42.
                newMDModele.Id = Long.Parse(param.Value.ToString())
            End With
        Catch ex As ModeleMetadonneeValidationException
            m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModele'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveMetadataModele'", ex)
            ' On failure the model may already hold the audit values from
            ' ModifyDateCreeUserProperties, even though no row was inserted and Id was not set.
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModele") & ex.Message, ex)
        Finally
            If Not modeleCmd Is Nothing Then
                modeleCmd.Dispose()
            End If
        End Try
        Return newMDModele
    End Function

    ''' <summary>
    ''' Overwrites every column except the creation audit fields, for the row whose id equals the
    ''' model's Id. An Id that matches no row updates nothing and raises no error, because the
    ''' affected row count is not checked.
    ''' </summary>
    Public Sub UpdateMetadataModele(ByVal objMDModele As ModeleMetadonnee) Implements IMetadataModeleDAL.UpdateMetadataModele
        Dim modeleCmd As OracleCommand = Nothing

        ' Applies the same title rule as SaveMetadataModele before any database work; here the
        ' rejection is thrown without being logged.
        If Not IsValid(objMDModele) Then
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            With objMDModele
                modeleCmd = OracleCommon.CreateOracleTextCommand(
                    "UPDATE ged_modeleMetadonnee " &
                    "SET titre=:titre, type=:type, taille=:taille, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, editMask = :editMask, " &
                        "obligatoire=:obligatoire, uppercase=:uppercase, applyto_folder=:applyto_folder, applyto_imdfolder=:applyto_imdfolder, applyto_physdoss=:applyto_physdoss, applyto_physdoc=:applyto_physdoc, " &
                        "applyto_file=:applyto_file, applyto_task=:applyto_task, applyto_email=:applyto_email, applyto_contsummary=:applyto_contsummary, applyto_url=:applyto_url, creationauto=:creationauto, inactivedate=:inactivedate, unique_=:uniqueMeta, multiline=:multiline, applyto_dos365=:applyto_dos365, idconfidentiality=:idconfidentiality " &
                    "WHERE id = :id", DataSourceConnection)

                Session.BindToTransaction(modeleCmd)
                OracleCommon.AddParamToCommand(modeleCmd, "titre", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(modeleCmd, "type", OracleDbType.Int32, .Type)
                OracleCommon.AddParamToCommand(modeleCmd, "taille", OracleDbType.Int32, .Taille)
                ' Refreshes the modification audit properties before ModifieLe and ModifiePar are
                ' bound, so the stored values are the ones this call produces.
                objMDModele.ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(modeleCmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(modeleCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                If (.EditMask = String.Empty) Then
                    OracleCommon.AddParamToCommand(modeleCmd, "editMask", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "editMask", OracleDbType.Varchar2, .EditMask)
                End If
                OracleCommon.AddParamToCommand(modeleCmd, "obligatoire", OracleDbType.Varchar2, .Obligatoire)
                OracleCommon.AddParamToCommand(modeleCmd, "uppercase", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.UpperCase))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_folder", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToFolder))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_imdfolder", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToImdFolder))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_physdoss", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToPhysDoss))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_physdoc", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToPhysDoc))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_file", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToFile))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_task", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToTask))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_email", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToEmail))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_contsummary", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToContSummary))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_url", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToUrl))
                OracleCommon.AddParamToCommand(modeleCmd, "creationauto", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.CreationAuto))
                OracleCommon.AddParamToCommand(modeleCmd, "applyto_dos365", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.ApplyToDos365))

                ' Follows the same sentinel rules as the insert: Date.MinValue and -1 set the
                ' column to NULL, so an update can clear an inactivation date or a confidentiality
                ' level.
                If .InactiveDate = Date.MinValue Then
                    OracleCommon.AddParamToCommand(modeleCmd, "inactivedate", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "inactivedate", OracleDbType.TimeStamp, .InactiveDate)
                End If
                OracleCommon.AddParamToCommand(modeleCmd, "uniqueMeta", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.Unique))
                OracleCommon.AddParamToCommand(modeleCmd, "multiline", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.MultiLine))
                If .IdConfidentiality = -1 Then
                    OracleCommon.AddParamToCommand(modeleCmd, "idconfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(modeleCmd, "idconfidentiality", OracleDbType.Int64, .IdConfidentiality)
                End If
                ' Binds the id used in the WHERE clause; all other values come from the same
                ' properties the insert reads.
                OracleCommon.AddParamToCommand(modeleCmd, "ID", OracleDbType.Int64, .Id)

                modeleCmd.ExecuteNonQuery()

            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction UpdateMetadataModele'", ex)
            ' Validation exceptions are raised before this Try, so only database or binding
            ' failures are wrapped here.
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateMetadataModele") & ex.Message, ex)
        Finally
            If modeleCmd IsNot Nothing Then
                modeleCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one model by id; a missing id deletes nothing and is not reported.
    ''' </summary>
    Public Sub DeleteMetadataModele(ByVal metadataModeleID As Long) Implements IMetadataModeleDAL.DeleteMetadataModele
        Dim strSQL As String = "DELETE FROM ged_modeleMetadonnee WHERE id = :modeleMetadataID"
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        Dim manageTransaction As Boolean

        ' Starts a transaction only when the session has none, and records that in
        ' manageTransaction so the method commits or rolls back only what it began; inside a
        ' caller's transaction, the caller decides the outcome.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            manageTransaction = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)
            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "modeleMetadataID", OracleDbType.Int64, metadataModeleID)
            modeleMetadonneeCmd.ExecuteNonQuery()

            If manageTransaction Then
                ' The commit sits inside the Try, so a failing commit also reaches the Catch,
                ' which then rolls back.
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As Exception
            If manageTransaction Then
                ' Rolls back before logging and wrapping. When the caller owns the transaction,
                ' nothing is rolled back here, and the caller receives the DALException to handle
                ' it.
                MyBase.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMetadataModele'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMetadataModele") & ex.Message, ex)
        Finally
            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lists the models linked to one group through ged_groupeModeleMetadonnee, with the same
    ''' optional object-type and active filters as FetchModeleMetadonneeList but no
    ''' automatic-creation filter. Results are sorted by the link row's id, so the list follows the
    ''' order of the group's link rows, not the models' own ids.
    ''' </summary>
    Public Function FetchModeleMetadonneeListForAGroup(ByVal groupeMetadonneeID As Long, ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeListForAGroup
        Dim metadonneeModeleList As New ModeleMetadonneeList()
        Dim modeleMetadonneeReader As OracleDataReader = Nothing
        Dim modeleMetadonneeCmd As OracleCommand = Nothing
        ' The base query already filters on the group in its WHERE clause, so each extra filter
        ' below is appended with AND.
        Dim strSQL = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idconfidentiality FROM ged_modeleMetadonnee INNER JOIN ged_groupeModeleMetadonnee groupeModele " &
                     "ON ged_modeleMetadonnee.id = groupeModele.idModele WHERE groupeModele.idGroupe = :metadataGroupeID "

        If (typeObj <> GEDObjetTypes.All) Then
            Dim field As String = String.Empty

            Select Case (typeObj)
                Case GEDObjetTypes.Dossier
                    field = "applyto_folder"
                Case GEDObjetTypes.DossierGID
                    field = "applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    field = "applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    field = "applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    field = "applyto_physdoc"
                Case GEDObjetTypes.Url
                    field = "applyto_url"
                Case GEDObjetTypes.Email
                    field = "applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    field = "applyto_contsummary"
                Case GEDObjetTypes.Task
                    field = "applyto_task"
                Case GEDObjetTypes.Dossier365
                    field = "applyto_dos365"
            End Select

            If Not String.IsNullOrEmpty(field) Then
                ' Uses the same flag-character comparison as FetchModeleMetadonneeList; for
                ' example, Url adds a test that applyto_url holds the character for True.
                strSQL &= " AND " & field & " = '" & OracleCommon.GetCharFromBoolean(True) & "'"
            End If
        End If

        If (manageInactiveDate) Then
            ' The trailing space separates this filter from the ORDER BY appended next.
            strSQL &= " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= Sysdate) "
        End If

        strSQL &= "order by groupeModele.id"

        Try
            modeleMetadonneeCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(modeleMetadonneeCmd)
            OracleCommon.AddParamToCommand(modeleMetadonneeCmd, "metadatagroupeID", OracleDbType.Int64, groupeMetadonneeID)
            modeleMetadonneeReader = modeleMetadonneeCmd.ExecuteReader()
            Do While modeleMetadonneeReader.Read()
                metadonneeModeleList.Add(CreateModeleMetadonneeFromDataReader(modeleMetadonneeReader))
            Loop
        Catch ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeListForAGroup'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeListForAGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeListForAGroup") & ex.Message, ex)
        Finally
            If Not modeleMetadonneeReader Is Nothing AndAlso Not modeleMetadonneeReader.IsClosed Then
                modeleMetadonneeReader.Close()
                modeleMetadonneeReader.Dispose()
            End If
            If Not modeleMetadonneeCmd Is Nothing Then
                modeleMetadonneeCmd.Dispose()
            End If
        End Try
        Return metadonneeModeleList
    End Function

    ''' <summary>
    ''' Accepts a title only if it is non-empty and contains none of the characters , ; : " % * ? [
    ''' ] ' = ( ) and no space. Example: "DateFacture" passes, while "Date Facture" and "Taux%"
    ''' fail.
    ''' </summary>
    Private Function IsValid(ByVal objMDModele As ModeleMetadonnee) As Boolean

        Dim titre As String = objMDModele.Nom
        ' In Visual Basic a Nothing string equals "", so an unset Nom is rejected here rather than
        ' failing at Contains below.
        If titre = "" Then
            Return False
        End If
        If titre.Contains(",") OrElse titre.Contains(";") OrElse titre.Contains(":") OrElse titre.Contains("""") OrElse titre.Contains("%") OrElse titre.Contains("*") OrElse titre.Contains("?") OrElse titre.Contains("[") OrElse titre.Contains("]") OrElse titre.Contains("'") OrElse titre.Contains("=") OrElse titre.Contains("(") OrElse titre.Contains(")") OrElse titre.Contains(" ") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Méthode permettant de créer un objet Metadonnee à partir d'un objet OracleDataReader
    ''' </summary>
    ''' <param name="objReader">Objet OracleDataReader contenant la lecture d'un enregistrement</param>
    ''' <returns>Objet Metadonnee</returns>
    Private Function CreateModeleMetadonneeFromDataReader(ByRef objReader As OracleDataReader) As ModeleMetadonnee
        Dim modeleMetadonnee As New ModeleMetadonnee()
        With objReader
            ' Reads by ordinal, so it relies on the column order shared by every SELECT in this
            ' class. The id, type and taille columns, and the flags read without an IsDBNull test,
            ' must not be NULL, or the Get call throws and the calling method fails.
            modeleMetadonnee.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then
                ' Text values go through EncodeString before they are stored on the model; the
                ' flag characters below go through it too before conversion.
                modeleMetadonnee.Nom = EncodeString(.GetString(1))
            End If
            ' The stored integer is cast straight to MetadataTypes with no range check.
            modeleMetadonnee.Type = CType(.GetInt32(2), MetadataTypes)
            modeleMetadonnee.Taille = .GetInt32(3)
            If Not .IsDBNull(4) Then
                modeleMetadonnee.CreerLe = .GetDateTime(4)
            End If
            If Not .IsDBNull(5) Then
                modeleMetadonnee.CreerPar = EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                modeleMetadonnee.ModifieLe = .GetDateTime(6)
            End If
            If Not .IsDBNull(7) Then
                modeleMetadonnee.ModifiePar = EncodeString(.GetString(7))
            End If
            If Not .IsDBNull(8) Then
                modeleMetadonnee.EditMask = EncodeString(.GetString(8))
            End If
            If Not .IsDBNull(9) Then
                modeleMetadonnee.Obligatoire = EncodeString(.GetString(9))
            End If
            If Not .IsDBNull(10) Then
                ' A NULL uppercase leaves the property at its initial value. This column and
                ' multiline may be NULL, while the applyto flags that follow are read without a
                ' check.
                modeleMetadonnee.UpperCase = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(10)))
            End If
            modeleMetadonnee.ApplyToFolder = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(11)))
            modeleMetadonnee.ApplyToImdFolder = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(12)))
            modeleMetadonnee.ApplyToPhysDoss = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(13)))
            modeleMetadonnee.ApplyToPhysDoc = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(14)))
            modeleMetadonnee.ApplyToFile = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(15)))
            modeleMetadonnee.ApplyToTask = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(16)))
            modeleMetadonnee.ApplyToEmail = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(17)))
            modeleMetadonnee.ApplyToContSummary = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(18)))
            modeleMetadonnee.ApplyToUrl = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(19)))
            modeleMetadonnee.CreationAuto = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(20)))
            If Not .IsDBNull(21) Then
                ' A NULL inactivedate leaves the property at the value a new ModeleMetadonnee
                ' gives it.
                modeleMetadonnee.InactiveDate = .GetDateTime(21)
            End If
            modeleMetadonnee.Unique = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(22)))
            If Not .IsDBNull(23) Then
                modeleMetadonnee.MultiLine = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(23)))
            End If
            modeleMetadonnee.ApplyToDos365 = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(24)))
            If Not .IsDBNull(25) Then
                ' A NULL idconfidentiality leaves IdConfidentiality at the initial value of a new
                ' ModeleMetadonnee.
                modeleMetadonnee.IdConfidentiality = .GetInt64(25)
            End If
        End With

        Return modeleMetadonnee
    End Function

End Class
