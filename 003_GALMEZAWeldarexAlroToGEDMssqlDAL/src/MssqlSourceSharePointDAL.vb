' Reads and writes SharePoint import source records in the SP_SOURCE_IMPORTATION table of a SQL
' Server database, and adds or removes user-to-source links, all through the ISourceSharePointDAL
' interface. Each method builds a SqlCommand on the session connection, binds it to the session's
' current transaction, and disposes of it in a Finally block. Write methods open, commit or roll
' back their own transaction only when the session has none, so a caller can group several writes
' in one outer transaction. Both fetch methods share one SELECT whose column order is what
' CreateSourceSharePointFromDataReader reads by ordinal. Failures are logged and rethrown as
' DALException, except a missing record on a single fetch.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlSourceSharePointDAL : Inherits BaseDAL : Implements ISourceSharePointDAL

  ''' <summary>
  ''' Filled with the method name through String.Format, then the inner exception's message is
  ''' appended, e.g. "...execute the 'DeleteSourceSharePoint' command on the Mssql data source: "
  ''' followed by that message.
  ''' </summary>
  Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
  ''' <summary>
  ''' Column order is a contract: CreateSourceSharePointFromDataReader reads ordinals 0 to 10 in
  ''' exactly this order, so any column added or moved here must be moved there too. Callers append
  ''' their own WHERE clause to this text.
  ''' </summary>
  Private Const SQLFETCHSOURCESHAREPOINT As String = "SELECT ID, DESCRIPTION, ADRESSE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, NOMSITE, NOMDOSSIER, IDDOSSIER, IDDRIVE FROM SP_SOURCE_IMPORTATION"
  ''' <summary>
  ''' Joins the users to the source through the SP_SOURCE_USAGER link table and keeps only users
  ''' whose HiddenUser is NULL or '0'. A linked user with HiddenUser = '1' is therefore left out of
  ''' the result.
  ''' </summary>
  Private Const FETCH_USERLIST_IN_SOURCE_SQL As String = "select PGDOC_Usager.Username from SP_SOURCE_IMPORTATION, PGDOC_Usager, SP_SOURCE_USAGER where PGDOC_Usager.Id = SP_SOURCE_USAGER.IdUsager and SP_SOURCE_IMPORTATION.Id = SP_SOURCE_USAGER.IdSource and SP_SOURCE_IMPORTATION.ID = @idsource and (PGDOC_Usager.HiddenUser is Null or PGDOC_Usager.HiddenUser = '0') "

  ''' <summary>
  ''' Shared, so every instance of this DAL logs through the same logger.
  ''' </summary>
  Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

  Public Sub New()
  End Sub

  '    S'assurer que le connexion Mssql est utilisé
  Private ReadOnly Property ConnexionMssql() As SqlConnection
    Get
      ' DirectCast throws InvalidCastException if the session connection is not a SqlConnection,
      ' so these methods only work on a SQL Server session.
      Return DirectCast(Session.Connection, SqlConnection)
    End Get
  End Property



  ''' <summary>
  ''' Private, yet callers reach it through ISourceSharePointDAL. Deleting an id that matches no row
  ''' affects zero rows and raises no error.
  ''' </summary>
  Private Sub DeleteSourceSharePoint(ByVal id As Long) Implements ISourceSharePointDAL.DeleteSourceSharePoint
    Const SQLDELETE As String = "DELETE FROM SP_SOURCE_IMPORTATION WHERE id = @id"
    Dim cmd As SqlCommand = Nothing
    Dim transactionStartedHere As Boolean

    ' Only a transaction opened here is committed or rolled back here. When the caller already
    ' holds one, the delete joins it and the caller decides the outcome.
    If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
      transactionStartedHere = True
      Session.BeginTransaction()
    End If

    Try
      cmd = MssqlCommun.CreateMssqlTextCommand(SQLDELETE, ConnexionMssql)

      'Association de la nouvelle transaction à notre commande
      Session.BindToTransaction(cmd)

      MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
      cmd.ExecuteNonQuery()
      ' Commit happens inside the Try, so a commit failure also goes through the rollback and
      ' wrapping path below.
      If (transactionStartedHere) Then
        Session.CommitTransaction()
      End If

    Catch ex As Exception
      If (transactionStartedHere) Then
        Session.RollbackTransaction()
      End If
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSourceSharePoint'", ex)
      ' The inner exception is kept so the SQL error stays available to callers.
      Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSourceSharePoint") & ex.Message, ex)

    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
    End Try
  End Sub


  ''' <summary>
  ''' Returns a populated SourceSharePoint, or throws RecordInexistantException when no row has this
  ''' id; it never returns Nothing.
  ''' </summary>
  Private Function FetchSourceSharePoint(ByVal id As Long) As SourceSharePoint Implements ISourceSharePointDAL.FetchSourceSharePoint
    Dim myObj As SourceSharePoint = Nothing
    Dim objReader As SqlDataReader = Nothing

    Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHSOURCESHAREPOINT & " WHERE id = @id", ConnexionMssql)
    Session.BindToTransaction(cmd)

    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

    Try
      ' SingleRow asks the provider for at most one row, which is enough because id identifies one
      ' source.
      objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
      If objReader.Read() Then
        myObj = CreateSourceSharePointFromDataReader(objReader)
      Else
        ' Thrown inside the Try, so the dedicated Catch below must come before the general one or
        ' this exception would be wrapped as a DALException.
        Throw New RecordInexistantException("Aucun enregistrement ne correspond à la source SharePoint ID #" & id)
      End If

    Catch ex As RecordInexistantException
      ' Rethrown unchanged and not logged, so callers can tell "not found" apart from a data
      ' access failure.
      Throw
    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'FetchSourceSharePoint'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "FetchSourceSharePoint") & ex.Message, ex)

    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
        objReader.Close()
      End If
    End Try

    Return myObj
  End Function

  ''' <summary>
  ''' Returns every source in the table. An empty table gives an empty list, not Nothing. The SELECT
  ''' has no ORDER BY, so row order is whatever the server returns.
  ''' </summary>
  Private Function FetchSourceSharePointList() As SortableBindingList(Of SourceSharePoint) Implements ISourceSharePointDAL.FetchSourceSharePointList
    Dim objList As New Commun.SortableBindingList(Of SourceSharePoint)
    Dim objReader As SqlDataReader = Nothing
    Dim cmd As SqlCommand


    cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHSOURCESHAREPOINT, ConnexionMssql)
    Session.BindToTransaction(cmd)

    Try
      objReader = cmd.ExecuteReader()
      ' Each row goes through the same mapper as the single fetch, so the list and single fetches
      ' build identical objects.
      While objReader.Read()
        objList.Add(CreateSourceSharePointFromDataReader(objReader))
      End While

    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'FetchSourceSharePointList'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "FetchSourceSharePointList") & ex.Message, ex)

    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
      If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
        objReader.Close()
      End If
    End Try
    Return objList
  End Function

  ''' <summary>
  ''' retourne la liste des nom d'utilisateur associé à la source
  ''' </summary>
  ''' <param name="idSource">Identifieur unique de la source</param>
  Function FetchUserListInSource(ByVal idSource As Long) As List(Of String) Implements ISourceSharePointDAL.FetchUserListInSource
    Dim cmdJunctionTable As SqlCommand = Nothing
    ' Stays empty, not Nothing, when the source has no visible users or does not exist. Both cases
    ' look the same to the caller.
    Dim myProfileUserIdCollection As New List(Of String)
    Dim objReader As SqlDataReader = Nothing

    Try
      cmdJunctionTable = New SqlCommand
      cmdJunctionTable.CommandType = CommandType.Text
      cmdJunctionTable.CommandText = FETCH_USERLIST_IN_SOURCE_SQL

      ' Attribution de la connection
      cmdJunctionTable.Connection = Me.Session.Connection

      ' Association de la nouvelle transaction à notre commande
      Me.Session.BindToTransaction(cmdJunctionTable)

      ' Ajout du user id
      MssqlCommun.AddParamToCommand(cmdJunctionTable, "idsource", SqlDbType.BigInt, idSource)

      objReader = cmdJunctionTable.ExecuteReader()

      While objReader.Read()
        ' Only column 0 is selected, so GetString(0) is the Username. Each value passes through
        ' BaseDAL.EncodeString before it is returned.
        myProfileUserIdCollection.Add(BaseDAL.EncodeString(objReader.GetString(0)))
      End While

    Catch ex As Exception
      ' Log et renvoi de l'erreur
      m_logger.Error("impossible d'obtenir la liste des usagers pour la source ID: " & idSource.ToString, ex)
      Throw New DALException("impossible d'obtenir la liste des usagers pour la source ID: " & idSource.ToString, ex)

    Finally
      ' libération des ressources
      If Not (cmdJunctionTable Is Nothing) Then
        cmdJunctionTable.Dispose()
      End If

      ' libération des ressources
      If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
        objReader.Close()
      End If
    End Try

    Return myProfileUserIdCollection
  End Function

  ''' <summary>
  ''' Work is done by the stored procedure ASSIGN_USER_TO_SOURCE_SQL, and its rules, such as
  ''' duplicate links, live on the server.
  ''' </summary>
  Public Sub AssignUserToSource(ByVal username As String, ByVal sourceid As Long) Implements ISourceSharePointDAL.AssignUserToSource
    'insère un lien entre un usager et une source SharePoint
    Dim temp As Boolean
    Dim cmd As SqlCommand = Nothing


    ' Same ownership rule as the other writes: commit or roll back only a transaction opened here.
    If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
      temp = True
      Me.Session.BeginTransaction()
    End If

    Try
      cmd = New SqlCommand
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "ASSIGN_USER_TO_SOURCE_SQL"

      ' Attribution de la connection
      cmd.Connection = Me.Session.Connection

      ' Association de la nouvelle transaction à notre commande
      Me.Session.BindToTransaction(cmd)


      ' Attribution des paramètres
      MssqlCommun.AddParamToCommand(cmd, "username", SqlDbType.NVarChar, username)
      MssqlCommun.AddParamToCommand(cmd, "@sourceid", SqlDbType.BigInt, sourceid)
      cmd.ExecuteNonQuery()


      If (temp) Then
        Me.Session.CommitTransaction()
      End If

    Catch ex As Exception

      If (temp) Then
        Me.Session.RollbackTransaction()
      End If

      ' Username and source id go into both the log and the exception message to identify the
      ' failing pair.
      m_logger.Error("Impossible d'assigner l'usager à la source (" & username & "," & sourceid.ToString & ")", ex)
      Throw New DALException("Impossible d'assigner l'usager à la source (" & username & "," & sourceid.ToString & ")", ex)
    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Counterpart of AssignUserToSource through the stored procedure REMOVE_USER_FROM_SOURCE_SQL,
  ''' with the same parameters and transaction handling.
  ''' </summary>
  Public Sub RemoveUserFromSource(ByVal username As String, ByVal sourceid As Long) Implements ISourceSharePointDAL.RemoveUserFromSource
    'enlève un lien entre un usager et une source SharePoint
    Dim temp As Boolean
    Dim cmd As SqlCommand = Nothing


    If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
      temp = True
      Me.Session.BeginTransaction()
    End If

    Try
      cmd = New SqlCommand
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "REMOVE_USER_FROM_SOURCE_SQL"

      ' Attribution de la connection
      cmd.Connection = Me.Session.Connection

      ' Association de la nouvelle transaction à notre commande
      Me.Session.BindToTransaction(cmd)

      ' Attribution des paramètres
      MssqlCommun.AddParamToCommand(cmd, "username", SqlDbType.NVarChar, username)
      MssqlCommun.AddParamToCommand(cmd, "@sourceid", SqlDbType.BigInt, sourceid)
      cmd.ExecuteNonQuery()

      If (temp) Then
        Me.Session.CommitTransaction()
      End If

    Catch ex As Exception
      If (temp) Then
        Me.Session.RollbackTransaction()
      End If

      m_logger.Error("impossible d'enlever l'usager " & username & " de la source " & sourceid.ToString, ex)
      Throw New DALException("impossible d'enlever l'usager " & username & " de la source " & sourceid.ToString, ex)
    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Mutates and returns the same instance it receives, with its Id set from the new row and its
  ''' creation and modification fields set by ModifyDateCreeUserProperties.
  ''' </summary>
  Private Function InsertSourceSharePoint(ByVal newObj As SourceSharePoint) As SourceSharePoint Implements ISourceSharePointDAL.InsertSourceSharePoint
    Dim temp As Boolean
    Dim cmd As SqlCommand = Nothing

    If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
      temp = True
      Me.Session.BeginTransaction()
    End If

    Try
      cmd = New SqlCommand

      cmd.CommandType = CommandType.Text
      ' Attribution de la connection
      cmd.Connection = ConnexionMssql
      ' Association de la nouvelle transaction à notre commande 
      Me.Session.BindToTransaction(cmd)

      ' The INSERT and SET run as one batch, and SCOPE_IDENTITY() returns the identity generated
      ' in that same scope, so a trigger inserting elsewhere does not change the returned Id.
      cmd.CommandText = "INSERT INTO SP_SOURCE_IMPORTATION (description, adresse, creele, creepar, modifiele, modifiepar, nomsite, nomdossier, iddossier, iddrive) VALUES (@description, @adresse, @creele, @creepar, @modifiele, @modifiepar, @nomsite, @nomdossier, @iddossier, @iddrive) SET @Id = SCOPE_IDENTITY()"

      With newObj
        MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
        MssqlCommun.AddParamToCommand(cmd, "adresse", SqlDbType.VarChar, .Adresse)
        ' Called before CreerLe, CreerPar, ModifieLe and ModifiePar are read into parameters, so
        ' the INSERT stores the values as they stand after this call.
        .ModifyDateCreeUserProperties()
        MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
        MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
        MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
        MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
        MssqlCommun.AddParamToCommand(cmd, "nomsite", SqlDbType.VarChar, .NomSite)
        MssqlCommun.AddParamToCommand(cmd, "nomdossier", SqlDbType.VarChar, .NomDossier)
        MssqlCommun.AddParamToCommand(cmd, "iddossier", SqlDbType.VarChar, .IdDossier)
        MssqlCommun.AddParamToCommand(cmd, "iddrive", SqlDbType.VarChar, .IdDrive)
      End With

      ' Output parameter that receives the SCOPE_IDENTITY() value; its value is only available
      ' after ExecuteNonQuery.
      Dim objParam As New SqlParameter("@Id", SqlDbType.BigInt)
      objParam.Direction = ParameterDirection.Output
      cmd.Parameters.Add(objParam)

      cmd.ExecuteNonQuery()

      If (temp) Then
        Me.Session.CommitTransaction()
      End If

      ' Set only after a successful execute (and commit, if owned), so on failure newObj keeps its
      ' old Id.
      newObj.Id = CType(objParam.Value, Long)

    Catch ex As Exception
      If (temp) Then
        Me.Session.RollbackTransaction()
      End If
      m_logger.Error("Erreur à l'exécution de la fonction 'InsertSourceSharePoint'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "InsertSourceSharePoint") & ex.Message, ex)

    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
    End Try

    Return newObj
  End Function


  ''' <summary>
  ''' The WHERE uses obj.Id, and an Id matching no row updates nothing without error. creele and
  ''' creepar are not in the SET list, so creation data is never changed by an update.
  ''' </summary>
  Private Sub UpdateSourceSharePoint(ByVal obj As SourceSharePoint) Implements ISourceSharePointDAL.UpdateSourceSharePoint
    Dim cmd As SqlCommand = Nothing
    Dim temp As Boolean

    If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
      temp = True
      Me.Session.BeginTransaction()
    End If

    Try
      cmd = New SqlCommand

      cmd.CommandType = CommandType.Text
      ' Attribution de la connection
      cmd.Connection = ConnexionMssql
      ' Association de la nouvelle transaction à notre commande 
      Me.Session.BindToTransaction(cmd)
      cmd.CommandText = "UPDATE SP_SOURCE_IMPORTATION SET description=@description, adresse=@adresse, modifiele=@modifiele, modifiepar=@modifiepar, nomsite=@nomsite, nomdossier=@nomdossier, iddossier=@iddossier, iddrive=@iddrive WHERE id = @Id"

      With obj
        MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
        MssqlCommun.AddParamToCommand(cmd, "adresse", SqlDbType.VarChar, .Adresse)
        ' Must come before ModifieLe and ModifiePar are read, so the update stores the values set
        ' by this call.
        .ModifyDateModifUserProperties()
        MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
        MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
        ' Parameter order does not matter here because the text command matches parameters by
        ' name.
        MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, .Id)
        MssqlCommun.AddParamToCommand(cmd, "nomsite", SqlDbType.VarChar, .NomSite)
        MssqlCommun.AddParamToCommand(cmd, "nomdossier", SqlDbType.VarChar, .NomDossier)
        MssqlCommun.AddParamToCommand(cmd, "iddossier", SqlDbType.VarChar, .IdDossier)
        MssqlCommun.AddParamToCommand(cmd, "iddrive", SqlDbType.VarChar, .IdDrive)
      End With

      cmd.ExecuteNonQuery()

      If (temp) Then
        Me.Session.CommitTransaction()
      End If

    Catch ex As Exception
      If (temp) Then
        Me.Session.RollbackTransaction()
      End If
      m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSourceSharePoint'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSourceSharePoint") & ex.Message, ex)

    Finally
      If Not (cmd Is Nothing) Then
        cmd.Dispose()
      End If
    End Try
  End Sub

  ' Purpose : S'assurer d'instancier un nouvel objet SourceSharePoint peuplé à
  '           partir des données du reader passé en paramètre.
  Private Function CreateSourceSharePointFromDataReader(ByRef objReader As SqlDataReader) As SourceSharePoint
    Dim newSourceSharePoint As New SourceSharePoint()

    With objReader
      ' GetInt64 requires ID to be a bigint column, matching the BigInt parameters used for id
      ' elsewhere.
      newSourceSharePoint.Id = .GetInt64(0)
      ' Description and Adresse have no IsDBNull check, so a NULL there makes GetString throw, and
      ' the calling fetch then reports it as a DALException.
      newSourceSharePoint.Description = BaseDAL.EncodeString(.GetString(1))
      newSourceSharePoint.Adresse = BaseDAL.EncodeString(.GetString(2))

      ' Columns 3 to 10 may be NULL and are only copied when present.
      If Not .IsDBNull(3) Then
        newSourceSharePoint.CreerLe = .GetDateTime(3)
      End If
      If Not .IsDBNull(4) Then
        newSourceSharePoint.CreerPar = BaseDAL.EncodeString(.GetString(4))
      End If

      If Not .IsDBNull(5) Then
        newSourceSharePoint.ModifieLe = .GetDateTime(5)
      End If
      If Not .IsDBNull(6) Then
        newSourceSharePoint.ModifiePar = BaseDAL.EncodeString(.GetString(6))
      End If
      If Not .IsDBNull(7) Then
        newSourceSharePoint.NomSite = BaseDAL.EncodeString(.GetString(7))
      End If
      If Not .IsDBNull(8) Then
        newSourceSharePoint.NomDossier = BaseDAL.EncodeString(.GetString(8))
      End If
      If Not .IsDBNull(9) Then
        newSourceSharePoint.IdDossier = BaseDAL.EncodeString(.GetString(9))
      End If
      If Not .IsDBNull(10) Then
        newSourceSharePoint.IdDrive = BaseDAL.EncodeString(.GetString(10))
      End If

    End With
    Return newSourceSharePoint
  End Function

End Class
