Public Class MssqlMetadataInstanceDAL
    Inherits Commun.DAL.BaseDAL
    Implements GED.DAL.IMetadataInstanceDAL

#Region " Members "

    ''' <summary>
    ''' Message prefix for wrapped exceptions: {0} receives the method name and the inner
    ''' exception's message is appended after the colon, e.g. String.Format(ERRORMESSAGE,
    ''' "DeleteInstanceMetadonnee") &amp; oEx.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Column order here is the contract with CreateInstanceMetadonneeFromDataReader: 0 id, 1
    ''' owner, 2 title, 3 value, 4 model id, then model columns 5 to 13. Because of the INNER JOIN,
    ''' an instance whose idModeleMetadonnee is NULL or points to no model row is never returned,
    ''' and the save methods write NULL there when IDModeleMetadonnee is 0.
    ''' </summary>
    Private Const SQLFETCHMETADATAINSTANCE As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, " _
        & "M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline " _
        & "FROM ged_instanceMetadonnee I INNER JOIN ged_modelemetadonnee M ON I.idModeleMetadonnee = M.id"

    ''' <summary>
    ''' Must yield exactly the same columns in the same order as SQLFETCHMETADATAINSTANCE, since
    ''' both feed the same positional mapper; only the instance table differs.
    ''' </summary>
    Private Const SQLFETCHMETADATAINSTANCETASKMODEL As String = "SELECT ITM.id, ITM.idObjetProprietaire, ITM.titre, ITM.valeure, ITM.idModeleMetadonnee, " _
        & "M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline " _
        & "FROM wofl_taskmodel_instancemeta ITM INNER JOIN ged_modelemetadonnee M ON ITM.idModeleMetadonnee = M.id"

    'Logger
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    ''' <summary>
    ''' True while SaveInstanceMetadonneeTaskModel propagates, so that the instance to propagate is
    ''' re-read from wofl_taskmodel_instancemeta.
    ''' </summary>
    Private m_propagateTaskModel As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Every command in the class is created on this connection. The cast assumes the session holds
    ''' a SqlConnection, and CType throws InvalidCastException otherwise, which most callers below
    ''' turn into a DALException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Returns every instance owned by the given object, joined to its model, in ascending id
    ''' order. When the owner has none, the result is an empty list, never Nothing.
    ''' </summary>
    Public Function FetchInstanceMetadonneeList(ByVal objetProprietaireID As Long) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.FetchInstanceMetadonneeList

        Dim objInstanceMetadonneeList As New InstanceMetadonneeList
        Dim strSelect As String = SQLFETCHMETADATAINSTANCE & " WHERE idObjetProprietaire = @idObjetProprietaire"
        strSelect += " Order by id "
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            ' Binding attaches the session's pending transaction, if any, to the command;
            ' SqlClient refuses to execute a command on a connection with an open local
            ' transaction unless the command carries that transaction.
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt,
                objetProprietaireID)

            objReader = objCommand.ExecuteReader()

            Do While objReader.Read
                ' Each row is mapped by ordinal, so the SELECT constant and the mapper must change
                ' together.
                objInstanceMetadonneeList.Add(Me.CreateInstanceMetadonneeFromDataReader(objReader))
            Loop

        Catch oEx As Exception
            ' The original exception is logged here and also kept as the inner exception of the
            ' DALException, so callers see the SQL error text after the standard prefix.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeList'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeList") & oEx.Message, oEx)

        Finally
            ' Cleanup runs on success and failure alike; both objects start as Nothing, so a
            ' failure before they are created skips them.
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If

        End Try
        Return objInstanceMetadonneeList

    End Function

    ''' <summary>
    ''' Task-model counterpart of FetchInstanceMetadonneeList that reads
    ''' wofl_taskmodel_instancemeta. PropagateInstanceMetadonneeToFolders uses it to find a freshly
    ''' inserted task-model instance by ID within its owner's list.
    ''' </summary>
    Public Function FetchInstanceMetadonneeListTaskModel(ByVal objetProprietaireID As Long) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.FetchInstanceMetadonneeListTaskModel

        Dim objInstanceMetadonneeList As New InstanceMetadonneeList
        Dim strSelect As String = SQLFETCHMETADATAINSTANCETASKMODEL & " WHERE idObjetProprietaire = @idObjetProprietaire"
        strSelect += " Order by id "
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt,
                objetProprietaireID)

            objReader = objCommand.ExecuteReader()

            Do While objReader.Read
                objInstanceMetadonneeList.Add(Me.CreateInstanceMetadonneeFromDataReader(objReader))
            Loop

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeListTaskModel'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeListTaskModel") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If

        End Try
        Return objInstanceMetadonneeList

    End Function

    ''' <summary>
    ''' Returns the owner ids of instances whose title and value both equal the arguments, limited
    ''' to objets of the given convention. An owner appears once per matching row, so two identical
    ''' rows on one object give its id twice, and a NULL stored value never matches because SQL
    ''' equality with NULL is never true.
    ''' </summary>
    Public Function FetchInstanceMetadonneeListByValeur(ByVal titre As String, ByVal valeur As String, ByVal convention As Long) As List(Of Long) Implements GED.DAL.IMetadataInstanceDAL.FetchInstanceMetadonneeListByValeur
        Dim lstIds As New List(Of Long)
        Dim strSelect As String = "SELECT I.idObjetProprietaire FROM ged_instanceMetadonnee AS I inner join Objet AS O on O.ID = I.idObjetProprietaire " _
            & " WHERE O.IDCONVENTION = @convention and I.titre = @titre and I.valeure = @valeur"

        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            ' This lookup uses the configurable select timeout from Parametres instead of the
            ' command default, unlike the other fetches.
            objCommand.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "convention", SqlDbType.BigInt, convention)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, titre)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeur", SqlDbType.NVarChar, valeur)

            objReader = objCommand.ExecuteReader()

            Do While objReader.Read
                ' GetInt64 requires idObjetProprietaire to be a bigint column; any other type
                ' throws and is wrapped below.
                lstIds.Add(objReader.GetInt64(0))
            Loop

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeListByValeur'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeListByValeur") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If

        End Try
        Return lstIds

    End Function

    ''' <summary>
    ''' Returns the values of the given title that occur more than once in the convention among
    ''' owners with no objet_ref row of typeref 4 on either side. Example: owners A, B and C all
    ''' hold "X", and only C has such a reference; A and B remain, so "X" counts 2 and is returned.
    ''' If B also had a reference, "X" would count 1 and be dropped.
    ''' </summary>
    Public Function FetchValeurInstanceMetadonnee(ByVal titre As String, ByVal convention As Long) As System.Collections.Generic.List(Of String) Implements GED.DAL.IMetadataInstanceDAL.FetchValeurInstanceMetadonnee
        Dim lstValeurDoublons As New List(Of String)
        'avec count(*) > 1 c'est possible que comboboxMetadata ==True
        Dim strSelect As String = "select P.valeure from" &
        " (SELECT  valeure,(select count(*) from objet_ref where (id_objet1 = idobjetproprietaire or id_objet2 = idobjetproprietaire) and typeref = 4) as cntRef FROM ged_instanceMetadonnee inner join objet on objet.id = idobjetproprietaire WHERE  objet.idconvention = @convention and ged_instanceMetadonnee.titre = @titre and valeure is not null) P" &
        " where P.cntRef = 0 group by P.valeure having count(*) > 1"
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            objCommand.CommandTimeout = GED.DAL.Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(objCommand)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "convention", SqlDbType.BigInt, convention)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, titre)

            objReader = objCommand.ExecuteReader()
            Dim strValeur As String = String.Empty
            Do While objReader.Read
                ' Reset on every row so that a NULL or blank value cannot inherit the previous
                ' row's text and be added a second time.
                strValeur = "NULL"
                ' The blank test runs on the trimmed text, while the value added is not trimmed.
                If objReader.IsDBNull(0) = False AndAlso Trim(EncodeString(objReader.GetString(0))) <> String.Empty Then
                    strValeur = EncodeString(objReader.GetString(0))
                End If
                If strValeur <> "NULL" Then
                    lstValeurDoublons.Add(strValeur)
                End If
            Loop
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchValeurInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchValeurInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If

        End Try
        Return lstValeurDoublons
    End Function

    ''' <summary>
    ''' Deletes a single ordinary instance by primary key. An id with no row deletes nothing and
    ''' raises no error, since the affected count is ignored; task-model rows are not touched.
    ''' </summary>
    Public Sub DeleteInstanceMetadonnee(ByVal instanceMetadonneeID As Long) Implements GED.DAL.IMetadataInstanceDAL.DeleteInstanceMetadonnee

        Dim strDelete As String = "DELETE FROM ged_instanceMetadonnee WHERE id = @instanceMetadataID"
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strDelete, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "instanceMetadataID", SqlDbType.BigInt, instanceMetadonneeID)

            objCommand.ExecuteNonQuery()

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Loads one instance by id through the shared SELECT. A missing id, or an instance whose model
    ''' does not join, raises RecordInexistantException instead of returning Nothing.
    ''' </summary>
    Public Function FetchInstanceMetadonnee(ByVal instanceMetadonneeID As Long) As InstanceMetadonnee Implements GED.DAL.IMetadataInstanceDAL.FetchInstanceMetadonnee

        ' Placeholder only; it is either replaced by the mapped row or the method throws, so it is
        ' never returned empty.
        Dim objInstanceMetadonnee As New InstanceMetadonnee
        Dim strSelect As String = SQLFETCHMETADATAINSTANCE & " WHERE I.id = @MetadataInstanceID"
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "MetadataInstanceID", SqlDbType.BigInt, instanceMetadonneeID)

            objReader = objCommand.ExecuteReader()

            ' Only the first row is read; the WHERE on I.id selects by the primary key.
            If objReader.Read Then
                objInstanceMetadonnee = CreateInstanceMetadonneeFromDataReader(objReader)
            Else
                Throw New Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to Metadata model ID #" & instanceMetadonneeID)
            End If

        Catch oRIEx As Commun.DAL.RecordInexistantException
            ' Catch clauses are tried in order, so the not-found exception is rethrown untouched
            ' and unlogged before the general handler below could wrap it as a DALException.
            Throw

        Catch oDALEx As Commun.DAL.DALException
            ' An existing DALException is logged and rethrown as is, so it is not wrapped a second
            ' time.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonnee'", oDALEx)
            Throw

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If

        End Try

        Return objInstanceMetadonnee

    End Function

    ''' <summary>
    ''' Inserts one ordinary instance, stores the new identity on the passed object and returns that
    ''' same object. When the owner qualifies, it then propagates the instance down the owner's tree
    ''' inside the same transaction.
    ''' </summary>
    Public Function SaveInstanceMetadonnee(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee Implements GED.DAL.IMetadataInstanceDAL.SaveInstanceMetadonnee

        Dim strInsert As String
        Dim objCommand As SqlClient.SqlCommand = Nothing
        Dim bIsList As Boolean = False
        Dim bTrxInTrx As Boolean = False


        ' IsValid trims the caller's Nom in place before testing it. This check runs outside the
        ' Try, so the validation exception reaches the caller unwrapped and no transaction has
        ' been started yet.
        If Not IsValid(newInstanceMetadonnee) Then
            Throw New GED.DAL.ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try

            ' A transaction is opened only when none is active, and bTrxInTrx records that this
            ' call owns it; only the owner commits or rolls back, while an outer caller's
            ' transaction is left for the caller to finish.
            If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                bTrxInTrx = True
                Me.Session.BeginTransaction()
            End If

            With newInstanceMetadonnee

                'Verifier si la métadonnée est attributée à un dossier
                objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) AS compte FROM objet WHERE (""TYPE"" IN (3,8,13)) AND (id=@idObjetProprietaire)", Me.DataSourceConnection)

                ' The count query looks at objet with the owner id and TYPE 3, 8 or 13; a count
                ' above zero sets bIsList, which alone decides whether propagation is attempted
                ' after the insert.
                Me.Session.BindToTransaction(objCommand)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, .IdObjetProprietaire)
                ' COUNT(*) always returns one non-null row, so CLng of the scalar is 0 or more and
                ' never fails on NULL.
                If CLng(objCommand.ExecuteScalar) > 0 Then
                    bIsList = True
                End If

                ' Integer-typed values must parse as Int64: "42" and "-7" pass, while "4.5", "12a"
                ' or a number beyond the Int64 range throw the validation exception, which is
                ' rethrown unwrapped after rollback. Empty or Nothing values skip the check.
                If .Type = MetadataTypes.Entier AndAlso Not String.IsNullOrEmpty(.Valeur) Then
                    Dim iTemp As Long
                    If Not Long.TryParse(.Valeur, iTemp) Then
                        Throw New Commun.DAL.ErreurValidationMetadonneeException("La valeur de la métadonnée doit être de type 'Entier'.")
                    End If
                End If

                ' SCOPE_IDENTITY returns the identity produced by this INSERT in the same scope,
                ' so identities generated by triggers on the table do not leak into @Id.
                strInsert = "INSERT INTO ged_instanceMetadonnee (idObjetProprietaire, titre, type, valeure, idModeleMetadonnee) VALUES " _
                    & "(@idObjetProprietaire, @titre, @type, @valeure, @idModeleMetadonnee) SET @Id = SCOPE_IDENTITY()"
                ' The count command is disposed before the variable is reused, so the Finally
                ' block only has to dispose the insert command.
                objCommand.Dispose()

                objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strInsert, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)

                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, .IdObjetProprietaire)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, .Nom)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "type", SqlDbType.Int, .Type)
                ' In VB a string compared with Nothing is also equal when it is empty, so both
                ' Nothing and "" are stored as NULL.
                If .Valeur = Nothing Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, DBNull.Value)
                Else
                    ' Only the stored value is uppercased, using the current culture; the caller's
                    ' Valeur keeps its original case in memory.
                    If .UpperCase = True Then
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur.ToUpper())
                    Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur)
                    End If

                End If

                ' A model id of 0 is stored as NULL; such a row cannot be read back through the
                ' joined SELECT constants.
                If .IDModeleMetadonnee = 0 Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, .IDModeleMetadonnee)
                End If

                ' The output parameter is added by hand because it needs Direction set;
                ' ExecuteNonQuery fills its Value with the identity.
                Dim oParam As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                oParam.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(oParam)

                objCommand.ExecuteNonQuery()
                ' The ID is written onto the caller's object, which is also the returned value.
                newInstanceMetadonnee.ID = CLng(oParam.Value)

                ' Check If Propagate property is enabled. if enabled the meta will be propagated
                If bIsList Then

                    ' The requested mode is kept in a local copy, while the caller's object is set
                    ' to AucunePropagation, so after this call the object reports no propagation
                    ' whatever mode it arrived with.
                    Dim originalPropagationMode As InstanceMetadonnee.TypesPropagation = .Propagation
                    .Propagation = InstanceMetadonnee.TypesPropagation.AucunePropagation

                    If originalPropagationMode = InstanceMetadonnee.TypesPropagation.DossiersSeulement Then
                        ' DossiersSeulement passes includeObjects = False, which makes the
                        ' descendant walk follow only objets of type 3, 8 or 13.
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, False)

                    ElseIf originalPropagationMode = InstanceMetadonnee.TypesPropagation.Tous Then
                        ' For Tous, includeObjects is False only when the metadata is mandatory
                        ' and the value is empty. For example, Obligatoire True with Valeur ""
                        ' walks folders only, while Obligatoire False, or any non-empty value,
                        ' walks every descendant except types 4 and 6. Any other mode propagates
                        ' nothing.
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, Not (.Obligatoire And .Valeur = Nothing))

                    End If

                End If

            End With

            ' Committed only when this call opened the transaction, so the insert and any
            ' propagated rows become visible together.
            If bTrxInTrx Then
                Me.Session.CommitTransaction()
            End If

        Catch rvEx As Commun.DAL.ErreurValidationMetadonneeException

            ' Validation failures raised after the transaction opened are rolled back if owned and
            ' rethrown as their own type, without logging, so callers can tell them apart from
            ' data errors.
            If bTrxInTrx Then
                Me.Session.RollbackTransaction()
            End If
            Throw

        Catch oEx As Exception

            ' Every other failure, including one raised by the propagation, rolls back the insert
            ' when this call owns the transaction, and is then logged and wrapped.
            If bTrxInTrx Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            ' Disposes whichever command the variable holds last; when the failure came before the
            ' second assignment, that is the count command.
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return newInstanceMetadonnee

    End Function

    ''' <summary>
    ''' Same steps as SaveInstanceMetadonnee, except that the insert goes into
    ''' wofl_taskmodel_instancemeta. The owner check still reads objet, and propagation re-reads
    ''' the new ID from the task model table.
    ''' </summary>
    Public Function SaveInstanceMetadonneeTaskModel(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee Implements GED.DAL.IMetadataInstanceDAL.SaveInstanceMetadonneeTaskModel

        ' Task-model saves share one flow with SaveInstanceMetadonnee: validation, the owner count
        ' on objet, the integer check, NULL handling for empty values and model id 0, uppercasing,
        ' and the SCOPE_IDENTITY readback.
        Dim strInsert As String
        Dim objCommand As SqlClient.SqlCommand = Nothing
        Dim bIsList As Boolean = False
        Dim bTrxInTrx As Boolean = False


        ' IsValid trims the caller's Nom in place; a rejected name throws before the Try, so no
        ' transaction is opened and the flag is not touched.
        If Not IsValid(newInstanceMetadonnee) Then
            Throw New GED.DAL.ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try

            ' The transaction is owned only when none was active; bTrxInTrx limits commit and
            ' rollback to that case.
            If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                bTrxInTrx = True
                Me.Session.BeginTransaction()
            End If

            With newInstanceMetadonnee

                'Verifier si la métadonnée est attributée à un dossier
                objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) AS compte FROM objet WHERE (""TYPE"" IN (3,8,13)) AND (id=@idObjetProprietaire)", Me.DataSourceConnection)

                Me.Session.BindToTransaction(objCommand)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, .IdObjetProprietaire)
                ' The owner count reads objet, not a task-model table, so propagation happens only
                ' when the owner id also exists there with type 3, 8 or 13.
                If CLng(objCommand.ExecuteScalar) > 0 Then
                    bIsList = True
                End If

                ' Same Int64 parse rule as for ordinary instances; a failure is rethrown unwrapped
                ' after rollback.
                If .Type = MetadataTypes.Entier AndAlso Not String.IsNullOrEmpty(.Valeur) Then
                    Dim iTemp As Long
                    If Not Long.TryParse(.Valeur, iTemp) Then
                        Throw New Commun.DAL.ErreurValidationMetadonneeException("La valeur de la métadonnée doit être de type 'Entier'.")
                    End If
                End If

                ' The insert targets the task-model table; the identity read back is the key in
                ' that table.
                strInsert = "INSERT INTO wofl_taskmodel_instancemeta (idObjetProprietaire, titre, type, valeure, idModeleMetadonnee) VALUES " _
                    & "(@idObjetProprietaire, @titre, @type, @valeure, @idModeleMetadonnee) SET @Id = SCOPE_IDENTITY()"

                objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strInsert, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)

                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, .IdObjetProprietaire)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, .Nom)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "type", SqlDbType.Int, .Type)
                ' Nothing and "" both compare equal to Nothing in VB and are stored as NULL.
                If .Valeur = Nothing Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, DBNull.Value)
                Else
                    If .UpperCase = True Then
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur.ToUpper())
                    Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur)
                    End If

                End If

                ' A model id of 0 is stored as NULL, and such a row then drops out of the joined
                ' task-model fetches, including the lookup used by propagation.
                If .IDModeleMetadonnee = 0 Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, .IDModeleMetadonnee)
                End If

                Dim oParam As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                oParam.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(oParam)

                objCommand.ExecuteNonQuery()
                ' The new ID is assigned before propagation, which needs it to find the row again
                ' in the task-model list.
                newInstanceMetadonnee.ID = CLng(oParam.Value)

                ' Check If Propagate property is enabled. if enabled the meta will be propagated
                If bIsList Then

                    ' Set only on the propagating path, immediately before
                    ' PropagateInstanceMetadonneeToFolders, so that the lookup there goes through
                    ' FetchInstanceMetadonneeListTaskModel(owner) rather than the ordinary table.
                    m_propagateTaskModel = True
                    Dim originalPropagationMode As InstanceMetadonnee.TypesPropagation = .Propagation
                    ' The caller's object is left at AucunePropagation; the branch below uses the
                    ' copied mode.
                    .Propagation = InstanceMetadonnee.TypesPropagation.AucunePropagation

                    If originalPropagationMode = InstanceMetadonnee.TypesPropagation.DossiersSeulement Then
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, False)

                    ElseIf originalPropagationMode = InstanceMetadonnee.TypesPropagation.Tous Then
                        ' Same rule as the ordinary save: folders only when the metadata is
                        ' mandatory and empty, otherwise every descendant except types 4 and 6.
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, Not (.Obligatoire And .Valeur = Nothing))

                    End If

                End If

            End With

            ' Commit only when this call started the transaction.
            If bTrxInTrx Then
                Me.Session.CommitTransaction()
            End If

        Catch rvEx As Commun.DAL.ErreurValidationMetadonneeException

            ' Validation errors roll back only an owned transaction and are rethrown as their own
            ' type.
            If bTrxInTrx Then
                Me.Session.RollbackTransaction()
            End If
            Throw

        Catch oEx As Exception

            ' Other failures, including propagation errors, roll back when owned and are logged
            ' and wrapped.
            If bTrxInTrx Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonneeTaskModel'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveInstanceMetadonneeTaskModel") & oEx.Message, oEx)

        Finally
            ' Cleared here so the flag cannot stay set after either a success or an exception and
            ' make a later ordinary propagation on this object read the task-model table.
            m_propagateTaskModel = False
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return newInstanceMetadonnee

    End Function

    ''' <summary>
    ''' Overwrites every stored column of one ordinary instance by id. It manages no transaction and
    ''' does not propagate. An id with no row updates nothing without error.
    ''' </summary>
    Public Sub UpdateInstanceMetadonnee(ByVal objInstanceMetadonnee As InstanceMetadonnee) Implements GED.DAL.IMetadataInstanceDAL.UpdateInstanceMetadonnee

        Dim strUpdate As String
        Dim objCommand As SqlClient.SqlCommand = Nothing

        ' IsValid trims the caller's Nom in place, so the trimmed name is what gets written.
        If Not IsValid(objInstanceMetadonnee) Then
            Throw New GED.DAL.ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try

            With objInstanceMetadonnee

                strUpdate = "UPDATE ged_instanceMetadonnee" _
                    & " SET idObjetProprietaire=@idObjetProprietaire, titre=@titre, type=@type, valeure=@valeure, idModeleMetadonnee=@idModeleMetadonnee" _
                    & " WHERE id=@id"

                objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strUpdate, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCommand)

                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "id", SqlDbType.BigInt, .ID)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, .IdObjetProprietaire)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "titre", SqlDbType.NVarChar, .Nom)
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "type", SqlDbType.Int, .Type)
                ' Nothing and "" are both stored as NULL, since VB treats them as equal here.
                If .Valeur = Nothing Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    ' Uppercasing affects only the stored value, not the caller's object.
                    If .UpperCase = True Then
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur.ToUpper())
                    Else
                        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeure", SqlDbType.NVarChar, .Valeur)
                    End If

                End If
                ' Model id 0 is stored as NULL, matching the save methods.
                If .IDModeleMetadonnee = 0 Then
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, DBNull.Value)
                Else
                    Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idModeleMetadonnee", SqlDbType.BigInt, .IDModeleMetadonnee)
                End If

                objCommand.ExecuteNonQuery()

            End With

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Renames every ordinary instance titled exactly oldTitle to newTitle and sets its type and
    ''' model id in one statement, skipping instances whose owning objet has type 14. Task-model
    ''' instances are not changed.
    ''' </summary>
    Public Sub UpdateTitreInstancesMetadonnee(ByVal oldTitle As String, ByVal newTitle As String, ByVal newType As Integer, ByVal newIdModel As Long) Implements GED.DAL.IMetadataInstanceDAL.UpdateTitreInstancesMetadonnee

        Dim strUpdate As String
        Dim objCommand As SqlClient.SqlCommand = Nothing
        Dim bInTrx As Boolean

        ' The transaction is opened before the Try; bInTrx marks ownership so that only this call
        ' commits or rolls back.
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bInTrx = True
            Me.Session.BeginTransaction()
        End If

        Try
            ' T-SQL UPDATE ... FROM joins objet to exclude owners of type 14; instances whose
            ' owner row is missing from objet drop out of the join and keep their old title.
            strUpdate = "UPDATE ged_instanceMetadonnee" _
                & " SET titre=@NouveauTitre, TYPE=@newType, IDMODELEMETADONNEE=@newIdModel" _
                & " from ged_instanceMetadonnee inner join objet on objet.id= ged_instanceMetadonnee.idobjetproprietaire" _
                & " WHERE ged_instanceMetadonnee.titre=@AncienTitre and objet.type <> 14"

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strUpdate, Me.DataSourceConnection)
            ' CommandTimeout is in seconds, so this allows 30 minutes for an update that can touch
            ' every instance carrying the title.
            objCommand.CommandTimeout = 1800
            Me.Session.BindToTransaction(objCommand)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "NouveauTitre", SqlDbType.NVarChar, newTitle)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "newType", SqlDbType.Int, newType)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "newIdModel", SqlDbType.BigInt, newIdModel)
            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "AncienTitre", SqlDbType.NVarChar, oldTitle)

            objCommand.ExecuteNonQuery()

            If bInTrx Then
                Me.Session.CommitTransaction()
            End If

        Catch oEx As Exception
            ' On failure an owned transaction is rolled back, so either every matching row is
            ' renamed or none is.
            If bInTrx Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTitreInstancesMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateTitreInstancesMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Private, but still reachable through the interface it implements. It returns the owner id of
    ''' every ordinary instance with this exact title, across all conventions, once per row, so an
    ''' owner holding the title twice appears twice.
    ''' </summary>
    Private Function GetIdObjLstWithTheTitle(ByVal title As String) As List(Of Long) Implements GED.DAL.IMetadataInstanceDAL.GetIdObjLstWithTheTitle
        Dim objDataReader As SqlClient.SqlDataReader = Nothing
        Dim lstIds As New List(Of Long)
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try
            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("SELECT idObjetProprietaire FROM ged_instanceMetadonnee WHERE titre = @title", Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "title", SqlDbType.NVarChar, title)
            objDataReader = objCommand.ExecuteReader()
            Do While objDataReader.Read
                lstIds.Add(objDataReader.GetInt64(0))
            Loop

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdObjLstWithTheTitle'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdObjLstWithTheTitle") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objDataReader IsNot Nothing AndAlso objDataReader.IsClosed = False Then
                objDataReader.Close()
            End If

        End Try
        Return lstIds
    End Function

    ''' <summary>
    ''' Returns full instances with the given title. When idObjetProp is 0 or below it selects them
    ''' by owner convention; otherwise it takes that one owner's instances and ignores idConvention.
    ''' Example: (title, 7, 0) covers every object of convention 7, while (title, 7, 42) covers
    ''' object 42 only.
    ''' </summary>
    Private Function GetIdInstanceLstByTitleAndConvention(ByVal title As String, ByVal idConvention As Long, ByVal idObjetProp As Long) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.GetIdInstanceLstByTitleAndConvention
        Dim objDataReader As SqlClient.SqlDataReader = Nothing
        Dim objInstanceMetadonnee As InstanceMetadonnee
        Dim objListInstances As New InstanceMetadonneeList
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Dim req As String = String.Empty
        Try
            ' The join to Objet limits results to instances whose owner exists there, in both
            ' query forms.
            If idObjetProp <= 0 Then
                req = "SELECT I.id FROM ged_instanceMetadonnee AS I inner join Objet AS O on O.ID = I.idObjetProprietaire " _
                & " WHERE O.IDCONVENTION = @idConvention and I.titre = @title"
            Else
                req = "SELECT I.id FROM ged_instanceMetadonnee AS I inner join Objet AS O on O.ID = I.idObjetProprietaire " _
               & " WHERE I.titre = @title and I.idObjetProprietaire = @idObjetProprietaire"
            End If

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(req, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "title", SqlDbType.NVarChar, title)
            ' The parameter added must match the query chosen above, so both branches test the
            ' same idObjetProp rule.
            If idObjetProp <= 0 Then
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idConvention", SqlDbType.BigInt, idConvention)
            Else
                Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, idObjetProp)
            End If

            objDataReader = objCommand.ExecuteReader()
            Do While objDataReader.Read
                ' Each id triggers one more query through FetchInstanceMetadonnee, which brings in
                ' the model columns; an id whose model does not join throws
                ' RecordInexistantException, and that is wrapped below.
                objInstanceMetadonnee = Me.FetchInstanceMetadonnee(objDataReader.GetInt64(0))
                If objInstanceMetadonnee IsNot Nothing Then
                    objListInstances.Add(objInstanceMetadonnee)
                End If
            Loop

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdInstanceLstByTitleAndConvention'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdInstanceLstByTitleAndConvention") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objDataReader IsNot Nothing AndAlso objDataReader.IsClosed = False Then
                objDataReader.Close()
            End If

        End Try
        Return objListInstances
    End Function

    ''' <summary>
    ''' Copies the given instance onto descendants of rootFolderID. Each descendant whose type the
    ''' model accepts and which the instance's principal may modify either gets a new instance, when
    ''' it has no same-titled one, or, when PropagationSupp is set, has every same-titled instance
    ''' overwritten with this value. Each write is preceded by a logged event.
    ''' </summary>
    Public Sub PropagateInstanceMetadonneeToFolders(ByVal objInstanceMetadonnée As InstanceMetadonnee, ByVal rootFolderID As Long, ByVal includeObjects As Boolean) Implements GED.DAL.IMetadataInstanceDAL.PropagateInstanceMetadonneeToFolders

        Dim strSQLWarning As String = "Le ID du dossier parent reçu en paramètre n'est pas valide."
        Dim strSQLInstanceWarning As String = "Le ID de l'instance de métadonnée reçu en paramètre n'est pas valide."
        Dim strSelect As String
        Dim objCommand As SqlClient.SqlCommand = Nothing
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objWeldarexInstanceMetadonnee As InstanceMetadonnee = Nothing
        Dim bTrxInTrx As Boolean = False

        Try
            ' The root must load as a Dossier, or, when that lookup reports no record, as a
            ' DossierPhysique; any other failure gives a DALException carrying the fixed message
            ' without an inner exception. These checks run before any transaction is opened.
            Dossier.GetDossierSimple(rootFolderID, Me.Session)

        Catch ex As Commun.DAL.RecordInexistantException
            Try
                DossierPhysique.ObtenirDossierPhysiqueSimple(rootFolderID, Me.Session)
            Catch innerException As Exception
                m_logger.Error(strSQLWarning)
                Throw New Commun.DAL.DALException(strSQLWarning)
            End Try

        Catch oEx As Exception
            m_logger.Error(strSQLWarning)
            Throw New Commun.DAL.DALException(strSQLWarning)
        End Try

        'Vérifier que l'instance de métadonnée à propager existe
        If m_propagateTaskModel Then
            ' In task-model mode the new row is found by ID in its owner's task-model list;
            ' FirstOrDefault yields Nothing when no row of that list has the ID.
            objWeldarexInstanceMetadonnee = Me.FetchInstanceMetadonneeListTaskModel(objInstanceMetadonnée.IdObjetProprietaire).FirstOrDefault(Function(i) i.ID = objInstanceMetadonnée.ID)
        Else
            ' In this branch a missing row surfaces as RecordInexistantException from
            ' FetchInstanceMetadonnee, before the Nothing test below.
            objWeldarexInstanceMetadonnee = Me.FetchInstanceMetadonnee(objInstanceMetadonnée.ID)
        End If
        ' The object fetched here, not the caller's, is the template that is modified and saved
        ' for each descendant.
        If (objWeldarexInstanceMetadonnee Is Nothing) Then
            m_logger.Error(strSQLInstanceWarning)
            Throw New Commun.DAL.DALException(strSQLInstanceWarning)
        End If

        'verifier si la métadonnée est active
        If objWeldarexInstanceMetadonnee.ModelMetadata.IsActive() = False Then
            ' An inactive model ends the call silently before any transaction is opened, so
            ' nothing is propagated and no error is raised.
            Return
        End If

        ' The transaction is owned only when none is active. When reached from the save methods
        ' one is already active, so this call neither commits nor rolls back, and its exception
        ' makes the save roll back if the save opened the transaction.
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bTrxInTrx = True
            Me.Session.BeginTransaction()
        End If

        Try

            'Récupérer les descendants du dossier parent
            If includeObjects Then
                ' Recursive CTE: the anchor is the root itself at level 0, then each pass adds the
                ' children of rows already found. The type filter sits in both parts, so a type 4
                ' or 6 object is dropped together with its whole subtree, even its folders; if the
                ' root itself is type 4 or 6 the result is empty.
                strSelect = "WITH ObjParentAndChild (id, type, idparent, level) AS " +
                            "(SELECT a.id, a.type, a.idparent, 0 " +
                            "FROM dbo.objet a " +
                            "WHERE a.id = @id AND a.type NOT in (4, 6) " +
                            "UNION ALL " +
                            "SELECT a.id, a.type, a.idparent, b.level + 1  " +
                            "FROM dbo.objet a " +
                            "INNER JOIN ObjParentAndChild b ON a.idparent = b.id  " +
                            "WHERE a.type NOT in (4, 6))" +
                            " SELECT * FROM ObjParentAndChild order by id"
            Else
                ' Folder-only walk: both parts keep only types 3, 8 and 13, so a child of any
                ' other type cuts off everything beneath it, and a root of another type yields no
                ' rows.
                strSelect = "WITH ObjParentAndChild (id, type, idparent, level) AS " +
                            "(SELECT a.id, a.type, a.idparent, 0 " +
                            "FROM dbo.objet a " +
                            "WHERE a.id = @id AND a.type IN (3, 8, 13)  " +
                            "UNION ALL " +
                            "SELECT a.id, a.type, a.idparent, b.level + 1  " +
                            "FROM dbo.objet a " +
                            "INNER JOIN ObjParentAndChild b ON a.idparent = b.id  " +
                            "WHERE a.type IN (3, 8, 13))" +
                            " SELECT * FROM ObjParentAndChild order by id"
            End If

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "id", SqlDbType.BigInt, rootFolderID)

            ' Rows come back in id order, not by level, and include the root itself.
            objReader = objCommand.ExecuteReader()

            Dim objGedObjetTypes As GEDObjetTypes
            Dim objObjet As GEDObjet
            Dim objEvenement As Evenement

            Do While objReader.Read

                ' A single template object is reused for every row: the owner is overwritten here,
                ' and ID, event id and model id are set again before each save, so no save depends
                ' on values left by the previous row.
                objWeldarexInstanceMetadonnee.IdObjetProprietaire = objReader.GetInt64(0)
                ' The type column is read with GetDecimal, so objet.type must be a decimal column;
                ' the value is converted to Int32 and then cast to the enum.
                objGedObjetTypes = CType(Convert.ToInt32(objReader.GetDecimal(1)), GEDObjetTypes)

                'type Validation 
                If typeValidation(objWeldarexInstanceMetadonnee, objGedObjetTypes) AndAlso
                    Not objWeldarexInstanceMetadonnee.IdObjetProprietaire = rootFolderID Then

                    ' Reached only when typeValidation accepts the descendant's type and the row
                    ' is not the root, which the CTE also returns as level 0. A descendant that no
                    ' longer loads as an object is skipped.
                    objObjet = ObjetSysteme.GetObjet(objWeldarexInstanceMetadonnee.IdObjetProprietaire, Me.Session)

                    If Not objObjet Is Nothing Then
                        ' Permission is checked with the principal carried by the caller's
                        ' instance, not the fetched one; objects without MODIFICATION permission
                        ' are skipped without error.
                        If objInstanceMetadonnée.InstAlrotoPrincipal.HasPermissions(Commun.ACL.PermissionType.MODIFICATION, objObjet) Then
                            ' FindDoublonMeta looks only in ged_instanceMetadonnee, so in
                            ' task-model mode the create-or-update choice is still based on
                            ' ordinary instances.
                            If FindDoublonMeta(objWeldarexInstanceMetadonnee.IdObjetProprietaire, objWeldarexInstanceMetadonnee.Nom) = False Then

                                'Création d'un évènement
                                objEvenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.PropagationMetadata, objWeldarexInstanceMetadonnee.IdObjetProprietaire, Commun.GEDEntiteTypes.GEDObjet, objWeldarexInstanceMetadonnee.Nom, Me.Session)
                                ' The event is logged first so that its id can be stored on the
                                ' instance and written with it.
                                objWeldarexInstanceMetadonnee.IdCreatedEvent = objEvenement.IdEvenement
                                objWeldarexInstanceMetadonnee.ID = 0 'Pour créer une nouvelle instance de métadonnée plutôt que de modifier l'instance associée au dossier principal
                                ' The model id comes from the caller's instance, which for the
                                ' save methods is the one just inserted.
                                objWeldarexInstanceMetadonnee.IDModeleMetadonnee = objInstanceMetadonnée.IDModeleMetadonnee

                                objWeldarexInstanceMetadonnee.UpdateObjProperties = True
                                ' Saving with this session keeps the new row in the same
                                ' transaction as the original insert.
                                objWeldarexInstanceMetadonnee.Save(Me.Session)

                            ElseIf objInstanceMetadonnée.PropagationSupp = True Then
                                ' When the title already exists on the descendant and
                                ' PropagationSupp is set, every same-titled instance there is
                                ' loaded, given the caller's value and model id, and saved, each
                                ' with its own event; without PropagationSupp such descendants are
                                ' left as they are.
                                For Each item As InstanceMetadonnee In FindDoublonMetaList(objWeldarexInstanceMetadonnee.IdObjetProprietaire, objWeldarexInstanceMetadonnee.Nom)

                                    'Création d'un évènnement
                                    objEvenement = GestionnaireEvenements.LoguerEvenement(TypeEvenement.PropagationMetadata, item.IdObjetProprietaire, Commun.GEDEntiteTypes.GEDObjet, item.Nom, Me.Session)
                                    item.IdCreatedEvent = objEvenement.IdEvenement
                                    ' The value comes from the caller's object, not from the
                                    ' stored row.
                                    item.Valeur = objInstanceMetadonnée.Valeur

                                    item.IDModeleMetadonnee = objInstanceMetadonnée.IDModeleMetadonnee

                                    item.UpdateObjProperties = True
                                    item.Save(Me.Session)


                                Next

                            End If
                        End If
                    End If

                End If

            Loop

            ' Commit only when this call opened the transaction, so all created and updated rows
            ' appear together.
            If bTrxInTrx Then
                Me.Session.CommitTransaction()
            End If

        Catch oEx As Exception

            ' An owned transaction is rolled back, undoing every propagated row written so far in
            ' this call.
            If bTrxInTrx Then
                Me.Session.RollbackTransaction()
            End If

            ' The full message, including the inner exception text, is logged before being thrown
            ' with the original as inner exception.
            m_logger.Error(String.Format(ERRORMESSAGE, "PropagateInstanceMetadonneeToFolders") & oEx.Message, oEx)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "PropagateInstanceMetadonneeToFolders") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
            If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes every ordinary instance of one owner in one statement; an owner with none deletes
    ''' nothing and raises no error. It runs in whatever transaction the session holds.
    ''' </summary>
    Public Sub DeleteAllInstanceMetadonnee(ByVal objProprietaireID As Long) Implements GED.DAL.IMetadataInstanceDAL.DeleteAllInstanceMetadonnee

        Dim strDelete As String = "DELETE FROM ged_instanceMetadonnee WHERE idObjetProprietaire =@idObjetProprietaire"
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strDelete, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, objProprietaireID)

            objCommand.ExecuteNonQuery()

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllInstanceMetadonnee'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllInstanceMetadonnee") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same as DeleteAllInstanceMetadonnee but for task-model rows; ordinary instances of the same
    ''' owner id are kept.
    ''' </summary>
    Public Sub DeleteAllInstanceMetadonneeTaskModel(ByVal objProprietaireID As Long) Implements GED.DAL.IMetadataInstanceDAL.DeleteAllInstanceMetadonneeTaskModel

        Dim strDelete As String = "DELETE FROM wofl_taskmodel_instancemeta WHERE idObjetProprietaire =@idObjetProprietaire"
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Try

            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strDelete, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, objProprietaireID)

            objCommand.ExecuteNonQuery()

        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllInstanceMetadonneeTaskModel'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllInstanceMetadonneeTaskModel") & oEx.Message, oEx)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the instances owned by objParentID whose model applies to objType and is still
    ''' active, ordered by id. The SELECT matches the mapper's column order.
    ''' </summary>
    Public Function GetInstanceMetadonneeListFromParent(ByVal objParentID As Long, objType As GEDObjetTypes) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.GetInstanceMetadonneeListFromParent


        Dim objInstanceMetadonneeList As New InstanceMetadonneeList
        Dim strSQL As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, M.type," _
        & " M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline" _
        & " FROM ged_instanceMetadonnee I INNER JOIN ged_modelemetadonnee M ON I.idModeleMetadonnee = M.id" _
        & " WHERE idObjetProprietaire = @idObjetProprietaire"

        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Dim TypesFlag As String

        'Filtre pour appliquer que aux bons types
        If objType <> GEDObjetTypes.All Then
            TypesFlag = String.Empty

            Select Case objType
                Case GEDObjetTypes.Dossier
                    TypesFlag = "M.applyto_folder"
                Case GEDObjetTypes.DossierGID
                    TypesFlag = "M.applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    TypesFlag = "M.applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    TypesFlag = "M.applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    TypesFlag = "M.applyto_physdoc"
                Case GEDObjetTypes.URL
                    TypesFlag = "M.applyto_url"
                Case GEDObjetTypes.Email
                    TypesFlag = "M.applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    TypesFlag = "M.applyto_contsummary"
                Case GEDObjetTypes.Task
                    TypesFlag = "M.applyto_task"
                Case GEDObjetTypes.Dossier365
                    TypesFlag = "applyto_dos365"
            End Select

            If Not String.IsNullOrEmpty(TypesFlag) Then
                ' The flag column and its value come from fixed text and GetCharFromBoolean(True),
                ' not from the caller, so concatenating them into the SQL adds no user input.
                strSQL = strSQL & " AND " & TypesFlag & " = " & "'" & Commun.Mssql.MssqlCommun.GetCharFromBoolean(True) & "'"
            End If
        End If
        ' Il ya un probleme de La propagation du metadata et pas seulement 
        'si le model est actif qu'il ne faut pas le propager (titre.. inactiveDate < getdate))
        '23/02/2014
        strSQL = strSQL + " AND (M.INACTIVEDATE IS NULL OR M.INACTIVEDATE >= GetDate()) "
        ' An inactiveDate equal to or later than the server's current time still counts as active,
        ' so a model deactivated later today is kept.
        strSQL = strSQL + " order by id"
        Try
            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSQL, Me.DataSourceConnection)

            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, objParentID)

            objReader = objCommand.ExecuteReader()

            Do While objReader.Read
                objInstanceMetadonneeList.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            Loop
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetInstanceMetadonneeListFromParent'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetInstanceMetadonneeListFromParent") & oEx.Message, oEx)

        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If
        End Try

        Return objInstanceMetadonneeList

    End Function

    ''' <summary>
    ''' Task-model counterpart of GetInstanceMetadonneeListFromParent with the same type filter,
    ''' active-model rule and column order, reading wofl_taskmodel_instancemeta.
    ''' </summary>
    Public Function GetInstanceMetadonneeListTaskModelFromParent(ByVal objParentID As Long, objType As GEDObjetTypes) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.GetInstanceMetadonneeListTaskModelFromParent


        Dim objInstanceMetadonneeList As New InstanceMetadonneeList
        Dim strSQL As String = "SELECT ITM.id, ITM.idObjetProprietaire, ITM.titre, ITM.valeure, ITM.idModeleMetadonnee, M.type," _
        & " M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline" _
        & " FROM wofl_taskmodel_instancemeta ITM INNER JOIN ged_modelemetadonnee M ON ITM.idModeleMetadonnee = M.id" _
        & " WHERE idObjetProprietaire = @idObjetProprietaire"

        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCommand As SqlClient.SqlCommand = Nothing

        Dim TypesFlag As String

        'Filtre pour appliquer que aux bons types
        If objType <> GEDObjetTypes.All Then
            TypesFlag = String.Empty

            Select Case objType
                Case GEDObjetTypes.Dossier
                    TypesFlag = "M.applyto_folder"
                Case GEDObjetTypes.DossierGID
                    TypesFlag = "M.applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    TypesFlag = "M.applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    TypesFlag = "M.applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    TypesFlag = "M.applyto_physdoc"
                Case GEDObjetTypes.URL
                    TypesFlag = "M.applyto_url"
                Case GEDObjetTypes.Email
                    TypesFlag = "M.applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    TypesFlag = "M.applyto_contsummary"
                Case GEDObjetTypes.Task
                    TypesFlag = "M.applyto_task"
                Case GEDObjetTypes.Dossier365
                    TypesFlag = "applyto_dos365"
            End Select

            If Not String.IsNullOrEmpty(TypesFlag) Then
                ' The filter text comes only from the fixed Select Case and GetCharFromBoolean, so
                ' no caller input reaches the concatenated SQL.
                strSQL = strSQL & " AND " & TypesFlag & " = " & "'" & Commun.Mssql.MssqlCommun.GetCharFromBoolean(True) & "'"
            End If
        End If
        ' Il ya un probleme de La propagation du metadata et pas seulement 
        'si le model est actif qu'il ne faut pas le propager (titre.. inactiveDate < getdate))
        '23/02/2014
        strSQL = strSQL + " AND (M.INACTIVEDATE IS NULL OR M.INACTIVEDATE >= GetDate()) "
        ' Models whose inactiveDate has not yet passed on the server clock are kept.
        strSQL = strSQL + " order by id"
        Try
            objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSQL, Me.DataSourceConnection)

            Me.Session.BindToTransaction(objCommand)

            Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "idObjetProprietaire", SqlDbType.BigInt, objParentID)

            objReader = objCommand.ExecuteReader()

            Do While objReader.Read
                objInstanceMetadonneeList.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            Loop
        Catch oEx As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetInstanceMetadonneeListTaskModelFromParent'", oEx)

            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetInstanceMetadonneeListTaskModelFromParent") & oEx.Message, oEx)

        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing AndAlso objReader.IsClosed = False Then
                objReader.Close()
            End If
        End Try

        Return objInstanceMetadonneeList

    End Function

    ''' <summary>
    ''' Returns True when at least one ordinary instance of the model has a value equal to Valeur
    ''' under the column's collation. There is no Try here, so failures reach the caller unlogged
    ''' and unwrapped.
    ''' </summary>
    Public Function FindInstanceMetadonne(ByVal idModele As String, ByVal Valeur As String) As Boolean Implements GED.DAL.IMetadataInstanceDAL.FindInstanceMetadonne
        Dim objCommand As SqlClient.SqlCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("Select COUNT(*) as compte FROM GED_INSTANCEMETADONNEE WHERE IDModeleMetadonnee = @idModeleMetadonnee AND VALEURE = @valeur", Me.DataSourceConnection)
        Me.Session.BindToTransaction(objCommand)
        ' CInt throws when idModele is not numeric or exceeds the Int32 range, before the query
        ' runs.
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "IDModeleMetadonnee", SqlDbType.BigInt, CInt(idModele))
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "valeur", SqlDbType.NVarChar, Valeur)
        Dim Count As Long = CLng(objCommand.ExecuteScalar)

        If Not objCommand Is Nothing Then objCommand.Dispose()

        ' COUNT(*) always returns a number, so the result is False only when no row matches.
        If Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when the owner already holds an ordinary instance with this exact title.
    ''' Task-model rows are not counted, and errors are not wrapped.
    ''' </summary>
    Public Function FindDoublonMeta(ByVal IdObjetProprietaire As Long, ByVal Titre As String) As Boolean Implements GED.DAL.IMetadataInstanceDAL.FindDoublonMeta
        Dim objCommand As SqlClient.SqlCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand("Select COUNT(*) as compte FROM GED_INSTANCEMETADONNEE WHERE IdObjetProprietaire = @IdObjetProprietaire AND TITRE = @Titre", Me.DataSourceConnection)
        Me.Session.BindToTransaction(objCommand)
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "IdObjetProprietaire", SqlDbType.BigInt, IdObjetProprietaire)
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "Titre", SqlDbType.NVarChar, Titre)
        Dim Count As Long = CLng(objCommand.ExecuteScalar)

        If Not objCommand Is Nothing Then objCommand.Dispose()

        If Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads every ordinary instance of the owner with this title, one FetchInstanceMetadonnee call
    ''' per id. The Try has no Catch, so a RecordInexistantException for an instance whose model
    ''' does not join, or any SQL error, reaches the caller unwrapped.
    ''' </summary>
    Public Function FindDoublonMetaList(ByVal IdObjetProprietaire As Long, ByVal Titre As String) As InstanceMetadonneeList Implements GED.DAL.IMetadataInstanceDAL.FindDoublonMetaList
        Dim strSelect As String = "Select id FROM GED_INSTANCEMETADONNEE WHERE IdObjetProprietaire = @IdObjetProprietaire AND TITRE = @Titre"
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objInstanceMetadonnee As InstanceMetadonnee
        Dim objInstanceMetadonneeList As New InstanceMetadonneeList
        Dim objCommand As SqlClient.SqlCommand = Nothing

        objCommand = Commun.Mssql.MssqlCommun.CreateMssqlTextCommand(strSelect, Me.DataSourceConnection)
        Me.Session.BindToTransaction(objCommand)

        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "IdObjetProprietaire", SqlDbType.BigInt, IdObjetProprietaire)
        Commun.Mssql.MssqlCommun.AddParamToCommand(objCommand, "Titre", SqlDbType.NVarChar, Titre)

        ' The Finally disposes the command and closes the reader whether the loop completes or
        ' throws.
        Try
        objReader = objCommand.ExecuteReader()
        Do While objReader.Read
            objInstanceMetadonnee = Me.FetchInstanceMetadonnee(objReader.GetInt64(0))
            If objInstanceMetadonnee IsNot Nothing Then
                objInstanceMetadonneeList.Add(objInstanceMetadonnee)
            End If
        Loop

        Finally
        If Not objCommand Is Nothing Then objCommand.Dispose()
        If objReader IsNot Nothing AndAlso objReader.IsClosed = False Then
            objReader.Close()
        End If
        End Try

        Return objInstanceMetadonneeList

    End Function

    'Permet de vérifier si la métadonnée respecte la type de dossier ou fichier ou document physique
    Public Function typeValidation(ByVal newInstanceMetadonnée As InstanceMetadonnee, ByVal typeObj As GEDObjetTypes) As Boolean
        ' Returns False only when typeObj is one of the seven types tested below and the model's
        ' matching ApplyTo flag is False; any other type, such as Task or ContenuSommaire, is
        ' accepted. The model is read from the instance's ModelMetadata.
        Dim bReturn As Boolean
        Dim objModeleMetadonnee As ModeleMetadonnee

        objModeleMetadonnee = newInstanceMetadonnée.ModelMetadata

        If (typeObj = GEDObjetTypes.Dossier AndAlso Not objModeleMetadonnee.ApplyToFolder) OrElse
            (typeObj = GEDObjetTypes.DossierGID AndAlso Not objModeleMetadonnee.ApplyToImdFolder) OrElse
            (typeObj = GEDObjetTypes.Fichier AndAlso Not objModeleMetadonnee.ApplyToFile) OrElse
            (typeObj = GEDObjetTypes.DossierPhysique AndAlso Not objModeleMetadonnee.ApplyToPhysDoss) OrElse
            (typeObj = GEDObjetTypes.DocumentPhysique AndAlso Not objModeleMetadonnee.ApplyToPhysDoc) OrElse
            (typeObj = GEDObjetTypes.URL AndAlso Not objModeleMetadonnee.ApplyToUrl) OrElse (typeObj = GEDObjetTypes.Email AndAlso Not objModeleMetadonnee.ApplyToEmail) Then

            bReturn = False
        Else
            objModeleMetadonnee = Nothing
            bReturn = True
        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Trims the caller's Nom in place as a side effect, then rejects it when it is empty or
    ''' contains any listed character. Example: "  Numero " becomes "Numero" and passes, while "No
    ''' client" fails on the space and "Code(1)" on the parentheses; a Nothing name trims to "" and
    ''' fails.
    ''' </summary>
    Private Function IsValid(ByVal objInstanceMetadonnee As InstanceMetadonnee) As Boolean

        objInstanceMetadonnee.Nom = Trim(objInstanceMetadonnee.Nom)
        Select Case objInstanceMetadonnee.Nom
            Case ""
                Return False

            Case Else
                If _
                    objInstanceMetadonnee.Nom.Contains(",") OrElse
                    objInstanceMetadonnee.Nom.Contains(";") OrElse
                    objInstanceMetadonnee.Nom.Contains(":") OrElse
                    objInstanceMetadonnee.Nom.Contains("""") OrElse
                    objInstanceMetadonnee.Nom.Contains("%") OrElse
                    objInstanceMetadonnee.Nom.Contains("*") OrElse
                    objInstanceMetadonnee.Nom.Contains("?") OrElse
                    objInstanceMetadonnee.Nom.Contains("[") OrElse
                    objInstanceMetadonnee.Nom.Contains("]") OrElse
                    objInstanceMetadonnee.Nom.Contains("'") OrElse
                    objInstanceMetadonnee.Nom.Contains("=") OrElse
                    objInstanceMetadonnee.Nom.Contains("(") OrElse
                    objInstanceMetadonnee.Nom.Contains(")") OrElse
                    objInstanceMetadonnee.Nom.Contains(" ") Then

                    Return False
                End If

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Maps one joined row by ordinal. Columns 0, 1, 5 and 6 are read without a NULL check, so they
    ''' must be present; the other columns keep the object's defaults when NULL.
    ''' </summary>
    Private Function CreateInstanceMetadonneeFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As InstanceMetadonnee

        Dim objInstanceMetadonnee As New InstanceMetadonnee

        With objReader
            objInstanceMetadonnee.ID = .GetInt64(0)
            ' ID and OriginalID start out equal for every loaded instance.
            objInstanceMetadonnee.OriginalID = .GetInt64(0)
            objInstanceMetadonnee.IdObjetProprietaire = .GetInt64(1)

            If (Not .IsDBNull(2)) Then
                objInstanceMetadonnee.Nom = Me.EncodeString(.GetString(2))
            End If

            If (Not .IsDBNull(3)) Then
                objInstanceMetadonnee.Valeur = Me.EncodeString(.GetString(3))
            End If

            If (Not .IsDBNull(4)) Then
                objInstanceMetadonnee.IDModeleMetadonnee = .GetInt64(4)
            End If

            'Type
            objInstanceMetadonnee.Type = CType(Convert.ToInt32(.GetDecimal(5)), MetadataTypes)

            'Taille
            objInstanceMetadonnee.Taille = Convert.ToInt32(.GetDecimal(6))

            If (Not .IsDBNull(7)) Then
                ' Character flags become booleans through SetBooleanFromChar after passing through
                ' EncodeString; Obligatoire, UpperCase, Unique and MultiLine all follow this rule.
                objInstanceMetadonnee.Obligatoire = Commun.Mssql.MssqlCommun.SetBooleanFromChar(Me.EncodeString(objReader.GetString(7)))
            End If

            If (Not .IsDBNull(8)) Then
                objInstanceMetadonnee.EditMask = Me.EncodeString(.GetString(8))
            End If

            If (Not .IsDBNull(9)) Then
                objInstanceMetadonnee.UpperCase = Commun.Mssql.MssqlCommun.SetBooleanFromChar(Me.EncodeString(.GetString(9)))
            End If

            If (Not .IsDBNull(10)) Then
                objInstanceMetadonnee.Unique = Commun.Mssql.MssqlCommun.SetBooleanFromChar(Me.EncodeString(.GetString(10)))
            End If

            If (Not .IsDBNull(11)) Then
                objInstanceMetadonnee.CreerLe = .GetDateTime(11)
            End If

            If (Not .IsDBNull(12)) Then
                objInstanceMetadonnee.InactiveDate = .GetDateTime(12)
            End If

            If (Not .IsDBNull(13)) Then
                objInstanceMetadonnee.MultiLine = Commun.Mssql.MssqlCommun.SetBooleanFromChar(Me.EncodeString(.GetString(13)))
            End If

            ' Copied last, so ValeurOriginale equals Valeur as loaded, including Nothing when the
            ' value column is NULL.
            objInstanceMetadonnee.ValeurOriginale = objInstanceMetadonnee.Valeur
        End With

        Return objInstanceMetadonnee

    End Function


#End Region

End Class
