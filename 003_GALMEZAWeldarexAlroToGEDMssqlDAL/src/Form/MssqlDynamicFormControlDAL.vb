#Region " Imports "

Option Explicit On 
Option Strict On

Imports System.Data.SqlClient
Imports System.Text

Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form

#End Region

Namespace Form

    ''' <summary>
    ''' this class is used to access the form dynamic control informations stored on microsoft sql server.
    ''' </summary>
    ''' <remarks></remarks> 
    Public Class MssqlDynamicFormControlDAL
        Inherits BaseDAL
        Implements IDynamicFormControlDAL

#Region " Constantes "

        ''' <summary>
        ''' The '{0}' placeholder receives the method name, and the inner exception message is
        ''' appended after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

        'DELETE
        Private Const SQL_DELETE As String = "DELETE FROM CSP_DYNAMICFORMCONTROL"

        'INSERT
        Private Const SQL_INSERT As String = "INSERT INTO " &
         "CSP_DYNAMICFORMCONTROL (OBJECTID, LABEL, CONTROLTYPE, HIDDEN, ISEDITABLE, CODE, EDITFORMAT,EDITFORMAT_2, MODELDYNAMICCONTROL_ID, REQUIRE, NBCOLUMNS, COLUMNSTITLES, ADDLANG2, BILINGUALCOLUMNSTITLES) VALUES " &
         "(@objectid, @label, @controltype, @hidden, @iseditable, @code, @editformat,@editformat_2, @modeldynamiccontrol_id, @require, @nbcolumns, @columnstitles, @addlang2, @bilingualcolumnstitles) SET  @Id = SCOPE_IDENTITY()"

        'UPDATE
        Private Const SQL_UPDATE As String = "UPDATE " &
           "CSP_DYNAMICFORMCONTROL SET OBJECTID=@objectid, LABEL=@label, CONTROLTYPE=@controltype, HIDDEN=@hidden, ISEDITABLE=@iseditable, CODE=@code, EDITFORMAT=@editformat, EDITFORMAT_2=@editformat_2, MODELDYNAMICCONTROL_ID=@modeldynamiccontrol_id, REQUIRE=@require, NBCOLUMNS=@nbcolumns, COLUMNSTITLES=@columnstitles, ADDLANG2=@addlang2, BILINGUALCOLUMNSTITLES=@bilingualcolumnstitles WHERE ID = @id"

        'SELECT 
        Private Const SQL_SELECT As String = "SELECT ID, OBJECTID, LABEL, CONTROLTYPE, HIDDEN, ISEDITABLE, CODE, EDITFORMAT, EDITFORMAT_2,MODELDYNAMICCONTROL_ID, REQUIRE, NBCOLUMNS, COLUMNSTITLES, ADDLANG2, BILINGUALCOLUMNSTITLES FROM CSP_DYNAMICFORMCONTROL"

#End Region

#Region " Attributes "

        ''' <summary>The class logger</summary>
        Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Constructors "

        ''' <summary>
        ''' builds the DAO object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Every method reads Session, so it must be set before any of them is called.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' builds the DAO object by attaching it to the given DALSession.
        ''' </summary>
        ''' <param name="objSession">the DALSession to attach.</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef objSession As DALSession)
            ' Passing the session lets this DAO run its commands on the caller's connection and
            ' transaction.
            Me.Session = objSession
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Returns the Sql Connection object used by the current DAO.
        ''' </summary>
        ''' <value></value>
        ''' <returns>a SqlConnection object.</returns>
        ''' <remarks>This connection must be open. If you need a closed connection, use the
        ''' Connection property</remarks> 
        Private ReadOnly Property DataSourceConnection() As SqlConnection
            Get
                ' The session connection must be a SqlConnection, otherwise the cast throws
                ' InvalidCastException. Every command in this class is created on it.
                Return CType(Me.Session.Connection, SqlConnection)
            End Get
        End Property

#End Region

#Region " Methods "

#Region " DELETE "

        ''' <summary>
        ''' delete a dynamic form control from the remote data source by id.
        ''' </summary>
        ''' <param name="id">the dynamic form control id to delete.</param>
        ''' <returns>True if the dynamic form control was successfully deleted, false otherwise.</returns>
        ''' <remarks></remarks>   
        Public Function Delete(ByVal id As Long) As Boolean Implements IDynamicFormControlDAL.Delete

            Dim cmd As SqlCommand = Nothing

            ' The method commits or rolls back only a transaction it began itself. When the caller
            ' already has one open, the command just joins it and the caller decides its outcome.
            Dim bIsAloneInTransaction As Boolean = (Session.TransactionState = DALSession.TransactionStates.NoTransaction)
            If (bIsAloneInTransaction) Then
                Session.BeginTransaction()
            End If

            Try

                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE & " WHERE ID = @id", DataSourceConnection)
                ' SqlClient refuses to run a command on a connection that has a pending local
                ' transaction unless the command carries that transaction. Every command is bound
                ' to it here, whether it is the caller's transaction or one begun just above.
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

                ' An id that matches no row deletes nothing and raises no exception.
                cmd.ExecuteNonQuery()

                If (bIsAloneInTransaction) Then
                    Session.CommitTransaction()
                End If

                Return True

            Catch exp As Exception

                If (bIsAloneInTransaction) Then
                    ' On failure, only a transaction owned by this method is rolled back. A joined
                    ' transaction is left open for the caller before the wrapped DALException is
                    ' thrown.
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", exp)
                Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & exp.Message, exp)

            Finally

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Supprime tous les DynamicFormControl attachés à un Objet 
        ''' </summary>
        ''' <param name="objectID">Parent object ID.</param>
        ''' <returns>True if successfully deleted, false otherwise.</returns>
        ''' <remarks></remarks>
        Public Function DeletetAll(ByVal objectID As Long) As Boolean Implements IDynamicFormControlDAL.DeletetAll

            Dim cmd As SqlCommand = Nothing

            Dim bIsAloneInTransaction As Boolean = (Session.TransactionState = DALSession.TransactionStates.NoTransaction)
            If (bIsAloneInTransaction) Then
                Session.BeginTransaction()
            End If

            Try

                ' An object with no controls deletes zero rows, which is not treated as an error.
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE & " WHERE objectid = @objectid ", DataSourceConnection)
                Session.BindToTransaction(cmd)

                MssqlCommun.AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, objectID)

                cmd.ExecuteNonQuery()

                If (bIsAloneInTransaction) Then
                    Session.CommitTransaction()
                End If

                Return True

            Catch exp As Exception

                If (bIsAloneInTransaction) Then
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", exp)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & exp.Message, exp)

            Finally

                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If

            End Try

        End Function


#End Region

#Region " ReadRecords "

        ''' <summary>
        ''' creates a DynamicFormControl object with the values currently pointed by the given DataReader.
        ''' </summary>
        ''' <param name="objReader">a SqlDataReader.</param>
        ''' <returns>a DynamicFormControl object.</returns>
        ''' <remarks></remarks> 
        Private Function CreateDynamicFormControlFromDataReader(ByRef objReader As SqlDataReader) As DynamicFormControl

            Dim obj As New DynamicFormControl

            With objReader

                ' Id and ObjectID are read without a DBNull check, so those columns must never be
                ' NULL.
                obj.Id = .GetInt64(.GetOrdinal("id"))
                obj.ObjectID = .GetInt64(.GetOrdinal("objectid"))

                If Not .IsDBNull(.GetOrdinal("ControlType")) Then
                    ' ControlType is read with GetDecimal, so the column must be decimal/numeric,
                    ' or the reader throws InvalidCastException. The value is converted to Int32
                    ' and cast to ControlTypeEnum; a stored 3 becomes the enum member whose value
                    ' is 3.
                    obj.ControlType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("ControlType"))), ControlTypeEnum)
                End If

                If Not .IsDBNull(.GetOrdinal("Label")) Then
                    ' Every text column read goes through EncodeString before it is assigned to
                    ' the object.
                    obj.Label = EncodeString(.GetString(.GetOrdinal("Label")))
                End If

                If Not .IsDBNull(.GetOrdinal("Hidden")) Then
                    obj.Hidden = .GetBoolean(.GetOrdinal("Hidden"))
                End If

                If Not .IsDBNull(.GetOrdinal("IsEditable")) Then
                    obj.IsEditable = .GetBoolean(.GetOrdinal("IsEditable"))
                End If


                If Not .IsDBNull(.GetOrdinal("Code")) Then
                    obj.Code = EncodeString(.GetString(.GetOrdinal("Code")))
                End If

                If Not .IsDBNull(.GetOrdinal("Editformat")) Then
                    obj.EditFormat = EncodeString(.GetString(.GetOrdinal("Editformat")))
                End If
                If Not .IsDBNull(.GetOrdinal("Editformat_2")) Then
                    obj.EditFormat2 = EncodeString(.GetString(.GetOrdinal("Editformat_2")))
                End If


                If Not .IsDBNull(.GetOrdinal("ModelDynamicControl_ID")) Then
                    obj.ModelControlID = .GetInt64(.GetOrdinal("ModelDynamicControl_ID"))
                End If

                If Not .IsDBNull(.GetOrdinal("Require")) Then
                    obj.Require = .GetBoolean(.GetOrdinal("Require"))
                End If
                If Not .IsDBNull(.GetOrdinal("NbColumns")) Then
                    ' NbColumns is read as a numeric column and turned into its text form, so a
                    ' stored 3 comes back as a string rather than a number.
                    obj.NbColumns = CStr(.GetDecimal(.GetOrdinal("NbColumns")))
                End If
                If Not .IsDBNull(.GetOrdinal("ColumnsTitles")) Then
                    obj.ColumnsTitles = EncodeString(.GetString(.GetOrdinal("ColumnsTitles")))
                End If
                If Not .IsDBNull(.GetOrdinal("Addlang2")) Then
                    ' AddLang2 is stored as a character and mapped back with SetBooleanFromChar.
                    ' It must stay the inverse of GetCharFromBoolean used on save, or the flag
                    ' will not round-trip.
                    obj.AddLang2 = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("Addlang2"))))
                End If

                If Not .IsDBNull(.GetOrdinal("BilingualColumnsTitles")) Then
                    obj.BilingualColumnsTitles = EncodeString(.GetString(.GetOrdinal("BilingualColumnsTitles")))
                End If

                ' lors de la création d'un DynamicFormControl à partir d'une source de données elle est automatiquement savegarder
                ' dans la base de données , donc l'IdTemp est faux , pour gerer l'utilisation vue qui se base sur l'idtemp 
                ' pour supprimer , modifier , sauvegarder , pour avoir un idtemp unique pour le rendre unique on lui affecte un
                'Guid
                obj.IdTemp = Guid.NewGuid()

            End With

            Return obj

        End Function

        ''' <summary>
        ''' loads the dynamic form control identified by the given id - if any.
        ''' </summary>
        ''' <param name="id">the dynamic form control id to load.</param>
        ''' <returns>A DynamicFormControl object.</returns>
        ''' <remarks></remarks>  
        Public Function [Get](ByVal id As Long) As DynamicFormControl Implements IDynamicFormControlDAL.Get


            'Initialisation
            Dim objDynamicFormControl As DynamicFormControl = New DynamicFormControl()

            'Requete SQL
            Dim SQL As String = SQL_SELECT & " WHERE id = @id"

            Dim objReader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            ' A missing id raises RecordInexistantException, which is rethrown without logging. A
            ' DALException is logged and rethrown as is, and any other exception is logged and
            ' wrapped in a DALException.
            Try

                'Création de la commande
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL, DataSourceConnection)
                Session.BindToTransaction(cmd)

                'Ajout des paramètres 
                MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

                'Execution de la requête
                objReader = cmd.ExecuteReader()

                'Si des enregistrements existent
                If objReader.Read Then

                    'Création de l'objet selon les valeurs du DataReader  
                    objDynamicFormControl = CreateDynamicFormControlFromDataReader(objReader)
                Else
                    'Sinon exception 
                    Throw New RecordInexistantException("There is no record in the data source that corresponds to dynanmic form control ID #" & id)
                End If


            Catch exp As RecordInexistantException
                'Renvoi de l'exception
                Throw

            Catch exp As DALException
                'Ecriture dans le log
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", exp)
                'Renvoi de l'exception
                Throw

            Catch exp As Exception
                'Ecriture dans le log
                m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", exp)
                'Renvoi de l'exception
                Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & exp.Message, exp)

            Finally
                'Fermreture du data reader
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    ' The reader is closed before the command that produced it is disposed.
                    objReader.Close()
                    objReader.Dispose()
                End If
                'LibÈration de la commande SQL
                If Not cmd Is Nothing Then cmd.Dispose()
            End Try

            'Renvoi de l'objet
            Return objDynamicFormControl

        End Function

        ''' <summary>
        ''' renvoi la liste des DynamicFormControl attachés à un objet 
        ''' </summary> 
        ''' <remarks></remarks>   
        Public Function GetAll(ByVal objectID As Long) As SortableBindingList(Of DynamicFormControl) Implements IDynamicFormControlDAL.GetAll

            'Initialisation
            Dim list As SortableBindingList(Of DynamicFormControl) = New SortableBindingList(Of DynamicFormControl)

            Dim objReader As SqlDataReader = Nothing
            Dim cmd As SqlCommand = Nothing

            'Définition du texte de commande par défaut (nb: cela ce fera le clause WHERE qui va distinguer les methodes de récupération)
            Dim sbSQL_clause As New StringBuilder

            Try

                'Création de la commande
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(cmd)

                sbSQL_clause.Append(" where objectid = @objectid ")


                MssqlCommun.AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, objectID)


                If (sbSQL_clause.Length > 0) Then
                    cmd.CommandText &= sbSQL_clause.ToString()
                End If

                ' Ids come from an identity column, so ordering by ID returns controls in
                ' insertion order. After SaveAll, that is the order of the saved list.
                cmd.CommandText &= " ORDER BY ID "

                objReader = cmd.ExecuteReader()

                ' A query with no match returns an empty list, never Nothing.
                If objReader.HasRows Then
                    While objReader.Read
                        list.Add(CreateDynamicFormControlFromDataReader(objReader))
                    End While

                End If

            Catch exp As Exception
                'Ecriture dans le log
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", exp)
                'Renvoi de l'exception
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & exp.Message, exp)

            Finally
                'Fermreture du data reader
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                'LibÈration de la commande SQL
                If Not cmd Is Nothing Then cmd.Dispose()

            End Try

            'Renvoi de l'objet
            Return list

        End Function

#End Region

#Region " SAVE "

        ''' <summary>
        ''' Insert or update a dynamic form control according to its id.
        ''' </summary>
        ''' <param name="dynamicFormControl">the dynamic form control to save.</param>
        ''' <returns>the DynamicFormControl object (as it does not have to be modified by this call).</returns>        
        Public Function Save(ByVal dynamicFormControl As DynamicFormControl) As DynamicFormControl Implements IDynamicFormControlDAL.Save

            Dim cmd As SqlCommand = Nothing

            Dim bIsAloneInTransaction As Boolean = (Session.TransactionState = DALSession.TransactionStates.NoTransaction)
            If (bIsAloneInTransaction) Then
                Session.BeginTransaction()
            End If

            Try
                ' This is the same instance as the parameter, not a copy.
                Dim objDynamicFormControl As DynamicFormControl = dynamicFormControl


                ' Id 0 means the control has never been saved and is inserted. Any other value
                ' updates the row with that ID.
                If objDynamicFormControl.Id = 0 Then
                    'Création de l'objet dans la BD (INSERT)

                    'Création de la commande
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(cmd)

                    'Ajout des paramètres à la commande
                    MssqlCommun.AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, objDynamicFormControl.ObjectID)
                    ' The enum is stored as its integer value, which is the value the reader casts
                    ' back on load.
                    MssqlCommun.AddParamToCommand(cmd, "controltype", SqlDbType.Int, CInt(objDynamicFormControl.ControlType))
                    MssqlCommun.AddParamToCommand(cmd, "code", SqlDbType.VarChar, objDynamicFormControl.Code)
                    MssqlCommun.AddParamToCommand(cmd, "label", SqlDbType.VarChar, objDynamicFormControl.Label)
                    MssqlCommun.AddParamToCommand(cmd, "hidden", SqlDbType.Bit, objDynamicFormControl.Hidden)
                    MssqlCommun.AddParamToCommand(cmd, "IsEditable", SqlDbType.Bit, objDynamicFormControl.IsEditable)
                    ' Empty and Nothing strings are both stored as NULL. On load the property is
                    ' then left at its default instead of being set to an empty string.
                    If String.IsNullOrEmpty(objDynamicFormControl.EditFormat) Then
                        MssqlCommun.AddParamToCommand(cmd, "editformat", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "editformat", SqlDbType.VarChar, objDynamicFormControl.EditFormat)
                    End If
                    If String.IsNullOrEmpty(objDynamicFormControl.EditFormat2) Then
                        MssqlCommun.AddParamToCommand(cmd, "editformat_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "editformat_2", SqlDbType.VarChar, objDynamicFormControl.EditFormat2)
                    End If
                    ' ModelControlID 0 means no model control and is stored as NULL. A NULL read
                    ' back leaves the property at its default.
                    If objDynamicFormControl.ModelControlID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "modeldynamiccontrol_id", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "modeldynamiccontrol_id", SqlDbType.BigInt, objDynamicFormControl.ModelControlID)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "require", SqlDbType.Bit, objDynamicFormControl.Require)
                    If String.IsNullOrEmpty(objDynamicFormControl.NbColumns) Then
                        MssqlCommun.AddParamToCommand(cmd, "nbcolumns", SqlDbType.BigInt, DBNull.Value)
                    Else
                        ' NbColumns is a string sent as a BigInt parameter, so it must hold a
                        ' whole number such as "3", or the command fails when it executes.
                        MssqlCommun.AddParamToCommand(cmd, "nbcolumns", SqlDbType.BigInt, objDynamicFormControl.NbColumns)
                    End If
                    If String.IsNullOrEmpty(objDynamicFormControl.ColumnsTitles) Then
                        MssqlCommun.AddParamToCommand(cmd, "columnstitles", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "columnstitles", SqlDbType.VarChar, objDynamicFormControl.ColumnsTitles)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "addlang2", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(objDynamicFormControl.AddLang2))
                    If String.IsNullOrEmpty(objDynamicFormControl.BilingualColumnsTitles) Then
                        MssqlCommun.AddParamToCommand(cmd, "bilingualcolumnstitles", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "bilingualcolumnstitles", SqlDbType.VarChar, objDynamicFormControl.BilingualColumnsTitles)
                    End If

                    'Ajout du paramètre de sortie pour récupérer l'ID de l'objet crée dans la DB     
                    Dim idParam As New SqlParameter("@Id", SqlDbType.BigInt)
                    ' The name must match @Id in the SET statement of SQL_INSERT for the new
                    ' identity to be returned.
                    idParam.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(idParam)

                    'Exécution de la commande SQL
                    cmd.ExecuteNonQuery()


                    ' The output parameter is only filled once ExecuteNonQuery has run the whole
                    ' batch. SCOPE_IDENTITY returns the identity created by this INSERT in this
                    ' scope, so identities made by triggers do not leak into the Id.
                    objDynamicFormControl.Id = CType(idParam.Value, Long)
                Else
                    'Edition de l'objet dans la BD (UPDATE)

                    'Création de la commande
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(cmd)

                    'Ajout des paramètres à la commande 
                    MssqlCommun.AddParamToCommand(cmd, "objectid", SqlDbType.BigInt, objDynamicFormControl.ObjectID)
                    MssqlCommun.AddParamToCommand(cmd, "controltype", SqlDbType.Int, CInt(objDynamicFormControl.ControlType))
                    MssqlCommun.AddParamToCommand(cmd, "code", SqlDbType.VarChar, objDynamicFormControl.Code)
                    MssqlCommun.AddParamToCommand(cmd, "label", SqlDbType.VarChar, objDynamicFormControl.Label)
                    MssqlCommun.AddParamToCommand(cmd, "hidden", SqlDbType.Bit, objDynamicFormControl.Hidden)
                    MssqlCommun.AddParamToCommand(cmd, "IsEditable", SqlDbType.Bit, objDynamicFormControl.IsEditable)
                    If String.IsNullOrEmpty(objDynamicFormControl.EditFormat) Then
                        MssqlCommun.AddParamToCommand(cmd, "editformat", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "editformat", SqlDbType.VarChar, objDynamicFormControl.EditFormat)
                    End If
                    If String.IsNullOrEmpty(objDynamicFormControl.EditFormat2) Then
                        MssqlCommun.AddParamToCommand(cmd, "editformat_2", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "editformat_2", SqlDbType.VarChar, objDynamicFormControl.EditFormat2)
                    End If
                    If objDynamicFormControl.ModelControlID = 0 Then
                        MssqlCommun.AddParamToCommand(cmd, "modeldynamiccontrol_id", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "modeldynamiccontrol_id", SqlDbType.BigInt, objDynamicFormControl.ModelControlID)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "require", SqlDbType.Bit, objDynamicFormControl.Require)
                    If String.IsNullOrEmpty(objDynamicFormControl.NbColumns) Then
                        MssqlCommun.AddParamToCommand(cmd, "nbcolumns", SqlDbType.BigInt, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "nbcolumns", SqlDbType.BigInt, objDynamicFormControl.NbColumns)
                    End If
                    If String.IsNullOrEmpty(objDynamicFormControl.ColumnsTitles) Then
                        MssqlCommun.AddParamToCommand(cmd, "columnstitles", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "columnstitles", SqlDbType.VarChar, objDynamicFormControl.ColumnsTitles)
                    End If
                    MssqlCommun.AddParamToCommand(cmd, "addlang2", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(objDynamicFormControl.AddLang2))
                    If String.IsNullOrEmpty(objDynamicFormControl.BilingualColumnsTitles) Then
                        MssqlCommun.AddParamToCommand(cmd, "bilingualcolumnstitles", SqlDbType.VarChar, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "bilingualcolumnstitles", SqlDbType.VarChar, objDynamicFormControl.BilingualColumnsTitles)
                    End If


                    ' The id is bound last, and only the WHERE clause uses it, so the ID column
                    ' itself is never changed by an update.
                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, objDynamicFormControl.Id)

                    'Exécution de la commande SQL
                    cmd.ExecuteNonQuery()
                End If

                ' This only clears the local alias. The caller's object is the same instance, so
                ' it keeps the Id set on insert and is what gets returned below.
                objDynamicFormControl = Nothing

                If (bIsAloneInTransaction) Then
                    Session.CommitTransaction()
                End If

            Catch exp As Exception

                If (bIsAloneInTransaction) Then ' Attention : erreur potentielle sur plusieurs Save().
                    Session.RollbackTransaction()
                End If

                m_logger.Error("Erreur à l'exécution de la fonction Save'", exp)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & exp.Message, exp)

            Finally
                'LibÈration de la commande SQL
                If Not cmd Is Nothing Then cmd.Dispose()

            End Try

            'Renvoi de l'objet BO
            Return dynamicFormControl

        End Function

        ''' <summary>
        ''' sauvegarde une liste de DynamicFormControl en première supprimant tous les dynamicformcontrol liés à l'objectID spécifié 
        ''' </summary> 
        ''' <param name="list">liste des DynamicFormControl.</param>
        ''' <param name="objectID">l'objet parent</param> 
        ''' <remarks></remarks>
        Public Function SaveAll(ByVal list As SortableBindingList(Of DynamicFormControl), ByVal objectID As Long) As Boolean Implements IDynamicFormControlDAL.SaveAll

            Dim resultat As Boolean = True
            ' Without a transaction already open, one is started here so the delete and all
            ' inserts commit together or not at all.
            Dim bIsAloneInTransaction As Boolean = (Session.TransactionState = DALSession.TransactionStates.NoTransaction)
            If (bIsAloneInTransaction) Then
                Session.BeginTransaction()
            End If
            Try

                DeletetAll(objectID)

                ' A Nothing or empty list still runs the delete above, which leaves the object
                ' with no controls at all.
                If Not list Is Nothing AndAlso list.Count > 0 Then
                    For Each objDynamicFormControl As DynamicFormControl In list
                        ' Every item is inserted as a new row because the old rows were just
                        ' deleted. The objects in the list therefore get fresh Ids, and any Id
                        ' held elsewhere for the old rows no longer exists.
                        objDynamicFormControl.Id = 0
                        objDynamicFormControl.ObjectID = objectID
                        Save(objDynamicFormControl)
                    Next
                End If

                If (bIsAloneInTransaction) Then
                    Session.CommitTransaction()
                End If
            Catch exp As Exception
                resultat = False
                If (bIsAloneInTransaction) Then
                    Session.RollbackTransaction()
                End If
                Throw
            End Try

            Return resultat

        End Function

#End Region

#Region " Check "

        ''' <summary>
        ''' Checks if a dynamic field is already present for a particular GED Object
        ''' </summary>
        ''' <param name="codeFr">Field code in french</param>
        ''' <param name="codeEng">Field code in english</param>
        ''' <param name="idObject">The identifer of the GED object</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Private Function IsDynamicFormControlPresent(ByVal codeFr As String, ByVal codeEng As String, ByVal idObject As Long) As Boolean Implements IDynamicFormControlDAL.IsDynamicFormControlPresent
            Dim cmd As SqlCommand = Nothing

            ' This is true if either code is already used by any control of the object. It counts
            ' matches in the same connection and transaction as the session.
            Const SQL_IsPresent As String = "SELECT COUNT(*) FROM " &
                "CSP_DYNAMICFORMCONTROL " &
                "WHERE (CODE = @codeFr OR CODE = @codeEng) AND OBJECTID = @idObject"

            Try

                'Création de la commande
                cmd = MssqlCommun.CreateMssqlTextCommand(SQL_IsPresent, DataSourceConnection)
                Session.BindToTransaction(cmd)

                'Ajout des paramètres
                MssqlCommun.AddParamToCommand(cmd, "codeFr", SqlDbType.VarChar, codeFr)
                MssqlCommun.AddParamToCommand(cmd, "codeEng", SqlDbType.VarChar, codeEng)
                MssqlCommun.AddParamToCommand(cmd, "idObject", SqlDbType.BigInt, idObject)

                'Executions de la commande
                Dim result As Long = CType(cmd.ExecuteScalar, Long)

                ' COUNT(*) returns an Int32, which is widened to Long before the test.
                Return (result > 0)
            Catch exp As Exception

                m_logger.Error("Erreur à l'exécution de la fonction 'IsDynamicFormControlPresent'", exp)
                Throw New DALException(String.Format(ERRORMESSAGE, "IsDynamicFormControlPresent") & exp.Message, exp)

            Finally

                If Not cmd Is Nothing Then cmd.Dispose()

            End Try

        End Function

#End Region

#End Region

    End Class

End Namespace
