Imports GALMEZA.Weldarex.AlroTo.GED.Mssql.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun

Imports GALMEZA.AntiXSSProtection

Namespace Global.GALMEZA.Weldarex.AlroTo.GED.Mssql

    Partial Public Class MssqlParametresDAL
        Inherits BaseDAL
        Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IParametresDAL

#Region "Membres de IParametresDAL"

#Region "Méthodes outils"


#Region "Supprimer"

        ''' <summary>
        ''' Supprimer les paramètres 
        ''' </summary>
        Private Sub SupprimerUnParametre(oParametres As GED.DAL.Parametres) Implements GED.DAL.IParametresDAL.SupprimerUnParametre
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim bCommandeExterne As Boolean

            ' When the session reports NoTransaction, this method begins the transaction and
            ' is the one that commits or rolls it back. Otherwise the command is only bound to the
            ' session's transaction, and committing is left to its owner.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            Try

                cmd = New SqlClient.SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.Connection = Me.ConnexionMssql

                Session.BindToTransaction(cmd)
                ' The row is removed by its own IDPARAMETRES key, not by IDCONVENTION as in the
                ' other methods, so only the parameter row carried by oParametres is targeted.
                cmd.CommandText = "DELETE PGDOC_PARAMETRES WHERE IDPARAMETRES = @dataId"

                AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, oParametres.IdParametres)
                ' The affected row count is not checked, so an id that matches no row completes
                ' and commits without raising anything.
                Dim result As Integer = cmd.ExecuteNonQuery()

                ' The commit sits inside the Try after the delete, so a failing ExecuteNonQuery
                ' skips it and goes to the Catch instead.
                If bCommandeExterne Then Session.CommitTransaction()

            Catch ex As Exception
                ' A transaction owned by the caller is left open here; the caller sees the
                ' DALException and decides whether to roll back its own work.
                If bCommandeExterne = True Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnParametre'", ex)
                ' The message joins the formatted ERRORMESSAGE with the inner message, and the
                ' original exception is kept as InnerException, so callers get both the context
                ' and the cause.
                Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUnParametre") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    ' Disposal runs on both paths, after the commit or the rollback has already
                    ' happened.
                    cmd.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Count params which are not null and in ONCONVENTION            
        ''' </summary>
        Private Function CountIsSecurityOnConvention() As Long Implements GED.DAL.IParametresDAL.CountIsSecurityOnConvention
            ' Counts rows whose SECUR_ONCONVENTION is exactly 'O' across the whole table, not for
            ' one convention; NULL or any other value is not counted. No transaction is opened
            ' here; the command only joins one if the session already holds it.
            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            Session.BindToTransaction(cmd)

            cmd.CommandText = "SELECT count(*) FROM PGDOC_PARAMETRES WHERE SECUR_ONCONVENTION = 'O'"

            Try
                ' count(*) comes back as an Integer boxed in Object, and CLng widens it to the
                ' Long the interface expects, so a count of 3 is returned as 3L.
                Return CLng(cmd.ExecuteScalar())
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CountIsSecurityOnConvention'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CountIsSecurityOnConvention") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Update NBROBJSUPPR on convention with increment         
        ''' </summary>
        Private Sub UpdateNbrObjSuppr(ByVal idConvention As Long, ByVal Incr As Integer) Implements GED.DAL.IParametresDAL.UpdateNbrObjSuppr
            Dim bCommandeExterne As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing

            ' The SELECT and the UPDATE must share one transaction so that the row lock taken by
            ' the SELECT lasts until the new value is written, which is why one is opened here
            ' when the session has none.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            ' UPDLOCK with ROWLOCK makes a second caller running this same SELECT wait until this
            ' transaction ends, so two concurrent increments cannot both start from the same old
            ' value.
            cmd = CreateMssqlTextCommand("SELECT NBROBJSUPPR FROM PGDOC_PARAMETRES WITH (UPDLOCK, ROWLOCK) WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)

                ' Starts at 0, so a missing row or a NULL counter is treated as zero before the
                ' increment is applied.
                Dim nbrobjsuppr As Long
                If dr.Read() AndAlso Not dr.IsDBNull(0) Then
                    ' The column is read as a Decimal and then converted; Convert.ToInt64 rounds a
                    ' fractional value to the nearest whole number instead of truncating it.
                    nbrobjsuppr = Convert.ToInt64(dr.GetDecimal(0))
                End If
                ' The reader must be closed before the UPDATE runs, because a SqlConnection
                ' without multiple active result sets refuses a new command while a reader is
                ' still open on it.
                If dr IsNot Nothing AndAlso Not dr.IsClosed() Then
                    dr.Close()
                    dr.Dispose()

                End If

                ' Incr can be negative to decrement the counter.
                nbrobjsuppr = nbrobjsuppr + Incr

                ' Worked example: a stored 3 with Incr -5 gives -2, which is clamped to 0 here; a
                ' stored 3 with Incr 2 writes 5.
                If nbrobjsuppr < 0 Then
                    nbrobjsuppr = 0
                End If


                ' The same command object is reused, so the SELECT's dataid parameter is cleared
                ' before both parameters are added again for the UPDATE.
                cmd.Parameters.Clear()
                cmd.CommandText = "UPDATE PGDOC_PARAMETRES SET NBROBJSUPPR=@nbrobjsuppr WHERE IDCONVENTION = @dataid"
                AddParamToCommand(cmd, "NbrObjSuppr", SqlDbType.BigInt, nbrobjsuppr)
                AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
                ' The UPDATE matches every row with that IDCONVENTION; if none exists, nothing is
                ' written, even when the computed value is above zero.
                cmd.ExecuteNonQuery()

                If bCommandeExterne Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If bCommandeExterne Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNbrObjSuppr'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "UpdateNbrObjSuppr") & ex.Message, ex)
            Finally
                ' On the success path the reader is already closed above, so this branch only acts
                ' when an exception left it open.
                If dr IsNot Nothing AndAlso Not dr.IsClosed() Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

        End Sub
#End Region

#Region "Update"
        ''' <summary>
        ''' Overwrites RESOLUTION_NUMBER_NEXT_NUMBER for the convention with the given value as
        ''' passed; nothing is read or incremented here, so any sequencing is up to the caller. It
        ''' follows the same open-or-join transaction pattern as the other writers.
        ''' </summary>
        Private Sub UpdateNextResolutionNumber(ByVal idConvention As Long, ByVal NextResolutionNumber As Long) Implements GED.DAL.IParametresDAL.UpdateNextResolutionNumber
            Dim bCommandeExterne As Boolean
            Dim cmd As New SqlClient.SqlCommand

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            Try
                ' The command built by CreateMssqlTextCommand replaces the one declared above, and
                ' the Finally disposes this replacement.
                cmd = CreateMssqlTextCommand("UPDATE PGDOC_PARAMETRES SET RESOLUTION_NUMBER_NEXT_NUMBER=@nextresolutionnumber WHERE IDCONVENTION = @dataid", ConnexionMssql)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "nextresolutionnumber", SqlDbType.BigInt, NextResolutionNumber)
                AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
                ' Zero matching rows is not treated as an error, so an unknown idConvention still
                ' commits.
                cmd.ExecuteNonQuery()
                If bCommandeExterne Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If bCommandeExterne Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNextResolutionNumber'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "UpdateNextResolutionNumber") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Writes the RESOLUTION_NUMBER_STATIC_PART text for one convention. The text is sent as a
        ''' VarChar parameter, so it never becomes part of the SQL string.
        ''' </summary>
        Private Sub UpdateResolutionNumberStaticPart(ByVal idConvention As Long, ByVal resolutionNumberStaticPart As String) Implements GED.DAL.IParametresDAL.UpdateResolutionNumberStaticPart
            Dim bCommandeExterne As Boolean
            Dim cmd As New SqlClient.SqlCommand

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            Try
                cmd = CreateMssqlTextCommand("UPDATE PGDOC_PARAMETRES SET RESOLUTION_NUMBER_STATIC_PART=@resolution_number_static_part WHERE IDCONVENTION = @dataid", ConnexionMssql)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "resolution_number_static_part", SqlDbType.VarChar, resolutionNumberStaticPart)
                AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
                cmd.ExecuteNonQuery()
                If bCommandeExterne Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If bCommandeExterne Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'UpdateResolutionNumberStaticPart'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "UpdateResolutionNumberStaticPart") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern as UpdateResolutionNumberStaticPart, applied to COUNCIL_SESSION_NUMBER. The
        ''' session number is stored as text (VarChar), not as an integer.
        ''' </summary>
        Private Sub UpdateCouncilSessionNumber(ByVal idConvention As Long, ByVal councilSessionNumber As String) Implements GED.DAL.IParametresDAL.UpdateCouncilSessionNumber
            Dim bCommandeExterne As Boolean
            Dim cmd As New SqlClient.SqlCommand

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            Try
                cmd = CreateMssqlTextCommand("UPDATE PGDOC_PARAMETRES SET COUNCIL_SESSION_NUMBER=@councilsessionnumber WHERE IDCONVENTION = @dataid", ConnexionMssql)
                Session.BindToTransaction(cmd)
                AddParamToCommand(cmd, "councilsessionnumber", SqlDbType.VarChar, councilSessionNumber)
                AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
                cmd.ExecuteNonQuery()
                If bCommandeExterne Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If bCommandeExterne Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'UpdateCouncilSessionNumber'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "UpdateCouncilSessionNumber") & ex.Message, ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Sub
#End Region

#Region "Select"

        ''' <summary>
        ''' récupérer la valeur de SEQUENCE_SEPARATOR
        ''' </summary>
        Private Function GetParamSequenceSeparator(ByVal idConvention As Long) As String Implements GED.DAL.IParametresDAL.GetParamSequenceSeparator
            ' Returns the separator as a one-character string. A missing row or a NULL column
            ' leaves String.Empty.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim TheString As String = String.Empty

            cmd = CreateMssqlTextCommand("SELECT SEQUENCE_SEPARATOR FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        ' Convert.ToChar needs the encoded value to be exactly one character long;
                        ' any other length throws a FormatException, which the Catch turns into a
                        ' DALException. The resulting Char is then stored back into a String.
                        TheString = Convert.ToChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
            Catch ex As Exception
                ' The log line records the convention id but not the exception; the details travel
                ' in the thrown DALException instead.
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetParamSequenceSeparator") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return TheString
        End Function

        ''' <summary>
        ''' récupérer la valeur de AUTO_LOCK_MODIFY_FILE
        ''' </summary>
        Private Function GetParamAutoLockModifyFile(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamAutoLockModifyFile
            ' Reads AUTO_LOCK_MODIFY_FILE and stays False when the row is missing or the column is
            ' NULL. Mapping the stored text to a Boolean is left to SetBooleanFromChar, applied
            ' after EncodeString as in the other flag readers.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim AutoLockModifyFile As Boolean = False

            cmd = CreateMssqlTextCommand("SELECT AUTO_LOCK_MODIFY_FILE FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        AutoLockModifyFile = SetBooleanFromChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetParamAutoLockModifyFile") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return AutoLockModifyFile
        End Function

        ''' <summary>
        ''' récupérer la valeur de CSP_CONV
        ''' </summary>
        Private Function GetParamIsCspConv(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamIsCspConv
            ' CSP_CONV is held encrypted. The method decrypts it with CryptoUtils.DecryptTripleDES
            ' and reports True only when the plaintext is exactly "1".
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim IsCspConv As Boolean = False

            cmd = CreateMssqlTextCommand("SELECT CSP_CONV FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        ' Any other plaintext, a NULL column or a missing row yields False, while
                        ' a decryption failure surfaces as a DALException rather than as False.
                        If GALMEZA.Weldarex.AlroTo.Commun.CryptoUtils.DecryptTripleDES(BaseDAL.EncodeString(dr.GetString(0))) = "1" Then
                            IsCspConv = True
                        End If
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetParamIsCspConv") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return IsCspConv
        End Function

        ''' <summary>
        ''' récupérer la valeur de SECUR_PERMISSIVE
        ''' </summary>
        Private Function GetParamsPermissiveSecurity(ByVal idConvention As Long, ByRef isManagePermissiveSecurity As Boolean) As Boolean Implements GED.DAL.IParametresDAL.GetParamsPermissiveSecurity
            ' The ByRef result is reset first, so a missing row or a NULL column reports False to
            ' the caller.
            isManagePermissiveSecurity = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            ' The function's own return value only signals that the read completed; the actual
            ' setting goes out through isManagePermissiveSecurity.
            Dim validation As Boolean = True

            cmd = CreateMssqlTextCommand("SELECT SECUR_PERMISSIVE FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        isManagePermissiveSecurity = SetBooleanFromChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
                ' Returning inside the Try still runs the Finally, so the reader and command are
                ' closed before the value reaches the caller.
                Return validation

            Catch ex As Exception
                validation = False
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetParamsPermissiveSecurity") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End Function


        ''' <summary>
        ''' REcupere la valeur du parametre EXTRACT_CONTENT_FORM
        ''' </summary>
        Private Function GetParamExtractContentForm(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetParamExtractContentForm
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing

            ' Not set explicitly, so it keeps the Boolean default False when the row is missing or
            ' the column is NULL.
            Dim extractContentForm As Boolean

            cmd = CreateMssqlTextCommand("SELECT EXTRACT_CONTENT_FORM FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        extractContentForm = SetBooleanFromChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetParamExtractContentForm") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            Return extractContentForm
        End Function

        ''' <summary>
        ''' Verifie si une convention est de type CSP
        ''' </summary>
        Private Function HasCspConvInBD() As Boolean Implements GED.DAL.IParametresDAL.HasCspConvInBD
            ' Checks the whole table rather than one convention: it returns True as soon as any
            ' row has a non-NULL CSP_CONV, whatever that value decrypts to. It can therefore be
            ' True while GetParamIsCspConv returns False for every convention.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing

            Dim cspconv As Boolean = False

            Try
                cmd = CreateMssqlTextCommand("SELECT TOP 1 IDPARAMETRES FROM PGDOC_PARAMETRES WHERE CSP_CONV IS NOT NULL", ConnexionMssql)
                Session.BindToTransaction(cmd)

                ' TOP 1 caps the result at one row, and HasRows gives the answer without calling
                ' Read.
                dr = cmd.ExecuteReader()

                If dr.HasRows Then
                    cspconv = True
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'HasCspConvInBD'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "HasCspConvInBD") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return cspconv
        End Function

        ''' <summary>
        ''' Recupere la valeur du parametre LINERETURN_COMMENT_RESO
        ''' </summary>
        Private Function GetLineReturnCommentReso(ByVal idConvention As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IParametresDAL.GetLineReturnCommentReso
            ' Reads LINERETURN_COMMENT_RESO with the same fallback to False on a missing row or a
            ' NULL column, converting through SetBooleanFromChar.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim lineReturnCommentReso As Boolean = False

            cmd = CreateMssqlTextCommand("SELECT LINERETURN_COMMENT_RESO FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        lineReturnCommentReso = SetBooleanFromChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetLineReturnCommentReso") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return lineReturnCommentReso
        End Function

        ''' <summary>
        ''' récupérer le prochain numéro de certificat de crédit à attribuer
        ''' </summary>
        Private Function GetNextNumberCreditCertificate(ByVal idConvention As Long) As Long Implements GED.DAL.IParametresDAL.GetNextNumberCreditCertificate
            ' Hands out numbers: it returns the current CREDITCERTIF_NEXT_NUMBER and stores that
            ' value plus one, with the row locked inside one transaction so concurrent callers are
            ' serialized. Example: a stored 41 is returned as 41 and the column becomes 42.
            Dim bCommandeExterne As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim nextNumber As Long

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                bCommandeExterne = True
                Session.BeginTransaction()
            End If
            cmd = CreateMssqlTextCommand("SELECT CREDITCERTIF_NEXT_NUMBER FROM PGDOC_PARAMETRES WITH (UPDLOCK, ROWLOCK) WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)

                If dr.Read() Then
                    ' GetInt64 needs a non-NULL bigint, so a NULL column throws here and a
                    ' transaction opened by this call is rolled back. If no row matches,
                    ' nextNumber stays 0, the UPDATE touches nothing and 0 is returned.
                    nextNumber = dr.GetInt64(0)
                End If
                ' The reader is closed before the UPDATE because the connection cannot run it
                ' while a reader is open. The UPDLOCK taken by the SELECT is held by the
                ' transaction, not by the reader.
                dr.Close()

                ' The SELECT command is disposed and a fresh one is built for the UPDATE, so no
                ' parameters carry over; cmd now refers to the new command, which the Finally
                ' disposes.
                cmd.Dispose()
                cmd = CreateMssqlTextCommand("UPDATE PGDOC_PARAMETRES SET CREDITCERTIF_NEXT_NUMBER=@nextNumber WHERE IDCONVENTION = @dataid", ConnexionMssql)
                Session.BindToTransaction(cmd)
                ' nextNumber + 1 is Long arithmetic. At Long.MaxValue it raises an
                ' OverflowException under Visual Basic's default overflow checking, and the Catch
                ' rethrows it as a DALException.
                AddParamToCommand(cmd, "nextNumber", SqlDbType.BigInt, nextNumber + 1)
                AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)

                cmd.ExecuteNonQuery()

                If bCommandeExterne Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                If bCommandeExterne Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetNextNumberCreditCertificate") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try

            ' The number is returned only after the increment has been written and, when this call
            ' owns the transaction, committed.
            Return nextNumber
        End Function

        ''' <summary>
        ''' REcupere la valeur du parametre CREATE_FACT_SHEET
        ''' </summary>
        Private Function GetCreateFactSheet(ByVal idConvention As Long) As Boolean Implements GED.DAL.IParametresDAL.GetCreateFactSheet

            ' Reads CREATE_FACT_SHEET with the same pattern: one row by IDCONVENTION, False on a
            ' missing row or a NULL column, and the text converted by SetBooleanFromChar after
            ' EncodeString.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dr As SqlClient.SqlDataReader = Nothing
            Dim CreateFactSheet As Boolean = False

            'recuperation de la valeur de CREATE_FACT_SHEET
            cmd = CreateMssqlTextCommand("SELECT CREATE_FACT_SHEET FROM PGDOC_PARAMETRES WHERE IDCONVENTION = @dataid", ConnexionMssql)
            Session.BindToTransaction(cmd)
            AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, idConvention)
            Try
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    If Not dr.IsDBNull(0) Then
                        CreateFactSheet = SetBooleanFromChar(BaseDAL.EncodeString(dr.GetString(0)))
                    End If
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à la lecture pour la convention ID #" & idConvention)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetCreateFactSheet") & ex.Message, ex)
            Finally
                If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
            End Try
            Return CreateFactSheet
        End Function

#End Region

#End Region

#End Region

    End Class

End Namespace
