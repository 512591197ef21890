' Reads and writes per-convention settings rows in the Oracle table PGDOC_PARAMETRES, using the
' connection and transaction held by the DAL session. Every command is bound to the session's
' transaction before it runs. The write methods and the credit-certificate counter open their own
' transaction only when the session has none. In that case they commit on success and roll back on
' failure, so they can also join a caller's larger transaction without ending it. Every database
' failure is logged and rethrown as a DALException that keeps the original exception and appends
' its message. The flag readers return False, and the separator reader returns an empty string,
' when the convention has no row or the column is NULL.
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL
Imports Oracle.DataAccess.Client
Imports System.Text
Imports System.IO
Imports GALMEZA.Weldarex.AlroTo.GED.Entities
Imports GALMEZA.Weldarex.AlroTo.GED.Utils
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Oracle


  Partial Public Class OracleParametresDAL
    Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
    Implements GED.DAL.IParametresDAL

    '
    ' *** Méthodes **********************************************************************************************
    '    

#Region "Update Parameters"

    ''' <summary>
    ''' Deletes the row whose IDPARAMETRES equals the entity's IdParametres. The affected-row count
    ''' from ExecuteNonQuery is ignored, so an id with no row deletes nothing and raises no error.
    ''' </summary>
    Private Sub SupprimerUnParametre(ByVal oParametres As GED.DAL.Parametres) Implements GED.DAL.IParametresDAL.SupprimerUnParametre
      Dim Cmd As OracleCommand = Nothing
      Dim wasInTransaction As Boolean

      ' wasInTransaction becomes True only when this method starts the transaction itself. That is
      ' why the commit and the rollback below run only for a transaction this method owns. A
      ' transaction the caller already opened is left for the caller to finish.
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If
      Try
        Cmd = New OracleCommand
        Cmd.CommandType = CommandType.Text
        Cmd.Connection = ConnexionOracle
        ' Binding must happen before execution, so the DELETE runs inside the transaction just
        ' begun or the one inherited from the caller.
        Me.Session.BindToTransaction(Cmd)
        Cmd.CommandText = "DELETE PGDOC_PARAMETRES WHERE IDPARAMETRES = :dataId"
        OracleCommon.AddParamToCommand(Cmd, "dataId", OracleDbType.Int64, oParametres.IdParametres)

        Cmd.ExecuteNonQuery()

        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If
      Catch ex As Exception
        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If
        m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnParametre'", ex)
        ' The message is ERRORMESSAGE formatted with the method name, followed by the driver's own
        ' message; the original exception is kept as the inner exception.
        Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUnParametre") & ex.Message, ex)
      Finally
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try
    End Sub

    ''' <summary>
    ''' Counts the rows in all conventions whose SECUR_ONCONVENTION is 'O'. It only reads, so it
    ''' opens no transaction of its own.
    ''' </summary>
    Private Function CountIsSecurityOnConvention() As Long Implements GED.DAL.IParametresDAL.CountIsSecurityOnConvention
      Dim Cmd As New OracleCommand
      Dim ReturnValue As Object

      Cmd.CommandType = CommandType.Text
      Cmd.Connection = ConnexionOracle
      Me.Session.BindToTransaction(Cmd)
      Cmd.CommandText = "SELECT count(*) FROM PGDOC_PARAMETRES WHERE SECUR_ONCONVENTION = 'O'"

      Try

        ReturnValue = Cmd.ExecuteScalar()
        ' count(*) always yields one row, so ExecuteScalar returns a number. Passing it through
        ' ToString and Long.Parse turns the Oracle numeric value into a Long, e.g. 3 becomes 3L.
        Return Long.Parse(ReturnValue.ToString)


      Catch ex As Exception
        m_logger.Error("Erreur à l'exécution de la fonction 'CountIsSecurityOnConvention'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "CountIsSecurityOnConvention") & ex.Message, ex)
      Finally
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try
    End Function

    ''' <summary>
    ''' Overwrites RESOLUTION_NUMBER_NEXT_NUMBER for the convention with the given value as it is.
    ''' Nothing here increments it or compares it with the stored value.
    ''' </summary>
    Private Sub UpdateNextResolutionNumber(ByVal idConvention As Long, _
                                           ByVal NextResolutionNumber As Long) _
                                           Implements GED.DAL.IParametresDAL.UpdateNextResolutionNumber
      Dim wasInTransaction As Boolean
      'declare command and create it
      Dim Cmd As OracleCommand = New OracleCommand
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If
      Try
        Cmd = OracleCommon.CreateOracleTextCommand("UPDATE PGDOC_PARAMETRES " + _
              "SET RESOLUTION_NUMBER_NEXT_NUMBER=:nextresolutionnumber WHERE IDCONVENTION = :dataid", ConnexionOracle)
        Me.Session.BindToTransaction(Cmd)
        OracleCommon.AddParamToCommand(Cmd, "nextresolutionnumber", OracleDbType.Int64, NextResolutionNumber)
        OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)
        Cmd.ExecuteNonQuery()
        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If
      Catch ex As Exception
        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If
        m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNextResolutionNumber'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "UpdateNextResolutionNumber") & ex.Message, ex)
      Finally
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try
    End Sub

    ''' <summary>
    ''' Adds Incr, which may be negative, to the NBROBJSUPPR counter of the convention. It reads and
    ''' then writes the value inside one transaction and never stores a value below zero.
    ''' </summary>
    Private Sub UpdateNbrObjSuppr(ByVal idConvention As Long, _
                                  ByVal Incr As Integer) _
                                  Implements GED.DAL.IParametresDAL.UpdateNbrObjSuppr
      Dim wasInTransaction As Boolean
      'declare command and create it
      Dim Cmd As OracleCommand = Nothing
      Dim oReader As OracleDataReader = Nothing
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If

      ' FOR UPDATE locks the selected row until commit or rollback. Two callers changing the same
      ' counter therefore take turns, instead of both reading the same old value and one change
      ' being lost.
      Cmd = OracleCommon.CreateOracleTextCommand("SELECT NBROBJSUPPR FROM PGDOC_PARAMETRES " + _
              "WHERE IDCONVENTION = :dataid FOR UPDATE", ConnexionOracle)
      'create datareader by retrieving results for command
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)
      Dim NbrObjSupprOld As Long

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        ' If there is no row or the column is NULL, NbrObjSupprOld stays at 0 and the increment
        ' starts from zero. With no row, the later UPDATE matches nothing.
        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            ' Oracle NUMBER is read as Decimal and then converted to Int64.
            NbrObjSupprOld = Convert.ToInt64(oReader.GetDecimal(0))
          End If
        End If

        ' The reader must be closed before the same command object is reused for the UPDATE.
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If

        NbrObjSupprOld += Incr
        ' The result is clamped at zero. For example, a stored 5 with Incr -7 gives -2, which is
        ' saved as 0; a stored 5 with Incr 3 saves 8.
        If NbrObjSupprOld < 0 Then
          NbrObjSupprOld = 0
        End If
        ' Clearing removes the SELECT's dataid binding, so the UPDATE carries only the two
        ' parameters added below.
        Cmd.Parameters.Clear()

        Cmd.CommandText = "UPDATE PGDOC_PARAMETRES " + _
        "SET NBROBJSUPPR=:nbrobjsuppr WHERE IDCONVENTION = :dataid"

        OracleCommon.AddParamToCommand(Cmd, "NbrObjSuppr", OracleDbType.Int64, NbrObjSupprOld)
        OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

        Cmd.ExecuteNonQuery()

        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If

      Catch ex As Exception

        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If

        m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNbrObjSuppr'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "UpdateNbrObjSuppr") & ex.Message, ex)

      Finally

        ' The IsClosed check skips a reader already closed in the Try. It also closes a reader
        ' left open when a failure happened before that earlier close.
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then

          oReader.Close()
          oReader.Dispose()

        End If

        If Not Cmd Is Nothing Then Cmd.Dispose()

      End Try


    End Sub

''' <summary>
''' Method to updated resolution number static part from database.
''' </summary>
''' <param name="idConvention">Parameters id</param>
''' <param name="resolutionNumberStaticPart">Parameters resolution number static part.</param>
''' <remarks>
''' Use in PGDOC_PARAMETRES table.
''' </remarks>
    Private Sub UpdateResolutionNumberStaticPart(ByVal idConvention As Long, _
                                           ByVal resolutionNumberStaticPart As String) _
                                           Implements GED.DAL.IParametresDAL.UpdateResolutionNumberStaticPart
      Dim wasInTransaction As Boolean
      'declare command and create it
      Dim Cmd As OracleCommand = New OracleCommand
      ' Follows the same own-transaction pattern as the other updates. The string is stored
      ' exactly as given, and a convention with no row updates zero rows without an error.
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If
      Try
        Cmd = OracleCommon.CreateOracleTextCommand("UPDATE PGDOC_PARAMETRES " + _
              "SET RESOLUTION_NUMBER_STATIC_PART=:resolution_number_static_part WHERE IDCONVENTION = :dataid", ConnexionOracle)
        Me.Session.BindToTransaction(Cmd)
        OracleCommon.AddParamToCommand(Cmd, "resolution_number_static_part", OracleDbType.Varchar2, resolutionNumberStaticPart)
        OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)
        Cmd.ExecuteNonQuery()
        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If
      Catch ex As Exception
        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If
        m_logger.Error("Erreur à l'exécution de la fonction 'UpdateResolutionNumberStaticPart'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "UpdateResolutionNumberStaticPart") & ex.Message, ex)
      Finally
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try
    End Sub

    ''' <summary>
    ''' Method to updated council session number from database.
    ''' </summary>
    ''' <param name="idConvention">Parameters id</param>
    ''' <param name="councilSessionNumber">Parameters council session number.</param>
    ''' <remarks>
    ''' Use in PGDOC_PARAMETRES table.
    ''' </remarks>
    Private Sub UpdateCouncilSessionNumber(ByVal idConvention As Long, _
                                           ByVal councilSessionNumber As String) _
                                           Implements GED.DAL.IParametresDAL.UpdateCouncilSessionNumber
      Dim wasInTransaction As Boolean
      'declare command and create it
      Dim Cmd As OracleCommand = New OracleCommand
      ' Same own-transaction pattern as UpdateNextResolutionNumber; only the bound type differs.
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If
      Try
        Cmd = OracleCommon.CreateOracleTextCommand("UPDATE PGDOC_PARAMETRES " + _
              "SET COUNCIL_SESSION_NUMBER=:councilsessionnumber WHERE IDCONVENTION = :dataid", ConnexionOracle)
        Me.Session.BindToTransaction(Cmd)
        ' The council session number is bound as Varchar2 and written unchanged.
        OracleCommon.AddParamToCommand(Cmd, "councilsessionnumber", OracleDbType.Varchar2, councilSessionNumber)
        OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)
        Cmd.ExecuteNonQuery()
        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If
      Catch ex As Exception
        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If
        m_logger.Error("Erreur à l'exécution de la fonction 'UpdateCouncilSessionNumber'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "UpdateCouncilSessionNumber") & ex.Message, ex)
      Finally
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try
    End Sub

#End Region

#Region "Get Parameters"
    ''' <summary>
    ''' Method to get Sequence separator from database.
    ''' </summary>
    ''' <param name="idConvention">Parameters id</param>
    ''' <remarks>
    ''' Use in PGDOC_PARAMETRES table.
    ''' </remarks>
    ''' <returns>sequence separator char.</returns>
    Private Function GetParamSequenceSeparator(ByVal idConvention As Long) As String Implements GED.DAL.IParametresDAL.GetParamSequenceSeparator
      Dim sequenceSeparator As String = String.Empty
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT SEQUENCE_SEPARATOR FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        ' SingleRow means only the first matching row is read, so if several rows share the
        ' IDCONVENTION, the others are ignored.
        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            ' Convert.ToChar throws unless the stored value is exactly one character, and that
            ' surfaces as a DALException. No row or NULL returns an empty string, so callers must
            ' handle an empty separator.
            sequenceSeparator = Convert.ToChar(BaseDAL.EncodeString(oReader.GetString(0)))
          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetParamSequenceSeparator") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return sequenceSeparator

    End Function

    ''' <summary>
    ''' Method to get param auto lock modify file from database.
    ''' </summary>
    ''' <param name="idConvention"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Use in PGDOC_PARAMETRES table.
    ''' </remarks>
    Private Function GetParamAutoLockModifyFile(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamAutoLockModifyFile
      ' Starts at False, so a missing row or a NULL column reports False; otherwise
      ' SetBooleanFromChar maps the stored character.
      Dim autoLockModifyFile As Boolean = False
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT AUTO_LOCK_MODIFY_FILE FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            autoLockModifyFile = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(oReader.GetString(0)))
          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetParamAutoLockModifyFile") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return autoLockModifyFile

    End Function

    Private Function GetParamIsCspConv(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamIsCspConv
      ' CSP_CONV holds an encrypted value, so the Boolean is False unless the decrypted text is
      ' exactly "1".
      Dim isCspConv As Boolean
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT CSP_CONV FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            ' The column is decrypted with Commun.CryptoUtils.DecryptTripleDES before comparing.
            ' Any other decrypted text gives False. A decryption error ends in the Catch and
            ' becomes a DALException.
            If Commun.CryptoUtils.DecryptTripleDES(BaseDAL.EncodeString(oReader.GetString(0))) = "1" Then
              isCspConv = True
            End If
          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetParamIsCspConv") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return isCspConv

    End Function

    ''' <summary>
    ''' The flag is returned through the ByRef isManagePermissiveSecurity, not through the function
    ''' result.
    ''' </summary>
    Private Function GetParamsPermissiveSecurity(ByVal idConvention As Long, ByRef isManagePermissiveSecurity As Boolean) As Boolean Implements GED.DAL.IParametresDAL.GetParamsPermissiveSecurity
      ' The ByRef flag is reset first, so a missing row or a NULL column leaves it False even if
      ' the caller passed True.
      isManagePermissiveSecurity = False
      Dim oReader As OracleDataReader = Nothing
      Dim response = True

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT SECUR_PERMISSIVE FROM PGDOC_PARAMETRES WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            isManagePermissiveSecurity = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(oReader.GetString(0)))
          End If
        End If

      Catch ex As Exception
        response = False
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetParamsPermissiveSecurity") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      ' Any failure is thrown from the Catch, so every normal return of this function gives True.
      Return response

    End Function

    Private Function GetParamExtractContentForm(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamExtractContentForm
      ' An unassigned Boolean is False, which is the result for no row or NULL.
      Dim isExtractContentForm As Boolean
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT EXTRACT_CONTENT_FORM FROM PGDOC_PARAMETRES " +
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then

            isExtractContentForm = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(oReader.GetString(0)))

          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetParamExtractContentForm") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return isExtractContentForm

    End Function

    ''' <summary>
    ''' Returns True if any row in any convention has a non-NULL CSP_CONV, whatever its decrypted
    ''' content may be.
    ''' </summary>
    Private Function HasCspConvInBD() As Boolean Implements GED.DAL.IParametresDAL.HasCspConvInBD
      Dim hasCspConv As Boolean
      Dim oReader As OracleDataReader = Nothing
      Dim Cmd As OracleCommand = Nothing
      Try
        ' ROWNUM = 1 lets Oracle stop at the first matching row.
        Cmd = OracleCommon.CreateOracleTextCommand("SELECT IDPARAMETRES FROM PGDOC_PARAMETRES " + _
                                          "WHERE CSP_CONV IS NOT NULL AND ROWNUM = 1", ConnexionOracle)
        Me.Session.BindToTransaction(Cmd)

        oReader = Cmd.ExecuteReader()
        ' HasRows checks that a row exists without reading it; no IDCONVENTION filter or parameter
        ' is needed.
        If oReader.HasRows Then
          hasCspConv = True
        End If
      Catch ex As Exception
        m_logger.Error("Erreur à l'exécution de la fonction 'HasCspConvInBD'", ex)
        Throw New DALException(String.Format(ERRORMESSAGE, "HasCspConvInBD") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return hasCspConv

    End Function

    Private Function GetLineReturnCommentReso(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetLineReturnCommentReso
      ' Defaults to False for a missing row or a NULL LINERETURN_COMMENT_RESO; otherwise
      ' SetBooleanFromChar decides.
      Dim ResoWithoutAutoNumber As Boolean = False
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT LINERETURN_COMMENT_RESO FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            ResoWithoutAutoNumber = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(oReader.GetString(0)))

          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetLineReturnCommentReso") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return ResoWithoutAutoNumber

    End Function

    ''' <summary>
    ''' Returns the stored CREDITCERTIF_NEXT_NUMBER and advances the stored value by one, so each
    ''' call hands out the current number.
    ''' </summary>
    Private Function GetNextNumberCreditCertificate(ByVal idConvention As Long) As Long Implements GED.DAL.IParametresDAL.GetNextNumberCreditCertificate
      Dim wasInTransaction As Boolean
      Dim nextNumberCreditCertificate As Long
      Dim oReader As OracleDataReader = Nothing

      ' The own-transaction rule matters here. The row lock taken below lasts until this method
      ' commits, or until the caller ends its own transaction.
      If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
        wasInTransaction = True
        Me.Session.BeginTransaction()
      End If

      ' FOR UPDATE makes concurrent callers wait on the row, so two of them cannot read the same
      ' number before either one writes the increment.
      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT CREDITCERTIF_NEXT_NUMBER FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid FOR UPDATE", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
        If oReader.Read Then
          ' There is no IsDBNull check. A NULL column throws, which rolls back an owned
          ' transaction and becomes a DALException. With no row the result stays 0, and the UPDATE
          ' then matches nothing.
          nextNumberCreditCertificate = oReader.GetInt64(0)
        End If

        oReader.Close()
        oReader.Dispose()

        ' The SELECT command is disposed and replaced by a new command for the UPDATE, bound to
        ' the same transaction.
        Cmd.Dispose()
        Cmd = OracleCommon.CreateOracleTextCommand("UPDATE PGDOC_PARAMETRES " + _
          "SET CREDITCERTIF_NEXT_NUMBER=:nextNumber WHERE IDCONVENTION = :dataid", ConnexionOracle)
        Me.Session.BindToTransaction(Cmd)
        ' For example, a stored value of 41 is written back as 42, and 41 is returned.
        OracleCommon.AddParamToCommand(Cmd, "nextNumber", OracleDbType.Int64, nextNumberCreditCertificate + 1)
        OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

        Cmd.ExecuteNonQuery()

        If wasInTransaction Then
          Me.Session.CommitTransaction()
        End If

      Catch ex As Exception
        If wasInTransaction Then
          Me.Session.RollbackTransaction()
        End If
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetNextNumberCreditCertificate") & ex.Message, ex)
      Finally
        ' Covers a reader left open when a failure happened before the explicit close above.
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return nextNumberCreditCertificate

    End Function

    Private Function GetCreateFactSheet(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetCreateFactSheet
      ' Defaults to False for a missing row or a NULL CREATE_FACT_SHEET; otherwise
      ' SetBooleanFromChar decides.
      Dim createFactSheet As Boolean = False
      Dim oReader As OracleDataReader = Nothing

      Dim Cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT CREATE_FACT_SHEET FROM PGDOC_PARAMETRES " + _
                                          "WHERE IDCONVENTION = :dataid", ConnexionOracle)
      Me.Session.BindToTransaction(Cmd)
      OracleCommon.AddParamToCommand(Cmd, "dataid", OracleDbType.Int64, idConvention)

      Try

        oReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)

        If oReader.Read Then
          If Not oReader.IsDBNull(0) Then
            createFactSheet = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(oReader.GetString(0)))
          End If
        End If

      Catch ex As Exception
        m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
        Throw New DALException(String.Format(ERRORMESSAGE, "GetCreateFactSheet") & ex.Message, ex)
      Finally
        If Not oReader Is Nothing AndAlso Not oReader.IsClosed Then
          oReader.Close()
          oReader.Dispose()
        End If
        If Not Cmd Is Nothing Then Cmd.Dispose()
      End Try

      Return createFactSheet

    End Function
#End Region

  End Class

End Namespace
