' Reads and writes rows of the SQL Server SUPPORT table. It fetches one support by id or by code,
' lists all supports or those filtered by TYPE or by search text, and inserts, updates and deletes
' rows; it can also check whether a support is still referenced elsewhere. Every method builds a
' SqlCommand on the inherited Session's connection and binds it to the session's current
' transaction. The write methods open a transaction only when none is active, and they commit or
' roll back only the one they opened, so a caller's outer transaction stays in the caller's hands.
' Rows become Support objects through CreateSupportFromDataReader. Failures are logged and
' rethrown as DALException.
Imports System.Data
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlSupportDAL
    Inherits BaseDAL
    Implements ISupportDAL

    ''' <summary>
    ''' Formatted with the failing method's name in {0}, and the original exception's message is
    ''' appended after the colon. For example, a failed delete yields "...execute the
    ''' 'DeleteSupport' command on the Mssql data source: " followed by the SQL error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order here must match the ordinals 0 to 7 read by CreateSupportFromDataReader.
    ''' The query has no WHERE clause, so FetchSupportListBy can append one.
    ''' </summary>
    Private Const SQLFETCHSUPPORT As String = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT"

    ''' <summary>
    ''' Shared by all instances, so every DAL object writes to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Suppression d'un support
    ''' </summary>
    ''' <param name="IdSupport">Id:clé primaire du support</param>
    ''' *************************************************************************
    Public Sub DeleteSupport(ByVal IdSupport As Long) Implements ISupportDAL.DeleteSupport
        Dim TrxOwner As Boolean
        Dim Cmd As New SqlCommand()

        ' If the session already has a transaction, TrxOwner stays False. The delete then joins
        ' that transaction, and commit or rollback is left to whoever started it.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TrxOwner = True
            Session.BeginTransaction()
        End If

        Try
            Cmd.CommandType = CommandType.Text
            Cmd.Connection = DataSourceConnection
            ' SqlClient refuses to execute a command on a connection with a pending local
            ' transaction unless the command carries that transaction, so this binding must come
            ' before execution.
            Session.BindToTransaction(Cmd)
            ' An id that matches no row deletes nothing and raises no error.
            Cmd.CommandText = "DELETE SUPPORT WHERE id = @ID"

            MssqlCommun.AddParamToCommand(Cmd, "ID", System.Data.SqlDbType.BigInt, IdSupport)

            Cmd.ExecuteNonQuery()

            If TrxOwner Then Session.CommitTransaction()

        Catch ex As Exception
            ' Only a transaction opened here is rolled back. An outer transaction is left open for
            ' its owner, who still receives the DALException.
            If TrxOwner Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSupport") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Récupération d'un support a partir de son ID
    ''' </summary>
    ''' <param name="IdSupport">Id:clé primaire pour le support</param>
    ''' <returns>Un objet de type support</returns>
    ''' *************************************************************************
    Public Function FetchSupport(ByVal IdSupport As Long) As Support Implements ISupportDAL.FetchSupport
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim Reader As SqlDataReader = Nothing

        ' The command is built before the Try, so a failure here (for example, the connection cast
        ' in DataSourceConnection) escapes without being logged or wrapped in DALException.
        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)

        CmdFetchSupport.CommandText = _
           "SELECT " & _
                    "ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE " & _
           "FROM SUPPORT " & _
           "WHERE ID = @ID"

        MssqlCommun.AddParamToCommand(CmdFetchSupport, "ID", SqlDbType.BigInt, IdSupport)

        Try
            ' SingleRow lets the provider stop after the first row. If several rows had the same
            ' ID, only the first would be mapped.
            Reader = CmdFetchSupport.ExecuteReader(System.Data.CommandBehavior.SingleRow)

            If Reader.Read() Then
                Return CreateSupportFromDataReader(Reader)
            Else
                ' A missing row is reported as RecordInexistantException rather than returning
                ' Nothing.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au support ID #" & IdSupport)
            End If

        Catch ex As RecordInexistantException
            ' This rethrows the not-found exception unchanged, so callers can tell "no such
            ' support" apart from a database failure, which the next handler wraps in
            ' DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au support ID #" & IdSupport)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupport") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            ' The reader is closed even when mapping fails. Without a closed reader, the same
            ' connection could not run the next command unless multiple active result sets are
            ' enabled.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Récupération d'un support a partir de son Code
    ''' </summary>
    ''' <param name="CodeSupport">Code du support</param>
    ''' <returns>Un objet de type support</returns>
    ''' *************************************************************************
    Public Function FetchSupport(ByVal CodeSupport As String) As Support Implements ISupportDAL.FetchSupport
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim Reader As SqlDataReader = Nothing

        ' As in the id overload, setup errors before the Try are not wrapped in DALException.
        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)

        CmdFetchSupport.CommandText = _
           "SELECT " & _
                    "ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE " & _
           "FROM SUPPORT " & _
           "WHERE CODE = @CodeSupport"

        ' The code is sent as VarChar, matching how InsertSupport and UpdateSupport write the
        ' column.
        MssqlCommun.AddParamToCommand(CmdFetchSupport, "CodeSupport", SqlDbType.VarChar, CodeSupport)

        Try
            Reader = CmdFetchSupport.ExecuteReader(System.Data.CommandBehavior.SingleRow)

            If Reader.Read() Then
                Return CreateSupportFromDataReader(Reader)
            Else
                ' Same not-found contract as the id overload: callers must catch
                ' RecordInexistantException for unknown codes.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au support Code #" & CodeSupport)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au support ID #" & CodeSupport)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupport") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Récupération de la liste complète des supports
    ''' </summary>
    ''' <returns>Une SupportList</returns>
    ''' *************************************************************************
    Public Function FetchSupportList() As SupportList Implements ISupportDAL.FetchSupportList
        Dim SupportList As New SupportList
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim ReaderSupport As SqlDataReader = Nothing

        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)
        CmdFetchSupport.CommandText = SQLFETCHSUPPORT

        Try
            ' No filter is applied, so the list holds every row. An empty table yields an empty
            ' SupportList, never Nothing.
            ReaderSupport = CmdFetchSupport.ExecuteReader()

            While (ReaderSupport.Read())
                SupportList.Add(CreateSupportFromDataReader(ReaderSupport))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportList") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            If ReaderSupport IsNot Nothing AndAlso Not ReaderSupport.IsClosed Then ReaderSupport.Close()
        End Try

        ' The list is returned only after the Finally block has disposed the command and closed
        ' the reader.
        Return SupportList
    End Function

    ''' <summary>
    ''' Récupération de la liste complète des supports physiques
    ''' </summary>
    ''' <returns>Une SupportList</returns>
    ''' *************************************************************************
    Public Function FetchSupportListPhys() As SupportList Implements ISupportDAL.FetchSupportListPhys
        Dim SupportList As New SupportList
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim ReaderSupport As SqlDataReader = Nothing

        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)
        ' Same mapping as FetchSupportList, limited to rows whose TYPE column equals 1.
        CmdFetchSupport.CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT where TYPE=1"

        Try
            ReaderSupport = CmdFetchSupport.ExecuteReader()

            While (ReaderSupport.Read())
                SupportList.Add(CreateSupportFromDataReader(ReaderSupport))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListPhys'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListPhys") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            If ReaderSupport IsNot Nothing AndAlso Not ReaderSupport.IsClosed Then ReaderSupport.Close()
        End Try

        Return SupportList
    End Function
    ''' <summary>
    ''' Récupération de la liste complète des supports numériques
    ''' </summary>
    ''' <returns>Une SupportList</returns>
    ''' *************************************************************************
    Public Function FetchSupportListNum() As SupportList Implements ISupportDAL.FetchSupportListNum
        Dim SupportList As New SupportList
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim ReaderSupport As SqlDataReader = Nothing

        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)
        ' Limited to rows whose TYPE column equals 2; otherwise identical to FetchSupportListPhys.
        CmdFetchSupport.CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT where TYPE=2"

        Try
            ReaderSupport = CmdFetchSupport.ExecuteReader()

            While (ReaderSupport.Read())
                SupportList.Add(CreateSupportFromDataReader(ReaderSupport))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListNum'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListNum") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            If ReaderSupport IsNot Nothing AndAlso Not ReaderSupport.IsClosed Then ReaderSupport.Close()
        End Try

        Return SupportList
    End Function
    ''' <summary>
    ''' Récupération de la liste complète des supports avec critères
    ''' </summary>
    Public Function FetchSupportListBy(ByVal typeSearch As String, ByVal textSearch As String) As SupportList Implements ISupportDAL.FetchSupportListBy

        Dim SupportList As New SupportList
        Dim CmdFetchSupport As SqlCommand = Nothing
        Dim ReaderSupport As SqlDataReader = Nothing

        CmdFetchSupport = New SqlCommand()
        CmdFetchSupport.CommandType = CommandType.Text
        CmdFetchSupport.Connection = Me.DataSourceConnection()
        Session.BindToTransaction(CmdFetchSupport)
        ' Starts from the unfiltered query, so any typeSearch other than the two exact,
        ' case-sensitive values below returns every row.
        CmdFetchSupport.CommandText = SQLFETCHSUPPORT

        If typeSearch = "CODE" Then
            ' Both the column and the parameter are lowered, so the LIKE comparison ignores case
            ' whatever the collation.
            CmdFetchSupport.CommandText = CmdFetchSupport.CommandText & " WHERE lower(CODE) like @textSearch"
        ElseIf typeSearch = "DESCRIPTION" Then
            CmdFetchSupport.CommandText = CmdFetchSupport.CommandText & " WHERE lower(DESCRIPTION) like @textSearch"
        End If

        ' When typeSearch is non-empty, textSearch must not be Nothing. Reading its Length would
        ' throw outside the Try, so that error would not be wrapped in DALException.
        If typeSearch <> "" Then
            ' A trailing % is added when missing, giving a prefix match. Examples: "Ab" becomes
            ' "ab%"; "ab%" is used as is; "" becomes "%", which matches every non-null value. Any
            ' % or _ inside the text keeps its LIKE meaning.
            If textSearch.Length = 0 OrElse textSearch.Chars(textSearch.Length - 1) <> "%" Then
                MssqlCommun.AddParamToCommand(CmdFetchSupport, "textSearch", SqlDbType.NVarChar, textSearch.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(CmdFetchSupport, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If
        End If


        Try
            ' An empty result gives an empty list, as in FetchSupportList.
            ReaderSupport = CmdFetchSupport.ExecuteReader()

            While (ReaderSupport.Read())
                SupportList.Add(CreateSupportFromDataReader(ReaderSupport))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListBy") & ex.Message, ex)
        Finally
            If CmdFetchSupport IsNot Nothing Then CmdFetchSupport.Dispose()
            If ReaderSupport IsNot Nothing AndAlso Not ReaderSupport.IsClosed Then ReaderSupport.Close()
        End Try

        Return SupportList
    End Function
    ''' <summary>
    ''' Insertion d'un objet de type Support
    ''' </summary>
    ''' <param name="NewSupport">Objet de type Support à insérer</param>
    ''' <returns>Objet Support inséré</returns>
    ''' *************************************************************************
    Public Function InsertSupport(ByVal NewSupport As Support) As Support Implements ISupportDAL.InsertSupport
        Dim TrxOwner As Boolean
        Dim Cmd As New SqlCommand()

        ' Same ownership rule as DeleteSupport: this method commits or rolls back only a
        ' transaction it opened itself.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TrxOwner = True
            Session.BeginTransaction()
        End If

        Try
            Dim IdParameter As SqlParameter
            With NewSupport
                Cmd.CommandType = CommandType.Text
                Cmd.Connection = DataSourceConnection
                Session.BindToTransaction(Cmd)
                ' The insert and SET @Id = SCOPE_IDENTITY() run in one batch. The output parameter
                ' therefore receives the identity generated by this INSERT, not one produced by a
                ' trigger in another scope.
                Cmd.CommandText = _
                        "INSERT INTO Support " & _
                        "(CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE ) " & _
                        "VALUES (@Code, @Description, @Creele, @CreePar, @Modifiele, @ModifiePar, @Type) " & _
                        "SET @Id = SCOPE_IDENTITY()"

                MssqlCommun.AddParamToCommand(Cmd, "Code", SqlDbType.VarChar, .Code)
                MssqlCommun.AddParamToCommand(Cmd, "Description", SqlDbType.VarChar, .Description)
                ' This call comes before CreerLe, CreerPar, ModifieLe and ModifiePar are read. Any
                ' values it sets on the object are the ones sent, and moving it below the
                ' parameters would send the previous values.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(Cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(Cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(Cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(Cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(Cmd, "Type", SqlDbType.Int, .TypeSupport)

                ' The output parameter is declared BigInt to match the Int64 read back for ID in
                ' CreateSupportFromDataReader.
                IdParameter = New SqlParameter("@Id", SqlDbType.BigInt)
                IdParameter.Direction = ParameterDirection.Output
                Cmd.Parameters.Add(IdParameter)

                Cmd.ExecuteNonQuery()
                ' The new identity is written onto the caller's own object, and that same instance
                ' is returned.
                NewSupport.Id = CLng(IdParameter.Value)
            End With

            If TrxOwner Then Session.CommitTransaction()

        Catch ex As Exception
            ' A rollback does not undo changes already made to NewSupport, such as the stamping
            ' call above and possibly Id if only the commit failed.
            If TrxOwner Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSupport") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try

        Return NewSupport
    End Function

    ''' <summary>
    ''' Mise à jour d'un support
    ''' </summary>
    ''' <param name="ObjSupport">Support à mettre à jour</param>
    ''' *************************************************************************
    Public Sub UpdateSupport(ByVal ObjSupport As Support) Implements ISupportDAL.UpdateSupport
        Dim Cmd As SqlCommand = Nothing
        Dim TrxOwner As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            TrxOwner = True
            Session.BeginTransaction()
        End If

        Try
            ' Unlike DeleteSupport and InsertSupport, the command is created inside the Try, so a
            ' failure while building it is also wrapped in DALException.
            Cmd = New SqlCommand()
            Cmd.CommandType = CommandType.Text
            Cmd.Connection = DataSourceConnection()
            Session.BindToTransaction(Cmd)
            ' CREELE and CREEPAR are not in the SET list, so creation stamps survive updates. An
            ' Id matching no row updates nothing and raises no error.
            Cmd.CommandText = "UPDATE SUPPORT  " & _
                              "SET CODE = @Code, DESCRIPTION = @Description, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, TYPE=@Type " & _
                              "WHERE ID = @Id"

            MssqlCommun.AddParamToCommand(Cmd, "Code", SqlDbType.VarChar, ObjSupport.Code)
            MssqlCommun.AddParamToCommand(Cmd, "Description", SqlDbType.VarChar, ObjSupport.Description)
            ' Called before ModifieLe and ModifiePar are read, so the parameters carry whatever
            ' this call sets. The object keeps those values even if the update is rolled back.
            ObjSupport.ModifyDateModifUserProperties()
            MssqlCommun.AddParamToCommand(Cmd, "Modifiele", SqlDbType.DateTime, ObjSupport.ModifieLe)
            MssqlCommun.AddParamToCommand(Cmd, "ModifiePar", SqlDbType.VarChar, ObjSupport.ModifiePar)
            MssqlCommun.AddParamToCommand(Cmd, "Type", SqlDbType.Int, ObjSupport.TypeSupport)
            MssqlCommun.AddParamToCommand(Cmd, "Id", SqlDbType.BigInt, ObjSupport.Id)

            Cmd.ExecuteNonQuery()

            If TrxOwner Then Session.CommitTransaction()

        Catch ex As Exception
            If TrxOwner Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSupport") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    '''<summary>
    '''     Contrôle si on peut effacer un support dans le système
    ''' </summary>
    ''' <param name="IDSupport">Identifiant du support</param>
    ''' <returns> True si effacement possible</returns>
    ''' -----------------------------------------------------------------------------
    Public Function CanDeleteSupport(ByVal IDSupport As Long, ByRef objTitle As String) As Boolean Implements ISupportDAL.CanDeleteSupport
        Dim res As Boolean = True
        Dim Cmd As SqlCommand = Nothing
        Dim objId As Long = 0
        ' Reset up front so the caller receives an empty title whenever deletion is allowed.
        objTitle = String.Empty
        Try
            ' This is a read-only check, so no transaction is opened. One referencing row in
            ' sygid_contenusommaire is enough to block deletion.
            Cmd = MssqlCommun.CreateMssqlTextCommand("select top 1 idContenuSommaire as idObj from sygid_contenusommaire where support = @IDSupport ", Me.DataSourceConnection())
            Session.BindToTransaction(Cmd)

            MssqlCommun.AddParamToCommand(Cmd, "IDSupport", SqlDbType.BigInt, IDSupport)

            ' With no referencing row, ExecuteScalar returns Nothing and CLng(Nothing) gives 0, so
            ' res stays True. A NULL idContenuSommaire would come back as DBNull and fail the
            ' conversion, which surfaces as DALException.
            objId = CLng(Cmd.ExecuteScalar())
            ' Only a positive id counts as a reference; 0 or a negative value leaves the support
            ' deletable.
            If objId > 0 Then
                res = False
                ' The referencing object's title is looked up through the same Session and handed
                ' back through the ByRef objTitle.
                objTitle = ObjetSysteme.GetObjet(objId, Session).Titre
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteSupport") & ex.Message, ex)
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try
        Return res
    End Function

#Region "Méthodes privées diverses et utilitaires"

    ''' <summary>
    ''' Création d'un objet de type Support à partir d'un ordinal de données Mssql
    ''' </summary>
    ''' <param name="ObjReader">Pointeur sur le Reader contenant les données </param>
    ''' <returns>Un objet de type Support à partir d'un ordinal de données Mssql</returns>
    ''' *************************************************************************
    Private Function CreateSupportFromDataReader(ByRef objReader As SqlDataReader) As Support
        ' Columns are read by position, so every SELECT feeding this method must list ID, CODE,
        ' DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE in that order.
        Dim NewSupport As New Support

        With objReader
            ' ID is read without a null check and with GetInt64, so the column must be a non-null
            ' BIGINT or this throws.
            NewSupport.Id = .GetInt64(0)

            ' Each nullable column is assigned only when present. A NULL leaves the new Support's
            ' default for that property.
            If Not .IsDBNull(1) Then
                ' The text columns CODE, DESCRIPTION, CREEPAR and MODIFIEPAR pass through
                ' BaseDAL.EncodeString; dates and TYPE are taken as read.
                NewSupport.Code = BaseDAL.EncodeString(.GetString(1))
            End If

            If Not .IsDBNull(2) Then
                NewSupport.Description = BaseDAL.EncodeString(.GetString(2))
            End If

            If Not (.IsDBNull(3)) Then
                NewSupport.CreerLe = .GetDateTime(3)
            End If

            If Not (.IsDBNull(4)) Then
                NewSupport.CreerPar = BaseDAL.EncodeString(.GetString(4))
            End If

            If Not (.IsDBNull(5)) Then
                NewSupport.ModifieLe = .GetDateTime(5)
            End If

            If Not (.IsDBNull(6)) Then
                NewSupport.ModifiePar = BaseDAL.EncodeString(.GetString(6))
            End If

            If (Not (.IsDBNull(7))) Then
                ' GetDecimal requires TYPE to be returned as a decimal or numeric value; an int
                ' column would throw InvalidCastException. Convert.ToInt32 rounds half to even
                ' before the enum cast, so 1.0 gives 1 and 2.5 gives 2. The cast does not reject
                ' values outside the enum.
                NewSupport.TypeSupport = CType(Convert.ToInt32(.GetDecimal(7)), TypeSupport)
            End If
        End With

        Return NewSupport
    End Function

    ''' <summary>
    ''' Retourne une connection à la data source de type Mssql
    ''' </summary>
    ''' <returns>Une connection à la data source de type Mssql</returns>
    ''' *************************************************************************
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' Every command in this class runs on the session's connection. A session whose
            ' connection is not a SqlConnection makes this cast throw InvalidCastException.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Récupération de la liste de tous les supports
    ''' </summary>
    ''' <returns>Reader contenant la liste de tous les supports</returns>
    ''' *************************************************************************
    Public Function FetchSupportReader() As IDataReader Implements ISupportDAL.FetchSupportReader
        'Cmd est déclaré SANS l'instruction USING car cette commande ne sera pas éliminée explicitement (méthode DISPOSE)
        Dim Cmd As New SqlCommand()

        ' There is no Try here, so failures reach the caller as raw SqlClient exceptions rather
        ' than DALException.
        Cmd.CommandType = CommandType.Text
        Cmd.Connection = DataSourceConnection()
        Session.BindToTransaction(Cmd)
        ' SELECT * returns columns in table-definition order, not the fixed list used by
        ' SQLFETCHSUPPORT, so the result is not passed through CreateSupportFromDataReader.
        Cmd.CommandText = "SELECT * FROM SUPPORT"

        ' The reader is returned open on the shared session connection. The caller must close it
        ' before that connection can run another command.
        Return Cmd.ExecuteReader()

    End Function

#End Region

End Class
