' Selects containers (SYGID_CONTENANT rows joined with their OBJET and administrative unit) that
' are candidates for destruction or reclassification, and updates a container's ETAT. The three
' query methods all start from SQLFETCHCONTENANT, append their own WHERE clause, and turn each row
' into a Contenant through CreateContenantFromDataReader. That method also looks up the depot code
' and the administrative unit code. The two methods that take a list of container ids split it by
' whether DISPOSITION is one of the convention's inactive destruction periods. Every command is
' bound to the session's transaction, and no method here commits.
Imports System.Data
Imports OraCommon = GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports Oracle.DataAccess
Imports Oracle.DataAccess.Client
Imports Constantes = GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class OracleDeclassementContenantDAL
    Inherits GALMEZA.Weldarex.AlroTo.GED.Oracle.DAL.OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IDeclassementContenantDAL

    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "


    ''' <summary>
    ''' The column order is fixed: CreateContenantFromDataReader reads by position 0 to 19, so
    ''' adding or moving a column here means changing every index there. The text ends after the
    ''' joins with no WHERE, and each caller appends one. The inner join on
    ''' SYGID_UNITEADMINISTRATIVE drops containers whose OBJET has no matching unit row.
    ''' </summary>
    Private Const SQLFETCHCONTENANT As String = " SELECT SYGID_CONTENANT.IDCONTENANT, " & _
                                                " OBJET.IDCONVENTION, " & _
                                                " SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENANT.IDTYPEDECONTENANT, SYGID_CONTENANT.TYPECONTENU, " & _
                                                " OBJET.DESCRIPTION, " & _
                                                " SYGID_CONTENANT.ETAT, SYGID_CONTENANT.DISPOSITION, SYGID_CONTENANT.DISPOSITIONPREVUE, " & _
                                                " SYGID_CONTENANT.DATETRANSFERT, SYGID_CONTENANT.DATEREELLE, SYGID_CONTENANT.DATEEXTREMES, SYGID_CONTENANT.IDEXPEDITEUR," & _
                                                " SYGID_CONTENANT.CONFIDENTIEL, SYGID_CONTENANT.CONSERVERHISTORIQUE, SYGID_CONTENANT.IDSERIEDECONTENANTS," & _
                                                " OBJET.IDUNITEADMINISTRATIVE, SYGID_CONTENANT.IDLOCALISATIONETENDUE, SYGID_CONTENANT.STATUT, SYGID_CONTENANT.IDDEPOT" & _
                                                " FROM  SYGID_CONTENANT" & _
                                                " INNER JOIN OBJET ON SYGID_CONTENANT.IDCONTENANT = OBJET.ID" & _
                                                " INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE "


    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    Private ReadOnly Property ConnectionOracle() As OracleConnection
        Get
            Return CType(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property


    ''' <summary>
    ''' Returns the containers from alIdContenant whose DISPOSITION is one of the convention's
    ''' destruction-type inactive retention periods. When the convention has no such period, nothing
    ''' is returned.
    ''' </summary>
    Public Function ObtenirIdContenantADetruire(ByVal alIdContenant As ArrayList, ByVal idConvention As Int64) As Commun.SortableBindingList(Of Contenant) Implements GED.DAL.IDeclassementContenantDAL.ObtenirIdContenantADetruire

        Dim alContenant As New Commun.SortableBindingList(Of Contenant)
        Dim cmd As New OracleCommand
        Dim results As OracleDataReader = Nothing

        Dim sql As String

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnectionOracle
        MyBase.Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHCONTENANT

        ' Only entries whose TypeDelais is DESTRUCTION go into the list. For example, inactive
        ' periods with Id 4 (DESTRUCTION), 7 (another type) and 9 (DESTRUCTION) give "4,9".
        Dim lstDelaisInactif As Commun.SortableBindingList(Of DelaisConservation) = DelaisConservationList.GetDelaisConservationInactifList(Session, idConvention)
        Dim strInDispositionInactif As String = ""
        If lstDelaisInactif.Count > 0 Then
            For Each delais As DelaisConservation In lstDelaisInactif
                If (delais.TypeDelais = DelaisType.DESTRUCTION) Then
                    strInDispositionInactif = strInDispositionInactif & delais.Id.ToString & ","
                End If
            Next
            strInDispositionInactif = strInDispositionInactif.TrimEnd(CType(",", Char))
        End If
        If strInDispositionInactif = "" Then
            ' 1 = 0 is never true, so with no destruction period the query returns no rows while
            ' remaining valid SQL that the AND below can extend.
            cmd.CommandText += " WHERE 1 = 0 "
        Else
            cmd.CommandText += " WHERE SYGID_CONTENANT.DISPOSITION in (" & strInDispositionInactif & ") "
        End If

        ' The id filter is built as literal text. Ids 12 and 15 give "AND
        ' SYGID_CONTENANT.IDCONTENANT IN (12,15)" once the trailing comma is trimmed.
        sql = "AND SYGID_CONTENANT.IDCONTENANT IN ("

        For Each id As Integer In alIdContenant
            sql &= id & ","
        Next

        ' The clause opens with AND, so it relies on one of the two WHERE variants above having
        ' been appended first.
        cmd.CommandText &= sql.TrimEnd(","c) & ")"
        Try

            results = cmd.ExecuteReader

            While results.Read
                'Suppression du test isdbnull qui fausse le comptage du nbre de resultats
                alContenant.Add(CreateContenantFromDataReader(results))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du Document Physique ID ")
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ObtenirIdContenantADetruire") + ex.Message, ex)

        Finally

            If results IsNot Nothing Then
                If results.IsClosed = False Then
                    results.Close()
                    results.Dispose()
                End If
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return alContenant
    End Function

    ''' <summary>
    ''' Counterpart of ObtenirIdContenantADetruire: same containers, but with DISPOSITION
    ''' outside the Final_Destruction periods. A row with a NULL DISPOSITION matches neither IN
    ''' nor NOT IN, so neither method returns it while the convention has such periods.
    ''' </summary>
    Public Function ObtenirIdContenantADeclasser(ByVal alIdContenant As ArrayList, ByVal idConvention As Int64) As Commun.SortableBindingList(Of Contenant) Implements GED.DAL.IDeclassementContenantDAL.ObtenirIdContenantADeclasser

        Dim alContenant As New Commun.SortableBindingList(Of Contenant)
        Dim cmd As New OracleCommand
        Dim results As OracleDataReader = Nothing
        Dim sql As String

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnectionOracle
        MyBase.Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHCONTENANT


        Dim lstDelaisInactif As Commun.SortableBindingList(Of DelaisConservation) = DelaisConservationList.GetDelaisConservationInactifList(Session, idConvention)
        Dim strInDispositionInactif As String = ""
        If lstDelaisInactif.Count > 0 Then
            For Each delais As DelaisConservation In lstDelaisInactif
                If (delais.TypeDelais = DelaisType.DESTRUCTION) Then
                    strInDispositionInactif = strInDispositionInactif & delais.Id.ToString & ","
                End If
            Next
            strInDispositionInactif = strInDispositionInactif.TrimEnd(CType(",", Char))
        End If
        If strInDispositionInactif = "" Then
            ' 1 = 1 keeps every listed container when the convention has no destruction period.
            ' This is the inverse of the 1 = 0 case in ObtenirIdContenantADetruire.
            cmd.CommandText += " WHERE 1 = 1 "
        Else
            ' Uses the same period list as the destruction query, but negated. With periods 4 and
            ' 9, a container whose DISPOSITION is 7 is returned here and one with 4 is not.
            cmd.CommandText += " WHERE SYGID_CONTENANT.DISPOSITION not in (" & strInDispositionInactif & ") "
        End If


        sql = "AND SYGID_CONTENANT.IDCONTENANT IN ("

        For Each id As Integer In alIdContenant
            sql &= id & ","
        Next

        cmd.CommandText &= sql.TrimEnd(","c) & ")"
        Try

            results = cmd.ExecuteReader

            While results.Read
                'Suppression du test isdbnull qui fausse le comptage du nbre de resultats
                alContenant.Add(CreateContenantFromDataReader(results))
            End While


        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du Contenant ID ")
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ObtenirIdContenantADeclasser") + ex.Message, ex)

        Finally

            If results IsNot Nothing Then
                If results.IsClosed = False Then
                    results.Close()
                    results.Dispose()
                End If
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return alContenant
    End Function


    ''' <summary>
    ''' Searches by criteria rather than by ids. A container qualifies when it is not deleted,
    ''' belongs to one administrative unit or to any unit of the convention, has its planned
    ''' disposition date within the range, has STATUT AVecPhysique and ETAT Inactif, and optionally
    ''' has a given DISPOSITION.
    ''' </summary>
    Public Function ObtenirContenantListselonRequete(ByVal mesValeurs As DeclassementContenantRecherche) As Commun.SortableBindingList(Of Contenant) Implements GED.DAL.IDeclassementContenantDAL.ObtenirContenantListselonRequete
        Dim dao As GED.DAL.IContenantDAL = GALMEZA.Weldarex.AlroTo.Ged.Contenant.GetDAL(Commun.DAL.DALFactory.GetInstance().OpenSession())
        Dim sql As String = String.Empty

        Dim alContenant As New Commun.SortableBindingList(Of Contenant)
        Dim cmd As New OracleCommand
        Dim results As OracleDataReader = Nothing
        Dim unite As String = mesValeurs.UniteAdmin
        Dim convention As String = mesValeurs.Convention

        cmd.CommandType = CommandType.Text
        cmd.Connection = ConnectionOracle
        MyBase.Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHCONTENANT
        ' The opening parenthesis groups all the following conditions and is closed after the last
        ' optional one. SUPPRIME <> 'O' also excludes rows whose SUPPRIME is NULL, because a
        ' comparison with NULL is not true in SQL.
        cmd.CommandText += " WHERE OBJET.SUPPRIME <> 'O' AND ("

        ' A UniteAdmin of zero means no unit was chosen. In that case every unit whose
        ' IDCONVENTION equals mesValeurs.Convention is accepted instead.
        If mesValeurs.UniteAdmin <> CType(Nothing, Int32) Then
            cmd.CommandText += " OBJET.IDUNITEADMINISTRATIVE = :monUnitAdmin "
            OraCommon.AddParamToCommand(cmd, "monUnitAdmin", OracleDbType.Int64, mesValeurs.UniteAdmin)

        Else
            cmd.CommandText += " SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE IN ( SELECT SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE FROM SYGID_UNITEADMINISTRATIVE WHERE SYGID_UNITEADMINISTRATIVE.IDCONVENTION = :maConvention )"
            OraCommon.AddParamToCommand(cmd, "maConvention", OracleDbType.Int64, mesValeurs.Convention)
        End If

        ' BETWEEN includes both ends, so a DISPOSITIONPREVUE equal to DateDebut or DateFin
        ' qualifies. Parameters are added in the order their placeholders appear in the text,
        ' which matters because a new OracleCommand binds by position by default.
        cmd.CommandText += " AND SYGID_CONTENANT.DISPOSITIONPREVUE BETWEEN :maDateDebut "
        OraCommon.AddParamToCommand(cmd, "maDateDebut", OracleDbType.Date, mesValeurs.DateDebut)
        cmd.CommandText += " AND :maDateFin "
        OraCommon.AddParamToCommand(cmd, "maDateFin", OracleDbType.Date, mesValeurs.DateFin)

        cmd.CommandText += " AND SYGID_CONTENANT.STATUT = :monStatut"
        OraCommon.AddParamToCommand(cmd, "monStatut", OracleDbType.Int16, Contenant.STATUT.AVecPhysique)

        cmd.CommandText += " AND SYGID_CONTENANT.ETAT = :monEtat"
        ' ETAT is compared as character data, so the enum value is converted to a string before it
        ' is bound.
        OraCommon.AddParamToCommand(cmd, "monEtat", OracleDbType.Char, CStr(Contenant.ETAT.Inactif))

        ' A Disposition of zero skips this filter, so containers of every disposition are
        ' returned.
        If mesValeurs.Disposition <> CType(Nothing, Int32) Then
            cmd.CommandText += " AND SYGID_CONTENANT.DISPOSITION = :Disposition"
            OraCommon.AddParamToCommand(cmd, "Disposition", OracleDbType.Int64, mesValeurs.Disposition)
        End If

        cmd.CommandText += " ) "

        Try

            results = cmd.ExecuteReader

            While results.Read

                'Suppression du test isdbnull qui fausse le comptage du nbre de resultats
                alContenant.Add(CreateContenantFromDataReader(results))

            End While


        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirDossierPhysiqueList'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ObtenirDossierPhysiqueList") + ex.Message, ex)

        Finally

            If results IsNot Nothing Then
                If results.IsClosed = False Then
                    results.Close()
                    results.Dispose()
                End If
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return alContenant
    End Function

    ''' <summary>
    ''' Maps one reader row to a Contenant by column position, following SQLFETCHCONTENANT. A NULL
    ''' column leaves the matching property as the constructor set it, and text columns pass through
    ''' EncodeString before assignment. After the columns are read, the depot, object and unit
    ''' lookups run once for every row.
    ''' </summary>
    Private Function CreateContenantFromDataReader(ByRef objReader As OracleDataReader) As Contenant

        Dim objdr As OracleDataReader

        Dim oContenant As New Contenant()

        objdr = objReader

        If Not objdr.IsDBNull(0) Then oContenant.IdContenant = objdr.GetInt64(0)
        If Not objdr.IsDBNull(1) Then oContenant.IdConvention = objdr.GetInt64(1)
        If Not objdr.IsDBNull(2) Then oContenant.NoContenant = Me.EncodeString(objdr.GetString(2))
        If Not objdr.IsDBNull(3) Then oContenant.IdTypeDeContenant = objdr.GetInt64(3)
        If Not objdr.IsDBNull(4) Then oContenant.TypeContenuCourant = Me.EncodeString(objdr.GetString(4))
        If Not objdr.IsDBNull(5) Then oContenant.description = Me.EncodeString(objdr.GetString(5))
        If Not objdr.IsDBNull(6) Then oContenant.EtatCourant = Me.EncodeString(objdr.GetString(6))
        If Not objdr.IsDBNull(7) Then oContenant.DispositionCourant = objdr.GetInt64(7)
        If Not objdr.IsDBNull(8) Then oContenant.DispositionPrevu = objdr.GetDateTime(8)
        If Not objdr.IsDBNull(9) Then oContenant.DateTransfert = objdr.GetDateTime(9)
        If Not objdr.IsDBNull(10) Then oContenant.DateReelle = objdr.GetDateTime(10)
        If Not objdr.IsDBNull(11) Then oContenant.DateExtreme = Me.EncodeString(objdr.GetString(11))
        If Not objdr.IsDBNull(12) Then oContenant.IdExpediteur = objdr.GetInt64(12)
        If Not objdr.IsDBNull(13) Then oContenant.Confidentiel = Me.EncodeString(objdr.GetString(13))
        If Not objdr.IsDBNull(14) Then oContenant.ConserverHistorique = Me.EncodeString(objdr.GetString(14))
        If Not objdr.IsDBNull(15) Then oContenant.IdSerieDeContenants = objdr.GetInt64(15)
        If Not objdr.IsDBNull(16) Then oContenant.IdUniteAdministrative = objdr.GetInt64(16)
        If Not objdr.IsDBNull(17) Then oContenant.IdLocalisationEtendue = objdr.GetInt64(17)
        If Not objdr.IsDBNull(18) Then
            ' STATUT is read as text and converted with CInt. A non-numeric value raises an
            ' exception inside the caller's Try, where it is wrapped in DALException.
            oContenant.StatutCourant = CInt(Me.EncodeString(objdr.GetString(18)))
        End If
        If Not objdr.IsDBNull(19) Then oContenant.IdDepot = objdr.GetInt64(19)

        ' The depot code comes from IdDepot when it is set. Otherwise it comes from the depot of
        ' the extended location, and a depot that is not found leaves CodeDepot unset. When
        ' neither id is set, CodeDepot is empty text.
        If oContenant.IdDepot > 0 Then
            Dim depot As Depot = DepotContexte.ObtenirUnDepot(Session, oContenant.IdDepot)
            oContenant.CodeDepot = depot.Code
        ElseIf oContenant.IdLocalisationEtendue > 0 Then
            Dim LE As LocalisationEtendue
            LE = New LocalisationEtendueContexte().ObtenirLocalisationEtendue(oContenant.IdLocalisationEtendue, False)
            Dim depot As Depot = DepotContexte.ObtenirUnDepot(Session, LE.IdDepot)
            If depot IsNot Nothing Then
                oContenant.CodeDepot = depot.Code
            End If
        Else
            oContenant.CodeDepot = String.Empty
        End If

        FetchObjet(oContenant)

        ' Comparing an Int64 with Nothing means comparing it with 0, so a unit id of 0 skips the
        ' lookup and leaves CodeUniteAdministrative unset.
        If oContenant.IdUniteAdministrative <> Nothing Then
            oContenant.CodeUniteAdministrative = UniteAdministrative.GetUniteAdministrative(Session, oContenant.IdUniteAdministrative).Code
        End If

        Return (oContenant)

    End Function

    ''' <summary>
    ''' Sets ETAT on one container. When DateReelleModif is True, it also sets DATEREELLE to the
    ''' current local date and time. The affected row count is not checked, so an unknown id updates
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub MAJEtatContenant(ByVal idContenant As Int64, ByVal Etat As Int64, ByVal DateReelleModif As Boolean) Implements GED.DAL.IDeclassementContenantDAL.MAJEtatContenant

        Dim cmd As New OracleCommand

        Try

            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnectionOracle
            MyBase.Session.BindToTransaction(cmd)

            cmd.CommandText = "UPDATE SYGID_CONTENANT SET "
            ' Placeholders are appended in the same order as their parameters (Etat, then the
            ' optional DateReelle, then idContenant), which positional binding needs whenever the
            ' optional clause is present.
            cmd.CommandText += "ETAT = :Etat"
            OraCommon.AddParamToCommand(cmd, "Etat", OracleDbType.Int16, Etat)
            If DateReelleModif Then
                cmd.CommandText += ", DATEREELLE = :DateReelle"
                OraCommon.AddParamToCommand(cmd, "DateReelle", OracleDbType.Date, Now)
            End If

            cmd.CommandText += " WHERE IDCONTENANT = :idContenant"
            OraCommon.AddParamToCommand(cmd, "idContenant", OracleDbType.Int64, idContenant)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction MAJEtatContenant", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "MAJEtatContenant") + ex.Message, ex)

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub


End Class
