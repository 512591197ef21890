' Writes one retention rule back to its REGLECONSERVATION row, found by ID, from the fields of a
' Ged.RegleConservation. The method starts a transaction on the shared Session when none is open,
' and then it alone commits or rolls it back. It builds a parameterized UPDATE, binds each
' property through AddParamToCommand, and turns placeholder values (a zero ID, a default date, an
' empty string, the Blanc member) into database NULL. It refreshes the object's modification stamp
' before binding it. Any failure is logged and rethrown as a DALException.
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Ged.Mssql



Partial Public Class MssqlRegleConservationDAL
    Inherits MssqlObjetDAL
    Implements IRegleConservationDAL

#Region " Mise à jour d'un élément "

    ''' <summary>
    ''' The rule and its four copy objects (ExemplairePrimaire, ExemplaireSecondaire,
    ''' ExemplaireNumeriquePrimaire, ExemplaireNumeriqueSecondaire) are read without null checks. A
    ''' Nothing copy raises an exception inside the Try, so it reaches the caller as a DALException.
    ''' The row count is not checked, so an ID with no matching row changes nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub UpdateRegleConservation(ByVal objRegle As Ged.RegleConservation) Implements IRegleConservationDAL.UpdateRegleConservation
        ' True only when this call opened the transaction. The same flag controls both the commit
        ' and the rollback, so a transaction owned by the caller is never ended here.
        Dim doCommitOnError As Boolean
        Dim objCommand As SqlClient.SqlCommand = Nothing
        ' When the caller already has a transaction open, the update joins it. The caller then
        ' decides whether to commit, and the rethrown exception is its signal to roll back.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            doCommitOnError = True
            ' This call sits outside the Try, so a failure to start the transaction is neither
            ' logged nor wrapped by this method, and no rollback is tried.
            Session.BeginTransaction()
        End If

        ' Every step from building the command to executing it is covered, so any failure goes
        ' through the same rollback, log and wrap path below.
        Try
            'Update the object's properties in database 
            With objRegle
                ' The command is created inside the Try, so the Finally block can dispose of it
                ' whether the update succeeds or fails.
                objCommand = New SqlClient.SqlCommand()
                objCommand.CommandType = System.Data.CommandType.Text
                objCommand.Connection = Me.DataSourceConnection
                ' Binding to the session's transaction makes the UPDATE commit or roll back
                ' together with the other work done in that transaction.
                Session.BindToTransaction(objCommand)

                ' Each @name in this text needs a parameter of the same name added below. The
                ' DUREECONSERVATION column is fed by @GENDUREECONSERVATION, and
                ' NUM_SECONDAIREREMARQUESEMIACT is a shorter name than its siblings, so renaming
                ' either side alone breaks the statement. The numeric copies have one support
                ' column per phase, while the physical copies have three.
                objCommand.CommandText = "UPDATE REGLECONSERVATION SET IDCONVENTION=@IDCONVENTION," & _
                    " CODE=@CODE," & _
                    " TITRE=@TITRE," & _
                    " REMARQUE=@REMARQUE," & _
                    " DESCRIPTEUR=@DESCRIPTEUR," & _
                    " NUMEROCALENDRIER=@NUMEROCALENDRIER," & _
                    " DATEAPPROBATION=@DATEAPPROBATION," & _
                    " ESSENTIEL=@ESSENTIEL," & _
                    " PRIMAIREDELAISACTIF=@PRIMAIREDELAISACTIF," & _
                    " PRIMAIRESUPPORTACTIF=@PRIMAIRESUPPORTACTIF," & _
                     " PRIMAIRESUPPORTACTIF2=@PRIMAIRESUPPORTACTIF2," & _
                    " PRIMAIRESUPPORTACTIF3=@PRIMAIRESUPPORTACTIF3," & _
                    " PRIMAIREREMARQUEACTIF=@PRIMAIREREMARQUEACTIF," & _
                    " PRIMAIREDELAISSEMIACTIF=@PRIMAIREDELAISSEMIACTIF," & _
                    " PRIMAIRESUPPORTSEMIACTIF=@PRIMAIRESUPPORTSEMIACTIF," & _
                     " PRIMAIRESUPPORTSEMIACTIF2=@PRIMAIRESUPPORTSEMIACTIF2," & _
                     " PRIMAIRESUPPORTSEMIACTIF3=@PRIMAIRESUPPORTSEMIACTIF3," & _
                    " PRIMAIREREMARQUESEMIACTIF=@PRIMAIREREMARQUESEMIACTIF," & _
                    " PRIMAIREDELAISINACTIF=@PRIMAIREDELAISINACTIF," & _
                    " PRIMAIRESUPPORTINACTIF=@PRIMAIRESUPPORTINACTIF," & _
                     " PRIMAIRESUPPORTINACTIF2=@PRIMAIRESUPPORTINACTIF2," & _
                     " PRIMAIRESUPPORTINACTIF3=@PRIMAIRESUPPORTINACTIF3," & _
                    " PRIMAIREREMARQUEINACTIF=@PRIMAIREREMARQUEINACTIF," & _
                    " SECONDAIREDELAISACTIF=@SECONDAIREDELAISACTIF," & _
                    " SECONDAIRESUPPORTACTIF=@SECONDAIRESUPPORTACTIF," & _
                     " SECONDAIRESUPPORTACTIF2=@SECONDAIRESUPPORTACTIF2," & _
                     " SECONDAIRESUPPORTACTIF3=@SECONDAIRESUPPORTACTIF3," & _
                    " SECONDAIREREMARQUEACTIF=@SECONDAIREREMARQUEACTIF," & _
                    " SECONDAIREDELAISSEMIACTIF=@SECONDAIREDELAISSEMIACTIF," & _
                    " SECONDAIRESUPPORTSEMIACTIF=@SECONDAIRESUPPORTSEMIACTIF," & _
                     " SECONDAIRESUPPORTSEMIACTIF2=@SECONDAIRESUPPORTSEMIACTIF2," & _
                     " SECONDAIRESUPPORTSEMIACTIF3=@SECONDAIRESUPPORTSEMIACTIF3," & _
                    " SECONDAIREREMARQUESEMIACTIF=@SECONDAIREREMARQUESEMIACTIF," & _
                    " SECONDAIREDELAISINACTIF=@SECONDAIREDELAISINACTIF," & _
                    " SECONDAIRESUPPORTINACTIF=@SECONDAIRESUPPORTINACTIF," & _
                     " SECONDAIRESUPPORTINACTIF2=@SECONDAIRESUPPORTINACTIF2," & _
                     " SECONDAIRESUPPORTINACTIF3=@SECONDAIRESUPPORTINACTIF3," & _
                    " SECONDAIREREMARQUEINACTIF=@SECONDAIREREMARQUEINACTIF," & _
                    " SPECIFIQUE=@SPECIFIQUE," & _
                    " MODIFIELE=@Modifiele," & _
                    " MODIFIEPAR=@ModifiePar," & _
                    " INACTIVEDATE=@inactivedate," & _
                    " BANQUESDONNEES=@BANQUESDONNEES," & _
                    " SYSTEMESINFORMATIQUES=@SYSTEMESINFORMATIQUES," & _
                    " NOANNEXES=@NOANNEXES," & _
                    " TYPEDOCUMENTS=@TYPEDOCUMENTS," & _
                    " FLR=@FLR," & _
                    " APPLYPARAMRULERCALDATES=@APPLYPARAMRULERCALDATES," & _
                    " CALCDATPHYSASA=@CALCDATPHYSASA," & _
                    " CALCDATPHYSSAI=@CALCDATPHYSSAI," & _
                    " CALCDATELECTASA=@CALCDATELECTASA," & _
                    " CALCDATELECTSAI=@CALCDATELECTSAI," & _
                    " DUREECONSERVATION=@GENDUREECONSERVATION," & _
                    " RECUEIL=@RECUEIL," & _
                    " REGLE_RECUEIL=@REGLE_RECUEIL," & _
                    " CONFIDENTIEL=@CONFIDENTIEL," & _
                    " NUM_PRIMAIREDELAISACTIF=@NUM_PRIMAIREDELAISACTIF," & _
                    "NUM_PRIMAIRESUPPORTACTIF=@NUM_PRIMAIRESUPPORTACTIF," & _
                    " NUM_PRIMAIREREMARQUEACTIF=@NUM_PRIMAIREREMARQUEACTIF," & _
                    " NUM_PRIMAIREDELAISSEMIACTIF=@NUM_PRIMAIREDELAISSEMIACTIF," & _
                    " NUM_PRIMAIRESUPPORTSEMIACTIF=@NUM_PRIMAIRESUPPORTSEMIACTIF," & _
                    " NUM_PRIMAIREREMARQUESEMIACTIF=@NUM_PRIMAIREREMARQUESEMIACTIF," & _
                    " NUM_PRIMAIREDELAISINACTIF=@NUM_PRIMAIREDELAISINACTIF," & _
                    " NUM_PRIMAIRESUPPORTINACTIF=@NUM_PRIMAIRESUPPORTINACTIF," & _
                    " NUM_PRIMAIREREMARQUEINACTIF=@NUM_PRIMAIREREMARQUEINACTIF," & _
                    " NUM_SECONDAIREDELAISACTIF=@NUM_SECONDAIREDELAISACTIF," & _
                    " NUM_SECONDAIRESUPPORTACTIF=@NUM_SECONDAIRESUPPORTACTIF," & _
                    " NUM_SECONDAIREREMARQUEACTIF=@NUM_SECONDAIREREMARQUEACTIF," & _
                    " NUM_SECONDAIREDELAISSEMIACTIF=@NUM_SECONDAIREDELAISSEMIACTIF," & _
                    " NUM_SECONDAIRESUPPORTSEMIACTIF=@NUM_SECONDAIRESUPPORTSEMIACTIF," & _
                    " NUM_SECONDAIREREMARQUESEMIACT=@NUM_SECONDAIREREMARQUESEMIACT," & _
                    " NUM_SECONDAIREDELAISINACTIF=@NUM_SECONDAIREDELAISINACTIF," & _
                    " NUM_SECONDAIRESUPPORTINACTIF=@NUM_SECONDAIRESUPPORTINACTIF," & _
                    " NUM_SECONDAIREREMARQUEINACTIF=@NUM_SECONDAIREREMARQUEINACTIF," & _
                    " REMARQUEGENERALE=@REMARQUEGENERALE," & _
                    " CALCALDATOBJ365ASA=@CALCALDATOBJ365ASA," & _
                    " CALCALDATOBJ365SAI=@CALCALDATOBJ365SAI," & _
                    " TITRERECUEIL=@TITRERECUEIL," & _
                    " RECUEILMANUEL=@RECUEILMANUEL," & _
                    " IDRECUEIL=@IDRECUEIL," & _
                    " IDREGLERECUEIL=@IDREGLERECUEIL" & _
                    " WHERE ID = @ID"


                ' SqlClient matches text-command parameters by name, so the order in which they
                ' are added need not follow the column order in the SQL.
                AddParamToCommand(objCommand, "IDCONVENTION", SqlDbType.BigInt, .IdConvention)
                AddParamToCommand(objCommand, "CODE", SqlDbType.VarChar, .Code)
                AddParamToCommand(objCommand, "TITRE", SqlDbType.VarChar, .Titre)
                AddParamToCommand(objCommand, "REMARQUE", SqlDbType.VarChar, .Remarque)
                AddParamToCommand(objCommand, "DESCRIPTEUR", SqlDbType.VarChar, .Descripteur)
                AddParamToCommand(objCommand, "NUMEROCALENDRIER", SqlDbType.VarChar, .NumeroCalendrier)
                ' A date left at its default value is written as NULL instead of being sent as a
                ' date.
                If (.DateApprobation = Nothing) Then
                    AddParamToCommand(objCommand, "DATEAPPROBATION", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "DATEAPPROBATION", SqlDbType.DateTime, .DateApprobation)
                End If

                ' Boolean flags are stored as a single character through GetCharFromBoolean.
                ' ESSENTIEL, SPECIFIQUE, APPLYPARAMRULERCALDATES, RECUEILMANUEL and CONFIDENTIEL
                ' all follow this rule.
                AddParamToCommand(objCommand, "ESSENTIEL", SqlDbType.Char, GetCharFromBoolean(.IsEssentiel))

                ' A delay ID of 0 means no delay and becomes NULL, but support IDs are bound as
                ' they are. For example, IDDelaisActif 0 is stored as NULL, while IDSupportActif1
                ' 0 is stored as 0. Only the exact value 0 is converted, so a negative delay ID is
                ' sent unchanged.
                If (.ExemplairePrimaire.IDDelaisActif = 0) Then
                    AddParamToCommand(objCommand, "PRIMAIREDELAISACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "PRIMAIREDELAISACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisActif)
                End If
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif1)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif2)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportActif3)
                AddParamToCommand(objCommand, "PRIMAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueActif)
                ' The semi-active phase follows the same rule: only its delay ID turns 0 into
                ' NULL, while its three support IDs and its remark are copied directly.
                If (.ExemplairePrimaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(objCommand, "PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif1)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTSEMIACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif2)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTSEMIACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportSemiActif3)
                AddParamToCommand(objCommand, "PRIMAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueSemiActif)
                ' The inactive phase of the primary copy ends the primary group with the same
                ' delay-to-NULL rule.
                If (.ExemplairePrimaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(objCommand, "PRIMAIREDELAISINACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "PRIMAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDDelaisInactif)
                End If
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif1)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTINACTIF2", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif2)
                AddParamToCommand(objCommand, "PRIMAIRESUPPORTINACTIF3", SqlDbType.BigInt, .ExemplairePrimaire.IDSupportInactif3)
                AddParamToCommand(objCommand, "PRIMAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplairePrimaire.RemarqueInactif)

                ' The secondary copy repeats the primary pattern column for column, with the
                ' SECONDAIRE prefix. The two blocks must stay in step with the matching columns in
                ' the SQL text.
                If (.ExemplaireSecondaire.IDDelaisActif = 0) Then
                    AddParamToCommand(objCommand, "SECONDAIREDELAISACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "SECONDAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisActif)
                End If
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif1)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif2)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportActif3)
                AddParamToCommand(objCommand, "SECONDAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueActif)
                If (.ExemplaireSecondaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(objCommand, "SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif1)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTSEMIACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif2)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTSEMIACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportSemiActif3)
                AddParamToCommand(objCommand, "SECONDAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueSemiActif)
                If (.ExemplaireSecondaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(objCommand, "SECONDAIREDELAISINACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "SECONDAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDDelaisInactif)
                End If
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif1)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTINACTIF2", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif2)
                AddParamToCommand(objCommand, "SECONDAIRESUPPORTINACTIF3", SqlDbType.BigInt, .ExemplaireSecondaire.IDSupportInactif3)
                AddParamToCommand(objCommand, "SECONDAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireSecondaire.RemarqueInactif)

                ' SPECIFIQUE uses the same one-character Boolean encoding as ESSENTIEL.
                AddParamToCommand(objCommand, "SPECIFIQUE", SqlDbType.Char, GetCharFromBoolean(.Specifique))

                ' This must run before the two parameters below read ModifieLe and ModifiePar, so
                ' the row gets the new stamp and not the old one. The object keeps the new stamp
                ' even if the UPDATE then fails and is rolled back.
                .ModifyDateModifUserProperties()
                AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                ' The inactive date uses the same rule as the approval date: a default value
                ' becomes NULL.
                If (.InactiveDate = Nothing) Then
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "inactivedate", SqlDbType.DateTime, .InactiveDate)
                End If

                ' These text fields are bound as they are, with no empty-to-NULL conversion. An
                ' empty string is stored as an empty string, unlike RECUEIL, REGLE_RECUEIL and
                ' TITRERECUEIL below.
                AddParamToCommand(objCommand, "BANQUESDONNEES", SqlDbType.VarChar, .BanqueDonnee)
                AddParamToCommand(objCommand, "SYSTEMESINFORMATIQUES", SqlDbType.VarChar, .SystemeInfo)
                AddParamToCommand(objCommand, "NOANNEXES", SqlDbType.VarChar, .NoAnnexe)
                AddParamToCommand(objCommand, "TYPEDOCUMENTS", SqlDbType.VarChar, .TypeDocument)
                AddParamToCommand(objCommand, "FLR", SqlDbType.VarChar, .FLR)

                ' This flag is bound as a character, alongside the four date-calculation settings
                ' that follow.
                AddParamToCommand(objCommand, "APPLYPARAMRULERCALDATES", SqlDbType.Char, GetCharFromBoolean(.ApplyParamRulerCalDates))

                ' The physical settings treat the raw value 0 as not set and store NULL. Any other
                ' value is bound as its integer through CInt, under a Char parameter type.
                If .CalCalDatPhyASA = 0 Then AddParamToCommand(objCommand, "CALCDATPHYSASA", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCDATPHYSASA", SqlDbType.Char, CInt(.CalCalDatPhyASA))
                ' This is the same 0-to-NULL test for the SAI physical setting. Unlike the
                ' electronic and Objet365 settings, it compares with 0 and not with Blanc.
                If .CalCalDatPhySAI = 0 Then AddParamToCommand(objCommand, "CALCDATPHYSSAI", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCDATPHYSSAI", SqlDbType.Char, CInt(.CalCalDatPhySAI))
                ' For the electronic settings, the Blanc member plays the role of "not
                ' set" and becomes NULL. Every other member is stored as its integer value.
                If .CalCalDatElectASA = Commun.ParametresDateValidationTypes.Blanc Then AddParamToCommand(objCommand, "CALCDATELECTASA", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCDATELECTASA", SqlDbType.Char, CInt(.CalCalDatElectASA))
                If .CalCalDatElectSAI = Commun.ParametresDateValidationTypes.Blanc Then AddParamToCommand(objCommand, "CALCDATELECTSAI", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCDATELECTSAI", SqlDbType.Char, CInt(.CalCalDatElectSAI))

                ' This follows the same Blanc-to-NULL rule as the electronic settings,
                ' on the Objet365 settings.
                If .CalCalDatObj365ASA = Commun.ParametresDateValidationTypes.Blanc Then AddParamToCommand(objCommand, "CALCALDATOBJ365ASA", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCALDATOBJ365ASA", SqlDbType.Char, CInt(.CalCalDatObj365ASA))
                If .CalCalDatObj365SAI = Commun.ParametresDateValidationTypes.Blanc Then AddParamToCommand(objCommand, "CALCALDATOBJ365SAI", SqlDbType.Char, System.DBNull.Value) Else AddParamToCommand(objCommand, "CALCALDATOBJ365SAI", SqlDbType.Char, CInt(.CalCalDatObj365SAI))

                ' A duration of 0 is stored as NULL in the DUREECONSERVATION column, through the
                ' differently named @GENDUREECONSERVATION parameter.
                If .GenDureeConservation = 0 Then AddParamToCommand(objCommand, "GENDUREECONSERVATION", SqlDbType.BigInt, System.DBNull.Value) Else AddParamToCommand(objCommand, "GENDUREECONSERVATION", SqlDbType.BigInt, .GenDureeConservation)
                ' Both Nothing and "" become NULL here. For example, Recueil = "" stores NULL,
                ' while a string made of a single space is stored unchanged.
                If String.IsNullOrEmpty(.Recueil) Then AddParamToCommand(objCommand, "RECUEIL", SqlDbType.VarChar, System.DBNull.Value) Else AddParamToCommand(objCommand, "RECUEIL", SqlDbType.VarChar, .Recueil)
                If String.IsNullOrEmpty(.RegleRecueil) Then AddParamToCommand(objCommand, "REGLE_RECUEIL", SqlDbType.VarChar, System.DBNull.Value) Else AddParamToCommand(objCommand, "REGLE_RECUEIL", SqlDbType.VarChar, .RegleRecueil)
                If String.IsNullOrEmpty(.TitreRecueil) Then AddParamToCommand(objCommand, "TITRERECUEIL", SqlDbType.VarChar, System.DBNull.Value) Else AddParamToCommand(objCommand, "TITRERECUEIL", SqlDbType.VarChar, .TitreRecueil)

                ' RecueilManuel is bound like the other Boolean flags, as a single character.
                AddParamToCommand(objCommand, "RECUEILMANUEL", SqlDbType.Char, GetCharFromBoolean(.RecueilManuel))
                ' This test uses > 0 rather than = 0, so 0 and any negative value such as -1 both
                ' become NULL. The delay IDs above turn only 0 into NULL.
                If .IdRecueil > 0 Then
                    AddParamToCommand(objCommand, "IDRECUEIL", SqlDbType.BigInt, .IdRecueil)
                Else
                    AddParamToCommand(objCommand, "IDRECUEIL", SqlDbType.BigInt, System.DBNull.Value)

                End If
                ' IdRegleRecueil follows the same rule: any value that is not positive is stored
                ' as NULL.
                If .IdRegleRecueil > 0 Then
                    AddParamToCommand(objCommand, "IDREGLERECUEIL", SqlDbType.BigInt, .IdRegleRecueil)
                Else
                    AddParamToCommand(objCommand, "IDREGLERECUEIL", SqlDbType.BigInt, System.DBNull.Value)
                End If
                ' CONFIDENTIEL is added here even though its column appears earlier in the SQL
                ' text. Matching by name makes the position irrelevant.
                AddParamToCommand(objCommand, "CONFIDENTIEL", SqlDbType.Char, GetCharFromBoolean(.IsConfidential))

                ' The numeric primary copy keeps the zero-delay-to-NULL rule but has only one
                ' support ID per phase, IDSupportActif1 and its semi-active and inactive
                ' counterparts. Fields such as IDSupportActif2 are not written for numeric copies.
                If (.ExemplaireNumeriquePrimaire.IDDelaisActif = 0) Then
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisActif)
                End If
                AddParamToCommand(objCommand, "NUM_PRIMAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportActif1)
                AddParamToCommand(objCommand, "NUM_PRIMAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueActif)
                ' The semi-active delay of the numeric primary copy becomes NULL when it is 0. Its
                ' single support ID and its remark are bound directly.
                If (.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(objCommand, "NUM_PRIMAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
                AddParamToCommand(objCommand, "NUM_PRIMAIREREMARQUESEMIACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueSemiActif)
                ' The inactive phase ends the numeric primary group with the same delay-to-NULL
                ' rule and a single support ID.
                If (.ExemplaireNumeriquePrimaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISINACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_PRIMAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDDelaisInactif)
                End If
                AddParamToCommand(objCommand, "NUM_PRIMAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireNumeriquePrimaire.IDSupportInactif1)
                AddParamToCommand(objCommand, "NUM_PRIMAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireNumeriquePrimaire.RemarqueInactif)

                ' The numeric secondary copy mirrors the numeric primary block, with the
                ' NUM_SECONDAIRE prefix.
                If (.ExemplaireNumeriqueSecondaire.IDDelaisActif = 0) Then
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisActif)
                End If
                AddParamToCommand(objCommand, "NUM_SECONDAIRESUPPORTACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportActif1)
                AddParamToCommand(objCommand, "NUM_SECONDAIREREMARQUEACTIF", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueActif)
                If (.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = 0) Then
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
                End If
                AddParamToCommand(objCommand, "NUM_SECONDAIRESUPPORTSEMIACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
                ' This parameter name ends in SEMIACT, not SEMIACTIF, exactly as written in the
                ' SQL text. The two must match or the command fails at execution.
                AddParamToCommand(objCommand, "NUM_SECONDAIREREMARQUESEMIACT", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueSemiActif)
                ' The inactive delay of the numeric secondary copy is the last delay converted
                ' from 0 to NULL.
                If (.ExemplaireNumeriqueSecondaire.IDDelaisInactif = 0) Then
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISINACTIF", SqlDbType.BigInt, System.DBNull.Value)
                Else
                    AddParamToCommand(objCommand, "NUM_SECONDAIREDELAISINACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDDelaisInactif)
                End If
                AddParamToCommand(objCommand, "NUM_SECONDAIRESUPPORTINACTIF", SqlDbType.BigInt, .ExemplaireNumeriqueSecondaire.IDSupportInactif1)
                AddParamToCommand(objCommand, "NUM_SECONDAIREREMARQUEINACTIF", SqlDbType.VarChar, .ExemplaireNumeriqueSecondaire.RemarqueInactif)

                ' The general remark is bound as it is, with no empty-to-NULL conversion.
                AddParamToCommand(objCommand, "REMARQUEGENERALE", SqlDbType.VarChar, .RemarqueGenerale)
                ' The ID is the key in the WHERE clause and is the only value not changed by the
                ' UPDATE. It selects the single row to overwrite.
                AddParamToCommand(objCommand, "ID", SqlDbType.BigInt, objRegle.ID)

                ' The number of affected rows is discarded. If no row has this ID, the call still
                ' completes without error, and the commit above it runs normally.
                objCommand.ExecuteNonQuery()

            End With

            'Commit the transaction if everything worked well and 
            'if the transaction has been created inside the function
            If doCommitOnError = True Then Session.CommitTransaction()
        Catch ex As Exception
            'In case of error, rollback everything and throw an 
            'exception to notify the caller
            If doCommitOnError = True Then Session.RollbackTransaction()
            ' By this point the rollback, when this call owned the transaction, has already run,
            ' so the log entry follows the undo.
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRegleConservation'", ex)
            ' The message joins the formatted ERRORMESSAGE with the original exception's text. The
            ' original exception is kept as the inner exception for the caller.
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRegleConservation") & ex.Message, ex)
        Finally
            ' The null check covers any failure that happens before the command object is
            ' assigned. Disposal happens on both the success and the error path.
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try

    End Sub

#End Region

End Class
