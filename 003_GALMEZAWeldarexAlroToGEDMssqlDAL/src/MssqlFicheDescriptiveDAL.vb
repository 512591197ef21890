' Reads and writes the FicheDescriptive detail row, a set of document and e-mail fields keyed by
' the same ObjetID as the base object row that MssqlObjetDAL manages. Get and
' GetByObjetProprietaire run a single-row SELECT on the shared Session connection and transaction,
' then map the row through CreateFicheDescriptiveObjectFromDataReader, which finishes with the
' base class FetchObjet. Save writes the base object first (SaveObjet for a new entity,
' UpdateObjet otherwise), then inserts or updates the detail row; it opens and commits its own
' transaction only when the session has none. Deletion and restore are handed to the base class,
' and several interface members throw NotSupportedException. Unexpected failures are logged and
' rethrown as DALException carrying the ERRORMESSAGE prefix.
Imports GALMEZA.Weldarex.AlroTo.Ged
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.Ged.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.Session
Imports System.Data.SqlClient


''' <summary>
''' Data access class for FicheDescriptive on SQL Server, built on the MssqlObjetDAL base, whose
''' Session supplies the connection, the transaction state and the base object operations.
''' </summary>
Public Class MssqlFicheDescriptiveDAL
    Inherits MssqlObjetDAL
    Implements IFicheDescriptiveDAL

    ''' <summary>
    ''' The {0} slot receives the method name, for example "Save", and callers append the inner
    ''' exception's message after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_SELECT As String = "SELECT ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF FROM FicheDescriptive"
    ''' <summary>
    ''' ObjetID is given explicitly rather than generated by this table, so the base object must
    ''' already be saved and its ID present on the entity before this runs.
    ''' </summary>
    Private Const SQL_INSERT As String = "INSERT INTO FicheDescriptive (ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF) VALUES (@ObjetID, @ObjetIDProprietaire, @Type, @DateDuDocument, @NomFichier, @TypeContenu, @From, @SentTo, @CopyTo, @BlindCopyTo, @Subject, @Message, @DeliveredDate, @TypeEmail, @BodyRTFID, @UniqueFileNameBodyRTF)"
    ''' <summary>
    ''' Every column except the key is overwritten, so any entity field left empty, zero or
    ''' Date.MinValue becomes NULL in the row, following the same rules Save applies for inserts.
    ''' </summary>
    Private Const SQL_UDPATE As String = "UPDATE FicheDescriptive SET ObjetIDProprietaire = @ObjetIDProprietaire, Type = @Type, DateDuDocument = @DateDuDocument, NomFichier = @NomFichier, TypeContenu = @TypeContenu, From_ = @From, SentTo = @SentTo, CopyTo = @CopyTo, BlindCopyTo = @BlindCopyTo, Subject = @Subject, Message = @Message, DeliveredDate = @DeliveredDate, TypeEmail = @TypeEmail, BodyRTFID = @BodyRTFID, UniqueFileNameBodyRTF = @UniqueFileNameBodyRTF WHERE ObjetID = @ObjetID"

    ''' <summary>
    ''' One logger is shared by all instances, because the field is Shared.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()


    ''' <summary>
    ''' CType throws InvalidCastException if the session's connection is not a SqlConnection, so
    ''' this class works only with a SQL Server session.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns the fiche whose ObjetID equals id, or throws RecordInexistantException when no row
    ''' matches. Contrast this with GetByObjetProprietaire, which returns Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As FicheDescriptive Implements IFicheDescriptiveDAL.Get
        Dim entity As FicheDescriptive
        Dim objReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        command = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT & " WHERE ObjetID = @ObjetID", DataSourceConnection)
        ' SqlClient refuses to execute a command on a connection with a pending local transaction
        ' unless the command is enlisted in it. Binding it here also lets the read see rows
        ' written earlier in the same transaction.
        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "ObjetID", SqlDbType.BigInt, id)

        Try
            ' SingleRow is only a hint to the provider. Read is called once below, so if several
            ' rows matched, only the first would be mapped.
            objReader = command.ExecuteReader(CommandBehavior.SingleRow)

            If (objReader.Read()) Then
                entity = CreateFicheDescriptiveObjectFromDataReader(objReader)
            Else
                ' Thrown inside the Try so that the Finally block still disposes the command and
                ' closes the reader.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la fiche descriptive ID #" & id)
            End If
        Catch ex As Commun.DAL.RecordInexistantException
            ' Rethrown as is, so callers can tell "not found" apart from a data source failure,
            ' which the next Catch would otherwise wrap in DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then
                command.Dispose()
            End If

            If (Not objReader Is Nothing) Then
                If (Not objReader.IsClosed) Then
                    objReader.Close()
                End If
            End If
        End Try

        ' entity is always assigned when execution reaches this line, because every other path
        ' leaves the function by throwing.
        Return entity
    End Function

    ''' <summary>
    ''' id is the owner's ObjetID. Returns Nothing when no fiche belongs to that owner. If several
    ''' do, only the first row the server returns is used, and there is no ORDER BY to decide which
    ''' one.
    ''' </summary>
    Public Function GetByObjetProprietaire(ByVal id As Long) As FicheDescriptive Implements IFicheDescriptiveDAL.GetByObjetProprietaire
        Dim entity As FicheDescriptive = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        command = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT & " WHERE ObjetIDProprietaire = @ObjetIDProprietaire", DataSourceConnection)
        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "ObjetIDProprietaire", SqlDbType.BigInt, id)

        Try
            objReader = command.ExecuteReader(CommandBehavior.SingleRow)

            If (objReader.Read()) Then
                entity = CreateFicheDescriptiveObjectFromDataReader(objReader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjetProprietaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetByObjetProprietaire") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then
                command.Dispose()
            End If

            If (Not objReader Is Nothing) Then
                If (Not objReader.IsClosed) Then
                    objReader.Close()
                End If
            End If
        End Try

        Return entity
    End Function

    ''' <summary>
    ''' A new entity is recognised by ID = 0. Any other ID is treated as an existing row and updated
    ''' by ObjetID. The same instance is returned.
    ''' </summary>
    Public Function Save(ByVal entity As FicheDescriptive) As FicheDescriptive Implements IFicheDescriptiveDAL.Save

        Dim immediateTransaction As Boolean
        Dim command As SqlCommand = Nothing

        ' Save joins a transaction the caller already opened. Otherwise it owns a transaction
        ' covering both the base object write and the detail row write, and immediateTransaction
        ' remembers that ownership for the commit or rollback below.
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            immediateTransaction = True
            Session.BeginTransaction()
        End If

        Try
            With entity
                If (.ID = 0) Then
                    ' The base object is saved before .ID is read for the ObjetID parameter, so
                    ' the INSERT uses whatever ID the base save leaves on the entity.
                    MyBase.SaveObjet(entity)
                    command = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(command)

                    MssqlCommun.AddParamToCommand(command, "ObjetID", SqlDbType.BigInt, .ID)
                    MssqlCommun.AddParamToCommand(command, "ObjetIDProprietaire", SqlDbType.BigInt, .IDObjetProperietaire)
                    MssqlCommun.AddParamToCommand(command, "Type", SqlDbType.Int, .FicheDescriptiveType)
                    ' Date.MinValue stands for "no date" and is stored as NULL. SQL Server's
                    ' datetime type cannot hold year 1 in any case, since its range starts in
                    ' 1753.
                    If (.DateDuDocument = Date.MinValue) Then : MssqlCommun.AddParamToCommand(command, "DateDuDocument", SqlDbType.DateTime, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "DateDuDocument", SqlDbType.DateTime, .DateDuDocument)
                    End If

                    ' Nothing and "" are both written as NULL, so an empty string does not come
                    ' back as "" after a round trip. The same rule applies to each text field
                    ' below.
                    If (String.IsNullOrEmpty(.NomFichier)) Then : MssqlCommun.AddParamToCommand(command, "NomFichier", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "NomFichier", SqlDbType.VarChar, .NomFichier)
                    End If
                    If (String.IsNullOrEmpty(.TypeContenu)) Then : MssqlCommun.AddParamToCommand(command, "TypeContenu", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "TypeContenu", SqlDbType.VarChar, .TypeContenu)
                    End If
                    If (String.IsNullOrEmpty(.From)) Then : MssqlCommun.AddParamToCommand(command, "From", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "From", SqlDbType.VarChar, .From)
                    End If
                    If (String.IsNullOrEmpty(.SentTo)) Then : MssqlCommun.AddParamToCommand(command, "SentTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "SentTo", SqlDbType.VarChar, .SentTo)
                    End If
                    If (String.IsNullOrEmpty(.CopyTo)) Then : MssqlCommun.AddParamToCommand(command, "CopyTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "CopyTo", SqlDbType.VarChar, .CopyTo)
                    End If
                    If (String.IsNullOrEmpty(.BlindCopyTo)) Then : MssqlCommun.AddParamToCommand(command, "BlindCopyTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "BlindCopyTo", SqlDbType.VarChar, .BlindCopyTo)
                    End If
                    If (String.IsNullOrEmpty(.Subject)) Then : MssqlCommun.AddParamToCommand(command, "Subject", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "Subject", SqlDbType.VarChar, .Subject)
                    End If
                    If (String.IsNullOrEmpty(.Message)) Then : MssqlCommun.AddParamToCommand(command, "Message", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "Message", SqlDbType.VarChar, .Message)
                    End If
                    If (.DeliveredDate = Date.MinValue) Then : MssqlCommun.AddParamToCommand(command, "DeliveredDate", SqlDbType.DateTime, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "DeliveredDate", SqlDbType.DateTime, .DeliveredDate)
                    End If

                    ' TypeEmail is kept only for the Courriel type. For any other
                    ' FicheDescriptiveType, NULL is written whatever .TypeEmail holds.
                    If Not entity.FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Courriel Then
                        MssqlCommun.AddParamToCommand(command, "TypeEmail", SqlDbType.Int, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(command, "TypeEmail", SqlDbType.Int, .TypeEmail)
                    End If

                    ' An IdBodyRTF of 0 means there is no RTF body and is stored as NULL. When
                    ' read back, NULL leaves IdBodyRTF untouched.
                    If .IdBodyRTF = 0 Then
                        MssqlCommun.AddParamToCommand(command, "BodyRTFID", SqlDbType.BigInt, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "BodyRTFID", SqlDbType.BigInt, .IdBodyRTF)
                    End If

                    If (String.IsNullOrEmpty(.UniqueFileNameBodyRTF)) Then : MssqlCommun.AddParamToCommand(command, "UniqueFileNameBodyRTF", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "UniqueFileNameBodyRTF", SqlDbType.VarChar, .UniqueFileNameBodyRTF)
                    End If

                Else
                    ' The base object row is updated before the detail row, inside the same
                    ' transaction scope as the detail write.
                    MyBase.UpdateObjet(entity, True, True)
                    command = MssqlCommun.CreateMssqlTextCommand(SQL_UDPATE, DataSourceConnection)
                    Session.BindToTransaction(command)

                    ' The parameters mirror the INSERT branch value for value. SqlClient binds
                    ' them by name, which is why ObjetID can be added last for the WHERE clause.
                    MssqlCommun.AddParamToCommand(command, "ObjetIDProprietaire", SqlDbType.BigInt, .IDObjetProperietaire)
                    MssqlCommun.AddParamToCommand(command, "Type", SqlDbType.Int, .FicheDescriptiveType)
                    If (.DateDuDocument = Date.MinValue) Then : MssqlCommun.AddParamToCommand(command, "DateDuDocument", SqlDbType.DateTime, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "DateDuDocument", SqlDbType.DateTime, .DateDuDocument)
                    End If
                    If (String.IsNullOrEmpty(.NomFichier)) Then : MssqlCommun.AddParamToCommand(command, "NomFichier", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "NomFichier", SqlDbType.VarChar, .NomFichier)
                    End If
                    If (String.IsNullOrEmpty(.TypeContenu)) Then : MssqlCommun.AddParamToCommand(command, "TypeContenu", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "TypeContenu", SqlDbType.VarChar, .TypeContenu)
                    End If
                    If (String.IsNullOrEmpty(.From)) Then : MssqlCommun.AddParamToCommand(command, "From", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "From", SqlDbType.VarChar, .From)
                    End If
                    If (String.IsNullOrEmpty(.SentTo)) Then : MssqlCommun.AddParamToCommand(command, "SentTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "SentTo", SqlDbType.VarChar, .SentTo)
                    End If
                    If (String.IsNullOrEmpty(.CopyTo)) Then : MssqlCommun.AddParamToCommand(command, "CopyTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "CopyTo", SqlDbType.VarChar, .CopyTo)
                    End If
                    If (String.IsNullOrEmpty(.BlindCopyTo)) Then : MssqlCommun.AddParamToCommand(command, "BlindCopyTo", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "BlindCopyTo", SqlDbType.VarChar, .BlindCopyTo)
                    End If
                    If (String.IsNullOrEmpty(.Subject)) Then : MssqlCommun.AddParamToCommand(command, "Subject", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "Subject", SqlDbType.VarChar, .Subject)
                    End If
                    If (String.IsNullOrEmpty(.Message)) Then : MssqlCommun.AddParamToCommand(command, "Message", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "Message", SqlDbType.VarChar, .Message)
                    End If
                    If (.DeliveredDate = Date.MinValue) Then : MssqlCommun.AddParamToCommand(command, "DeliveredDate", SqlDbType.DateTime, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "DeliveredDate", SqlDbType.DateTime, .DeliveredDate)
                    End If

                    If Not entity.FicheDescriptiveType = FicheDescriptive.FicheDescriptiveTypes.Courriel Then
                        MssqlCommun.AddParamToCommand(command, "TypeEmail", SqlDbType.Int, DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(command, "TypeEmail", SqlDbType.Int, .TypeEmail)
                    End If

                    If .IdBodyRTF = 0 Then
                        MssqlCommun.AddParamToCommand(command, "BodyRTFID", SqlDbType.BigInt, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "BodyRTFID", SqlDbType.BigInt, .IdBodyRTF)
                    End If

                    If (String.IsNullOrEmpty(.UniqueFileNameBodyRTF)) Then : MssqlCommun.AddParamToCommand(command, "UniqueFileNameBodyRTF", SqlDbType.VarChar, DBNull.Value)
                    Else : MssqlCommun.AddParamToCommand(command, "UniqueFileNameBodyRTF", SqlDbType.VarChar, .UniqueFileNameBodyRTF)
                    End If

                    MssqlCommun.AddParamToCommand(command, "ObjetID", SqlDbType.BigInt, .ID)
                End If

            End With

            ' A single execution serves both branches, because command holds either the INSERT or
            ' the UPDATE built above.
            command.ExecuteNonQuery()

            ' Commit only when this method opened the transaction. Inside a caller's transaction,
            ' the caller decides when to commit.
            If (immediateTransaction = True) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Roll back only a transaction this method owns. Otherwise the DALException thrown
            ' below leaves the rollback decision to the caller.
            If (immediateTransaction = True) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If (Not command Is Nothing) Then
                command.Dispose()
            End If
        End Try

        Return entity
    End Function

    ''' <summary>
    ''' Cette procédure permet de supprimer une fiche descriptive puis l'objet 
    ''' </summary>
    ''' <param name="obj"></param>
    Private Sub DeleteFicheDescriptive(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.DeleteFicheDescriptive
        ' Delegates entirely to the base DeleteObjet and opens no transaction of its own, unlike
        ' DeleteFicheDescriptivePermanently.
        Try
            MyBase.DeleteObjet(obj)
        Catch ex As DALException
            ' A DALException from the base class is passed through unchanged so it is not wrapped
            ' and logged twice. Any other exception type is wrapped below.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteFicheDescriptive'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFicheDescriptive") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the object reference in which this object is Objet1, then deletes the base object
    ''' permanently. When no transaction is active, both steps run in one transaction owned by this
    ''' method.
    ''' </summary>
    Private Sub DeleteFicheDescriptivePermanently(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.DeleteFicheDescriptivePermanently
        Dim immediateTransaction As Boolean

        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            immediateTransaction = True
            Session.BeginTransaction()
        End If

        Try

            'récupértaion de l'objet référence
            Dim objetRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            ' Only the first entry of the reference list is deleted here.
            If Not objetRefList Is Nothing And objetRefList.Count > 0 Then
                Dim objetRef As ObjetRef = objetRefList.Item(0)
                If Not objetRef Is Nothing Then
                    'suppression de l'objet objet ref
                    objetRef.Delete(Session)
                End If
            End If

            'suppression définitive de l'objet ged
            MyBase.DeleteObjetPermanently(obj)

            ' Commit only if this method began the transaction. Otherwise the enclosing
            ' transaction decides.
            If (immediateTransaction = True) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The reference deletion and the permanent delete are undone together only when the
            ' transaction belongs to this method.
            If (immediateTransaction = True) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteFicheDescriptivePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFicheDescriptivePermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DeleteFicheDescriptive, every exception is logged and wrapped here, including a
    ''' DALException raised by RestoreObjet, so callers may see a DALException nested inside
    ''' another.
    ''' </summary>
    Private Sub RestoreFicheDescriptive(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.RestoreFicheDescriptive
        Try
            MyBase.RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreFicheDescriptive'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreFicheDescriptive") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' This overload is not implemented. Callers must use Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As FicheDescriptive Implements IFicheDescriptiveDAL.Get
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' No GetAll overload is implemented in this class. Each one throws NotSupportedException,
    ''' whatever arguments it receives.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Deleting by ID alone is not supported. Deletion goes through DeleteFicheDescriptive or
    ''' DeleteFicheDescriptivePermanently with a GEDObjet.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements IFicheDescriptiveDAL.Delete
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Columns are looked up by name with GetOrdinal, so the order of columns in SQL_SELECT does
    ''' not matter. ObjetID and ObjetIDProprietaire are read without a NULL check and must hold
    ''' values.
    ''' </summary>
    Private Function CreateFicheDescriptiveObjectFromDataReader(ByRef objReader As SqlDataReader) As FicheDescriptive
        Dim entity As New FicheDescriptive
        With objReader
            entity.ID = .GetInt64(.GetOrdinal("ObjetID"))
            entity.IDObjetProperietaire = .GetInt64(.GetOrdinal("ObjetIDProprietaire"))
            ' GetDecimal performs no conversion, so the Type column must come back as a decimal or
            ' numeric type. For example, a stored 3 is read as 3D, converted to 3 and cast to the
            ' enum. A NULL value leaves the property at its default.
            If (Not .IsDBNull(.GetOrdinal("Type"))) Then : entity.FicheDescriptiveType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("Type"))), FicheDescriptive.FicheDescriptiveTypes)
            End If
            If (Not .IsDBNull(.GetOrdinal("DateDuDocument"))) Then : entity.DateDuDocument = .GetDateTime(.GetOrdinal("DateDuDocument"))
            End If
            ' Each non-NULL text column goes through BaseDAL.EncodeString before assignment. A
            ' NULL column leaves the property unassigned rather than setting it to "".
            If (Not .IsDBNull(.GetOrdinal("NomFichier"))) Then : entity.NomFichier = BaseDAL.EncodeString(.GetString(.GetOrdinal("NomFichier")))
            End If
            If (Not .IsDBNull(.GetOrdinal("TypeContenu"))) Then : entity.TypeContenu = BaseDAL.EncodeString(.GetString(.GetOrdinal("TypeContenu")))
            End If
            ' The table column From_ maps to the property From.
            If (Not .IsDBNull(.GetOrdinal("From_"))) Then : entity.From = BaseDAL.EncodeString(.GetString(.GetOrdinal("From_")))
            End If
            If (Not .IsDBNull(.GetOrdinal("SentTo"))) Then : entity.SentTo = BaseDAL.EncodeString(.GetString(.GetOrdinal("SentTo")))
            End If
            If (Not .IsDBNull(.GetOrdinal("CopyTo"))) Then : entity.CopyTo = BaseDAL.EncodeString(.GetString(.GetOrdinal("CopyTo")))
            End If
            If (Not .IsDBNull(.GetOrdinal("BlindCopyTo"))) Then : entity.BlindCopyTo = BaseDAL.EncodeString(.GetString(.GetOrdinal("BlindCopyTo")))
            End If
            If (Not .IsDBNull(.GetOrdinal("Subject"))) Then : entity.Subject = BaseDAL.EncodeString(.GetString(.GetOrdinal("Subject")))
            End If
            If (Not .IsDBNull(.GetOrdinal("Message"))) Then : entity.Message = BaseDAL.EncodeString(.GetString(.GetOrdinal("Message")))
            End If
            If (Not .IsDBNull(.GetOrdinal("DeliveredDate"))) Then : entity.DeliveredDate = .GetDateTime(.GetOrdinal("DeliveredDate"))
            End If
            ' Read with the same decimal-to-Int32 pattern as Type. A NULL value, which Save writes
            ' for every type other than Courriel, leaves TypeEmail unassigned.
            If (Not .IsDBNull(.GetOrdinal("TypeEmail"))) Then : entity.TypeEmail = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("TypeEmail"))), Email.EMAILTYPE)
            End If
            If (Not .IsDBNull(.GetOrdinal("BodyRTFID"))) Then : entity.IdBodyRTF = .GetInt64(.GetOrdinal("BodyRTFID"))
            End If
            If (Not .IsDBNull(.GetOrdinal("UniqueFileNameBodyRTF"))) Then : entity.UniqueFileNameBodyRTF = BaseDAL.EncodeString(.GetString(.GetOrdinal("UniqueFileNameBodyRTF")))
            End If
        End With
        ' FetchObjet runs after the detail columns are set, when entity.ID has already been
        ' assigned from ObjetID. Get and GetByObjetProprietaire call this method while their
        ' reader is still open.
        MyBase.FetchObjet(entity)

        Return entity
    End Function
End Class
