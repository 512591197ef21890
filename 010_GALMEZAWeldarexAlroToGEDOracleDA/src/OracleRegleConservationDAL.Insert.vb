' Inserts one conservation rule into the REGLECONSERVATION table through an anonymous PL/SQL
' block, then writes the database-generated ID back onto the object that was passed in. The insert
' joins the session's transaction when one is already open; otherwise it opens its own and commits
' or rolls it back. Parameters are bound by name, and zero IDs, Nothing dates, Blanc enum values
' and empty strings are turned into DBNull so those columns are stored as NULL. Any failure is
' logged and rethrown as a DALException, and the command is disposed on every path.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client


Partial Public Class OracleRegleConservationDAL
  Inherits OracleObjetDAL
  Implements IRegleConservationDAL


#Region "CRUD Functions"

  ''' <summary>
  ''' Returns the same RegleConservation instance it received, with ID filled in. newRegle and its
  ''' four exemplaire objects are dereferenced without checks, so a Nothing for any of them raises
  ''' an exception inside the Try. That exception is then rolled back (when this method owns the
  ''' transaction) and wrapped like any other failure.
  ''' </summary>
  Public Function InsertRegleConservation(ByVal newRegle As RegleConservation) As RegleConservation Implements IRegleConservationDAL.InsertRegleConservation
    ' Begin of the transaction
    Dim bMustCommitOrRollBack As Boolean
    ' The flag records whether this method owns the transaction. When a caller already has one
    ' open, the flag stays False, and committing or rolling back is left to that caller so its
    ' other work is not ended early.
    If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
      bMustCommitOrRollBack = True
      Session.BeginTransaction()
    End If

    ' Declared outside the Try so the Finally block can dispose it. It stays Nothing if an
    ' exception occurs before the command is created.
    Dim cmd As OracleCommand
    Try
      ' Every dotted member below, such as .Code or .ExemplairePrimaire, refers to newRegle.
      With newRegle
        cmd = New OracleCommand


        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        ' Runs after the connection is set and before execution, so the insert belongs to the
        ' transaction that is begun or joined above and is covered by the commit or rollback
        ' below.
        Session.BindToTransaction(cmd)
        ' Binding by name is required here. Parameters are added in a different order than the
        ' placeholders appear in the SQL. For example, CONFIDENTIEL is added after IDREGLERECUEIL
        ' but sits before NUM_PRIMAIREDELAISACTIF in VALUES. With positional binding, values would
        ' land in the wrong columns.
        cmd.BindByName = True

        ' Each column has a placeholder with the same name, except DUREECONSERVATION, which is fed
        ' by :GENDUREECONSERVATION. Adding a column means changing the column list, the VALUES
        ' list and the parameters together. The RETURNING clause writes the new row's ID into the
        ' :IDRETURN bind, which is read after execution.
        cmd.CommandText = " DECLARE IDRETURN NUMBER(16); BEGIN INSERT INTO REGLECONSERVATION (IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, " &
              "NUMEROCALENDRIER, DATEAPPROBATION, ESSENTIEL, " &
              "PRIMAIREDELAISACTIF, PRIMAIRESUPPORTACTIF, PRIMAIRESUPPORTACTIF2, PRIMAIRESUPPORTACTIF3, PRIMAIREREMARQUEACTIF, " &
              "PRIMAIREDELAISSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF2, PRIMAIRESUPPORTSEMIACTIF3, PRIMAIREREMARQUESEMIACTIF, " &
              "PRIMAIREDELAISINACTIF, PRIMAIRESUPPORTINACTIF, PRIMAIRESUPPORTINACTIF2, PRIMAIRESUPPORTINACTIF3, PRIMAIREREMARQUEINACTIF, " &
              "SECONDAIREDELAISACTIF, SECONDAIRESUPPORTACTIF, SECONDAIRESUPPORTACTIF2, SECONDAIRESUPPORTACTIF3, SECONDAIREREMARQUEACTIF, " &
              "SECONDAIREDELAISSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF2, SECONDAIRESUPPORTSEMIACTIF3, SECONDAIREREMARQUESEMIACTIF, " &
              "SECONDAIREDELAISINACTIF, SECONDAIRESUPPORTINACTIF, SECONDAIRESUPPORTINACTIF2, SECONDAIRESUPPORTINACTIF3, SECONDAIREREMARQUEINACTIF, SPECIFIQUE, " &
              "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE,BANQUESDONNEES, SYSTEMESINFORMATIQUES, NOANNEXES, TYPEDOCUMENTS, FLR, " &
              "APPLYPARAMRULERCALDATES, CALCDATPHYSASA, CALCDATPHYSSAI, CALCDATELECTASA, CALCDATELECTSAI, " &
              "DUREECONSERVATION, RECUEIL, REGLE_RECUEIL, CONFIDENTIEL, " &
              "NUM_PRIMAIREDELAISACTIF, NUM_PRIMAIRESUPPORTACTIF, NUM_PRIMAIREREMARQUEACTIF, " &
              "NUM_PRIMAIREDELAISSEMIACTIF, NUM_PRIMAIRESUPPORTSEMIACTIF, NUM_PRIMAIREREMARQUESEMIACTIF, " &
              "NUM_PRIMAIREDELAISINACTIF, NUM_PRIMAIRESUPPORTINACTIF, NUM_PRIMAIREREMARQUEINACTIF, " &
              "NUM_SECONDAIREDELAISACTIF, NUM_SECONDAIRESUPPORTACTIF, NUM_SECONDAIREREMARQUEACTIF , " &
              "NUM_SECONDAIREDELAISSEMIACTIF, NUM_SECONDAIRESUPPORTSEMIACTIF, NUM_SECONDAIREREMARQUESEMIACT, " &
              "NUM_SECONDAIREDELAISINACTIF, NUM_SECONDAIRESUPPORTINACTIF, NUM_SECONDAIREREMARQUEINACTIF, REMARQUEGENERALE, " &
              "CALCALDATOBJ365ASA, CALCALDATOBJ365SAI, TITRERECUEIL, RECUEILMANUEL, IDRECUEIL, IDREGLERECUEIL) " &
              "VALUES (:IDCONVENTION, :CODE, :TITRE, :REMARQUE, :DESCRIPTEUR, :NUMEROCALENDRIER, :DATEAPPROBATION, " &
              ":ESSENTIEL, " &
              ":PRIMAIREDELAISACTIF, :PRIMAIRESUPPORTACTIF, :PRIMAIRESUPPORTACTIF2, :PRIMAIRESUPPORTACTIF3, :PRIMAIREREMARQUEACTIF, " &
              ":PRIMAIREDELAISSEMIACTIF, :PRIMAIRESUPPORTSEMIACTIF, :PRIMAIRESUPPORTSEMIACTIF2, :PRIMAIRESUPPORTSEMIACTIF3, :PRIMAIREREMARQUESEMIACTIF, " &
              ":PRIMAIREDELAISINACTIF, :PRIMAIRESUPPORTINACTIF, :PRIMAIRESUPPORTINACTIF2, :PRIMAIRESUPPORTINACTIF3, :PRIMAIREREMARQUEINACTIF, " &
              ":SECONDAIREDELAISACTIF, :SECONDAIRESUPPORTACTIF, :SECONDAIRESUPPORTACTIF2, :SECONDAIRESUPPORTACTIF3, :SECONDAIREREMARQUEACTIF, " &
              ":SECONDAIREDELAISSEMIACTIF, :SECONDAIRESUPPORTSEMIACTIF, :SECONDAIRESUPPORTSEMIACTIF2, :SECONDAIRESUPPORTSEMIACTIF3, :SECONDAIREREMARQUESEMIACTIF, " &
              ":SECONDAIREDELAISINACTIF, :SECONDAIRESUPPORTINACTIF, :SECONDAIRESUPPORTINACTIF2, :SECONDAIRESUPPORTINACTIF3, :SECONDAIREREMARQUEINACTIF, :SPECIFIQUE, " &
              ":Creele, :CreePar, :Modifiele, :ModifiePar, :inactivedate, :BANQUESDONNEES, :SYSTEMESINFORMATIQUES, :NOANNEXES, :TYPEDOCUMENTS, :FLR, " &
              ":APPLYPARAMRULERCALDATES, :CALCDATPHYSASA, :CALCDATPHYSSAI, :CALCDATELECTASA, :CALCDATELECTSAI, " &
              ":GENDUREECONSERVATION, :RECUEIL, :REGLE_RECUEIL, :CONFIDENTIEL, " &
              ":NUM_PRIMAIREDELAISACTIF, :NUM_PRIMAIRESUPPORTACTIF, :NUM_PRIMAIREREMARQUEACTIF, " &
              ":NUM_PRIMAIREDELAISSEMIACTIF, :NUM_PRIMAIRESUPPORTSEMIACTIF, :NUM_PRIMAIREREMARQUESEMIACTIF, " &
              ":NUM_PRIMAIREDELAISINACTIF, :NUM_PRIMAIRESUPPORTINACTIF, :NUM_PRIMAIREREMARQUEINACTIF, " &
              ":NUM_SECONDAIREDELAISACTIF, :NUM_SECONDAIRESUPPORTACTIF, :NUM_SECONDAIREREMARQUEACTIF, " &
              ":NUM_SECONDAIREDELAISSEMIACTIF, :NUM_SECONDAIRESUPPORTSEMIACTIF, :NUM_SECONDAIREREMARQUESEMIACT, " &
              ":NUM_SECONDAIREDELAISINACTIF, :NUM_SECONDAIRESUPPORTINACTIF, :NUM_SECONDAIREREMARQUEINACTIF, :REMARQUEGENERALE, " &
              ":CALCALDATOBJ365ASA, :CALCALDATOBJ365SAI, :TITRERECUEIL, :RECUEILMANUEL, :IDRECUEIL, :IDREGLERECUEIL) returning ID into :IDRETURN; END; "
        ' Every placeholder in the statement needs exactly one parameter with a matching name. A
        ' missing or misspelled name makes the execution fail rather than storing a default.
        AddParamToCommand(cmd, "IDCONVENTION", OracleDbType.Int64, .IdConvention)
        AddParamToCommand(cmd, "CODE", OracleDbType.Varchar2, .Code)
        AddParamToCommand(cmd, "TITRE", OracleDbType.Varchar2, .Titre)
        AddParamToCommand(cmd, "REMARQUE", OracleDbType.Varchar2, .Remarque)
        AddParamToCommand(cmd, "DESCRIPTEUR", OracleDbType.Varchar2, .Descripteur)
        AddParamToCommand(cmd, "NUMEROCALENDRIER", OracleDbType.Varchar2, .NumeroCalendrier)
        ' An unset approbation date is sent as DBNull so the column is NULL, rather than holding
        ' the default date value.
        If .DateApprobation = Nothing Then
          AddParamToCommand(cmd, "DATEAPPROBATION", OracleDbType.TimeStamp, DBNull.Value)
        Else
          AddParamToCommand(cmd, "DATEAPPROBATION", OracleDbType.TimeStamp, .DateApprobation)
        End If
        ' Boolean flags go through GetCharFromBoolean because the column is bound as a Char, not
        ' as a boolean type.
        AddParamToCommand(cmd, "ESSENTIEL", OracleDbType.Char, GetCharFromBoolean(.IsEssentiel))
        ' A delay ID of 0 means no delay for that phase and is stored as NULL. The same test is
        ' repeated for the active, semi-active and inactive phases of each exemplaire. Only 0 is
        ' tested, so a negative ID would be passed through as is.
        If (.ExemplairePrimaire.IDDelaisActif = 0) Then
          AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDDelaisActif)
        End If
        ' Support IDs are not tested for 0, so an unset support is stored as 0 rather than NULL,
        ' unlike the delay just above.
        AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDSupportActif1)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF2", OracleDbType.Int64, .ExemplairePrimaire.IDSupportActif2)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF3", OracleDbType.Int64, .ExemplairePrimaire.IDSupportActif3)
        AddParamToCommand(cmd, "PRIMAIREREMARQUEACTIF", OracleDbType.Varchar2, .ExemplairePrimaire.RemarqueActif)

        If (.ExemplairePrimaire.IDDelaisSemiActif = 0) Then
          AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDDelaisSemiActif)
        End If
        AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDSupportSemiActif1)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF2", OracleDbType.Int64, .ExemplairePrimaire.IDSupportSemiActif2)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF3", OracleDbType.Int64, .ExemplairePrimaire.IDSupportSemiActif3)
        AddParamToCommand(cmd, "PRIMAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, .ExemplairePrimaire.RemarqueSemiActif)

        If (.ExemplairePrimaire.IDDelaisInactif = 0) Then
          AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDDelaisInactif)
        End If
        AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF", OracleDbType.Int64, .ExemplairePrimaire.IDSupportInactif1)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF2", OracleDbType.Int64, .ExemplairePrimaire.IDSupportInactif2)
        AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF3", OracleDbType.Int64, .ExemplairePrimaire.IDSupportInactif3)
        AddParamToCommand(cmd, "PRIMAIREREMARQUEINACTIF", OracleDbType.Varchar2, .ExemplairePrimaire.RemarqueInactif)

        If (.ExemplaireSecondaire.IDDelaisActif = 0) Then
          AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDDelaisActif)
        End If
        AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportActif1)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF2", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportActif2)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF3", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportActif3)
        AddParamToCommand(cmd, "SECONDAIREREMARQUEACTIF", OracleDbType.Varchar2, .ExemplaireSecondaire.RemarqueActif)

        If (.ExemplaireSecondaire.IDDelaisSemiActif = 0) Then
          AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDDelaisSemiActif)
        End If
        AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportSemiActif1)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF2", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportSemiActif2)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF3", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportSemiActif3)
        AddParamToCommand(cmd, "SECONDAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, .ExemplaireSecondaire.RemarqueSemiActif)

        If (.ExemplaireSecondaire.IDDelaisInactif = 0) Then
          AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDDelaisInactif)
        End If
        AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportInactif1)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF2", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportInactif2)
        AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF3", OracleDbType.Int64, .ExemplaireSecondaire.IDSupportInactif3)
        AddParamToCommand(cmd, "SECONDAIREREMARQUEINACTIF", OracleDbType.Varchar2, .ExemplaireSecondaire.RemarqueInactif)
        ' The Specifique flag uses the same Char conversion as ESSENTIEL.
        AddParamToCommand(cmd, "SPECIFIQUE", OracleDbType.Char, GetCharFromBoolean(.Specifique))
        ' Must be called before CreerLe, CreerPar, ModifieLe and ModifiePar are read on the next
        ' lines, so the bound audit values are the ones this call leaves on the object.
        .ModifyDateCreeUserProperties()
        AddParamToCommand(cmd, "Creele", OracleDbType.TimeStamp, .CreerLe)
        AddParamToCommand(cmd, "CreePar", OracleDbType.Varchar2, .CreerPar)
        AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
        AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)

        ' Same rule as the approbation date: an unset inactive date becomes NULL.
        If (.InactiveDate = Nothing) Then
          AddParamToCommand(cmd, "inactivedate", OracleDbType.TimeStamp, DBNull.Value)
        Else
          AddParamToCommand(cmd, "inactivedate", OracleDbType.TimeStamp, .InactiveDate)
        End If

        AddParamToCommand(cmd, "BANQUESDONNEES", OracleDbType.Varchar2, .BanqueDonnee)
        AddParamToCommand(cmd, "SYSTEMESINFORMATIQUES", OracleDbType.Varchar2, .SystemeInfo)
        AddParamToCommand(cmd, "NOANNEXES", OracleDbType.Varchar2, .NoAnnexe)
        AddParamToCommand(cmd, "TYPEDOCUMENTS", OracleDbType.Varchar2, .TypeDocument)
        AddParamToCommand(cmd, "FLR", OracleDbType.Varchar2, .FLR)


        ' This flag is converted like the others but bound as Varchar2 instead of Char.
        AddParamToCommand(cmd, "APPLYPARAMRULERCALDATES", OracleDbType.Varchar2, GetCharFromBoolean(.ApplyParamRulerCalDates))
        ' A zero enum value becomes NULL. Any other value is sent as its underlying integer in a
        ' Varchar2 parameter; for example, a member whose value is 3 is stored as the text 3.
        If (.CalCalDatPhyASA = 0) Then
          AddParamToCommand(cmd, "CALCDATPHYSASA", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCDATPHYSASA", OracleDbType.Varchar2, CInt(.CalCalDatPhyASA))
        End If
        If (.CalCalDatPhySAI = 0) Then
          AddParamToCommand(cmd, "CALCDATPHYSSAI", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCDATPHYSSAI", OracleDbType.Varchar2, CInt(.CalCalDatPhySAI))
        End If
        ' The electronic and Obj365 settings are compared with the named Blanc member rather than
        ' with 0, but follow the same NULL-or-integer rule.
        If (.CalCalDatElectASA = ParametresDateValidationTypes.Blanc) Then
          AddParamToCommand(cmd, "CALCDATELECTASA", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCDATELECTASA", OracleDbType.Varchar2, CInt(.CalCalDatElectASA))
        End If
        If (.CalCalDatElectSAI = ParametresDateValidationTypes.Blanc) Then
          AddParamToCommand(cmd, "CALCDATELECTSAI", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCDATELECTSAI", OracleDbType.Varchar2, CInt(.CalCalDatElectSAI))
        End If
        'Obj365
        If (.CalCalDatObj365ASA = ParametresDateValidationTypes.Blanc) Then
          AddParamToCommand(cmd, "CALCALDATOBJ365ASA", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCALDATOBJ365ASA", OracleDbType.Varchar2, CInt(.CalCalDatObj365ASA))
        End If
        If (.CalCalDatObj365SAI = ParametresDateValidationTypes.Blanc) Then
          AddParamToCommand(cmd, "CALCALDATOBJ365SAI", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "CALCALDATOBJ365SAI", OracleDbType.Varchar2, CInt(.CalCalDatObj365SAI))
        End If
        ' A retention period of 0 is stored as NULL. Any other value goes to the DUREECONSERVATION
        ' column as a 16-bit integer through the differently named placeholder.
        If (.GenDureeConservation = 0) Then
          AddParamToCommand(cmd, "GENDUREECONSERVATION", OracleDbType.Int16, DBNull.Value)
        Else
          AddParamToCommand(cmd, "GENDUREECONSERVATION", OracleDbType.Int16, .GenDureeConservation)
        End If

        ' String.IsNullOrEmpty treats both Nothing and "" as absent, so either one is stored as
        ' NULL.
        If (String.IsNullOrEmpty(.Recueil)) Then
          AddParamToCommand(cmd, "RECUEIL", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "RECUEIL", OracleDbType.Varchar2, .Recueil)
        End If

        If (String.IsNullOrEmpty(.RegleRecueil)) Then
          AddParamToCommand(cmd, "REGLE_RECUEIL", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "REGLE_RECUEIL", OracleDbType.Varchar2, .RegleRecueil)
        End If


        If (String.IsNullOrEmpty(.TitreRecueil)) Then
          AddParamToCommand(cmd, "TITRERECUEIL", OracleDbType.Varchar2, DBNull.Value)
        Else
          AddParamToCommand(cmd, "TITRERECUEIL", OracleDbType.Varchar2, .TitreRecueil)
        End If
        ' The manual-collection flag is always sent as a Char. Unlike the other collection fields,
        ' it has no NULL case.
        AddParamToCommand(cmd, "RECUEILMANUEL", OracleDbType.Char, GetCharFromBoolean(.RecueilManuel))
        ' Here the test is > 0 rather than = 0, so both zero and negative IDs become NULL.
        If (.IdRecueil > 0) Then
          AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, .IdRecueil)
        Else
          AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, DBNull.Value)
        End If
        If (.IdRegleRecueil > 0) Then
          AddParamToCommand(cmd, "IDREGLERECUEIL", OracleDbType.Int64, .IdRegleRecueil)
        Else
          AddParamToCommand(cmd, "IDREGLERECUEIL", OracleDbType.Int64, DBNull.Value)
        End If
        ' Bound out of SQL order; this works only because BindByName is True.
        AddParamToCommand(cmd, "CONFIDENTIEL", OracleDbType.Char, GetCharFromBoolean(.IsConfidential))
        ' The digital exemplaires carry a single support per phase, so only IDSupport…1 is bound
        ' for them. Their delays follow the same 0-to-NULL rule as the paper ones.
        If (.ExemplaireNumeriquePrimaire.IDDelaisActif = 0) Then
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDDelaisActif)
        End If
        AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDSupportActif1)
        AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEACTIF", OracleDbType.Varchar2, .ExemplaireNumeriquePrimaire.RemarqueActif)

        If (.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = 0) Then
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
        End If
        AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTSEMIACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
        AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, .ExemplaireNumeriquePrimaire.RemarqueSemiActif)

        If (.ExemplaireNumeriquePrimaire.IDDelaisInactif = 0) Then
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDDelaisInactif)
        End If
        AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTINACTIF", OracleDbType.Int64, .ExemplaireNumeriquePrimaire.IDSupportInactif1)
        AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEINACTIF", OracleDbType.Varchar2, .ExemplaireNumeriquePrimaire.RemarqueInactif)

        If (.ExemplaireNumeriqueSecondaire.IDDelaisActif = 0) Then
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDDelaisActif)
        End If
        AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDSupportActif1)
        AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEACTIF", OracleDbType.Varchar2, .ExemplaireNumeriqueSecondaire.RemarqueActif)

        If (.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = 0) Then
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
        End If
        AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTSEMIACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
        ' The parameter name is shorter than the others in its group. It must stay identical to
        ' the placeholder and column NUM_SECONDAIREREMARQUESEMIACT, or binding fails.
        AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUESEMIACT", OracleDbType.Varchar2, .ExemplaireNumeriqueSecondaire.RemarqueSemiActif)

        If (.ExemplaireNumeriqueSecondaire.IDDelaisInactif = 0) Then
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
        Else
          AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDDelaisInactif)
        End If
        AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTINACTIF", OracleDbType.Int64, .ExemplaireNumeriqueSecondaire.IDSupportInactif1)
        AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEINACTIF", OracleDbType.Varchar2, .ExemplaireNumeriqueSecondaire.RemarqueInactif)
        AddParamToCommand(cmd, "REMARQUEGENERALE", OracleDbType.Varchar2, .RemarqueGenerale)

        ' Built by hand because it has no input value to pass to AddParamToCommand. Int64 holds
        ' the NUMBER(16) ID returned by the RETURNING clause.
        Dim outPut As New OracleParameter
        outPut.OracleDbType = OracleDbType.Int64
        outPut.ParameterName = "IDRETURN"
        outPut.Direction = ParameterDirection.Output
        cmd.Parameters.Add(outPut)


        ' Runs the whole PL/SQL block in one round trip. The output parameter holds the new ID
        ' only after this call returns.
        cmd.ExecuteNonQuery()
        ' The value goes through ToString before Long.Parse, so the parse does not depend on which
        ' provider type Value holds. If the parse throws, the Catch rolls back an owned
        ' transaction and newRegle.ID is left unchanged.
        .ID = Long.Parse(outPut.Value.ToString())
      End With
      ' Commits only a transaction this method began. A caller's transaction stays open.
      If bMustCommitOrRollBack Then Session.CommitTransaction()

    Catch ex As Exception
      ' Rolls back only an owned transaction. Inside a caller's transaction, the rethrown
      ' exception lets the caller choose whether to roll back.
      If bMustCommitOrRollBack Then Session.RollbackTransaction()
      ' The original exception is logged with its stack before it is wrapped.
      m_logger.Error("Erreur à l'exécution de la fonction 'InsertRegleConservation'", ex)
      ' The message combines ERRORMESSAGE, formatted with the method name, and the original
      ' message. The original exception is kept as the inner exception.
      Throw New DALException(String.Format(ERRORMESSAGE, "InsertRegleConservation") & ex.Message, ex)
    Finally
      ' Runs on both success and failure, so the command is released after each insert. The
      ' Nothing test covers a failure before the command was created.
      If cmd IsNot Nothing Then
        ' L'obejt OracleCommand doit être détruit après chaque requête
        cmd.Dispose()

      End If

    End Try
    ' Reached only on success, since the Catch always rethrows. The returned object is the
    ' caller's own instance, now carrying the generated ID.
    Return newRegle

  End Function

#End Region
End Class
