' Writes one retention rule back to its REGLECONSERVATION row with a single parameterised Oracle
' UPDATE keyed on the rule's ID. The method opens a transaction only when the session has none,
' and it commits or rolls back only a transaction it opened itself, so it can run alone or inside
' a caller's larger unit of work. Before the values are bound it stamps the rule's modification
' date and user, so the object passed in is changed as a side effect, even when the update later
' fails. Each field has its own rule for when it is written as database NULL: equal to Nothing,
' zero, -1, an empty string or an id that is not positive. Any failure inside the update is logged
' and rethrown as a DALException that wraps the original exception.
#Region "Imports"

Imports System.Data
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.BO
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
#End Region

Partial Public Class OracleRegleConservationDAL
    Inherits OracleObjetDAL
    Implements IRegleConservationDAL

#Region "Méthodes publiques"


#Region "Update"

    ''' <summary>
    ''' Modifie une règle de conservation.
    ''' </summary>
    ''' <param name="objRegle">Règle à modifier</param>
    ''' <remarks></remarks>
    Public Sub UpdateRegleConservation(ByVal objRegle As RegleConservation) Implements IRegleConservationDAL.UpdateRegleConservation

        ' True only when this method opened the transaction itself. It stays False when the caller
        ' already holds one, and then commit and rollback are left to that caller.
        Dim SafeTransaction As Boolean
        Dim cmd As OracleCommand = Nothing

        ' BeginTransaction runs outside the Try block. If it fails, the exception propagates
        ' unwrapped and nothing is rolled back.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            SafeTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' A local alias of the argument. Every property read and the stamping call below act
            ' on the caller's own object.
            Dim objregcons As RegleConservation = objRegle

            cmd = New OracleCommand()
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection
            ' Binding must happen before execution so that the UPDATE runs inside the session's
            ' current transaction, whether it was just opened here or already belonged to the
            ' caller.
            Session.BindToTransaction(cmd)

            ' With BindByName set, ODP.NET matches parameters to placeholders by name instead of
            ' by position. The order of the AddParamToCommand calls below does not follow the SQL:
            ' ID is added first but sits last in the WHERE clause, and CONFIDENTIEL is added after
            ' IDREGLERECUEIL. Switching to positional binding would put values into the wrong
            ' columns.
            cmd.BindByName = True

            ' Each placeholder name must match a name passed to AddParamToCommand below. Some
            ' differ from their column: DUREECONSERVATION takes :GENDUREECONSERVATION, and the
            ' column NUM_SECONDAIREREMARQUESEMIACT and its placeholder both use that shortened
            ' name. The NUM_ columns have only one support id per state, unlike the three per
            ' state of the primary and secondary copies.
            cmd.CommandText = "UPDATE REGLECONSERVATION SET IDCONVENTION=:IDCONVENTION, CODE=:CODE, TITRE=:TITRE, REMARQUE=:REMARQUE, DESCRIPTEUR=:DESCRIPTEUR, NUMEROCALENDRIER=:NUMEROCALENDRIER, DATEAPPROBATION=:DATEAPPROBATION, ESSENTIEL=:ESSENTIEL, PRIMAIREDELAISACTIF=:PRIMAIREDELAISACTIF, PRIMAIRESUPPORTACTIF=:PRIMAIRESUPPORTACTIF, PRIMAIRESUPPORTACTIF2=:PRIMAIRESUPPORTACTIF2, PRIMAIRESUPPORTACTIF3=:PRIMAIRESUPPORTACTIF3, PRIMAIREREMARQUEACTIF=:PRIMAIREREMARQUEACTIF, PRIMAIREDELAISSEMIACTIF=:PRIMAIREDELAISSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF=:PRIMAIRESUPPORTSEMIACTIF, PRIMAIRESUPPORTSEMIACTIF2=:PRIMAIRESUPPORTSEMIACTIF2, PRIMAIRESUPPORTSEMIACTIF3=:PRIMAIRESUPPORTSEMIACTIF3, PRIMAIREREMARQUESEMIACTIF=:PRIMAIREREMARQUESEMIACTIF, PRIMAIREDELAISINACTIF=:PRIMAIREDELAISINACTIF, PRIMAIRESUPPORTINACTIF=:PRIMAIRESUPPORTINACTIF, PRIMAIRESUPPORTINACTIF2=:PRIMAIRESUPPORTINACTIF2, PRIMAIRESUPPORTINACTIF3=:PRIMAIRESUPPORTINACTIF3, PRIMAIREREMARQUEINACTIF=:PRIMAIREREMARQUEINACTIF, SECONDAIREDELAISACTIF=:SECONDAIREDELAISACTIF, SECONDAIRESUPPORTACTIF=:SECONDAIRESUPPORTACTIF, SECONDAIRESUPPORTACTIF2=:SECONDAIRESUPPORTACTIF2, SECONDAIRESUPPORTACTIF3=:SECONDAIRESUPPORTACTIF3, SECONDAIREREMARQUEACTIF=:SECONDAIREREMARQUEACTIF, SECONDAIREDELAISSEMIACTIF=:SECONDAIREDELAISSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF=:SECONDAIRESUPPORTSEMIACTIF, SECONDAIRESUPPORTSEMIACTIF2=:SECONDAIRESUPPORTSEMIACTIF2, SECONDAIRESUPPORTSEMIACTIF3=:SECONDAIRESUPPORTSEMIACTIF3, SECONDAIREREMARQUESEMIACTIF=:SECONDAIREREMARQUESEMIACTIF, SECONDAIREDELAISINACTIF=:SECONDAIREDELAISINACTIF, SECONDAIRESUPPORTINACTIF=:SECONDAIRESUPPORTINACTIF, SECONDAIRESUPPORTINACTIF2=:SECONDAIRESUPPORTINACTIF2, SECONDAIRESUPPORTINACTIF3=:SECONDAIRESUPPORTINACTIF3, SECONDAIREREMARQUEINACTIF=:SECONDAIREREMARQUEINACTIF, SPECIFIQUE=:SPECIFIQUE, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, INACTIVEDATE=:inactivedate, BANQUESDONNEES=:BANQUESDONNEES, SYSTEMESINFORMATIQUES=:SYSTEMESINFORMATIQUES, NOANNEXES=:NOANNEXES, TYPEDOCUMENTS=:TYPEDOCUMENTS, FLR=:FLR, APPLYPARAMRULERCALDATES=:APPLYPARAMRULERCALDATES, CALCDATPHYSASA=:CALCDATPHYSASA, CALCDATPHYSSAI=:CALCDATPHYSSAI, CALCDATELECTASA=:CALCDATELECTASA, CALCDATELECTSAI=:CALCDATELECTSAI, DUREECONSERVATION=:GENDUREECONSERVATION, RECUEIL=:RECUEIL, REGLE_RECUEIL=:REGLE_RECUEIL, CONFIDENTIEL=:CONFIDENTIEL, NUM_PRIMAIREDELAISACTIF=:NUM_PRIMAIREDELAISACTIF,NUM_PRIMAIRESUPPORTACTIF=:NUM_PRIMAIRESUPPORTACTIF, NUM_PRIMAIREREMARQUEACTIF=:NUM_PRIMAIREREMARQUEACTIF, NUM_PRIMAIREDELAISSEMIACTIF=:NUM_PRIMAIREDELAISSEMIACTIF, NUM_PRIMAIRESUPPORTSEMIACTIF=:NUM_PRIMAIRESUPPORTSEMIACTIF, NUM_PRIMAIREREMARQUESEMIACTIF=:NUM_PRIMAIREREMARQUESEMIACTIF, NUM_PRIMAIREDELAISINACTIF=:NUM_PRIMAIREDELAISINACTIF, NUM_PRIMAIRESUPPORTINACTIF=:NUM_PRIMAIRESUPPORTINACTIF, NUM_PRIMAIREREMARQUEINACTIF=:NUM_PRIMAIREREMARQUEINACTIF, NUM_SECONDAIREDELAISACTIF=:NUM_SECONDAIREDELAISACTIF, NUM_SECONDAIRESUPPORTACTIF=:NUM_SECONDAIRESUPPORTACTIF, NUM_SECONDAIREREMARQUEACTIF=:NUM_SECONDAIREREMARQUEACTIF, NUM_SECONDAIREDELAISSEMIACTIF=:NUM_SECONDAIREDELAISSEMIACTIF, NUM_SECONDAIRESUPPORTSEMIACTIF=:NUM_SECONDAIRESUPPORTSEMIACTIF, NUM_SECONDAIREREMARQUESEMIACT=:NUM_SECONDAIREREMARQUESEMIACT, NUM_SECONDAIREDELAISINACTIF=:NUM_SECONDAIREDELAISINACTIF, NUM_SECONDAIRESUPPORTINACTIF=:NUM_SECONDAIRESUPPORTINACTIF, NUM_SECONDAIREREMARQUEINACTIF=:NUM_SECONDAIREREMARQUEINACTIF, REMARQUEGENERALE=:REMARQUEGENERALE, CALCALDATOBJ365ASA=:CALCALDATOBJ365ASA, CALCALDATOBJ365SAI=:CALCALDATOBJ365SAI, TITRERECUEIL=:TITRERECUEIL, RECUEILMANUEL=:RECUEILMANUEL,IDRECUEIL=:IDRECUEIL , IDREGLERECUEIL=:IDREGLERECUEIL WHERE ID = :ID"

            ' ID only selects the row in the WHERE clause. If no row has this ID, the statement
            ' updates nothing, and the row count is not checked afterwards.
            AddParamToCommand(cmd, "ID", OracleDbType.Int64, objregcons.ID)
            AddParamToCommand(cmd, "IDCONVENTION", OracleDbType.Int64, objregcons.IdConvention)
            AddParamToCommand(cmd, "CODE", OracleDbType.Varchar2, objregcons.Code)
            AddParamToCommand(cmd, "TITRE", OracleDbType.Varchar2, objregcons.Titre)
            AddParamToCommand(cmd, "REMARQUE", OracleDbType.Varchar2, objregcons.Remarque)
            AddParamToCommand(cmd, "DESCRIPTEUR", OracleDbType.Varchar2, objregcons.Descripteur)
            AddParamToCommand(cmd, "NUMEROCALENDRIER", OracleDbType.Varchar2, objregcons.NumeroCalendrier)
            ' An approval date equal to Nothing is stored as NULL instead of being sent as a
            ' value.
            If objregcons.DateApprobation = Nothing Then
                AddParamToCommand(cmd, "DATEAPPROBATION", OracleDbType.TimeStamp, DBNull.Value)
            Else
                AddParamToCommand(cmd, "DATEAPPROBATION", OracleDbType.TimeStamp, objregcons.DateApprobation)
            End If
            ' The Boolean flag is turned into a character by GetCharFromBoolean before it is bound
            ' to the CHAR column.
            AddParamToCommand(cmd, "ESSENTIEL", OracleDbType.Char, GetCharFromBoolean(objregcons.IsEssentiel))

            ' For each storage state (active, semi-active, inactive), only the delay id is tested
            ' against Nothing and mapped to NULL. The support ids and remarks that follow are
            ' bound as they are, with no such check.
            If objregcons.ExemplairePrimaire.IDDelaisActif = Nothing Then
                AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "PRIMAIREDELAISACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDDelaisActif)
            End If

            ' There are three support slots per state, and each is written unconditionally,
            ' whatever value it holds.
            AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportActif1)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF2", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportActif2)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTACTIF3", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportActif3)
            AddParamToCommand(cmd, "PRIMAIREREMARQUEACTIF", OracleDbType.Varchar2, objregcons.ExemplairePrimaire.RemarqueActif)

            If objregcons.ExemplairePrimaire.IDDelaisSemiActif = Nothing Then
                AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDDelaisSemiActif)
            End If

            AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportSemiActif1)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF2", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportSemiActif2)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTSEMIACTIF3", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportSemiActif3)
            AddParamToCommand(cmd, "PRIMAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, objregcons.ExemplairePrimaire.RemarqueSemiActif)

            If objregcons.ExemplairePrimaire.IDDelaisInactif = Nothing Then
                AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "PRIMAIREDELAISINACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDDelaisInactif)
            End If

            AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportInactif1)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF2", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportInactif2)
            AddParamToCommand(cmd, "PRIMAIRESUPPORTINACTIF3", OracleDbType.Int64, objregcons.ExemplairePrimaire.IDSupportInactif3)
            AddParamToCommand(cmd, "PRIMAIREREMARQUEINACTIF", OracleDbType.Varchar2, objregcons.ExemplairePrimaire.RemarqueInactif)

            ' The secondary copy uses exactly the same pattern as the primary copy above,
            ' including the Nothing-to-NULL rule that applies only to the delay ids.
            If objregcons.ExemplaireSecondaire.IDDelaisActif = Nothing Then
                AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "SECONDAIREDELAISACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDDelaisActif)
            End If

            AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportActif1)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF2", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportActif2)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTACTIF3", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportActif3)
            AddParamToCommand(cmd, "SECONDAIREREMARQUEACTIF", OracleDbType.Varchar2, objregcons.ExemplaireSecondaire.RemarqueActif)

            If objregcons.ExemplaireSecondaire.IDDelaisSemiActif = Nothing Then
                AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDDelaisSemiActif)
            End If

            AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportSemiActif1)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF2", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportSemiActif2)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTSEMIACTIF3", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportSemiActif3)
            AddParamToCommand(cmd, "SECONDAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, objregcons.ExemplaireSecondaire.RemarqueSemiActif)

            If objregcons.ExemplaireSecondaire.IDDelaisInactif = Nothing Then
                AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "SECONDAIREDELAISINACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDDelaisInactif)
            End If

            AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportInactif1)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF2", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportInactif2)
            AddParamToCommand(cmd, "SECONDAIRESUPPORTINACTIF3", OracleDbType.Int64, objregcons.ExemplaireSecondaire.IDSupportInactif3)
            AddParamToCommand(cmd, "SECONDAIREREMARQUEINACTIF", OracleDbType.Varchar2, objregcons.ExemplaireSecondaire.RemarqueInactif)

            ' Like ESSENTIEL, the specific flag goes through GetCharFromBoolean into a CHAR
            ' column.
            AddParamToCommand(cmd, "SPECIFIQUE", OracleDbType.Char, GetCharFromBoolean(objregcons.Specifique))

            ' Must run before ModifieLe and ModifiePar are bound, so the row receives the freshly
            ' stamped values. A rollback later on does not undo this change to the object in
            ' memory.
            objregcons.ModifyDateModifUserProperties()
            AddParamToCommand(cmd, "Modifiele", OracleDbType.TimeStamp, objregcons.ModifieLe)
            AddParamToCommand(cmd, "ModifiePar", OracleDbType.Varchar2, objregcons.ModifiePar)
            ' An inactive date equal to Nothing clears the column to NULL, so passing no date
            ' reactivates nothing by itself but erases any stored date.
            If objregcons.InactiveDate = Nothing Then
                AddParamToCommand(cmd, "inactivedate", OracleDbType.TimeStamp, DBNull.Value)
            Else
                AddParamToCommand(cmd, "inactivedate", OracleDbType.TimeStamp, objregcons.InactiveDate)
            End If

            AddParamToCommand(cmd, "BANQUESDONNEES", OracleDbType.Varchar2, objregcons.BanqueDonnee)
            AddParamToCommand(cmd, "SYSTEMESINFORMATIQUES", OracleDbType.Varchar2, objregcons.SystemeInfo)
            AddParamToCommand(cmd, "NOANNEXES", OracleDbType.Varchar2, objregcons.NoAnnexe)
            AddParamToCommand(cmd, "TYPEDOCUMENTS", OracleDbType.Varchar2, objregcons.TypeDocument)
            AddParamToCommand(cmd, "FLR", OracleDbType.Varchar2, objregcons.FLR)

            ' The same character conversion as the other flags, but this one is bound as Varchar2
            ' rather than Char.
            AddParamToCommand(cmd, "APPLYPARAMRULERCALDATES", OracleDbType.Varchar2, GetCharFromBoolean(objregcons.ApplyParamRulerCalDates))

            ' For the two physical calculation fields, 0 is the value that means none and is
            ' written as NULL. For example, a CalCalDatPhyASA of 0 stores NULL, while 3 stores 3.
            If objregcons.CalCalDatPhyASA = 0 Then
                AddParamToCommand(cmd, "CALCDATPHYSASA", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCDATPHYSASA", OracleDbType.Varchar2, CInt((objregcons.CalCalDatPhyASA)))
            End If

            If objregcons.CalCalDatPhySAI = 0 Then
                AddParamToCommand(cmd, "CALCDATPHYSSAI", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCDATPHYSSAI", OracleDbType.Varchar2, CInt(objregcons.CalCalDatPhySAI))
            End If

            ' The electronic and 365 calculation fields use -1 instead of 0 as their none value.
            ' Here 0 is a real value and is written as 0; only -1 becomes NULL. Each stored value
            ' goes through CInt and is bound to a Varchar2 parameter.
            If objregcons.CalCalDatElectASA = -1 Then
                AddParamToCommand(cmd, "CALCDATELECTASA", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCDATELECTASA", OracleDbType.Varchar2, CInt(objregcons.CalCalDatElectASA))
            End If

            If objregcons.CalCalDatElectSAI = -1 Then
                AddParamToCommand(cmd, "CALCDATELECTSAI", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCDATELECTSAI", OracleDbType.Varchar2, CInt(objregcons.CalCalDatElectSAI))
            End If

            If objregcons.CalCalDatObj365ASA = -1 Then
                AddParamToCommand(cmd, "CALCALDATOBJ365ASA", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCALDATOBJ365ASA", OracleDbType.Varchar2, CInt(objregcons.CalCalDatObj365ASA))
            End If

            If objregcons.CalCalDatObj365SAI = -1 Then
                AddParamToCommand(cmd, "CALCALDATOBJ365SAI", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "CALCALDATOBJ365SAI", OracleDbType.Varchar2, CInt(objregcons.CalCalDatObj365SAI))
            End If

            ' GENDUREECONSERVATION is the placeholder name that fills the DUREECONSERVATION
            ' column. It is bound as Int16, and a value equal to Nothing becomes NULL.
            If objregcons.GenDureeConservation = Nothing Then
                AddParamToCommand(cmd, "GENDUREECONSERVATION", OracleDbType.Int16, DBNull.Value)
            Else
                AddParamToCommand(cmd, "GENDUREECONSERVATION", OracleDbType.Int16, objregcons.GenDureeConservation)
            End If

            ' For the three collection text fields, both Nothing and an empty string become NULL.
            ' By contrast, Code, Titre and the other plain text fields above are bound as they
            ' are.
            If String.IsNullOrEmpty(objregcons.Recueil) Then
                AddParamToCommand(cmd, "RECUEIL", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "RECUEIL", OracleDbType.Varchar2, objregcons.Recueil)
            End If

            If String.IsNullOrEmpty(objregcons.RegleRecueil) Then
                AddParamToCommand(cmd, "REGLE_RECUEIL", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "REGLE_RECUEIL", OracleDbType.Varchar2, objregcons.RegleRecueil)
            End If

            If String.IsNullOrEmpty(objregcons.TitreRecueil) Then
                AddParamToCommand(cmd, "TITRERECUEIL", OracleDbType.Varchar2, DBNull.Value)
            Else
                AddParamToCommand(cmd, "TITRERECUEIL", OracleDbType.Varchar2, objregcons.TitreRecueil)
            End If

            ' The manual-collection flag is always written through GetCharFromBoolean; it has no
            ' NULL case.
            AddParamToCommand(cmd, "RECUEILMANUEL", OracleDbType.Char, GetCharFromBoolean(objregcons.RecueilManuel))

            ' Only a positive id is stored. Zero and any negative value both become NULL, so an
            ' IdRecueil of 0 clears the link.
            If objregcons.IdRecueil > 0 Then
                AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, objregcons.IdRecueil)
            Else
                AddParamToCommand(cmd, "IDRECUEIL", OracleDbType.Int64, DBNull.Value)
            End If

            ' The same positive-only rule as IdRecueil: an IdRegleRecueil of 0 or below becomes
            ' NULL.
            If objregcons.IdRegleRecueil > 0 Then
                AddParamToCommand(cmd, "IDREGLERECUEIL", OracleDbType.Int64, objregcons.IdRegleRecueil)
            Else
                AddParamToCommand(cmd, "IDREGLERECUEIL", OracleDbType.Int64, DBNull.Value)
            End If

            ' Bound after the collection fields even though its placeholder comes earlier in the
            ' SQL. This works only because BindByName is set.
            AddParamToCommand(cmd, "CONFIDENTIEL", OracleDbType.Char, GetCharFromBoolean(objregcons.IsConfidential))

            ' NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE --- NUMERIQUE

            ' Elements Primaire
            If objregcons.ExemplaireNumeriquePrimaire.IDDelaisActif = Nothing Then
                ' The digital primary copy follows the same rule as the paper copies: the delay id
                ' equal to Nothing becomes NULL.
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDDelaisActif)
            End If

            ' Only the first support slot of each state is read from the digital copy, because the
            ' table has a single NUM_ support column per state.
            AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDSupportActif1)
            AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEACTIF", OracleDbType.Varchar2, objregcons.ExemplaireNumeriquePrimaire.RemarqueActif)

            If objregcons.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = Nothing Then
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDDelaisSemiActif)
            End If

            AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDSupportSemiActif1)
            AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUESEMIACTIF", OracleDbType.Varchar2, objregcons.ExemplaireNumeriquePrimaire.RemarqueSemiActif)

            If objregcons.ExemplaireNumeriquePrimaire.IDDelaisInactif = Nothing Then
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_PRIMAIREDELAISINACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDDelaisInactif)
            End If

            AddParamToCommand(cmd, "NUM_PRIMAIRESUPPORTINACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriquePrimaire.IDSupportInactif1)
            AddParamToCommand(cmd, "NUM_PRIMAIREREMARQUEINACTIF", OracleDbType.Varchar2, objregcons.ExemplaireNumeriquePrimaire.RemarqueInactif)

            ' Éléments Secondaire
            If objregcons.ExemplaireNumeriqueSecondaire.IDDelaisActif = Nothing Then
                ' The digital secondary copy repeats the digital primary pattern: delay ids are
                ' checked against Nothing, and support ids and remarks are bound directly.
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDDelaisActif)
            End If

            AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDSupportActif1)
            AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEACTIF", OracleDbType.Varchar2, objregcons.ExemplaireNumeriqueSecondaire.RemarqueActif)

            If objregcons.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = Nothing Then
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif)
            End If

            AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTSEMIACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1)
            ' The parameter name is the shortened NUM_SECONDAIREREMARQUESEMIACT, the same string
            ' used by the placeholder and the column in the SQL.
            AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUESEMIACT", OracleDbType.Varchar2, objregcons.ExemplaireNumeriqueSecondaire.RemarqueSemiActif)

            If objregcons.ExemplaireNumeriqueSecondaire.IDDelaisInactif = Nothing Then
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", OracleDbType.Int64, DBNull.Value)
            Else
                AddParamToCommand(cmd, "NUM_SECONDAIREDELAISINACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDDelaisInactif)
            End If

            AddParamToCommand(cmd, "NUM_SECONDAIRESUPPORTINACTIF", OracleDbType.Int64, objregcons.ExemplaireNumeriqueSecondaire.IDSupportInactif1)
            AddParamToCommand(cmd, "NUM_SECONDAIREREMARQUEINACTIF", OracleDbType.Varchar2, objregcons.ExemplaireNumeriqueSecondaire.RemarqueInactif)

            ' General remark is bound as it is. It is the last parameter, and all placeholders in
            ' the statement must be bound before execution.
            AddParamToCommand(cmd, "REMARQUEGENERALE", OracleDbType.Varchar2, objregcons.RemarqueGenerale)
            ' The number of rows affected is not checked, so a missing ID finishes without an
            ' error.
            cmd.ExecuteNonQuery()

            ' Drops only the local alias. The caller's object keeps the new modification stamp.
            objregcons = Nothing

            ' The commit happens only when this method opened the transaction. Otherwise the
            ' update stays pending in the caller's transaction until the caller commits it.
            If SafeTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The rollback is also limited to the method's own transaction. When the caller owns
            ' it, the transaction is left open so the caller decides whether to roll back.
            If SafeTransaction Then
                Session.RollbackTransaction()
            End If
            ' The error is logged before being rethrown, so it is recorded even if a caller later
            ' swallows the DALException.
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateRegleConservation'", ex)
            ' The message is the formatted ERRORMESSAGE for this method followed by the original
            ' message, and the original exception is kept as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateRegleConservation") & ex.Message, ex)
        Finally
            ' Runs after a commit or after a rollback and rethrow. The Nothing check covers a
            ' failure before the command was created.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

#End Region


#End Region

#Region "Méthodes privées"

#End Region

End Class
