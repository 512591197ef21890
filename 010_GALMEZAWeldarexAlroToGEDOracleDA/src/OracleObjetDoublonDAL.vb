' Finds other objects in the same folder whose metadata values all equal a given set and returns
' their titles and ids as one text line. ObtenirListeObjDoublonsSurUnicite builds the query text
' at run time with one CASE branch per metadata entry, adds numbered parameters in the same order,
' and runs it in the session's current transaction. CreateDuplicateInfoStringFromDataReader
' formats each returned row into that line.
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports OracleDataAccessConnection = Oracle.DataAccess.Client.OracleConnection
Imports OracleDataAccessCommand = Oracle.DataAccess.Client.OracleCommand

Public Class OracleObjetDoublonDAL
    Inherits BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetDoublonDAL

#Region " Constantes "
    Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Shared by all instances; the catch block logs here before wrapping the error.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger()


#End Region

#Region " Propriétés Privées "

    ''' <summary>
    ''' Casts the session's connection to the Oracle.DataAccess type; the cast throws if the session
    ''' holds a connection of another type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleDataAccessConnection
        Get
            Return CType(Session.Connection, OracleDataAccessConnection)
        End Get
    End Property

#End Region

#Region " Fonctions "
    ''' <summary>
    ''' Cette fonction a pour objet retourner la liste des objets Metadonnee ayant les mêmes valeurs des metadonnées que l'objet
    ''' </summary>
    ''' <param name="id">identifiant de l'objet référence</param>
    ''' <param name="lstMet">la métadonnée qu'on a édité</param>
    ''' <returns>une chaîne listant le titre et l'identifiant des objets ayant les mêmes valeurs des metadonneés que les métadonnée du nouveau objet</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function ObtenirListeObjDoublonsSurUnicite(id As Long, lstMet As InstanceMetadonneeList, ByVal idDossier As Long) As String Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetDoublonDAL.ObtenirListeObjDoublonsSurUnicite
        Dim listeState As String = String.Empty
        ' A missing or empty list returns the empty string without any query, so an empty result
        ' means either no criteria or no match.
        If lstMet Is Nothing OrElse lstMet.Count = 0 Then Return listeState
        Dim dataReader As OracleDataReader = Nothing
#Region "Request"
        ' Each metadata row of a non-deleted object in folder :idParent is kept when its value
        ' equals the value given for its model through the CASE; rows of other models get NULL and
        ' match nothing. Grouping by owner with count equal to the number of entries keeps only
        ' objects matching every entry: with entries for models 7 and 9, an object needs both rows
        ' to match to reach count 2.
        Dim request As String = "select titre,id from OBJET where ID in ( select idObjetProprietaire from (" +
                                " Select I.idObjetProprietaire" +
                                " From   OBJET O" +
                                " INNER JOIN ged_instanceMetadonnee I On I.IDOBJETPROPRIETAIRE = O.ID" +
                                " INNER JOIN ged_modelemetadonnee M ON I.idModeleMetadonnee = M.id" +
                                " WHERE SUPPRIME <> 'O'" +
                                " AND IDPARENT = :idParent" +
                                " And I.VALEURE = ( CASE "
        Dim indexValeur As Integer = 0
        For Each i As InstanceMetadonnee In lstMet
            ' Model ids are written into the text as numbers, while values go through parameters;
            ' n in :valeurn ties each branch to the n-th parameter added below.
            request = request & " when I.IDMODELEMETADONNEE = " & i.IDModeleMetadonnee & " then :valeur" & indexValeur & " "
            indexValeur += 1
        Next
        request = request + " else NULL end)) Doublons where id <> :id group by idObjetProprietaire having count(*)= :count)"
#End Region

        Dim command As OracleDataAccessCommand = CreateOracleTextCommand(request, DataSourceConnection)
        Session.BindToTransaction(command)

        AddParamToCommand(command, "idParent", OracleDbType.Int64, idDossier)
        ' Reset so the parameter names repeat the numbering used in the text; both loops walk
        ' lstMet in the same order.
        indexValeur = 0
        For Each i As InstanceMetadonnee In lstMet
            ' A Nothing value is bound as an empty string rather than as DBNull.
            AddParamToCommand(command, "valeur" & indexValeur, OracleDbType.Varchar2, If(i.Valeur, String.Empty))
            indexValeur += 1
        Next
        AddParamToCommand(command, "id", OracleDbType.Int64, id)
        AddParamToCommand(command, "count", OracleDbType.Int64, lstMet.Count)

        ' The command and its parameters are built before the Try, so a failure there is neither
        ' logged nor wrapped in DALException.
        Try
            dataReader = command.ExecuteReader()
            While dataReader.Read()
                ' Entries are joined only by the trailing space each one ends with; no rows leaves
                ' the empty string.
                listeState += CreateDuplicateInfoStringFromDataReader(dataReader)
            End While
        Catch exRINE As RecordInexistantException

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirListeObjDoublons'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirListeObjDoublons") + ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try

        Return listeState
    End Function

    ''' <summary>
    '''     Fonction privée qui construit la description d'un doublon (titre et identifiant)
    '''     à partir de la ligne courante du DataReader.
    ''' </summary>
    ''' <param name="objReader">DataReader</param>
    Private Function CreateDuplicateInfoStringFromDataReader(ByVal objReader As OracleDataReader) As String
        ' For a title that EncodeString returns as Plan and id 42, this gives "Plan (#42) ". A
        ' null title throws in GetString.
        Return EncodeString(objReader.GetString(0)) & " (#" & objReader.GetInt64(1) & ") "
    End Function

#End Region

End Class
