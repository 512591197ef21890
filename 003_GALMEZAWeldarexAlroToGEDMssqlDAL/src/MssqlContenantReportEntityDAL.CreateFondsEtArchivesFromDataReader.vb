' Turns the current row of an open SqlDataReader into a ContenantReportEntity for container
' reports. One method handles the description-of-holdings layout and one handles the
' printed-archives layouts. Both read columns by fixed ordinal and skip null columns, so those
' properties keep the new entity's initial value. Every text column goes through
' BaseDAL.EncodeString, and the caller's session is attached to the entity. The caller must
' already have called Read on the reader, because neither method advances or closes it.
Imports System.Data
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Partial Public Class MssqlContenantReportEntityDAL
    Inherits MssqlObjetDAL
    Implements IContenantReportEntityDAL


#Region "Private methods"

    ''' <summary>
    ''' Expects a row of 19 columns whose ordinals match the assignments below. Column 2 must be a
    ''' bigint and columns 5, 6, 8 and 9 dates, otherwise the typed getters throw. Reordering the
    ''' SELECT that feeds this reader shifts values into the wrong properties without any error.
    ''' </summary>
    Private Function CreateDescriptionDocumentFondsFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader) As ContenantReportEntity
        Dim objContenantReportEntity As New ContenantReportEntity
        With objReader
            objContenantReportEntity.OSession = oSession
            If Not .IsDBNull(0) Then objContenantReportEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objContenantReportEntity.NoContenant = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objContenantReportEntity.Idcontenant = .GetInt64(2)
            If Not .IsDBNull(3) Then objContenantReportEntity.description = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objContenantReportEntity.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objContenantReportEntity.DateOuverture = .GetDateTime(5)
            If Not .IsDBNull(6) Then objContenantReportEntity.DateFermeture = .GetDateTime(6)
            If Not .IsDBNull(7) Then objContenantReportEntity.TitreObjet = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objContenantReportEntity.DateCreation = .GetDateTime(8)
            If Not .IsDBNull(9) Then objContenantReportEntity.DateModification = .GetDateTime(9)
            If Not .IsDBNull(10) Then objContenantReportEntity.CoteContrat = BaseDAL.EncodeString(.GetString(10))
            If Not .IsDBNull(11) Then objContenantReportEntity.DescriptionObjet = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objContenantReportEntity.Remarque = BaseDAL.EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then objContenantReportEntity.Langue = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objContenantReportEntity.Support = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objContenantReportEntity.Identificateur = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then objContenantReportEntity.Descripteur = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then objContenantReportEntity.CodeUniteAdm = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then objContenantReportEntity.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(18))
        End With

        ' ID is copied from IdObjet, which none of the columns above assign, so it carries
        ' whatever IdObjet holds on the entity after the row is read.
        objContenantReportEntity.ID = objContenantReportEntity.IdObjet
        Return (objContenantReportEntity)
    End Function


    ''' <summary>
    ''' The first ten columns are common to every report type, and typeRapport decides whether more
    ''' are read. Here column 2 is the summary content id, not the container id that the description
    ''' layout reads at the same ordinal.
    ''' </summary>
    Private Function CreateArchivesImprimeesFromDataReader(ByVal oSession As DALSession, ByRef objReader As SqlDataReader, ByVal typeRapport As String) As ContenantReportEntity
        Dim objContenantReportEntity As New ContenantReportEntity
        With objReader
            objContenantReportEntity.OSession = oSession
            If Not .IsDBNull(0) Then objContenantReportEntity.Convention = BaseDAL.EncodeString(.GetString(0))
            If Not .IsDBNull(1) Then objContenantReportEntity.NoContenant = BaseDAL.EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objContenantReportEntity.IdContenuSommaire = .GetInt64(2)
            If Not .IsDBNull(3) Then objContenantReportEntity.TitreContenu = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then objContenantReportEntity.CodeUniteAdm = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objContenantReportEntity.DescriptionUniteAdm = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objContenantReportEntity.CodeLocalisationEtendue = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then objContenantReportEntity.Cote = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then objContenantReportEntity.AnneePublication = BaseDAL.EncodeString(.GetString(8))
            If Not .IsDBNull(9) Then objContenantReportEntity.Auteur = BaseDAL.EncodeString(.GetString(9))

            ' Only "Sujet" reads columns 10 to 14, so the query for that layout must return at
            ' least 15 columns. "UA", "Cote" and any other value stop after column 9. For example,
            ' with typeRapport "UA" a row whose column 10 holds a microfilm code still leaves
            ' CoteMicrofilm unset.
            Select Case typeRapport
                Case "Sujet"
                    If Not .IsDBNull(10) Then objContenantReportEntity.CoteMicrofilm = BaseDAL.EncodeString(.GetString(10))
                    If Not .IsDBNull(11) Then objContenantReportEntity.TypeSupport = BaseDAL.EncodeString(.GetString(11))
                    If Not .IsDBNull(12) Then objContenantReportEntity.Sigle = BaseDAL.EncodeString(.GetString(12))
                    If Not .IsDBNull(13) Then objContenantReportEntity.Organisme = BaseDAL.EncodeString(.GetString(13))
                    If Not .IsDBNull(14) Then objContenantReportEntity.Dimension = BaseDAL.EncodeString(.GetString(14))
                Case "UA"
                Case "Cote"

            End Select

        End With

        ' Same ID assignment as in the description layout, so both builders give ID the same
        ' meaning.
        objContenantReportEntity.ID = objContenantReportEntity.IdObjet
        Return (objContenantReportEntity)
    End Function

#End Region

End Class
