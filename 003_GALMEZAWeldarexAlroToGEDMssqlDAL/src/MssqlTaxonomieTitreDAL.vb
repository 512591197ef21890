' Reads, inserts, updates and deletes rows of GED_TAXONOMIETITRE through the session's connection.
' Each method creates a text command, attaches it to the session's transaction, binds named
' parameters and executes. Read paths turn rows into TaxonomieTitre objects through
' CreateTaxonomieTitreFromDataReader. Errors are logged and wrapped in DALException.
' DeleteTaxonomieTitre opens and closes its own transaction only when the session has none.
Imports System.Data.Sql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlTaxonomieTitreDAL : Inherits Commun.DAL.BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITaxonomieTitreDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order must match the ordinals read in CreateTaxonomieTitreFromDataReader: 0 id, 1
    ''' nom, 2 creele, 3 creepar, 4 modifiele, 5 modifiepar, 6 jsonvalue.
    ''' </summary>
    Private Const SQLFETCHTAXONOMIETITRE As String = "SELECT id, nom, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_TAXONOMIETITRE"

    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns every row of the table, or an empty list when it has none. The query sets no ORDER
    ''' BY, so row order comes from the database.
    ''' </summary>
    Public Function FetchTaxonomieTitreList() As GALMEZA.Weldarex.AlroTo.Commun.SortableBindingList(Of TaxonomieTitre) Implements ITaxonomieTitreDAL.FetchTaxonomieTitreList
        Dim lstTaxonomieTitre As New Commun.SortableBindingList(Of TaxonomieTitre)
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            objCmd = CreateMssqlTextCommand(SQLFETCHTAXONOMIETITRE, Me.DataSourceConnection)
            ' Binding to the session transaction lets the read see uncommitted changes made
            ' earlier in the same session transaction.
            Me.Session.BindToTransaction(objCmd)
            objReader = objCmd.ExecuteReader()
            While objReader.Read()
                lstTaxonomieTitre.Add(CreateTaxonomieTitreFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitreList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchTaxonomieTitreList") & ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed()) Then
                objReader.Close()
            End If
        End Try
        Return lstTaxonomieTitre
    End Function

    ''' <summary>
    ''' Returns the row with the given id, or throws RecordInexistantException when no row exists.
    ''' </summary>
    Public Function FetchTaxonomieTitre(taxId As Long) As TaxonomieTitre Implements ITaxonomieTitreDAL.FetchTaxonomieTitre
        Dim objTaxonomieTitre As New TaxonomieTitre
        Dim strSQLFetch As String = "SELECT id, nom, creele, creepar, modifiele, modifiepar, jsonvalue FROM GED_TAXONOMIETITRE WHERE id = @taxId"
        Dim objReader As SqlClient.SqlDataReader = Nothing
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            objCmd = CreateMssqlTextCommand(strSQLFetch, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            AddParamToCommand(objCmd, "taxId", SqlDbType.BigInt, taxId)
            objReader = objCmd.ExecuteReader()
            If objReader.Read() Then
                objTaxonomieTitre = CreateTaxonomieTitreFromDataReader(objReader)
            Else
                Throw New Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to ID #" & taxId)
            End If
        Catch dataEx As Commun.DAL.RecordInexistantException
            Throw
        Catch DALex As Commun.DAL.DALException
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitre'", DALex)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchTaxonomieTitre'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchTaxonomieTitre") & ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If

            ' The reader is closed in Finally, so it is released even when mapping or the
            ' missing-record throw leaves the Try.
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed()) Then

                objReader.Close()
            End If
        End Try
        Return objTaxonomieTitre
    End Function

    ''' <summary>
    ''' Inserts a new row. The id column is not in the column list, so objTax.Id is not written.
    ''' </summary>
    Public Sub SaveTaxonomieTitre(objTax As TaxonomieTitre) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITaxonomieTitreDAL.SaveTaxonomieTitre
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            With objTax
                objCmd = CreateMssqlTextCommand("INSERT INTO GED_TAXONOMIETITRE (nom, creele, creepar, modifiele, modifiepar, jsonvalue) VALUES (@nom, @Creele, @CreePar, @Modifiele, @ModifiePar, @jsonvalue)", Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCmd)
                AddParamToCommand(objCmd, "nom", SqlDbType.NVarChar, .Nom)
                ' This call must stay before the audit parameters are added. AddParamToCommand
                ' reads CreerLe, CreerPar, ModifieLe and ModifiePar at the moment each parameter
                ' is added, so they must already hold the values this call sets.
                .ModifyDateCreeUserProperties()
                AddParamToCommand(objCmd, "Creele", SqlDbType.DateTime, .CreerLe)
                AddParamToCommand(objCmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                AddParamToCommand(objCmd, "jsonvalue", SqlDbType.VarChar, .JsonValue)

                objCmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction SaveTaxonomieTitre'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveTaxonomieTitre") & ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    Public Sub UpdateTaxonomieTitre(objTax As TaxonomieTitre) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITaxonomieTitreDAL.UpdateTaxonomieTitre
        Dim objCmd As SqlClient.SqlCommand = Nothing

        Try
            With objTax
                ' creele and creepar are not in the SET list, so an update keeps the original
                ' creation data. The row count from ExecuteNonQuery is ignored, so an id that
                ' matches no row raises no error.
                objCmd = CreateMssqlTextCommand("UPDATE GED_TAXONOMIETITRE SET nom =@nom, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar , JSONVALUE= @JsonValue WHERE id = @ID", Me.DataSourceConnection)
                Me.Session.BindToTransaction(objCmd)
                AddParamToCommand(objCmd, "nom", SqlDbType.NVarChar, .Nom)
                AddParamToCommand(objCmd, "ID", SqlDbType.BigInt, .Id)
                ' This call sets ModifieLe and ModifiePar before they are read into parameters, as
                ' in the insert.
                .ModifyDateModifUserProperties()
                AddParamToCommand(objCmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(objCmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                AddParamToCommand(objCmd, "JsonValue", SqlDbType.VarChar, .JsonValue)
                objCmd.ExecuteNonQuery()
            End With
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateTaxonomieTitre'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateTaxonomieTitre") & ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    Public Sub DeleteTaxonomieTitre(taxId As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.ITaxonomieTitreDAL.DeleteTaxonomieTitre
        Dim strSQLDelete As String = "DELETE FROM GED_TAXONOMIETITRE WHERE id = @taxId"
        Dim objCmd As SqlClient.SqlCommand = Nothing
        Dim internalTransactionFlag As Boolean

        ' When the caller already has a transaction open, the delete joins it and leaves commit or
        ' rollback to the caller. Otherwise the flag makes this method commit on success and roll
        ' back on failure.
        If Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            internalTransactionFlag = True
            Me.Session.BeginTransaction()
        End If

        Try
            objCmd = CreateMssqlTextCommand(strSQLDelete, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objCmd)
            AddParamToCommand(objCmd, "taxId", SqlDbType.BigInt, taxId)
            ' Deleting an id that does not exist affects zero rows and raises no error.
            objCmd.ExecuteNonQuery()

            If internalTransactionFlag Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If internalTransactionFlag Then
                Me.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTaxonomieTitre'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteTaxonomieTitre") & ex.Message, ex)
        Finally
            If (Not objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' id is read without a null check and so must be non-null. Every other column is checked, and
    ''' a NULL leaves the property at its default. Text columns other than jsonvalue pass through
    ''' EncodeString.
    ''' </summary>
    Private Function CreateTaxonomieTitreFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As TaxonomieTitre
        Dim newtaxonomieTitre As New TaxonomieTitre()

        With objReader
            newtaxonomieTitre.Id = .GetInt64(0)

            If (Not .IsDBNull(1)) Then newtaxonomieTitre.Nom = EncodeString(.GetString(1))
            If (Not .IsDBNull(2)) Then newtaxonomieTitre.CreerLe = .GetDateTime(2)
            If (Not .IsDBNull(3)) Then newtaxonomieTitre.CreerPar = EncodeString(.GetString(3))
            If (Not .IsDBNull(4)) Then newtaxonomieTitre.ModifieLe = .GetDateTime(4)
            If (Not .IsDBNull(5)) Then newtaxonomieTitre.ModifiePar = EncodeString(.GetString(5))
            If (Not .IsDBNull(6)) Then newtaxonomieTitre.JsonValue = .GetString(6)

        End With

        Return newtaxonomieTitre
    End Function

End Class
