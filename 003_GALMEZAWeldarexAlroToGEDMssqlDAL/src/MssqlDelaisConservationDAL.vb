' Reads and writes retention-period rows of the DELAISCONSERVATION table on SQL Server through
' ADO.NET SqlClient, using the connection and transaction of the inherited session. Each command
' is built on that connection and bound to the session's transaction. Insert, update and delete
' open their own transaction only when the session has none, and commit or roll back only that
' one. Single and list reads map rows through CreateDelaisFromDataReader, which depends on a fixed
' column order. Failures are logged and wrapped in DALException, except that a missing row in a
' single fetch surfaces as RecordInexistantException.
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlDelaisConservationDAL
  Inherits BaseDAL
  Implements IDelaisConservationDAL

#Region " Déclarations "

  ''' <summary>
  ''' {0} receives the operation name and the driver's message is appended after the colon, e.g.
  ''' String.Format(ERRORMESSAGE, "FetchDelais") &amp; ex.Message.
  ''' </summary>
  Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
  ''' <summary>
  ''' The column order here must stay aligned with the ordinals 0 to 12 read in
  ''' CreateDelaisFromDataReader. It has no WHERE clause, so callers append a fragment that starts
  ''' with a space.
  ''' </summary>
  Private Const SQLFETCHDELAIS As String = "SELECT ID, IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF, TYPEDELAIS, DELAISJOURS, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM DELAISCONSERVATION"

  ''' <summary>
  ''' Shared by every instance of the class, so all of them log through the same logger.
  ''' </summary>
  Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region
#Region " IDelaisConservationDAL Implementation "

  ''' <summary>
  ''' Deletes the row with the given id. The affected-row count is ignored, so an id that matches
  ''' nothing completes without error.
  ''' </summary>
  Public Sub DeleteDelais(ByVal IdDelaisConservation As Long) Implements IDelaisConservationDAL.DeleteDelais

    Dim bLocalTransaction As Boolean

    ' The flag records whether this method began the transaction, so that only this method's own
    ' transaction is committed or rolled back. Inside a caller's transaction, the outcome is left
    ' to the caller.
    If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      bLocalTransaction = True
      Me.Session.BeginTransaction()
    End If

    Dim cmd As SqlCommand = Nothing
    Try
      cmd = New SqlCommand()
      cmd.CommandType = CommandType.Text
      cmd.Connection = DataSourceConnection

      ' SqlClient refuses to execute a command on a connection with a pending local transaction
      ' unless the command carries that transaction, so binding must happen before execution.
      Me.Session.BindToTransaction(cmd)

      cmd.CommandText = "DELETE DELAISCONSERVATION WHERE id = @ID"
      MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, IdDelaisConservation)

      cmd.ExecuteNonQuery()

      If bLocalTransaction = True Then
        Me.Session.CommitTransaction()
      End If
    Catch ex As Exception
      ' Rollback happens before the wrapped exception is thrown. The original exception is kept as
      ' the inner exception.
      If bLocalTransaction = True Then
        Me.Session.RollbackTransaction()
      End If
      m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDelaisConservation'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDelaisConservation") & ex.Message, ex)
    Finally
      ' Runs on success and on failure, so the command is released in both cases.
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Loads one retention period by id. SingleRow tells the provider that at most one row is
  ''' expected.
  ''' </summary>
  Public Function FetchDelais(ByVal IdDelaisConservation As Long) As DelaisConservation Implements IDelaisConservationDAL.FetchDelais
    Dim cmd As SqlCommand = Nothing
    Dim dR As SqlDataReader = Nothing

    cmd = New SqlCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = DataSourceConnection

    Me.Session.BindToTransaction(cmd)

    cmd.CommandText = "SELECT ID, IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF, TYPEDELAIS, DELAISJOURS" & _
                      ", CREELE, CREEPAR, MODIFIELE, MODIFIEPAR" & _
                      " FROM DELAISCONSERVATION" & _
                      " WHERE ID = @ID"

    MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, IdDelaisConservation)
    Try
      dR = cmd.ExecuteReader(CommandBehavior.SingleRow)
      If dR.Read() Then
        Return CreateDelaisFromDataReader(dR)
      Else
        ' No matching row is reported by exception rather than by returning Nothing.
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au delai de conservation ID #" & IdDelaisConservation)
      End If

    Catch ex As RecordInexistantException
      ' Rethrown unchanged so callers can tell "not found" apart. Without this Catch, the general
      ' one below would wrap it in DALException.
      Throw
    Catch ex As Exception
      m_logger.Error("Erreur dans à la lecture du delai ID: " & IdDelaisConservation, ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelais") & ex.Message, ex)
    Finally
      ' The Finally block runs after the return value has been mapped from the reader, so closing
      ' the reader here does not affect the returned object.
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If
      If dR IsNot Nothing Then
        If dR.IsClosed = False Then
          dR.Close()
        End If
      End If

    End Try
  End Function

  ''' <summary>
  ''' Looks up by code within one convention. The pair of code and convention id forms the filter,
  ''' so the same code can exist under other conventions.
  ''' </summary>
  Public Function FetchDelaisByCode(ByVal codeDelais As String, ByVal idConvention As Long) As DelaisConservation Implements IDelaisConservationDAL.FetchDelaisByCode
    Dim cmd As SqlCommand = Nothing
    Dim dR As SqlDataReader = Nothing

    cmd = New SqlCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = DataSourceConnection

    Me.Session.BindToTransaction(cmd)

    cmd.CommandText = "SELECT ID, IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF, TYPEDELAIS, DELAISJOURS" & _
                             ", CREELE, CREEPAR, MODIFIELE, MODIFIEPAR" & _
                             " FROM DELAISCONSERVATION" & _
                             " WHERE CODE = @Code AND IDCONVENTION = @IDConvention"

    MssqlCommun.AddParamToCommand(cmd, "Code", SqlDbType.VarChar, codeDelais)
    MssqlCommun.AddParamToCommand(cmd, "IDConvention", SqlDbType.BigInt, idConvention)

    Try
      dR = cmd.ExecuteReader(CommandBehavior.SingleRow)
      If dR.Read() Then
        'le fecth renvoi le de le réponse du select sous forme de délais
        Return CreateDelaisFromDataReader(dR)
      Else
        ' The message names only the code, not the convention id used in the filter.
        Throw New RecordInexistantException("Aucun enregistrement ne correspond au délais de conservation CODE #" & codeDelais)
      End If

    Catch ex As RecordInexistantException
      Throw
    Catch ex As Exception
      m_logger.Error("Erreur à la lecture du délais CODE: " & codeDelais, ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelaisByCode") & ex.Message, ex)
    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If
      If dR IsNot Nothing Then
        If dR.IsClosed = False Then
          dR.Close()
        End If
      End If

    End Try
  End Function

  ''' <summary>
  ''' The flag columns hold the strings '1' and '0', so the filter compares with the literal '1'.
  ''' </summary>
  Public Function FetchDelaisActifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisActifList
    ' Every fragment must use @IDConvention, because FetchDelaisConservationList always adds that
    ' parameter.
    Dim whereCommand As String = " WHERE IDCONVENTION = @IDConvention" & " AND ISACTIF = '1'"
    Return FetchDelaisConservationList(whereCommand, IdConvention)
  End Function

  Public Function FetchDelaisInactifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisInactifList
    Dim whereCommand As String = " WHERE IDCONVENTION = @IDConvention" & " AND ISINACTIF = '1'"
    Return FetchDelaisConservationList(whereCommand, IdConvention)
  End Function

  ''' <summary>
  ''' Returns all rows of the convention whatever their flag values.
  ''' </summary>
  Public Function FetchDelaisList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisList
    Dim whereCommand As String = " WHERE IDCONVENTION = @IDConvention"
    Return FetchDelaisConservationList(whereCommand, IdConvention)
  End Function

  Public Function FetchDelaisSemiActifList(ByVal IdConvention As Long) As DelaisConservationList Implements IDelaisConservationDAL.FetchDelaisSemiActifList
    Dim whereCommand As String = " WHERE IDCONVENTION = @IDConvention" & " AND ISSEMIACTIF = '1'"
    Return FetchDelaisConservationList(whereCommand, IdConvention)
  End Function

  ''' <summary>
  ''' Inserts a new row, then writes the generated identity into the object passed in and returns
  ''' that same instance.
  ''' </summary>
  Public Function InsertDelais(ByVal NewDelaisConservation As DelaisConservation) As DelaisConservation Implements IDelaisConservationDAL.InsertDelais
    Dim bLocalTransaction As Boolean

    If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      bLocalTransaction = True
      Me.Session.BeginTransaction()
    End If

    Dim cmd As SqlCommand = Nothing
    Try
      With NewDelaisConservation
        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection

        Me.Session.BindToTransaction(cmd)

        ' SET @Id = SCOPE_IDENTITY() runs in the same batch. It returns the identity produced by
        ' this INSERT's scope, so identities created by triggers elsewhere are not picked up.
        cmd.CommandText = "INSERT INTO DelaisConservation (IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF" & _
                                                         ", TYPEDELAIS, DELAISJOURS" & _
                                                         ", CREELE, CREEPAR, MODIFIELE, MODIFIEPAR)" & _
                                                         " VALUES (@IdConvention, @Code, @Description, @IsActif, @IsInactif, @IsSemiActif" & _
                                                                ", @TypeDelais, @DelaisJours" & _
                                                                ", @Creele, @CreerPar, @Modifiele, @ModifierPar) SET @Id = SCOPE_IDENTITY()"
        MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, .ConventionId)
        MssqlCommun.AddParamToCommand(cmd, "Code", SqlDbType.VarChar, .Code)
        MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, .Description)

        ' Booleans are stored as "1" or "0". This matches the reader mapping, which treats "0" as
        ' False and any other value as True.
        If .IsActif = True Then
          MssqlCommun.AddParamToCommand(cmd, "IsActif", SqlDbType.VarChar, "1")
        Else : MssqlCommun.AddParamToCommand(cmd, "IsActif", SqlDbType.VarChar, "0")
        End If
        If .IsInactif = True Then
          MssqlCommun.AddParamToCommand(cmd, "IsInactif", SqlDbType.VarChar, "1")
        Else : MssqlCommun.AddParamToCommand(cmd, "IsInactif", SqlDbType.VarChar, "0")
        End If
        If .IsSemiActif = True Then
          MssqlCommun.AddParamToCommand(cmd, "IsSemiActif", SqlDbType.VarChar, "1")
        Else : MssqlCommun.AddParamToCommand(cmd, "IsSemiActif", SqlDbType.VarChar, "0")
        End If

        ' The enum is stored as its integer value.
        MssqlCommun.AddParamToCommand(cmd, "TypeDelais", SqlDbType.Int, CInt(.TypeDelais))
        MssqlCommun.AddParamToCommand(cmd, "DelaisJours", SqlDbType.BigInt, .DelaisJours)
          ' Called before the four audit parameters are read, so the parameters carry whatever
          ' values this call leaves on the object.
          .ModifyDateCreeUserProperties()

          MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
          MssqlCommun.AddParamToCommand(cmd, "CreerPar", SqlDbType.VarChar, .CreerPar)
          MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
          MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, .ModifiePar)
          ' The output parameter receives the value assigned by SET @Id once ExecuteNonQuery has
          ' run.
          Dim ParamIdOutput As New SqlParameter("@Id", SqlDbType.BigInt)
          ParamIdOutput.Direction = ParameterDirection.Output
          cmd.Parameters.Add(ParamIdOutput)
          cmd.ExecuteNonQuery()

          ' Read only after execution. Before that the output value is not populated.
          NewDelaisConservation.Id = ParamIdOutput.Value
        End With

      If bLocalTransaction = True Then
        Me.Session.CommitTransaction()
      End If

    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'InsertDelaisConservation'", ex)
      If bLocalTransaction = True Then
        Me.Session.RollbackTransaction()
      End If
      Throw New DALException(String.Format(ERRORMESSAGE, "InsertDelaisConservation") & ex.Message, ex)
    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If
    End Try

    ' Returned only when no exception was thrown, since every failure path ends in a Throw.
    Return NewDelaisConservation
  End Function

  ''' <summary>
  ''' Overwrites the editable columns and the modification audit of the row with this Id. CREELE and
  ''' CREEPAR are not in the SET list, so the creation audit is preserved. An Id that matches no row
  ''' is not reported.
  ''' </summary>
  Public Sub UpdateDelais(ByVal ObjDelaisConservation As DelaisConservation) Implements IDelaisConservationDAL.UpdateDelais
    Dim cmd As SqlCommand = Nothing
    Dim bLocalTransaction As Boolean

    If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      bLocalTransaction = True
      Me.Session.BeginTransaction()
    End If
    Try
      cmd = New SqlCommand
      cmd.CommandType = CommandType.Text
      cmd.Connection = DataSourceConnection

      Me.Session.BindToTransaction(cmd)

      cmd.CommandText = "UPDATE DELAISCONSERVATION" & _
                        " SET IDCONVENTION=@IdConvention, CODE=@Code, DESCRIPTION=@Description" & _
                        ", ISACTIF=@IsActif, ISINACTIF=@IsInactif, ISSEMIACTIF=@IsSemiActif" & _
                        ", TYPEDELAIS=@TypeDelais, DELAISJOURS=@DelaisJours" & _
                        ", MODIFIELE=@Modifiele, MODIFIEPAR=@ModifierPar" & _
                        " WHERE ID = @Id"
      MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, ObjDelaisConservation.ConventionId)
      MssqlCommun.AddParamToCommand(cmd, "Code", SqlDbType.VarChar, ObjDelaisConservation.Code)
      MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, ObjDelaisConservation.Description)
      If ObjDelaisConservation.IsActif = True Then
        MssqlCommun.AddParamToCommand(cmd, "IsActif", SqlDbType.VarChar, "1")
      Else : MssqlCommun.AddParamToCommand(cmd, "IsActif", SqlDbType.VarChar, "0")
      End If
      If ObjDelaisConservation.IsInactif = True Then
        MssqlCommun.AddParamToCommand(cmd, "IsInactif", SqlDbType.VarChar, "1")
      Else : MssqlCommun.AddParamToCommand(cmd, "IsInactif", SqlDbType.VarChar, "0")
      End If
      If ObjDelaisConservation.IsSemiActif = True Then
        MssqlCommun.AddParamToCommand(cmd, "IsSemiActif", SqlDbType.VarChar, "1")
      Else : MssqlCommun.AddParamToCommand(cmd, "IsSemiActif", SqlDbType.VarChar, "0")
      End If

      ' SqlClient binds parameters by name, so adding @Id before the others does not affect the
      ' statement.
      MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, ObjDelaisConservation.Id)
      MssqlCommun.AddParamToCommand(cmd, "TypeDelais", SqlDbType.Int, CInt(ObjDelaisConservation.TypeDelais))
      MssqlCommun.AddParamToCommand(cmd, "DelaisJours", SqlDbType.BigInt, ObjDelaisConservation.DelaisJours)
      ' Must run before the two modification parameters are read, so they take the values it sets
      ' on the object.
      ObjDelaisConservation.ModifyDateModifUserProperties()
      MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, ObjDelaisConservation.ModifieLe)
      MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, ObjDelaisConservation.ModifiePar)
      cmd.ExecuteNonQuery()

      If bLocalTransaction = True Then
        Me.Session.CommitTransaction()
      End If

    Catch ex As Exception
      If bLocalTransaction = True Then
        Me.Session.RollbackTransaction()
      End If
      m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDelaisConservation'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDelaisConservation") & ex.Message, ex)
    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If
    End Try
  End Sub

#End Region
#Region " Fonctions privées "

  ''' <summary> Fonction reccuperant une liste de délais selon les critéres passés en paramétres </summary>
  ''' <param name="whereCommand"> Critéres permetant de choisir quels délais reccuperer </param>
  ''' <param name="idConvention"> id de la convention à laquel rataché les délais </param>
  ''' <returns> Une liste de délais </returns>
  Private Function FetchDelaisConservationList(ByVal whereCommand As String, ByVal idConvention As Long) As DelaisConservationList
    ' Stays empty when no row matches, so callers get an empty list rather than an exception.
    Dim Lst As New DelaisConservationList

    Dim cmd As SqlCommand = Nothing
    Dim dR As SqlDataReader = Nothing

    cmd = New SqlCommand
    cmd.CommandType = CommandType.Text
    cmd.Connection = DataSourceConnection

    Me.Session.BindToTransaction(cmd)

    ' For example, FetchDelaisActifList produces "... FROM DELAISCONSERVATION WHERE IDCONVENTION =
    ' @IDConvention AND ISACTIF = '1'". The convention id is always passed as a parameter.
    cmd.CommandText = SQLFETCHDELAIS & whereCommand
    MssqlCommun.AddParamToCommand(cmd, "IDConvention", SqlDbType.BigInt, idConvention)
    Try
      ' Unlike the single fetches, there is no SingleRow behaviour, so every matching row is read.
      dR = cmd.ExecuteReader()
      While dR.Read()
        Lst.Add(CreateDelaisFromDataReader(dR))
      End While

    Catch ex As Exception
      m_logger.Error("Erreur à l'exécution de la fonction 'FetchDelaisConservationList'", ex)
      Throw New DALException(String.Format(ERRORMESSAGE, "FetchDelaisConservationList") & ex.Message, ex)
    Finally
      If cmd IsNot Nothing Then
        cmd.Dispose()
      End If

      If dR IsNot Nothing Then
        If dR.IsClosed = False Then
          dR.Close()
        End If
      End If
    End Try

    Return Lst
  End Function

  ''' <summary>
  ''' Maps the reader's current row by ordinal, so it relies on the SELECT column order ID through
  ''' MODIFIEPAR. ID, IDCONVENTION and DESCRIPTION are read without a NULL check, while the other
  ''' columns leave the object's default when NULL.
  ''' </summary>
  Private Function CreateDelaisFromDataReader(ByRef objReader As SqlDataReader) As DelaisConservation
    Dim delais As New DelaisConservation
    Dim sTmp As String

    With objReader
      delais.Id = .GetInt64(0)
      delais.ConventionId = .GetInt64(1)
      If Not objReader.IsDBNull(2) Then
        delais.Code = BaseDAL.EncodeString(.GetString(2))
      End If
      delais.Description = BaseDAL.EncodeString(.GetString(3))

      ' The default of "0" makes a NULL flag read as False. Any stored value other than "0", e.g.
      ' "1", reads as True.
      sTmp = "0"
      If objReader.IsDBNull(4) = False Then
        sTmp = BaseDAL.EncodeString(.GetString(4))
      End If
      If sTmp = "0" Then
        delais.IsActif = False
      Else : delais.IsActif = True
      End If

      sTmp = "0"
      If Not .IsDBNull(5) Then
        sTmp = BaseDAL.EncodeString(.GetString(5))
      End If
      If sTmp = "0" Then
        delais.IsInactif = False
      Else : delais.IsInactif = True
      End If

      sTmp = "0"
      If Not .IsDBNull(6) Then
        sTmp = BaseDAL.EncodeString(.GetString(6))
      End If
      If sTmp = "0" Then
        delais.IsSemiActif = False
      Else : delais.IsSemiActif = True
      End If

      ' The value is read as Decimal and converted with CType, which rounds to the nearest integer
      ' with ties to even (e.g. 2.5 becomes 2). A value outside the Integer range throws
      ' OverflowException.
      If Not .IsDBNull(7) Then
        delais.TypeDelais = CType(.GetDecimal(7), Integer)
      End If

      If Not .IsDBNull(8) Then
        delais.DelaisJours = CType(.GetDecimal(8), Integer)
      End If

      ' The audit columns are optional, and a NULL leaves the property as a new DelaisConservation
      ' has it.
      If Not .IsDBNull(9) Then
        delais.CreerLe = .GetDateTime(9)
      End If
      If Not .IsDBNull(10) Then
        delais.CreerPar = BaseDAL.EncodeString(.GetString(10))
      End If
      If Not .IsDBNull(11) Then
        delais.ModifieLe = .GetDateTime(11)
      End If
      If Not .IsDBNull(12) Then
        delais.ModifiePar = BaseDAL.EncodeString(.GetString(12))
      End If
    End With
    Return delais
  End Function

  ''' <summary>
  ''' Casts the session's connection. Any connection that is not a SqlConnection raises
  ''' InvalidCastException on first use.
  ''' </summary>
  Private ReadOnly Property DataSourceConnection() As SqlConnection
    Get
      Return CType(Me.Session.Connection, SqlConnection)
    End Get
  End Property

  ''' <summary>
  ''' Returns the reader still open, so the caller must read and close it. Until then the session's
  ''' connection is occupied by this result set.
  ''' </summary>
  Public Function FetchDelaisConservationReader(idConvention As Long) As IDataReader Implements IDelaisConservationDAL.FetchDelaisConservationReader
    Dim cmd As New SqlCommand("SELECT ID, IDCONVENTION, CODE, DESCRIPTION, ISACTIF, ISINACTIF, ISSEMIACTIF, TYPEDELAIS, DELAISJOURS" & _
                              ", CREELE, CREEPAR, MODIFIELE, MODIFIEPAR" &
                              " FROM DELAISCONSERVATION WHERE IDCONVENTION = @idconvention ", Me.DataSourceConnection)
    MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, idConvention)
    Me.Session.BindToTransaction(cmd)
    Return cmd.ExecuteReader
  End Function

  Public Function FetchDelaisConservationReader() As IDataReader Implements IDelaisConservationDAL.FetchDelaisConservationReader
    ' SELECT * returns every row of every convention. The column order follows the table
    ' definition rather than the fixed list used elsewhere in this class.
    Dim cmd As New SqlCommand("SELECT * FROM DELAISCONSERVATION", Me.DataSourceConnection)
    Me.Session.BindToTransaction(cmd)
    Return cmd.ExecuteReader
  End Function

#End Region

End Class
