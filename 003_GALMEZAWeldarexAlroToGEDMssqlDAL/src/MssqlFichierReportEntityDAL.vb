' Reads file report data from SQL Server and turns each result row into a FichierReportEntity.
' There are three kinds of report: a filtered listing of files, disk-space statistics per
' administrative unit, and a list of files whose current versions share a checksum. The listing
' and duplicate reports start from a fixed SELECT constant, append extra SQL clauses, and read the
' rows by column position. The column order in each constant must therefore match the ordinals
' read by its mapping function. Commands run on the inherited Session's connection, and any
' failure is logged and rethrown as a DALException built from ERRORMESSAGE.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Text
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

''' <summary>
''' Classe qui implémente l'interface <see cref="IFichierReportEntityDAL"/> pour réaliser les opérations
''' sur les Fichiers qui sont propres à la couche d'accès à la source de données <c>MS SQL Server</c>.
''' </summary>
Public Class MssqlFichierReportEntityDAL
   Inherits MssqlObjetDAL
   Implements IFichierReportEntityDAL


   Private m_nbreEtiquette As Integer


#Region " Constantes "

#Region " Messages d'erreur "

   ''' <summary>
   ''' The {0} placeholder receives the name of the failing function, and callers append the
   ''' original exception message after the formatted text.
   ''' </summary>
   Private Const ERRORMESSAGE As String = _
      "The following exception has been thrown while attempting to execute the '{0}' " & _
      "command on the Mssql data source: "

#End Region

   ''' <summary>
   ''' Each row is one version of a non-deleted type-2 object of the given convention. Because of
   ''' the inner joins, only objects that have FICHIER, VERSIONFICHIER and CALENDRIER rows appear.
   ''' The 17 selected columns are read by position 0 to 16 in CreateFichierFromDataReader. The
   ''' WHERE clause ends with a space so that callers can append further "and" clauses and an ORDER
   ''' BY.
   ''' </summary>
   Private Const SQLFETCHFICHIER As String = _
" SELECT" & vbTab & _
"CONVENTION.CODE, OBJET.TITRE, OBJET.CREELE, OBJET.MODIFIELE, VERSIONFICHIER.NOMFICHIER, " & _
"      " & _
" SYGID_UNITEADMINISTRATIVE.CODE,        " & _
"CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.DATETRANSFERT, REGLECONSERVATION.CODE,        " & _
"CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE,        " & _
"CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION, OBJET.ID " & _
"FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID        " & _
"INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID        " & _
"INNER JOIN VERSIONFICHIER ON OBJET.ID = VERSIONFICHIER.FICHIERID        " & _
"LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE        " & _
"INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET        " & _
"LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID        " & _
"LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID" & _
" WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND OBJET.TYPE = 2 AND OBJET.SUPPRIME <> 'O' "

   ''' <summary>
   ''' Same query as SQLFETCHFICHIER with two extra columns. Ordinal 17 is the version checksum and
   ''' ordinal 18 is the version's object id. CreateFichierDoublonFromDataReader reads both to
   ''' decide whether a row is the current version of its file.
   ''' </summary>
   Private Const SQLFETCHFICHIERDOUBLON As String = _
" SELECT" & vbTab & _
"CONVENTION.CODE, OBJET.TITRE, OBJET.CREELE, OBJET.MODIFIELE, VERSIONFICHIER.NOMFICHIER, " & _
"      " & _
" SYGID_UNITEADMINISTRATIVE.CODE,        " & _
"CALENDRIER.ETAT, CALENDRIER.EXEMPLAIRE, CALENDRIER.DATETRANSFERT, REGLECONSERVATION.CODE,        " & _
"CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE,        " & _
"CALENDRIER.IDSUBDUNIFORME, CALENDRIER.IDSUBDNOMINATIVE, CALENDRIER.IDSUBDSPECIFIQUE, OBJET.IDCONVENTION, OBJET.ID , VERSIONFICHIER.CHECKSUM, VERSIONFICHIER.OBJETID " & _
"FROM" & vbTab & "OBJET INNER JOIN CONVENTION ON OBJET.IDCONVENTION = CONVENTION.OBJETID        " & _
"INNER JOIN FICHIER ON OBJET.ID = FICHIER.OBJETID        " & _
"INNER JOIN VERSIONFICHIER ON OBJET.ID = VERSIONFICHIER.FICHIERID        " & _
"LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE        " & _
"INNER JOIN CALENDRIER ON FICHIER.OBJETID = CALENDRIER.IDOBJET        " & _
"LEFT OUTER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID        " & _
"LEFT OUTER JOIN REGLECONSERVATION ON CALENDRIER.IDREGLE = REGLECONSERVATION.ID" & _
" WHERE" & vbTab & "OBJET.IDCONVENTION = @IdConvention AND OBJET.TYPE = 2 AND OBJET.SUPPRIME <> 'O' "

#End Region

   ''' <summary>
   ''' A single logger is shared by all instances. It records each exception before the exception is
   ''' wrapped in a DALException.
   ''' </summary>
   Private Shared m_logger As Logger = LoggingManager.GetLogger()

   ''' <summary>
   ''' Retourne une liste de fichiers correspondant au critères de sélection du rapport
   ''' </summary>
   ''' <param name="oSession">L'objet de session</param>
   ''' <param name="idConvention">L'id. de la convention</param>
   ''' <param name="typeRapport">Le type de rapport: S_exemplaire, E_exemplaire, E_Tous, Alpha ou Num</param>
   ''' <param name="de">le début du range des titres du fichier</param>
   ''' <param name="a">La fin du range des titres du fichier</param>
   ''' <param name="seqDe">Le début du range pour la séquence</param>
   ''' <param name="seqA">La fin du range pour la séquence</param>
   ''' <param name="etat">Les états à inclure</param>
   ''' <param name="exemplaire">T (tous), S (sommaire) ou P (principal)</param>
   ''' <param name="UnitAdmList">La liste des unités administratives</param>
   ''' <returns>Une liste d'objets <see cref="FichierReportEntity"/>.</returns>
   ''' <remarks>Rapport de répartition des dossiers de conservation</remarks>
   Public Function GetFichierListeRapport(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByVal idConvention As Long, ByVal typeRapport As String, ByVal de As String, ByVal a As String, ByVal seqDe As String, ByVal seqA As String, ByVal etat() As String, ByVal exemplaire As String, ByVal UnitAdmList As List(Of Long)) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetFichierListeRapport
      Dim liste As New List(Of FichierReportEntity)
      Dim cmd As SqlCommand = New SqlCommand()
      Dim count As Integer
      Dim dr As SqlDataReader = Nothing

      cmd.CommandType = CommandType.Text
      ' The connection comes from the inherited Session, not from oSession. oSession is only
      ' passed to the mapping function and stored on each entity.
      cmd.Connection = CType(Session.Connection, SqlConnection)
      Session.BindToTransaction(cmd)
      cmd.CommandText = SQLFETCHFICHIER

      ' The convention id is bound as SqlDbType.Int here, while GetStatsSpaceUnits binds the same
      ' value as BigInt.
      MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idConvention)

      ' A title or classification range is added only when neither bound is "TOUS". For "Alpha"
      ' the range applies to OBJET.TITRE. For "Num" it applies to CODECLASSIFICATION.CODE. Both
      ' are string comparisons on VarChar parameters, so "A" to "C" covers titles sorting between
      ' those strings.
      If de <> "TOUS" And a <> "TOUS" And typeRapport = "Alpha" Then
         cmd.CommandText &= " and objet.titre between @de and @a"
         MssqlCommun.AddParamToCommand(cmd, "de", SqlDbType.VarChar, de)
         MssqlCommun.AddParamToCommand(cmd, "a", SqlDbType.VarChar, a)
      ElseIf de <> "TOUS" And a <> "TOUS" And typeRapport = "Num" Then
         ' CODECLASSIFICATION is left-joined, so rows without a classification have a NULL code
         ' and fail this BETWEEN.
         cmd.CommandText &= " and CODECLASSIFICATION.CODE between @de and @a"
         MssqlCommun.AddParamToCommand(cmd, "de", SqlDbType.VarChar, de)
         MssqlCommun.AddParamToCommand(cmd, "a", SqlDbType.VarChar, a)
         ' The sequence range applies only with "Num", and only when at least one bound is
         ' non-empty. An empty bound is still passed but adds no comparison.
         If seqDe <> "" Or seqA <> "" Then
            ' The sequence bounds are VarChar parameters, so NUMEROSEQUENCE is compared according
            ' to the column's own type and the conversion rules of SQL Server.
            If seqDe <> "" Then cmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE >= @seqde"
            If seqA <> "" Then cmd.CommandText &= " and CALENDRIER.NUMEROSEQUENCE <= @seqa"
            MssqlCommun.AddParamToCommand(cmd, "seqde", SqlDbType.VarChar, seqDe)
            MssqlCommun.AddParamToCommand(cmd, "seqa", SqlDbType.VarChar, seqA)
         End If
      End If

      ' Builds one parenthesised OR group from the chosen states. Empty entries and "Tous" are
      ' skipped. For example, {"Actif", "Tous", "Inactif"} appends " AND (CALENDRIER.ETAT = @etat1
      ' OR CALENDRIER.ETAT = @etat2)" with values 0 and 2. The numeric values match the codes
      ' decoded in CreateFichierFromDataReader.
      For Each tt As String In etat
         If tt <> "" And tt <> Nothing And tt <> "Tous" Then
            count += 1
            If count > 1 Then
               cmd.CommandText &= " OR CALENDRIER.ETAT = @etat" & count
            Else
               ' The first kept state opens the group with AND and later ones add OR, so the group
               ' is ANDed with the base WHERE as a whole.
               cmd.CommandText &= " AND (CALENDRIER.ETAT = @etat" & count
            End If

            If tt = "Actif" Then
               MssqlCommun.AddParamToCommand(cmd, "etat" & count, SqlDbType.Int, 0)
            ElseIf tt = "Semi-Actif" Then
               MssqlCommun.AddParamToCommand(cmd, "etat" & count, SqlDbType.Int, 1)
            ElseIf tt = "Inactif" Then
               MssqlCommun.AddParamToCommand(cmd, "etat" & count, SqlDbType.Int, 2)
            Else
               ' Any state label other than the three known ones is bound as a database null.
               MssqlCommun.AddParamToCommand(cmd, "etat" & count, SqlDbType.Int, DBNull.Value)
            End If
         End If
      Next
      ' The group is closed only if it was opened. With no usable state, no state filter is added.
      If count > 0 Then
         cmd.CommandText &= ")"
      End If

      ' "P" maps to code 2 and any other value except "TOUS" maps to code 1. This mirrors the
      ' mappers, where 1 reads back as "S" and 2 as "P" or "M".
      If exemplaire <> "TOUS" Then
         cmd.CommandText &= " and Calendrier.Exemplaire = @exemplaire"
         If exemplaire = "P" Then
            MssqlCommun.AddParamToCommand(cmd, "exemplaire", SqlDbType.Int, 2)
         Else
            MssqlCommun.AddParamToCommand(cmd, "exemplaire", SqlDbType.Int, 1)
         End If
      End If

      ' The unit ids are written straight into the SQL text. This works because they are Long
      ' values and can only produce digits and a sign. Rows with no administrative unit are always
      ' kept as well. For [5, 9] the text becomes " AND (OBJET.IDUNITEADMINISTRATIVE IN (5,9) OR
      ' OBJET.IDUNITEADMINISTRATIVE IS NULL)". An empty list adds no unit filter.
      If UnitAdmList.Count > 0 Then
         Dim UnitAdmSb As System.Text.StringBuilder = New System.Text.StringBuilder()
         UnitAdmSb.Append(" AND (OBJET.IDUNITEADMINISTRATIVE IN (")
         For Each objUnit As Long In UnitAdmList
            UnitAdmSb.Append(objUnit.ToString() + ",")

         Next
         ' Each id was written with a trailing comma, so the last character is removed before the
         ' list is closed.
         UnitAdmSb.Remove(UnitAdmSb.Length - 1, 1) 'remove the last comma
         UnitAdmSb.Append(") OR OBJET.IDUNITEADMINISTRATIVE IS NULL)")
         cmd.CommandText &= UnitAdmSb.ToString()
      End If

      ' Alphabetical reports sort by title. Every other report type sorts by classification code
      ' and then by sequence number.
      If typeRapport = "Alpha" Then
         cmd.CommandText &= " ORDER BY OBJET.TITRE "
      Else
         cmd.CommandText &= " ORDER BY CODECLASSIFICATION.CODE, CALENDRIER.NUMEROSEQUENCE "
      End If

      Try
         dr = cmd.ExecuteReader()
         While dr.Read()
            ' Each row becomes an entity through CreateFichierFromDataReader, which reads the
            ' columns by ordinal in the order of SQLFETCHFICHIER.
            liste.Add(CreateFichierFromDataReader(oSession, dr))
         End While
      Catch exp As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'GetFichierListeRapport'", exp)
         Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierListeRapport") & exp.Message, exp)
      Finally
         ' The Finally block runs on both success and failure. The command is disposed, and the
         ' reader is closed if it was opened and is still open.
         If cmd IsNot Nothing Then cmd.Dispose()
         If dr IsNot Nothing Then
            If Not dr.IsClosed Then
               dr.Close()
            End If
         End If
      End Try
      Return liste
   End Function

   ''' <summary>
   ''' Retourne une liste de documents et de version de documents par unité administrative.
   ''' </summary>
   ''' <returns>Liste des statistiques d'espaces consommés par unité</returns>
   Public Function GetStatsSpaceUnits(ByVal oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession,
                                      ByVal idConvention As Long,
                                      ByVal params As Parametres,
                                      ByVal lstAdminUnits As SortableBindingList(Of UniteAdministrative),
                                      ByVal loadNoUnitAdm As Boolean) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetStatsSpaceUnits

      ' The method produces one entry per unit in lstAdminUnits, plus an optional entry for files
      ' that have no unit.
      Dim listStats As New List(Of FichierReportEntity)

      Dim dr As SqlDataReader = Nothing
      Dim cmd As SqlCommand = Nothing
      Dim cmdImages As SqlCommand = Nothing
      Dim cmdNoUnitAdm As SqlCommand = Nothing
      Dim cmdImagesNoUnitAdm As SqlCommand = Nothing

      Try
         'effectuer itérations sur unités administratives
         For Each objAdminUnit As UniteAdministrative In lstAdminUnits
            Dim objFR As FichierReportEntity = New FichierReportEntity
            ' The command is rebuilt on each iteration and the previous one is disposed first. The
            ' last command created is disposed in the Finally block.
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = CType(Session.Connection, SqlConnection)
            Session.BindToTransaction(cmd)

            ' Counts the distinct files, counts their non-deleted versions, and sums the version
            ' sizes for one unit. The join on objV with supprime <> 'O' drops deleted versions
            ' from both counts and from the sum. Because the query aggregates without GROUP BY, it
            ' always returns exactly one row, even when the unit has no files.
            cmd.CommandText = "select count_big(DISTINCT objF.id), count_big(v.objetid), sum(v.taillefichier) " & _
                              "from OBJET objF " & _
                              "inner join FICHIER f on objF.id = f.objetid " & _
                              "inner join VERSIONFICHIER v ON f.objetid = v.fichierid " & _
                              "inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O' " & _
                              "where objF.idconvention = @idConvention " & _
                              "and objF.type = 2 and objF.supprime <> 'O' " & _
                              "and objF.iduniteadministrative = @idUniteAdm "

            MssqlCommun.AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmd, "idUniteAdm", SqlDbType.BigInt, objAdminUnit.Id)

            dr = cmd.ExecuteReader()

            ' The single aggregate row is always present, so every unit gets an entry with its
            ' code and description, even when its counts are zero.
            If dr.Read Then
               If Not dr.IsDBNull(0) Then objFR.NbreFichiers = dr.GetInt64(0)
               If Not dr.IsDBNull(1) Then objFR.NbreVersionsFichiers = dr.GetInt64(1)
               ' SUM returns NULL when no version matches, and the total is then set to 0 rather
               ' than left unset.
               If Not dr.IsDBNull(2) Then
                  objFR.TotalTaille = dr.GetInt64(2)
               Else
                  objFR.TotalTaille = 0
               End If
               objFR.UACode = objAdminUnit.Code
               objFR.UADescription = objAdminUnit.Description
            End If
            ' The reader must be closed before another command runs on the same connection, unless
            ' multiple active result sets are enabled on that connection.
            If Not dr Is Nothing Then
               If Not dr.IsClosed Then
                  dr.Close()
               End If
            End If

            'effectuer calcul de l'espace disque si des miniatures doivent être affichées
            If params.AffichageMiniatures Then

               If cmdImages IsNot Nothing Then cmdImages.Dispose()
               cmdImages = New SqlCommand
               cmdImages.CommandType = CommandType.Text
               cmdImages.Connection = CType(Session.Connection, SqlConnection)
               Session.BindToTransaction(cmdImages)

               ' Counts only the non-deleted versions whose file name ends in one of the listed
               ' image extensions. '%.tif' does not match names ending in '.tiff', so both
               ' patterns are listed. A version matching several patterns is still counted once,
               ' because the OR is evaluated per row.
               cmdImages.CommandText = "select count(v.objetid) " & _
                              "from OBJET objF " & _
                              "inner join FICHIER f on objF.id = f.objetid " & _
                              "inner join VERSIONFICHIER v ON f.objetid = v.fichierid " & _
                              "inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O' " & _
                              "where objF.idconvention = @idConvention " & _
                              "and objF.type = 2 and objF.supprime <> 'O' " & _
                              "and objF.iduniteadministrative = @idUniteAdm " & _
                              "and (v.nomfichier like '%.jpg' " & _
                                    "or v.nomfichier like '%.gif' " & _
                                    "or v.nomfichier like '%.tif' " & _
                                    "or v.nomfichier like '%.tiff' " & _
                                    "or v.nomfichier like '%.png' " & _
                                    "or v.nomfichier like '%.bmp' " & _
                                    "or v.nomfichier like '%.pcx' " & _
                                    "or v.nomfichier like '%.dib' " & _
                                    "or v.nomfichier like '%.jpeg')"

               MssqlCommun.AddParamToCommand(cmdImages, "idConvention", SqlDbType.BigInt, idConvention)
               MssqlCommun.AddParamToCommand(cmdImages, "idUniteAdm", SqlDbType.BigInt, objAdminUnit.Id)

               ' COUNT returns a single integer, which is widened to Long so that the
               ' multiplication below runs in 64 bits.
               Dim countImages As Long = CType(cmdImages.ExecuteScalar, Long)

               If countImages > 0 Then
                  ' A fixed 7168 is added per image version as the thumbnail allowance. For
                  ' example, 3 images add 21504 to the unit's total size.
                  Dim miniaturesSize = countImages * 7168L
                  objFR.TotalTaille += miniaturesSize
               End If
            End If

            listStats.Add(objFR)
         Next

         'ajouter document sans unité administrative
         If loadNoUnitAdm Then
            ' This entry uses the same counting query as the per-unit loop but filters on a null
            ' unit. The entry has no UACode or UADescription.
            Dim objFRNoUnitRoom As FichierReportEntity = Nothing
            cmdNoUnitAdm = New SqlCommand
            cmdNoUnitAdm.CommandType = CommandType.Text
            cmdNoUnitAdm.Connection = CType(Session.Connection, SqlConnection)
            Session.BindToTransaction(cmdNoUnitAdm)

            cmdNoUnitAdm.CommandText = "select count_big(DISTINCT objF.id), count_big(v.objetid), sum(v.taillefichier) " & _
                                       "from OBJET objF " & _
                                       "inner join FICHIER f on objF.id = f.objetid " & _
                                       "inner join VERSIONFICHIER v ON f.objetid = v.fichierid " & _
                                       "inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O' " & _
                                       "where objF.idconvention = @idConvention " & _
                                       "and objF.type = 2 and objF.supprime <> 'O' " & _
                                       "and objF.iduniteadministrative is null"
            MssqlCommun.AddParamToCommand(cmdNoUnitAdm, "idConvention", SqlDbType.BigInt, idConvention)

            dr = cmdNoUnitAdm.ExecuteReader()

            ' The aggregate query returns one row here too, so the entity is created whenever the
            ' query itself succeeds.
            If dr.Read Then
               objFRNoUnitRoom = New FichierReportEntity
               If Not dr.IsDBNull(0) Then objFRNoUnitRoom.NbreFichiers = dr.GetInt64(0)
               If Not dr.IsDBNull(1) Then objFRNoUnitRoom.NbreVersionsFichiers = dr.GetInt64(1)
               If Not dr.IsDBNull(2) Then
                  objFRNoUnitRoom.TotalTaille = dr.GetInt64(2)
               Else
                  objFRNoUnitRoom.TotalTaille = 0
               End If

            End If
            If Not dr Is Nothing Then
               If Not dr.IsClosed Then
                  dr.Close()
               End If
            End If

            'effectuer calcul de l'espace disque si des miniatures doivent être affichées
            If objFRNoUnitRoom IsNot Nothing Then
               If params.AffichageMiniatures Then

                  cmdImagesNoUnitAdm = New SqlCommand
                  cmdImagesNoUnitAdm.CommandType = CommandType.Text
                  cmdImagesNoUnitAdm.Connection = CType(Session.Connection, SqlConnection)
                  Session.BindToTransaction(cmdImagesNoUnitAdm)

                  cmdImagesNoUnitAdm.CommandText = "select count(v.objetid) " & _
                                 "from OBJET objF " & _
                                 "inner join FICHIER f on objF.id = f.objetid " & _
                                 "inner join VERSIONFICHIER v ON f.objetid = v.fichierid " & _
                                 "inner join OBJET objV ON v.objetid = objV.id and objV.supprime <> 'O' " & _
                                 "where objF.idconvention = @idConvention " & _
                                 "and objF.type = 2 and objF.supprime <> 'O' " & _
                                 "and objF.iduniteadministrative is null " & _
                                 "and (v.nomfichier like '%.jpg' " & _
                                      "or v.nomfichier like '%.gif' " & _
                                      "or v.nomfichier like '%.tif' " & _
                                      "or v.nomfichier like '%.tiff' " & _
                                      "or v.nomfichier like '%.png' " & _
                                      "or v.nomfichier like '%.bmp' " & _
                                      "or v.nomfichier like '%.pcx' " & _
                                      "or v.nomfichier like '%.dib' " & _
                                      "or v.nomfichier like '%.jpeg')"

                  MssqlCommun.AddParamToCommand(cmdImagesNoUnitAdm, "idConvention", SqlDbType.BigInt, idConvention)

                  Dim countImages As Long = CType(cmdImagesNoUnitAdm.ExecuteScalar, Long)

                  If countImages > 0 Then
                     Dim miniaturesSize = countImages * 7168L
                     objFRNoUnitRoom.TotalTaille += miniaturesSize
                  End If
               End If
            End If

            ' The entry for files without a unit is reported only when at least one such file
            ' exists.
            If objFRNoUnitRoom.NbreFichiers > 0 Then listStats.Add(objFRNoUnitRoom)

         End If

      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'GetStatsSpaceUnits'", ex)
         Throw New DALException(String.Format(ERRORMESSAGE, "GetStatsSpaceUnits") & ex.Message, ex)
      Finally
         ' All four commands and the shared reader are released here, whether the method succeeded
         ' or failed partway through the loop.
         If cmd IsNot Nothing Then
            cmd.Dispose()
         End If
         If cmdImages IsNot Nothing Then
            cmdImages.Dispose()
         End If
         If cmdNoUnitAdm IsNot Nothing Then
            cmdNoUnitAdm.Dispose()
         End If
         If cmdImagesNoUnitAdm IsNot Nothing Then
            cmdImagesNoUnitAdm.Dispose()
         End If
         If dr IsNot Nothing Then
            If Not dr.IsClosed Then
               dr.Close()
            End If
         End If
      End Try

      Return listStats
   End Function

   ''' <summary>
   ''' Cette fonction retourne une liste de fichiers à partir de l'id. de la convention.
   ''' </summary>      
   ''' <param name="oSession">La session utilisateur</param>
   ''' <param name="idConvention">L'id. de la convention</param>
   ''' <remarks>Rapport des doublons par Convention</remarks>
   Public Function GetDoublonFichier(oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, idConvention As Long) As List(Of FichierReportEntity) Implements IFichierReportEntityDAL.GetDoublonFichier
      ' liste holds the rows that are the current version of their file, and listDoublon holds the
      ' rows whose checksum appears more than once in liste.
      Dim liste As New List(Of FichierReportEntity)
      Dim listDoublon As New List(Of FichierReportEntity)
      Dim cmd As New SqlCommand
      Dim dr As SqlDataReader = Nothing

      cmd.CommandType = CommandType.Text
      cmd.Connection = CType(Session.Connection, SqlConnection)
      Session.BindToTransaction(cmd)
      ' Rows are read in descending file id order, and this order carries over to the returned
      ' list.
      cmd.CommandText = SQLFETCHFICHIERDOUBLON & " ORDER BY FICHIER.OBJETID DESC"
      MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.Int, idConvention)

      Try
         dr = cmd.ExecuteReader()
         While dr.Read()
            ' The mapper returns Nothing for any row that is not its file's current version, or
            ' whose current version has no checksum. Such rows never take part in the duplicate
            ' check.
            Dim unFichier As FichierReportEntity = Me.CreateFichierDoublonFromDataReader(oSession, dr)
            If Not unFichier Is Nothing Then
               liste.Add(unFichier)
            End If
         End While
         ' Each kept row is compared with the whole kept list, including itself. For checksums A,
         ' B, A, the first and third rows are added and B is left out.
         For Each objFichier As FichierReportEntity In liste
            If CheckIsDuplicate(objFichier.Checksum, liste) Then
               listDoublon.Add(objFichier)
            End If
         Next
      Catch ex As Exception
         m_logger.Error("Erreur à l'exécution de la fonction 'GetDoublonFichier'", ex)
         Throw New DALException(String.Format(ERRORMESSAGE, "GetDoublonFichier") & ex.Message, ex)
      Finally
         If cmd IsNot Nothing Then
            cmd.Dispose()
         End If
         If dr IsNot Nothing Then
            If Not dr.IsClosed Then
               dr.Close()
            End If
         End If
      End Try
      ' A duplicate needs at least two rows sharing a checksum, so listDoublon holds either zero
      ' rows or at least two. An empty list is returned when no duplicate was found.
      liste = listDoublon
      If liste.Count > 1 Then
         Return liste
      Else
         Return New List(Of FichierReportEntity)
      End If
   End Function

   ''' <summary>
   ''' Cette fonction est utilisée pour créer un objet Fichier à parir des variables du DataReader  
   ''' </summary>
   ''' <param name="oSession">La session utilisateur</param>
   ''' <param name="objReader">Un objet SqlDataReader</param>
   Private Function CreateFichierFromDataReader(oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef objReader As SqlDataReader) As FichierReportEntity

      Dim objFichier As New FichierReportEntity
      ' The UI culture of the current thread chooses between the French ("fr-CA") and English
      ' labels for the state and copy type.
      Dim strCulture As String = Threading.Thread.CurrentThread.CurrentUICulture.Name

      With objReader
         objFichier.OSession = oSession
         ' Ordinals 0 to 16 follow the SELECT list of SQLFETCHFICHIER. Text columns pass through
         ' BaseDAL.EncodeString before they are stored.
         If Not .IsDBNull(0) Then objFichier.Convention = BaseDAL.EncodeString(.GetString(0))
         If Not .IsDBNull(1) Then objFichier.TitreFichier = BaseDAL.EncodeString(.GetString(1))
         If Not .IsDBNull(2) Then objFichier.DateCreation = .GetDateTime(2)
         If Not .IsDBNull(3) Then objFichier.DateModification = .GetDateTime(3)
         If Not .IsDBNull(4) Then objFichier.NomFichier = BaseDAL.EncodeString(.GetString(4))
         If Not .IsDBNull(5) Then objFichier.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(5))
         If strCulture = "fr-CA" Then
            ' ETAT and EXEMPLAIRE are read as Decimal without a null check. Codes 0 to 4 become
            ' state labels, and any other code leaves Etat unset.
            Select Case .GetDecimal(6)
               Case 0D : objFichier.Etat = "Actif"
               Case 1D : objFichier.Etat = "S-Actif"
               Case 2D : objFichier.Etat = "Inactif"
               Case 3D : objFichier.Etat = "Détruit"
               Case 4D : objFichier.Etat = "Versé"
            End Select

            Select Case .GetDecimal(7)
               Case 1D : objFichier.TypeExemplaire = "S"
               ' Copy type 2 reads as "P" under fr-CA but as "M" in every other culture. Type 1 is
               ' "S" in both.
               Case 2D : objFichier.TypeExemplaire = "P"
            End Select
         Else
            Select Case .GetDecimal(6)
               Case 0D : objFichier.Etat = "Active"
               Case 1D : objFichier.Etat = "S-Active"
               Case 2D : objFichier.Etat = "Inactive"
               Case 3D : objFichier.Etat = "Destroyed"
               Case 4D : objFichier.Etat = "Transferred"
            End Select

            Select Case .GetDecimal(7)
               Case 1D : objFichier.TypeExemplaire = "S"
               Case 2D : objFichier.TypeExemplaire = "M"
            End Select
         End If

         If Not .IsDBNull(8) Then objFichier.DateTransfert = .GetDateTime(8)
         If Not .IsDBNull(9) Then objFichier.CodeRegle = BaseDAL.EncodeString(.GetString(9))
         If Not .IsDBNull(10) Then objFichier.CodeClass = BaseDAL.EncodeString(.GetString(10))
         ' The sequence number is stored with a leading space, and that spaced value is what
         ' FormaterCodeClassComplet receives.
         If Not .IsDBNull(11) Then objFichier.NumeroSequence = " " & BaseDAL.EncodeString(.GetString(11))
         ' A subdivision id left null in the row stays at 0.
         Dim idSub1, idSub2, idSub3, idSub4 As Long
         If Not .IsDBNull(12) Then idSub1 = .GetInt64(12)
         If Not .IsDBNull(13) Then idSub2 = .GetInt64(13)
         If Not .IsDBNull(14) Then idSub3 = .GetInt64(14)
         If Not .IsDBNull(15) Then idSub4 = .GetInt64(15)
         ' The full classification code is built from the class code, the four subdivision ids and
         ' the sequence number, using the inherited Session.
         objFichier.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(objFichier.CodeClass, idSub1, idSub2, idSub3, idSub4, objFichier.NumeroSequence, Session)
         If Not .IsDBNull(16) Then objFichier.ID = .GetInt64(16)
      End With
      Return objFichier
   End Function

   ''' <summary>
   ''' Cette fonction est utilisée pour créer un objet Fichier à parir des variables du DataReader  
   ''' </summary>
   ''' <param name="oSession">La session utilisateur</param>
   ''' <param name="objReader">Un objet SqlDataReader</param>
   Private Function CreateFichierDoublonFromDataReader(oSession As GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession, ByRef objReader As SqlDataReader) As FichierReportEntity

      Dim objFichier As New FichierReportEntity
      Dim strCulture As String = Threading.Thread.CurrentThread.CurrentUICulture.Name

      With objReader
         objFichier.OSession = oSession
         If Not .IsDBNull(0) Then objFichier.Convention = BaseDAL.EncodeString(.GetString(0))
         If Not .IsDBNull(1) Then objFichier.TitreFichier = BaseDAL.EncodeString(.GetString(1))
         If Not .IsDBNull(2) Then objFichier.DateCreation = .GetDateTime(2)
         If Not .IsDBNull(3) Then objFichier.DateModification = .GetDateTime(3)
         If Not .IsDBNull(4) Then objFichier.NomFichier = BaseDAL.EncodeString(.GetString(4))
         If Not .IsDBNull(5) Then objFichier.CodeUnitAdmin = BaseDAL.EncodeString(.GetString(5))
         If strCulture = "fr-CA" Then
            Select Case .GetDecimal(6)
               Case 0D : objFichier.Etat = "Actif"
               Case 1D : objFichier.Etat = "S-Actif"
               Case 2D : objFichier.Etat = "Inactif"
               Case 3D : objFichier.Etat = "Détruit"
               Case 4D : objFichier.Etat = "Versé"
            End Select

            Select Case .GetDecimal(7)
               Case 1D : objFichier.TypeExemplaire = "S"
               Case 2D : objFichier.TypeExemplaire = "P"
            End Select
         Else
            Select Case .GetDecimal(6)
               Case 0D : objFichier.Etat = "Active"
               Case 1D : objFichier.Etat = "S-Active"
               Case 2D : objFichier.Etat = "Inactive"
               Case 3D : objFichier.Etat = "Destroyed"
               Case 4D : objFichier.Etat = "Transferred"
            End Select

            Select Case .GetDecimal(7)
               Case 1D : objFichier.TypeExemplaire = "S"
               Case 2D : objFichier.TypeExemplaire = "M"
            End Select
         End If

         If Not .IsDBNull(8) Then objFichier.DateTransfert = .GetDateTime(8)
         If Not .IsDBNull(9) Then objFichier.CodeRegle = BaseDAL.EncodeString(.GetString(9))
         If Not .IsDBNull(10) Then objFichier.CodeClass = BaseDAL.EncodeString(.GetString(10))
         If Not .IsDBNull(11) Then objFichier.NumeroSequence = " " & BaseDAL.EncodeString(.GetString(11))
         Dim idSub1, idSub2, idSub3, idSub4 As Long
         If Not .IsDBNull(12) Then idSub1 = .GetInt64(12)
         If Not .IsDBNull(13) Then idSub2 = .GetInt64(13)
         If Not .IsDBNull(14) Then idSub3 = .GetInt64(14)
         If Not .IsDBNull(15) Then idSub4 = .GetInt64(15)
         objFichier.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(objFichier.CodeClass, idSub1, idSub2, idSub3, idSub4, objFichier.NumeroSequence, Session)
         If Not .IsDBNull(16) Then objFichier.ID = .GetInt64(16)
         ' Ordinal 17 is VERSIONFICHIER.CHECKSUM and ordinal 18 is VERSIONFICHIER.OBJETID, the id
         ' of this version.
         If Not .IsDBNull(17) Then objFichier.Checksum = BaseDAL.EncodeString(.GetString(17))
         If Not .IsDBNull(18) Then objFichier.IdVersion = .GetInt64(18)

         Dim versionDefaut As VersionFichier
         ' The file is loaded again through Fichier.GetFichier for every row, to find the version
         ' it currently points to.
         versionDefaut = Fichier.GetFichier(objFichier.ID, oSession).VersionCourrante
         ' A row is kept only when its checksum and version id both match the current version, and
         ' that version's checksum is not empty. For example, a file with version 10 (checksum X)
         ' and current version 11 (checksum Y) keeps only the row for version 11.
         If String.IsNullOrEmpty(versionDefaut.CheckSum) OrElse (objFichier.Checksum = versionDefaut.CheckSum AndAlso objFichier.IdVersion = versionDefaut.ID) = False Then
            objFichier = Nothing
         End If

      End With
      Return objFichier
   End Function

   ''' <summary>
   ''' Cette fonction détermine si le fichier courant est double ou non.
   ''' </summary>
   ''' <returns>Vrai si le fichier possède au moins 2 version avec le même checksum et False dans le cas contraire.</returns>
   Private Function CheckIsDuplicate(checksum As String, lst As List(Of FichierReportEntity)) As Boolean
      ' Counts every entry in lst whose checksum equals the given one, including the entry being
      ' tested, so a checksum that appears once gives 1 and returns False. Entries reaching this
      ' point carry a non-empty checksum, because CreateFichierDoublonFromDataReader discards the
      ' others.
      Dim res As Boolean = False
      Dim compteur As Integer = 0
      For Each f As FichierReportEntity In lst
         If f.Checksum = checksum Then
            compteur += 1
         End If
      Next
      If compteur > 1 Then
         res = True
      End If
      Return res
   End Function

End Class
