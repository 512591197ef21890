' Loads, inserts, updates and deletes rows of GED_TAXONOMIETITRE, mapping each to a TaxonomieTitre
' with its name, creation and modification stamps and a JSON text value. The read methods share
' CreateTaxonomieTitreFromDataReader, which depends on the column order of their SELECT lists. The
' write methods ask the object to refresh its own stamps before binding them. Errors are logged
' and rethrown as DALException, a missing id is reported as RecordInexistantException, and only
' the delete opens a transaction itself, when the session has none open.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Text
Imports OracleDataAccessConnection = Oracle.DataAccess.Client.OracleConnection
Imports OracleDataAccessCommand = Oracle.DataAccess.Client.OracleCommand

Public Class OracleTaxonomieTitreDAL
    Inherits BaseDAL
    Implements ITaxonomieTitreDAL

#Region " Constantes "
    ''' <summary>
    ''' {0} receives the method name; each catch block appends the caught exception's message after
    ''' the formatted text.
    ''' </summary>
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order is the order CreateTaxonomieTitreFromDataReader reads by index, from 0 for
    ''' id to 6 for jsonvalue.
    ''' </summary>
    Const SQLFETCHTAXONOMIETITRE As String = "SELECT id, nom, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_TAXONOMIETITRE"
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Shared by all instances; every catch block logs here before rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Casts the session's connection to the Oracle.DataAccess type; the cast throws if the session
    ''' holds a connection of another type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleDataAccessConnection
        Get
            Return CType(Session.Connection, OracleDataAccessConnection)
        End Get
    End Property
#End Region

#Region " Fonctions "

    ''' <summary>
    ''' Charge toutes les taxonomies de titre
    ''' </summary>
    ''' <returns>Collection d'objets TaxonomieTitre</returns>
    ''' <remarks></remarks>
    Public Function FetchTaxonomieTitreList() As SortableBindingList(Of TaxonomieTitre) Implements ITaxonomieTitreDAL.FetchTaxonomieTitreList

        ' An empty table gives an empty list, not Nothing.
        Dim taxs As New SortableBindingList(Of TaxonomieTitre)
        Dim dataReader As OracleDataReader = Nothing
        Dim command As OracleDataAccessCommand = Nothing

        Try
            command = CreateOracleTextCommand(SQLFETCHTAXONOMIETITRE, DataSourceConnection)
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                taxs.Add(CreateTaxonomieTitreFromDataReader(dataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitreList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaxonomieTitreList") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then dataReader.Close()

        End Try

        Return taxs
    End Function
    ''' <summary>
    ''' Charge un objet TaxonomieTitre selon son id
    ''' </summary>
    ''' <param name="taxId">identifiant unique du objet</param>
    ''' <returns>En cas de succes un objet TaxonomieTitre, en cas d'insucces une exption</returns>
    ''' <remarks></remarks>
    Public Function FetchTaxonomieTitre(taxId As Long) As TaxonomieTitre Implements ITaxonomieTitreDAL.FetchTaxonomieTitre

        ' Replaced by the row that is read; with no row the method throws, so this empty instance
        ' is never returned.
        Dim tax As New TaxonomieTitre
        ' Same column list as SQLFETCHTAXONOMIETITRE, so the shared reader mapping applies to it.
        Dim request As New StringBuilder("SELECT id, nom, creele, creepar, modifiele, modifiepar, jsonvalue ")
        request.Append("FROM GED_TAXONOMIETITRE WHERE id = :taxId")

        Dim command As OracleDataAccessCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing

        Try
            command = CreateOracleTextCommand(request.ToString, DataSourceConnection)
            Session.BindToTransaction(command)
            AddParamToCommand(command, "taxId", OracleDbType.Int64, taxId)

            dataReader = command.ExecuteReader()
            If dataReader.Read() Then
                tax = CreateTaxonomieTitreFromDataReader(dataReader)
            Else
                ' An unknown id is an error here, not a Nothing result, so callers must expect
                ' RecordInexistantException.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & taxId)
            End If

        Catch exRINE As RecordInexistantException
            ' Caught before the general Exception block so that a missing record reaches the
            ' caller unlogged and is not wrapped as a DALException.
            Throw
        Catch exDAL As DALException
            ' A DALException is logged and rethrown unchanged so that it is not wrapped a second
            ' time.
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitre'", exDAL)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitre'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchTaxonomieTitre") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then dataReader.Close()

        End Try

        Return tax
    End Function
    ''' <summary>
    ''' Sauvegarde une taxonomie de titre
    ''' </summary>
    ''' <param name="objTax">objet à sauvegardé</param>
    Public Sub SaveTaxonomieTitre(objTax As TaxonomieTitre) Implements ITaxonomieTitreDAL.SaveTaxonomieTitre

        Dim cmd As OracleDataAccessCommand = Nothing

        Try
            With objTax
                ' Id is not in the column list, so its value comes from the database and this
                ' method never writes it back into objTax.
                cmd = CreateOracleTextCommand("INSERT INTO GED_TAXONOMIETITRE " _
                                              + "(nom, " _
                                              + "creele, " _
                                              + "creepar, " _
                                              + "modifiele, " _
                                              + "modifiepar, " _
                                              + "jsonvalue) VALUES " _
                                              + "(:nom, " _
                                              + ":Creele, " _
                                              + ":CreePar, " _
                                              + ":Modifiele, " _
                                              + ":ModifiePar, " _
                                              + ":jsonvalue)", DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "nom", OracleDbType.Varchar2, .Nom)
                ' Called before the stamps are bound, so the parameters carry the values it sets;
                ' adding them above this call would store the previous values.
                .ModifyDateCreeUserProperties()
                AddParamToCommand(cmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
                AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
                AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                AddParamToCommand(cmd, "jsonvalue", OracleDbType.Varchar2, .JsonValue)

                ' Errors such as a constraint violation are wrapped in DALException; no
                ' transaction is opened here, so commit is left to the caller.
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveTaxonomieTitre'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveTaxonomieTitre") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Mettre à jour une taxonomie de titre
    ''' </summary>
    ''' <param name="objTax">objet à mettre à jour</param>
    ''' <remarks></remarks>
    Public Sub UpdateTaxonomieTitre(objTax As TaxonomieTitre) Implements ITaxonomieTitreDAL.UpdateTaxonomieTitre

        Dim cmd As OracleDataAccessCommand = Nothing

        Try
            With objTax
                ' The creation stamps are not in the SET list, so an update leaves CREELE and
                ' CREEPAR as stored.
                cmd = CreateOracleTextCommand("UPDATE GED_TAXONOMIETITRE " _
                                      + "SET nom =:nom, " _
                                      + "MODIFIELE=:Modifiele, " _
                                      + "MODIFIEPAR=:ModifiePar , " _
                                      + "JSONVALUE= :JsonValue WHERE id = :ID", DataSourceConnection)
                Session.BindToTransaction(cmd)

                AddParamToCommand(cmd, "nom", OracleDbType.Varchar2, .Nom)
                AddParamToCommand(cmd, "ID", OracleDbType.Int64, .Id)
                ' Refreshes the modification stamps before they are bound, for the same reason as
                ' in SaveTaxonomieTitre.
                .ModifyDateModifUserProperties()
                AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                AddParamToCommand(cmd, "JsonValue", OracleDbType.Varchar2, .JsonValue)

                ' The affected row count is not checked, so an unknown Id updates nothing and
                ' raises no error.
                cmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaxonomieTitre'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateTaxonomieTitre") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Supprimer une taxonomie de titre
    ''' </summary>
    ''' <param name="taxId">identifiant unique de l'objet</param>
    ''' <remarks></remarks>
    Public Sub DeleteTaxonomieTitre(taxId As Long) Implements ITaxonomieTitreDAL.DeleteTaxonomieTitre
        Dim request As String = "DELETE FROM GED_TAXONOMIETITRE WHERE id = :taxId"
        Dim command As OracleDataAccessCommand = Nothing
        Dim transactionStartedHere As Boolean

        ' When the caller already has a transaction open, the delete joins it and leaves commit or
        ' rollback to the caller; otherwise it wraps the single statement in its own transaction.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            command = CreateOracleTextCommand(request, DataSourceConnection)
            Session.BindToTransaction(command)
            AddParamToCommand(command, "taxId", OracleDbType.Int64, taxId)

            ' An unknown id deletes nothing and is not an error.
            command.ExecuteNonQuery()

            ' The commit sits inside the Try so that a failed commit also reaches the rollback
            ' below.
            If transactionStartedHere Then Session.CommitTransaction()
        Catch ex As Exception
            ' Rolls back only a transaction this method began; a caller's transaction is left for
            ' the caller to undo.
            If transactionStartedHere Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaxonomieTitre'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteTaxonomieTitre") + ex.Message, ex)
        Finally
            If Not command Is Nothing Then command.Dispose()
        End Try

    End Sub
#End Region

#Region " Méthodes Privées "

    ''' <summary>
    ''' Crée un objet TaxonomieTitre à partir de la ligne courante du DataReader
    ''' </summary>
    ''' <param name="objReader">DataReader</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateTaxonomieTitreFromDataReader(ByRef objReader As OracleDataReader) As TaxonomieTitre
        ' Id is read without a null check; any other null column leaves that property at the
        ' object's default.
        Dim tax As New TaxonomieTitre

        With objReader
            tax.Id = .GetInt64(0)

            If Not .IsDBNull(1) Then tax.Nom = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then tax.CreerLe = .GetDateTime(2)
            If Not .IsDBNull(3) Then tax.CreerPar = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then tax.ModifieLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then tax.ModifiePar = EncodeString(.GetString(5))
            ' JsonValue is stored as read, while the other text columns pass through EncodeString.
            If Not .IsDBNull(6) Then tax.JsonValue = .GetString(6)
        End With

        Return tax
    End Function
#End Region

End Class
