' Turns Oracle data reader rows into ContenantReportEntity objects for two report layouts, and
' builds a SQL fragment that limits rows to a set of administrative units. Both mapping functions
' read columns by fixed ordinal and set a property only when its column is not DBNull. They pass
' every text column through BaseDAL.EncodeString, attach the caller's DALSession, and copy IdObjet
' into ID at the end. The query feeding each reader must therefore return its columns in exactly
' the order the mapper expects.
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Definitions

Partial Public Class OracleContenantReportEntityDAL
    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IContenantReportEntityDAL

#Region " Create"

    ''' <summary>
    ''' Crée un nouveau ContenantReportEntity à partir des données contenues dans un data reader
    ''' </summary>
    ''' <param name="objReader">objReader</param>
    ''' <returns>ContenantReportEntity</returns>
    Private Function CreateDescriptionDocumentFondsFromDataReader(oSession As DALSession, ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As ContenantReportEntity
        ' A property whose column is DBNull keeps whatever default the new ContenantReportEntity
        ' gives it.
        Dim item As New ContenantReportEntity
        With objReader
            item.OSession = oSession
            If (Not .IsDBNull(0)) Then item.Convention = BaseDAL.EncodeString(.GetString(0))
            If (Not .IsDBNull(1)) Then item.NoContenant = BaseDAL.EncodeString(.GetString(1))
            ' Column 2 is read with GetInt64, so the query must return it as a number the reader
            ' can convert to a 64-bit integer.
            If (Not .IsDBNull(2)) Then item.Idcontenant = .GetInt64(2)
            If (Not .IsDBNull(3)) Then item.description = BaseDAL.EncodeString(.GetString(3))
            If (Not .IsDBNull(4)) Then item.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(4))
            If (Not .IsDBNull(5)) Then item.DateOuverture = .GetDateTime(5)
            If (Not .IsDBNull(6)) Then item.DateFermeture = .GetDateTime(6)
            If (Not .IsDBNull(7)) Then item.TitreObjet = BaseDAL.EncodeString(.GetString(7))
            If (Not .IsDBNull(8)) Then item.DateCreation = .GetDateTime(8)
            If (Not .IsDBNull(9)) Then item.DateModification = .GetDateTime(9)
            If (Not .IsDBNull(10)) Then item.CoteContrat = BaseDAL.EncodeString(.GetString(10))
            If (Not .IsDBNull(11)) Then item.DescriptionObjet = BaseDAL.EncodeString(.GetString(11))
            If (Not .IsDBNull(12)) Then item.Remarque = BaseDAL.EncodeString(.GetString(12))
            If (Not .IsDBNull(13)) Then item.Langue = BaseDAL.EncodeString(.GetString(13))
            If (Not .IsDBNull(14)) Then item.Support = BaseDAL.EncodeString(.GetString(14))
            If (Not .IsDBNull(15)) Then item.Identificateur = BaseDAL.EncodeString(.GetString(15))
            If (Not .IsDBNull(16)) Then item.Descripteur = BaseDAL.EncodeString(.GetString(16))
            If (Not .IsDBNull(17)) Then item.CodeUniteAdm = BaseDAL.EncodeString(.GetString(17))
            If (Not .IsDBNull(18)) Then item.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(18))
        End With
        ' ID is copied from IdObjet only after all columns are read, so it holds whatever IdObjet
        ' contains once the mapping is done.
        item.ID = item.IdObjet
        Return item
    End Function

    ''' <summary>
    ''' Crée un nouveau ContenantReportEntity à partir des données contenues dans un data reader
    ''' </summary>
    ''' <param name="objReader">objReader</param>
    ''' <returns>ContenantReportEntity</returns>
    Private Function CreateArchivesImprimeesFromDataReader(oSession As DALSession, ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader, ByVal typeRapport As String) As ContenantReportEntity
        ' Columns 0 to 9 are read for every report type. Columns 10 to 14 are read only for the
        ' 'Sujet' layout.
        Dim item As New ContenantReportEntity
        With objReader
            item.OSession = oSession
            If (Not .IsDBNull(0)) Then item.Convention = BaseDAL.EncodeString(.GetString(0))
            If (Not .IsDBNull(1)) Then item.NoContenant = BaseDAL.EncodeString(.GetString(1))
            If (Not .IsDBNull(2)) Then item.IdContenuSommaire = .GetInt64(2)
            If (Not .IsDBNull(3)) Then item.TitreContenu = BaseDAL.EncodeString(.GetString(3))
            If (Not .IsDBNull(4)) Then item.CodeUniteAdm = BaseDAL.EncodeString(.GetString(4))
            If (Not .IsDBNull(5)) Then item.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(5))
            If (Not .IsDBNull(6)) Then item.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(6))
            If (Not .IsDBNull(7)) Then item.Cote = BaseDAL.EncodeString(.GetString(7))
            If (Not .IsDBNull(8)) Then item.AnneePublication = BaseDAL.EncodeString(.GetString(8))
            If (Not .IsDBNull(9)) Then item.Auteur = BaseDAL.EncodeString(.GetString(9))

            ' The match is on exact strings. 'UA', 'Cote' and any other value read nothing past
            ' column 9, so their queries can return just ten columns.
            Select Case typeRapport
                Case "Sujet"
                    If (Not .IsDBNull(10)) Then item.CoteMicrofilm = BaseDAL.EncodeString(.GetString(10))
                    If (Not .IsDBNull(11)) Then item.TypeSupport = BaseDAL.EncodeString(.GetString(11))
                    If (Not .IsDBNull(12)) Then item.Sigle = BaseDAL.EncodeString(.GetString(12))
                    If (Not .IsDBNull(13)) Then item.Organisme = BaseDAL.EncodeString(.GetString(13))
                    If (Not .IsDBNull(14)) Then item.Dimension = BaseDAL.EncodeString(.GetString(14))
                Case "UA"
                Case "Cote"
            End Select
        End With
        item.ID = item.IdObjet
        Return item
    End Function

#End Region

#Region " Fonctions privées - briques de construction des requetes "

    ''' <summary>
    ''' Builds a clause to append to an existing WHERE: a row passes when objectName is NULL or
    ''' equals one of the listed unit ids. With ids {5, 12} and objectName 'O.IDUNIT', the result is
    ''' ' AND (O.IDUNIT IS NULL OR O.IDUNIT=5 OR O.IDUNIT=12)'.
    ''' </summary>
    Private Function GetStringUnitAdmGrantRead(ByVal securUnitAdmGrantReadList As List(Of Long), ByVal objectName As String) As String
        Dim sUnitAdmGrantRead = String.Empty
        ' An empty list yields an empty string, so no unit restriction is added at all, rather
        ' than a clause that matches only NULL.
        If (securUnitAdmGrantReadList.Count > 0) Then
            Dim unitAdmList = New StringBuilder()
            unitAdmList.Append(" AND (" & objectName & " IS NULL")
            For Each unitAdm As Long In securUnitAdmGrantReadList
                ' Ids are Long values written with ToString, so only digits and a possible minus
                ' sign enter the SQL text; objectName is inserted as given.
                unitAdmList.Append(" OR " & objectName & "=" & unitAdm.ToString())
            Next
            unitAdmList.Append(")")
            sUnitAdmGrantRead = unitAdmList.ToString()
        End If
        Return sUnitAdmGrantRead
    End Function

#End Region

End Class
