' Reads and writes metadata instances in Oracle. An instance is a titled value attached to an
' owner object; it is stored in ged_instanceMetadonnee or in the parallel task-model table
' wofl_taskmodel_instancemeta, and joined to ged_modelemetadonnee for its model settings. Reads,
' updates and deletes pass each command to Session.BindToTransaction, and the saving, renaming and
' propagation methods open their own transaction only when none is active, so nested calls join
' the caller's. Saving on an owner of object type 3, 8 or 13 leads to
' PropagateInstanceMetadonneeToFolders, which walks the owner's descendants and copies or updates
' the instance on each one. Rows become objects through one reader helper that depends on a fixed
' column order.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Imports System.Text

Imports Oracle.DataAccess.Client

Public Class OracleMetadataInstanceDAL
    Inherits BaseDAL
    Implements IMetadataInstanceDAL

#Region "Constants"

    ''' <summary>
    ''' Format for DALException messages. {0} receives the failing method's name, and the caught
    ''' exception's message is appended after the colon, so a failed delete reads "...execute the
    ''' 'DeleteInstanceMetadonnee' command on the Oracle data source: " followed by the Oracle error
    ''' text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ' Tables
    Private Const TABLE_METADATAINSTANCE As String = "ged_instanceMetadonnee"
    ''' <summary>
    ''' Task-model counterpart of ged_instanceMetadonnee, with the same columns as far as this class
    ''' uses them. Every method with TaskModel in its name reads, writes or deletes here instead of
    ''' the regular table.
    ''' </summary>
    Private Const TABLE_METADATAINSTANCE_TASKMODEL As String = "wofl_taskmodel_instancemeta"
    ''' <summary>
    ''' Model table joined by the fetches that build InstanceMetadonnee objects. Because the join is
    ''' INNER, an instance whose idModeleMetadonnee is NULL or points to no model row never comes
    ''' back from those fetches.
    ''' </summary>
    Private Const TABLE_METADATAMODEL As String = "ged_modelemetadonnee"
    ''' <summary>
    ''' The fetch methods that read ged_instanceMetadonnee repeat this same column list inline. Any
    ''' change to the order must match CreateInstanceMetadonneeFromDataReader, which reads columns
    ''' by position 0 to 13.
    ''' </summary>
    Private Const SQLFETCHMETADATAINSTANCE As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE & " I INNER JOIN " & TABLE_METADATAMODEL & " M ON I.idModeleMetadonnee = M.id"
    ''' <summary>
    ''' Same column list and join as the constant above, but reading the task-model table under the
    ''' alias ITM.
    ''' </summary>
    Private Const SQLFETCHMETADATAINSTANCETASKMODEL As String = "SELECT ITM.id, ITM.idObjetProprietaire, ITM.titre, ITM.valeure, ITM.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE_TASKMODEL & " ITM INNER JOIN " & TABLE_METADATAMODEL & " M ON ITM.idModeleMetadonnee = M.id"
#End Region

#Region "Attributes"

    ''' <summary>
    ''' One logger shared by all instances of this class; the catch blocks write the error here
    ''' before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' True while SaveInstanceMetadonneeTaskModel propagates, so that the instance to propagate is
    ''' re-read from the task-model table.
    ''' </summary>
    Private m_propagateTaskModel As Boolean = False

#End Region

#Region "Properties"

    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' Session comes from BaseDAL. CType throws InvalidCastException if the session's
            ' connection is not an OracleConnection, so this class works only with an
            ' Oracle-backed session.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Returns every regular instance owned by objetProprietaireID with its model settings, ordered
    ''' by instance ID. Unlike GetInstanceMetadonneeListFromParent it applies no object-type or
    ''' inactive-date filter, so instances of inactive models are included. An owner with no
    ''' instances gives an empty list, not Nothing.
    ''' </summary>
    Public Function FetchInstanceMetadonneeList(ByVal objetProprietaireID As Int64) As InstanceMetadonneeList Implements IMetadataInstanceDAL.FetchInstanceMetadonneeList

        Dim objListeInstanceMetadonnee As InstanceMetadonneeList = New InstanceMetadonneeList
        ' The INNER JOIN drops instances with no model, for example one saved with
        ' IDModeleMetadonnee = 0, which SaveInstanceMetadonnee stores as NULL.
        Dim sqlSelect As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE & " I INNER JOIN " & TABLE_METADATAMODEL & " M ON I.idModeleMetadonnee = M.id WHERE idObjetProprietaire = :idObjetProprietaire"
        'a ne pas joindre car presentation ok 16/06/2021
        sqlSelect += " Order by id "

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objetProprietaireID)

            ' Each row is mapped by CreateInstanceMetadonneeFromDataReader, which relies on the
            ' SELECT's column order.
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                objListeInstanceMetadonnee.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeList'", ex)
            ' The original exception is kept as InnerException; callers only ever see DALException
            ' from this method.
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeList") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only when still open, and the command is disposed
            ' whether the loop finished or threw. The other methods release their reader and
            ' command in the same way.
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' The list is filled in ascending instance ID order because of the ORDER BY clause.
        Return objListeInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Task-model twin of FetchInstanceMetadonneeList: same columns, join and ordering, but reading
    ''' wofl_taskmodel_instancemeta. PropagateInstanceMetadonneeToFolders calls it to reload a
    ''' freshly inserted instance while m_propagateTaskModel is set.
    ''' </summary>
    Public Function FetchInstanceMetadonneeListTaskModel(objetProprietaireID As Int64) As InstanceMetadonneeList Implements IMetadataInstanceDAL.FetchInstanceMetadonneeListTaskModel

        Dim objListeInstanceMetadonnee As InstanceMetadonneeList = New InstanceMetadonneeList
        Dim sqlSelect As String = "SELECT ITM.id, ITM.idObjetProprietaire, ITM.titre, ITM.valeure, ITM.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE_TASKMODEL & " ITM INNER JOIN " & TABLE_METADATAMODEL & " M ON ITM.idModeleMetadonnee = M.id WHERE idObjetProprietaire = :idObjetProprietaire"
        'a ne pas joindre car presentation ok 16/06/2021
        ' Alors j entends qu il balance tout dans le visu meme ce qui est inactif, donc tu ne joins pas dans les clauses l historique M.INACTIVEDATE qu il ne veut plus voir.
        sqlSelect += " Order by id "

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            ' The owner ID is bound as Int64 to the single :idObjetProprietaire placeholder.
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objetProprietaireID)

            objReader = objCommand.ExecuteReader()
            While objReader.Read
                objListeInstanceMetadonnee.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeListTaskModel'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeListTaskModel") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return objListeInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Returns the owner IDs of regular instances whose title and value both match exactly, limited
    ''' to owner objects in the given convention. An owner that carries two matching instances
    ''' appears twice, and no match gives an empty list.
    ''' </summary>
    Public Function FetchInstanceMetadonneeListByValeur(ByVal titre As String, ByVal valeur As String, ByVal convention As Long) As List(Of Long) Implements IMetadataInstanceDAL.FetchInstanceMetadonneeListByValeur

        Dim lstInstanceMetadonneeId As New List(Of Long)
        Dim sqlSelect As String = "SELECT I.idObjetProprietaire" & " FROM " & TABLE_METADATAINSTANCE & "  I inner join Objet  O on O.ID = I.idObjetProprietaire " & " WHERE O.IDCONVENTION = :convention and I.titre = :titre and I.valeure = :valeur"

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            ' Timeout is taken from Parametres.CommandTimeOutSelect; the Oracle provider reads
            ' CommandTimeout as seconds.
            objCommand.CommandTimeout = Parametres.CommandTimeOutSelect
            OracleCommon.AddParamToCommand(objCommand, "convention", OracleDbType.Int64, convention)
            OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre)
            OracleCommon.AddParamToCommand(objCommand, "valeur", OracleDbType.Varchar2, valeur)

            objReader = objCommand.ExecuteReader()
            While objReader.Read
                ' Column 0 is I.idObjetProprietaire, so the list holds owner IDs, not instance
                ' IDs.
                lstInstanceMetadonneeId.Add(objReader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonneeListByValeur'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonneeListByValeur") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Returned in database order, since the query has no ORDER BY.
        Return lstInstanceMetadonneeId
    End Function


    ''' <summary>
    ''' Returns the non-blank values stored under a title in a convention that at least two owners
    ''' share. Only owners with no objet_ref row of typeref 4, on either side of the link, are
    ''' counted. The SQL GROUP BY already makes each value appear once.
    ''' </summary>
    Public Function FetchValeurInstanceMetadonnee(ByVal titre As String, ByVal convention As Long) As List(Of String) Implements IMetadataInstanceDAL.FetchValeurInstanceMetadonnee
        Dim liValeurs As New List(Of String)

        'Suite presentation 06/01/2022 : "Dans la saisie des méta (en mode grille)
        '                                 Je veux avoir les valeurs des métadonnées que quand elles sont porté par le parent. Car si je les ai déjà sur ma fiche, alors le déroulant devient inutile."

        ' Je propose que l'on ajoute une clause pour vérifier si il existe, sur l'objet proprietaire, une instance meta deja affectée
        Dim sqlSelect As String = "select P.valeure from (SELECT  valeure,(select count(*) from objet_ref where (id_objet1 = idobjetproprietaire or id_objet2 = idobjetproprietaire) and typeref = 4) as cntRef" &
            " FROM ged_instanceMetadonnee inner join objet on objet.id = idobjetproprietaire WHERE  objet.idconvention = :convention and ged_instanceMetadonnee.titre = :titre and valeure is not null) P where P.cntRef = 0 group by P.valeure having count(*) > 1"

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objCommand.CommandTimeout = Parametres.CommandTimeOutSelect
            OracleCommon.AddParamToCommand(objCommand, "convention", OracleDbType.Int64, convention)
            OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, titre)
            objReader = objCommand.ExecuteReader()
            ' Example: value "A" on owners 10 and 11, "B" only on owner 12, "C" on owners 13 and
            ' 14, where 14 has a typeref 4 link. The inner query keeps owners 10, 11, 12 and 13.
            ' Grouping gives "A" a count of 2 and "B" and "C" a count of 1, so only "A" reaches
            ' this loop.
            Dim valdefault As String = String.Empty
            While objReader.Read
                ' "NULL" is used as a marker meaning skip this row. It is reset for each row, so
                ' the previous row's value never carries into the next one.
                valdefault = "NULL"
                If Not objReader.IsDBNull(0) Then
                    ' A value that is blank after trimming keeps the marker and is dropped. A
                    ' stored value equal to the text NULL is also dropped, because it matches the
                    ' marker. What is added is the encoded value, not the raw column text.
                    If Not ((Trim(BaseDAL.EncodeString(objReader.GetString(0)))) = String.Empty) Then valdefault = BaseDAL.EncodeString(objReader.GetString(0))
                End If

                If valdefault <> "NULL" Then
                    liValeurs.Add(valdefault)
                End If
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchValeurInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchValeurInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' An empty list means no shared value was found, not an error.
        Return liValeurs
    End Function

    ''' <summary>
    ''' Deletes one instance by ID from ged_instanceMetadonnee only. When no row matches, nothing
    ''' happens and no error is raised. Copies made on descendants by propagation are separate rows
    ''' and are not removed here.
    ''' </summary>
    Public Sub DeleteInstanceMetadonnee(ByVal instanceMetadonneeID As Int64) Implements IMetadataInstanceDAL.DeleteInstanceMetadonnee

        Dim sqlDelete As String = "DELETE FROM ged_instanceMetadonnee WHERE id = :instanceMetadataID"

        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlDelete, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "instanceMetadataID", OracleDbType.Int64, instanceMetadonneeID)
            ' Runs inside the session's current transaction, if one is open, so the delete is
            ' committed or rolled back by whoever owns it.
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads one regular instance with its model settings. A missing ID, or an instance whose model
    ''' row is missing because of the INNER JOIN, raises RecordInexistantException inside the Try.
    ''' The catch turns that into DALException, so callers get either an object or an exception,
    ''' never Nothing.
    ''' </summary>
    Public Function FetchInstanceMetadonnee(ByVal instanceMetadonneeID As Int64) As InstanceMetadonnee Implements IMetadataInstanceDAL.FetchInstanceMetadonnee

        Dim objInstanceMetadonnee As InstanceMetadonnee = New InstanceMetadonnee
        Dim sqlSelect As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE & " I INNER JOIN " & TABLE_METADATAMODEL & " M ON I.idModeleMetadonnee = M.id WHERE I.id = :MetadataInstanceID"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "MetadataInstanceID", OracleDbType.Int64, instanceMetadonneeID)
            objReader = objCommand.ExecuteReader()
            If objReader.Read Then
                objInstanceMetadonnee = CreateInstanceMetadonneeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Metadata model ID #" & instanceMetadonneeID)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Reached only when a row was read, so the placeholder object created above is always
        ' replaced by the mapped one.
        Return objInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Inserts a new regular instance, writes the generated ID back onto the argument and returns
    ''' that same object. The steps run in order: validate the name, open a transaction if none is
    ''' active, check the owner's object type, validate integer values, insert, then propagate
    ''' according to Propagation. When this call opened the transaction, all of that commits or
    ''' rolls back together.
    ''' </summary>
    Public Function SaveInstanceMetadonnee(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee Implements IMetadataInstanceDAL.SaveInstanceMetadonnee

        Dim sqlInsert As String
        Dim objCommand As OracleCommand = Nothing

        ' Counts objet rows with this ID among types 3, 8 and 13. A count above zero is the only
        ' thing that enables propagation, whatever the instance's Propagation setting says.
        Const modeleExistSQL As String = "SELECT COUNT(*) AS compte FROM objet WHERE (""TYPE"" IN (3,8,13)) AND (id=:idObjetProprietaire)"
        Dim propageRequise As Boolean = False
        ' True only when this call began the transaction; nested calls leave commit and rollback
        ' to the caller that opened it.
        Dim MarquerTransactionCourante As Boolean = False

        'Valider que le nom de la métadonnée ne contient pas de caractère invalide
        If Not IsValid(newInstanceMetadonnee) Then
            ' Name validation runs before any transaction starts, so there is nothing to roll
            ' back. IsValid also trims Nom in place, and the trimmed name is what gets inserted.
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonnee', le champ 'Name' contient un caractère invalide")
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                ' Aucune transaction. Alors ajouter un marqueur de transaction dans 'Session', 
                ' Pour ne pas écraser la transaction des autres fonctions qui appèleront l'actuelle
                MarquerTransactionCourante = True
                Session.BeginTransaction()
            End If

            With newInstanceMetadonnee

#Region "Determination si les metadonnees sont propages"
                ' Determine s'il faut enclencher la propagation de la metadonnee dans le cas ou l'utilisateur a activé cette option
                objCommand = OracleCommon.CreateOracleTextCommand(modeleExistSQL, DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, .IdObjetProprietaire)
                ' ExecuteScalar returns the COUNT(*) value, which CLng converts. It is 1 for an
                ' owner of type 8, and 0 for an owner of any other type or for an unknown ID.
                If CLng(objCommand.ExecuteScalar) > 0 Then
                    propageRequise = True
                End If
#End Region

                'Validations avant insertion des métadonnées dans le dossier
                'Si le type de la métadonnée est "Integer", on valide que la valeur de la métadonnée est un nombre entier
                If .Type = MetadataTypes.Entier Then
                    ' An empty or Nothing value skips the integer check, so a blank Entier
                    ' instance is accepted. "42" and "-7" pass; "4.2" and "12a" fail with
                    ' ErreurValidationMetadonneeException.
                    If Not String.IsNullOrEmpty(.Valeur) Then
                        Dim resultConvertTovalueInteger As Int64
                        If Not Int64.TryParse(.Valeur, resultConvertTovalueInteger) Then
                            Throw New ErreurValidationMetadonneeException("La valeur de la métadonnée doit être de type 'Entier'.")
                        End If
                    End If
                End If

                ' Insertion metadonnee
                sqlInsert = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO " & TABLE_METADATAINSTANCE & " (idObjetProprietaire, titre, type, valeure, idModeleMetadonnee) VALUES (:idObjetProprietaire, :titre, :type, :valeure, :idModeleMetadonnee) returning ID into :IDRETURN; END; "
                ' The count command is disposed and the same variable is reused for the insert, so
                ' the Finally block disposes whichever command is current.
                objCommand.Dispose()
                ' The PL/SQL block uses RETURNING ID INTO to pass the generated key back through
                ' the IDRETURN output parameter; ExecuteNonQuery alone would give only a row
                ' count.
                objCommand = OracleCommon.CreateOracleTextCommand(sqlInsert, DataSourceConnection)

                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, .IdObjetProprietaire)
                OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, .Nom)
                ' The instance's Type enum is written to the type column as Int32. The fetch
                ' methods later take the type from the model table (M.type), not from this column.
                OracleCommon.AddParamToCommand(objCommand, "type", OracleDbType.Int32, .Type)

                ' Valeur de la metadonnee
                If newInstanceMetadonnee.UpperCase Then
                    ' With UpperCase set, the stored value is upper-cased: "abc" is stored as
                    ' "ABC". ToUpper returns a new string, so the object's Valeur keeps its
                    ' original case.
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur.ToUpper)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur)
                End If

                ' IDModeleMetadonnee = 0 means no model and is stored as NULL. Such an instance
                ' cannot be read back by the joined fetch methods.
                If .IDModeleMetadonnee = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, .IDModeleMetadonnee)
                End If

                ' The output parameter is added after the inputs and must be named IDRETURN to
                ' match the placeholder in the block.
                Dim oraparAutoIncrement As OracleParameter = New OracleParameter
                oraparAutoIncrement.OracleDbType = OracleDbType.Int64
                oraparAutoIncrement.ParameterName = "IDRETURN"
                oraparAutoIncrement.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(oraparAutoIncrement)
                ' After execution, the output value is converted through its string form into ID;
                ' a returned 1234 becomes ID 1234 on the caller's object.
                objCommand.ExecuteNonQuery()

                'Get the ID of the new metadata instance
                newInstanceMetadonnee.ID = Int64.Parse(oraparAutoIncrement.Value.ToString())

                ' Propager la metadonnee a ses parents
                If propageRequise Then
                    ' The requested mode is saved, and the caller's instance is set to
                    ' AucunePropagation before the helper runs. It is not restored afterwards, so
                    ' the returned object reports AucunePropagation whenever propagation was
                    ' attempted.
                    Dim OriginalPropagationValue As GALMEZA.Weldarex.AlroTo.GED.InstanceMetadonnee.TypesPropagation = .Propagation
                    .Propagation = InstanceMetadonnee.TypesPropagation.AucunePropagation
                    ' DossiersSeulement passes includeObjects = False, so only descendants of
                    ' types 3, 8 and 13 are reached. With Tous, includeObjects = Not (Obligatoire
                    ' And Valeur = Nothing). A mandatory instance whose value is "" or Nothing
                    ' gives False and behaves like DossiersSeulement. A mandatory one with "X", or
                    ' any optional one, gives True. Any other mode propagates nothing.
                    If OriginalPropagationValue = InstanceMetadonnee.TypesPropagation.DossiersSeulement Then
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, False) ' ne pas propager vers les objets
                    ElseIf OriginalPropagationValue = InstanceMetadonnee.TypesPropagation.Tous Then
                        'Verify if the instance-metadata is mandatory with no value, if mandatory with no value the system should not spread it down
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, CBool(Not ((.Obligatoire) And (.Valeur = Nothing)))) ' propager vers les objets
                    End If
                End If

            End With

            If MarquerTransactionCourante Then
                ' Commit runs only after both the insert and the propagation have finished without
                ' an exception.
                Session.CommitTransaction()
            End If

        Catch ex_metadonnee_validation As GALMEZA.Weldarex.AlroTo.Commun.DAL.ErreurValidationMetadonneeException
            ' Integer-validation failures roll back the owned transaction and are rethrown
            ' unchanged, without logging or wrapping. This Catch must stay before the general one,
            ' or these errors would become DALException.
            If MarquerTransactionCourante Then
                Session.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            ' Any other failure, including a DALException thrown by propagation, is rolled back
            ' when this call owns the transaction, logged, and wrapped again in a new
            ' DALException.
            If MarquerTransactionCourante Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Returns the argument itself, now carrying the new ID.
        Return newInstanceMetadonnee

    End Function

    ''' <summary>
    ''' Same flow as SaveInstanceMetadonnee, but inserting into wofl_taskmodel_instancemeta. During
    ''' propagation m_propagateTaskModel makes PropagateInstanceMetadonneeToFolders reload the
    ''' instance from the task-model table, because FetchInstanceMetadonnee would look for the new
    ''' ID in ged_instanceMetadonnee.
    ''' </summary>
    Public Function SaveInstanceMetadonneeTaskModel(ByVal newInstanceMetadonnee As InstanceMetadonnee) As InstanceMetadonnee Implements IMetadataInstanceDAL.SaveInstanceMetadonneeTaskModel
        Dim sqlInsert As String
        Dim objCommand As OracleCommand = Nothing

        Const modeleExistSQL As String = "SELECT COUNT(*) AS compte FROM objet WHERE (""TYPE"" IN (3,8,13)) AND (id=:idObjetProprietaire)"
        Dim propageRequise As Boolean = False
        Dim MarquerTransactionCourante As Boolean = False

        'Valider que le nom de la métadonnée ne contient pas de caractère invalide
        If Not IsValid(newInstanceMetadonnee) Then
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonneeTaskModel', le champ 'Name' contient un caractère invalide")
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                ' Aucune transaction. Alors ajouter un marqueur de transaction dans 'Session', 
                ' Pour ne pas écraser la transaction des autres fonctions qui appèleront l'actuelle
                MarquerTransactionCourante = True
                Session.BeginTransaction()
            End If

            With newInstanceMetadonnee

#Region "Determination si les metadonnees sont propages"
                ' Determine s'il faut enclencher la propagation de la metadonnee dans le cas ou l'utilisateur a activé cette option
                objCommand = OracleCommon.CreateOracleTextCommand(modeleExistSQL, DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, .IdObjetProprietaire)
                If CLng(objCommand.ExecuteScalar) > 0 Then
                    propageRequise = True
                End If
#End Region

                'Validations avant insertion des métadonnées dans le dossier
                'Si le type de la métadonnée est "Integer", on valide que la valeur de la métadonnée est un nombre entier
                If .Type = MetadataTypes.Entier Then
                    If Not String.IsNullOrEmpty(.Valeur) Then
                        Dim resultConvertTovalueInteger As Int64
                        If Not Int64.TryParse(.Valeur, resultConvertTovalueInteger) Then
                            Throw New ErreurValidationMetadonneeException("La valeur de la métadonnée doit être de type 'Entier'.")
                        End If
                    End If
                End If

                ' Insertion metadonnee
                sqlInsert = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO  " & TABLE_METADATAINSTANCE_TASKMODEL & " (idObjetProprietaire, titre, type, valeure, idModeleMetadonnee) VALUES (:idObjetProprietaire, :titre, :type, :valeure, :idModeleMetadonnee) returning ID into :IDRETURN; END; "
                ' The owner-type check and integer validation above are identical to
                ' SaveInstanceMetadonnee; only the target table of the insert differs.
                objCommand.Dispose()
                objCommand = OracleCommon.CreateOracleTextCommand(sqlInsert, DataSourceConnection)

                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, .IdObjetProprietaire)
                OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(objCommand, "type", OracleDbType.Int32, .Type)

                ' Valeur de la metadonnee
                If newInstanceMetadonnee.UpperCase Then
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur.ToUpper)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur)
                End If

                If .IDModeleMetadonnee = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, .IDModeleMetadonnee)
                End If

                Dim oraparAutoIncrement As OracleParameter = New OracleParameter
                oraparAutoIncrement.OracleDbType = OracleDbType.Int64
                oraparAutoIncrement.ParameterName = "IDRETURN"
                oraparAutoIncrement.Direction = ParameterDirection.Output
                objCommand.Parameters.Add(oraparAutoIncrement)
                ' The new ID comes from the task-model table's own key, so it is unrelated to IDs
                ' in ged_instanceMetadonnee.
                objCommand.ExecuteNonQuery()

                'Get the ID of the new metadata instance
                newInstanceMetadonnee.ID = Int64.Parse(oraparAutoIncrement.Value.ToString())

                ' Propager la metadonnee a ses parents
                If propageRequise Then
                    ' Set only for this propagation call and cleared in Finally, whether the call
                    ' succeeds or throws, so later propagations on this DAL object read the
                    ' regular table again.
                    m_propagateTaskModel = True
                    Dim OriginalPropagationValue As GALMEZA.Weldarex.AlroTo.GED.InstanceMetadonnee.TypesPropagation = .Propagation
                    .Propagation = InstanceMetadonnee.TypesPropagation.AucunePropagation
                    If OriginalPropagationValue = InstanceMetadonnee.TypesPropagation.DossiersSeulement Then
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, False) ' ne pas propager vers les objets
                    ElseIf OriginalPropagationValue = InstanceMetadonnee.TypesPropagation.Tous Then
                        'Verify if the instance-metadata is mandatory with no value, if mandatory with no value the system should not spread it down
                        PropagateInstanceMetadonneeToFolders(newInstanceMetadonnee, .IdObjetProprietaire, CBool(Not ((.Obligatoire) And (.Valeur = Nothing)))) ' propager vers les objets
                    End If
                End If

            End With

            If MarquerTransactionCourante Then
                Session.CommitTransaction()
            End If

        Catch ex_metadonnee_validation As GALMEZA.Weldarex.AlroTo.Commun.DAL.ErreurValidationMetadonneeException
            If MarquerTransactionCourante Then
                Session.RollbackTransaction()
            End If
            Throw
        Catch ex As Exception
            If MarquerTransactionCourante Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveInstanceMetadonneeTaskModel'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveInstanceMetadonneeTaskModel") & ex.Message, ex)
        Finally
            m_propagateTaskModel = False
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return newInstanceMetadonnee
    End Function


    ''' <summary>
    ''' Overwrites every stored column of the row whose ID is .ID, upper-casing the value when
    ''' UpperCase is set. It opens no transaction of its own and touches ged_instanceMetadonnee
    ''' only. An ID with no row changes nothing and raises no error. An invalid name throws
    ''' ModeleMetadonneeValidationException before any database work and, unlike the save methods,
    ''' without logging.
    ''' </summary>
    Public Sub UpdateInstanceMetadonnee(ByVal objInstanceMetadonnee As InstanceMetadonnee) Implements IMetadataInstanceDAL.UpdateInstanceMetadonnee

        Dim sqlUpdate As String
        Dim objCommand As OracleCommand = Nothing

        If Not IsValid(objInstanceMetadonnee) Then
            Throw New ModeleMetadonneeValidationException("Field 'Name' contains an invalid character")
        End If

        Try
            With objInstanceMetadonnee
                sqlUpdate = "UPDATE " & TABLE_METADATAINSTANCE & " SET idObjetProprietaire=:idObjetProprietaire, titre=:titre, type=:type, valeure=:valeure, idModeleMetadonnee=:idModeleMetadonnee WHERE id=:id"
                objCommand = OracleCommon.CreateOracleTextCommand(sqlUpdate, DataSourceConnection)
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, .ID)
                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, .IdObjetProprietaire)
                OracleCommon.AddParamToCommand(objCommand, "titre", OracleDbType.Varchar2, .Nom)
                OracleCommon.AddParamToCommand(objCommand, "type", OracleDbType.Int32, .Type)

                ' Mise a jour de la valeur de la metadonnee
                If objInstanceMetadonnee.UpperCase Then
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur.ToUpper)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "valeure", OracleDbType.Varchar2, .Valeur)
                End If

                ' As on insert, 0 is written as NULL, which hides the row from the joined fetches
                ' afterwards.
                If .IDModeleMetadonnee = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, .IDModeleMetadonnee)
                End If

                ' The update runs in whatever transaction the session has open; without one, the
                ' Oracle provider applies it on its own.
                objCommand.ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Renames every regular instance titled oldTitle across all owners and sets its type and model
    ''' ID in one statement. It runs in its own transaction when none is open; otherwise it joins
    ''' the caller's.
    ''' </summary>
    Public Sub UpdateTitreInstancesMetadonnee(ByVal oldTitle As String, ByVal newTitle As String, ByVal newType As Integer, ByVal newIdModel As Int64) Implements IMetadataInstanceDAL.UpdateTitreInstancesMetadonnee
        Dim sqlUpdate As String
        Dim objCommand As OracleCommand = Nothing
        Dim MarquerTransactionCourante As Boolean
        ' The transaction check sits before the Try, so a failure in BeginTransaction reaches the
        ' caller unwrapped and unlogged.
        If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            ' Aucune transaction. Alors ajouter un marqueur de transaction dans 'Session', 
            ' Pour ne pas écraser la transaction des autres fonctions qui appèleront l'actuelle
            MarquerTransactionCourante = True
            Session.BeginTransaction()
        End If
        Try
            ' Skips the instances owned by descriptive records (objet type 14, GEDObjetTypes.FicheDescriptive).
            sqlUpdate = "UPDATE " & TABLE_METADATAINSTANCE & " SET titre=:NouveauTitre, TYPE=:newType, IDMODELEMETADONNEE=:newIdModel WHERE titre=:AncienTitre And idobjetproprietaire in (select id from objet where type <> 14)"
            objCommand = OracleCommon.CreateOracleTextCommand(sqlUpdate, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            ' CommandTimeout is in seconds, so this statement may run for up to 30 minutes.
            objCommand.CommandTimeout = 1800
            OracleCommon.AddParamToCommand(objCommand, "NouveauTitre", OracleDbType.Varchar2, newTitle)
            ' newType is bound as Int16, so only values in the Int16 range can be passed to the
            ' type column here.
            OracleCommon.AddParamToCommand(objCommand, "newType", OracleDbType.Int16, newType)
            OracleCommon.AddParamToCommand(objCommand, "newIdModel", OracleDbType.Int64, newIdModel)
            OracleCommon.AddParamToCommand(objCommand, "AncienTitre", OracleDbType.Varchar2, oldTitle)
            objCommand.ExecuteNonQuery()
            If MarquerTransactionCourante Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If MarquerTransactionCourante Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTitreInstancesMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateTitreInstancesMetadonnee") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the owner ID of every regular row titled exactly title, one entry per row, so an
    ''' owner with two such instances appears twice. It is Private but implements the interface
    ''' member, so other code reaches it only through IMetadataInstanceDAL.
    ''' </summary>
    Private Function GetIdObjLstWithTheTitle(ByVal title As String) As List(Of Long) Implements IMetadataInstanceDAL.GetIdObjLstWithTheTitle
        Dim listIdObjetProprietaire As New List(Of Long)
        Dim sqlSelect As String = "SELECT idObjetProprietaire" & " FROM " & TABLE_METADATAINSTANCE & " WHERE titre = :title"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try
            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "title", OracleDbType.Varchar2, title)
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                listIdObjetProprietaire.Add(objReader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdObjLstWithTheTitle'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdObjLstWithTheTitle") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return listIdObjetProprietaire
    End Function

    ''' <summary>
    ''' Loads the full regular instances titled title, either for a whole convention or for one
    ''' owner. The ID query runs first, and each ID is then reloaded through
    ''' FetchInstanceMetadonnee, one extra query per row, while this reader stays open. Like
    ''' GetIdObjLstWithTheTitle, it is reachable only through the interface.
    ''' </summary>
    Private Function GetIdInstanceLstByTitleAndConvention(ByVal title As String, idConvention As Long,
                                                          idObjetProp As Long) As InstanceMetadonneeList Implements IMetadataInstanceDAL.GetIdInstanceLstByTitleAndConvention

        Dim listInstanceMeta As New InstanceMetadonneeList
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Dim sqlSelect As String = String.Empty

        Try
            ' Example: idObjetProp = 0 with idConvention = 5 searches all owners in convention 5.
            ' idObjetProp = 77 searches only owner 77 and ignores idConvention.
            If (idObjetProp <= 0) Then
                sqlSelect = "SELECT I.id" & " FROM " & TABLE_METADATAINSTANCE & "  I inner join Objet  O on O.ID = I.idObjetProprietaire " & " WHERE O.IDCONVENTION = :idConvention and I.titre = :title"
            Else
                sqlSelect = "SELECT I.id" & " FROM " & TABLE_METADATAINSTANCE & "  I inner join Objet  O on O.ID = I.idObjetProprietaire  WHERE I.titre = :title and I.idObjetProprietaire = :idObjetProprietaire"
            End If

            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "title", OracleDbType.Varchar2, title)
            ' The parameter added must match the branch chosen above, since each SQL text contains
            ' only one of the two placeholders.
            If (idObjetProp <= 0) Then
                OracleCommon.AddParamToCommand(objCommand, "idConvention", OracleDbType.Int64, idConvention)
            Else
                OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, idObjetProp)
            End If
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                ' An ID that FetchInstanceMetadonnee cannot load, such as one with no model row,
                ' raises DALException there and aborts the whole list.
                Dim instance As InstanceMetadonnee = FetchInstanceMetadonnee(objReader.GetInt64(0))
                If Not instance Is Nothing Then
                    listInstanceMeta.Add(instance)
                End If
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdInstanceLstByTitleAndConvention'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetIdInstanceLstByTitleAndConvention") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
        ' An empty list means no instance with that title in the chosen scope.
        Return listInstanceMeta
    End Function

    ''' <summary>
    ''' Copies an instance onto the descendants of rootFolderID, or updates same-titled instances
    ''' already there. The steps run in order: check that the root loads as a folder or physical
    ''' folder, reload the instance, stop if its model is inactive, then walk the tree in a
    ''' transaction opened here only when none exists. The save methods call it right after their
    ''' insert, inside their transaction.
    ''' </summary>
    Public Sub PropagateInstanceMetadonneeToFolders(ByVal objInstanceMetadonnée As InstanceMetadonnee, ByVal rootFolderID As Int64, ByVal includeObjects As Boolean) Implements IMetadataInstanceDAL.PropagateInstanceMetadonneeToFolders
        'Cette fonction récupère récursivement les descendants d'un objet gdfolder, gdfile, ou gdphysydos
        'afin d'y inscire une instance metadonee (en provenance du dossier parent), si son objet type respecte le filtre de la metadonee appliquee.

        'Instancier les gestionnaires de message d'erreur
        Dim errMsgInexistantFolderUnderRoot As String = "Le ID du dossier parent reçu en paramètre n'est pas valide."
        ' The root check and the reload below run before this method's own transaction and outside
        ' its Try, so their DALExceptions reach the caller directly.
        Dim errMsgInvalidInstanceMetadataID As String = "Le ID de l'instance de métadonnée reçu en paramètre n'est pas valide."

        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing


        'Valider que le dossier root existe avant de poursuivre (L'identifiant peut être celui d'un dossier gdfolder, mais aussi d'un dossier physique gdphysdoss).
        Try
            ' The loaded objects are not kept; only whether loading throws matters. A
            ' RecordInexistantException from the folder lookup triggers a second try as a physical
            ' folder. Any other exception, or a failure of both lookups, becomes DALException with
            ' the invalid-parent message.
            Dim tempFolder As Dossier = Dossier.GetDossierSimple(rootFolderID, Session)
        Catch ex As RecordInexistantException
            Try
                Dim tempDossierPhysique As DossierPhysique = DossierPhysique.ObtenirDossierPhysiqueSimple(rootFolderID, Session)
            Catch ex2 As Exception
                m_logger.Error(errMsgInexistantFolderUnderRoot)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(errMsgInexistantFolderUnderRoot)
            End Try
        Catch ex As Exception
            m_logger.Error(errMsgInexistantFolderUnderRoot)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(errMsgInexistantFolderUnderRoot)
        End Try

        Dim propagatedInstance As InstanceMetadonnee = Nothing

        If m_propagateTaskModel Then
            ' Task-model mode reloads all task-model instances of the owner and picks the one with
            ' the same ID. FirstOrDefault yields Nothing if the ID is absent, and the check below
            ' turns that into DALException.
            propagatedInstance = FetchInstanceMetadonneeListTaskModel(objInstanceMetadonnée.IdObjetProprietaire).FirstOrDefault(Function(i) i.ID = objInstanceMetadonnée.ID)
        Else
            ' In this branch a missing ID surfaces as the DALException thrown by
            ' FetchInstanceMetadonnee itself.
            propagatedInstance = FetchInstanceMetadonnee(objInstanceMetadonnée.ID)
        End If

        If propagatedInstance Is Nothing Then
            ' L'objet instance metadonnee original doit exister
            m_logger.Error(errMsgInvalidInstanceMetadataID)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(errMsgInvalidInstanceMetadataID)
        End If

        'Determiner s'il faut propager cette information
        If propagatedInstance.ModelMetadata.IsActive Then

            ' None of the tree walk runs when the model is inactive; the method then returns
            ' without error and without opening a transaction.
            Dim objTempObj As GEDObjet
            Dim objTempObjEvent As Evenement

            ' When called from a save method this stays False, so the caller's transaction covers
            ' both the insert and every propagated copy.
            Dim MarquerTransactionCourante As Boolean = False
            If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
                ' Aucune transaction. Alors ajouter un marqueur de transaction dans 'Session', 
                ' Pour ne pas écraser la transaction des autres fonctions qui appèleront l'actuelle
                MarquerTransactionCourante = True
                Session.BeginTransaction()
            End If

            Try

                Dim sqlSelect As String

                If includeObjects Then
                    ' With includeObjects, the root and every descendant are returned except
                    ' objects of types 4 and 6. Oracle applies this WHERE after CONNECT BY, so the
                    ' children of a type 4 or 6 object are still visited even though that object
                    ' itself is left out.
                    sqlSelect = "SELECT id, type, idParent " & _
                    "FROM objet " & _
                    "WHERE type NOT IN (4, 6)" & _
                    "    START WITH id = :id" & _
                    "    CONNECT BY idParent = PRIOR id"
                Else
                    ' Without includeObjects, the whole tree is built in the subquery and only
                    ' types 3, 8 and 13 are kept. Both forms return the root row itself, which the
                    ' loop skips.
                    sqlSelect = "SELECT id, type, idParent " & _
                        "FROM (" & _
                            "SELECT id, idParent, type FROM objet " & _
                            "   START WITH id = :id " & _
                            "   CONNECT BY idParent = PRIOR id" & _
                        ")" & _
                        "WHERE type IN (3, 8, 13)"
                End If

                objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, rootFolderID)
                ' The reader stays open while the loop logs events and saves instances through the
                ' same Session.
                objReader = objCommand.ExecuteReader()

                'Pour chaque resultat du select, créer l'objet indique (attention, ceci peut impliquer beaucoup de traffic, 
                'il serait plus performant de faire un objet bulkinsert)
                While objReader.Read

                    ' The same propagatedInstance object is reused for every target row. Each field
                    ' that must differ per target (owner, event, ID, model) is set again before
                    ' each Save.
                    propagatedInstance.IdObjetProprietaire = objReader.GetInt64(0)
                    ' The type column is read with GetDecimal and converted to Int32 before the
                    ' cast to GEDObjetTypes.
                    Dim ObjTypeOfObjTreated As GEDObjetTypes = CType(Convert.ToInt32(objReader.GetDecimal(1)), GEDObjetTypes)
                    'loguer seulement les types (3, 8, 13)
                    If Me.typeValidation(propagatedInstance, ObjTypeOfObjTreated) Then
                        'seulement si la metadonnee n'est pas appliquee sur le dossier racine
                        If propagatedInstance.IdObjetProprietaire <> rootFolderID Then
                            ' Only rows that pass typeValidation and are not the root get here. A
                            ' descendant for which GetObjet returns Nothing is skipped.
                            objTempObj = ObjetSysteme.GetObjet(propagatedInstance.IdObjetProprietaire, Session)
                            'si le user a le droit de modification su sous-dossier
                            If Not objTempObj Is Nothing AndAlso objInstanceMetadonnée.InstAlrotoPrincipal.HasPermissions(2, objTempObj) Then
                                ' With no instance of this title on the descendant yet, a new copy
                                ' is saved from the reloaded instance. With one or more already
                                ' present, they are updated only when the caller's PropagationSupp
                                ' is set; otherwise they are left as they are.
                                If Not Me.FindDoublonMeta(propagatedInstance.IdObjetProprietaire, propagatedInstance.Nom) Then
                                    ' One PropagationMetadata event is logged per copy, and its ID
                                    ' is stored as IdCreatedEvent before the save.
                                    objTempObjEvent = GestionnaireEvenements.LoguerEvenement(TypeEvenement.PropagationMetadata, propagatedInstance.IdObjetProprietaire, GEDEntiteTypes.GEDObjet, propagatedInstance.Nom, Session)

                                    propagatedInstance.IdCreatedEvent = objTempObjEvent.IdEvenement

                                    propagatedInstance.ID = 0
                                    ' The model ID is taken from the caller's instance, not from
                                    ' the reloaded copy.
                                    propagatedInstance.IDModeleMetadonnee = objInstanceMetadonnée.IDModeleMetadonnee
                                    propagatedInstance.UpdateObjProperties = True
                                    propagatedInstance.Save(Session)
                                ElseIf objInstanceMetadonnée.PropagationSupp Then
                                    ' Each same-titled instance on the descendant is reloaded and
                                    ' overwritten with the caller's value and model ID, and each
                                    ' gets its own logged event. Example: a descendant holding
                                    ' "Code" = "A" ends up with "Code" = "B" when the caller saves
                                    ' "B"; without PropagationSupp it keeps "A".
                                    For Each InsMeta1 As InstanceMetadonnee In Me.FindDoublonMetaList(propagatedInstance.IdObjetProprietaire, propagatedInstance.Nom)
                                        objTempObjEvent = GestionnaireEvenements.LoguerEvenement(TypeEvenement.PropagationMetadata, InsMeta1.IdObjetProprietaire, GEDEntiteTypes.GEDObjet, InsMeta1.Nom, Session)
                                        InsMeta1.IdCreatedEvent = objTempObjEvent.IdEvenement
                                        InsMeta1.Valeur = objInstanceMetadonnée.Valeur
                                        InsMeta1.IDModeleMetadonnee = objInstanceMetadonnée.IDModeleMetadonnee
                                        InsMeta1.UpdateObjProperties = True
                                        InsMeta1.Save(Session)
                                    Next
                                End If
                            End If
                        End If
                    End If

                End While

                ' Commits only if this call opened the transaction; otherwise the save method that
                ' called it decides.
                If MarquerTransactionCourante Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                ' Any failure during the walk rolls back when this call owns the transaction. A
                ' DALException from a nested save is logged and wrapped again.
                If MarquerTransactionCourante Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error(String.Format(ERRORMESSAGE, "PropagateInstanceMetadonneeToFolders") & ex.Message, ex)
                Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "PropagateInstanceMetadonneeToFolders") & ex.Message, ex)
            Finally
                If Not objReader Is Nothing Then
                    If objReader.IsClosed = False Then
                        objReader.Close()
                        objReader.Dispose()
                    End If
                End If
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Removes every regular instance owned by objProprietaireID in one statement, inside the
    ''' session's current transaction if there is one. The task-model table is left untouched, and
    ''' an owner with no rows is not an error.
    ''' </summary>
    Public Overloads Sub DeleteAllInstanceMetadonnee(ByVal objProprietaireID As Int64) Implements IMetadataInstanceDAL.DeleteAllInstanceMetadonnee
        'Cette méthode supprime toutes les instances de métadonnées applique à un dossier parent (directement ou par propagation).
        Dim sqlDelete As String = "DELETE FROM " & TABLE_METADATAINSTANCE & " WHERE idObjetProprietaire =:idObjetProprietaire"

        Dim objCommand As OracleCommand = Nothing

        Try
            'l'objet commande
            objCommand = OracleCommon.CreateOracleTextCommand(sqlDelete, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objProprietaireID)
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllInstanceMetadonnee'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllInstanceMetadonnee") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same deletion, run against wofl_taskmodel_instancemeta only.
    ''' </summary>
    Public Overloads Sub DeleteAllInstanceMetadonneeTaskModel(ByVal objProprietaireID As Int64) Implements IMetadataInstanceDAL.DeleteAllInstanceMetadonneeTaskModel
        'Cette méthode supprime toutes les instances de métadonnées applique à un dossier parent (directement ou par propagation).
        Dim sqlDelete As String = "DELETE FROM " & TABLE_METADATAINSTANCE_TASKMODEL & " WHERE idObjetProprietaire =:idObjetProprietaire"

        Dim objCommand As OracleCommand = Nothing

        Try
            'l'objet commande
            objCommand = OracleCommon.CreateOracleTextCommand(sqlDelete, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objProprietaireID)
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllInstanceMetadonneeTaskModel'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllInstanceMetadonneeTaskModel") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the regular instances owned by objParentID whose model is still active and, when
    ''' objType is given, applies to that object type. objType = 0 skips the type filter, and a type
    ''' with no matching Case adds no filter either. Example: objType Fichier drops an instance
    ''' whose model has applyto_file set to false.
    ''' </summary>
    Public Function GetInstanceMetadonneeListFromParent(ByVal objParentID As Int64, ByVal objType As GEDObjetTypes) As InstanceMetadonneeList Implements IMetadataInstanceDAL.GetInstanceMetadonneeListFromParent

        Dim objListeInstanceMetadonnee As InstanceMetadonneeList = New InstanceMetadonneeList

        Dim sqlSelect As String = "SELECT I.id, I.idObjetProprietaire, I.titre, I.valeure, I.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE & " I INNER JOIN " & TABLE_METADATAMODEL & " M ON I.idModeleMetadonnee = M.id WHERE idObjetProprietaire = :idObjetProprietaire"

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        If objType <> 0 Then 'tous les modeles de metadonnees
            Dim sqlFiltreTypeObj As String = String.Empty

            'Filtrer sur les modeles applicables à l'objet qui appel cette fonction
            Select Case objType
                Case GEDObjetTypes.Dossier
                    sqlFiltreTypeObj = "M.applyto_folder"
                Case GEDObjetTypes.DossierGID
                    sqlFiltreTypeObj = "M.applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    sqlFiltreTypeObj = "M.applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    sqlFiltreTypeObj = "M.applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    sqlFiltreTypeObj = "M.applyto_physdoc"
                Case GEDObjetTypes.URL
                    sqlFiltreTypeObj = "M.applyto_url"
                Case GEDObjetTypes.Email
                    sqlFiltreTypeObj = "M.applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    sqlFiltreTypeObj = "M.applyto_contsummary"
                Case GEDObjetTypes.Task
                    sqlFiltreTypeObj = "M.applyto_task"
                Case GEDObjetTypes.Dossier365
                    sqlFiltreTypeObj = "M.applyto_dos365"
            End Select

            If Not String.IsNullOrEmpty(sqlFiltreTypeObj) Then
                ' The flag column name comes from the fixed Case list and the literal from
                ' GetCharFromBoolean(True), so no caller text is concatenated into the SQL.
                sqlSelect = sqlSelect & " AND " & sqlFiltreTypeObj & " = '" & OracleCommon.GetCharFromBoolean(True) & "'"
            End If
        End If

        ' An instance stays visible while its model's inactive date is NULL or at or after the
        ' database's current Sysdate. Example: an INACTIVEDATE of yesterday hides the instance;
        ' tomorrow keeps it.
        sqlSelect += " AND (M.INACTIVEDATE IS NULL OR M.INACTIVEDATE >= Sysdate) "
        sqlSelect += " order by id"
        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objParentID)

            ' The type and date filters are applied in SQL, so each row read here is already kept.
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                objListeInstanceMetadonnee.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetInstanceMetadonneeListFromParent'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetInstanceMetadonneeListFromParent") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return objListeInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Task-model twin of GetInstanceMetadonneeListFromParent, reading wofl_taskmodel_instancemeta
    ''' with the same type and inactive-date filtering.
    ''' </summary>
    Public Function GetInstanceMetadonneeListTaskModelFromParent(objParentID As Int64, objType As GEDObjetTypes) As InstanceMetadonneeList Implements IMetadataInstanceDAL.GetInstanceMetadonneeListTaskModelFromParent
        Dim objListeInstanceMetadonnee As InstanceMetadonneeList = New InstanceMetadonneeList

        Dim sqlSelect As String = "SELECT ITM.id, ITM.idObjetProprietaire, ITM.titre, ITM.valeure, ITM.idModeleMetadonnee, M.type, M.taille, M.obligatoire, M.editMask, M.uppercase, M.unique_, M.creele, M.inactiveDate, M.multiline FROM " & TABLE_METADATAINSTANCE_TASKMODEL & " ITM INNER JOIN " & TABLE_METADATAMODEL & " M ON ITM.idModeleMetadonnee = M.id WHERE idObjetProprietaire = :idObjetProprietaire"

        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        If objType <> 0 Then 'tous les modeles de metadonnees
            Dim sqlFiltreTypeObj As String = String.Empty

            'Filtrer sur les modeles applicables à l'objet qui appel cette fonction
            Select Case objType
                Case GEDObjetTypes.Dossier
                    sqlFiltreTypeObj = "M.applyto_folder"
                Case GEDObjetTypes.DossierGID
                    sqlFiltreTypeObj = "M.applyto_imdfolder"
                Case GEDObjetTypes.Fichier
                    sqlFiltreTypeObj = "M.applyto_file"
                Case GEDObjetTypes.DossierPhysique
                    sqlFiltreTypeObj = "M.applyto_physdoss"
                Case GEDObjetTypes.DocumentPhysique
                    sqlFiltreTypeObj = "M.applyto_physdoc"
                Case GEDObjetTypes.URL
                    sqlFiltreTypeObj = "M.applyto_url"
                Case GEDObjetTypes.Email
                    sqlFiltreTypeObj = "M.applyto_email"
                Case GEDObjetTypes.ContenuSommaire
                    sqlFiltreTypeObj = "M.applyto_contsummary"
                Case GEDObjetTypes.Task
                    sqlFiltreTypeObj = "M.applyto_task"
                Case GEDObjetTypes.Dossier365
                    sqlFiltreTypeObj = "M.applyto_dos365"
            End Select

            If Not String.IsNullOrEmpty(sqlFiltreTypeObj) Then
                sqlSelect = sqlSelect & " AND " & sqlFiltreTypeObj & " = '" & OracleCommon.GetCharFromBoolean(True) & "'"
            End If
        End If

        sqlSelect += " AND (M.INACTIVEDATE IS NULL OR M.INACTIVEDATE >= Sysdate) "
        sqlSelect += " order by id"
        Try

            objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "idObjetProprietaire", OracleDbType.Int64, objParentID)

            objReader = objCommand.ExecuteReader()
            While objReader.Read
                objListeInstanceMetadonnee.Add(CreateInstanceMetadonneeFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetInstanceMetadonneeListTaskModelFromParent'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetInstanceMetadonneeListTaskModelFromParent") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing Then
                If objReader.IsClosed = False Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
        Return objListeInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Returns True when at least one regular instance of model idModele holds exactly Valeur.
    ''' idModele arrives as text and goes through CInt, so non-numeric or out-of-range text throws
    ''' before any query runs. There is no Try, so database errors reach the caller unwrapped and
    ''' unlogged.
    ''' </summary>
    Public Overloads Function FindInstanceMetadonne(ByVal idModele As String, ByVal Valeur As String) As Boolean Implements IMetadataInstanceDAL.FindInstanceMetadonne
        Dim ret As Long
        Const sqlSelect As String = "Select COUNT(*) as compte FROM GED_INSTANCEMETADONNEE WHERE IDModeleMetadonnee = :idModeleMetadonnee AND VALEURE = :valeur"
        Dim objCommand As OracleCommand
        objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
        Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "idModeleMetadonnee", OracleDbType.Int64, CInt(idModele))
        OracleCommon.AddParamToCommand(objCommand, "Valeur", OracleDbType.Varchar2, Valeur)
        ' COUNT(*) always returns one row, so ExecuteScalar yields a number even when nothing
        ' matches; 0 gives False.
        ret = CLng(objCommand.ExecuteScalar)
        If Not objCommand Is Nothing Then
            objCommand.Dispose()
        End If

        If ret > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when the owner already has at least one regular instance with this exact title.
    ''' PropagateInstanceMetadonneeToFolders uses it to choose between inserting a copy and updating
    ''' existing ones. There is no Try, so errors propagate unwrapped.
    ''' </summary>
    Public Overloads Function FindDoublonMeta(ByVal IdObjetProprietaire As Int64, ByVal Titre As String) As Boolean Implements IMetadataInstanceDAL.FindDoublonMeta
        Dim ret As Long

        Const sqlSelect As String = "Select COUNT(*) as compte FROM GED_INSTANCEMETADONNEE WHERE IdObjetProprietaire = :IdObjetProprietaire AND TITRE = :Titre"
        Dim objCommand As OracleCommand
        objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
        Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "IdObjetProprietaire", OracleDbType.Int64, IdObjetProprietaire)
        OracleCommon.AddParamToCommand(objCommand, "Titre", OracleDbType.Varchar2, Titre)
        ' Any count of 1 or more counts as a duplicate; 0 means the title is free on that owner.
        ret = CLng(objCommand.ExecuteScalar)
        If Not objCommand Is Nothing Then
            objCommand.Dispose()
        End If

        If ret > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns full copies of the owner's regular instances with this title, each reloaded through
    ''' FetchInstanceMetadonnee while the ID reader is open. The Try has only a Finally, so errors
    ''' reach the caller unwrapped and unlogged, after the reader and command are released.
    ''' </summary>
    Public Overloads Function FindDoublonMetaList(ByVal IdObjetProprietaire As Int64, ByVal Titre As String) As InstanceMetadonneeList Implements IMetadataInstanceDAL.FindDoublonMetaList
        Dim ListeInstanceMetadonnee As InstanceMetadonneeList
        Const sqlSelect As String = "Select id FROM GED_INSTANCEMETADONNEE WHERE IdObjetProprietaire = :IdObjetProprietaire AND TITRE = :Titre"
        Dim objCommand As OracleCommand
        Dim objReader As OracleDataReader = Nothing
        ListeInstanceMetadonnee = New InstanceMetadonneeList
        objCommand = OracleCommon.CreateOracleTextCommand(sqlSelect, DataSourceConnection)
        Session.BindToTransaction(objCommand)
        OracleCommon.AddParamToCommand(objCommand, "IdObjetProprietaire", OracleDbType.Int64, IdObjetProprietaire)
        OracleCommon.AddParamToCommand(objCommand, "Titre", OracleDbType.Varchar2, Titre)
        Try
        ' One FetchInstanceMetadonnee query runs per matching ID; an ID it cannot load aborts the
        ' whole list with its DALException.
        objReader = objCommand.ExecuteReader()
        While objReader.Read
            Dim instance As InstanceMetadonnee = FetchInstanceMetadonnee(objReader.GetInt64(0))
            If Not instance Is Nothing Then
                ListeInstanceMetadonnee.Add(instance)
            End If
        End While
        Finally
        If (objReader IsNot Nothing) AndAlso (objReader.IsClosed = False) Then
            objReader.Close()
            objReader.Dispose()
        End If

        If Not objCommand Is Nothing Then
            objCommand.Dispose()
        End If
        End Try

        Return ListeInstanceMetadonnee
    End Function

    ''' <summary>
    ''' Returns False when typeObj is one of the seven types tested here and the instance's model
    ''' does not apply to it. Any other type, including Task or Dossier365, returns True. Example:
    ''' Fichier with ApplyToFile False gives False, and Dossier with ApplyToFolder True gives True.
    ''' If ModelMetadata is Nothing, any of the seven tested types throws.
    ''' </summary>
    Public Overloads Function typeValidation(ByVal newInstanceMetadonnée As InstanceMetadonnee, ByVal typeObj As GEDObjetTypes) As Boolean

        Dim m_objModele As ModeleMetadonnee
        m_objModele = newInstanceMetadonnée.ModelMetadata
        ' AndAlso and OrElse short-circuit, so only the flag that matches typeObj is read.
        If (typeObj = GEDObjetTypes.Dossier AndAlso Not m_objModele.ApplyToFolder) OrElse (typeObj = GEDObjetTypes.DossierGID AndAlso Not m_objModele.ApplyToImdFolder) OrElse (typeObj = GEDObjetTypes.Fichier AndAlso Not m_objModele.ApplyToFile) OrElse (typeObj = GEDObjetTypes.DossierPhysique AndAlso Not m_objModele.ApplyToPhysDoss) OrElse (typeObj = GEDObjetTypes.DocumentPhysique AndAlso Not m_objModele.ApplyToPhysDoc) OrElse (typeObj = GEDObjetTypes.URL AndAlso Not m_objModele.ApplyToUrl) OrElse (typeObj = GEDObjetTypes.Email AndAlso Not m_objModele.ApplyToEmail) Then
            Return False
        Else
            m_objModele = Nothing
            Return True
        End If
    End Function
    ''' <summary>
    ''' Trims Nom on the caller's object as a side effect, then rejects an empty name or one
    ''' containing any of , ; : " % * ? [ ] ' = ( ) or an inner space. Example: "  Numero " becomes
    ''' "Numero" and passes, while "No client" and "Code(1)" fail. A Nothing name trims to an empty
    ''' string and fails.
    ''' </summary>
    Private Function IsValid(ByVal objInstanceMetadonnee As InstanceMetadonnee) As Boolean
        objInstanceMetadonnee.Nom = Trim(objInstanceMetadonnee.Nom)

        Select Case objInstanceMetadonnee.Nom
            Case ""
                Return False
            Case Else
                If objInstanceMetadonnee.Nom.Contains(",") _
                    OrElse objInstanceMetadonnee.Nom.Contains(";") _
                    OrElse objInstanceMetadonnee.Nom.Contains(":") _
                    OrElse objInstanceMetadonnee.Nom.Contains("""") _
                    OrElse objInstanceMetadonnee.Nom.Contains("%") _
                    OrElse objInstanceMetadonnee.Nom.Contains("*") _
                    OrElse objInstanceMetadonnee.Nom.Contains("?") _
                    OrElse objInstanceMetadonnee.Nom.Contains("[") _
                    OrElse objInstanceMetadonnee.Nom.Contains("]") _
                    OrElse objInstanceMetadonnee.Nom.Contains("'") _
                    OrElse objInstanceMetadonnee.Nom.Contains("=") _
                    OrElse objInstanceMetadonnee.Nom.Contains("(") _
                    OrElse objInstanceMetadonnee.Nom.Contains(")") _
                    OrElse objInstanceMetadonnee.Nom.Contains(" ") Then
                    Return False
                Else
                    Return True
                End If
        End Select


    End Function

    ''' <summary>
    ''' Maps the current row of any of the joined fetches into a new InstanceMetadonnee, reading by
    ''' position: 0 id, 1 owner, 2 title, 3 value, 4 model ID, then model columns 5 to 13. Columns
    ''' 0, 1, 5 and 6 are read without a NULL check, so they must be non-null. Text goes through
    ''' BaseDAL.EncodeString, and character flags through SetBooleanFromChar.
    ''' </summary>
    Private Function CreateInstanceMetadonneeFromDataReader(ByRef objReader As OracleDataReader) As InstanceMetadonnee
        Dim objInstanceMetadonnee As InstanceMetadonnee = New InstanceMetadonnee
        With objReader
            objInstanceMetadonnee.ID = .GetInt64(0)
            ' OriginalID starts equal to ID.
            objInstanceMetadonnee.OriginalID = .GetInt64(0)
            objInstanceMetadonnee.IdObjetProprietaire = .GetInt64(1)
            If Not .IsDBNull(2) Then
                objInstanceMetadonnee.Nom = BaseDAL.EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                objInstanceMetadonnee.Valeur = BaseDAL.EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                objInstanceMetadonnee.IDModeleMetadonnee = .GetInt64(4)
            End If
            ' Type and Taille come from the model table (M.type, M.taille), not from the
            ' instance's own type column written by the save methods.
            objInstanceMetadonnee.Type = CType(Convert.ToInt32(.GetDecimal(5)), MetadataTypes)
            objInstanceMetadonnee.Taille = Convert.ToInt32(.GetDecimal(6))
            If Not .IsDBNull(7) Then
                objInstanceMetadonnee.Obligatoire = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(objReader.GetString(7)))
            End If
            If Not .IsDBNull(8) Then
                objInstanceMetadonnee.EditMask = BaseDAL.EncodeString(.GetString(8))
            End If
            If Not .IsDBNull(9) Then
                objInstanceMetadonnee.UpperCase = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(9)))
            End If
            If Not .IsDBNull(10) Then
                objInstanceMetadonnee.Unique = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(10)))
            End If
            If Not .IsDBNull(11) Then
                ' Creation and inactive dates come from the model row. They are left at the
                ' object's defaults when NULL.
                objInstanceMetadonnee.CreerLe = .GetDateTime(11)
            End If
            If Not .IsDBNull(12) Then
                objInstanceMetadonnee.InactiveDate = .GetDateTime(12)
            End If
            If Not .IsDBNull(13) Then
                objInstanceMetadonnee.MultiLine = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(13)))
            End If

            ' Garder la valeur actuelle de l'instance pour la fonction de mise a jour
            objInstanceMetadonnee.ValeurOriginale = objInstanceMetadonnee.Valeur
        End With
        Return objInstanceMetadonnee
    End Function

#End Region

End Class
