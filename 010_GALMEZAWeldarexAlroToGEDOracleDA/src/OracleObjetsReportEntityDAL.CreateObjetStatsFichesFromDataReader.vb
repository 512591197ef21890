' Turns rows from Oracle data readers into ObjetsReportEntity instances for object reports,
' statistics and transmission sheets, each private function handling one row layout and reading
' columns strictly by ordinal. Every function creates a fresh entity and copies the columns that
' are not null into it. Null columns mostly keep the entity's defaults, and most text columns pass
' through EncodeString. Several functions also make extra calls for each row to
' Calendrier.GetCalendrierCodeClassComplet, DossierPhysique.ObtenirDossierPhysiqueSimple or
' GetNbrObjets, so building one entity can cost more lookups. The reader must already be
' positioned on a row, and the query's column order must match the ordinals used here, which in
' some functions change meaning with the object type.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Facades

Partial Public Class OracleObjetsReportEntityDAL
    Inherits OracleObjetDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetsReportEntityDAL

    ''' <summary>
    ''' Création d'un objet à partir d'un oracle data reader.
    ''' </summary>
    ''' <param name="objReader">Oracle data reader à utiliser.</param>
    ''' <returns>L'objet créé.</returns>
    ''' <remarks></remarks>
    Private Function CreateObjetFromDataReader(ByVal oSession As DALSession, _
                                               ByRef objReader As OracleDataReader, _
                                               ByVal objectType As String) As ObjetsReportEntity
        ' Builds one report entity from the current row. Columns 0 to 8 describe the object and
        ' its parent, while columns 10 and above are read according to the object type, so the
        ' query must place each type's values at the positions used below. The session passed in
        ' is stored on the entity and reused for the volume lookup at the end.
        Dim objObjetsReport As New ObjetsReportEntity
        With objReader
            objObjetsReport.OSession = oSession
            If Not .IsDBNull(0) Then
                objObjetsReport.Convention = EncodeString(.GetString(0))
            End If
            If Not .IsDBNull(1) Then
                objObjetsReport.ObjId = .GetInt64(1)
            End If
            If Not .IsDBNull(2) Then
                objObjetsReport.ObjTitre = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                objObjetsReport.ObjDescription = EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                'type objet
                Dim typeCode As Decimal
                typeCode = .GetDecimal(4)
                ' The Oracle number arrives as a Decimal and is converted to Long through its text
                ' form, e.g. 3D prints as "3" and parses to 3L. ObjType must be set here because
                ' every later branch tests it.
                objObjetsReport.ObjType = Long.Parse(typeCode.ToString)
            End If


            If Not .IsDBNull(5) Then
                'IdParent
                objObjetsReport.ObjIdParent = .GetInt64(5)
            End If
            If Not .IsDBNull(6) Then
                'Titre parent
                objObjetsReport.ObjTitreParent = EncodeString(.GetString(6))
            End If
            If Not .IsDBNull(7) Then
                'Description parent
                objObjetsReport.ObjDescriptionParent = EncodeString(.GetString(7))
            End If
            'type objet parent

            If Not .IsDBNull(8) Then
                'type objet
                Dim typeParentCode As Decimal
                typeParentCode = .GetDecimal(8)
                objObjetsReport.ObjTypeParent = Long.Parse(typeParentCode.ToString)
            End If

            ' The classification code is not read from the row but computed by
            ' Calendrier.GetCalendrierCodeClassComplet from an id. A Fichier gets both its own
            ' code (its id, with the title in column 10) and its parent's code (the parent id,
            ' with the title in column 12).
            If objObjetsReport.ObjType = GEDObjetTypes.Fichier Then
                If Not .IsDBNull(1) Then
                    'code classification id
                    objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjId)
                End If
                If Not .IsDBNull(10) Then
                    'code classification titre
                    objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(10))
                End If
                If Not .IsDBNull(5) Then
                    'code classification id parent
                    objObjetsReport.ObjCodeClassParent = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjIdParent)
                End If
                If Not .IsDBNull(12) Then
                    'code classification titre parent
                    objObjetsReport.ObjCodeClassTitreParent = EncodeString(.GetString(12))
                End If
            Else
                ' For the other types only ObjCodeClass and ObjCodeClassTitre are filled.
                ' Documents physiques and emails borrow their parent's code and the parent title
                ' in column 12, a dossier physique uses its own id and column 10, and any other
                ' type leaves both fields unset.
                Select Case objObjetsReport.ObjType
                    Case GEDObjetTypes.DocumentPhysique
                        ' Testing column 5 rather than ObjIdParent means the lookup runs only when
                        ' the row actually carried a parent id.
                        If Not .IsDBNull(5) Then
                            'code classification id parent
                            objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjIdParent)
                        End If
                        If Not .IsDBNull(12) Then
                            'code classification titre parent
                            objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(12))
                        End If

                    Case GEDObjetTypes.DossierPhysique
                        If Not .IsDBNull(1) Then
                            'code classification id
                            objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjId)
                        End If
                        If Not .IsDBNull(10) Then
                            'code classification titre
                            objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(10))
                        End If

                    Case GEDObjetTypes.Email
                        If Not .IsDBNull(5) Then
                            'code classification id parent
                            objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjIdParent)
                        End If
                        If Not .IsDBNull(12) Then
                            'code classification titre parent
                            objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(12))
                        End If
                End Select
            End If

            ' The UA columns move with the type. A document physique takes them from 18 and 19,
            ' which the Fichier, DossierPhysique and Email branches below read as state, copy type
            ' or sender, while every other type reads them from 13 and 14.
            If objObjetsReport.ObjType = GEDObjetTypes.DocumentPhysique Then
                If Not .IsDBNull(18) Then
                    'UA 
                    objObjetsReport.ObjUA = EncodeString(.GetString(18))
                End If
                If Not .IsDBNull(19) Then
                    'Titre UA
                    objObjetsReport.ObjUATitre = EncodeString(.GetString(19))
                End If
            Else
                If Not .IsDBNull(13) Then
                    'UA 
                    objObjetsReport.ObjUA = EncodeString(.GetString(13))
                End If
                If Not .IsDBNull(14) Then
                    'Titre UA
                    objObjetsReport.ObjUATitre = EncodeString(.GetString(14))
                End If
            End If
            ' Metadata columns 15 to 17 are read the same way for every object type.
            If Not .IsDBNull(15) Then
                'Meta Id
                objObjetsReport.MetaId = .GetInt64(15)
            End If

            If Not .IsDBNull(16) Then
                'Meta Titre
                objObjetsReport.MetaTitre = EncodeString(.GetString(16))
            End If
            If Not .IsDBNull(17) Then
                'Meta Valeure
                objObjetsReport.MetaValeure = EncodeString(.GetString(17))
            End If

            'on récupère l'état et l'exemplaire du dossier ou du courrier en fonction
            'du type de l'objet
            Select Case objObjetsReport.ObjType
                ' GetDecimal on column 18 requires a state that is not null for every Fichier row.
                ' A code matching none of the five EtatsCalendrier values leaves Etat unset.
                Case GEDObjetTypes.Fichier
                    'Etat du dossier
                    Dim etatCode As Decimal
                    etatCode = .GetDecimal(18)
                    If etatCode = Commun.EtatsCalendrier.ACTIF Then
                        objObjetsReport.Etat = "Actif"
                    ElseIf etatCode = Commun.EtatsCalendrier.SEMI_ACTIF Then
                        objObjetsReport.Etat = "Semi-Actif"
                    ElseIf etatCode = Commun.EtatsCalendrier.INACTIF Then
                        objObjetsReport.Etat = "Inactif"
                    ElseIf etatCode = Commun.EtatsCalendrier.DETRUIT Then
                        objObjetsReport.Etat = "Détruit"
                    ElseIf etatCode = Commun.EtatsCalendrier.VERSE Then
                        objObjetsReport.Etat = "Versé"
                    End If

                    ' For a Fichier, column 19 holds the document date, whereas for a dossier
                    ' physique the same column holds the copy type.
                    If Not .IsDBNull(19) Then
                        'Date Document
                        objObjetsReport.DateDocument = .GetDateTime(19)
                    End If

                Case GEDObjetTypes.DossierPhysique
                    'Etat du dossier
                    Dim etatCode As Decimal
                    ' Same state mapping as for a Fichier, again requiring a value in column 18
                    ' that is not null.
                    etatCode = .GetDecimal(18)
                    If etatCode = Commun.EtatsCalendrier.ACTIF Then
                        objObjetsReport.Etat = "Actif"
                    ElseIf etatCode = Commun.EtatsCalendrier.SEMI_ACTIF Then
                        objObjetsReport.Etat = "Semi-Actif"
                    ElseIf etatCode = Commun.EtatsCalendrier.INACTIF Then
                        objObjetsReport.Etat = "Inactif"
                    ElseIf etatCode = Commun.EtatsCalendrier.DETRUIT Then
                        objObjetsReport.Etat = "Détruit"
                    ElseIf etatCode = Commun.EtatsCalendrier.VERSE Then
                        objObjetsReport.Etat = "Versé"
                    End If
                    ' A null copy type gives an empty Exemplaire, while a non-null code other than
                    ' SECONDAIRE or PRIMAIRE leaves the property untouched, so the two cases can
                    ' look different to consumers.
                    If Not .IsDBNull(19) Then
                        Dim typeExemplaire As Decimal
                        typeExemplaire = .GetDecimal(19)
                        If typeExemplaire = Commun.ExemplaireTypes.SECONDAIRE Then
                            'secondaire = 1
                            objObjetsReport.Exemplaire = "Secondaire"
                        ElseIf typeExemplaire = Commun.ExemplaireTypes.PRIMAIRE Then
                            'principal = 2
                            objObjetsReport.Exemplaire = "Principal"
                        End If
                    Else
                        objObjetsReport.Exemplaire = ""
                    End If

                    ' Columns 20 to 35 hold the opening and closing dates and the physical
                    ' location pieces. They are read only for a dossier physique, and each null
                    ' leaves its field at the entity default.
                    If Not .IsDBNull(20) Then
                        objObjetsReport.DateOuverture = .GetDateTime(20)
                    End If
                    If Not .IsDBNull(21) Then
                        objObjetsReport.DateFermeture = .GetDateTime(21)
                    End If
                    If Not .IsDBNull(22) Then
                        objObjetsReport.DescriptionLocalisation = EncodeString(.GetString(22))
                    End If
                    If Not .IsDBNull(23) Then
                        objObjetsReport.Local = EncodeString(.GetString(23))
                    End If
                    If Not .IsDBNull(24) Then
                        objObjetsReport.Rangee = EncodeString(.GetString(24))
                    End If
                    If Not .IsDBNull(25) Then
                        objObjetsReport.Etagere = EncodeString(.GetString(25))
                    End If
                    If Not .IsDBNull(26) Then
                        objObjetsReport.Tablette = EncodeString(.GetString(26))
                    End If
                    If Not .IsDBNull(27) Then
                        objObjetsReport.Classeur = EncodeString(.GetString(27))
                    End If
                    If Not .IsDBNull(28) Then
                        objObjetsReport.Tiroir = EncodeString(.GetString(28))
                    End If
                    If Not .IsDBNull(29) Then
                        objObjetsReport.Boite = EncodeString(.GetString(29))
                    End If
                    If Not .IsDBNull(30) Then
                        objObjetsReport.MicroFilm = EncodeString(.GetString(30))
                    End If
                    If Not .IsDBNull(31) Then
                        objObjetsReport.Disposition = EncodeString(.GetString(31))
                    End If
                    If Not .IsDBNull(32) Then
                        objObjetsReport.Reference = EncodeString(.GetString(32))
                    End If
                    If Not .IsDBNull(33) Then
                        objObjetsReport.Depot = EncodeString(.GetString(33))
                    End If
                    If Not .IsDBNull(34) Then
                        objObjetsReport.NoContenant = EncodeString(.GetString(34))
                    End If
                    If Not .IsDBNull(35) Then
                        objObjetsReport.DescriptionContenant = EncodeString(.GetString(35))
                    End If

                ' An email reuses columns 18 to 21 for sender, body and dates. The body is stored
                ' as read, without EncodeString.
                Case GEDObjetTypes.Email
                    If Not .IsDBNull(18) Then
                        objObjetsReport.From_ = EncodeString(.GetString(18))
                    End If

                    If Not .IsDBNull(19) Then
                        objObjetsReport.Message = .GetString(19)
                    End If

                    ' DateEmail takes column 20 when present and falls back to column 21, e.g. a
                    ' row with column 20 null and column 21 set gets column 21's date. With both
                    ' null, DateEmail stays unset.
                    If Not .IsDBNull(20) Then
                        objObjetsReport.DateEmail = .GetDateTime(20)
                    ElseIf Not .IsDBNull(21) Then
                        objObjetsReport.DateEmail = .GetDateTime(21)
                    End If

            End Select

            'on récupére le volume dans le dossier physique
            If objObjetsReport.ObjType = GEDObjetTypes.DossierPhysique Then

                ' Volume comes from a separate DossierPhysique.ObtenirDossierPhysiqueSimple call
                ' for each row, using the same session. A dossier physique passes its own id, and
                ' a document physique passes its parent's id to reach the containing dossier.
                objObjetsReport.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetsReport.ObjId, oSession).Volume

            ElseIf objObjetsReport.ObjType = GEDObjetTypes.DocumentPhysique Then
                objObjetsReport.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetsReport.ObjIdParent, oSession).Volume
            Else
                ' Every other type gets 0 here, whereas GetFicheTransmissionFromDataReader uses
                ' Long.MinValue for the same case.
                objObjetsReport.Volume = 0
            End If
            'Volume

        End With

        Return objObjetsReport
    End Function

    ''' <summary>
    ''' Création d'un objet de statistiques par répondant à partir d'un oracle data reader.
    ''' </summary>
    ''' <param name="objReader">Oracle data reader à utiliser.</param>
    ''' <returns>L'objet créé.</returns>
    ''' <remarks></remarks>
    Private Function CreateStatsRepondantFromDataReader(ByVal oSession As DALSession, _
                                                        ByRef objReader As OracleDataReader, ByVal idConvention As Int64, ByVal ucDateReceptionDe As DateTime, ByVal ucDateReceptionA As DateTime) As ObjetsReportEntity
        ' Builds one statistics row per respondent, with the respondent from column 0 and the
        ' convention from column 1. The object count is not taken from the row; it comes from
        ' GetNbrObjets for the given convention id and reception date range.
        Dim oObj As New ObjetsReportEntity
        With objReader
            oObj.OSession = oSession

            If Not .IsDBNull(0) Then
                oObj.Repondant = EncodeString(.GetString(0))
            Else
                ' An empty string instead of Nothing keeps Repondant defined for the GetNbrObjets
                ' call below and for display.
                oObj.Repondant = ""
            End If

            If Not .IsDBNull(1) Then
                oObj.Convention = EncodeString(.GetString(1))
            End If
            ' GetNbrObjets is called once per row, with the respondent just read as one of its
            ' arguments.
            oObj.NbrObjets = GetNbrObjets(idConvention, oObj.Repondant, ucDateReceptionDe, ucDateReceptionA)
        End With
        Return oObj
    End Function

    Private Function CreateStatsEliminationFromDataReader(ByVal oSession As DALSession, _
                                                          ByRef objReader As OracleDataReader) As ObjetsReportEntity
        ' Builds one elimination statistics row: convention, UA code and UA description, then five
        ' per-type counts in columns 3 to 7.
        Dim oObj As New ObjetsReportEntity
        With objReader
            oObj.OSession = oSession

            If Not .IsDBNull(0) Then
                oObj.Convention = EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                oObj.UACode = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then
                oObj.UADescription = EncodeString(.GetString(2))
            End If

            If Not .IsDBNull(3) Then
                ' Counts go through GetValue and ToString before Long.Parse, so any integral
                ' numeric type the provider returns parses the same way, e.g. an aggregate 42
                ' returned as Decimal prints as "42" and becomes 42L. A null count leaves the
                ' field at its default.
                oObj.NbrObjetsType2 = Long.Parse(.GetValue(3).ToString())
            End If

            If Not .IsDBNull(4) Then
                oObj.NbrObjetsType7 = Long.Parse(.GetValue(4).ToString())
            End If
            If Not .IsDBNull(5) Then
                oObj.NbrObjetsType8 = Long.Parse(.GetValue(5).ToString())
            End If
            If Not .IsDBNull(6) Then
                oObj.NbrObjetsType11 = Long.Parse(.GetValue(6).ToString())
            End If
            If Not .IsDBNull(7) Then
                oObj.NbrObjetsType13 = Long.Parse(.GetValue(7).ToString())
            End If
        End With
        Return oObj
    End Function

    ''' <summary>
    ''' Création d'un objet de type Classe à partir d'un objet avec le minimum d'informations à partir d'un oracle data reader.
    ''' </summary>
    ''' <param name="objReader">Oracle data reader à utiliser.</param>
    ''' <returns>L'objet créé.</returns>
    ''' <remarks></remarks>
    Private Function CreateReferencesObjetFromDataReader(ByVal oSession As DALSession, _
                                                         ByRef objReader As OracleDataReader) As ObjetsReportEntity
        ' Builds a minimal entity for references. The report ObjId comes from column 0, and the
        ' GEDObjet fields (ID, type, Titre, Description, IDParent) come from columns 1 to 5.
        ' Because ObjId and ID come from separate columns, they can hold different values.
        Dim objObjetsReport As New ObjetsReportEntity
        With objReader
            objObjetsReport.OSession = oSession
            If Not .IsDBNull(0) Then
                objObjetsReport.ObjId = .GetInt64(0)
            End If
            If Not .IsDBNull(1) Then
                ' ID, Titre, Description and IDParent are assigned through the GEDObjet type,
                ' which these casts show ObjetsReportEntity to be. ObjTitre and ObjDescription are
                ' not filled by this function.
                DirectCast(objObjetsReport, GEDObjet).ID = .GetInt64(1)
            End If
            If Not .IsDBNull(2) Then
                ' Uses the same Decimal-to-text-to-Long conversion as CreateObjetFromDataReader.
                objObjetsReport.ObjType = Long.Parse(.GetDecimal(2).ToString)
            End If
            If Not .IsDBNull(3) Then
                DirectCast(objObjetsReport, GEDObjet).Titre = EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                DirectCast(objObjetsReport, GEDObjet).Description = EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                DirectCast(objObjetsReport, GEDObjet).IDParent = .GetInt64(5)
            End If
        End With

        Return objObjetsReport
    End Function


    Private Function GetFicheTransmissionFromDataReader(ByVal oSession As DALSession, ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity
        ' Builds one transmission sheet row. Its layout differs from CreateObjetFromDataReader:
        ' creation date in column 2, copy type in 6, sequence in 7 and task fields in 21 to 24.
        ' taskNumberActivate is copied onto the entity unchanged.
        Dim objObjetsReport As New ObjetsReportEntity
        ' numTache keeps column 23 only long enough to choose the task number below, and stays 0
        ' when the column is null.
        Dim numTache As Int64 = 0

        With objReader
            objObjetsReport.OSession = oSession

            If Not .IsDBNull(0) Then
                objObjetsReport.Convention = EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objObjetsReport.ObjId = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                objObjetsReport.DateCreation = .GetDateTime(2)
            End If

            If Not .IsDBNull(3) Then
                objObjetsReport.ObjTitre = EncodeString(.GetString(3))
            End If
            If Not .IsDBNull(4) Then
                objObjetsReport.ObjDescription = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                'type objet
                Dim typeCode As Decimal
                typeCode = .GetDecimal(5)
                objObjetsReport.ObjType = Long.Parse(typeCode.ToString)
            End If

            If Not .IsDBNull(6) Then
                Dim exemplaireCode As Decimal
                exemplaireCode = .GetDecimal(6)
                ' The copy type becomes a one-letter code ("S" or "P") instead of the words used
                ' for dossiers physiques. Null gives "", and any other code leaves the field
                ' unset.
                If exemplaireCode = Commun.ExemplaireTypes.SECONDAIRE Then
                    'secondaire = 1
                    objObjetsReport.ObjTypeExemplaire = "S"
                ElseIf exemplaireCode = Commun.ExemplaireTypes.PRIMAIRE Then
                    'principal = 2
                    objObjetsReport.ObjTypeExemplaire = "P"
                End If
            Else
                objObjetsReport.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(7) Then
                ' The sequence is stored with a leading space, e.g. an encoded value "12" becomes
                ' " 12". A null sequence leaves the field unset, so no space is added.
                objObjetsReport.ObjSequence = " " + EncodeString(.GetString(7))
            End If

            ' Only a Fichier or a document physique gets a classification code and UA. Both
            ' compute the code from the object's own id but read the title and UA from different
            ' columns (9, 12, 13 versus 11, 14, 15), and other types keep these fields unset.
            If objObjetsReport.ObjType = GEDObjetTypes.Fichier Then
                If Not .IsDBNull(1) Then
                    'code classification id
                    objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjId)
                End If
                If Not .IsDBNull(9) Then
                    'code classification titre
                    objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(9))
                End If

                If Not .IsDBNull(12) Then
                    objObjetsReport.ObjUA = EncodeString(.GetString(12))
                End If
                If Not .IsDBNull(13) Then
                    objObjetsReport.ObjUATitre = EncodeString(.GetString(13))
                End If

            ElseIf objObjetsReport.ObjType = GEDObjetTypes.DocumentPhysique Then

                If Not .IsDBNull(1) Then
                    'code classification id
                    objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjId)
                End If
                If Not .IsDBNull(11) Then
                    'code classification titre
                    objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(11))
                End If
                If Not .IsDBNull(14) Then
                    objObjetsReport.ObjUA = EncodeString(.GetString(14))
                End If
                If Not .IsDBNull(15) Then
                    objObjetsReport.ObjUATitre = EncodeString(.GetString(15))
                End If
            End If

            If Not .IsDBNull(16) Then
                objObjetsReport.MetaId = .GetInt64(16)
            End If

            If Not .IsDBNull(17) Then
                objObjetsReport.MetaTitre = EncodeString(.GetString(17))
            End If
            If Not .IsDBNull(18) Then
                objObjetsReport.MetaValeure = EncodeString(.GetString(18))
            End If

            ' The parent id is stored on GEDObjet.IDParent rather than ObjIdParent, and the volume
            ' lookup below reads it from there.
            If Not .IsDBNull(19) Then
                DirectCast(objObjetsReport, GEDObjet).IDParent = .GetInt64(19)
            End If

            If Not .IsDBNull(20) Then
                objObjetsReport.DateDocument = .GetDateTime(20)
            End If

            If Not .IsDBNull(21) Then
                objObjetsReport.IdTache = .GetInt64(21)
            End If

            If Not .IsDBNull(22) Then
                objObjetsReport.IdTacheParent = .GetInt64(22)
            End If

            If Not .IsDBNull(23) Then
                numTache = .GetInt64(23)
            End If

            If Not .IsDBNull(24) Then
                ' Convert.ToInt32 rounds a fractional Decimal to the nearest integer, with halves
                ' going to the even value, and throws OverflowException outside the Int32 range.
                objObjetsReport.RangTache = Convert.ToInt32(.GetDecimal(24))
            End If


            ' A task whose parent id is 0 shows its own number from column 23, while a subtask
            ' shows its rank from column 24. For example, IdTacheParent 0 with numTache 57 gives
            ' TaskNumber 57, and IdTacheParent 12 with RangTache 3 gives 3.
            If objObjetsReport.IdTacheParent = 0 Then
                objObjetsReport.TaskNumber = numTache
            Else
                objObjetsReport.TaskNumber = objObjetsReport.RangTache
            End If

            objObjetsReport.TaskNumberActivate = taskNumberActivate

            'on récupére le volume dans le dossier physique
            If objObjetsReport.ObjType = GEDObjetTypes.DossierPhysique Then

                objObjetsReport.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(objObjetsReport.ObjId, oSession).Volume

            ElseIf objObjetsReport.ObjType = GEDObjetTypes.DocumentPhysique Then
                ' The document's container is taken from the IDParent set from column 19 above, so
                ' that assignment must stay before this lookup.
                objObjetsReport.Volume = DossierPhysique.ObtenirDossierPhysiqueSimple(DirectCast(objObjetsReport, GEDObjet).IDParent, oSession).Volume
            Else
                ' Long.MinValue marks types without a volume, where CreateObjetFromDataReader uses
                ' 0 instead.
                objObjetsReport.Volume = Long.MinValue
            End If

            ' These text fields are not read from this row layout, so they are set to String.Empty
            ' to give consumers empty strings rather than Nothing.
            objObjetsReport.Repondant = String.Empty
            objObjetsReport.TitreMeta = String.Empty
            objObjetsReport.Organisme = String.Empty
            objObjetsReport.Provenance = String.Empty
            objObjetsReport.DossierBSM = String.Empty
            objObjetsReport.SyGID_SC = String.Empty

            objObjetsReport.NomAuteurOrganisme = String.Empty
            objObjetsReport.NomCopieConformeOrganisme = String.Empty
            objObjetsReport.Destinataire = String.Empty

        End With
        Return objObjetsReport
    End Function

    Private Function CreateFichesTransmissionFromDataReaderParCommande(ByRef objReader As OracleDataReader, ByVal taskNumberActivate As Boolean) As ObjetsReportEntity

        ' Builds one row of the per-order transmission listing. Unlike the other builders it
        ' receives no session, so OSession is never assigned here. Order, action and task details
        ' come from columns 19 to 30.
        Dim objObjetsReport As New ObjetsReportEntity

        With objReader

            If Not .IsDBNull(0) Then
                objObjetsReport.Convention = EncodeString(.GetString(0))
            End If

            If Not .IsDBNull(1) Then
                objObjetsReport.ObjId = .GetInt64(1)
            End If

            If Not .IsDBNull(2) Then
                objObjetsReport.DateCreation = .GetDateTime(2)
            End If

            If Not .IsDBNull(3) Then
                objObjetsReport.ObjTitre = EncodeString(.GetString(3))
            End If

            If Not .IsDBNull(4) Then
                objObjetsReport.ObjDescription = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                ' CLng converts the Decimal directly and rounds any fraction to the nearest
                ' integer with halves going to even, e.g. 2.5 becomes 2, instead of going through
                ' text as the other builders do.
                objObjetsReport.ObjType = CLng(.GetDecimal(5))
            End If

            If Not .IsDBNull(6) Then
                Dim exemplaireCode As Decimal
                exemplaireCode = .GetDecimal(6)
                If exemplaireCode = Commun.ExemplaireTypes.SECONDAIRE Then
                    'secondaire = 1
                    objObjetsReport.ObjTypeExemplaire = "S"
                ElseIf exemplaireCode = Commun.ExemplaireTypes.PRIMAIRE Then
                    'principal = 2
                    objObjetsReport.ObjTypeExemplaire = "P"
                End If
            Else
                objObjetsReport.ObjTypeExemplaire = ""
            End If

            If Not .IsDBNull(7) Then
                objObjetsReport.ObjSequence = " " + EncodeString(.GetString(7))
            End If

            ' The classification code is computed for every object type here, whereas
            ' GetFicheTransmissionFromDataReader computes it only for Fichier and
            ' DocumentPhysique.
            If Not .IsDBNull(1) Then
                'code classification id
                objObjetsReport.ObjCodeClass = Calendrier.GetCalendrierCodeClassComplet(objObjetsReport.ObjId)
            End If

            If Not .IsDBNull(9) Then
                'code classification titre
                objObjetsReport.ObjCodeClassTitre = EncodeString(.GetString(9))
            End If

            If Not .IsDBNull(10) Then
                objObjetsReport.ObjUA = EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                objObjetsReport.ObjUATitre = EncodeString(.GetString(11))
            End If

            If Not .IsDBNull(12) Then
                objObjetsReport.Repondant = EncodeString(.GetString(12))
            End If

            If Not .IsDBNull(13) Then
                ' The reception date arrives as text and is parsed by CDate under the current
                ' culture. A string that culture cannot read raises InvalidCastException.
                objObjetsReport.DateReception = CDate(EncodeString(.GetString(13)))
            End If

            If Not .IsDBNull(14) Then
                objObjetsReport.DossierBSM = EncodeString(.GetString(14))
            End If


            If Not .IsDBNull(15) Then
                objObjetsReport.NomAuteurOrganisme = EncodeString(.GetString(15))
            End If

            If Not .IsDBNull(16) Then
                objObjetsReport.NomCopieConformeOrganisme = EncodeString(.GetString(16))
            End If

            If Not .IsDBNull(17) Then
                objObjetsReport.Destinataire = EncodeString(.GetString(17))
            End If

            If Not .IsDBNull(18) Then
                ' Column 18 carries the convention id, and it is stored in IDParent.
                DirectCast(objObjetsReport, GEDObjet).IDParent = .GetInt64(18)   'idconv
            End If

            If Not .IsDBNull(19) Then
                objObjetsReport.IdTacheCommande = .GetInt64(19)
            End If
            If Not .IsDBNull(20) Then
                objObjetsReport.IdTacheAction = .GetInt64(20)
            End If
            If Not .IsDBNull(21) Then
                ' TaskNumber comes straight from column 21, with no choice between parent number
                ' and rank as in GetFicheTransmissionFromDataReader.
                objObjetsReport.TaskNumber = .GetInt64(21)  'numero tache
            End If
            If Not .IsDBNull(22) Then
                objObjetsReport.IdTache = .GetInt64(22)
            End If
            If Not .IsDBNull(23) Then
                ' Convert.ToInt32 rounds halves to even and throws OverflowException for values
                ' outside the Int32 range.
                objObjetsReport.TaskNumberCommande = Convert.ToInt32(.GetDecimal(23))
            End If

            'récupération de l'échéance pour l'afficher dans la synthèse de la pile
            If Not .IsDBNull(25) Then
                objObjetsReport.DueDate = .GetDateTime(25)
            End If

            ' Each of the date columns 25 to 27 and the task text columns 28 to 30 is independent,
            ' and a null leaves only its own field unset.
            If Not .IsDBNull(26) Then
                objObjetsReport.PostPonementDate = .GetDateTime(26)
            End If

            If Not .IsDBNull(27) Then
                'Date Document
                objObjetsReport.DateDocument = .GetDateTime(27)
            End If

            If Not .IsDBNull(28) Then
                objObjetsReport.TitreTache = EncodeString(.GetString(28))
            End If


            If Not .IsDBNull(29) Then
                objObjetsReport.RemarquesTache = EncodeString(.GetString(29))
            End If


            If Not .IsDBNull(30) Then
                objObjetsReport.TitreAction = EncodeString(.GetString(30))
            End If

            ' taskNumberActivate is stored as passed, regardless of the row's contents.
            objObjetsReport.TaskNumberActivate = taskNumberActivate

        End With

        Return objObjetsReport
    End Function
End Class
