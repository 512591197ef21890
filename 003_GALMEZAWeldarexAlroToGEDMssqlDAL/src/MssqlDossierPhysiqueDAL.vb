Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Data access for physical folder records. Each row of Sygid_DossierPhysique shares its key with a
''' row of the objet table, which the inherited SaveObjet, UpdateObjet, DeleteObjet and FetchObjet
''' methods handle, so writes touch both tables and reads can merge in the base object data. Every
''' command runs on the session's connection and joins its current transaction.
''' </summary>
Public Class MssqlDossierPhysiqueDAL : Inherits MssqlObjetDAL : Implements IDossierPhysiqueDAL
    ''' <summary>
    ''' Format template: {0} receives the operation name, and each catch block appends the caught
    ''' exception's message after the colon, so the DALException carries both.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order is fixed by the ordinal reads in CreateDossierPhysiqueFromDataReader (0 =
    ''' id through 7 = REPETITIF). Adding or moving a column means updating that mapper in step.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPHYSIQUE As String = "SELECT IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF FROM SYGID_DOSSIERPHYSIQUE"
    ''' <summary>
    ''' Same eight columns in the same order as SQLFETCHDOSSIERPHYSIQUE, so one row mapper serves
    ''' both. It is joined to objet so callers can filter on objet columns such as idParent, type
    ''' and SUPPRIME. The trailing space lets a WHERE clause be appended directly.
    ''' </summary>
    Private Const SQLFETCHDOSSIERLISTE As String = "SELECT IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF FROM objet INNER JOIN Sygid_DossierPhysique ON objet.id = Sygid_dossierphysique.idDossierPhysique "

    ''' <summary>
    ''' Shared by all instances; every failure path logs here before wrapping or rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Reads the folder row only. When loadAllInfos is True, the mapper also calls FetchObjet to
    ''' fill the inherited object fields. A missing id raises RecordInexistantException rather than
    ''' returning Nothing.
    ''' </summary>
    Public Function GetDossierPhysique(ByVal id As Long, ByVal loadAllInfos As Boolean) As DossierPhysique Implements IDossierPhysiqueDAL.GetDossierPhysique
        Dim objReader As SqlDataReader = Nothing
        Dim objLst As New DossierPhysiqueList()
        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        ' Binding to the session transaction lets this read see uncommitted rows written earlier
        ' in the same unit of work, such as a folder just inserted by InsertDossierPhysique.
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = SQLFETCHDOSSIERPHYSIQUE & " WHERE IdDossierPhysique = @IdDossierPhysique"
        MssqlCommun.AddParamToCommand(objCommand, "IdDossierPhysique", SqlDbType.BigInt, id)


        Try
            ' SingleRow is only a hint; if several rows matched, just the first is read.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                Return CreateDossierPhysiqueFromDataReader(objReader, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier physique ID #" & id)
            End If
        Catch pgEx As RecordInexistantException
            ' Rethrown unchanged so callers can tell "not found" apart from a data source failure,
            ' which the next handler logs and wraps in DALException.
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier") & ex.Message, ex)
        Finally
            ' Runs on every exit path, including the Return inside Try, so the command and reader
            ' are released after the object has been mapped.
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts in two steps: SaveObjet writes the base object row, then the folder row is inserted
    ''' under the same ID. If no transaction is open, the method opens one and owns it, committing
    ''' on success and rolling back on any error so neither row is left alone. Inside a caller's
    ''' transaction, commit and rollback are left to the caller.
    ''' </summary>
    Public Function InsertDossierPhysique(ByVal newDossierPhysique As DossierPhysique) As DossierPhysique Implements IDossierPhysiqueDAL.InsertDossierPhysique
        Dim isInTransaction As Boolean
        Dim objCommand As SqlCommand = Nothing

        ' isInTransaction is True only when this method started the transaction itself; it means
        ' "owns the transaction", not "was already in one".
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With newDossierPhysique
                ' Runs before the folder insert, which reads .ID afterwards for the
                ' IDDOSSIERPHYSIQUE key. It shares the same transaction, so a failed folder insert
                ' also undoes this save when the method owns the transaction.
                Me.SaveObjet(newDossierPhysique)
                objCommand = New SqlCommand()
                objCommand.CommandType = CommandType.Text
                objCommand.Connection = DataSourceConnection
                Session.BindToTransaction(objCommand)
                objCommand.CommandText = "INSERT INTO Sygid_DossierPhysique " & _
                                   "(IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, " & _
                                   "ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF) " & _
                                   "VALUES (@IdDossierPhysique, @Volume, @DateOuverture, @DateFermeture, " & _
                                           "@AnneeFinanciere, @NbreEtiquette, @NbreChemise, @Repetitif)"

                MssqlCommun.AddParamToCommand(objCommand, "IdDossierPhysique", SqlDbType.BigInt, .ID)
                MssqlCommun.AddParamToCommand(objCommand, "Volume", SqlDbType.Int, .Volume)

                ' Date.MinValue marks "not set" for the non-nullable Date property and is stored
                ' as NULL. Year 1 would also fall outside the SQL Server DATETIME range, which
                ' starts in 1753.
                If DateTime.Compare(.DateOuverture, Date.MinValue) = 0 Then
                    MssqlCommun.AddParamToCommand(objCommand, "DateOuverture", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "DateOuverture", SqlDbType.DateTime, .DateOuverture)
                End If

                ' Same rule for the closing date: MinValue becomes NULL, and any other value is
                ' stored as is.
                If DateTime.Compare(.DateFermeture, Date.MinValue) = 0 Then
                    MssqlCommun.AddParamToCommand(objCommand, "DateFermeture", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "DateFermeture", SqlDbType.DateTime, .DateFermeture)
                End If

                ' Only Nothing becomes NULL; any string instance is sent as given.
                If .AnneeFinanciere Is Nothing Then
                    MssqlCommun.AddParamToCommand(objCommand, "AnneeFinanciere", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "AnneeFinanciere", SqlDbType.VarChar, .AnneeFinanciere)
                End If


                MssqlCommun.AddParamToCommand(objCommand, "NbreEtiquette", SqlDbType.Int, .NbrEtiquette)
                MssqlCommun.AddParamToCommand(objCommand, "NbreChemise", SqlDbType.Int, .NbrChemise)
                ' Repetitif is a single character sent as SQL char.
                MssqlCommun.AddParamToCommand(objCommand, "Repetitif", SqlDbType.Char, .Repetitif)
            End With

            objCommand.ExecuteNonQuery()

            ' Commits only when this method opened the transaction.
            If isInTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            ' Rolling back here undoes both the object row and the folder row. The original
            ' exception is kept as the InnerException of the DALException.
            If isInTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'Insert DossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDossierPhysique") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try
        ' Returns the same instance that was passed in.
        Return newDossierPhysique
    End Function

    ''' <summary>
    ''' Updates the base object through UpdateObjet, then rewrites every folder column of the row
    ''' whose key equals .ID, with the same transaction ownership rule as InsertDossierPhysique. The
    ''' row count from ExecuteNonQuery is not checked, so a key that matches no row completes
    ''' without error.
    ''' </summary>
    Public Sub UpdateDossierPhysique(ByVal objDossierPhysique As DossierPhysique) Implements IDossierPhysiqueDAL.UpdateDossierPhysique
        Dim objCommand As SqlCommand = Nothing
        Dim isInTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With objDossierPhysique
                ' The object row is updated first, inside the same transaction as the folder
                ' update below.
                Me.UpdateObjet(objDossierPhysique, True, True)

                objCommand = New SqlCommand()
                objCommand.CommandType = CommandType.Text
                objCommand.Connection = DataSourceConnection
                Session.BindToTransaction(objCommand)
                objCommand.CommandText = "UPDATE Sygid_DossierPhysique SET " & _
                                    "VOLUME = @Volume, " & _
                                    "DATEOUVERTURE = @DateOuverture, " & _
                                    "DATEFERMETURE = @DateFermeture, " & _
                                    "ANNEEFINANCIERE = @AnneeFinanciere, " & _
                                    "NBREETIQUETTE = @NbreEtiquette, " & _
                                    "NBRECHEMISE = @NbreChemise, " & _
                                    "REPETITIF = @Repetitif " & _
                                "WHERE IDDOSSIERPHYSIQUE = @IdDossierPhysique"

                MssqlCommun.AddParamToCommand(objCommand, "Volume", SqlDbType.Int, .Volume)
                ' Same MinValue-to-NULL rule as in InsertDossierPhysique.
                If DateTime.Compare(.DateOuverture, Date.MinValue) = 0 Then
                    MssqlCommun.AddParamToCommand(objCommand, "DateOuverture", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "DateOuverture", SqlDbType.DateTime, .DateOuverture)
                End If

                If DateTime.Compare(.DateFermeture, Date.MinValue) = 0 Then
                    MssqlCommun.AddParamToCommand(objCommand, "DateFermeture", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "DateFermeture", SqlDbType.DateTime, .DateFermeture)
                End If

                If .AnneeFinanciere Is Nothing Then
                    MssqlCommun.AddParamToCommand(objCommand, "AnneeFinanciere", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "AnneeFinanciere", SqlDbType.VarChar, .AnneeFinanciere)
                End If

                MssqlCommun.AddParamToCommand(objCommand, "NbreEtiquette", SqlDbType.Int, .NbrEtiquette)
                MssqlCommun.AddParamToCommand(objCommand, "NbreChemise", SqlDbType.Int, .NbrChemise)
                MssqlCommun.AddParamToCommand(objCommand, "Repetitif", SqlDbType.Char, .Repetitif)

                ' The key is added last to match the WHERE clause; SqlClient binds parameters by
                ' name, so their order does not affect the SQL.
                MssqlCommun.AddParamToCommand(objCommand, "IdDossierPhysique", SqlDbType.BigInt, .ID)
            End With

            objCommand.ExecuteNonQuery()

            If isInTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            If isInTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDossierPhysique") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates entirely to the inherited DeleteObjet. Unlike DeleteDossierPhysiquePermanently, it
    ''' removes no circulation or reference rows and opens no transaction of its own.
    ''' </summary>
    Public Sub DeleteDossierPhysique(ByVal obj As GEDObjet) Implements IDossierPhysiqueDAL.DeleteDossierPhysique
        Try
            Me.DeleteObjet(obj)
        Catch alfEx As DALException
            ' A DALException from the base passes through unwrapped to avoid a double wrap;
            ' anything else is logged and wrapped.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPhysique") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes in dependency order: the folder's circulation records, then one object reference,
    ''' then the object itself, then an event log entry. When no transaction is open, all steps run
    ''' in one transaction owned by this method, so a failure at any step rolls back the earlier
    ''' ones.
    ''' </summary>
    Public Sub DeleteDossierPhysiquePermanently(ByVal obj As GEDObjet) Implements IDossierPhysiqueDAL.DeleteDossierPhysiquePermanently
        Dim isInTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            isInTransaction = True
            Session.BeginTransaction()
        End If
        Try
            Dim contexteCirculation = New CirculationContexte()
            ' The circulation DAL is obtained from the factory with this same session, so its
            ' deletes join the current transaction.
            contexteCirculation.Init(DirectCast(GEDEntite.DALFactory.GetDAL(Me.Session, "DossierPhysiqueCirculation"), ICirculationDAL))
            Dim listCirculation As List(Of Circulation) = contexteCirculation.ObtenirListCirculationBy(obj.ID)
            ' Each circulation is deleted by its own id, one call per record; an empty list skips
            ' the loop.
            For Each uneCirculation As Circulation In listCirculation
                contexteCirculation.SupprimerUneCirculationId(uneCirculation.Id)
            Next
            ' Looks up references in which this object appears through GetObjetRefObjet1, queried
            ' by obj.ID.
            Dim listeObjetRef As GED.ObjetRefList = GED.ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)

            ' Only the first reference in the list is deleted; any further entries remain.
            If listeObjetRef IsNot Nothing And listeObjetRef.Count > 0 Then
                Dim objref = listeObjetRef(0)
                If objref IsNot Nothing Then
                    objref.Delete(Me.Session)
                End If
            End If
            ' Runs after the dependent rows above are gone.
            Me.DeleteObjetPermanently(obj)

            ' The event is logged before the commit. If logging throws, the whole deletion is
            ' rolled back with it when this method owns the transaction.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GEDEntiteTypes.GEDObjet, obj.Titre, Me.Session)

            If isInTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            If isInTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPhysiquePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPhysiquePermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the inherited RestoreObjet. Every error, including a DALException from the
    ''' base, is logged and wrapped again.
    ''' </summary>
    Public Sub RestoreDossierPhysique(ByVal obj As GEDObjet) Implements IDossierPhysiqueDAL.RestoreDossierPhysique
        Try
            Me.RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDossierPhysique") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the current reader row by column ordinal, following the column order of both SELECT
    ''' constants. A NULL column leaves the property at its default value. ID is copied from
    ''' IdDossierPhysique, so a NULL id gives 0 for both.
    ''' </summary>
    Private Function CreateDossierPhysiqueFromDataReader(ByRef objReader As SqlDataReader,
                                                  ByVal loadAllInfos As Boolean) As DossierPhysique

        Dim objDossierPhysique As New DossierPhysique()
        With objReader
            If Not .IsDBNull(0) Then objDossierPhysique.IdDossierPhysique = .GetInt64(0)

            objDossierPhysique.ID = objDossierPhysique.IdDossierPhysique

            ' Counts are read as Decimal and narrowed with CType, which rounds half to even; for
            ' example, 2.5 becomes 2 and 3.5 becomes 4. GetDecimal throws if the column is not a
            ' decimal type.
            If Not .IsDBNull(1) Then objDossierPhysique.Volume = CType(.GetDecimal(1), Long)
            If Not .IsDBNull(2) Then objDossierPhysique.DateOuverture = .GetDateTime(2)
            If Not .IsDBNull(3) Then objDossierPhysique.DateFermeture = .GetDateTime(3)
            ' Text columns pass through BaseDAL.EncodeString before assignment.
            If Not .IsDBNull(4) Then objDossierPhysique.AnneeFinanciere = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objDossierPhysique.NbrEtiquette = CType(.GetDecimal(5), Integer)
            If Not .IsDBNull(6) Then objDossierPhysique.NbrChemise = CType(.GetDecimal(6), Integer)
            ' CChar keeps only the first character of the encoded string.
            If Not .IsDBNull(7) Then objDossierPhysique.Repetitif = CChar(BaseDAL.EncodeString(.GetString(7)))

        End With
        ' Costs one extra inherited FetchObjet call per mapped row. The list methods always pass
        ' True here.
        If loadAllInfos Then
            Me.FetchObjet(objDossierPhysique)
        End If
        Return objDossierPhysique
    End Function

    ''' <summary>
    ''' Lists the non-deleted children of idParent whose objet.type is 8. Each row is mapped with
    ''' loadAllInfos True. The list is sorted by "titre" ascending, and no match gives an empty
    ''' list.
    ''' </summary>
    Public Function GetDossierPhysiqueListe(ByVal idParent As Long) As DossierPhysiqueList Implements IDossierPhysiqueDAL.GetDossierPhysiqueListe
        Dim objLst As New DossierPhysiqueList()
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = SQLFETCHDOSSIERLISTE & " WHERE objet.idParent = @IdParent AND objet.type = 8 AND SUPPRIME = 'N'"
        MssqlCommun.AddParamToCommand(objCommand, "IdParent", SqlDbType.BigInt, idParent)

        Try
            objReader = objCommand.ExecuteReader
            While objReader.Read()
                objLst.Add(CreateDossierPhysiqueFromDataReader(objReader, True))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListe") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        ' Sorting is done on the in-memory list after the reader and command have been released.
        objLst.SortList("titre", ListSortDirection.Ascending)
        Return objLst
    End Function

    ''' <summary>
    ''' Returns only the ids of non-deleted children of type 7, in whatever order the database
    ''' returns them, since there is no ORDER BY and no sort.
    ''' </summary>
    Public Function GetObjetEnfantPhysiqueListe(ByVal idParent As Long) As List(Of Long) Implements IDossierPhysiqueDAL.GetObjetEnfantPhysiqueListe
        Dim objLst As New List(Of Long)
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = "SELECT id from objet WHERE objet.idParent = @IdParent AND objet.type in (7) AND SUPPRIME = 'N'"
        MssqlCommun.AddParamToCommand(objCommand, "IdParent", SqlDbType.BigInt, idParent)

        Try
            objReader = objCommand.ExecuteReader
            While objReader.Read()
                ' GetInt64 requires the id column to be bigint.
                objLst.Add(objReader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetEnfantPhysiqueListe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetEnfantPhysiqueListe") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        Return objLst
    End Function
    ''' <summary>
    ''' The CType cast throws InvalidCastException if the session holds a connection that is not a
    ''' SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property


    ''' <summary>
    ''' Works like GetDossierPhysiqueListe, but the caller supplies the whole condition text,
    ''' appended verbatim after " WHERE ". It may reference columns of both objet and
    ''' Sygid_DossierPhysique. No deleted-flag or type filter is added, and the method is not part
    ''' of IDossierPhysiqueDAL.
    ''' </summary>
    Public Function GetListeDossiers(sqlWhere As String) As DossierPhysiqueList
        Dim objLst As New DossierPhysiqueList()
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = SQLFETCHDOSSIERLISTE & " WHERE " & sqlWhere


        Try
            objReader = objCommand.ExecuteReader
            While objReader.Read()
                objLst.Add(CreateDossierPhysiqueFromDataReader(objReader, True))
            End While
        Catch ex As Exception
            ' Errors are logged and wrapped under the name GetDossierPhysiqueListe, the same as in
            ' that method.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListe") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then objCommand.Dispose()
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
        End Try

        objLst.SortList("titre", ListSortDirection.Ascending)
        Return objLst
    End Function
End Class
