' Reads and writes trust-model rows in the CSP_TRUSTMODEL Oracle table through a shared
' DALSession. Every command runs on the session's connection and is bound to its transaction, so
' work done here and in OracleTrustModelUserDAL can commit or roll back as one unit. Delete and
' Save open a transaction only when the session has none, and only then do they commit or roll it
' back; otherwise they leave that to whoever opened it. Reads build TrustModel objects row by row
' through CreateTrustModelFromDataReader, which can also load each model's user list. Save writes
' the model row before it replaces that list. Failures are logged and rethrown as DALException,
' with the original exception kept as the inner one.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

Namespace Form
    Public Class OracleTrustModelDAL
        Inherits BaseDAL
        Implements ITrustModelDAL

#Region "Declarations"

        ''' <summary>
        ''' Formatted with the failing method's name in {0}. The caught exception's message is
        ''' appended after it, and the exception itself becomes the inner exception.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

        Private Const SQL_DELETE As String = "DELETE FROM CSP_TRUSTMODEL WHERE IDMODEL = :idModel"

        ''' <summary>
        ''' Anonymous PL/SQL block, so the INSERT can hand back the generated IDMODEL through
        ''' RETURNING ... INTO an output bind, which Save reads after execution.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE    IDRETURN NUMBER(16); " _
                                                & "BEGIN    INSERT INTO CSP_TRUSTMODEL (MODELTITLE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, IDCONVENTION, HIDEMODEL) " _
                                                & "VALUES (:modelTitle, :creele, :creepar, :modifiele, :modifiepar, :idConvention, :HideModel)      returning idModel into :IdModel; " _
                                                & "END;"


        Private Const SQL_UPDATE As String = "UPDATE CSP_TRUSTMODEL SET MODELTITLE=:modelTitle, MODIFIELE = :modifiele, MODIFIEPAR = :modifiepar, HIDEMODEL = :HideModel WHERE IDMODEL = :idModel"
        ''' <summary>
        ''' Shared column list for Get and GetAll, which each append their own WHERE clause. The
        ''' aliases are the names CreateTrustModelFromDataReader looks up by ordinal.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT CSP_TRUSTMODEL.IDMODEL AS idModel, CSP_TRUSTMODEL.MODELTITLE AS modelTitle, CSP_TRUSTMODEL.HIDEMODEL AS HIDEMODEL, CSP_TRUSTMODEL.CREEPAR AS creePar from CSP_TRUSTMODEL"

#End Region

        Public Sub New()
        End Sub

        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                ' Cast of the session's connection. A session holding any other connection type
                ' fails here with an InvalidCastException before any command is built.
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        Public Function Delete(ByVal id As Long) As Boolean Implements ITrustModelDAL.Delete

            ' True only when this call opened the transaction, and then only this call commits or
            ' rolls it back. An outer transaction is left to its owner.
            Dim commitTransaction As Boolean
            Dim objCmd As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitTransaction = True
                Session.BeginTransaction()
            End If

            Try

                objCmd = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                ' Binding enlists the command in the session transaction, so the delete is undone
                ' if the enclosing work rolls back.
                Session.BindToTransaction(objCmd)

                OracleCommon.AddParamToCommand(objCmd, "idmodel", OracleDbType.Int64, id)

                ' Affecting no rows is not an error: deleting an unknown id still returns True.
                objCmd.ExecuteNonQuery()

                If commitTransaction Then Session.CommitTransaction()
                Return True

            Catch ex As Exception
                If commitTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
            Finally
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Maps the current reader row to a TrustModel, so the caller must already have called Read
        ''' successfully. NULL HIDEMODEL or CREEPAR values leave the object's defaults untouched,
        ''' while IDMODEL and MODELTITLE are read unconditionally.
        ''' </summary>
        Private Function CreateTrustModelFromDataReader(ByRef objReader As OracleDataReader, ByVal loadAllInfos As Boolean) As TrustModel

            Dim objTrustModel As New TrustModel()

            With objReader
                objTrustModel.IdModel = .GetInt64(.GetOrdinal("idModel"))
                objTrustModel.ModelTitle = EncodeString(.GetString(.GetOrdinal("modelTitle")))
                ' The flag is stored as a character and converted through SetBooleanFromChar, the
                ' reverse of GetCharFromBoolean used when saving.
                If Not .IsDBNull(.GetOrdinal("HIDEMODEL")) Then objTrustModel.HideModel = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("HIDEMODEL"))))

                If Not .IsDBNull(.GetOrdinal("CREEPAR")) Then objTrustModel.CreerPar = EncodeString(.GetString(.GetOrdinal("CREEPAR")))
            End With

            ' With loadAllInfos, the user list is fetched per row through a child DAL sharing this
            ' session, on the same connection while the caller's reader is still open. A GetAll
            ' returning N models therefore issues N extra queries.
            If loadAllInfos Then

                Dim daltrust As New OracleTrustModelUserDAL(Me.Session)
                objTrustModel.Users = daltrust.GetAll(objTrustModel.IdModel)

            End If

            Return objTrustModel

        End Function

        Public Function [Get](ByVal id As Long, ByVal loadAllInfos As Boolean) As TrustModel Implements ITrustModelDAL.Get

            Dim objTrustModel As New TrustModel()
            Dim sql As String = SQL_SELECT & " WHERE IDMODEL = :idModel"
            Dim objReader As OracleDataReader = Nothing
            Dim objCmd As OracleCommand = Nothing

            Try

                objCmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                Session.BindToTransaction(objCmd)

                OracleCommon.AddParamToCommand(objCmd, "idModel", OracleDbType.Int64, id)

                objReader = objCmd.ExecuteReader()

                ' One row is expected for the key. A missing row becomes
                ' RecordInexistantException: for example, Get(42, …) with no IDMODEL 42 throws
                ' instead of returning an empty model.
                If objReader.Read() Then
                    objTrustModel = CreateTrustModelFromDataReader(objReader, loadAllInfos)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to trust model ID #" & id)
                End If

            Catch ex As RecordInexistantException
                ' Passed through unlogged and unwrapped, so callers can tell "not found" apart
                ' from data-source failures.
                Throw
            Catch ex As DALException
                ' Already a DALException, for instance from loading the user list, so it is logged
                ' but not wrapped a second time.
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
            Finally
                ' The reader is closed before the command is disposed. The null and IsClosed
                ' checks make this cleanup harmless when ExecuteReader never ran or failed.
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

            Return objTrustModel

        End Function

        ''' <summary>
        ''' Returns the models of one convention in reader order. loadAllInfos is forwarded to every
        ''' row, and no matching rows yields an empty list rather than Nothing.
        ''' </summary>
        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllInfos As Boolean, ByVal idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Dim trustModels As New SortableBindingList(Of TrustModel)
            Dim objReader As OracleDataReader = Nothing
            Dim sql As String = SQL_SELECT & " WHERE IDCONVENTION = :idConvention"

            Dim objCmd As OracleCommand = Nothing

            Try

                objCmd = OracleCommon.CreateOracleTextCommand(sql, DataSourceConnection)
                Session.BindToTransaction(objCmd)
                OracleCommon.AddParamToCommand(objCmd, "idConvention", OracleDbType.Int64, idConvention)

                objReader = objCmd.ExecuteReader()
                If objReader.HasRows Then
                    Do While objReader.Read()
                        trustModels.Add(CreateTrustModelFromDataReader(objReader, loadAllInfos))
                    Loop
                End If

            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

            Return trustModels

        End Function

        ''' <summary>
        ''' Inserts when IdModel is 0 and otherwise updates that row, then replaces the model's user
        ''' list through SaveAll. The same TrustModel instance is returned, with IdModel filled in
        ''' after an insert.
        ''' </summary>
        Public Function Save(ByVal trustModel As TrustModel) As TrustModel Implements ITrustModelDAL.Save

            Dim commitTransaction As Boolean
            Dim objCmd As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitTransaction = True
                Session.BeginTransaction()
            End If

            Try

                With trustModel

                    If .IdModel = 0 Then

                        objCmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                        Session.BindToTransaction(objCmd)

                        OracleCommon.AddParamToCommand(objCmd, "modelTitle", OracleDbType.Varchar2, .ModelTitle)
                        ' Must run before the audit parameters below are added, because they read
                        ' the CreerLe, CreerPar, ModifieLe and ModifiePar values this call sets.
                        trustModel.ModifyDateCreeUserProperties()

                        OracleCommon.AddParamToCommand(objCmd, "Creele", OracleDbType.Date, trustModel.CreerLe)
                        OracleCommon.AddParamToCommand(objCmd, "CreePar", OracleDbType.Varchar2, trustModel.CreerPar)
                        OracleCommon.AddParamToCommand(objCmd, "Modifiele", OracleDbType.Date, trustModel.ModifieLe)
                        OracleCommon.AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, trustModel.ModifiePar)
                        OracleCommon.AddParamToCommand(objCmd, "IdConvention", OracleDbType.Int64, .IdConvention)
                        OracleCommon.AddParamToCommand(objCmd, "HideModel", OracleDbType.Char, OracleCommon.GetCharFromBoolean(trustModel.HideModel))

                        ' Output parameter that receives the key from the RETURNING clause of
                        ' SQL_INSERT; it is added after all input binds.
                        Dim p = New OracleParameter(":idModel", OracleDbType.Int64)
                        p.Direction = System.Data.ParameterDirection.Output
                        objCmd.Parameters.Add(p)

                        objCmd.ExecuteNonQuery()

                        ' The value is converted through its string form to Long. For example, a
                        ' returned key 1234 becomes IdModel 1234, which SaveAll then uses as the
                        ' model id for every user row.
                        .IdModel = Long.Parse(p.Value.ToString())

                    Else

                        objCmd = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                        Session.BindToTransaction(objCmd)

                        OracleCommon.AddParamToCommand(objCmd, "modelTitle", OracleDbType.Varchar2, .ModelTitle)
                        ' Refreshes only the modification audit fields. The UPDATE never touches
                        ' CREELE, CREEPAR or IDCONVENTION, so those keep their inserted values.
                        trustModel.ModifyDateModifUserProperties()

                        OracleCommon.AddParamToCommand(objCmd, "Modifiele", OracleDbType.Date, trustModel.ModifieLe)
                        OracleCommon.AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, trustModel.ModifiePar)
                        OracleCommon.AddParamToCommand(objCmd, "idModel", OracleDbType.Int64, .IdModel)
                        OracleCommon.AddParamToCommand(objCmd, "HideModel", OracleDbType.Char, OracleCommon.GetCharFromBoolean(trustModel.HideModel))

                        objCmd.ExecuteNonQuery()

                    End If


                    ' The child DAL shares this session. Because a transaction is already open
                    ' here, whether opened by this call or by its caller, SaveAll neither commits
                    ' nor rolls back by itself, so the model row and its users are saved or undone
                    ' together.
                    Dim oratrustmodeluserdal As New OracleTrustModelUserDAL(Me.Session)
                    oratrustmodeluserdal.SaveAll(.Users, .IdModel)

                End With

                If commitTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                If commitTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

            Return trustModel

        End Function

#Region "Comportement ITrustModelDAL"

        ''' <summary>
        ''' The overloads below default loadAllInfos to True when it is not given and pass Nothing
        ''' for the search strings when those are omitted.
        ''' </summary>
        Public Function [Get](ByVal id As Long) As TrustModel Implements ITrustModelDAL.Get
            Return [Get](id, True)
        End Function

        Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(Nothing, Nothing, True, idConvention)
        End Function

        Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(Nothing, Nothing, loadAllChild, idConvention)
        End Function

        Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of TrustModel) Implements ITrustModelDAL.GetAll
            Return GetAll(typeSearch, textSearch, True, idConvention)
        End Function

#End Region

    End Class
End Namespace
