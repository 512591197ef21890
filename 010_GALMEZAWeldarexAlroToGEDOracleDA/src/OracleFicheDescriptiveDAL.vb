' Maps descriptive-sheet records between FicheDescriptive objects and the Oracle FicheDescriptive
' table. Every read and write goes through the inherited Session, and rows share their ObjetID
' with an Objet record handled by the inherited SaveObjet, UpdateObjet, FetchObjet, DeleteObjet
' and RestoreObjet. Reads map the row's own columns first through
' CreateFicheDescriptiveObjectFromDataReader, then hand the object to FetchObjet. Save and
' DeleteFicheDescriptivePermanently open a transaction only when the session has none, and only
' then commit or roll back, so a caller that already holds a transaction keeps control of it.
' Failures are logged and rethrown as DALException, and several interface members simply throw
' NotSupportedException.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleFicheDescriptiveDAL
    Inherits OracleObjetDAL
    Implements IFicheDescriptiveDAL

#Region "Constants"
    ''' <summary>
    ''' Format template for every wrapped error: {0} takes the method name and the inner exception's
    ''' message is appended. For example, a failure in Save yields "...execute the 'Save' command on
    ''' the Oracle data source: " followed by that message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
#End Region

#Region "SQL Statements"
    ''' <summary>
    ''' Same column list that Get and GetByObjetProprietaire repeat inline and that
    ''' CreateFicheDescriptiveObjectFromDataReader reads by name; adding a column means changing all
    ''' of these together.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, " &
                                                "TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, " &
                                                "DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF " &
                                         "FROM FicheDescriptive"

    ''' <summary>
    ''' The placeholders follow the column order, and Save adds the parameters in the same order, so
    ''' binding stays correct whether the command binds by name or by position.
    ''' </summary>
    Private Const SQL_INSERT As String = "INSERT INTO FicheDescriptive (ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, " &
                                                                      "TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, " &
                                                                      "DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF) " &
                                         "VALUES (:ObjetID, :ObjetIDProprietaire, :Type, :DateDuDocument, :NomFichier, " &
                                                 ":TypeContenu, :From_, :SentTo, :CopyTo, :BlindCopyTo, :Subject, :Message, " &
                                                 ":DeliveredDate, :TypeEmail, :BodyRTFID, :UniqueFileNameBodyRTF)"

    ''' <summary>
    ''' ObjetID is the last placeholder here, in the WHERE clause, which is why Save adds the
    ''' ObjetID parameter last in its update branch.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE FicheDescriptive " &
                                         "SET ObjetIDProprietaire = :ObjetIDProprietaire, Type = :Type, DateDuDocument = :DateDuDocument, " &
                                             "NomFichier = :NomFichier, TypeContenu = :TypeContenu, From_ = :From_, SentTo = :SentTo, " &
                                             "CopyTo = :CopyTo, BlindCopyTo = :BlindCopyTo, Subject = :Subject, Message = :Message, " &
                                             "DeliveredDate = :DeliveredDate, TypeEmail = :TypeEmail, BodyRTFID = :BodyRTFID, " &
                                             "UniqueFileNameBodyRTF = :UniqueFileNameBodyRTF " &
                                         "WHERE ObjetID = :ObjetID"

#End Region
    ' Logger that will be used by this class
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region "Properties"

    ''' <summary>
    ''' Casts the session's connection with CType, so an InvalidCastException is raised if the
    ''' session holds a connection of another provider type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

#Region "Constructor(s)"

    ''' <summary>
    ''' Does no setup; the Session that every method relies on is inherited and must be available
    ''' before any call.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "User-defined Methods"

    ''' <summary>
    ''' The two-argument Get always throws NotSupportedException.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As FicheDescriptive Implements IBaseDal(Of FicheDescriptive).Get
        ' Looks up one row by its ObjetID and throws RecordInexistantException when none matches,
        ' whereas GetByObjetProprietaire returns Nothing in that case.
        Dim dataReader As OracleDataReader = Nothing

        ' Create the select command
        Dim selectCommand As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, " &
                                                                                              "TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, " &
                                                                                              "DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF " &
                                                                                       "FROM FicheDescriptive " &
                                                                                       "WHERE ObjetID = :ObjetID",
                                                                                     Me.DataSourceConnection)

        ' Command creation, transaction binding and parameter setup happen before the Try, so an
        ' exception in these steps reaches the caller as is, neither logged nor wrapped.
        Me.Session.BindToTransaction(selectCommand)

        ' Add the appropriate parameter
        OracleCommon.AddParamToCommand(selectCommand, "ObjetID", OracleDbType.Int64, id)

        Try
            ' Execute the command
            dataReader = selectCommand.ExecuteReader(CommandBehavior.SingleRow)

            ' Read returning False means no row has this ObjetID; that case raises
            ' RecordInexistantException, which the first Catch passes on unchanged.
            If dataReader.Read Then
                ' The record has been found so return it
                Return CreateFicheDescriptiveObjectFromDataReader(dataReader)
            Else
                ' There is no such record
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la fiche descriptive ID #" & id)
            End If
        Catch enfEx As RecordInexistantException
            ' Rethrown as is so callers can tell "not found" apart from a data-access failure;
            ' without this Catch the general handler below would wrap it into a DALException.
            Throw
            ' Hide other exceptions behind a data access exception
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            ' The original exception is kept as InnerException, while the message combines
            ' ERRORMESSAGE, the method name and the inner message.
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader stays Nothing when ExecuteReader itself fails, hence the check; an
            ' already closed reader is neither closed nor disposed again here.
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                ' Close the data reader
                dataReader.Close()
                dataReader.Dispose()
            End If

            ' The command is disposed on every path through the Try, including after a Return or
            ' Throw inside it.
            If selectCommand IsNot Nothing Then
                ' Dispose the select command
                selectCommand.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds the sheet whose owner is the given ObjetIDProprietaire; if none matches, the result
    ''' stays Nothing and no exception is raised.
    ''' </summary>
    Public Function GetByObjetProprietaire(ByVal id As Long) As FicheDescriptive Implements IFicheDescriptiveDAL.GetByObjetProprietaire
        Dim dataReader As OracleDataReader = Nothing
        Dim objFicheDescriptive As FicheDescriptive = Nothing

        ' Create the select command
        Dim selectCommand As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT ObjetID, ObjetIDProprietaire, Type, DateDuDocument, NomFichier, " &
                                                                                   "TypeContenu, From_, SentTo, CopyTo, BlindCopyTo, Subject, Message, " &
                                                                                   "DeliveredDate, TypeEmail, BodyRTFID, UniqueFileNameBodyRTF " &
                                                                            "FROM FicheDescriptive " &
                                                                            "WHERE ObjetIDProprietaire = :ObjetIDProprietaire",
                                                                          Me.DataSourceConnection)

        Me.Session.BindToTransaction(selectCommand)

        ' Add the appropriate parameter
        OracleCommon.AddParamToCommand(selectCommand, "ObjetIDProprietaire", OracleDbType.Int64, id)

        ' With CommandBehavior.SingleRow, only one row is read even when several sheets share the
        ' owner ID; the query has no ORDER BY, so which of them comes back is not fixed.
        Try
            ' Execute the command
            dataReader = selectCommand.ExecuteReader(CommandBehavior.SingleRow)

            If dataReader.Read Then
                ' The record has been found so return it
                objFicheDescriptive = CreateFicheDescriptiveObjectFromDataReader(dataReader)
            End If
        Catch ex As Exception
            ' Unlike Get, this method has no separate not-found exception, so every exception
            ' caught here is logged and wrapped.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetByObjetProprietaire'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetByObjetProprietaire") & ex.Message, ex)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                ' Close the data reader
                dataReader.Close()
                dataReader.Dispose()
            End If

            If selectCommand IsNot Nothing Then
                ' Dispose the select command
                selectCommand.Dispose()
            End If
        End Try

        Return objFicheDescriptive
    End Function

    ''' <summary>
    ''' Inserts when entity.ID is 0 and updates otherwise, writing the Objet base record before the
    ''' FicheDescriptive row so that both sit in one transaction, and returns the same instance it
    ''' was given.
    ''' </summary>
    Public Function Save(ByVal entity As FicheDescriptive) As FicheDescriptive Implements IFicheDescriptiveDAL.Save
        Dim isNewTransaction As Boolean

        Dim command As OracleCommand = Nothing

        ' Transaction ownership: isNewTransaction starts False and becomes True only when this
        ' call opens the transaction, so a caller's transaction is neither committed nor rolled
        ' back here.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' A transaction is not in progress so we must start one
            isNewTransaction = True

            ' Start a transaction (and connection if necessary)
            Me.Session.BeginTransaction()
        End If

        Try
            With entity
                ' An ID of 0 marks an object that has never been saved; any other value is treated
                ' as an existing row to update.
                If (.ID = 0) Then
                    ' This is a new object 
                    ' Save the base class first
                    SaveObjet(entity)

                    ' Create the insert command
                    command = OracleCommon.CreateOracleTextCommand(SQL_INSERT, Me.DataSourceConnection)

                    ' Bind the command to the transaction before executing
                    Me.Session.BindToTransaction(command)

                    ' Add the appropriate parameters
                    OracleCommon.AddParamToCommand(command, "ObjetID", OracleDbType.Int64, .ID)

                    OracleCommon.AddParamToCommand(command, "ObjetIDProprietaire", OracleDbType.Int64, entity.IDObjetProperietaire)

                    OracleCommon.AddParamToCommand(command, "Type", OracleDbType.Int32, entity.FicheDescriptiveType)

                    ' A Date compared to Nothing tests for the default Date value (Date.MinValue),
                    ' which is stored as NULL rather than as that date.
                    If .DateDuDocument = Nothing Then
                        OracleCommon.AddParamToCommand(command, "DateDuDocument", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "DateDuDocument", OracleDbType.Date, .DateDuDocument)
                    End If

                    ' Empty strings and Nothing are both stored as NULL. On reading, a NULL column
                    ' leaves the property untouched, so a value saved as "" does not come back as
                    ' "".
                    If String.IsNullOrEmpty(entity.NomFichier) Then
                        OracleCommon.AddParamToCommand(command, "NomFichier", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "NomFichier", OracleDbType.Varchar2, entity.NomFichier)
                    End If

                    If String.IsNullOrEmpty(entity.TypeContenu) Then
                        OracleCommon.AddParamToCommand(command, "TypeContenu", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "TypeContenu", OracleDbType.Varchar2, entity.TypeContenu)
                    End If

                    If String.IsNullOrEmpty(entity.From) Then
                        OracleCommon.AddParamToCommand(command, "From_", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "From_", OracleDbType.Varchar2, entity.From)
                    End If

                    If String.IsNullOrEmpty(entity.SentTo) Then
                        OracleCommon.AddParamToCommand(command, "SentTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "SentTo", OracleDbType.Varchar2, entity.SentTo)
                    End If

                    If String.IsNullOrEmpty(entity.CopyTo) Then
                        OracleCommon.AddParamToCommand(command, "CopyTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "CopyTo", OracleDbType.Varchar2, entity.CopyTo)
                    End If

                    If String.IsNullOrEmpty(entity.BlindCopyTo) Then
                        OracleCommon.AddParamToCommand(command, "BlindCopyTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "BlindCopyTo", OracleDbType.Varchar2, entity.BlindCopyTo)
                    End If

                    If String.IsNullOrEmpty(entity.Subject) Then
                        OracleCommon.AddParamToCommand(command, "Subject", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "Subject", OracleDbType.Varchar2, entity.Subject)
                    End If

                    If String.IsNullOrEmpty(entity.Message) Then
                        OracleCommon.AddParamToCommand(command, "Message", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "Message", OracleDbType.Varchar2, entity.Message)
                    End If

                    If entity.DeliveredDate = Nothing Then
                        OracleCommon.AddParamToCommand(command, "DeliveredDate", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "DeliveredDate", OracleDbType.Date, entity.DeliveredDate)
                    End If

                    ' TypeEmail is stored only for Courriel sheets; for any other type the column
                    ' is written as NULL, whatever value the entity holds.
                    If entity.FicheDescriptiveType <> FicheDescriptive.FicheDescriptiveTypes.Courriel Then
                        OracleCommon.AddParamToCommand(command, "TypeEmail", OracleDbType.Int16, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "TypeEmail", OracleDbType.Int16, entity.TypeEmail)
                    End If

                    ' An IdBodyRTF of 0 means no RTF body and is written as NULL; reading NULL
                    ' back leaves IdBodyRTF at its default.
                    If entity.IdBodyRTF = 0 Then
                        OracleCommon.AddParamToCommand(command, "BodyRTFID", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "BodyRTFID", OracleDbType.Int64, entity.IdBodyRTF)
                    End If

                    If String.IsNullOrEmpty(entity.UniqueFileNameBodyRTF) Then
                        OracleCommon.AddParamToCommand(command, "UniqueFileNameBodyRTF", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "UniqueFileNameBodyRTF", OracleDbType.Varchar2, entity.UniqueFileNameBodyRTF)
                    End If

                Else
                    ' This is an existing object so update it
                    UpdateObjet(entity, True, True)

                    ' Create the update command
                    command = OracleCommon.CreateOracleTextCommand(SQL_UPDATE, Me.DataSourceConnection)

                    ' Bind the command to the transaction before executing
                    Me.Session.BindToTransaction(command)

                    ' Add the appropriate parameters
                    OracleCommon.AddParamToCommand(command, "ObjetIDProprietaire", OracleDbType.Int64, .IDObjetProperietaire)

                    OracleCommon.AddParamToCommand(command, "Type", OracleDbType.Int32, .FicheDescriptiveType)

                    If .DateDuDocument = Nothing Then
                        OracleCommon.AddParamToCommand(command, "DateDuDocument", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "DateDuDocument", OracleDbType.Date, .DateDuDocument)
                    End If

                    If String.IsNullOrEmpty(entity.NomFichier) Then
                        OracleCommon.AddParamToCommand(command, "NomFichier", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "NomFichier", OracleDbType.Varchar2, entity.NomFichier)
                    End If

                    If String.IsNullOrEmpty(entity.TypeContenu) Then
                        OracleCommon.AddParamToCommand(command, "TypeContenu", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "TypeContenu", OracleDbType.Varchar2, entity.TypeContenu)
                    End If

                    If String.IsNullOrEmpty(entity.From) Then
                        OracleCommon.AddParamToCommand(command, "From_", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "From_", OracleDbType.Varchar2, entity.From)
                    End If

                    If String.IsNullOrEmpty(entity.SentTo) Then
                        OracleCommon.AddParamToCommand(command, "SentTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "SentTo", OracleDbType.Varchar2, entity.SentTo)
                    End If

                    If String.IsNullOrEmpty(entity.CopyTo) Then
                        OracleCommon.AddParamToCommand(command, "CopyTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "CopyTo", OracleDbType.Varchar2, entity.CopyTo)
                    End If

                    If String.IsNullOrEmpty(entity.BlindCopyTo) Then
                        OracleCommon.AddParamToCommand(command, "BlindCopyTo", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "BlindCopyTo", OracleDbType.Varchar2, entity.BlindCopyTo)
                    End If

                    If String.IsNullOrEmpty(entity.Subject) Then
                        OracleCommon.AddParamToCommand(command, "Subject", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "Subject", OracleDbType.Varchar2, entity.Subject)
                    End If

                    If String.IsNullOrEmpty(entity.Message) Then
                        OracleCommon.AddParamToCommand(command, "Message", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "Message", OracleDbType.Varchar2, entity.Message)
                    End If

                    If entity.DeliveredDate = Nothing Then
                        OracleCommon.AddParamToCommand(command, "DeliveredDate", OracleDbType.Date, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "DeliveredDate", OracleDbType.Date, entity.DeliveredDate)
                    End If

                    If entity.FicheDescriptiveType <> FicheDescriptive.FicheDescriptiveTypes.Courriel Then
                        OracleCommon.AddParamToCommand(command, "TypeEmail", OracleDbType.Int16, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "TypeEmail", OracleDbType.Int16, entity.TypeEmail)
                    End If

                    If entity.IdBodyRTF = 0 Then
                        OracleCommon.AddParamToCommand(command, "BodyRTFID", OracleDbType.Int64, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "BodyRTFID", OracleDbType.Int64, entity.IdBodyRTF)
                    End If

                    If String.IsNullOrEmpty(entity.UniqueFileNameBodyRTF) Then
                        OracleCommon.AddParamToCommand(command, "UniqueFileNameBodyRTF", OracleDbType.Varchar2, DBNull.Value)
                    Else
                        OracleCommon.AddParamToCommand(command, "UniqueFileNameBodyRTF", OracleDbType.Varchar2, entity.UniqueFileNameBodyRTF)
                    End If

                    ' Added last to match the position of :ObjetID in SQL_UPDATE's WHERE clause;
                    ' moving it up could misbind values if parameters are matched by position.
                    OracleCommon.AddParamToCommand(command, "ObjetID", OracleDbType.Int64, .ID)

                End If
            End With

            ' Execute the command
            command.ExecuteNonQuery()

            ' Commits only a transaction this call opened; otherwise the work stays pending in the
            ' caller's transaction.
            If isNewTransaction Then
                ' Commit the transaction
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rollback the transaction
            If isNewTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            ' The command stays Nothing if the failure happened before it was created, so it is
            ' disposed only when it exists.
            If command IsNot Nothing Then
                ' Dispose the command
                command.Dispose()
            End If
        End Try

        ' Return the newly inserted/updated object
        Return entity
    End Function

    ''' <summary>
    ''' Deletes only through the inherited DeleteObjet and opens no transaction itself, so it runs
    ''' in whatever transaction state the session has.
    ''' </summary>
    Public Sub DeleteFicheDescriptive(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.DeleteFicheDescriptive
        Try
            ' Supprimer en table Objet
            DeleteObjet(obj)
        Catch DMEx As DALException
            ' A DALException from DeleteObjet passes through unchanged so it is not wrapped twice;
            ' any other exception is logged and wrapped.
            Throw
            ' Hide other exceptions behind a data access exception
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteFicheDescriptive'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFicheDescriptive") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the sheet for good by deleting one ObjetRef link and then the Objet record, both
    ''' inside one transaction that this method owns only when none was open.
    ''' </summary>
    Public Sub DeleteFicheDescriptivePermanently(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.DeleteFicheDescriptivePermanently
        Dim isNewTransaction As Boolean

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' A transaction is not in progress so we must start one
            isNewTransaction = True

            ' Start a transaction (and connection if necessary)
            Me.Session.BeginTransaction()
        End If

        Try
            ' delete objetref table
            Dim objRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)

            ' Only the first ObjetRef in the list is deleted; any further entries remain.
            If objRefList IsNot Nothing And objRefList.Count > 0 Then
                Dim firstObjetRef As ObjetRef = objRefList(0)
                If firstObjetRef IsNot Nothing Then
                    firstObjetRef.Delete(Me.Session)
                End If
            End If


            ' Supprimer aussi de la table objet
            DeleteObjetPermanently(obj)

            If isNewTransaction Then
                ' Commit the transaction
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Rollback the transaction
            If isNewTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteFicheDescriptivePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFicheDescriptivePermanently") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores through the inherited RestoreObjet without opening a transaction; unlike
    ''' DeleteFicheDescriptive, it wraps every exception, including a DALException, into a new
    ''' DALException.
    ''' </summary>
    Public Sub RestoreFicheDescriptive(ByVal obj As GEDObjet) Implements IFicheDescriptiveDAL.RestoreFicheDescriptive
        Try
            ' Restorer en table Objet
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreFicheDescriptive'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreFicheDescriptive") & ex.Message, ex)
        End Try
    End Sub

#Region "IFicheDescriptiveDAL"

    ''' <summary>
    ''' Get the specified FicheDescriptive.
    ''' </summary>
    ''' <param name="id">The ID of the FicheDescriptive to fetch.</param>
    ''' <param name="loadAllChild">Load all FicheDescriptive's associated objects.</param>
    Public Function [Get](id As Long, loadAllChild As Boolean) As FicheDescriptive Implements IFicheDescriptiveDAL.Get
        ' Thrown directly, outside any Try, so callers receive NotSupportedException rather than
        ' DALException and nothing is logged; the single-argument Get is the working lookup.
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' This method loads all "FicheDescriptive" for a "convention" and returns
    ''' them in a SortableBindingList.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        ' No convention-based listing exists in this class; every GetAll overload fails with
        ' NotSupportedException.
        Throw New NotSupportedException()
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException()
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException()
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of FicheDescriptive) Implements IFicheDescriptiveDAL.GetAll
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Deletion by ID is not offered; removal goes through DeleteFicheDescriptive or
    ''' DeleteFicheDescriptivePermanently, which take a GEDObjet.
    ''' </summary>
    Public Function Delete(id As Long) As Boolean Implements IFicheDescriptiveDAL.Delete
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Builds a FicheDescriptive from the reader's current row; the caller must already have called
    ''' Read and must still own the open reader.
    ''' </summary>
    Private Function CreateFicheDescriptiveObjectFromDataReader(ByRef objReader As OracleDataReader) As FicheDescriptive
        ' Create a new object
        Dim tmpFicheDescriptive As New FicheDescriptive

        With objReader
            ' ObjetID and ObjetIDProprietaire are read without a null check, so every row must
            ' carry both; GetInt64 throws on a NULL.
            tmpFicheDescriptive.ID = .GetInt64(.GetOrdinal("ObjetID"))

            tmpFicheDescriptive.IDObjetProperietaire = .GetInt64(.GetOrdinal("ObjetIDProprietaire"))

            If Not (.IsDBNull(.GetOrdinal("Type"))) Then
                ' The NUMBER column comes back as Decimal and is narrowed with Convert.ToInt32
                ' before the enum cast; a value outside Int32 range raises OverflowException,
                ' which the calling method wraps.
                tmpFicheDescriptive.FicheDescriptiveType = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("Type"))), FicheDescriptive.FicheDescriptiveTypes)
            End If

            If Not (.IsDBNull(.GetOrdinal("DateDuDocument"))) Then
                tmpFicheDescriptive.DateDuDocument = .GetDateTime(.GetOrdinal("DateDuDocument"))
            End If

            If Not .IsDBNull(.GetOrdinal("NomFichier")) Then
                ' Each text column passes through BaseDAL.EncodeString before it reaches the
                ' property; a NULL column skips the assignment, leaving the property as the new
                ' object set it.
                tmpFicheDescriptive.NomFichier = BaseDAL.EncodeString(.GetString(.GetOrdinal("NomFichier")))
            End If

            If Not .IsDBNull(.GetOrdinal("TypeContenu")) Then
                tmpFicheDescriptive.TypeContenu = BaseDAL.EncodeString(.GetString(.GetOrdinal("TypeContenu")))
            End If

            If Not (.IsDBNull(.GetOrdinal("From_"))) Then
                tmpFicheDescriptive.From = BaseDAL.EncodeString(.GetString(.GetOrdinal("From_")))
            End If

            If Not (.IsDBNull(.GetOrdinal("SentTo"))) Then
                tmpFicheDescriptive.SentTo = BaseDAL.EncodeString(.GetString(.GetOrdinal("SentTo")))
            End If

            If Not (.IsDBNull(.GetOrdinal("CopyTo"))) Then
                tmpFicheDescriptive.CopyTo = (BaseDAL.EncodeString(.GetString(.GetOrdinal("CopyTo"))))
            End If

            If Not (.IsDBNull(.GetOrdinal("BlindCopyTo"))) Then
                tmpFicheDescriptive.BlindCopyTo = BaseDAL.EncodeString(.GetString(.GetOrdinal("BlindCopyTo")))
            End If

            If Not .IsDBNull(.GetOrdinal("Subject")) Then
                tmpFicheDescriptive.Subject = BaseDAL.EncodeString(.GetString(.GetOrdinal("Subject")))
            End If

            If Not .IsDBNull(.GetOrdinal("Message")) Then
                tmpFicheDescriptive.Message = BaseDAL.EncodeString(.GetString(.GetOrdinal("Message")))
            End If

            If Not (.IsDBNull(.GetOrdinal("DeliveredDate"))) Then
                tmpFicheDescriptive.DeliveredDate = .GetDateTime(.GetOrdinal("DeliveredDate"))
            End If

            If Not (.IsDBNull(.GetOrdinal("TypeEmail"))) Then
                ' Read back the same way as Type, from Decimal to Int32 and then to
                ' Email.EMAILTYPE; Save leaves it NULL for any sheet that is not Courriel, so such
                ' sheets keep their default TypeEmail.
                tmpFicheDescriptive.TypeEmail = CType(Convert.ToInt32(.GetDecimal(.GetOrdinal("TypeEmail"))), Email.EMAILTYPE)
            End If

            If Not (.IsDBNull(.GetOrdinal("BodyRTFID"))) Then
                tmpFicheDescriptive.IdBodyRTF = .GetInt64(.GetOrdinal("BodyRTFID"))
            End If

            If Not (.IsDBNull(.GetOrdinal("UniqueFileNameBodyRTF"))) Then
                tmpFicheDescriptive.UniqueFileNameBodyRTF = BaseDAL.EncodeString(.GetString(.GetOrdinal("UniqueFileNameBodyRTF")))
            End If
        End With

        ' Set the base properties
        FetchObjet(tmpFicheDescriptive)

        ' Return the newly created object
        Return tmpFicheDescriptive
    End Function

#End Region

#End Region

End Class
