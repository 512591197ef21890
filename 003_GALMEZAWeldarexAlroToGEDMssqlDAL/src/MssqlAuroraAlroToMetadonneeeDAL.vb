' Reads and writes AURORA_ALROTO_METADONNEE rows over the session's SqlConnection; each method
' builds a text command, binds it through the session and wraps failures in a logged DALException.
' All three read methods share one column list and one private mapper. For each row with a
' template id above zero, the mapper fetches the ModeleMetadonnee and copies its name and, for
' some types, its size onto the record. Writes pass Obligatoire through
' MssqlCommun.GetCharFromBoolean, and reads convert it back with SetBooleanFromChar. Only
' DeleteAuroraAlroToMetadonnee manages a transaction itself, and only when the session has none
' open.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' Data access for AURORA_ALROTO_METADONNEE rows that link an item (IDLIEN) to a metadata template.
''' Every record read also gets its template's title, type and size.
''' </summary>
Public Class MssqlAuroraAlroToMetadonneeeDAL
    Inherits BaseDAL
    Implements IAuroraAlroToMetadonneeDAL

#Region " Constant(s) "

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#End Region ' Constant(s)

#Region " Sql command(s) text "

    ''' <summary>
    ''' The same column list is repeated in FetchAuroraAlroToMetadonnee and
    ''' FetchAuroraAlroToMetadonneeListByLien, and its order fixes the ordinals read in
    ''' CreateAuroraSyGEDMEtadonneeFromDataReader.
    ''' </summary>
    Private Const SQLFETCHSAURORASYGEDMETADONNEE As String = _
        "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN " & _
        " FROM AURORA_ALROTO_METADONNEE"

#End Region ' Sql command(s) text

    Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region " Constructor(s) "

    Public Sub New()
        MyBase.New()
        ' No special code is required at this time.
    End Sub

#End Region ' Constructor(s)

#Region " Properties "

    ''' <summary>
    ''' Fails with an invalid cast if the session's connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region ' Properties

#Region " Métadonnée(s) Method(s) "

    ''' <summary>
    ''' Returns every row of the table in no set order, or an empty list; each row with a template
    ''' id above zero costs one template lookup.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonneeList() As SortableBindingList(Of AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonneeList
        Dim auroraAlroToMetadonneeListResult As New SortableBindingList(Of AuroraAlroToMetadonnee)
        Dim myReader As SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHSAURORASYGEDMETADONNEE, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            myReader = objCmd.ExecuteReader()
            While (myReader.Read() = True)
                auroraAlroToMetadonneeListResult.Add(CreateAuroraSyGEDMEtadonneeFromDataReader(myReader))
            End While
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToMetadonneeeList'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "AuroraAlroToMetadonneeeList") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If ((Not myReader Is Nothing) AndAlso (myReader.IsClosed = False)) Then
                myReader.Close()
            End If
        End Try
        Return auroraAlroToMetadonneeListResult
    End Function
    ''' <summary>
    ''' Unlike the list methods, a missing id is an error here rather than an empty result.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonnee(ByVal Id As Long) As AuroraAlroToMetadonnee Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonnee
        ' This default instance is never returned: the mapped row replaces it, or the method
        ' throws.
        Dim result As New AuroraAlroToMetadonnee
        Dim cmdText As String = _
            "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN " & _
            " FROM AURORA_ALROTO_METADONNEE" & _
            " WHERE IDMETADONNEE = @Id"
        Dim myReader As SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            MssqlCommun.AddParamToCommand(objCmd, "Id", SqlDbType.BigInt, Id)
            myReader = objCmd.ExecuteReader()
            If (myReader.Read() = True) Then
                result = CreateAuroraSyGEDMEtadonneeFromDataReader(myReader)
            Else
                ' The message carries the requested id, so a lookup of 42 reports "ID #42".
                Throw New RecordInexistantException("There is no record in the data source that corresponds to ID #" & Id)
            End If
        Catch objException As RecordInexistantException
            Throw
        Catch objException As DALException
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToMetadonnee'", objException)
            Throw
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction FetchAuroraAlroToMetadonnee'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchAuroraAlroToMetadonnee") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If ((Not myReader Is Nothing) AndAlso (myReader.IsClosed = False)) Then
                myReader.Close()
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Same query as the full list, filtered on IDLIEN; an id with no rows gives an empty list, not
    ''' an exception.
    ''' </summary>
    Public Function FetchAuroraAlroToMetadonneeListByLien(ByVal idLien As Long) As SortableBindingList(Of AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.FetchAuroraAlroToMetadonneeListByLien
        Dim auroraAlroToMetadonneeListResult As New SortableBindingList(Of AuroraAlroToMetadonnee)
        Dim cmdText = "SELECT IDMETADONNEE, NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN " & _
            " FROM AURORA_ALROTO_METADONNEE" & _
            " WHERE IDLIEN = @Id"
        Dim myReader As SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            MssqlCommun.AddParamToCommand(objCmd, "Id", SqlDbType.BigInt, idLien)
            myReader = objCmd.ExecuteReader()
            While (myReader.Read() = True)
                auroraAlroToMetadonneeListResult.Add(CreateAuroraSyGEDMEtadonneeFromDataReader(myReader))
            End While
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchAuroraAlroToMetadonneeeListByLien'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "AuroraAlroToMetadonneeeListByLien") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If ((Not myReader Is Nothing) AndAlso (myReader.IsClosed = False)) Then
                myReader.Close()
            End If
        End Try
        Return auroraAlroToMetadonneeListResult
    End Function
    ''' <summary>
    ''' IDMETADONNEE is left out of the INSERT and is not read back, so obj.Id keeps whatever it
    ''' held before the call.
    ''' </summary>
    Public Sub SaveAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.SaveAuroraAlroToMetadonnee
        Dim cmdText As String = _
            "INSERT INTO AURORA_ALROTO_METADONNEE (NOLIEN, IDMODELEMETADONNEE, OBLIGATOIRE, IDLIEN)" & _
            " VALUES (@NOLIEN, @IDMODELEMETADONNEE, @OBLIGATOIRE, @IDLIEN)"
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Try
            With obj
                objCmd = MssqlCommun.CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCmd)
                MssqlCommun.AddParamToCommand(objCmd, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                MssqlCommun.AddParamToCommand(objCmd, "IDMODELEMETADONNEE", SqlDbType.BigInt, .IdModeleMetadonnee)
                ' The boolean is stored as a character through MssqlCommun.GetCharFromBoolean, the
                ' counterpart of the SetBooleanFromChar read in the mapper.
                MssqlCommun.AddParamToCommand(objCmd, "OBLIGATOIRE", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.Obligatoire))
                MssqlCommun.AddParamToCommand(objCmd, "IDLIEN", SqlDbType.BigInt, .IdLien)
                objCmd.ExecuteNonQuery()
            End With
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveAuroraAlroToMetadonnee'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveAuroraAlroToMetadonnee") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites all four data columns of the row whose IDMETADONNEE equals obj.Id; an id with no
    ''' row changes nothing and raises no error.
    ''' </summary>
    Public Sub UpdateAuroraAlroToMetadonnee(ByVal obj As AuroraAlroToMetadonnee) Implements IAuroraAlroToMetadonneeDAL.UpdateAuroraAlroToMetadonnee
        Dim cmdText As String = _
             "UPDATE AURORA_ALROTO_METADONNEE SET NOLIEN=@NOLIEN, IDMODELEMETADONNEE=@IDMODELEMETADONNEE," & _
             " OBLIGATOIRE=@OBLIGATOIRE, IDLIEN=@IDLIEN" & _
             " WHERE IDMETADONNEE = @ID"
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Try
            With obj
                objCmd = MssqlCommun.CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCmd)
                MssqlCommun.AddParamToCommand(objCmd, "NOLIEN", SqlDbType.NVarChar, .NoLien)
                MssqlCommun.AddParamToCommand(objCmd, "IDMODELEMETADONNEE", SqlDbType.BigInt, .IdModeleMetadonnee)
                MssqlCommun.AddParamToCommand(objCmd, "OBLIGATOIRE", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.Obligatoire))
                MssqlCommun.AddParamToCommand(objCmd, "IDLIEN", SqlDbType.BigInt, .IdLien)
                MssqlCommun.AddParamToCommand(objCmd, "ID", SqlDbType.BigInt, .Id)
                objCmd.ExecuteNonQuery()
            End With
        Catch objException As System.Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateAuroraAlroToMetadonnee'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateAuroraAlroToMetadonnee") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub
    Public Sub DeleteAuroraAlroToMetadonnee(ByVal Id As Long) Implements IAuroraAlroToMetadonneeDAL.DeleteAuroraAlroToMetadonnee
        Dim cmdText As String = "DELETE FROM AURORA_ALROTO_METADONNEE WHERE IDMETADONNEE = @ID"
        Dim objCmd As SqlClient.SqlCommand = Nothing
        ' True only when this method opened the transaction, so the commit and rollback below
        ' never touch a transaction the caller owns.
        Dim startedTransaction As Boolean

        ' If a transaction is already open, the delete joins it and the caller decides whether it
        ' is committed.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            startedTransaction = True
            Me.Session.BeginTransaction()
        End If
        Try
            objCmd = MssqlCommun.CreateMssqlTextCommand(cmdText, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            MssqlCommun.AddParamToCommand(objCmd, "ID", SqlDbType.BigInt, Id)
            objCmd.ExecuteNonQuery()
            If (startedTransaction = True) Then
                Me.Session.CommitTransaction()
            End If
        Catch objException As System.Exception
            ' The rollback runs before logging and rethrowing, so a transaction this method opened
            ' is never left pending.
            If (startedTransaction = True) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAuroraAlroToMetadonnee'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAuroraAlroToMetadonnee") & objException.Message, objException)
        Finally
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Ordinals 0 to 4 follow the shared SELECT. A NULL in columns 1 to 4 leaves the matching
    ''' property at its default, while column 0 must not be NULL for GetInt64 to succeed.
    ''' </summary>
    Private Function CreateAuroraSyGEDMEtadonneeFromDataReader(ByRef objReader As SqlDataReader) As AuroraAlroToMetadonnee
        Dim auroraAlroTo As New AuroraAlroToMetadonnee
        With objReader
            auroraAlroTo.Id = .GetInt64(0)
            If Not .IsDBNull(1) Then
                ' NOLIEN is read as a decimal and kept in its string form, so 12 becomes "12";
                ' CStr uses the current culture for any decimal separator.
                auroraAlroTo.NoLien = CStr(.GetDecimal(1))
            End If
            If Not .IsDBNull(2) Then
                auroraAlroTo.IdModeleMetadonnee = .GetInt64(2)
            End If

            If Not .IsDBNull(3) Then
                auroraAlroTo.Obligatoire = MssqlCommun.SetBooleanFromChar(EncodeString(.GetString(3)))
            End If

            If Not .IsDBNull(4) Then
                auroraAlroTo.IdLien = .GetInt64(4)
            End If
        End With

        ' A template id of zero or less skips the lookup and leaves the title, type and size at
        ' their defaults.
        If auroraAlroTo.IdModeleMetadonnee > 0 Then
            ' The lookup opens its own session through GEDEntite.DALFactory.OpenSession rather
            ' than using Me.Session, once for every mapped row.
            Dim modeleMetadonnee = GED.ModeleMetadonnee.GetModeleMetadonnee(GEDEntite.DALFactory.OpenSession(), auroraAlroTo.IdModeleMetadonnee)
            auroraAlroTo.TitreMetadonnee = modeleMetadonnee.Nom
            ' Entier and Texte copy the template size, while Date sets only the type label. Any
            ' other type leaves both type and size unset, though the title has already been
            ' copied.
            Select Case modeleMetadonnee.Type
                Case MetadataTypes.Entier
                    auroraAlroTo.TypeMetadonnee = "Entier"
                    auroraAlroTo.TailleMetadonnee = modeleMetadonnee.Taille
                Case MetadataTypes.Texte
                    auroraAlroTo.TypeMetadonnee = "Texte"
                    auroraAlroTo.TailleMetadonnee = modeleMetadonnee.Taille
                Case MetadataTypes.Date_
                    auroraAlroTo.TypeMetadonnee = "Date"
            End Select
        End If
        Return auroraAlroTo
    End Function

#End Region

End Class
