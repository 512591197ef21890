' Reads and writes the rows of the CSP_DYNAMICFORMCONTROL table on Oracle through a shared
' DALSession, mapping each row to and from a DynamicFormControl. GetAll and Get both build their
' objects through one mapping routine, so every read produces objects the same way. Save chooses
' an INSERT block or an UPDATE statement depending on whether the object's Id is zero. Delete,
' DeletetAll, Save and SaveAll each open a transaction only when the session has none, and they
' commit or roll back only the transaction they opened; this is what lets SaveAll wrap its
' delete-then-reinsert sequence in one unit. Failures are logged and rethrown as DALException
' built from ERRORMESSAGE and the command name, except where Get and SaveAll rethrow as is.
Option Strict On
Option Explicit On
Option Infer Off

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form

Namespace Form
    Public Class OracleDynamicFormControlDAL
        Inherits BaseDAL
        Implements IDynamicFormControlDAL

#Region " Fields "
        ''' <summary>
        ''' The {0} placeholder takes the method name, and the inner exception's message is appended
        ''' after the colon, so a failed delete reads "...the 'Delete' command on the Oracle data
        ''' source: " followed by the provider's own message.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        'Query & Command texts
        Private Const SQL_DELETE As String = "DELETE FROM CSP_DYNAMICFORMCONTROL"
        ''' <summary>
        ''' Runs as an anonymous PL/SQL block so that the INSERT's RETURNING clause can pass the new
        ''' row's ID back through the :Id bind variable. ID is not in the column list, so its value
        ''' comes from the database and not from the caller. Save adds a matching output parameter
        ''' named Id and reads it after execution.
        ''' </summary>
        Private Const SQL_INSERT As String = " DECLARE " & _
               "   IDRETURN NUMBER(16); " & _
               "BEGIN " & _
               "   INSERT INTO CSP_DYNAMICFORMCONTROL (OBJECTID, LABEL, CONTROLTYPE, HIDDEN, ISEDITABLE, CODE, EDITFORMAT, EDITFORMAT_2, MODELDYNAMICCONTROL_ID, REQUIRE,NBCOLUMNS, COLUMNSTITLES, ADDLANG2, BILINGUALCOLUMNSTITLES) " & _
               "VALUES (:objectid, :label, :controltype, :hidden, :iseditable, :code, :editformat, :editformat_2, :modeldynamiccontrol_id, :require, :nbcolumns, :columnstitles, :addlang2, :bilingualcolumnstitles) " & _
               "     returning id into :Id; " & _
               "END;"

        ''' <summary>
        ''' Overwrites every mapped column of the row matched by :id, so each property of the object
        ''' replaces the stored value; Save sends empty strings and a zero ModelControlID as NULL.
        ''' </summary>
        Private Const SQL_UPDATE As String = "UPDATE CSP_DYNAMICFORMCONTROL SET OBJECTID=:objectid, LABEL=:label, CONTROLTYPE=:controltype, HIDDEN=:hidden, ISEDITABLE=:iseditable, CODE=:code, EDITFORMAT=:editformat, EDITFORMAT_2=:editformat_2, MODELDYNAMICCONTROL_ID=:modeldynamiccontrol_id, REQUIRE=:require, NBCOLUMNS=:nbcolumns, COLUMNSTITLES=:columnstitles, ADDLANG2=:addlang2, BILINGUALCOLUMNSTITLES=:bilingualcolumnstitles WHERE ID = :id"
        ''' <summary>
        ''' Column list shared with GetAll, which appends its WHERE and ORDER BY clauses; the
        ''' trailing space keeps the appended text from running into the table name. The names match
        ''' those that CreateDynamicFormControlFromDataReader looks up.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT ID, OBJECTID, LABEL, CONTROLTYPE, HIDDEN, ISEDITABLE, CODE, EDITFORMAT, EDITFORMAT_2, MODELDYNAMICCONTROL_ID, REQUIRE, NBCOLUMNS, COLUMNSTITLES, ADDLANG2, BILINGUALCOLUMNSTITLES FROM CSP_DYNAMICFORMCONTROL "

#End Region

#Region " Attributes "
        ''' <summary>
        ''' Shared by all instances, so every method logs through the same logger whichever session
        ''' it serves.
        ''' </summary>
        Private Shared m_logger As Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Leaves Session as the base class sets it. Every method dereferences Me.Session, so a
        ''' session has to be in place before any data call.
        ''' </summary>
        Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Binds this instance to the caller's session, so its commands use that session's
        ''' connection and its transaction state.
        ''' </summary>
        Sub New(ByRef objSession As DALSession)
            MyBase.New()
            Me.Session = objSession
        End Sub
#End Region

#Region " Specific Properties "
        ''' <summary>
        ''' DirectCast throws InvalidCastException when the session's connection is not an
        ''' OracleConnection. Every method reads this property inside its Try, so that failure is
        ''' logged and wrapped like any other.
        ''' </summary>
        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return DirectCast(Me.Session.Connection, OracleConnection)
            End Get
        End Property
#End Region

#Region " Methods "

#Region "Public Methods"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Allows to delete the object
        ''' </summary>
        ''' <param name="id"></param>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function Delete(ByVal id As Long) As Boolean Implements IDynamicFormControlDAL.Delete
            ' Returns True whether or not a row had this ID, because the row count from
            ' ExecuteNonQuery is not checked; the only other outcome is a DALException.
            Dim Command As OracleCommand = Nothing

            'STARTING TRANSACTION MANUALLY
            Dim startedTransaction As Boolean
            ' Opens a transaction only when the session has none. When Delete is called inside a
            ' caller's transaction, startedTransaction stays False and the commit or rollback is
            ' left to that caller.
            If ((Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction)) Then
                'A transaction is started from here, so we'll commit it before getting out
                'of this code
                startedTransaction = True
                Me.Session.BeginTransaction()
            End If

            Try
                'Pass structure values to command parameters.
                Command = CreateOracleTextCommand(String.Format("{0} WHERE ID = :id", SQL_DELETE), Me.DataSourceConnection)
                Me.Session.BindToTransaction(Command)
                AddParamToCommand(Command, "id", OracleDbType.Int64, id)

                Command.ExecuteNonQuery()

                'COMMITING TRANSACTION MANUALLY
                'The instance of the transaction being handled on the class, it got to be
                'a transaction started from here
                If (startedTransaction) Then
                    Me.Session.CommitTransaction()
                End If
                Return True

            Catch ex As Exception
                'ROLLBACKING TRANSACTION MANUALLY
                If (startedTransaction) Then
                    ' Rolls back only a transaction this call opened. Inside a caller's
                    ' transaction the exception is still rethrown, and the caller decides whether
                    ' to roll back.
                    Me.Session.RollbackTransaction()
                End If

                'Log the exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)

                'Raise a custom exception here
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)

            Finally
                'Disposing generated objects
                If (Command IsNot Nothing) Then Command.Dispose()
            End Try

        End Function
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Allows to delete DynamicControl 
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function DeletetAll(objectID As Long) As Boolean Implements IDynamicFormControlDAL.DeletetAll
            ' Removes every control of the object in one statement. Zero matching rows is not an
            ' error and still returns True, which lets SaveAll call it for an object that has no
            ' controls yet.
            Dim Command As OracleCommand = Nothing
            Dim startedTransaction As Boolean
            ' Uses the same rule as Delete: commit and rollback happen here only when this call
            ' opened the transaction, so within SaveAll the delete stays pending until SaveAll
            ' finishes.
            If ((Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction)) Then
                startedTransaction = True
                Me.Session.BeginTransaction()
            End If
            Try
                Command = CreateOracleTextCommand("DELETE FROM CSP_DYNAMICFORMCONTROL WHERE objectid = :objectid ", Me.DataSourceConnection)
                Me.Session.BindToTransaction(Command)
                AddParamToCommand(Command, "objectid", OracleDbType.Int64, objectID)
                Command.ExecuteNonQuery()
                If (startedTransaction) Then
                    Me.Session.CommitTransaction()
                End If
                Return True
            Catch ex As Exception
                If (startedTransaction) Then
                    Me.Session.RollbackTransaction()
                End If
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If (Command IsNot Nothing) Then Command.Dispose()
            End Try
            'END NON-QUERY COMMAND

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Retrieves all the records from the data source corresponding 
        ''' to the modelform used as filter.
        ''' </summary>        
        ''' <param name="objectID"></param>
        ''' <remarks>Can be used as a draft of coding GetAll Functions.
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function GetAll(objectID As Long) As SortableBindingList(Of DynamicFormControl) Implements IDynamicFormControlDAL.GetAll
            ' Always returns a list, never Nothing; the list is empty when the object has no
            ' controls.
            Dim list As New SortableBindingList(Of GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl)()

            'Initializing the reader and command variables 
            Dim Reader As OracleDataReader = Nothing
            Dim Command As OracleCommand = Nothing
            'Defining the where statement that'll be used to build the query
            Dim Where As New StringBuilder()

            Try
                'Creating a text command
                Command = CreateOracleTextCommand(SQL_SELECT, Me.DataSourceConnection)

                'Binding command with transaction (if any)
                Me.Session.BindToTransaction(Command)

                ' The filter is added each time, so the length check below always finds text and
                ' the query is always restricted to one object's controls.
                Where.Append(" where objectid = :objectid ")
                AddParamToCommand(Command, "objectid", OracleDbType.Int64, objectID)

                If (Where.Length > 0) Then
                    Command.CommandText &= Where.ToString()
                End If

                ' Ordering by ID gives callers the same ascending order on every call for an
                ' unchanged table.
                Command.CommandText &= " ORDER BY ID "

                Reader = Command.ExecuteReader()

                'Populating the list of dynamic form controls
                If (Reader.HasRows) Then
                    ' Each row is mapped on its own, so each item gets its own new IdTemp.
                    While (Reader.Read)
                        list.Add(CreateDynamicFormControlFromDataReader(Reader))
                    End While
                End If

            Catch ex As Exception
                'Logging exception. Each class has got its logger instance,
                'passing the class type as parameter. This helps identifying the logger
                'throughout the application
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                'Throw a custom exception
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)

            Finally
                'Closing and disposing generated objects
                If ((Reader IsNot Nothing) AndAlso (Not Reader.IsClosed)) Then
                    ' Runs whether the loop completed or threw, so the reader is closed before the
                    ' command is disposed.
                    Reader.Close()
                    Reader.Dispose()
                End If
                'Disposing generated objects
                If (Command IsNot Nothing) Then Command.Dispose()
            End Try

            Return list

        End Function

        ''' <summary>
        ''' Create a new DynamicFormControl from db values.
        ''' </summary>
        ''' <param name="objReader"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function CreateDynamicFormControlFromDataReader(ByRef objReader As OracleDataReader) As DynamicFormControl

            'Creating a dynamicFormControl instance 
            Dim formControl As New GALMEZA.Weldarex.AlroTo.GED.Form.DynamicFormControl()

            ' Columns are found by name through GetOrdinal, so the SELECT's column order does not
            ' matter, but each named column must be present; a name that is not in the result
            ' makes GetOrdinal throw.
            With objReader
                ' ID and OBJECTID are read without a NULL check, so a NULL in either column
                ' throws. Every other column is optional, and a NULL leaves that property
                ' unassigned by this routine.
                formControl.Id = .GetInt64(.GetOrdinal("id"))
                formControl.ObjectID = .GetInt64(.GetOrdinal("objectid"))

                ' The NUMBER column is read as Decimal, narrowed to Int32 and cast to the enum.
                ' For example, a stored 2 becomes 2D, then 2, then the ControlTypeEnum member
                ' whose value is 2.
                If Not (.IsDBNull(.GetOrdinal("ControlType"))) Then formControl.ControlType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("ControlType"))), ControlTypeEnum)
                If Not (.IsDBNull(.GetOrdinal("Label"))) Then formControl.Label = EncodeString(.GetString(.GetOrdinal("Label")))
                If Not (.IsDBNull(.GetOrdinal("Code"))) Then formControl.Code = EncodeString(.GetString(.GetOrdinal("Code")))
                ' Flag columns are read as text, passed through EncodeString, and turned into
                ' Boolean by SetBooleanFromChar; Hidden, IsEditable, Require and Addlang2 all take
                ' this path.
                If Not (.IsDBNull(.GetOrdinal("Hidden"))) Then formControl.Hidden = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("Hidden"))))
                If Not (.IsDBNull(.GetOrdinal("IsEditable"))) Then formControl.IsEditable = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("IsEditable"))))
                If Not (.IsDBNull(.GetOrdinal("Editformat"))) Then formControl.EditFormat = EncodeString(.GetString(.GetOrdinal("Editformat")))
                If Not (.IsDBNull(.GetOrdinal("Editformat_2"))) Then formControl.EditFormat2 = EncodeString(.GetString(.GetOrdinal("Editformat_2")))
                ' Save stores a ModelControlID of 0 as NULL, so a control saved with 0 comes back
                ' with this property not set here.
                If Not (.IsDBNull(.GetOrdinal("ModelDynamicControl_ID"))) Then formControl.ModelControlID = .GetInt64(.GetOrdinal("ModelDynamicControl_ID"))
                If Not (.IsDBNull(.GetOrdinal("Require"))) Then formControl.Require = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("Require"))))
                ' NbColumns is held as a String. A stored 3 is read as 3D and CStr turns it into
                ' "3"; Save binds it back as Int64, or as NULL when the string is empty.
                If Not (.IsDBNull(.GetOrdinal("NbColumns"))) Then formControl.NbColumns = CStr(.GetDecimal(.GetOrdinal("NbColumns")))
                If Not (.IsDBNull(.GetOrdinal("ColumnsTitles"))) Then formControl.ColumnsTitles = EncodeString(.GetString(.GetOrdinal("ColumnsTitles")))
                If Not (.IsDBNull(.GetOrdinal("Addlang2"))) Then formControl.AddLang2 = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("Addlang2"))))
                If Not (.IsDBNull(.GetOrdinal("BilingualColumnsTitles"))) Then formControl.BilingualColumnsTitles = EncodeString(.GetString(.GetOrdinal("BilingualColumnsTitles")))

                ' Assigned a fresh Guid on every read and not stored in the table, so two reads of
                ' the same row give objects with different IdTemp values.
                formControl.IdTemp = Guid.NewGuid()

            End With

            'Return created and populated instance of dynamicFormControl
            Return formControl
        End Function

        ''' <summary>
        ''' Unlike GetAll, a missing row is an error here: Get throws RecordInexistantException and
        ''' does not return an empty object.
        ''' </summary>
        Public Overloads Function [Get](ByVal id As Long) As DynamicFormControl Implements IDynamicFormControlDAL.Get
            ' This initial instance is never returned as is, because the method either replaces it
            ' with a mapped row or throws.
            Dim _objInstance As New DynamicFormControl()

            'Build the select query
            Dim _selectQuery As String = String.Concat("SELECT ID, OBJECTID, LABEL, CONTROLTYPE, HIDDEN, ISEDITABLE, CODE, EDITFORMAT, EDITFORMAT_2, MODELDYNAMICCONTROL_ID, REQUIRE, NBCOLUMNS, COLUMNSTITLES, ADDLANG2, BILINGUALCOLUMNSTITLES", " FROM CSP_DYNAMICFORMCONTROL ", " WHERE id = :id")

            'Initializing the reader and command variables 
            Dim Reader As OracleDataReader = Nothing
            Dim Command As OracleCommand = Nothing

            Try
                'Creating a text command
                Command = CreateOracleTextCommand(_selectQuery, Me.DataSourceConnection)

                'Binding command with transaction (if any)
                Me.Session.BindToTransaction(Command)

                'Add parameter to command
                AddParamToCommand(Command, "id", OracleDbType.Int64, id)

                'Executing command and fetching data from the database
                Reader = Command.ExecuteReader()

                'Populating the instance of DynamicFormControl
                If (Reader.Read) Then
                    ' Only the first row is read. ID is used as the row's key, and any further
                    ' rows would be ignored.
                    _objInstance = CreateDynamicFormControlFromDataReader(Reader)
                Else
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to dynanmic form control ID #" & id)
                End If

            Catch ex As RecordInexistantException
                ' This handler comes first so that the not-found case reaches the caller unlogged
                ' and unwrapped; the general handler below would otherwise turn it into a
                ' DALException.
                Throw

            Catch ex As DALException
                'Logging exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                ' An existing DALException is logged and rethrown as is, not wrapped a second
                ' time.
                Throw

            Catch ex As Exception
                'Logging exception
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
                'Throw a custom exception
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

            Finally
                'Closing and disposing generated objects
                If ((Reader IsNot Nothing) AndAlso (Not Reader.IsClosed)) Then
                    Reader.Close()
                    Reader.Dispose()
                End If
                'Disposing generated objects
                If (Command IsNot Nothing) Then Command.Dispose()
            End Try

            Return _objInstance
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves the specified object into the persistent media. Ity will creates a new record if the ID = 0 or updates the existing record if the ID is not 0.
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' <history>
        ''' </history>
        ''' -----------------------------------------------------------------------------
        Public Function Save(ByVal dynamicFormControl As DynamicFormControl) As DynamicFormControl Implements IDynamicFormControlDAL.Save
            'Initializing the command, reader and transaction variables 
            Dim Command As OracleCommand = Nothing
            'This variable will determine if the transaction should be committed within
            'this procedure. This to be set to TRUE when only this procedure uses and
            'commits the transaction
            Dim startedTransaction As Boolean

            'STARTING TRANSACTION MANUALLY
            If ((Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction)) Then
                'A transaction is started from here, so we'll commit it before getting out
                'of this code
                startedTransaction = True
                ' Save opens its own transaction only when it is called on its own. Within SaveAll
                ' the session already holds one, so each insert stays pending until SaveAll
                ' commits.
                Me.Session.BeginTransaction()
            End If

            Try
                With dynamicFormControl
                    ' An Id of 0 marks an unsaved control and selects the INSERT block; any other
                    ' value is treated as an existing row to update. SaveAll sets Id to 0 so that
                    ' every item is inserted.
                    If (.Id = 0) Then
                        Command = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                        Me.Session.BindToTransaction(Command)

                        AddParamToCommand(Command, "objectid", OracleDbType.Int64, .ObjectID)
                        AddParamToCommand(Command, "controltype", OracleDbType.Int16, CInt(.ControlType))
                        AddParamToCommand(Command, "Label", OracleDbType.Varchar2, .Label)
                        AddParamToCommand(Command, "Code", OracleDbType.Varchar2, .Code)
                        AddParamToCommand(Command, "hidden", OracleDbType.Byte, .Hidden)
                        AddParamToCommand(Command, "IsEditable", OracleDbType.Byte, .IsEditable)
                        ' Empty or Nothing strings are sent as DBNull, so the column is stored as
                        ' NULL. On reading, a NULL leaves the property unset by the mapping
                        ' routine, so an empty EditFormat does not come back as an empty string.
                        If (String.IsNullOrEmpty(.EditFormat)) Then
                            AddParamToCommand(Command, "editformat", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "editformat", OracleDbType.Varchar2, .EditFormat)
                        End If

                        If (String.IsNullOrEmpty(.EditFormat2)) Then
                            AddParamToCommand(Command, "editformat_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "editformat_2", OracleDbType.Varchar2, .EditFormat2)
                        End If

                        ' A ModelControlID of 0 is stored as NULL, not as 0.
                        If (.ModelControlID = 0) Then
                            AddParamToCommand(Command, "modeldynamiccontrol_id", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "modeldynamiccontrol_id", OracleDbType.Int64, .ModelControlID)
                        End If

                        AddParamToCommand(Command, "require", OracleDbType.Byte, .Require)

                        If (String.IsNullOrEmpty(.NbColumns)) Then
                            AddParamToCommand(Command, "nbcolumns", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "nbcolumns", OracleDbType.Int64, .NbColumns)
                        End If

                        If (String.IsNullOrEmpty(.ColumnsTitles)) Then
                            AddParamToCommand(Command, "columnstitles", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "columnstitles", OracleDbType.Varchar2, .ColumnsTitles)
                        End If

                        ' AddLang2 is turned into text by GetCharFromBoolean before binding, and
                        ' it is read back through SetBooleanFromChar.
                        AddParamToCommand(Command, "addlang2", OracleDbType.Varchar2, GetCharFromBoolean(.AddLang2))

                        If (String.IsNullOrEmpty(.BilingualColumnsTitles)) Then
                            AddParamToCommand(Command, "bilingualcolumnstitles", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "bilingualcolumnstitles", OracleDbType.Varchar2, .BilingualColumnsTitles)
                        End If

                        ' Output parameter that receives the value from the RETURNING clause; its
                        ' name matches the :Id bind variable in SQL_INSERT.
                        Dim idReturn As New OracleParameter("Id", OracleDbType.Int64) With {
                            .Direction = ParameterDirection.Output
                        }
                        Command.Parameters.Add(idReturn)

                        Command.ExecuteNonQuery()
                        ' The output value is converted to Long through its string form and
                        ' written onto the object, so the caller's own instance holds the new ID
                        ' once Save returns.
                        .Id = Long.Parse(idReturn.Value.ToString())

                    Else
                        ' The update sends the same values as the insert, plus the row ID. If no
                        ' row has that ID, nothing changes and no error is raised, because the row
                        ' count is not checked.
                        Command = CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)

                        Me.Session.BindToTransaction(Command)

                        AddParamToCommand(Command, "objectid", OracleDbType.Int64, .ObjectID)
                        AddParamToCommand(Command, "controltype", OracleDbType.Int16, CInt(.ControlType))
                        AddParamToCommand(Command, "Label", OracleDbType.Varchar2, .Label)
                        AddParamToCommand(Command, "Code", OracleDbType.Varchar2, .Code)
                        AddParamToCommand(Command, "hidden", OracleDbType.Byte, .Hidden)
                        AddParamToCommand(Command, "IsEditable", OracleDbType.Byte, .IsEditable)
                        If (String.IsNullOrEmpty(.EditFormat)) Then
                            AddParamToCommand(Command, "editformat", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "editformat", OracleDbType.Varchar2, .EditFormat)
                        End If

                        If (String.IsNullOrEmpty(.EditFormat2)) Then
                            AddParamToCommand(Command, "editformat_2", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "editformat_2", OracleDbType.Varchar2, .EditFormat2)
                        End If

                        If (.ModelControlID = 0) Then
                            AddParamToCommand(Command, "modeldynamiccontrol_id", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "modeldynamiccontrol_id", OracleDbType.Int64, .ModelControlID)
                        End If

                        AddParamToCommand(Command, "require", OracleDbType.Byte, .Require)

                        If (String.IsNullOrEmpty(.NbColumns)) Then
                            AddParamToCommand(Command, "nbcolumns", OracleDbType.Int64, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "nbcolumns", OracleDbType.Int64, .NbColumns)
                        End If

                        If (String.IsNullOrEmpty(.ColumnsTitles)) Then
                            AddParamToCommand(Command, "columnstitles", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "columnstitles", OracleDbType.Varchar2, .ColumnsTitles)
                        End If

                        AddParamToCommand(Command, "addlang2", OracleDbType.Varchar2, GetCharFromBoolean(.AddLang2))

                        If (String.IsNullOrEmpty(.BilingualColumnsTitles)) Then
                            AddParamToCommand(Command, "bilingualcolumnstitles", OracleDbType.Varchar2, DBNull.Value)
                        Else
                            AddParamToCommand(Command, "bilingualcolumnstitles", OracleDbType.Varchar2, .BilingualColumnsTitles)
                        End If

                        ' Supplies the :id used by the WHERE clause of SQL_UPDATE to pick the row.
                        AddParamToCommand(Command, "id", OracleDbType.Int64, .Id)

                        Command.ExecuteNonQuery()

                    End If
                End With
                'COMMITING TRANSACTION MANUALLY
                'The instance of the transaction being handled on the class, it got to be
                'a transaction started from here
                If (startedTransaction) Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                'ROLLBACKING TRANSACTION MANUALLY
                If (startedTransaction) Then
                    Me.Session.RollbackTransaction()
                End If

                'Log the exception
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)

                'Raise a custom exception here
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)

            Finally
                'Disposing generated objects
                If (Command IsNot Nothing) Then Command.Dispose()

            End Try

            ' Returns the same instance that was passed in; its Id is set after an insert and
            ' unchanged after an update.
            Return dynamicFormControl

        End Function

        ''' <summary>
        ''' Replaces every control of the object. The existing rows are deleted first, then each
        ''' item in the list is inserted as a new row. Without a transaction already open on the
        ''' session, one is started here so the delete and all inserts commit together or not at
        ''' all. Inside a caller's transaction, the caller decides the outcome.
        ''' </summary>
        Public Function SaveAll(ByVal list As SortableBindingList(Of DynamicFormControl), objectID As Long) As Boolean Implements IDynamicFormControlDAL.SaveAll
            Dim bResult As Boolean = True
            Dim startedTransaction As Boolean
            ' Opening the transaction before DeletetAll and Save run means those calls find a
            ' transaction already open, so they skip their own commit and rollback and leave both
            ' to this method.
            If ((Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction)) Then
                startedTransaction = True
                Me.Session.BeginTransaction()
            End If
            Try
                'delete all dynamicFormControl of object
                DeletetAll(objectID)

                'Loop on dynamicFormControl list and save dynamicFormControl
                If (list IsNot Nothing) AndAlso (list.Count > 0) Then
                    ' Each item's Id is reset to 0 and its ObjectID set, so Save inserts it as a
                    ' new row of this object even if it was loaded with another ID or another
                    ' object. The caller's items then hold the newly generated IDs. A Nothing or
                    ' empty list leaves the object with no controls after the delete.
                    For Each formControl As DynamicFormControl In list
                        formControl.Id = 0
                        formControl.ObjectID = objectID
                        Save(formControl)
                    Next
                End If
                If (startedTransaction) Then
                    Me.Session.CommitTransaction()
                End If
            Catch ex As Exception
                bResult = False
                If (startedTransaction) Then
                    Me.Session.RollbackTransaction()
                End If
                ' Exceptions from DeletetAll or Save reach this point already logged and wrapped
                ' in a DALException, and they are rethrown without another layer.
                Throw
            End Try

            ' Reached only on success, so the caller sees either True or an exception.
            Return bResult
        End Function

#End Region

#Region "Update Methods Implementation"

        ''' <summary>
        ''' Private, but bound to the interface through Implements, so callers reach it only through
        ''' IDynamicFormControlDAL. It returns True when at least one control of the object has a
        ''' code equal to either given code. It opens no transaction, but it joins the session's
        ''' transaction when one is open.
        ''' </summary>
        Private Function IsDynamicFormControlPresent(codeFr As String, codeEng As String, idObject As Long) As Boolean Implements IDynamicFormControlDAL.IsDynamicFormControlPresent
            Dim Result As Boolean
            Dim Command As OracleCommand = Nothing

            Try
                'Pass structure values to command parameters.
                Command = CreateOracleTextCommand("SELECT COUNT(*) FROM CSP_DYNAMICFORMCONTROL WHERE (CODE = :codeFr OR CODE = :codeEng) AND OBJECTID = :idObject", Me.DataSourceConnection)
                Me.Session.BindToTransaction(Command)
                AddParamToCommand(Command, "codeFr", OracleDbType.Varchar2, codeFr)
                AddParamToCommand(Command, "codeEng", OracleDbType.Varchar2, codeEng)
                AddParamToCommand(Command, "idObject", OracleDbType.Int64, idObject)


                ' ExecuteScalar returns the single COUNT(*) value, which CLng converts; a count of
                ' 0 gives False, and any positive count, such as 2 for duplicate codes, gives
                ' True.
                Result = (CLng(Command.ExecuteScalar()) > 0)


            Catch ex As Exception
                'Logging exception. Each class has got its logger instance,
                'passing the class type as parameter. This allows us identifying the logger
                'throughout the application
                m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormControlPresent'", ex)
                'Throw a custom exception
                Throw New DALException(String.Format(ERRORMESSAGE, "IsDynamicFormControlPresent") & ex.Message, ex)

            Finally
                'Disposing generated objects
                If (Command IsNot Nothing) Then Command.Dispose()
            End Try

            Return Result
        End Function

#End Region


#End Region

    End Class
End Namespace
