' Reads and writes convention rows in the SQL Server Convention table through the session's
' connection and transaction. Both fetch methods run the shared SELECT and turn each row into a
' Convention with CreateConventionObjectFromDataReader, which also calls FetchObjet to load the
' base object part. Save and Update write the base object first (SaveObjet or UpdateObjet), then
' the convention row, in one transaction; if no transaction is open the method opens, commits or
' rolls back its own, otherwise the caller's transaction is left to the caller. Delete hands the
' work to a stored procedure. Errors are logged and rethrown as DALException wrapping the
' original, except a missing record in FetchConvention.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun


Public Class MssqlConventionDAL
    Inherits MssqlObjetDAL

    Implements Ged.DAL.IConventionDAL

    ''' <summary>
    ''' The {0} slot takes the method name, and each caller appends the underlying exception message
    ''' after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Column order is a contract: CreateConventionObjectFromDataReader reads by ordinal 0 to 9, so
    ''' reordering or inserting a column here shifts every field. Callers append their own WHERE or
    ''' ORDER BY, so no clause may end this string.
    ''' </summary>
    Private Const SQLFETCHCONVENTION As String = "SELECT objetID, maxversion, code, dossierid, conserverHistConsultation, delaisuppr, typedelaisuppr, imagelogo, manageDuplicate, allownorulefolderaddin FROM Convention"
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            ' CType throws InvalidCastException if the session's connection is not a
            ' SqlConnection.
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property


#Region "Méthodes publiques"


    '**********************************************************************
    ' Procedure	:	FetchConvention
    ' Description	:	charge une Convention via son objet ID
    '**********************************************************************
    Public Function FetchConvention(ByVal conventionID As Int64) As Ged.Convention Implements Ged.DAL.IConventionDAL.FetchConvention

        Dim objConvention As New Ged.Convention
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        ' The command is built before the Try, so a failure here is neither logged nor wrapped in
        ' DALException.
        objCommand = CreateMssqlTextCommand(SQLFETCHCONVENTION & " WHERE objetID = @dataId", DataSourceConnection)
        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command is enlisted in it, so every command here is bound to the session
        ' before execution.
        Session.BindToTransaction(objCommand)
        AddParamToCommand(objCommand, "dataId", SqlDbType.BigInt, conventionID)

        Try

            ' SingleRow reads at most one row, so if several rows shared the ID only the first
            ' would be mapped.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)

            If objReader.Read() Then
                objConvention = CreateConventionObjectFromDataReader(objReader)
            Else
                ' An unknown ID throws instead of returning an empty Convention.
                Throw New Commun.DAL.RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & conventionID)
            End If

        Catch ex As Commun.DAL.RecordInexistantException
            ' Rethrown unchanged so callers can tell "not found" apart from a data-source failure,
            ' which arrives as DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture de la convention ID #" & conventionID)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchConvention") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return objConvention
    End Function

    '**********************************************************************
    ' Procedure	:	FetchConventionList
    ' Description	:	 Récupère la liste des conventions
    '**********************************************************************
    Public Function FetchConventionList() As Ged.ConventionsList Implements Ged.DAL.IConventionDAL.FetchConventionList
        Dim conventions As New Ged.ConventionsList
        Dim currentConvention As New Ged.ConventionsList
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As New SqlCommand
        Try
            ' Sorted by code; an empty table yields an empty list rather than an exception.
            objCommand = CreateMssqlTextCommand(SQLFETCHCONVENTION & " ORDER BY CODE", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            objReader = objCommand.ExecuteReader
            While objReader.Read
                conventions.Add(CreateConventionObjectFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchConventionList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchConventionList") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try

        Return conventions
     End Function

    '**********************************************************************
    ' Procedure	:	SaveConvention
    ' Description	:	sauvegarde la convention
    '**********************************************************************
    Public Function SaveConvention(ByVal newConvention As Convention) As Ged.Convention Implements Ged.DAL.IConventionDAL.SaveConvention
        Dim objCommand As SqlCommand = Nothing
        Dim Commande As String
        Dim isRoot As Boolean
        Commande = "INSERT INTO convention (objetid, maxversion, code, dossierid, conserverhistconsultation, delaisuppr, typedelaisuppr,imagelogo,manageduplicate,allownorulefolderaddin) " &
                   "VALUES (@DataId, @MaxVersion, @Code, @dossierid, @conserverhistconsultation, @delaisuppr, @typedelaisuppr,@imagelogo,@manageduplicate,@allownorulefolderaddin)"
        'Attaque de la gestion de la transaction
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            ' isRoot marks that this call opened the transaction and therefore alone commits or
            ' rolls it back.
            isRoot = True
            Me.Session.BeginTransaction()
        End If
        Try
            ' SaveObjet runs first and inside the Try, so newConvention.ID is read only after it
            ' has run, and a failure in either write undoes both when this call owns the
            ' transaction.
            SaveObjet(newConvention)
            objCommand = CreateMssqlTextCommand(Commande, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "dataId", SqlDbType.BigInt, newConvention.ID)
            AddParamToCommand(objCommand, "MaxVersion", SqlDbType.Int, newConvention.nbVersionMax)
            AddParamToCommand(objCommand, "Code", SqlDbType.VarChar, newConvention.Code)
            AddParamToCommand(objCommand, "dossierid", SqlDbType.BigInt, newConvention.DossierId)
            ' The flag-like fields are passed as VarChar strings, not as booleans.
            AddParamToCommand(objCommand, "conserverhistconsultation", SqlDbType.VarChar, newConvention.ConserverHistConsultation)
            AddParamToCommand(objCommand, "delaisuppr", SqlDbType.Int, newConvention.DelaiSuppr)
            AddParamToCommand(objCommand, "typedelaisuppr", SqlDbType.Int, newConvention.TypeDelaiSuppr)
            AddParamToCommand(objCommand, "imagelogo", SqlDbType.VarChar, newConvention.LogoConvention)
            AddParamToCommand(objCommand, "manageduplicate", SqlDbType.VarChar, newConvention.ManageDuplicate)
            AddParamToCommand(objCommand, "allownorulefolderaddin", SqlDbType.VarChar, newConvention.AllowNoRuleFolderAddin)
            objCommand.ExecuteNonQuery()
            'Commite le bout de transaction si on en est à la racine
            If isRoot Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            'RollBack le bout de transaction si on en est à la racine
            If isRoot Then
                ' When the transaction belongs to a caller nothing is rolled back here; the
                ' DALException propagates and the owner decides.
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveConvention'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveConvention") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' Returns the same instance that was passed in.
        Return newConvention

    End Function

    ''' <summary>
    ''' Mirrors SaveConvention with an UPDATE keyed on the ID; the affected row count is ignored, so
    ''' an ID with no row changes nothing and raises no error.
    ''' </summary>
    Public Sub UpdateConvention(ByVal objConvention As Convention) Implements Ged.DAL.IConventionDAL.UpdateConvention
        Dim objCommand As SqlCommand = Nothing
        Dim isRoot As Boolean
        Dim commandText As String = "UPDATE convention SET maxversion = @MaxVersion ,code = @Code, dossierid = @dossierid, conserverhistconsultation = @conserverhistconsultation, delaisuppr = @delaisuppr, typedelaisuppr = @typedelaisuppr, imagelogo = @imagelogo, manageDuplicate= @manageduplicate, allownorulefolderaddin=@allownorulefolderaddin WHERE objetid = @dataId"

        'Attaque de la gestion de la transaction
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isRoot = True
            Me.Session.BeginTransaction()
        End If

        ' UpdateObjet runs inside the Try, so its failure also triggers the rollback below when
        ' this call owns the transaction.
        Try
            'Mise à jour du GEDObjet
            Me.UpdateObjet(objConvention, True, True)
            objCommand = CreateMssqlTextCommand(commandText, DataSourceConnection)
            Session.BindToTransaction(objCommand)
            AddParamToCommand(objCommand, "MaxVersion", SqlDbType.Int, objConvention.nbVersionMax)
            AddParamToCommand(objCommand, "Code", SqlDbType.VarChar, objConvention.Code)
            AddParamToCommand(objCommand, "dossierid", SqlDbType.BigInt, objConvention.DossierId)
            AddParamToCommand(objCommand, "conserverhistconsultation", SqlDbType.VarChar, objConvention.ConserverHistConsultation)
            AddParamToCommand(objCommand, "delaisuppr", SqlDbType.Int, objConvention.DelaiSuppr)
            AddParamToCommand(objCommand, "typedelaisuppr", SqlDbType.Int, objConvention.TypeDelaiSuppr)
            AddParamToCommand(objCommand, "dataId", SqlDbType.BigInt, objConvention.ID)
            AddParamToCommand(objCommand, "imagelogo", SqlDbType.VarChar, objConvention.LogoConvention)
            AddParamToCommand(objCommand, "manageduplicate", SqlDbType.VarChar, objConvention.ManageDuplicate)
            AddParamToCommand(objCommand, "allownorulefolderaddin", SqlDbType.VarChar, objConvention.AllowNoRuleFolderAddin)
            objCommand.ExecuteNonQuery()
            'Commite le bout de transaction si on en est à la racine
            If isRoot Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            'RollBack le bout de transaction si on en est à la racine
            If isRoot Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateConvention'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateConvention") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletion runs entirely in the stored procedure prc_delete_convention, under the same
    ''' root/nested transaction rule as Save and Update.
    ''' </summary>
    Public Sub DeleteConvention(ByVal conventionId As Int64) Implements Ged.DAL.IConventionDAL.DeleteConvention
        Dim objCommand As SqlCommand = Nothing
        Dim isRoot As Boolean

        'Attaque de la gestion de la transaction
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isRoot = True
            Session.BeginTransaction()
        End If

        Try
            objCommand = New SqlCommand

            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "prc_delete_convention"
                ' CommandTimeout is in seconds: 3600 allows the procedure up to one hour.
                .CommandTimeout = 3600
                .Connection = DataSourceConnection
                ' The connection is assigned before the command is bound to the session
                ' transaction.
                Session.BindToTransaction(objCommand)
                AddParamToCommand(objCommand, "a_idconvention", SqlDbType.BigInt, conventionId)
            End With

            objCommand.ExecuteNonQuery()
            'Commite le bout de transaction si on en est à la racine
            If isRoot Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            'RollBack le bout de transaction si on en est à la racine
            If isRoot Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteConvention'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteConvention") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Méthodes privées"


    '**********************************************************************
    ' Procedure	:	CreateConventionObjectFromDataReader
    ' Description	:	créé une objet Convention depuis un SqlDataReader
    '**********************************************************************
    Private Function CreateConventionObjectFromDataReader(ByRef objReader As SqlDataReader) As Ged.Convention
        ' Columns are read by ordinal in SQLFETCHCONVENTION order. ID and Code have no null check,
        ' so a NULL there makes GetInt64 or GetString throw; any other NULL column leaves that
        ' property at the Convention default.
        Dim objConvention As New Ged.Convention

        With objReader
            objConvention.ID = .GetInt64(0)
            ' The numeric columns are read as decimal and converted with Convert.ToInt32, which
            ' rounds half to even (2.5 gives 2, 3.5 gives 4) and throws OverflowException beyond
            ' the Int32 range.
            If Not .IsDBNull(1) Then objConvention.nbVersionMax = Convert.ToInt32(.GetDecimal(1))
            objConvention.Code = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objConvention.DossierId = .GetInt64(3)
            If Not .IsDBNull(4) Then objConvention.ConserverHistConsultation = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objConvention.DelaiSuppr = Convert.ToInt32(.GetDecimal(5))
            If Not .IsDBNull(6) Then objConvention.TypeDelaiSuppr = Convert.ToInt32(.GetDecimal(6))
            If Not .IsDBNull(7) Then objConvention.LogoConvention = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objConvention.ManageDuplicate = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objConvention.AllowNoRuleFolderAddin = BaseDAL.EncodeString(.GetString(9))
        End With

        ' The base object part is filled after the column mapping, once for every row read,
        ' including each row of FetchConventionList.
        FetchObjet(objConvention)

        Return objConvention
    End Function

#End Region

End Class
