' Stores trust models in the CSP_TRUSTMODEL table of a SQL Server database and reads them back,
' handing each model's user list to MssqlTrustModelUserDAL. Every command runs on the session's
' connection and is bound to the session's transaction. Delete and Save open, commit and roll back
' a transaction themselves only when the session has none running, so a caller that already began
' one keeps control of the commit. Save chooses insert or update from the model's identifier and
' then rewrites the user list inside the same transaction. The readers share
' CreateTrustModelFromDataReader, which can also load users, and data source failures are logged
' and surfaced as DALException.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace Form
    Public Class MssqlTrustModelDAL
        Inherits BaseDAL
        Implements ITrustModelDAL
        '************************************************************************************************************************************
        '*** Purpose:  Implements the ITrustModelDAL interface for the Mssql Data Source.
        '************************************************************************************************************************************
#Region " Private constants "

        ''' <summary>
        ''' {0} receives the method name, and each caller appends the inner exception's message
        ''' after the formatted text.
        ''' </summary>
        Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        Private Const SQL_DELETE As String = "DELETE FROM CSP_TRUSTMODEL WHERE IDMODEL = @idModel"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_TRUSTMODEL (MODELTITLE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION, HIDEMODEL) VALUES (@modelTitle, @creele, @creepar, @modifiele, @modifiepar, @idConvention, @HideModel) SET  @idModel = SCOPE_IDENTITY()"
        ''' <summary>
        ''' Creation columns and IDCONVENTION are not in the SET list, so an update keeps the
        ''' original creator, creation date and convention.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_TRUSTMODEL SET MODELTITLE=@modelTitle, MODIFIELE = @modifiele, MODIFIEPAR = @modifiepar , HIDEMODEL = @HideModel WHERE IDMODEL = @idModel"
        Private Const SQL_SELECT As String = "SELECT CSP_TRUSTMODEL.IDMODEL AS idModel, CSP_TRUSTMODEL.MODELTITLE AS modelTitle , CSP_TRUSTMODEL.HIDEMODEL AS HIDEMODEL , CSP_TRUSTMODEL.CREEPAR AS creePar from CSP_TRUSTMODEL"
#End Region

#Region " Private variables/properties "

        Private Shared m_logger As Logger = LoggingManager.GetLogger()


        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' The cast requires the session to hold a SqlConnection; any other connection type
                ' raises InvalidCastException here.
                Return DirectCast(Session.Connection, SqlConnection)
            End Get
        End Property

#End Region

#Region " ITrustModelDAL Functions "
        ''' <summary>
        ''' Returns True whenever the command runs, whatever the number of matching rows, including
        ''' zero; a failure never returns False but surfaces as DALException.
        ''' </summary>
        Public Function Delete(ByVal id As Long) As Boolean Implements ITrustModelDAL.Delete
            Dim objCommand As SqlCommand = Nothing
            Dim autoCommitTransaction As Boolean

            ' Only in the NoTransaction state does this method begin, commit and roll back
            ' its own transaction. In any other state the command joins the session's current
            ' transaction and the caller decides the commit.
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try
                'Prepare the delete command
                objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)
                ' SqlClient refuses to execute a command on a connection with a pending local
                ' transaction unless the command carries that transaction, so binding must happen
                ' before ExecuteNonQuery.
                Session.BindToTransaction(objCommand)

                'Bind parameters
                MssqlCommun.AddParamToCommand(objCommand, "idmodel", SqlDbType.BigInt, id)

                'Effectue la suppression
                objCommand.ExecuteNonQuery()

                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception

                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                ' objCommand stays Nothing if creating the command failed, hence the check before
                ' Dispose.
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
            End Try
        End Function
        ''' <summary>
        ''' Maps the row the reader is already positioned on to a new TrustModel. IdModel and
        ''' modelTitle are read without a null check, so a NULL title raises an exception, while
        ''' NULL HIDEMODEL or CREEPAR leave those properties at their defaults. With loadAllInfos
        ''' True, a MssqlTrustModelUserDAL on the same session queries the users while this reader
        ''' is still open, which needs a connection that allows several active result sets.
        ''' </summary>
        Private Function CreateTrustModelFromDataReader(ByRef objReader As SqlDataReader, loadAllInfos As Boolean) As TrustModel
            Dim model As TrustModel
            model = New TrustModel
            With objReader

                model.IdModel = .GetInt64(.GetOrdinal("idModel"))
                model.ModelTitle = BaseDAL.EncodeString(.GetString(.GetOrdinal("modelTitle")))
                If Not .IsDBNull(.GetOrdinal("HIDEMODEL")) Then
                    ' HIDEMODEL holds a character flag that SetBooleanFromChar turns into the
                    ' Boolean; Save writes it back through GetCharFromBoolean, so both must agree
                    ' on the characters used.
                    model.HideModel = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("HIDEMODEL"))))
                End If
                If Not .IsDBNull(.GetOrdinal("CREEPAR")) Then
                    model.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("CREEPAR")))
                End If
            End With

            If loadAllInfos Then
                Dim dao As MssqlTrustModelUserDAL = New MssqlTrustModelUserDAL(Session)
                With model

                    .Users = dao.GetAll(model.IdModel)
                End With
            End If
            Return model
        End Function

        ''' <summary>
        ''' Returns the single model whose IDMODEL equals id. A missing row raises
        ''' RecordInexistantException, which passes through neither logged nor wrapped, so callers
        ''' can tell "not found" from a data source error. A DALException raised while loading users
        ''' is logged and rethrown as is, and any other exception is wrapped in a new DALException.
        ''' </summary>
        Public Function [Get](id As Long, loadAllInfos As Boolean) As TrustModel Implements ITrustModelDAL.Get
            ' Only a placeholder: the single path that reaches the return replaces it with the
            ' mapped row, since the other path throws.
            Dim model As TrustModel = New TrustModel
            Dim strSql As String = "SELECT CSP_TRUSTMODEL.IDMODEL AS idModel, CSP_TRUSTMODEL.MODELTITLE AS modelTitle , CSP_TRUSTMODEL.HIDEMODEL AS HIDEMODEL , CSP_TRUSTMODEL.CREEPAR AS creePar from CSP_TRUSTMODEL WHERE IDMODEL = @idModel"
            Dim objReader As SqlDataReader = Nothing
            Dim objCommand As SqlCommand = Nothing
            Try

                'Prepare the select command
                objCommand = MssqlCommun.CreateMssqlTextCommand(strSql, DataSourceConnection)
                Session.BindToTransaction(objCommand)

                'Bind parameters
                MssqlCommun.AddParamToCommand(objCommand, "idModel", SqlDbType.BigInt, id)

                'Execute the query
                objReader = objCommand.ExecuteReader()

                If objReader.Read() Then
                    model = CreateTrustModelFromDataReader(objReader, loadAllInfos)
                Else
                    'No record found, raise a RecordInexistant exception
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to trust model ID #" & id)
                End If
            Catch ex As RecordInexistantException
                Throw
            Catch ex As DALException
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
                ' The IsClosed check prevents a second Close, and closing frees the connection for
                ' the next command run on the session.
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return model
        End Function

        ''' <summary>
        ''' Returns the models whose IDCONVENTION equals idConvention, in whatever order SQL Server
        ''' yields, as no ORDER BY is given. No match gives an empty list rather than Nothing. With
        ''' loadAllInfos True each model triggers its own user query, so N models cost N extra round
        ''' trips.
        ''' </summary>
        Public Function GetAll(typeSearch As String, textSearch As String, loadAllInfos As Boolean, idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Dim list = New SortableBindingList(Of TrustModel)
            Dim objReader As SqlDataReader = Nothing
            Dim strSql As String = "SELECT CSP_TRUSTMODEL.IDMODEL AS idModel, CSP_TRUSTMODEL.MODELTITLE AS modelTitle , CSP_TRUSTMODEL.HIDEMODEL AS HIDEMODEL , CSP_TRUSTMODEL.CREEPAR AS creePar from CSP_TRUSTMODEL WHERE IDCONVENTION = @idConvention"
            Dim objCommand As SqlCommand = Nothing

            Try
                objCommand = MssqlCommun.CreateMssqlTextCommand(strSql, DataSourceConnection)
                MssqlCommun.AddParamToCommand(objCommand, "idConvention", SqlDbType.BigInt, idConvention)
                Session.BindToTransaction(objCommand)

                objReader = objCommand.ExecuteReader()

                If objReader.HasRows Then
                    While objReader.Read()
                        list.Add(CreateTrustModelFromDataReader(objReader, loadAllInfos))
                    End While
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                End If
            End Try
            Return list
        End Function

        ''' <summary>
        ''' Inserts when IdModel is 0 and updates otherwise, then replaces the model's users through
        ''' MssqlTrustModelUserDAL.SaveAll on the same session. When this call owns the transaction,
        ''' a failure in the user rows also rolls back the model row. Returns the same instance it
        ''' received, with IdModel filled in after an insert.
        ''' </summary>
        Public Function Save(ByVal trustModel As TrustModel) As TrustModel Implements ITrustModelDAL.Save
            Dim objCommand As SqlCommand = Nothing
            Dim prmIdModel As SqlParameter
            Dim autoCommitTransaction As Boolean
            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try
                With trustModel
                    If trustModel.IdModel = 0 Then
                        'ID not specified
                        objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(objCommand)

                        MssqlCommun.AddParamToCommand(objCommand, "modelTitle", SqlDbType.VarChar, trustModel.ModelTitle)
                        ' Runs before the date and user parameters are added, because those
                        ' parameters read CreerLe, CreerPar, ModifieLe and ModifiePar from the
                        ' model immediately afterwards.
                        .ModifyDateCreeUserProperties()
                        MssqlCommun.AddParamToCommand(objCommand, "Creele", SqlDbType.DateTime, .CreerLe)
                        MssqlCommun.AddParamToCommand(objCommand, "CreePar", SqlDbType.VarChar, .CreerPar)
                        MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(objCommand, "IdConvention", SqlDbType.BigInt, trustModel.IdConvention)
                        MssqlCommun.AddParamToCommand(objCommand, "HideModel", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(trustModel.HideModel))
                        ' Created by hand instead of through AddParamToCommand because it is an
                        ' output parameter; its name must match @idModel in SQL_INSERT.
                        prmIdModel = New SqlParameter("@idModel", SqlDbType.BigInt)
                        prmIdModel.Direction = ParameterDirection.Output
                        objCommand.Parameters.Add(prmIdModel)

                        objCommand.ExecuteNonQuery()

                        ' The output value is converted through its text form, e.g. a generated
                        ' identity 42 becomes IdModel = 42, so the SaveAll call that follows links
                        ' the users to the new row.
                        .IdModel = Long.Parse(prmIdModel.Value.ToString())
                    Else
                        'Id modèle défini -> Update si on le trouve
                        objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                        Session.BindToTransaction(objCommand)

                        MssqlCommun.AddParamToCommand(objCommand, "modelTitle", SqlDbType.VarChar, trustModel.ModelTitle)
                        ' Only the modification stamp is refreshed on the update path; the
                        ' creation values are neither set nor sent.
                        .ModifyDateModifUserProperties()
                        MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                        MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                        MssqlCommun.AddParamToCommand(objCommand, "idModel", SqlDbType.BigInt, trustModel.IdModel)
                        MssqlCommun.AddParamToCommand(objCommand, "HideModel", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(trustModel.HideModel))

                        ' An id that matches no row updates nothing without raising an error, and
                        ' the user list below is still rewritten for that id.
                        objCommand.ExecuteNonQuery()
                    End If
                    Dim dao As MssqlTrustModelUserDAL = New MssqlTrustModelUserDAL(Session)
                    ' SaveAll deletes every user row of the model before inserting the list, so an
                    ' empty or Nothing Users list leaves the model with no users.
                    dao.SaveAll(trustModel.Users, trustModel.IdModel)
                End With
                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If
            Catch ex As Exception
                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not objCommand Is Nothing Then
                    objCommand.Dispose()
                End If
            End Try
            Return trustModel
        End Function

        ''' <summary>
        ''' Always loads the user list of the model.
        ''' </summary>
        Public Function [Get](id As Long) As TrustModel Implements ITrustModelDAL.[Get]
            Return [Get](id, True)
        End Function

        ''' <summary>
        ''' Loads the users of every model returned.
        ''' </summary>
        Public Function GetAll(idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(Nothing, Nothing, True, idConvention)
        End Function

        ''' <summary>
        ''' Obtient une liste des modèles de confiance en fonction de la convention donnée en paramètre
        ''' </summary>
        ''' <param name="idConvention">Identifiant de la convention</param>
        ''' <param name="loadAllChild">Indique si les objets fils sont chargés</param>
        ''' <returns>Liste des modèles de confiance correspondant</returns>
        Public Function GetAll(idConvention As Long, loadAllChild As Boolean) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(Nothing, Nothing, loadAllChild, idConvention)
        End Function

        ''' <summary>
        ''' Forwards the search arguments and always loads users.
        ''' </summary>
        Public Function GetAll(typeSearch As String, textSearch As String, idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(typeSearch, textSearch, True, idConvention)
        End Function
#End Region



    End Class

End Namespace
