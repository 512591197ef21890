' Reads and writes rows of EVDAVEL_EXTRACTION_DATES as EVDAVEL_ExtractionDates objects through the
' connection held by the inherited Session. Get and GetAll run the same unfiltered SQL_SELECT and
' map only the first row read, via CreateMyInfosFromDataReader. Save inserts when Id is 0, taking
' the new identity back through an output parameter, and otherwise updates by Id. Every command
' built here is bound to the session's current transaction. Save opens, commits or rolls back a
' transaction itself only when the session had none on entry. Failures are logged and rethrown as
' DALException, with the original as inner exception.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.SerializationManager
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


''' <summary>
''' Reads and saves the single EVDAVEL_EXTRACTION_DATES row that holds the last export date and
''' time for each kind of data, using the connection and transaction of the inherited session.
''' </summary>
Public Class MssqlEVDAVEL_ExtractionDatesDAL
    Inherits BaseDAL
    Implements IMEES_ExtractionDatesDAL

#Region "Constante"
    'Classe exception
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    'Requetes SQL
    Private Const SQL_INSERT As String = _
             "INSERT INTO EVDAVEL_EXTRACTION_DATES (DATE_HRE_UNITE_ADMIN, DATE_HRE_INDIVIDU, DATE_HRE_INDIVIDU_UNITE_ADMIN, DATE_HRE_INDIVIDU_FONCTION, DATE_HRE_DOSSIER, DATE_HRE_DOCUMENT, DATE_HRE_TACHE) " & _
             "VALUES (@date_hre_unite_admin, @date_hre_individu, @date_hre_individu_unite_admin, @date_hre_individu_fonction, @date_hre_dossier, @date_hre_document, @date_hre_tache) " & _
             "SET  @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' Parameters are matched by name, so Save can add "id" after the seven date parameters even
    ''' though it appears last in the statement.
    ''' </summary>
    Private Const SQL_UPDATE As String = _
            "UPDATE EVDAVEL_EXTRACTION_DATES SET DATE_HRE_UNITE_ADMIN=@date_hre_unite_admin, " & _
            "DATE_HRE_INDIVIDU=@date_hre_individu, " & _
            "DATE_HRE_INDIVIDU_UNITE_ADMIN=@date_hre_individu_unite_admin, " & _
            "DATE_HRE_INDIVIDU_FONCTION=@date_hre_individu_fonction, " & _
            "DATE_HRE_DOSSIER=@date_hre_dossier, " & _
            "DATE_HRE_DOCUMENT=@date_hre_document, " & _
            "DATE_HRE_TACHE=@date_hre_tache WHERE Id=@id "

    ''' <summary>
    ''' There is no WHERE or ORDER BY, so the server decides which row comes first. The column order
    ''' here is the one CreateMyInfosFromDataReader reads by ordinal: 0 is ID, and 1 to 7 are the
    ''' dates.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT ID, " & _
                                         "DATE_HRE_UNITE_ADMIN, " & _
                                         "DATE_HRE_INDIVIDU, " & _
                                         "DATE_HRE_INDIVIDU_UNITE_ADMIN, " & _
                                         "DATE_HRE_INDIVIDU_FONCTION, " & _
                                         "DATE_HRE_DOSSIER, " & _
                                         "DATE_HRE_DOCUMENT, " & _
                                         "DATE_HRE_TACHE " & _
                                         "FROM EVDAVEL_EXTRACTION_DATES"
#End Region

#Region "Membres Privés"
    'instance du logger
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "Propriétés privées"

    ''' <summary>
    ''' CType throws InvalidCastException when the session holds a connection that is not a
    ''' SqlConnection. Each caller reaches this inside its Try, so the error comes out wrapped in
    ''' DALException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Méthodes privées"

#Region "Créer une instance de type Exemple à partir d'un DataReader"

    ''' <summary>
    ''' Maps the reader's current row by ordinal, so it must be called after a successful Read and
    ''' must stay in step with the column list of SQL_SELECT. The reader is only read, never
    ''' reassigned, despite ByRef.
    ''' </summary>
    Private Function CreateMyInfosFromDataReader(ByRef objReader As SqlDataReader) As EVDAVEL_ExtractionDates
        Dim myInfos As New EVDAVEL_ExtractionDates
        With objReader
            ' ID has no DBNull check and is read with GetInt64, so the column must be a non-null
            ' bigint or this call throws.
            myInfos.Id = .GetInt64(0)
            ' A NULL date column is skipped, which leaves the property as the freshly created
            ' instance has it.
            If Not .IsDBNull(1) Then myInfos.Date_Hre_Unite_Admin = .GetDateTime(1)
            If Not .IsDBNull(2) Then myInfos.Date_Hre_Individu = .GetDateTime(2)
            If Not .IsDBNull(3) Then myInfos.Date_Hre_Individu_Unite_Admin = .GetDateTime(3)
            If Not .IsDBNull(4) Then myInfos.Date_Hre_Individu_Fonction = .GetDateTime(4)
            If Not .IsDBNull(5) Then myInfos.Date_Hre_Dossier = .GetDateTime(5)
            If Not .IsDBNull(6) Then myInfos.Date_Hre_Document = .GetDateTime(6)
            If Not .IsDBNull(7) Then myInfos.Date_Hre_Tache = .GetDateTime(7)
        End With
        Return myInfos
    End Function

#End Region

#End Region

#Region "Constructeur"

#Region "New"
#End Region

#End Region

#Region "Methodes publiques"

#Region "Supprimer une instance de type Exemple"

    Public Function Delete(ByVal id As Long) As Boolean Implements IMEES_ExtractionDatesDAL.Delete
        Throw New NotImplementedException
    End Function
#End Region

#Region "Récupérer une instance de type Exemple à partir de son ID"

    ''' <summary>
    ''' Builds its result from the first row of the unfiltered select; the id argument does not
    ''' enter the query.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As EVDAVEL_ExtractionDates Implements IMEES_ExtractionDatesDAL.Get
        Dim myInfos As New EVDAVEL_ExtractionDates
        Dim dataReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)
            dataReader = cmd.ExecuteReader

            ' Only one Read is done. With an empty table the instance created above is returned
            ' unchanged, with whatever Id a new instance carries.
            If dataReader.Read Then
                myInfos = CreateMyInfosFromDataReader(dataReader)
            End If
        Catch recordEx As RecordInexistantException
            ' Rethrown as is, without logging or wrapping.
            Throw
        Catch exc As DALException
            ' A DALException is logged but rethrown unchanged, so it is not wrapped a second time.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", exc)
            Throw
        Catch e As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", e)
            ' The message is ERRORMESSAGE with "[Get]" in place of {0}, followed by the original
            ' message; the original is kept as inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & e.Message, e)
        Finally
            ' The reader is closed before the command is disposed. Both run on success and on
            ' failure, so the session's connection is left free for the next command.
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return myInfos
    End Function

    ''' <summary>
    ''' loadAllChild has no effect; the result is the same as Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As EVDAVEL_ExtractionDates Implements IMEES_ExtractionDatesDAL.Get
        Return [Get](id)
    End Function
#End Region

#Region "Récupérer toutes les instances"

    ''' <summary>
    ''' All three shorter GetAll overloads land in the three-argument version with both search
    ''' strings set to Nothing.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of EVDAVEL_ExtractionDates) Implements IMEES_ExtractionDatesDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of EVDAVEL_ExtractionDates) Implements IMEES_ExtractionDatesDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function


    ''' <summary>
    ''' The search strings and idConvention are not used by the query. The list holds at most one
    ''' item, because only the first row is read.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of EVDAVEL_ExtractionDates) Implements IMEES_ExtractionDatesDAL.GetAll
        Dim lst As New SortableBindingList(Of EVDAVEL_ExtractionDates)
        Dim dataReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)
            dataReader = cmd.ExecuteReader
            If dataReader.Read Then
                lst.Add(CreateMyInfosFromDataReader(dataReader))
            End If
        Catch e As Exception
            ' Unlike Get, any exception here, a DALException included, is wrapped in a new
            ' DALException.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & e.Message, e)
        Finally
            If dataReader IsNot Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
        Return lst
    End Function


    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of EVDAVEL_ExtractionDates) Implements IMEES_ExtractionDatesDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

#End Region

#Region "Sauvegarder une instance de type Exemple"

    ''' <summary>
    ''' Inserts when Id is 0 and updates the row with that Id otherwise. The same instance is
    ''' returned, with its Id filled in after an insert.
    ''' </summary>
    Public Function Save(ByVal myInfos As EVDAVEL_ExtractionDates) As EVDAVEL_ExtractionDates Implements IMEES_ExtractionDatesDAL.Save
        Dim controlBeginTrans As Boolean
        Dim cmd As SqlCommand = Nothing

        ' The transaction belongs to this call only if the session had none on entry. If a caller
        ' had already begun one, this method neither commits nor rolls it back and leaves that to
        ' the caller.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            controlBeginTrans = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            With myInfos
                ' Id 0 marks an object that has not been saved yet. Any other value, negative ones
                ' included, takes the update path.
                If (.Id = 0) Then
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    MyBase.Session.BindToTransaction(cmd)
                    ' "Not x IsNot Nothing" reads as "x Is Nothing": a missing date is sent as
                    ' DBNull, otherwise the value is passed. The same pattern repeats for all
                    ' seven dates on both paths.
                    If Not .Date_Hre_Unite_Admin IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_unite_admin", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_unite_admin", SqlDbType.DateTime, .Date_Hre_Unite_Admin)
                    End If
                    If Not .Date_Hre_Individu IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu", SqlDbType.DateTime, .Date_Hre_Individu)
                    End If
                    If Not .Date_Hre_Individu_Unite_Admin IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_unite_admin", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_unite_admin", SqlDbType.DateTime, .Date_Hre_Individu_Unite_Admin)
                    End If
                    If Not .Date_Hre_Individu_Fonction IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_fonction", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_fonction", SqlDbType.DateTime, .Date_Hre_Individu_Fonction)
                    End If
                    If Not .Date_Hre_Dossier IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_dossier", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_dossier", SqlDbType.DateTime, .Date_Hre_Dossier)
                    End If
                    If Not .Date_Hre_Document IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_document", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_document", SqlDbType.DateTime, .Date_Hre_Document)
                    End If
                    If Not .Date_Hre_Tache IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_tache", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_tache", SqlDbType.DateTime, .Date_Hre_Tache)
                    End If


                    ' The INSERT batch ends with SET @Id = SCOPE_IDENTITY(), which writes the
                    ' identity created by this insert in this scope into this output parameter.
                    ' Example: an instance with Id 0 and only Date_Hre_Tache set sends six DBNulls
                    ' and one date; if the server assigns identity 5, ParamID.Value is 5.
                    Dim ParamID As New SqlParameter("@Id", SqlDbType.BigInt)
                    ParamID.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(ParamID)

                    cmd.ExecuteNonQuery()

                    ' Continuing the example, the instance's Id becomes 5, so a later Save of the
                    ' same object takes the update path.
                    .Id = CLng(ParamID.Value)
                Else
                    ' If no row has this Id, ExecuteNonQuery affects zero rows. That count is not
                    ' checked, so the call still ends normally.
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    MyBase.Session.BindToTransaction(cmd)
                    If Not .Date_Hre_Unite_Admin IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_unite_admin", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_unite_admin", SqlDbType.DateTime, .Date_Hre_Unite_Admin)
                    End If
                    If Not .Date_Hre_Individu IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu", SqlDbType.DateTime, .Date_Hre_Individu)
                    End If
                    If Not .Date_Hre_Individu_Unite_Admin IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_unite_admin", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_unite_admin", SqlDbType.DateTime, .Date_Hre_Individu_Unite_Admin)
                    End If
                    If Not .Date_Hre_Individu_Fonction IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_fonction", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_individu_fonction", SqlDbType.DateTime, .Date_Hre_Individu_Fonction)
                    End If
                    If Not .Date_Hre_Dossier IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_dossier", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_dossier", SqlDbType.DateTime, .Date_Hre_Dossier)
                    End If
                    If Not .Date_Hre_Document IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_document", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_document", SqlDbType.DateTime, .Date_Hre_Document)
                    End If
                    If Not .Date_Hre_Tache IsNot Nothing Then
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_tache", SqlDbType.DateTime, System.DBNull.Value)
                    Else
                        MssqlCommun.AddParamToCommand(cmd, "date_hre_tache", SqlDbType.DateTime, .Date_Hre_Tache)
                    End If
                    ' Added after the date parameters; the statement's WHERE Id=@id picks this
                    ' value up by name.
                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
                    cmd.ExecuteNonQuery()

                End If
            End With
            ' Committed only when this call began the transaction.
            If controlBeginTrans Then
                MyBase.Session.CommitTransaction()
            End If
        Catch e As Exception
            If controlBeginTrans Then
                ' Rolling back only an owned transaction leaves a caller's outer transaction open
                ' for the caller to handle. The exception below still propagates either way.
                MyBase.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", e)
            ' Any failure, whether from building a command, executing it or committing, comes out
            ' as a DALException whose message names "Save".
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & e.Message, e)
        Finally
            ' Disposed on every exit path. Only the command is disposed; the connection stays with
            ' the session.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        ' Returns the same object that was passed in, not a copy re-read from the database.
        Return myInfos
    End Function

#End Region

#End Region

End Class
