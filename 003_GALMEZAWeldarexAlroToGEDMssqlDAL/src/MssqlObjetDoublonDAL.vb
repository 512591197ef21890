' Finds other objects in the same folder whose metadata values equal every supplied metadata
' value, and returns them as one text line of titles and IDs. ObtenirListeObjDoublonsSurUnicite
' builds one SQL query with a CASE branch per metadata model and runs it on the session's
' connection and transaction. CreateDuplicateInfoStringFromDataReader formats each result row.
' Failures are logged and rethrown as DALException.
Imports System.Data.Sql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlObjetDoublonDAL : Inherits Commun.DAL.BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetDoublonDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger()

    Public Overloads Function ObtenirListeObjDoublonsSurUnicite(id As Long, lstMet As InstanceMetadonneeList, idDossier As Long) As String Implements IObjetDoublonDAL.ObtenirListeObjDoublonsSurUnicite

        Dim str As String = String.Empty
        Dim strChaine As String = String.Empty


        ' A null or empty list returns the empty string before any query runs; a CASE with no WHEN
        ' branch would also not be valid SQL.
        If lstMet Is Nothing OrElse lstMet.Count = 0 Then Return str
        Dim objReader As SqlClient.SqlDataReader = Nothing

        ' The inner query keeps one row for each metadata instance whose stored value equals the
        ' value supplied for its model, in non-deleted objects under @idParent; the outer grouping
        ' keeps owners with exactly @count such rows.
        Dim strSQLFetch As String = "select titre,id from OBJET where ID in ( " &
                                    "select idObjetProprietaire from ( " &
                                    "Select I.idObjetProprietaire From   OBJET O INNER JOIN ged_instanceMetadonnee I On I.IDOBJETPROPRIETAIRE = O.ID INNER JOIN ged_modelemetadonnee M ON I.idModeleMetadonnee = M.id " &
                                    "WHERE SUPPRIME <> 'O' AND IDPARENT = @idParent And I.VALEURE = ( CASE "

        Dim lstValeurs As New List(Of String)

        ' Example: models 5 and 9 with values "A" and "B" add "when I.IDMODELEMETADONNEE = 5 then
        ' @valeur0 when I.IDMODELEMETADONNEE = 9 then @valeur1". An object whose model-5 value is
        ' "A" and model-9 value is "B" yields 2 rows, which equals @count = 2. If a model ID
        ' appears twice, CASE takes the first matching WHEN, so the second value is never
        ' compared.
        For Each metadonnee As InstanceMetadonnee In lstMet
            strSQLFetch &= " when I.IDMODELEMETADONNEE = " & metadonnee.IDModeleMetadonnee & " then @valeur" & lstValeurs.Count & " "
            ' A null value is sent as an empty string, so it matches stored empty strings. A
            ' comparison with NULL never matches.
            lstValeurs.Add(If(metadonnee.Valeur, String.Empty))
        Next

        ' "id <> @id" leaves out the object being checked, so it is never reported as its own
        ' duplicate.
        strSQLFetch &= " else NULL end)) Doublons where id <> @id group by idObjetProprietaire having count(*)= @count)"

        Dim objCmd As SqlClient.SqlCommand = CreateMssqlTextCommand(strSQLFetch, Me.DataSourceConnection)
        Me.Session.BindToTransaction(objCmd)
        AddParamToCommand(objCmd, "idParent", SqlDbType.BigInt, idDossier)
        AddParamToCommand(objCmd, "id", SqlDbType.BigInt, id)
        AddParamToCommand(objCmd, "count", SqlDbType.Int, lstMet.Count)
        For index As Integer = 0 To lstValeurs.Count - 1
            AddParamToCommand(objCmd, "valeur" & index, SqlDbType.NVarChar, lstValeurs(index))
        Next

        Try

            objReader = objCmd.ExecuteReader()
            While objReader.Read()
                ' Each row appends "title (#id) ", so two matches give, for example, "Plan (#42)
                ' Devis (#57) ".
                str = str & CreateDuplicateInfoStringFromDataReader(objReader)

            End While
        Catch dataEx As Commun.DAL.RecordInexistantException
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirListeObjDoublons'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ObtenirListeObjDoublons") & ex.Message, ex)
        Finally
            If (Not objReader Is Nothing AndAlso Not objReader.IsClosed()) Then

                objReader.Close()
                objReader.Dispose()
            End If
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return str
    End Function

    Private Function CreateDuplicateInfoStringFromDataReader(ByVal objReader As SqlClient.SqlDataReader) As String
        ' Column 0 is the title and column 1 the BIGINT id. The trailing space separates
        ' consecutive entries.
        Return EncodeString(objReader.GetString(0)) & " " & "(#" & objReader.GetInt64(1) & ") "
    End Function


    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property


End Class
