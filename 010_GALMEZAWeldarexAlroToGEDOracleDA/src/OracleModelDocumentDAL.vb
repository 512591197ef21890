' Saves, deletes and reads GED_MODEL_DOCUMENT rows on the connection held by the inherited
' Session. Delete and Save open their own transaction only when the session has none, and then
' commit or roll back only that one; reads just bind to whatever transaction is current. Reads
' join OBJET, so a document appears only if its object exists and is not marked SUPPRIME, and that
' object's TITRE is carried into ObjectTitle. Every Get and GetAll overload ends in Get(id) or the
' three-argument GetAll, which map rows through CreateModelFromDataReader by column position.
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Public Class OracleModelDocumentDAL : Inherits BaseDAL : Implements IModelDocumentDAL

    ''' <summary>
    ''' The method name fills {0}, and each caller appends the caught exception's message after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
       "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "


    Private Const SQL_DELETE As String = _
        "DELETE FROM GED_MODEL_DOCUMENT WHERE Id = :Id"

    ''' <summary>
    ''' The statement is wrapped in a PL/SQL block so that "returning id into :Id" can fill the
    ''' output parameter Save adds, giving the generated key back to the caller.
    ''' </summary>
    Private Const SQL_INSERT As String = _
        " DECLARE  BEGIN " & _
        " INSERT INTO GED_MODEL_DOCUMENT (MODELTITLE, IDOBJECT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) " & _
        "  VALUES (:modeltitle, :idobject, :creele, :creepar, :modifiele, :modifiepar) " & _
        "  returning id into :Id; END;"

    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so an update never changes the creation details
    ''' stored by the insert.
    ''' </summary>
    Private Const SQL_UPDATE As String = _
        "UPDATE GED_MODEL_DOCUMENT SET MODELTITLE=:modeltitle, IDOBJECT=:idobject, " & _
        "MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar " & _
        "WHERE Id=:id "

    ''' <summary>
    ''' The inner join drops any document whose OBJET row is missing or has SUPPRIME other than 'N'.
    ''' Callers append a WHERE clause after the join condition. Columns 0 to 7 must keep this order
    ''' for CreateModelFromDataReader.
    ''' </summary>
    Private Const SQL_SELECT As String = _
         "SELECT GED_MODEL_DOCUMENT.ID, " & _
           "GED_MODEL_DOCUMENT.MODELTITLE, " & _
           "GED_MODEL_DOCUMENT.IDOBJECT, " & _
           "GED_MODEL_DOCUMENT.CREELE, " & _
           "GED_MODEL_DOCUMENT.CREEPAR, " & _
           "GED_MODEL_DOCUMENT.MODIFIELE, " & _
           "GED_MODEL_DOCUMENT.MODIFIEPAR, " & _
           "OBJET.TITRE " & _
         "FROM GED_MODEL_DOCUMENT " & _
           "INNER JOIN OBJET ON GED_MODEL_DOCUMENT.IDOBJECT = OBJET.ID " & _
              "AND OBJET.SUPPRIME = 'N'"


    Private Shared m_logger As Logger = LoggingManager.GetLogger()


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  Accès a la connexion active au DataBase
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return Session.Connection
        End Get
    End Property


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de supprimer un modele de document
    ''' </summary>
    ''' <param name="id">l'identifiant </param>
    ''' -----------------------------------------------------------------------------
    Public Function Delete(ByVal id As Long) As Boolean Implements IModelDocumentDAL.Delete
        ' Starts as False, so nothing is committed or rolled back here when a caller's transaction
        ' is already active.
        Dim transactionStartedHere As Boolean
        Dim dataSourceCmd As OracleCommand = Nothing

        ' A transaction is opened only when none is active, and transactionStartedHere then marks that
        ' this call owns it. Commit and rollback below therefore never end a caller's
        ' transaction.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            dataSourceCmd = OracleCommon.CreateOracleTextCommand(SQL_DELETE, Me.DataSourceConnection)
            Session.BindToTransaction(dataSourceCmd)

            OracleCommon.AddParamToCommand(dataSourceCmd, "Id", OracleDbType.Int64, id)

            dataSourceCmd.ExecuteNonQuery()

            If transactionStartedHere Then Session.CommitTransaction()
            ' True is returned whether or not a row matched, because the affected row count is not
            ' checked. A failure throws instead of returning False.
            Delete = True
        Catch ex As Exception
            ' A transaction owned by a caller is left open, so that caller decides whether to roll
            ' it back.
            If transactionStartedHere Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de sauvegarder un modele de documentDAO
    ''' </summary>
    ''' <returns>Sauvegarder l'objet</returns>
    ''' -----------------------------------------------------------------------------
    Public Function Save(ByVal model As ModelDocument) As ModelDocument Implements IModelDocumentDAL.Save
        ' An Id of 0 marks a new document and leads to an INSERT; any other Id updates that row.
        ' For example, Id 0 is inserted and then gets the key returned by Oracle, while Id 42 runs
        ' UPDATE ... WHERE Id = 42.
        Dim transactionStartedHere As Boolean
        Dim dataSourceCmd As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            transactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            With model
                If .Id = 0 Then
                    dataSourceCmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)
                    Session.BindToTransaction(dataSourceCmd)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "modeltitle", OracleDbType.Varchar2, .Title)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "idobject", OracleDbType.Int64, .IDObject)
                    ' This call comes before the audit values are bound, so whatever it assigns to
                    ' the creation and modification properties is what gets inserted.
                    .ModifyDateCreeUserProperties()
                    OracleCommon.AddParamToCommand(dataSourceCmd, "Creele", OracleDbType.Date, .CreerLe)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "CreePar", OracleDbType.Varchar2, .CreerPar)

                    OracleCommon.AddParamToCommand(dataSourceCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

                    ' The output parameter receives the key from the RETURNING clause, and its
                    ' value is parsed into model.Id once the block has executed.
                    Dim p As New OracleParameter(":Id", OracleDbType.Int64)
                    p.Direction = ParameterDirection.Output
                    dataSourceCmd.Parameters.Add(p)

                    dataSourceCmd.ExecuteNonQuery()

                    .Id = Long.Parse(p.Value.ToString())
                Else
                    dataSourceCmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                    Session.BindToTransaction(dataSourceCmd)

                    OracleCommon.AddParamToCommand(dataSourceCmd, "modeltitle", OracleDbType.Varchar2, .Title)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "idobject", OracleDbType.Int64, .IDObject)
                    ' This call comes before ModifieLe and ModifiePar are bound, so the values it
                    ' sets are the ones written by the update.
                    .ModifyDateModifUserProperties()
                    OracleCommon.AddParamToCommand(dataSourceCmd, "Modifiele", OracleDbType.Date, .ModifieLe)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                    OracleCommon.AddParamToCommand(dataSourceCmd, "id", OracleDbType.Int64, .Id)

                    dataSourceCmd.ExecuteNonQuery()
                End If
            End With

            ' The commit covers both the insert and the update branch, and only runs when this
            ' call opened the transaction.
            If transactionStartedHere Then Session.CommitTransaction()
        Catch ex As Exception
            If transactionStartedHere Then Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If dataSourceCmd IsNot Nothing Then dataSourceCmd.Dispose()
        End Try

        Return model
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet d'obtenir un modele de documentDAO
    ''' </summary>
    ''' <param name="id">l'identifiant </param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function [Get](ByVal id As Long) As ModelDocument Implements IModelDocumentDAL.Get
        ' The initial instance is always replaced by the mapped row or discarded by the not-found
        ' exception, so a caller never gets an empty object back.
        Dim obj As New ModelDocument
        Dim sql As String = SQL_SELECT & " WHERE GED_MODEL_DOCUMENT.Id = :id"

        Dim dataReader As OracleDataReader = Nothing
        Dim dataSourceCmd As OracleCommand = Nothing

        Try
            dataSourceCmd = OracleCommon.CreateOracleTextCommand(sql, Me.DataSourceConnection)
            Session.BindToTransaction(dataSourceCmd)

            OracleCommon.AddParamToCommand(dataSourceCmd, "id", OracleDbType.Int64, id)

            dataReader = dataSourceCmd.ExecuteReader()

            If dataReader.Read() Then
                obj = CreateModelFromDataReader(dataReader)
            Else
                ' The exception is raised both when no row has this id and when the row is
                ' filtered out by the OBJET join.
                Throw New RecordInexistantException( _
                   "There is no record in the data source that corresponds to Model ID #" & id)
            End If
        Catch ex As RecordInexistantException
            ' A missing record passes through without being logged or wrapped, so callers can tell
            ' it apart from a data source failure.
            Throw
        Catch ex As DALException
            ' A DALException is logged and rethrown as it is, so it is not wrapped a second time
            ' below.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If dataSourceCmd IsNot Nothing Then dataSourceCmd.Dispose()
        End Try

        Return obj
    End Function


    Public Overloads Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelDocument _
            Implements IModelDocumentDAL.Get

        ' Gives the same result as Get(id) whatever the value of loadAllChild.
        Return [Get](id)
    End Function


    ''' <summary>
    ''' Permet d'obtenir une liste de tous les modeles de document
    ''' </summary>
    ''' <param name="idConvention">l'identifiant d'une convention</param>
    ''' <returns>la liste de modele</returns>
    Public Overloads Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) _
          Implements IModelDocumentDAL.GetAll
        ' Passes Nothing for both search arguments, so only the convention filter remains.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function


    Public Overloads Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ModelDocument) _
           Implements IModelDocumentDAL.GetAll
        ' Gives the same result as GetAll(idConvention) whatever the value of loadAllChild.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function


    ''' <summary>
    ''' Permet d'obtenir une liste de tous les modeles de document
    ''' </summary>
    ''' <param name="typeSearch">le type de recherche</param>
    ''' <param name="textSearch">la valeur de recherche</param>
    ''' <param name="idConvention">l'identifiant d'une convention</param>
    ''' <returns>la liste de modele</returns>
    Public Overloads Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) _
          Implements IModelDocumentDAL.GetAll

        ' Rows are filtered only by OBJET.IDCONVENTION; typeSearch and textSearch are not used in
        ' the query. A convention with no documents, or only documents whose objects are deleted,
        ' yields an empty list.
        Dim list As New SortableBindingList(Of ModelDocument)
        Dim dataReader As OracleDataReader = Nothing
        Dim dataSourceCmd As OracleCommand = Nothing

        Try
            dataSourceCmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT & " WHERE OBJET.IDCONVENTION = :idConvention", Me.DataSourceConnection)

            Session.BindToTransaction(dataSourceCmd)

            OracleCommon.AddParamToCommand(dataSourceCmd, "idConvention", OracleDbType.Int64, idConvention)

            dataReader = dataSourceCmd.ExecuteReader()

            While dataReader.Read()
                list.Add(CreateModelFromDataReader(dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException( _
                   String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (dataSourceCmd IsNot Nothing) Then dataSourceCmd.Dispose()
        End Try
        Return list
    End Function


    Public Overloads Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) _
       Implements IModelDocumentDAL.GetAll
        ' Gives the same result as the three-argument GetAll with no search values, whatever the
        ' value of loadAllChild.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function



    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cree un objet ModelDocument d'une source de donnée
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function CreateModelFromDataReader(ByRef objReader As OracleDataReader) As ModelDocument
        ' Columns are read by position in SQL_SELECT order. Id, title and IDObject are read
        ' without a null check. The audit fields and the object title stay at their defaults when
        ' their columns are NULL.
        Dim obj As New ModelDocument

        With objReader
            obj.Id = .GetInt64(0)
            obj.Title = EncodeString((.GetString(1)))
            obj.IDObject = .GetInt64(2)
            If Not .IsDBNull(3) Then obj.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then obj.CreerPar = EncodeString((.GetString(4)))
            If Not .IsDBNull(5) Then obj.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then obj.ModifiePar = EncodeString((.GetString(6)))
            If Not .IsDBNull(7) Then obj.ObjectTitle = EncodeString((.GetString(7)))
        End With

        Return obj
    End Function


End Class
