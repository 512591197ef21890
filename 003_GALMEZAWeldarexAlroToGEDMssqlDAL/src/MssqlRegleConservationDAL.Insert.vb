' Inserts one retention rule into the REGLECONSERVATION table with a single parameterized batch,
' then reads the new identity value back into the rule's ID and returns the same object. If the
' session has no open transaction, the method opens one and commits or rolls it back itself.
' Otherwise it joins the caller's transaction and leaves commit and rollback to the caller. Most
' optional inputs are turned into NULL before sending: zero delay ids, a zero duration, ids not
' above zero, empty strings, dates equal to Nothing and Blanc enum members. Other values are sent
' as they are.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

Partial Public Class MssqlRegleConservationDAL
    Inherits MssqlObjetDAL
    Implements IRegleConservationDAL

#Region "FONCTIONS DE MISE A JOUR DE LA TABLE"

    ''' <summary>
    ''' Création d'une règle de conservation
    ''' </summary>
    ''' <param name="newRegle">Règle à créer</param>
    ''' <returns>Règle créer</returns>
    Public Function InsertRegleConservation(ByVal newRegle As RegleConservation) As RegleConservation Implements IRegleConservationDAL.InsertRegleConservation
        ' Starts as Nothing so the Finally block can tell whether a command exists before
        ' disposing it.
        Dim cmd As SqlClient.SqlCommand = Nothing
        ' Defaults to False and becomes True only when this call opened the transaction, so commit
        ' and rollback below touch only a transaction this method owns.
        Dim localTransaction As Boolean

        ' When a transaction is already open, the insert runs inside it and its outcome waits on
        ' the caller's commit or rollback. BeginTransaction sits outside the Try, so if it fails
        ' there is nothing to roll back.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            localTransaction = True
            'récupération de la connexion à la base de données de GED
            Session.BeginTransaction()
        End If

        ' Everything from building the command to the commit is covered. Any exception leads to
        ' the rollback of a local transaction, a log entry and a wrapping DALException.
        Try
            ' Every dotted member below refers to newRegle. This same instance receives the audit
            ' values and the generated ID and is returned, so the caller's object is changed in
            ' place.
            With newRegle

                'Création des commandes
                cmd = New SqlClient.SqlCommand
                ' The statement is plain text holding two statements, the INSERT and the SET of
                ' the identity output, which run together in one batch.
                cmd.CommandType = CommandType.Text
                ' The connection must be set before binding to the transaction, because the
                ' session's transaction belongs to that connection.
                cmd.Connection = DataSourceConnection
                ' SqlClient rejects executing a command on a connection with a pending local
                ' transaction unless the command's Transaction is set. Without this binding,
                ' ExecuteNonQuery would throw whenever a transaction is open.
                Session.BindToTransaction(cmd)

                'Construction de la requête
                cmd.CommandText = "INSERT INTO REGLECONSERVATION " &
                    "(IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, NUMEROCALENDRIER, DATEAPPROBATION, " &
                    "ESSENTIEL, " &
                    "PRIMAIREDELAISACTIF, PRIMAIRESUPPORTACTIF, PRIMAIRESUPPORTACTIF2, PRIMAIRESUPPORTACTIF3, PRIMAIREREMARQUEACTIF, " &
                    "PRIMAIREDELAISSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF2, PRIMAIRESUPPORTSEMIACTIF3, PRIMAIREREMARQUESEMIACTIF, " &
                    "PRIMAIREDELAISINACTIF, PRIMAIRESUPPORTINACTIF, PRIMAIRESUPPORTINACTIF2, PRIMAIRESUPPORTINACTIF3, PRIMAIREREMARQUEINACTIF, " &
                    "SECONDAIREDELAISACTIF, SECONDAIRESUPPORTACTIF, SECONDAIRESUPPORTACTIF2, SECONDAIRESUPPORTACTIF3, SECONDAIREREMARQUEACTIF, " &
                    "SECONDAIREDELAISSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF2, SECONDAIRESUPPORTSEMIACTIF3, SECONDAIREREMARQUESEMIACTIF, " &
                    "SECONDAIREDELAISINACTIF, SECONDAIRESUPPORTINACTIF, SECONDAIRESUPPORTINACTIF2, SECONDAIRESUPPORTINACTIF3, SECONDAIREREMARQUEINACTIF, " &
                    "SPECIFIQUE, " &
                    "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, " &
                    "BANQUESDONNEES, SYSTEMESINFORMATIQUES, NOANNEXES, TYPEDOCUMENTS, FLR, " &
                    "APPLYPARAMRULERCALDATES, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, " &
                    "DUREECONSERVATION, " &
                    "RECUEIL, REGLE_RECUEIL, CONFIDENTIEL, " &
                    "NUM_PRIMAIREDELAISACTIF, NUM_PRIMAIRESUPPORTACTIF, NUM_PRIMAIREREMARQUEACTIF, " &
                    "NUM_PRIMAIREDELAISSEMIACTIF, NUM_PRIMAIRESUPPORTSEMIACTIF, NUM_PRIMAIREREMARQUESEMIACTIF, " &
                    "NUM_PRIMAIREDELAISINACTIF, NUM_PRIMAIRESUPPORTINACTIF, NUM_PRIMAIREREMARQUEINACTIF, " &
                    "NUM_SECONDAIREDELAISACTIF, NUM_SECONDAIRESUPPORTACTIF, NUM_SECONDAIREREMARQUEACTIF , " &
                    "NUM_SECONDAIREDELAISSEMIACTIF, NUM_SECONDAIRESUPPORTSEMIACTIF, NUM_SECONDAIREREMARQUESEMIACT, " &
                    "NUM_SECONDAIREDELAISINACTIF, NUM_SECONDAIRESUPPORTINACTIF, NUM_SECONDAIREREMARQUEINACTIF, REMARQUEGENERALE, " &
                    "CALCALDATOBJ365ASA, CALCALDATOBJ365SAI, TITRERECUEIL, RECUEILMANUEL, IDRECUEIL, IDREGLERECUEIL) " &
                    "VALUES " &
                    "(@IDCONVENTION, @CODE, @TITRE, @REMARQUE, @DESCRIPTEUR, @NUMEROCALENDRIER, @DATEAPPROBATION, " &
                    "@ESSENTIEL, " &
                    "@PRIMAIREDELAISACTIF, @PRIMAIRESUPPORTACTIF, @PRIMAIRESUPPORTACTIF2, @PRIMAIRESUPPORTACTIF3, @PRIMAIREREMARQUEACTIF, " &
                    "@PRIMAIREDELAISSEMIACTIF, @PRIMAIRESUPPORTSEMIACTIF, @PRIMAIRESUPPORTSEMIACTIF2, @PRIMAIRESUPPORTSEMIACTIF3, @PRIMAIREREMARQUESEMIACTIF, " &
                    "@PRIMAIREDELAISINACTIF, @PRIMAIRESUPPORTINACTIF, @PRIMAIRESUPPORTINACTIF2, @PRIMAIRESUPPORTINACTIF3, @PRIMAIREREMARQUEINACTIF, " &
                    "@SECONDAIREDELAISACTIF, @SECONDAIRESUPPORTACTIF, @SECONDAIRESUPPORTACTIF2, @SECONDAIRESUPPORTACTIF3, @SECONDAIREREMARQUEACTIF, " &
                    "@SECONDAIREDELAISSEMIACTIF, @SECONDAIRESUPPORTSEMIACTIF, @SECONDAIRESUPPORTSEMIACTIF2, @SECONDAIRESUPPORTSEMIACTIF3, @SECONDAIREREMARQUESEMIACTIF, " &
                    "@SECONDAIREDELAISINACTIF, @SECONDAIRESUPPORTINACTIF, @SECONDAIRESUPPORTINACTIF2, @SECONDAIRESUPPORTINACTIF3, @SECONDAIREREMARQUEINACTIF, " &
                    "@SPECIFIQUE, " &
                    "@Creele, @CreePar, @Modifiele, @ModifiePar, @inactivedate, " &
                    "@BANQUESDONNEES, @SYSTEMESINFORMATIQUES, @NOANNEXES, @TYPEDOCUMENTS, @FLR, " &
                    "@APPLYPARAMRULERCALDATES, @CALCDATPHYSASA, @CALCDATPHYSSAI, @CALCDATELECTASA, @CALCDATELECTSAI, " &
                    "@GENDUREECONSERVATION, " &
                    "@RECUEIL, @REGLE_RECUEIL, @CONFIDENTIEL, " &
                    "@NUM_PRIMAIREDELAISACTIF, @NUM_PRIMAIRESUPPORTACTIF, @NUM_PRIMAIREREMARQUEACTIF, " &
                    "@NUM_PRIMAIREDELAISSEMIACTIF, @NUM_PRIMAIRESUPPORTSEMIACTIF, @NUM_PRIMAIREREMARQUESEMIACTIF, " &
                    "@NUM_PRIMAIREDELAISINACTIF, @NUM_PRIMAIRESUPPORTINACTIF, @NUM_PRIMAIREREMARQUEINACTIF, " &
                    "@NUM_SECONDAIREDELAISACTIF, @NUM_SECONDAIRESUPPORTACTIF, @NUM_SECONDAIREREMARQUEACTIF, " &
                    "@NUM_SECONDAIREDELAISSEMIACTIF, @NUM_SECONDAIRESUPPORTSEMIACTIF, @NUM_SECONDAIREREMARQUESEMIACT, " &
                    "@NUM_SECONDAIREDELAISINACTIF, @NUM_SECONDAIRESUPPORTINACTIF, @NUM_SECONDAIREREMARQUEINACTIF, @REMARQUEGENERALE, " &
                    "@CALCALDATOBJ365ASA, @CALCALDATOBJ365SAI, @TITRERECUEIL, @RECUEILMANUEL, @IDRECUEIL, @IDREGLERECUEIL) " &
                    "SET @Id = SCOPE_IDENTITY()"

                'Paramétrage de la requête
                AddParamToCommand(cmd, "IDCONVENTION", SqlDbType.BigInt, .IdConvention)
                ' Parameters are matched by name, not position, so these calls need not follow the
                ' column order. What must line up is the column list with the VALUES list,
                ' position by position. For example, DUREECONSERVATION receives
                ' @GENDUREECONSERVATION, and CONFIDENTIEL sits after REGLE_RECUEIL in both lists.
                AddParamToCommand(cmd, "CODE", SqlDbType.VarChar, .Code)
                AddParamToCommand(cmd, "TITRE", SqlDbType.VarChar, .Titre)
                AddParamToCommand(cmd, "REMARQUE", SqlDbType.VarChar, .Remarque)
                AddParamToCommand(cmd, "DESCRIPTEUR", SqlDbType.VarChar, .Descripteur)
                AddParamToCommand(cmd, "NUMEROCALENDRIER", SqlDbType.VarChar, .NumeroCalendrier)
                ' An approval date equal to Nothing is written as NULL instead of being sent as a
                ' DateTime value. INACTIVEDATE below follows the same rule.
                If .DateApprobation = Nothing Then
                    AddParamToCommand(cmd, "DATEAPPROBATION", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "DATEAPPROBATION", SqlDbType.DateTime, .DateApprobation)
                End If
                ' Boolean flags are stored in Char columns through GetCharFromBoolean. ESSENTIEL,
                ' SPECIFIQUE, APPLYPARAMRULERCALDATES, RECUEILMANUEL and CONFIDENTIEL all use this
                ' same conversion, so they share one stored format.
                AddParamToCommand(cmd, "ESSENTIEL", SqlDbType.Char, GetCharFromBoolean(.IsEssentiel))
                ' A delay id of 0 means no delay and becomes NULL; 12 is sent as 12. The support
                ' ids on the following lines have no such check, so a support id of 0 is written
                ' as 0, not NULL.
                If (.ExemplairePrimaire.IDDelaisActif = 0) Then
                    AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisActif)
                End If
                ' Each physical copy carries up to three support ids per phase (active,
                ' semi-active, inactive), and all three are always written.
                AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif1)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif2)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif3)
                AddParamToCommand(cmd, "PRIMAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueActif)
                ' The semi-active phase repeats the active pattern: NULL for a zero delay id, then
                ' three supports and a remark sent unchanged.
                If (.ExemplairePrimaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif1)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif2)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif3)
                AddParamToCommand(cmd, "PRIMAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueSemiActif)
                ' The inactive phase follows the same pattern, which completes the fifteen primary
                ' columns.
                If (.ExemplairePrimaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisInactif)
                End If
                AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif1)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif2)
                AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif3)
                AddParamToCommand(cmd, "PRIMAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueInactif)
                ' The secondary copy mirrors the primary block column for column, reading from
                ' ExemplaireSecondaire instead. A change to one block's handling usually needs the
                ' same change here.
                If (.ExemplaireSecondaire.IDDelaisActif = 0) Then
                    AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisActif)
                End If
                AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif1)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif2)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif3)
                AddParamToCommand(cmd, "SECONDAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueActif)
                If (.ExemplaireSecondaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif1)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif2)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif3)
                AddParamToCommand(cmd, "SECONDAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueSemiActif)
                If (.ExemplaireSecondaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisInactif)
                End If
                AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif1)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif2)
                AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif3)
                AddParamToCommand(cmd, "SECONDAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueInactif)
                ' SPECIFIQUE is bound before the audit fields, but its column sits after the
                ' secondary inactive group in the SQL text.
                AddParamToCommand(cmd, "SPECIFIQUE", SqlDbType.Char, GetCharFromBoolean(.Specifique))

                ' Called before the four audit fields are read, so whatever this call sets on
                ' CreerLe, CreerPar, ModifieLe and ModifiePar is what gets written. Moving it
                ' below these parameters would send the values the object held before.
                .ModifyDateCreeUserProperties()
                AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Same rule as the approval date: an inactive date equal to Nothing is stored as
                ' NULL.
                If .InactiveDate = Nothing Then
                    AddParamToCommand(cmd, "inactivedate", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "inactivedate", SqlDbType.DateTime, .InactiveDate)
                End If
                ' These five text fields are passed straight through. Unlike the recueil fields
                ' further down, an empty string here is written as an empty string, not NULL.
                AddParamToCommand(cmd, "BANQUESDONNEES", SqlDbType.VarChar, .BanqueDonnee)
                AddParamToCommand(cmd, "SYSTEMESINFORMATIQUES", SqlDbType.VarChar, .SystemeInfo)
                AddParamToCommand(cmd, "NOANNEXES", SqlDbType.VarChar, .NoAnnexe)
                AddParamToCommand(cmd, "TYPEDOCUMENTS", SqlDbType.VarChar, .TypeDocument)
                AddParamToCommand(cmd, "FLR", SqlDbType.VarChar, .FLR)
                'Règle de calcul automatique des dates de validation du dossier physique
                AddParamToCommand(cmd, "APPLYPARAMRULERCALDATES", SqlDbType.Char, GetCharFromBoolean(.ApplyParamRulerCalDates))
                ' Blanc is stored as NULL. Any other value is stored as the enum's number, so
                ' renumbering this enum, or ParametresDateValidationTypes below, would
                ' change what existing rows mean.
                If .CalCalDatPhyASA = Commun.parametresdateValidationDossierPhysique.Blanc Then
                    AddParamToCommand(cmd, "CALCDATPHYSASA", SqlDbType.Char, DBNull.Value)
                Else
                    ' CInt sends the enum's underlying number, not its member name, into the Char
                    ' column.
                    AddParamToCommand(cmd, "CALCDATPHYSASA", SqlDbType.Char, CInt(.CalCalDatPhyASA))
                End If
                ' The SAI value of the physical-file setting follows the same Blanc-to-NULL rule
                ' as ASA, using the same enum.
                If .CalCalDatPhySAI = Commun.parametresdateValidationDossierPhysique.Blanc Then
                    AddParamToCommand(cmd, "CALCDATPHYSSAI", SqlDbType.Char, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "CALCDATPHYSSAI", SqlDbType.Char, CInt(.CalCalDatPhySAI))
                End If
                ' The electronic settings use ParametresDateValidationTypes rather than the
                ' physical-file enum. Each enum has its own Blanc member, and it must be compared
                ' against the matching enum.
                If .CalCalDatElectASA = Commun.ParametresDateValidationTypes.Blanc Then
                    AddParamToCommand(cmd, "CALCDATELECTASA", SqlDbType.Char, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "CALCDATELECTASA", SqlDbType.Char, CInt(.CalCalDatElectASA))
                End If
                If .CalCalDatElectSAI = Commun.ParametresDateValidationTypes.Blanc Then
                    AddParamToCommand(cmd, "CALCDATELECTSAI", SqlDbType.Char, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "CALCDATELECTSAI", SqlDbType.Char, CInt(.CalCalDatElectSAI))
                End If
                ' The Obj365 pair uses the same enum and rule as the electronic pair. Its columns
                ' come near the end of the SQL lists, which is fine because binding is by name.
                If .CalCalDatObj365ASA = Commun.ParametresDateValidationTypes.Blanc Then
                    AddParamToCommand(cmd, "CALCALDATOBJ365ASA", SqlDbType.Char, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "CALCALDATOBJ365ASA", SqlDbType.Char, CInt(.CalCalDatObj365ASA))
                End If
                If .CalCalDatObj365SAI = Commun.ParametresDateValidationTypes.Blanc Then
                    AddParamToCommand(cmd, "CALCALDATOBJ365SAI", SqlDbType.Char, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "CALCALDATOBJ365SAI", SqlDbType.Char, CInt(.CalCalDatObj365SAI))
                End If
                ' A general retention duration of 0 is stored as NULL; 7 is sent as 7. The value
                ' lands in the DUREECONSERVATION column even though the parameter is named
                ' GENDUREECONSERVATION.
                If .GenDureeConservation = 0 Then
                    AddParamToCommand(cmd, "GENDUREECONSERVATION", SqlDbType.BigInt, DBNull.Value)

                Else
                    AddParamToCommand(cmd, "GENDUREECONSERVATION", SqlDbType.BigInt, .GenDureeConservation)
                End If
                ' IsNullOrEmpty sends both Nothing and an empty string as NULL. A string of only
                ' spaces is not empty, so it is stored as it is. REGLE_RECUEIL and TITRERECUEIL
                ' below use the same test.
                If String.IsNullOrEmpty(.Recueil) Then
                    AddParamToCommand(cmd, "RECUEIL", SqlDbType.VarChar, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "RECUEIL", SqlDbType.VarChar, .Recueil)
                End If
                If String.IsNullOrEmpty(.RegleRecueil) Then
                    AddParamToCommand(cmd, "REGLE_RECUEIL", SqlDbType.VarChar, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "REGLE_RECUEIL", SqlDbType.VarChar, .RegleRecueil)
                End If
                If String.IsNullOrEmpty(.TitreRecueil) Then
                    AddParamToCommand(cmd, "TITRERECUEIL", SqlDbType.VarChar, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "TITRERECUEIL", SqlDbType.VarChar, .TitreRecueil)
                End If
                ' The manual flag is always written as a Char, independent of whether the recueil
                ' text fields were NULL.
                AddParamToCommand(cmd, "RECUEILMANUEL", SqlDbType.Char, GetCharFromBoolean(.RecueilManuel))

                ' The test here is greater than zero rather than equal to zero, so negative ids
                ' also become NULL. For example, -1 gives NULL and 5 gives 5, whereas a delay id
                ' of -1 above would be sent as -1.
                If .IdRecueil > 0 Then
                    AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, .IdRecueil)
                Else
                    AddParamToCommand(cmd, "IDRECUEIL", SqlDbType.BigInt, DBNull.Value)
                End If
                If .IdRegleRecueil > 0 Then
                    AddParamToCommand(cmd, "IDREGLERECUEIL", SqlDbType.BigInt, .IdRegleRecueil)
                Else
                    AddParamToCommand(cmd, "IDREGLERECUEIL", SqlDbType.BigInt, DBNull.Value)
                End If

                ' Bound after the recueil ids, while its column follows REGLE_RECUEIL in the SQL
                ' text; the order is irrelevant because binding is by name.
                AddParamToCommand(cmd, "CONFIDENTIEL", SqlDbType.Char, GetCharFromBoolean(.IsConfidential))

                ' Digital copies have one support column per phase, so only IDSupportActif1,
                ' IDSupportSemiActif1 and IDSupportInactif1 are written. Any second or third
                ' support on these objects is not stored by this insert. Delay ids still turn 0
                ' into NULL.
                If (.ExemplaireNumeriquePrimaire.IDDelaisActif = 0) Then
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisActif)
                End If
                AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportActif1)
                AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueActif)
                If (.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
                AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueSemiActif)
                If (.ExemplaireNumeriquePrimaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisInactif)
                End If
                AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportInactif1)
                AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueInactif)
                ' The digital secondary copy repeats the digital primary pattern: one support and
                ' one remark per phase, with zero delay ids stored as NULL.
                If (.ExemplaireNumeriqueSecondaire.IDDelaisActif = 0) Then
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisActif)
                End If
                AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportActif1)
                AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueActif)
                If (.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
                ' This parameter name is shorter than its siblings and matches both the column and
                ' the placeholder exactly. Renaming any one of the three without the others breaks
                ' the statement.
                AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUESEMIACT", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueSemiActif)
                If (.ExemplaireNumeriqueSecondaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                End If
                AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportInactif1)
                AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueInactif)
                ' The general remark is passed through unchanged, like the per-phase remarks.
                AddParamToCommand(cmd, "REMARQUEGENERALE", SqlDbType.VarChar, .RemarqueGenerale)

                'Définition du paramètre de retour de la requête
                Dim paramOut As New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
                ' Output direction lets the trailing SET @Id = SCOPE_IDENTITY() hand the new row's
                ' identity back. SCOPE_IDENTITY reports only identities generated in this batch's
                ' scope, so inserts done by triggers on other tables do not change it.
                paramOut.Direction = ParameterDirection.Output

                ' Added by hand rather than through AddParamToCommand, because it needs the Output
                ' direction and has no input value.
                cmd.Parameters.Add(paramOut)

                ' Both statements run in one round trip; the output value is readable only after
                ' this call returns.
                cmd.ExecuteNonQuery()

                ' The identity is copied onto the rule before commit. If @Id came back NULL, this
                ' cast throws and the handler below rolls back a local transaction.
                .ID = CType(paramOut.Value, Long)
            End With

            ' Commits only a transaction opened here. The returned object is the same instance
            ' that was passed in, now carrying its new ID.
            If localTransaction Then Session.CommitTransaction()
            Return newRegle
        Catch ex As Exception
            ' Rollback happens before logging and rethrowing, and only for a local transaction; a
            ' caller's transaction is left for the caller to roll back. Audit values already set
            ' on newRegle by ModifyDateCreeUserProperties stay on the object after a failure.
            If localTransaction Then Session.RollbackTransaction()
            ' The original exception is logged with the method name before being wrapped, so the
            ' stack trace is recorded even if a caller discards the wrapper.
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertRegleConservation'", ex)
            ' The message is ERRORMESSAGE formatted with the method name, followed directly by the
            ' original message. The original exception is kept as the inner exception.
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "InsertRegleConservation") & ex.Message, ex)
        Finally
            ' Runs on both success and failure. The Nothing check keeps Finally from throwing when
            ' no command was created; the connection itself is not closed here.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

#End Region

End Class
