' Reads and writes metadata templates in the ged_modeleMetadonnee table of a SQL Server database,
' using the connection and transaction held by the inherited Session. Each read that returns
' templates runs a SELECT with the same 26-column list on a command bound to the session's
' transaction. It then turns every row into a ModeleMetadonnee through
' CreateModeleMetadonneeFromDataReader, which reads columns by position. Save and update first
' check the name with IsValid, then pass each property as a parameter, mapping booleans through
' GetCharFromBoolean and sentinel values to NULL. Failures are logged through the shared logger
' and mostly rethrown as DALException, carrying the method name and the original message.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.LoggingManager
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun

Public Class MssqlMetadataModeleDAL

    Inherits BaseDAL

    Implements IMetadataModeleDAL

    ''' <summary>
    ''' Format string for wrapped errors: {0} receives the method name, and callers append the
    ''' caught exception's Message after the trailing colon and space.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order here is a contract with CreateModeleMetadonneeFromDataReader, which reads
    ''' by ordinal (id at 0 through idConfidentiality at 25). Adding, removing or reordering a
    ''' column means changing the reader and the two other SELECT literals that repeat this list.
    ''' The id column is table-qualified so the list still resolves when joined to
    ''' ged_groupeModeleMetadonnee.
    ''' </summary>
    Private Const SQLFETCHMETADATAMODELE As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idConfidentiality FROM ged_modeleMetadonnee"

    ''' <summary>
    ''' Shared by all instances and created once when the class is first used; every method logs
    ''' through it before rethrowing.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GetLogger()

#Region " Public Methods "

    ''' <summary>
    ''' Every command runs on the session's connection, so all calls in one session share that
    ''' connection and any open transaction. CType throws InvalidCastException if the session holds
    ''' a connection that is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns templates filtered by up to three optional conditions joined with AND. For example,
    ''' Fichier with getCreationAuto and manageInactiveDate both True yields a WHERE on
    ''' applyto_file, CREATIONAUTO = '1' and the inactive-date test. With All, False and False there
    ''' is no WHERE, and every row of the table is returned.
    ''' </summary>
    Public Function FetchModeleMetadonneeList(ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean, ByVal getCreationAuto As Boolean) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeList

        Dim objMDMList As New ModeleMetadonneeList()

        Dim strSQL As String = SQLFETCHMETADATAMODELE
        Dim whereClause As String = String.Empty

        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try

            ' All, or a type with no applyto_ column below, adds no type filter, so
            ' templates for every object type are returned.
            If (typeObj <> GEDObjetTypes.All) Then
                Dim nameColumn As String = String.Empty

                ' Maps the object type to the applyto_ flag column that marks a template as usable
                ' for that type. The same mapping is repeated in
                ' FetchModeleMetadonneeListForAGroup, so a new type must be added in both places.
                Select Case typeObj

                    Case GEDObjetTypes.Dossier
                        nameColumn = "applyto_folder"
                    Case GEDObjetTypes.DossierGID
                        nameColumn = "applyto_imdfolder"
                    Case GEDObjetTypes.Fichier
                        nameColumn = "applyto_file"
                    Case GEDObjetTypes.DossierPhysique
                        nameColumn = "applyto_physdoss"
                    Case GEDObjetTypes.DocumentPhysique
                        nameColumn = "applyto_physdoc"
                    Case GEDObjetTypes.URL
                        nameColumn = "applyto_url"
                    Case GEDObjetTypes.Email
                        nameColumn = "applyto_email"
                    Case GEDObjetTypes.ContenuSommaire
                        nameColumn = "applyto_contsummary"
                    Case GEDObjetTypes.Task
                        nameColumn = "applyto_task"
                    Case GEDObjetTypes.Dossier365
                        nameColumn = "applyto_dos365"
                    Case Else
                        nameColumn = String.Empty
                End Select

                If (Not String.IsNullOrEmpty(nameColumn)) Then
                    ' The guard adds " AND " only between clauses, so the first clause never
                    ' starts with a dangling AND. This matters even for the first clause because
                    ' the three blocks can run in any combination.
                    If Not String.IsNullOrEmpty(whereClause) Then whereClause += " AND "
                    ' The flag value is produced by GetCharFromBoolean(True), the same helper Save
                    ' and Update use to write the flags, so the stored and compared values stay
                    ' consistent.
                    whereClause += nameColumn + " = '" + GetCharFromBoolean(True) + "'"
                End If

            End If

            If (getCreationAuto) Then
                If Not String.IsNullOrEmpty(whereClause) Then whereClause += " AND "
                ' Unlike the type filter, this compares against the literal '1' rather than
                ' GetCharFromBoolean(True).
                whereClause += " CREATIONAUTO = '1'"
            End If

            If (manageInactiveDate) Then
                If Not String.IsNullOrEmpty(whereClause) Then whereClause += " AND "
                ' A template counts as active when it has no inactive date or its date has not yet
                ' passed. GetDate() is evaluated on the database server, so the server's clock
                ' decides, not the client's.
                whereClause += " (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"
            End If

            If Not String.IsNullOrEmpty(whereClause) Then
                strSQL += " where " + whereClause
            End If


            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)

            ' Binding enlists the command in the session's current transaction, if any; without
            ' it, a command on a connection with an open transaction would fail to execute.
            Session.BindToTransaction(objCommand)

            objReader = objCommand.ExecuteReader()

            ' Rows are appended in the order the server returns them; there is no ORDER BY, so
            ' that order is not guaranteed.
            While objReader.Read
                objMDMList.Add(CreateModeleMetadonneeFromDataReader(objReader))
            End While

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeList'", Ex)
            ' Any failure, including one from row mapping, is wrapped so callers only see
            ' DALException, with the original as InnerException.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeList") + Ex.Message, Ex)
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return objMDMList

    End Function

    ''' <summary>
    ''' Searches templates by a prefix or a caller-supplied LIKE pattern on the title or, when
    ''' typeSearch is "creerpar" in any case, on the creator. The comparison lowercases both sides
    ''' and uses French_CI_AI, so case and accents are ignored. An empty or Nothing textSearch adds
    ''' no WHERE and returns every template, and typeSearch is then not read.
    ''' </summary>
    Public Function FetchModeleMetadonneeListBy(ByVal typeSearch As String, ByVal textSearch As String) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeListBy
        ''
        ' Return CollectionMetadataModele by Name or Creer par
        '
        Dim collectMD As New ModeleMetadonneeList()
        Dim objCommand As New SqlCommand()
        Dim reader As SqlDataReader = Nothing

        ' The command is built and bound outside the Try, so a failure at this stage propagates
        ' unwrapped and without logging.
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHMETADATAMODELE

        If Not String.IsNullOrEmpty(textSearch) Then
            objCommand.CommandText += " WHERE lower(Titre) like @textSearch COLLATE French_CI_AI"
            If (typeSearch.ToLower = "creerpar") Then
                ' Swaps the searched column in the already built text, which relies on the exact
                ' "lower(Titre)" fragment from the line above.
                objCommand.CommandText = objCommand.CommandText.Replace("lower(Titre)", "lower(Creepar)")
            End If

            ' A pattern that already ends with % is used as is; otherwise % is appended to make a
            ' prefix search. For example, "Fac" becomes "fac%", while "%fac%" stays "%fac%" and
            ' matches anywhere in the text. The pattern is lowercased to match the lower() applied
            ' to the column.
            If (textSearch(textSearch.Length - 1) <> "%") Then
                AddParamToCommand(objCommand, "textSearch", SqlDbType.NVarChar, textSearch.ToLower() + "%")
            Else
                AddParamToCommand(objCommand, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If
        End If

        Try
            reader = objCommand.ExecuteReader()

            While reader.Read
                collectMD.Add(CreateModeleMetadonneeFromDataReader(reader))
            End While

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchModeleMetadonneeListBy.")
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeListBy") + Ex.Message, Ex)
        Finally
            If reader IsNot Nothing AndAlso (Not reader.IsClosed) Then
                reader.Close()
            End If

            ' Dispose runs after the reader is closed, and objCommand is never Nothing here
            ' because it is created at declaration.
            objCommand.Dispose()
        End Try

        Return collectMD
    End Function

    ''' <summary>
    ''' Loads one template by id. A missing id raises RecordInexistantException rather than
    ''' returning an empty object, so callers can tell "not found" apart from a data-source error.
    ''' </summary>
    Public Function FetchModeleMetadonnee(ByVal metadataModeleID As Long) As ModeleMetadonnee Implements IMetadataModeleDAL.FetchModeleMetadonnee
        Dim metaDataModele As New ModeleMetadonnee()

        ''
        ' Obtenir les propriétés d'un ModeleMetadonnee à partir du référentiel
        '
        Dim strSQL As String = SQLFETCHMETADATAMODELE + " WHERE id = @MetaDataModeleID"
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "MetaDataModeleID", SqlDbType.BigInt, metadataModeleID)

            objReader = objCommand.ExecuteReader()

            ' Only the first row is read; id is expected to identify a single row, and any further
            ' rows are ignored.
            If (objReader.Read()) Then
                metaDataModele = CreateModeleMetadonneeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Metadata model ID #" & metadataModeleID)
            End If
        Catch Ex As RecordInexistantException
            Throw
        Catch Ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonnee'", Ex)
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonnee'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonnee") + Ex.Message, Ex)
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return metaDataModele
    End Function

    ''' <summary>
    ''' Finds an active template whose title equals titre, ignoring case because both sides are
    ''' lowercased. It returns Nothing when none matches, and the first row when several do. There
    ''' is no Catch, so database errors reach the caller as thrown, not as DALException. titre must
    ''' not be Nothing, since ToLower is called on it.
    ''' </summary>
    Public Function FetchModeleMetadonneeTitle(ByVal titre As String) As ModeleMetadonnee Implements IMetadataModeleDAL.FetchModeleMetadonneeTitle
        Dim modeleMetadonneeTitre As ModeleMetadonnee = Nothing

        ''
        ' Obtenir les propriétés d'un ModeleMetadonnee à partir du référentiel
        '
        Dim strSQL As String = SQLFETCHMETADATAMODELE _
                               + " WHERE (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate()) and lower(TITRE) = @titre"
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "titre", SqlDbType.VarChar, titre.ToLower())

            objReader = objCommand.ExecuteReader()

            If (objReader.Read()) Then
                modeleMetadonneeTitre = CreateModeleMetadonneeFromDataReader(objReader)
            End If
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return modeleMetadonneeTitre
    End Function

    ''' <summary>
    ''' Same filter as FetchModeleMetadonneeTitle, active templates with an exact case-insensitive
    ''' title, but it returns every match. An empty list means none was found.
    ''' </summary>
    Public Function FetchModelMetaListWithSpecificTitle(ByVal title As String) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModelMetaListWithSpecificTitle
        Dim lstModeleMetadonnee As New ModeleMetadonneeList()

        Dim strSQL As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idConfidentiality FROM ged_modeleMetadonnee WHERE (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate()) and lower(TITRE) = @titre"
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "titre", SqlDbType.VarChar, title.ToLower())

            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                lstModeleMetadonnee.Add(CreateModeleMetadonneeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur FetchModelMetaListWithSpecificTitle", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModelMetaListWithSpecificTitle") + ex.Message, ex)
        Finally
            If (Not (objReader Is Nothing)) AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If

            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If
        End Try

        Return lstModeleMetadonnee
    End Function

    ''' <summary>
    ''' Counts templates with the given title, ignoring case. Unlike the two title fetches, this
    ''' includes inactive templates, so a non-zero result can come from a template the fetches would
    ''' not return.
    ''' </summary>
    Private Function CountModeleMetaWithSpecificTitle(ByVal title As String) As Short Implements IMetadataModeleDAL.CountModeleMetaWithSpecificTitle
        Dim result As Short

        Dim sqlQuery As String = "SELECT COUNT(*) FROM ged_modeleMetadonnee WHERE lower(TITRE) = @titre"

        Dim sqlComm As SqlCommand = Nothing

        Try
            sqlComm = CreateMssqlTextCommand(sqlQuery, DataSourceConnection)
            Session.BindToTransaction(sqlComm)
            AddParamToCommand(sqlComm, "titre", SqlDbType.VarChar, title.ToLower())

            ' COUNT(*) comes back as an Integer and is narrowed to Short; a count above 32767
            ' would make the conversion throw, and that error is wrapped as DALException.
            result = CType(sqlComm.ExecuteScalar(), Short)

        Catch ex As Exception
            m_logger.Error("Erreur CountModeleMetaWithTitleSpecific", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountModeleMetaWithTitleSpecific") + ex.Message, ex)
        Finally
            If (Not (sqlComm Is Nothing)) Then
                sqlComm.Dispose()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts a new template and returns the same instance with Id set to the generated identity.
    ''' </summary>
    Public Function SaveMetadataModele(ByVal newMDModele As ModeleMetadonnee) As ModeleMetadonnee Implements IMetadataModeleDAL.SaveMetadataModele
        ''
        ' Enregistre une mata donnée dans le référentiel
        '
        Dim objCommand As SqlCommand = Nothing
        ' Validation happens before the Try, so an invalid name raises
        ' ModeleMetadonneeValidationException directly, without logging or wrapping, and nothing
        ' is sent to the database.
        If (Not Me.IsValid(newMDModele)) Then
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            With newMDModele
                ' SET @Id = SCOPE_IDENTITY() runs in the same batch as the INSERT, so it returns
                ' the identity generated by this statement, not one produced by a trigger or
                ' another session.
                objCommand = CreateMssqlTextCommand("INSERT INTO ged_modeleMetadonnee " _
                                                    + "(titre, type, taille, creele, creepar, " _
                                                    + "modifiele, modifiepar, editMask, obligatoire, uppercase, " _
                                                    + "applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, " _
                                                    + "applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, " _
                                                    + "inactivedate, unique_, multiline, applyto_dos365, idConfidentiality) " _
                                                    + "VALUES " _
                                                    + "(@titre, @type, @taille, @Creele, @CreePar, " _
                                                    + "@Modifiele, @ModifiePar, @editMask, @obligatoire, @uppercase, " _
                                                    + "@applyto_folder, @applyto_imdfolder, @applyto_physdoss, @applyto_physdoc, @applyto_file, " _
                                                    + "@applyto_task, @applyto_email, @applyto_contsummary, @applyto_url, @creationauto, " _
                                                    + "@inactivedate, @uniqueMeta, @multiline, @applyto_dos365, @idConfidentiality) " + _
                                                    "SET @Id = SCOPE_IDENTITY()", _
                                                    DataSourceConnection)

                Session.BindToTransaction(objCommand)

                AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, .Nom)
                AddParamToCommand(objCommand, "type", SqlDbType.Int, .Type)
                AddParamToCommand(objCommand, "taille", SqlDbType.Int, .Taille)
                ' Must be called before CreerLe, CreerPar, ModifieLe and ModifiePar are read into
                ' parameters, because these parameters take the values present when each line
                ' runs.
                .ModifyDateCreeUserProperties()
                AddParamToCommand(objCommand, "Creele", SqlDbType.DateTime, .CreerLe)
                AddParamToCommand(objCommand, "CreePar", SqlDbType.VarChar, .CreerPar)
                AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' An empty edit mask is stored as NULL. On reading,
                ' CreateModeleMetadonneeFromDataReader leaves EditMask unset for NULL, so it comes
                ' back as the new object's default.
                If (.EditMask = String.Empty) Then
                    AddParamToCommand(objCommand, "editMask", SqlDbType.VarChar, DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "editMask", SqlDbType.VarChar, .EditMask)
                End If
                AddParamToCommand(objCommand, "obligatoire", SqlDbType.VarChar, .Obligatoire)
                AddParamToCommand(objCommand, "uppercase", SqlDbType.VarChar, GetCharFromBoolean(.UpperCase))
                AddParamToCommand(objCommand, "applyto_folder", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToFolder))
                AddParamToCommand(objCommand, "applyto_imdfolder", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToImdFolder))
                AddParamToCommand(objCommand, "applyto_physdoss", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToPhysDoss))
                AddParamToCommand(objCommand, "applyto_physdoc", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToPhysDoc))
                AddParamToCommand(objCommand, "applyto_file", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToFile))
                AddParamToCommand(objCommand, "applyto_task", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToTask))
                AddParamToCommand(objCommand, "applyto_email", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToEmail))
                AddParamToCommand(objCommand, "applyto_contsummary", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToContSummary))
                AddParamToCommand(objCommand, "applyto_url", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToUrl))
                AddParamToCommand(objCommand, "creationauto", SqlDbType.VarChar, GetCharFromBoolean(.CreationAuto))
                AddParamToCommand(objCommand, "applyto_dos365", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToDos365))
                ' Date.MinValue is the sentinel for "no inactive date" and becomes NULL, which the
                ' active-template filters treat as always active.
                If (.InactiveDate = Date.MinValue) Then
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, .InactiveDate)
                End If

                AddParamToCommand(objCommand, "uniqueMeta", SqlDbType.VarChar, GetCharFromBoolean(.Unique))
                AddParamToCommand(objCommand, "multiline", SqlDbType.VarChar, GetCharFromBoolean(.MultiLine))
                ' -1 is the sentinel for "no confidentiality level" and becomes NULL; on reading,
                ' NULL leaves IdConfidentiality at the new object's default.
                If (.IdConfidentiality = -1) Then
                    AddParamToCommand(objCommand, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "idconfidentiality", SqlDbType.BigInt, .IdConfidentiality)
                End If

                Dim parameterID As SqlParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                parameterID.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(parameterID)

                objCommand.ExecuteNonQuery()

                ' The output parameter is only filled once ExecuteNonQuery completes, so this read
                ' must come after it.
                newMDModele.Id = CType(parameterID.Value, Int64)
            End With

        Catch Ex As ModeleMetadonneeValidationException
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveModeleMetadonnee'", Ex)
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveModeleMetadonnee'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveMetadataModele") + Ex.Message, Ex)
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If
        End Try

        Return newMDModele
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row with the given Id. The creation date and creator
    ''' are not in the SET list, so they keep their original values. The affected row count is not
    ''' checked, so an Id with no matching row updates nothing and raises no error.
    ''' </summary>
    Public Sub UpdateMetadataModele(ByVal objMDModele As ModeleMetadonnee) Implements IMetadataModeleDAL.UpdateMetadataModele
        ''
        ' Modifie la ModeleMetadonnee dans le référentiel
        '
        Dim objCommand As SqlCommand = Nothing
        ' As in SaveMetadataModele, an invalid name throws before any database work and is not
        ' wrapped in DALException.
        If (Not Me.IsValid(objMDModele)) Then
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            With objMDModele
                objCommand = CreateMssqlTextCommand("UPDATE ged_modeleMetadonnee " _
                                                    + "SET titre=@titre, type=@type, taille=@taille, " _
                                                    + "MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, " _
                                                    + "editMask=@editMask, obligatoire=@obligatoire, uppercase=@uppercase, " _
                                                    + "applyto_folder=@applyto_folder, applyto_imdfolder=@applyto_imdfolder, " _
                                                    + "applyto_physdoss=@applyto_physdoss, applyto_physdoc=@applyto_physdoc, " _
                                                    + "applyto_file=@applyto_file, applyto_task=@applyto_task, " _
                                                    + "applyto_email=@applyto_email, applyto_contsummary=@applyto_contsummary, " _
                                                    + "applyto_url=@applyto_url, creationauto=@creationauto, " _
                                                    + "inactivedate=@inactivedate, unique_=@uniqueMeta, " _
                                                    + "multiline=@multiline, applyto_dos365=@applyto_dos365, idconfidentiality=@idconfidentiality " _
                                                    + "WHERE id = @id", _
                                                    DataSourceConnection)

                Session.BindToTransaction(objCommand)

                AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, .Nom)
                AddParamToCommand(objCommand, "type", SqlDbType.Int, .Type)
                AddParamToCommand(objCommand, "taille", SqlDbType.Int, .Taille)

                ' Refreshes the modification date and user on the object before ModifieLe and
                ' ModifiePar are read into parameters; moving it after those lines would store the
                ' old values.
                objMDModele.ModifyDateModifUserProperties()

                AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                ' The same NULL sentinels as in SaveMetadataModele apply: an empty edit mask,
                ' Date.MinValue for the inactive date and -1 for confidentiality.
                If (.EditMask = String.Empty) Then
                    AddParamToCommand(objCommand, "editMask", SqlDbType.VarChar, DBNull.Value)

                Else
                    AddParamToCommand(objCommand, "editMask", SqlDbType.VarChar, .EditMask)
                End If
                AddParamToCommand(objCommand, "obligatoire", SqlDbType.VarChar, .Obligatoire)
                AddParamToCommand(objCommand, "uppercase", SqlDbType.NVarChar, GetCharFromBoolean(.UpperCase))
                AddParamToCommand(objCommand, "applyto_folder", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToFolder))
                AddParamToCommand(objCommand, "applyto_imdfolder", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToImdFolder))
                AddParamToCommand(objCommand, "applyto_physdoss", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToPhysDoss))
                AddParamToCommand(objCommand, "applyto_physdoc", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToPhysDoc))
                AddParamToCommand(objCommand, "applyto_file", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToFile))
                AddParamToCommand(objCommand, "applyto_task", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToTask))
                AddParamToCommand(objCommand, "applyto_email", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToEmail))
                AddParamToCommand(objCommand, "applyto_contsummary", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToContSummary))
                AddParamToCommand(objCommand, "applyto_url", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToUrl))
                AddParamToCommand(objCommand, "creationauto", SqlDbType.VarChar, GetCharFromBoolean(.CreationAuto))
                AddParamToCommand(objCommand, "applyto_dos365", SqlDbType.VarChar, GetCharFromBoolean(.ApplyToDos365))

                If (.InactiveDate = Date.MinValue) Then
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, .InactiveDate)
                End If

                AddParamToCommand(objCommand, "uniqueMeta", SqlDbType.VarChar, GetCharFromBoolean(.Unique))
                AddParamToCommand(objCommand, "multiline", SqlDbType.NVarChar, GetCharFromBoolean(.MultiLine))
                If (.IdConfidentiality = -1) Then
                    AddParamToCommand(objCommand, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "idconfidentiality", SqlDbType.BigInt, .IdConfidentiality)
                End If

                AddParamToCommand(objCommand, "ID", SqlDbType.BigInt, .Id)

                objCommand.ExecuteNonQuery()
            End With

        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateModeleMetadonnee'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateMetadataModele") + Ex.Message, Ex)
        Finally
            If Not (objCommand Is Nothing) Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a template by id. If no transaction is open, it starts one and commits it on success
    ''' or rolls it back on failure. If the caller already has a transaction, the delete joins it,
    ''' and committing or rolling back stays with the caller. Deleting an id that does not exist is
    ''' not an error.
    ''' </summary>
    Public Sub DeleteMetadataModele(ByVal metadataModeleID As Long) Implements IMetadataModeleDAL.DeleteMetadataModele
        ''
        'Supprimer une méta donnée dans le référentiel
        '
        Dim strSQL As String = "DELETE FROM ged_modeleMetadonnee WHERE id = @modeleMetadataID"

        Dim objCommand As SqlCommand = Nothing

        Dim aTransactionWasStarted As Boolean

        ' The flag records whether this call owns the transaction, so that only a transaction
        ' opened here is committed or rolled back below.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            aTransactionWasStarted = True
            Session.BeginTransaction()
        End If

        Try
            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)

            Session.BindToTransaction(objCommand)

            AddParamToCommand(objCommand, "modeleMetadataID", SqlDbType.BigInt, metadataModeleID)

            objCommand.ExecuteNonQuery()

            If (aTransactionWasStarted) Then
                Session.CommitTransaction()
            End If

        Catch Ex As Exception
            ' Rollback happens before the exception is wrapped, so a failed delete leaves no open
            ' transaction behind when this method opened one.
            If (aTransactionWasStarted) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteMetadataModele'", Ex)

            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteMetadataModele") + Ex.Message, Ex)
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the templates linked to a metadata group through ged_groupeModeleMetadonnee. They
    ''' can be narrowed by object type and to active templates, and they are ordered by the link
    ''' row's id rather than by title.
    ''' </summary>
    Private Function FetchModeleMetadonneeListForAGroup(ByVal groupeMetadonneeID As Long, ByVal typeObj As GEDObjetTypes, ByVal manageInactiveDate As Boolean) As ModeleMetadonneeList Implements IMetadataModeleDAL.FetchModeleMetadonneeListForAGroup
        Dim objMDMList As New ModeleMetadonneeList()

        ''
        ' Obtenir la liste des modeles MDGroupe à partir du référentiel
        '
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing
        ' The base query already has a WHERE on the group id, so every optional filter below is
        ' appended with a leading " AND ".
        Dim strSQL As String = "SELECT ged_modeleMetadonnee.id, titre, type, taille, creele, creepar, modifiele, modifiepar, editMask, obligatoire, uppercase, applyto_folder, applyto_imdfolder, applyto_physdoss, applyto_physdoc, applyto_file, applyto_task, applyto_email, applyto_contsummary, applyto_url, creationauto, inactivedate, unique_, multiline, applyto_dos365, idConfidentiality FROM ged_modeleMetadonnee INNER JOIN ged_groupeModeleMetadonnee groupeModele ON ged_modeleMetadonnee.id = groupeModele.idModele WHERE groupeModele.idGroupe = @metadataGroupeID "

        If (typeObj <> GEDObjetTypes.All) Then
            Dim nameColumn As String = String.Empty

            Select Case typeObj
                Case GEDObjetTypes.Dossier
                    nameColumn = "applyto_folder"
                Case GEDObjetTypes.DossierGID
                    nameColumn = "applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    nameColumn = "applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    nameColumn = "applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    nameColumn = "applyto_physdoc"
                Case GEDObjetTypes.URL
                    nameColumn = "applyto_url"
                Case GEDObjetTypes.Email
                    nameColumn = "applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    nameColumn = "applyto_contsummary"
                Case GEDObjetTypes.Task
                    nameColumn = "applyto_task"
                Case GEDObjetTypes.Dossier365
                    nameColumn = "applyto_dos365"
                Case Else
                    nameColumn = String.Empty
            End Select

            If (Not String.IsNullOrEmpty(nameColumn)) Then
                strSQL += " AND " + nameColumn + " = '" + GetCharFromBoolean(True) + "'"
            End If

        End If

        If (manageInactiveDate) Then
            strSQL += " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate()) "
        End If

        ' This line must stay last, because ORDER BY has to follow every WHERE condition appended
        ' above.
        strSQL += "order by groupeModele.id"

        Try
            objCommand = CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "metadatagroupeID", SqlDbType.BigInt, groupeMetadonneeID)

            objReader = objCommand.ExecuteReader()

            While objReader.Read
                objMDMList.Add(CreateModeleMetadonneeFromDataReader(objReader))
            End While

        Catch Ex As DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeListForAGroup'", Ex)
            Throw
        Catch Ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchModeleMetadonneeListForAGroup'", Ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchModeleMetadonneeListForAGroup") + Ex.Message, Ex)
        Finally
            If (Not (objCommand Is Nothing)) Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso (Not objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        Return objMDMList

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Returns False for an empty name or one containing any listed character, such as a comma,
    ''' quote, bracket, parenthesis, %, * or a space. For example, "Client Name" fails because of
    ''' the space, while "ClientName" passes. A Nothing name is treated as "" by VB string
    ''' comparison in Select Case, so it also returns False.
    ''' </summary>
    Private Function IsValid(ByVal objMDModele As ModeleMetadonnee) As Boolean
        Dim strToCheck As String = objMDModele.Nom

        Select Case strToCheck
            Case ""
                Return False
            Case Else
                If strToCheck.Contains(",") _
                OrElse strToCheck.Contains(";") _
                OrElse strToCheck.Contains(":") _
                OrElse strToCheck.Contains("""") _
                OrElse strToCheck.Contains("%") _
                OrElse strToCheck.Contains("*") _
                OrElse strToCheck.Contains("?") _
                OrElse strToCheck.Contains("[") _
                OrElse strToCheck.Contains("]") _
                OrElse strToCheck.Contains("'") _
                OrElse strToCheck.Contains("=") _
                OrElse strToCheck.Contains("(") _
                OrElse strToCheck.Contains(")") _
                OrElse strToCheck.Contains(" ") Then
                    Return False
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Maps the current row to a new ModeleMetadonnee by column position, so it only works with the
    ''' column order of SQLFETCHMETADATAMODELE. Nullable columns are checked with IsDBNull and left
    ''' at the object's defaults when NULL. The other columns are read directly, so a NULL in one of
    ''' them makes the Get call throw.
    ''' </summary>
    Private Function CreateModeleMetadonneeFromDataReader(ByRef objReader As SqlDataReader) As ModeleMetadonnee
        Dim objMDModele As New ModeleMetadonnee()

        With objReader
            ' The id column is read as a 64-bit integer, matching the BigInt parameters used for
            ' ids elsewhere in this class.
            objMDModele.Id = .GetInt64(0)

            If Not .IsDBNull(1) Then
                objMDModele.Nom = EncodeString(.GetString(1))
            End If

            ' type and taille are read with GetDecimal, so the columns are expected to be
            ' numeric/decimal. The value is converted to Integer before the cast to MetadataTypes.
            objMDModele.Type = CType(CInt(.GetDecimal(2)), MetadataTypes)
            objMDModele.Taille = CInt(.GetDecimal(3))

            If Not .IsDBNull(4) Then
                objMDModele.CreerLe = .GetDateTime(4)
            End If

            If Not .IsDBNull(5) Then
                objMDModele.CreerPar = EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                objMDModele.ModifieLe = .GetDateTime(6)
            End If

            If Not .IsDBNull(7) Then
                objMDModele.ModifiePar = EncodeString(.GetString(7))
            End If

            If Not .IsDBNull(8) Then
                objMDModele.EditMask = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                objMDModele.Obligatoire = EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                objMDModele.UpperCase = SetBooleanFromChar(EncodeString(.GetString(10)))
            End If

            ' The applyto_ flags (11 to 19), creationauto (20), unique_ (22) and applyto_dos365
            ' (24) are read without a NULL check. Unlike uppercase and multiline, they must never
            ' be NULL in the table.
            objMDModele.ApplyToFolder = SetBooleanFromChar(EncodeString(.GetString(11)))
            objMDModele.ApplyToImdFolder = SetBooleanFromChar(EncodeString(.GetString(12)))
            objMDModele.ApplyToPhysDoss = SetBooleanFromChar(EncodeString(.GetString(13)))
            objMDModele.ApplyToPhysDoc = SetBooleanFromChar(EncodeString(.GetString(14)))
            objMDModele.ApplyToFile = SetBooleanFromChar(EncodeString(.GetString(15)))
            objMDModele.ApplyToTask = SetBooleanFromChar(EncodeString(.GetString(16)))
            objMDModele.ApplyToEmail = SetBooleanFromChar(EncodeString(.GetString(17)))
            objMDModele.ApplyToContSummary = SetBooleanFromChar(EncodeString(.GetString(18)))
            objMDModele.ApplyToUrl = SetBooleanFromChar(EncodeString(.GetString(19)))
            objMDModele.CreationAuto = SetBooleanFromChar(EncodeString(.GetString(20)))

            If Not .IsDBNull(21) Then
                objMDModele.InactiveDate = .GetDateTime(21)
            End If

            objMDModele.Unique = SetBooleanFromChar(EncodeString(.GetString(22)))

            If Not .IsDBNull(23) Then
                objMDModele.MultiLine = SetBooleanFromChar(EncodeString(.GetString(23)))
            End If

            objMDModele.ApplyToDos365 = SetBooleanFromChar(EncodeString(.GetString(24)))

            If Not .IsDBNull(25) Then
                objMDModele.IdConfidentiality = .GetInt64(25)
            End If

        End With

        Return objMDModele
    End Function

#End Region

End Class
