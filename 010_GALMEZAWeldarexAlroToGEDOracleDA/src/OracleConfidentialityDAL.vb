' Reads and writes rows of the Oracle CONFIDENTIALITY table for the IConfidentialityDAL contract,
' and maps each row to a Confidentiality object through CreateConfidentialityFromDataReader. Every
' command runs on the connection held by the inherited Session and is enlisted in its current
' transaction through BindToTransaction. The write methods start and own a transaction only when
' the session has none, so they can also run inside a caller's larger unit of work and leave
' commit or rollback to that caller. UpdateConfidentiality reads the stored row first and, when
' the level changes, copies the new level onto linked OBJET rows in the same transaction. Failures
' are logged and rethrown as DALException, except in FetchConfidentialityByLevel, which returns
' Nothing instead.
Imports Oracle.DataAccess.Client

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.Specialized
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.MetaObjetDefinitions

''' <summary>
''' Accès aux données pour les niveaux de confidentialité (Oracle)
''' </summary>
Public Class OracleConfidentialityDAL
    Inherits BaseDAL

    Implements IConfidentialityDAL

    ''' <summary>
    ''' Composite format: {0} takes the method name and the caller appends the inner exception
    ''' message, so 'DeleteConfidentiality' gives "...execute the 'DeleteConfidentiality' command on
    ''' the Oracle data source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    Private Const SQLFETCHCONFIDENTIALITY As String = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"
    Private Const SQLDELETE As String = "DELETE CONFIDENTIALITY WHERE IDCONFIDENTIALITY = :ID"
    ''' <summary>
    ''' Anonymous PL/SQL block: the RETURNING clause writes the key generated for the new row into
    ''' the :IDRETURN bind, which InsertConfidentiality reads back through an output parameter of
    ''' that name. The two input binds come before it, in the same order as the parameters are
    ''' added.
    ''' </summary>
    Private Const SQLINSERT As String = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO CONFIDENTIALITY (LLEVEL, DESCRIPTION) VALUES (:LLevel, :Description) returning IDCONFIDENTIALITY into :IDRETURN; END; "
    Private Const SQLUPDATE As String = "UPDATE CONFIDENTIALITY SET LLEVEL=:LLevel, DESCRIPTION=:Description WHERE IDCONFIDENTIALITY=:Id"
    Private Const SQLSELECT As String = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"
    ''' <summary>
    ''' Copies a level onto every OBJET row linked to the given confidentiality id; only
    ''' UpdateConfidentiality uses it, and only when the level changes.
    ''' </summary>
    Private Const SQLUPDATEOBJET As String = "UPDATE OBJET SET CONFIDENTIALITYLEVEL = :LLevel WHERE IDCONFIDENTIALITY = :Idconfidentiality"

    ''' <summary>
    ''' Shared by all instances of the class; every catch block logs here before it rethrows or
    ''' returns.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region " Méthodes publiques "
    ''' <summary>
    ''' Supprime un niveau de confidentialité
    ''' </summary>
    Public Sub DeleteConfidentiality(ByVal IdConfidentiality As Long) Implements IConfidentialityDAL.DeleteConfidentiality

        ' Flag spécifiant si on doit lancer une transaction
        Dim blnUseTransaction As Boolean

        ' Si pas de transaction en cours, on en démarre une
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            ' This call now owns the transaction, so only it commits or rolls back; when a
            ' caller's transaction is already open, the delete joins it and the caller decides the
            ' outcome.
            blnUseTransaction = True
            Session.BeginTransaction()
        End If

        Dim objCmd As OracleCommand
        objCmd = Nothing

        Try
            objCmd = New OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection

            Session.BindToTransaction(objCmd)
            objCmd.CommandText = SQLDELETE

            OracleCommon.AddParamToCommand(objCmd, "ID", OracleDbType.Int64, IdConfidentiality)

            ' The affected row count is not checked, so an id with no matching row completes
            ' without error.
            objCmd.ExecuteNonQuery()

            If (blnUseTransaction) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (blnUseTransaction) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteConfidentiality'", ex)
            ' The original exception stays as InnerException, and its message is also appended to
            ' the formatted text.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteConfidentiality") & ex.Message, ex)

        Finally
            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Charge un niveau de confidentialité
    ''' </summary>
    Public Function FetchConfidentiality(ByVal IdConfidentiality As Long) As Confidentiality Implements IConfidentialityDAL.FetchConfidentiality

        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        ' The command is built before the Try, so a failure here or in BindToTransaction
        ' propagates as it is, without logging or DALException wrapping.
        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection

        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY WHERE IDCONFIDENTIALITY = :ID"

        OracleCommon.AddParamToCommand(objCmd, "ID", OracleDbType.Int64, IdConfidentiality)

        Try
            ' SingleRow limits the reader to the first row returned for this id.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If (objReader.Read()) Then
                Return CreateConfidentialityFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au niveau de confidentialité ID #" & IdConfidentiality)
            End If
        Catch ex As RecordInexistantException
            ' Rethrown unchanged so callers can tell a missing id from a database failure; without
            ' this clause the general handler below would wrap it in DALException.
            Throw
        Catch ex As Exception
            m_logger.Error(String.Format(ERRORMESSAGE, "FetchConfidentiality") & ex.Message, ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchConfidentiality") & ex.Message, ex)
        Finally
            If (Not (objReader Is Nothing)) Then
                If (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If

            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Charge la liste complète des niveaux de confidentialités
    ''' </summary>
    Public Function FetchConfidentialityList() As ConfidentialityList Implements IConfidentialityDAL.FetchConfidentialityList

        ' Created before the query, so an empty table yields an empty list rather than Nothing.
        Dim objList As New ConfidentialityList()

        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"

        Try
            objReader = objCmd.ExecuteReader()
            While (objReader.Read())
                objList.Add(CreateConfidentialityFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConfidentialityList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchConfidentialityList") & ex.Message, ex)
        Finally
            If (Not (objReader Is Nothing)) Then
                If (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If

            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Création d'un nouveau niveau de confidentialité
    ''' </summary>
    ''' <param name="NewConfidentiality">Instance du nouveau niveau</param>
    ''' <returns>Instance du nouveau niveau de confidentialité</returns>
    Public Function InsertConfidentiality(ByVal NewConfidentiality As Confidentiality) As Confidentiality Implements IConfidentialityDAL.InsertConfidentiality

        ' Flag spécifiant si on doit lancer une transaction
        Dim blnUseTransaction As Boolean

        ' Si pas de transaction en cours, on en démarre une
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnUseTransaction = True
            Session.BeginTransaction()
        End If
        Dim objCmd As OracleCommand
        objCmd = Nothing

        Try
            Dim objConfidentiality As Confidentiality = NewConfidentiality

            objCmd = New OracleCommand
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection

            Session.BindToTransaction(objCmd)
            objCmd.CommandText = SQLINSERT

            OracleCommon.AddParamToCommand(objCmd, "LLevel", OracleDbType.Int32, objConfidentiality.Level)
            OracleCommon.AddParamToCommand(objCmd, "Description", OracleDbType.Varchar2, objConfidentiality.Description)

            ' The generated key comes back through this output bind, whose name matches :IDRETURN
            ' in SQLINSERT. ODP.NET binds by position unless the command's BindByName is set, so
            ' it is added after the two inputs, in placeholder order.
            Dim retParam As New OracleParameter
            retParam.OracleDbType = OracleDbType.Int64
            retParam.ParameterName = "IDRETURN"
            retParam.Direction = ParameterDirection.Output
            objCmd.Parameters.Add(retParam)

            objCmd.ExecuteNonQuery()
            ' The value is read only after ExecuteNonQuery, once the PL/SQL block has filled it,
            ' and is parsed from its string form into a Long.
            objConfidentiality.IDConfidentiality = Long.Parse(retParam.Value.ToString)
            objConfidentiality = Nothing
            If (blnUseTransaction) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (blnUseTransaction) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertConfidentiality'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertConfidentiality") & ex.Message, ex)

        Finally
            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try

        Return NewConfidentiality
    End Function

    ''' <summary>
    ''' Mise à jour d'un niveau de confidentialité
    ''' </summary>
    ''' <param name="ObjConfidentiality">Instance de confidentialité à mettre à jour</param>
    Public Sub UpdateConfidentiality(ByVal ObjConfidentiality As Confidentiality) Implements IConfidentialityDAL.UpdateConfidentiality

        Dim objCmd As OracleCommand = Nothing
        ' Flag spécifiant si on doit lancer une transaction
        Dim blnUseTransaction As Boolean

        ' Read before any transaction starts: a missing id throws RecordInexistantException from
        ' FetchConfidentiality, and the update stops before touching the database. The old level
        ' kept here decides below whether OBJET rows need updating.
        Dim objOldObjConf As Confidentiality = FetchConfidentiality(ObjConfidentiality.IDConfidentiality)

        ' Si pas de transaction en cours, on en démarre une
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            blnUseTransaction = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.CommandText = SQLUPDATE

            ' Added in the order LLevel, Description, Id to match the placeholders in SQLUPDATE.
            OracleCommon.AddParamToCommand(objCmd, "LLevel", OracleDbType.Int32, ObjConfidentiality.Level)
            OracleCommon.AddParamToCommand(objCmd, "Description", OracleDbType.Varchar2, ObjConfidentiality.Description)
            OracleCommon.AddParamToCommand(objCmd, "Id", OracleDbType.Int64, ObjConfidentiality.IDConfidentiality)

            objCmd.ExecuteNonQuery()

            ' Mise à jour de l'attribut "niveau de confidentialité" sur les objets indexés à ce celui-ci
            ' Ne s'exécute uniquement si le niveau de confidentialité a été modifié
            If (ObjConfidentiality.Level <> objOldObjConf.Level) Then

                ' The first command is disposed and replaced so the OBJET update runs with only
                ' its own two parameters, inside the same transaction. Example: a stored level of
                ' 2 changed to 3 runs this statement; a new description with level 2 kept skips
                ' it.
                objCmd.Dispose()
                objCmd = New OracleCommand()
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = DataSourceConnection

                Session.BindToTransaction(objCmd)
                objCmd.CommandText = SQLUPDATEOBJET

                OracleCommon.AddParamToCommand(objCmd, "LLevel", OracleDbType.Int32, ObjConfidentiality.Level)
                OracleCommon.AddParamToCommand(objCmd, "Idconfidentiality", OracleDbType.Int64, ObjConfidentiality.IDConfidentiality)

                objCmd.ExecuteNonQuery()
            End If

            ' When this method opened the transaction, the level and the OBJET rows are
            ' committed together.
            If (blnUseTransaction) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (blnUseTransaction) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateConfidentiality'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateConfidentiality") & ex.Message, ex)
        Finally
            ' Disposes whichever command was assigned last, which is the OBJET command when the
            ' level changed.
            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region " Méthodes privées "
    ''' <summary>
    ''' Remplit une instance de classe Confidentialité à partir d'un OracleDataReader
    ''' </summary>
    ''' <param name="objReader">OracleDataReader pointant sur une ligne de la table Confidentialite</param>
    ''' <returns>Instance de classe Confidentiality</returns>
    Private Function CreateConfidentialityFromDataReader(ByRef objReader As OracleDataReader) As Confidentiality

        ' Column ordinals 0, 1 and 2 assume the SELECT order IDCONFIDENTIALITY, LLEVEL,
        ' DESCRIPTION used by every query that feeds this method.
        Dim obj As New Confidentiality
        With objReader
            ' The id is read without a null check; a null LLEVEL or DESCRIPTION leaves the value
            ' the new Confidentiality starts with.
            obj.IDConfidentiality = .GetInt64(0)
            If (Not .IsDBNull(1)) Then obj.Level = .GetInt32(1)
            ' The description passes through EncodeString before it is stored on the object.
            If (Not .IsDBNull(2)) Then obj.Description = EncodeString(.GetString(2))
        End With

        Return obj
    End Function
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Instance de connexion à la base de données
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection from another
            ' provider.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property


#End Region

#Region "GED UI"

    ''' <summary>
    ''' Hands the caller an open reader over the session connection without mapping rows to
    ''' Confidentiality objects; the caller has to close it.
    ''' </summary>
    Public Function FetchConfidentialityReader() As IDataReader Implements IConfidentialityDAL.FetchConfidentialityReader
        Dim objCmd As New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection

        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY"

        Return objCmd.ExecuteReader()
    End Function


    ''' <summary>
    ''' Returns the row whose LLEVEL equals the given level, or Nothing when no row matches.
    ''' </summary>
    Public Function FetchConfidentialityByLevel(ByVal Level As Integer) As Confidentiality Implements IConfidentialityDAL.FetchConfidentialityByLevel

        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection

        Session.BindToTransaction(objCmd)
        objCmd.CommandText = "SELECT IDCONFIDENTIALITY, LLEVEL, DESCRIPTION FROM CONFIDENTIALITY WHERE LLEVEL = :LLevel"

        OracleCommon.AddParamToCommand(objCmd, "LLevel", OracleDbType.Int32, Level)
        Try
            ' If several rows share the level, SingleRow makes the result the first one the
            ' database returns.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If (objReader.Read()) Then
                Return CreateConfidentialityFromDataReader(objReader)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConfidentialityByLevel'", ex)
            ' Errors are logged and turned into Nothing, so a caller cannot tell a failed query
            ' from a level with no row.
            Return Nothing
        Finally
            If (Not (objReader Is Nothing)) Then
                If (Not objReader.IsClosed) Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If

            If (Not (objCmd Is Nothing)) Then
                objCmd.Dispose()
            End If
        End Try
    End Function

#End Region

End Class
