' Reads and writes rows of the Oracle CALENDRIER table, where each row links an object ID to a
' retention rule, a classification code, a copy type, a state, disposition dates, subdivisions and
' a sequence number. Every command uses the inherited Session's connection and is bound to its
' current transaction. A write method opens its own transaction only when the session has none,
' and then it alone commits or rolls it back. Reads rebuild Calendrier objects column by column
' and load the linked rule and code through sibling DALs from Factory on the same Session. Inserts
' and updates save a specific code or rule through those DALs before writing the calendar row.
' Sequence numbers are computed from stored values and a mask, and failures other than a missing
' record are logged and rethrown as DALException.
Option Strict Off
Option Explicit On 

Imports System.ComponentModel
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Every operation goes through the inherited Session: it supplies the Oracle connection and the
''' transaction each command is bound to, and it is passed to Factory when the sibling rule and code
''' DALs are needed.
''' </summary>
Public Class OracleCalendrierDAL
    Inherits BaseDAL
    Implements ICalendrierDAL

    ''' <summary>
    ''' The {0} slot takes the name of the failing operation, and each catch block appends the inner
    ''' exception's message after the formatted text to build the DALException message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Column order matters: CreateCalendrierFromDataReader reads by ordinal 0 to 15. Adding or
    ''' reordering a column here must be matched there and in the two list queries at the end of the
    ''' class, which repeat the same column order.
    ''' </summary>
    Const SQLFETCHCALENDRIER = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, idSubdUniforme, idSubdNominative, idSubdSpecifique, numeroSequence, RuleWithNoCodeClass, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT FROM CALENDRIER"
    ''' <summary>
    ''' One logger is shared by all instances; every catch block logs through it before wrapping the
    ''' exception.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' Returns exactly one calendar, or throws RecordInexistantException when no row has that
    ''' IDOBJET. Both delete methods use that exception to mean "nothing to delete", so it must keep
    ''' its type. Any other failure surfaces as DALException.
    ''' </summary>
    Public Function FetchCalendrier(ByVal IDObjet As Long) As Calendrier Implements ICalendrierDAL.FetchCalendrier
        Dim objCalendrier As Calendrier
        Dim objReader As OracleDataReader = Nothing
        ' The WHERE clause is appended to the shared select so that the column ordinals stay the
        ' ones CreateCalendrierFromDataReader expects.
        Dim objCommand As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHCALENDRIER & " WHERE IDOBJET = :IDOBJET", DATASOURCECONNECTION)

        'Bind the command to current Session object
        Session.BindToTransaction(objCommand)
        ' The parameter is added after the transaction binding; both must be in place before
        ' ExecuteReader runs.
        OracleCommon.AddParamToCommand(objCommand, "IDOBJET", OracleDbType.Int64, IDObjet)

        Try
            'Chercher une seule instruction
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                ' Building the object may call the rule and code DALs while this reader is still
                ' open on the same connection.
                objCalendrier = CreateCalendrierFromDataReader(objReader)
            Else
                ' The missing-record case is raised inside the Try on purpose. The first Catch
                ' lets it pass unchanged instead of turning it into a DALException.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au Calendrier ID #" & IDObjet)
            End If
        Catch objEx As RecordInexistantException
            ' The exception is rethrown as is, so callers can tell a missing calendar apart from a
            ' database failure.
            Throw
        Catch oEx As Exception
            m_logger.Error("Erreur de lecture: ", oEx)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassification") & oEx.Message, oEx)
        Finally
            ' The reader is closed before the command is disposed. The IsClosed check avoids
            ' closing a reader that is already closed, and a Nothing reader is skipped when
            ' ExecuteReader itself failed.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return objCalendrier
    End Function

    ''' <summary>
    ''' Looks up the calendar and then removes its specific classification code and its specific
    ''' retention rule when no other calendar uses them. Unlike DeleteCalendrierPermanently, it runs
    ''' no DELETE against CALENDRIER itself. All deletes share one transaction, either the caller's
    ''' or one opened here.
    ''' </summary>
    Public Sub DeleteCalendrier(ByVal IdObjet As Long) Implements ICalendrierDAL.DeleteCalendrier
        Dim objCalendrier As Calendrier = Nothing
        Try
            ' If the calendar does not exist, the method returns at once without opening a
            ' transaction or touching dependents. Any other fetch failure propagates as
            ' DALException.
            objCalendrier = FetchCalendrier(IdObjet)
        Catch objEx As RecordInexistantException
            ' Do nothing
            Exit Sub
        End Try

        Dim bMustDeleteCodeClass As Boolean
        Dim bMustDeleteRegle As Boolean
        Dim bOuterTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing

        Dim lidCodeClass As Long = 0
        Dim lidRegle As Long = 0

        ' Each side is checked in its own Try. If reading the code fails, the rule can still be
        ' checked and deleted, and the other way round.
        If objCalendrier IsNot Nothing Then

            Try
                lidCodeClass = objCalendrier.CalendrierCodeClassification.ID
                ' CanDeleteCodeClassification returns False at once for a non-specific code. For a
                ' specific one it counts the calendars that reference it, and this calendar's own
                ' row counts as one of them.
                bMustDeleteCodeClass = CanDeleteCodeClassification(objCalendrier.CalendrierCodeClassification.Specifique, lidCodeClass)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
                ' After a failure bMustDeleteCodeClass keeps its default False, so no code is
                ' deleted. The error is only logged and does not stop the method.
                lidCodeClass = 0
            End Try

            Try
                lidRegle = objCalendrier.CalendrierRegleConservation.ID
                bMustDeleteRegle = CanDeleteRegleConservation(objCalendrier.CalendrierRegleConservation.Specifique, lidRegle)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
                lidRegle = 0
            End Try

        End If

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            ' bOuterTransaction records that this method owns the transaction. Only then does it
            ' commit or roll back. When the caller already holds a transaction, the deletes join
            ' it and the caller decides the outcome.
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try
            If (bMustDeleteCodeClass = True) Then
                ' The sibling DAL is obtained with the same Session, so its delete runs on the
                ' same connection and inside the same transaction as this method.
                Dim objCodeClassificationDAL As ICodeClassificationDAL = DirectCast(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL)
                objCodeClassificationDAL.DeleteCodeClassification(lidCodeClass)
            End If

            If (bMustDeleteRegle = True) Then
                Dim objRegleConservationDAL As IRegleConservationDAL = DirectCast(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL)
                objRegleConservationDAL.DeleteRegleConservation(lidRegle)
            End If

            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Only rollback if the transaction was started in this method
            If bOuterTransaction Then
                ' Rollback happens only for a transaction opened here. A transaction owned by the
                ' caller is left for the caller to roll back after it receives the DALException.
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCalendrier") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the CALENDRIER row for IdObjet, then its specific code and rule when no other
    ''' calendar references them. All of this runs in one transaction, so a failure in any step
    ''' undoes the row delete as well when this method owns the transaction.
    ''' </summary>
    Public Sub DeleteCalendrierPermanently(ByVal IdObjet As Long) Implements ICalendrierDAL.DeleteCalendrierPermanently
        Dim objCalendrier As Calendrier = Nothing
        Try
            ' A missing calendar returns silently, the same way as in DeleteCalendrier, so
            ' deleting twice is not an error.
            objCalendrier = FetchCalendrier(IdObjet)
        Catch objEx As RecordInexistantException
            ' Do nothing
            Exit Sub
        End Try

        Dim bMustDeleteCodeClass As Boolean
        Dim bMustDeleteRegle As Boolean
        Dim bOuterTransaction As Boolean
        Dim objCommand As OracleCommand = Nothing

        Dim lidCodeClass As Long = 0
        Dim lidRegle As Long = 0

        If objCalendrier IsNot Nothing Then

            Try
                lidCodeClass = objCalendrier.CalendrierCodeClassification.ID
                ' The count runs before the DELETE below, so this calendar is still included. A
                ' count of 1 means only this calendar uses the code, and the code is then deleted.
                bMustDeleteCodeClass = CanDeleteCodeClassification(objCalendrier.CalendrierCodeClassification.Specifique, lidCodeClass)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrierPermanently'", ex)
                lidCodeClass = 0
            End Try

            Try
                lidRegle = objCalendrier.CalendrierRegleConservation.ID
                bMustDeleteRegle = CanDeleteRegleConservation(objCalendrier.CalendrierRegleConservation.Specifique, lidRegle)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrierPermanently'", ex)
                ' A failure in the rule check leaves bMustDeleteRegle False, so the rule survives
                ' while the calendar row is still deleted.
                lidRegle = 0
            End Try

        End If

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The command is built by hand and must be bound to the session transaction before it
            ' executes, or it would run outside the transaction opened or joined above.
            objCommand = New OracleCommand()
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = DATASOURCECONNECTION
            Session.BindToTransaction(objCommand)

            ' The calendar row goes first, so no CALENDRIER row still points to the code or rule
            ' when they are deleted just after.
            objCommand.CommandText = "DELETE CALENDRIER WHERE IDOBJET = :IDOBJET"

            Dim idObjetParam As New OracleParameter()
            idObjetParam.OracleDbType = OracleDbType.Int64
            idObjetParam.Value = IdObjet
            idObjetParam.ParameterName = "IDOBJET"

            objCommand.Parameters.Add(idObjetParam)

            ' The affected-row count is not read. The row was found by the fetch at the top of
            ' this method in the same session.
            objCommand.ExecuteNonQuery()

            ' The dependent deletes use the flags computed before the calendar row was removed, so
            ' the counts taken earlier still decide them.
            If (bMustDeleteCodeClass = True) Then
                Dim objCodeClassificationDAL As ICodeClassificationDAL = DirectCast(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL)
                objCodeClassificationDAL.DeleteCodeClassification(lidCodeClass)
            End If

            If (bMustDeleteRegle = True) Then
                Dim objRegleConservationDAL As IRegleConservationDAL = DirectCast(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL)
                objRegleConservationDAL.DeleteRegleConservation(lidRegle)
            End If

            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Only rollback if the transaction was started in this method
            If bOuterTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCalendrier") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a new CALENDRIER row from newCalendrier. It first saves the specific classification
    ''' code and the specific retention rule when they carry data, so the IDs read afterwards are
    ''' the ones bound as IDCODE and IDREGLE. Everything runs in one transaction, and the same
    ''' object is returned.
    ''' </summary>
    Public Function InsertCalendrier(ByVal newCalendrier As Calendrier) As Calendrier Implements ICalendrierDAL.InsertCalendrier
        Dim bOuterTransaction As Boolean

        Dim objCommand As OracleCommand = Nothing

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' execute the insert but also insert CodeClass/Regle/Classification if empty
            If newCalendrier.CalendrierCodeClassification.Specifique And Not newCalendrier.CalendrierCodeClassification.Code Is Nothing Then
                SauvegardeCodeClassification(newCalendrier.CalendrierCodeClassification)
            End If

            ' A specific rule is saved only when at least one copy has an active delay. For
            ' example, primary IDDelaisActif 0 and secondary 5 saves the rule, while 0 and 0 skips
            ' it.
            If newCalendrier.CalendrierRegleConservation.Specifique And (newCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Or newCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0) Then
                SauvegardeRegleConservation(newCalendrier.CalendrierRegleConservation)
            End If

            With newCalendrier
                ' The column list and the VALUES placeholders follow the same order as
                ' SQLFETCHCALENDRIER, so rows written here read back at the expected ordinals.
                objCommand = OracleCommon.CreateOracleTextCommand("INSERT INTO CALENDRIER " & _
                 "(IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, idSubdUniforme, idSubdNominative, idSubdSpecifique, numeroSequence, ruleWithNoCodeClass, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT) " & _
                 "VALUES (:IDOBJET, :IDREGLE, :IDCODE, :EXEMPLAIRE, :ETAT, :DATETRANSFERT, :DATEDISPOSITION, :DATEDESTRUCTION, :idSubdUniforme, :idSubdNominative, :idSubdSpecifique, :numeroSequence, :ruleWithNoCodeClass, :RAISONPROLONGEMENT, :DATEPROLONGEMENT, :USAGERPROLONGEMENT)", DATASOURCECONNECTION)
                Session.BindToTransaction(objCommand)

                OracleCommon.AddParamToCommand(objCommand, "IDOBJET", OracleDbType.Int64, .IdObjet)
                ' An ID of 0 means no rule and is stored as NULL rather than 0. This ID is read
                ' after the save above, so a rule saved there is linked only if the object carries
                ' its ID afterwards.
                If .CalendrierRegleConservation.ID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDREGLE", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDREGLE", OracleDbType.Int64, .CalendrierRegleConservation.ID)
                End If
                If .CalendrierCodeClassification.ID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, .CalendrierCodeClassification.ID)
                End If
                ' The enum values of TypeExemplaire and Etat are stored as their integer values.
                OracleCommon.AddParamToCommand(objCommand, "EXEMPLAIRE", OracleDbType.Int32, CType(.TypeExemplaire, Integer))
                OracleCommon.AddParamToCommand(objCommand, "ETAT", OracleDbType.Int32, CType(.Etat, Integer))
                ' Comparing a Date with Nothing tests for DateTime.MinValue, so an unset date is
                ' stored as NULL.
                If .DateTransfert = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATETRANSFERT", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATETRANSFERT", OracleDbType.Date, .DateTransfert)
                End If
                If .DateDisposition = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEDISPOSITION", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEDISPOSITION", OracleDbType.Date, .DateDisposition)
                End If
                If .DateDestruction = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEDESTRUCTION", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEDESTRUCTION", OracleDbType.Date, .DateDestruction)
                End If
                ' Any subdivision ID below 1, including 0 and negative values, is stored as NULL.
                If .IDSubdivisionUniforme < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdUniforme", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdUniforme", OracleDbType.Int64, .IDSubdivisionUniforme)
                End If
                If .IDSubdivisionNominative < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdNominative", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdNominative", OracleDbType.Int64, .IDSubdivisionNominative)
                End If
                If .IDSubdivisionSpecifique < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdSpecifique", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdSpecifique", OracleDbType.Int64, .IDSubdivisionSpecifique)
                End If
                ' Both Nothing and "" become NULL, so an empty sequence number is never stored as
                ' an empty string.
                If String.IsNullOrEmpty(.NumeroSequence) Then
                    OracleCommon.AddParamToCommand(objCommand, "numeroSequence", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "numeroSequence", OracleDbType.Varchar2, .NumeroSequence)
                End If
                ' The Boolean is turned into a single character by
                ' OracleCommon.GetCharFromBoolean. CreateCalendrierFromDataReader turns it back
                ' with SetBooleanFromChar.
                OracleCommon.AddParamToCommand(objCommand, "ruleWithNoCodeClass", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.RuleWithNoCodeClass))
                If String.IsNullOrEmpty(.RaisonProlongement) Then
                    OracleCommon.AddParamToCommand(objCommand, "RAISONPROLONGEMENT", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "RAISONPROLONGEMENT", OracleDbType.Varchar2, .RaisonProlongement)
                End If
                If .DateProlongement = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEPROLONGEMENT", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEPROLONGEMENT", OracleDbType.Date, .DateProlongement)
                End If
                If String.IsNullOrEmpty(.UsagerProlongement) Then
                    OracleCommon.AddParamToCommand(objCommand, "USAGERPROLONGEMENT", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "USAGERPROLONGEMENT", OracleDbType.Varchar2, .UsagerProlongement)
                End If

                ' The insert runs inside the same transaction as the code and rule saves, so a
                ' failure here also undoes those saves when this method owns the transaction.
                objCommand.ExecuteNonQuery()

            End With
            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Rollback outer transaction only if it was begun in this method
            If bOuterTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertCalendrier") & ex.Message, ex)

        Finally

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try
        ' The same instance that was passed in is returned. It is not reread from the database.
        Return newCalendrier
    End Function

    ''' <summary>
    ''' Overwrites every column of the CALENDRIER row for objCalendrier.IdObjet and first saves a
    ''' specific code or rule. The save and the update share one transaction, either the caller's or
    ''' one opened here.
    ''' </summary>
    Public Sub UpdateCalendrier(ByVal objCalendrier As Calendrier) Implements ICalendrierDAL.UpdateCalendrier
        Dim objCommand As OracleCommand = Nothing
        Dim bOuterTransaction As Boolean

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try
            'If the rule or the code class is specific we save it
            If objCalendrier.CalendrierCodeClassification.Specifique Then
                SauvegardeCodeClassification(objCalendrier.CalendrierCodeClassification)
            End If

            If objCalendrier.CalendrierRegleConservation.Specifique Then
                SauvegardeRegleConservation(objCalendrier.CalendrierRegleConservation)
            End If

            With objCalendrier
                ' Every column is rewritten from the object, so any property left unset on
                ' objCalendrier clears the stored value. An unset date or an ID of 0 becomes NULL.
                objCommand = OracleCommon.CreateOracleTextCommand("UPDATE CALENDRIER SET IDREGLE =:IDREGLE, IDCODE =:IDCODE, EXEMPLAIRE =:EXEMPLAIRE, ETAT =:ETAT, " & _
                "DATETRANSFERT =:DATETRANSFERT, DATEDISPOSITION =:DATEDISPOSITION, DATEDESTRUCTION =:DATEDESTRUCTION , idSubdUniforme =:idSubdUniforme, " & _
                "idSubdNominative =:idSubdNominative, idSubdSpecifique =:idSubdSpecifique, numeroSequence =:numeroSequence, ruleWithNoCodeClass=:ruleWithNoCodeClass , " & _
                "RAISONPROLONGEMENT=:RAISONPROLONGEMENT, DATEPROLONGEMENT=:DATEPROLONGEMENT, USAGERPROLONGEMENT=:USAGERPROLONGEMENT WHERE IDOBJET = :IDOBJET", DATASOURCECONNECTION)
                Session.BindToTransaction(objCommand)

                ' The same null mapping as in InsertCalendrier applies: an ID of 0 is written as
                ' NULL.
                If .CalendrierRegleConservation.ID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDREGLE", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDREGLE", OracleDbType.Int64, .CalendrierRegleConservation.ID)
                End If
                If .CalendrierCodeClassification.ID = 0 Then
                    OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, .CalendrierCodeClassification.ID)
                End If
                OracleCommon.AddParamToCommand(objCommand, "EXEMPLAIRE", OracleDbType.Int32, CType(.TypeExemplaire, Integer))
                OracleCommon.AddParamToCommand(objCommand, "ETAT", OracleDbType.Int32, CType(.Etat, Integer))
                If .DateTransfert = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATETRANSFERT", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATETRANSFERT", OracleDbType.Date, .DateTransfert)
                End If
                If .DateDisposition = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEDISPOSITION", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEDISPOSITION", OracleDbType.Date, .DateDisposition)
                End If
                If .DateDestruction = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEDESTRUCTION", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEDESTRUCTION", OracleDbType.Date, .DateDestruction)
                End If
                OracleCommon.AddParamToCommand(objCommand, "IDOBJET", OracleDbType.Int64, .IdObjet)

                ' Subdivision IDs below 1 are written as NULL, the same as on insert.
                If .IDSubdivisionUniforme < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdUniforme", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdUniforme", OracleDbType.Int64, .IDSubdivisionUniforme)
                End If
                If .IDSubdivisionNominative < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdNominative", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdNominative", OracleDbType.Int64, .IDSubdivisionNominative)
                End If
                If .IDSubdivisionSpecifique < 1 Then
                    OracleCommon.AddParamToCommand(objCommand, "idSubdSpecifique", OracleDbType.Int64, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "idSubdSpecifique", OracleDbType.Int64, .IDSubdivisionSpecifique)
                End If

                If String.IsNullOrEmpty(.NumeroSequence) Then
                    OracleCommon.AddParamToCommand(objCommand, "numeroSequence", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "numeroSequence", OracleDbType.Varchar2, .NumeroSequence)
                End If

                OracleCommon.AddParamToCommand(objCommand, "ruleWithNoCodeClass", OracleDbType.Char, OracleCommon.GetCharFromBoolean(.RuleWithNoCodeClass))

                If String.IsNullOrEmpty(.RaisonProlongement) Then
                    OracleCommon.AddParamToCommand(objCommand, "RAISONPROLONGEMENT", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "RAISONPROLONGEMENT", OracleDbType.Varchar2, .RaisonProlongement)
                End If
                If .DateProlongement = Nothing Then
                    OracleCommon.AddParamToCommand(objCommand, "DATEPROLONGEMENT", OracleDbType.Date, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "DATEPROLONGEMENT", OracleDbType.Date, .DateProlongement)
                End If
                If String.IsNullOrEmpty(.UsagerProlongement) Then
                    OracleCommon.AddParamToCommand(objCommand, "USAGERPROLONGEMENT", OracleDbType.Varchar2, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(objCommand, "USAGERPROLONGEMENT", OracleDbType.Varchar2, .UsagerProlongement)
                End If
                ' The affected-row count is not checked, so an IdObjet with no row completes
                ' without error.
                objCommand.ExecuteNonQuery()
            End With
            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Rollback outer transaction only if it was begun in this method
            If bOuterTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateCalendrier") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Moves calendars from idOldRule to idNewRule in one statement. Only rows with the given
    ''' classification code and state are moved, and only when none of the three subdivisions is
    ''' set.
    ''' </summary>
    Public Sub ChangeRulesInCalendar(ByVal idOldRule As Long, ByVal idNewRule As Long, ByVal idCodeClassification As Long, ByVal etatCalendrier As Integer) Implements ICalendrierDAL.ChangeRulesInCalendar
        Dim objCalendrier As Calendrier = New Calendrier

        Dim objCommand As OracleCommand = Nothing
        Dim bOuterTransaction As Boolean

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try

            ' The IS NULL conditions leave out every calendar that has any subdivision, so only
            ' calendars attached directly to the code are moved.
            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE CALENDRIER SET IDREGLE =:idNewRule WHERE IDREGLE = :idOldRule AND IDCODE = :idCodeClassification" & _
            " AND ETAT = :etatCalendrier AND IDSUBDUNIFORME IS NULL AND IDSUBDNOMINATIVE IS NULL AND IDSUBDSPECIFIQUE IS NULL", DATASOURCECONNECTION)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "idNewRule", OracleDbType.Int64, idNewRule)
            OracleCommon.AddParamToCommand(objCommand, "idOldRule", OracleDbType.Int64, idOldRule)
            OracleCommon.AddParamToCommand(objCommand, "idCodeClassification", OracleDbType.Int64, idCodeClassification)
            ' The state is bound as Int64 even though the parameter arrives as Integer. It is
            ' compared with ETAT, the same column that InsertCalendrier writes as Int32.
            OracleCommon.AddParamToCommand(objCommand, "etatCalendrier", OracleDbType.Int64, etatCalendrier)

            objCommand.ExecuteNonQuery()

            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Rollback outer transaction only if it was begun in this method
            If bOuterTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'ChangeRulesInCalendar'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ChangeRulesInCalendar") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the ETAT column of the calendar whose IDOBJET is idDossierPhysique. No transaction
    ''' is opened here. The command runs in whatever transaction the Session currently holds.
    ''' </summary>
    Public Sub MAJEtatDossierPhysiqueDansTableCalendrier(ByVal idDossierPhysique As Long, ByVal etat As Long) Implements ICalendrierDAL.MAJEtatDossierPhysiqueDansTableCalendrier

        Dim objCommand As OracleCommand = Nothing

        Try
            ' Only ETAT changes. Dates, rule and code stay as they are.
            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE CALENDRIER SET Etat=:Etat WHERE IDOBJET=:idDossierPhysique", DATASOURCECONNECTION)
            Session.BindToTransaction(objCommand)

            OracleCommon.AddParamToCommand(objCommand, "Etat", OracleDbType.Int64, etat)
            OracleCommon.AddParamToCommand(objCommand, "idDossierPhysique", OracleDbType.Int64, idDossierPhysique)
            objCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' The log text and the message name differ from the method's own name, so searches in
            ' the logs must use MAJDosierPhysiqueDansTableCalendrier.
            m_logger.Error("Erreur à l'éxécution de la fonction MAJDosierPhysiqueDansTableCalendrier", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MAJDosierPhysiqueDansTableCalendrier") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Declared Private but implementing ICalendrierDAL, so it can be called only through the
    ''' interface. It relinks one calendar to another classification code inside a transaction it
    ''' owns when the session is idle.
    ''' </summary>
    Private Overloads Sub UpdateIDClassificationCalendrier(ByVal IDCodeClass As Long, ByVal IDObject As Long) Implements ICalendrierDAL.UpdateIDClassificationCalendrier
        Dim objCommand As OracleCommand = Nothing
        Dim bOuterTransaction As Boolean

        'Start a new local transaction if the the Session is idle
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bOuterTransaction = True
            Session.BeginTransaction()
        End If

        Try

            objCommand = OracleCommon.CreateOracleTextCommand("UPDATE CALENDRIER SET IDCODE =:IDCODE WHERE IDOBJET = :IDOBJET", DATASOURCECONNECTION)
            Session.BindToTransaction(objCommand)

            ' Passing 0 removes the calendar's link to any code by writing NULL to IDCODE.
            If IDCodeClass = 0 Then
                OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCommand, "IDCODE", OracleDbType.Int64, IDCodeClass)
            End If

            OracleCommon.AddParamToCommand(objCommand, "IDOBJET", OracleDbType.Int64, IDObject)

            objCommand.ExecuteNonQuery()

            'Commit the local transaction if necessary
            If bOuterTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            'Rollback outer transaction only if it was begun in this method
            If bOuterTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIDClassificationCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIDClassificationCalendrier") & ex.Message, ex)

        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Calendrier from the reader's current row, using the fixed ordinals of
    ''' SQLFETCHCALENDRIER. The linked rule and code are loaded through sibling DALs, so each row
    ''' issues more queries on the same session while the reader is still open.
    ''' </summary>
    Private Function CreateCalendrierFromDataReader(ByRef objReader As OracleDataReader) As Calendrier
        Dim objCalendrier As Calendrier = New Calendrier

        With objReader
            ' IDOBJET is read without a null check, because each row has an object ID.
            objCalendrier.IdObjet = .GetInt64(0)
            If Not .IsDBNull(1) Then
                ' When IDREGLE or IDCODE is NULL, the property keeps whatever the new Calendrier
                ' starts with.
                objCalendrier.CalendrierRegleConservation = fetchRegleConservation(.GetInt64(1))
            End If
            If Not .IsDBNull(2) Then
                objCalendrier.CalendrierCodeClassification = fetchCodeClassification(.GetInt64(2))
            End If

            ' Columns 3 and 4 are read without null checks and cast to their enums.
            objCalendrier.TypeExemplaire = CType(.GetInt32(3), ExemplaireTypes)
            objCalendrier.Etat = CType(.GetInt32(4), EtatsCalendrier)

            ' Column 4 is read a second time, as a decimal converted to Integer, to set
            ' InitialEtat. Etat and InitialEtat therefore start equal. For example, a stored state
            ' of 2 gives value 2 in both enums.
            objCalendrier.InitialEtat = CType(Convert.ToInt32(.GetDecimal(4)), InitialEtatsCalendrier)

            ' Each optional column is assigned only when not NULL. Otherwise the property keeps
            ' its default, which the insert and update code write back as NULL.
            If Not .IsDBNull(5) Then objCalendrier.DateTransfert = .GetDateTime(5)
            If Not .IsDBNull(6) Then objCalendrier.DateDisposition = .GetDateTime(6)
            If Not .IsDBNull(7) Then objCalendrier.DateDestruction = .GetDateTime(7)
            If Not .IsDBNull(8) Then objCalendrier.IDSubdivisionUniforme = .GetInt64(8)
            If Not .IsDBNull(9) Then objCalendrier.IDSubdivisionNominative = .GetInt64(9)
            If Not .IsDBNull(10) Then objCalendrier.IDSubdivisionSpecifique = .GetInt64(10)
            ' The text columns pass through EncodeString before they reach the object.
            If Not .IsDBNull(11) Then objCalendrier.NumeroSequence = EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objCalendrier.RuleWithNoCodeClass = OracleCommon.SetBooleanFromChar(EncodeString(.GetString(12)))
            If Not .IsDBNull(13) Then objCalendrier.RaisonProlongement = EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then objCalendrier.DateProlongement = .GetDateTime(14)
            If Not .IsDBNull(15) Then objCalendrier.UsagerProlongement = EncodeString(.GetString(15))
            'Manipulation pour obtenir le code de classification mis en forme
            If objCalendrier.CalendrierCodeClassification.Code IsNot Nothing Then
                objCalendrier.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet( _
                    objCalendrier.CalendrierCodeClassification.Code _
                    , objCalendrier.IDSubdivisionUniforme _
                    , objCalendrier.IDSubdivisionNominative _
                    , objCalendrier.IDSubdivisionSpecifique _
                    , objCalendrier.CalendrierCodeClassification.IdConvention _
                    , objCalendrier.NumeroSequence _
                    , Me.Session)
            End If

        End With

        Return objCalendrier

    End Function

    ''' <summary>
    ''' Loads a rule through the sibling DAL on the same Session, so the read sees this session's
    ''' uncommitted changes.
    ''' </summary>
    Private Function fetchRegleConservation(ByVal IdRegle As Long) As RegleConservation
        Dim oReglesDAL As IRegleConservationDAL = DirectCast(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL)

        Return oReglesDAL.GetRegleConservation(IdRegle)
    End Function

    ''' <summary>
    ''' Inserts the rule when its ID is 0 and updates it otherwise. The object is passed ByRef to
    ''' the sibling DAL, and callers read its ID right after this call.
    ''' </summary>
    Private Sub SauvegardeRegleConservation(ByRef regles As RegleConservation)
        Dim oReglesDAL As IRegleConservationDAL = DirectCast(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL)

        If regles.ID = 0 Then
            oReglesDAL.InsertRegleConservation(regles)
        Else
            oReglesDAL.UpdateRegleConservation(regles)
        End If

    End Sub

    ''' <summary>
    ''' Loads a classification code through the sibling DAL created on the same Session.
    ''' </summary>
    Private Function fetchCodeClassification(ByVal IdCode As Long) As CodeClassification
        Dim oCodeClassificationDAL As ICodeClassificationDAL = DirectCast(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL)

        Return oCodeClassificationDAL.FetchCodeClassification(IdCode)
    End Function

    ''' <summary>
    ''' Inserts the code when its ID is 0 and updates it otherwise. This is the same choice made for
    ''' rules.
    ''' </summary>
    Private Sub SauvegardeCodeClassification(ByRef CodeClassif As CodeClassification)
        Dim oCodeClassificationDAL As ICodeClassificationDAL = DirectCast(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL)

        If CodeClassif.ID = 0 Then
            oCodeClassificationDAL.InsertCodeClassification(CodeClassif)
        Else
            oCodeClassificationDAL.UpdateCodeClassification(CodeClassif)
        End If
    End Sub

    ''' <summary>
    ''' VB names are not case sensitive, so the DATASOURCECONNECTION references elsewhere in this
    ''' class use this property. The cast fails if the session's connection is not an
    ''' OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a classification code may be deleted with its calendar. A non-specific code
    ''' is never deletable and needs no query. A specific one is deletable only while at most one
    ''' CALENDRIER row references it.
    ''' </summary>
    Private Function CanDeleteCodeClassification(ByVal IsSpecific As Boolean, ByVal IDCode As Long) As Boolean
        Dim bCanDelete As Boolean = IsSpecific

        If bCanDelete Then
            Dim objCommand As OracleCommand = Nothing

            Try
                objCommand = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from calendrier where idcode = :IDCode", DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "IDCode", OracleDbType.Int64, IDCode)
                ' The count includes the calendar being deleted. For example, a count of 1 keeps
                ' True, and a count of 3 returns False because two other calendars still use the
                ' code.
                If CInt(objCommand.ExecuteScalar) > 1 Then bCanDelete = False
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteCodeClassification'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteCodeClassification") & ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try

        End If

        Return bCanDelete
    End Function

    ''' <summary>
    ''' Same rule as for codes, applied to IDREGLE. A non-specific rule is never deletable, and a
    ''' specific one is deletable only when the count is at most 1.
    ''' </summary>
    Private Function CanDeleteRegleConservation(ByVal IsSpecific As Boolean, ByVal IDRegle As Long) As Boolean
        Dim bCanDelete As Boolean = IsSpecific

        If bCanDelete Then
            Dim objCommand As OracleCommand = Nothing

            Try
                objCommand = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from calendrier where idregle = :IDRegle", DataSourceConnection)
                Session.BindToTransaction(objCommand)
                OracleCommon.AddParamToCommand(objCommand, "IDRegle", OracleDbType.Int64, IDRegle)
                ' A count of 2 or more means another calendar shares this rule, so it must
                ' survive.
                If CInt(objCommand.ExecuteScalar) > 1 Then bCanDelete = False
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRegleConservation'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteRegleConservation") & ex.Message, ex)
            Finally
                If objCommand IsNot Nothing Then
                    objCommand.Dispose()
                End If
            End Try

        End If

        Return bCanDelete
    End Function

    ''' <summary>
    ''' Lists the stored sequence numbers with the code and description of the object's
    ''' administrative unit. The three subdivision filters are optional, and selectMaxGlobal drops
    ''' the code filter so that calendars under every code are listed.
    ''' </summary>
    Public Function GetNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, Optional ByVal selectMaxGlobal As Boolean = False) As DataTable Implements ICalendrierDAL.GetNumeroSequence
        Dim dt As DataTable = New DataTable

        ' The FROM clause joins the three tables implicitly. The join conditions are added with
        ' the WHERE text below.
        Dim sqlSum As String = "SELECT CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION " & _
                               "FROM CALENDRIER, OBJET, SYGID_UNITEADMINISTRATIVE"
        Dim sqlWhere As String
        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing

        ' The table's three string columns are filled in the same order as the selected columns.
        dt.Columns.Add("NoSequence", GetType(String))
        dt.Columns.Add("UACode", GetType(String))
        dt.Columns.Add("UADescription", GetType(String))

        objCommand = OracleCommon.CreateOracleTextCommand(sqlSum, DataSourceConnection)
        Session.BindToTransaction(objCommand)

        ' With selectMaxGlobal no IDCode parameter is added, so the IDCode argument is ignored.
        If selectMaxGlobal Then
            sqlWhere = " WHERE CALENDRIER.IDOBJET = OBJET.ID AND OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " & _
                "AND CALENDRIER.NUMEROSEQUENCE IS NOT NULL "
        Else
            sqlWhere = " WHERE CALENDRIER.IDOBJET = OBJET.ID AND OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE " & _
                "AND CALENDRIER.IDCODE = :IDCode AND CALENDRIER.NUMEROSEQUENCE IS NOT NULL "
            OracleCommon.AddParamToCommand(objCommand, "IDCode", OracleDbType.Int64, IDCode)
        End If

        objCommand.CommandText &= sqlWhere

        ' -1, or any value below it, means "no filter" for a subdivision. 0 and above add an
        ' equality test. For example, (-1, 7, -1) filters on IDSUBDNOMINATIVE = 7 only.
        If IDSubdUniforme > -1 Then
            objCommand.CommandText &= " AND CALENDRIER.IDSUBDUNIFORME = :IDSUBDUNIFORME"
            OracleCommon.AddParamToCommand(objCommand, "IDSubdUniforme", OracleDbType.Int64, IDSubdUniforme)
        End If

        If IDSubdNominative > -1 Then
            objCommand.CommandText &= " AND CALENDRIER.IDSUBDNOMINATIVE = :IDSUBDNOMINATIVE"
            OracleCommon.AddParamToCommand(objCommand, "IDSubdNominative", OracleDbType.Int64, IDSubdNominative)
        End If

        If IDSubdSpecifique > -1 Then
            objCommand.CommandText &= " AND CALENDRIER.IDSUBDSPECIFIQUE = :IDSUBDSPECIFIQUE"
            OracleCommon.AddParamToCommand(objCommand, "IDSubdSpecifique", OracleDbType.Int64, IDSubdSpecifique)
        End If

        ' ORDER BY is appended last, after every optional filter.
        objCommand.CommandText &= " ORDER BY CALENDRIER.NUMEROSEQUENCE"

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                ' Each row is read with GetString on all three columns.
                dt.Rows.Add(EncodeString(objReader.GetString(0)), EncodeString(objReader.GetString(1)), EncodeString(objReader.GetString(2)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNumeroSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNumeroSequence") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the next sequence number for a code and its subdivisions, as digits only,
    ''' zero-padded to the number of placeholder characters in the mask. An empty mask returns an
    ''' empty string and runs no query.
    ''' </summary>
    Public Function GetNextNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, ByVal MasqueSequence As String, Optional ByVal selectMaxGlobal As Boolean = False) As String Implements ICalendrierDAL.GetNextNumeroSequence
        ' No query is run when the mask is empty.
        If MasqueSequence = "" Then Return String.Empty

        Dim sequenceMax As String = ""

        Dim sqlSequence As String = "SELECT NUMEROSEQUENCE FROM CALENDRIER"
        Dim sqlWhere As String

        Dim objCommand As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim numeroSequence As String = ""

        'Create a command object and associate it to current transaction
        objCommand = OracleCommon.CreateOracleTextCommand(sqlSequence, DataSourceConnection)
        Session.BindToTransaction(objCommand)

        ' selectMaxGlobal searches the maximum over all codes, and the IDCode argument is then
        ' ignored.
        If selectMaxGlobal Then
            sqlWhere = " WHERE NUMEROSEQUENCE IS NOT NULL"
        Else
            sqlWhere = " WHERE IDCODE = :IDCode AND NUMEROSEQUENCE IS NOT NULL"
            OracleCommon.AddParamToCommand(objCommand, "IDCode", OracleDbType.Int64, IDCode)
        End If

        objCommand.CommandText &= sqlWhere

        ' The subdivision filters follow the -1 rule used in GetNumeroSequence.
        If IDSubdUniforme > -1 Then
            objCommand.CommandText &= " AND IDSUBDUNIFORME = :IDSUBDUNIFORME"
            OracleCommon.AddParamToCommand(objCommand, "IDSUBDUNIFORME", OracleDbType.Int64, IDSubdUniforme)
        End If

        If IDSubdNominative > -1 Then
            objCommand.CommandText &= " AND IDSUBDNOMINATIVE = :IDSUBDNOMINATIVE"
            OracleCommon.AddParamToCommand(objCommand, "IDSUBDNOMINATIVE", OracleDbType.Int64, IDSubdNominative)
        End If

        If IDSubdSpecifique > -1 Then
            objCommand.CommandText &= " AND IDSUBDSPECIFIQUE = :IDSUBDSPECIFIQUE"
            OracleCommon.AddParamToCommand(objCommand, "IDSUBDSPECIFIQUE", OracleDbType.Int64, IDSubdSpecifique)
        End If

        'Détermine si une partie du masque séquence est textuelle
        Dim MasqueText As String = ""
        Dim ListMasqueText As List(Of String) = New List(Of String)
        ' Each '#', 'L' or 'A' in the mask counts as a placeholder, and every other character is a
        ' literal to strip. For example, the mask "R-####" gives literals R and -, and a
        ' placeholder width of 4.
        For index As Integer = 1 To MasqueSequence.Length
            If Mid(MasqueSequence, index, 1) <> "#" And Mid(MasqueSequence, index, 1) <> "L" And Mid(MasqueSequence, index, 1) <> "A" Then
                ListMasqueText.Add(Mid(MasqueSequence, index, 1))
            Else
                MasqueText = MasqueText & Mid(MasqueSequence, index, 1)
            End If
        Next

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                ' Each stored value has every mask literal removed. With the mask above, "R-0012"
                ' becomes "0012".
                numeroSequence = EncodeString(objReader.GetString(0))
                For index As Integer = 0 To ListMasqueText.Count - 1
                    If numeroSequence.Contains(ListMasqueText.Item(index)) Then
                        numeroSequence = numeroSequence.Replace(ListMasqueText.Item(index), "")
                    End If
                Next

                ' Values that are still not numeric after stripping are skipped. The rest are
                ' compared as Long, while the highest is kept as its string.
                If IsNumeric(numeroSequence) Then
                    If sequenceMax = "" Then
                        sequenceMax = numeroSequence
                    ElseIf CLng(sequenceMax) < CLng(numeroSequence) Then
                        sequenceMax = numeroSequence
                    End If
                End If
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNextNumeroSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNextNumeroSequence") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        ' The highest value is incremented and left-padded with zeros. For example, a maximum of
        ' "0012" with width 4 gives "0013". Literal characters are not put back.
        If IsNumeric(sequenceMax) Then
            Dim masqueNumberLength As Integer = MasqueText.Length
            sequenceMax = CStr(CLng(sequenceMax) + 1)

            While sequenceMax.Length < masqueNumberLength
                sequenceMax = "0" & sequenceMax
            End While

        ElseIf sequenceMax = "" Then
            ' When no numeric sequence exists yet, numbering starts at 1, padded to the mask
            ' width. A width of 4 gives "0001".
            sequenceMax = "1"
            Dim masqueNumberLength As Integer = MasqueText.Length
            While sequenceMax.Length < masqueNumberLength
                sequenceMax = "0" & sequenceMax
            End While
        Else
            sequenceMax = String.Empty
        End If

        Return sequenceMax
    End Function

    ''' <summary>
    ''' Reports whether no calendar uses the rule, and fills objTitle with the title of the first
    ''' object found that does. It is declared Private, so it can be reached only through
    ''' ICalendrierDAL.
    ''' </summary>
    Private Function CanDeleteRuler(ByVal IDRegle As Long, ByRef objTitle As String) As Boolean Implements ICalendrierDAL.CanDeleteRuler
        Dim bCanDelete As Boolean = True
        Dim objCommand As OracleCommand = Nothing
        Dim lIDObjet As Long = 0

        objTitle = String.Empty

        Try
            ' rownum = 1 stops at the first referencing calendar, because one is enough to refuse
            ' the delete.
            objCommand = OracleCommon.CreateOracleTextCommand("select IDOBJET as idobj from calendrier where idregle = :IDRegle and rownum = 1", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "IDRegle", OracleDbType.Int64, IDRegle)
            ' When no row matches, ExecuteScalar returns Nothing and CLng(Nothing) is 0, so the
            ' rule is reported as deletable.
            lIDObjet = CLng(objCommand.ExecuteScalar)
            If lIDObjet > 0 Then
                bCanDelete = False
                ' objTitle stays empty when deletion is allowed. It is only filled when a blocking
                ' object exists.
                objTitle = ObjetSysteme.GetObjet(lIDObjet, Me.Session).Titre
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRuler'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteRuler") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return bCanDelete
    End Function

    ''' <summary>
    ''' Reports whether no calendar uses the classification code. When one does, it returns the
    ''' first object's title followed by its ID in parentheses, plus the code text, through the
    ''' ByRef arguments.
    ''' </summary>
    Private Function CanDeleteClassificationCode(ByVal IDCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean Implements ICalendrierDAL.CanDeleteClassificationCode
        Dim bCanDelete As Boolean = True
        Dim objCommand As OracleCommand = Nothing
        Dim lIDObjet As Long = 0

        objTitle = String.Empty
        codeTitle = String.Empty

        Try
            objCommand = OracleCommon.CreateOracleTextCommand("select IDOBJET as idobj from calendrier where idcode = :IDCode and rownum = 1", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            OracleCommon.AddParamToCommand(objCommand, "IDCode", OracleDbType.Int64, IDCode)
            lIDObjet = CLng(objCommand.ExecuteScalar)
            If lIDObjet > 0 Then
                bCanDelete = False
                ' The object is fetched twice, once for the title and once for the ID. For
                ' example, title "Dossier" and ID 42 give "Dossier(42)".
                objTitle = ObjetSysteme.GetObjet(lIDObjet, Me.Session).Titre &
                                "(" & ObjetSysteme.GetObjet(lIDObjet, Me.Session).ID.ToString & ")"
                ' The code is looked up again by IDCode to get its text for the caller's message.
                codeTitle = CodeClassification.GetCodeClassification(Me.Session, IDCode).Code
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteClassificationCode'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteClassificationCode") & ex.Message, ex)
        Finally
            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If
        End Try

        Return bCanDelete
    End Function

    ''' <summary>
    ''' Lists the calendars of one classification code whose state is one of the comma-separated
    ''' values in etat. Each value is bound as its own parameter, so the text is never spliced into
    ''' the SQL.
    ''' </summary>
    Public Function FetchCalendrierListSelonCodeClassList(ByVal IDCodeClass As Long, ByVal etat As String) As CalendrierList Implements ICalendrierDAL.FetchCalendrierListSelonCodeClassList
        Dim objCalendrierList As New CalendrierList
        Dim objReader As OracleDataReader = Nothing

        'Creer un objet Command correctement initialisé
        Dim objCommand As OracleCommand = New OracleCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DATASOURCECONNECTION

        'Lier l'objet commande à la transaction courante (Obligatoire)
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, " & _
                                 "IDSUBDUNIFORME, IDSUBDNOMINATIVE, IDSUBDSPECIFIQUE, NUMEROSEQUENCE, RULEWITHNOCODECLASS, " & _
                                 "RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT " & _
                                 "FROM CALENDRIER WHERE IDCODE = :IDCodeClass and ETAT in ({0})"

        ' etat "1, 3" splits into "1" and " 3". Nothing or "" yields a single empty element, which
        ' still produces one parameter.
        Dim etatValues As String() = If(etat, String.Empty).Split(","c)
        Dim etatParams As New List(Of String)
        For index As Integer = 0 To etatValues.Length - 1
            etatParams.Add(":ETAT" & index)
        Next

        ' The {0} slot receives the placeholder list. With two states the clause becomes "ETAT in
        ' (:ETAT0, :ETAT1)".
        objCommand.CommandText = String.Format(objCommand.CommandText, String.Join(", ", etatParams))

        OracleCommon.AddParamToCommand(objCommand, "IDCodeClass", OracleDbType.Int64, IDCodeClass)
        For index As Integer = 0 To etatValues.Length - 1
            ' Each state is trimmed and bound as Varchar2 under the name ETAT followed by its
            ' index, matching the placeholders built above.
            OracleCommon.AddParamToCommand(objCommand, "ETAT" & index, OracleDbType.Varchar2, etatValues(index).Trim())
        Next

        Try
            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                ' Each row becomes a full Calendrier, including its rule and code, loaded through
                ' the sibling DALs.
                objCalendrierList.Add(CreateCalendrierFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur FetchCalendrierListSelonCodeClassList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCalendrierListSelonCodeClassList") & ex.Message, ex)
        Finally

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return objCalendrierList
    End Function

    ''' <summary>
    ''' Lists the calendars that have both the given classification code and the given retention
    ''' rule. The columns are in the same order as SQLFETCHCALENDRIER, so the shared row mapper
    ''' reads them by ordinal.
    ''' </summary>
    Public Function FetchCalendrierListSelonCodeClassRegleList(ByVal IDCodeClass As Long, ByVal IDRegle As Long) As CalendrierList Implements ICalendrierDAL.FetchCalendrierListSelonCodeClassRegleList
        Dim objCalendrierList As New CalendrierList
        Dim objReader As OracleDataReader = Nothing

        'Creer un objet Command correctement initialisé
        Dim objCommand As OracleCommand = New OracleCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DATASOURCECONNECTION

        'Lier l'objet commande à la transaction courante (Obligatoire)
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, " & _
                                 "IDSUBDUNIFORME, IDSUBDNOMINATIVE, IDSUBDSPECIFIQUE, NUMEROSEQUENCE, RULEWITHNOCODECLASS, " & _
                                 "RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT " & _
                                 "FROM CALENDRIER WHERE IDCODE = :IDCodeClass and IDREGLE = :IDRegle"

        ' Both IDs are bound as they are, so an ID of 0 is compared with 0 and does not match rows
        ' where the column is NULL.
        OracleCommon.AddParamToCommand(objCommand, "IDCodeClass", OracleDbType.Int64, IDCodeClass)
        OracleCommon.AddParamToCommand(objCommand, "IDRegle", OracleDbType.Int64, IDRegle)

        Try
            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                ' Each matching row is mapped the same way as in the other list query, with its
                ' rule and code loaded.
                objCalendrierList.Add(CreateCalendrierFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur FetchCalendrierListSelonCodeClassRegleList", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCalendrierListSelonCodeClassRegleList") & ex.Message, ex)
        Finally

            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If

            If objCommand IsNot Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return objCalendrierList
    End Function
End Class
