' Stores model dynamic controls in an Oracle table and loads them back. Save chooses between
' insert and update from the Id. On insert it reads the generated key back through an output
' parameter of a PL/SQL block. It then replaces the control's values by deleting them and saving
' each again through the value DAL, which is handed the current Session. Get returns one control
' or throws when the id is unknown, and every GetAll overload ends in one query over the whole
' table. Every read maps rows through CreateModelFromDataReader, which depends on the column order
' of the select statements.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace Form
Public Class OracleModelDynamicControlDAL
    Inherits BaseDAL
    Implements IModelDynamicControlDAL
    '#Region "Attributes"
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Const SQL_DELETE As String = "DELETE FROM CSP_MODELDYNAMICCONTROL WHERE IDMODELDYNAMICCONTROL = :Id"
    ''' <summary>
    ''' Anonymous PL/SQL block: the RETURNING clause places the new IDMODELDYNAMICCONTROL into the
    ''' :IDRETURN bind variable, which Save reads back from an output parameter.
    ''' </summary>
    Const SQL_INSERT As String = " DECLARE   IDRETURN NUMBER(16); BEGIN  INSERT INTO CSP_MODELDYNAMICCONTROL (CONTROLTYPE,CODE,CREERLE, CREERPAR,LABEL,MODIFIERLE,MODIFIERPAR) VALUES (:controltype, :code, :creerle, :creerpar, :label, :modifierle, :modifierpar)    returning IDMODELDYNAMICCONTROL into :IDRETURN; END;"
    Const SQL_UPDATE As String = "UPDATE CSP_MODELDYNAMICCONTROL SET CONTROLTYPE=:controltype, CODE=:code, LABEL=:label, MODIFIERLE=:modifierle, MODIFIERPAR=:modifierpar  WHERE IDMODELDYNAMICCONTROL = :id"
    ''' <summary>
    ''' CreateModelFromDataReader reads these columns by position, so reordering or adding columns
    ''' needs matching changes there and in the query text of Get.
    ''' </summary>
    Const SQL_SELECT As String = "SELECT IDMODELDYNAMICCONTROL,CONTROLTYPE,CODE,CREERLE,CREERPAR,LABEL,MODIFIERLE,MODIFIERPAR FROM CSP_MODELDYNAMICCONTROL "

    '#Region "Constructors"
    Public Sub New()

    End Sub

    '#Region "Properties"
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' The cast assumes Session.Connection is an OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    '#Region "Methods"
    ''' <summary>
    '''   Deletes a ModelDynamicControl object in the data source that corresponds wth the passed-in id field.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements IModelDynamicControlDAL.Delete

        'créer une instance de la commande inclue dans la transaction (Dans transaction)
        Dim objCommand As OracleCommand = Nothing

        ' determine in whether the function is participating in a transaction or creating
        ' on just for its own purposes
        Dim bolIsLocalTransaction As Boolean
        ' Same ownership rule as in Save: this call opens a transaction, and later commits or
        ' rolls it back, only if none is already running.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bolIsLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try

            'Créer la commande Transact-SQL
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "Id", OracleDbType.Int64, id)
            objCommand.ExecuteNonQuery()

            If bolIsLocalTransaction Then
                Session.CommitTransaction()
            End If
            ' True is returned whenever the statement completes, even when no row had that id,
            ' because the affected-row count is not checked; failures surface as a DALException
            ' instead of False.
            Return True

        Catch ex As Exception
            If bolIsLocalTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)

        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    '''   Returns a ModelDynamicControl object filled with the data taken from the data source 
    '''   corresponding to the passed-in id field.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As ModelDynamicControl Implements IModelDynamicControlDAL.Get
        Dim objModel As New ModelDynamicControl
        ' Uses the same column list as SQL_SELECT, so CreateModelFromDataReader reads it by the
        ' same positions.
        Dim strSQL As String = "SELECT IDMODELDYNAMICCONTROL,CONTROLTYPE,CODE,CREERLE,CREERPAR,LABEL,MODIFIERLE,MODIFIERPAR FROM CSP_MODELDYNAMICCONTROL " & _
        " WHERE IDMODELDYNAMICCONTROL = :id"
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing
        Try

            'Créer la commande Transact-SQL concernant le modèle Control
            objCommand = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, id)
            objReader = objCommand.ExecuteReader()
            ' Only the first row is read; an unknown id leads to RecordInexistantException.
            If objReader.Read() Then
                objModel = CreateModelFromDataReader(objReader)
            Else
                ' The first handler below catches this and rethrows it unchanged and unlogged, so
                ' callers can tell a missing record from a data error.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
            End If

        Catch ex As RecordInexistantException
            'le modèle recherché n'a pas été retrouvé dans la base de données
            Throw

        Catch ex As DALException
            'erreur à l'exécution du DAL
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            'Retourner l'exception à la couche des Facades
            Throw
        Catch ex As Exception
            'erreur inconnue
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            ' Only exceptions other than the two handled above are logged and wrapped here; a
            ' DALException is logged and rethrown as it is, so it is never wrapped twice.
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally

            ' fermer le dataReader
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
            ' The reader is closed before the command is disposed.
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        ' This line is reached only after a row was found, so the returned object always comes
        ' from the reader.
        Return objModel

    End Function

    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelDynamicControl Implements IModelDynamicControlDAL.Get
        ' loadAllChild has no effect; the result is the same as Get(id).
        Return [Get](id)
    End Function

    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
        ' Passes Nothing for both search strings and forwards idConvention to the three-argument
        ' overload.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
        ' Makes the same call as the one-argument overload; loadAllChild is not passed on.
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' The query is SQL_SELECT with no WHERE clause, so every row of the table is returned whatever
    ''' the arguments are; an empty table gives an empty list.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
        Dim objModels As New SortableBindingList(Of ModelDynamicControl)
        Dim objReader As OracleDataReader = Nothing
        Dim objCommand As OracleCommand = Nothing

        Try

            'Créer la commande Transact-SQL concernant le modèle Control
            objCommand = OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objReader = objCommand.ExecuteReader()
            Do While objReader.Read
                objModels.Add(CreateModelFromDataReader(objReader))
            Loop
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            ' close the reader and dispose the command
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then objReader.Close()
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return objModels

    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean,
                            ByVal idConvention As Long) As SortableBindingList(Of ModelDynamicControl) Implements IModelDynamicControlDAL.GetAll
        ' The search strings and loadAllChild are not forwarded, so the result matches the other
        ' overloads.
        Return GetAll(Nothing, Nothing, idConvention)

    End Function

    ''' <summary>
    '''   Saves the ModelDynamicControl (parameter) and its values, using a new transaction 
    '''   if none is in progress.
    ''' </summary>
    Public Function Save(ByVal model As ModelDynamicControl) As ModelDynamicControl Implements IModelDynamicControlDAL.Save
        '' determine in whether the function is participating in a transaction or creating
        ''on just for its own purposes
        Dim bolIsLocalTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bolIsLocalTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' An Id of 0 marks a control not yet stored and selects the insert branch; any other
            ' Id updates the row with that key.
            With model

                ' check to see whether this row is being updated 
                ' or inserted
                If .Id = 0 Then
                    '' new row - insert command

                    ' create the Oracle command
                    objCommand = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objCommand)

                    ' add the parameters

                    OracleCommon.AddParamToCommand(objCommand, "controltype", OracleDbType.Int16, CType(.ControlType, Integer))

                    OracleCommon.AddParamToCommand(objCommand, "code", OracleDbType.Varchar2, .Code)

                    ' This call must come before the date and user parameters are added, because
                    ' those parameters read CreerLe, CreerPar, ModifieLe and ModifiePar after it.
                    .ModifyDateCreeUserProperties()
                    OracleCommon.AddParamToCommand(objCommand, "creerle", OracleDbType.TimeStamp, .CreerLe)
                    OracleCommon.AddParamToCommand(objCommand, "creerPar", OracleDbType.Varchar2, .CreerPar)
                    OracleCommon.AddParamToCommand(objCommand, "modifierle", OracleDbType.TimeStamp, .ModifieLe)
                    OracleCommon.AddParamToCommand(objCommand, "modifierPar", OracleDbType.Varchar2, .ModifiePar)
                    OracleCommon.AddParamToCommand(objCommand, "label", OracleDbType.Varchar2, .Label)

                    Dim paramReturn = New OracleParameter()
                    paramReturn.OracleDbType = OracleDbType.Int64
                    paramReturn.ParameterName = "IDRETURN"
                    paramReturn.Direction = ParameterDirection.Output
                    ' Output parameter that receives the key written by the RETURNING clause.
                    objCommand.Parameters.Add(paramReturn)

                    ' After execution, the output value is converted through its text form into
                    ' Id, so both the child values below and the caller see the generated key.
                    objCommand.ExecuteNonQuery()

                    ' reget the id in the new row
                    .Id = Long.Parse(paramReturn.Value.ToString())

                Else

                    '' now existing row, so update
                    objCommand = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(objCommand)

                    OracleCommon.AddParamToCommand(objCommand, "controltype", OracleDbType.Int16, CType(.ControlType, Integer))

                    OracleCommon.AddParamToCommand(objCommand, "code", OracleDbType.Varchar2, .Code)

                    OracleCommon.AddParamToCommand(objCommand, "label", OracleDbType.Varchar2, .Label)

                    ' Called before binding, so the modification date and user bound below reflect
                    ' it; the creation columns are not part of the update and keep their stored
                    ' values.
                    .ModifyDateModifUserProperties()
                    OracleCommon.AddParamToCommand(objCommand, "modifierle", OracleDbType.TimeStamp, .ModifieLe)
                    OracleCommon.AddParamToCommand(objCommand, "modifierPar", OracleDbType.Varchar2, .ModifiePar)
                    OracleCommon.AddParamToCommand(objCommand, "id", OracleDbType.Int64, .Id)

                    objCommand.ExecuteNonQuery()


                End If
                ' save model value
                Dim dao As New OracleModelDynamicControlValueDAL(Session)
                ' Values are replaced, not merged. Every stored value of this control is removed,
                ' then each item in .Values is saved again with IdModel set to the control's
                ' current Id, which for a new control is the key just read back. An empty Values
                ' collection leaves the control with no stored values.
                dao.DeleteAll(.Id)
                For Each controlValue In .Values
                    controlValue.IdModel = .Id
                    dao.Save(controlValue)
                Next
            End With


            ' The commit here happens only when this call opened the transaction; otherwise the
            ' caller decides.
            If bolIsLocalTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' On failure, a transaction opened here is rolled back; a caller's transaction is left
            ' for the caller to undo after it catches the DALException.
            If bolIsLocalTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            ' Throw a new DALException
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        ' Returns the same instance, which carries the generated Id after an insert.
        Return model

    End Function

    Private Function CreateModelFromDataReader(ByRef objReader As OracleDataReader) As ModelDynamicControl
        Dim objModel As New ModelDynamicControl
        With objReader
            ' Id, control type and code are read without a null check, so those columns must hold
            ' values; the remaining columns are optional and keep the object's defaults when they
            ' are null.
            objModel.Id = .GetInt64(0)
            ' The control type column is read as a decimal, converted to Int32 and cast to
            ' ControlTypeEnum; a number with no matching member still casts without error.
            objModel.ControlType = CType(Convert.ToInt32(.GetDecimal(1)), ControlTypeEnum)
            objModel.Code = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objModel.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objModel.CreerPar = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objModel.Label = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objModel.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then objModel.ModifiePar = BaseDAL.EncodeString(.GetString(7))
        End With
        Return objModel
    End Function

End Class
End Namespace
