' Reads and writes CALENDRIER rows, which link an object to a retention rule, a classification
' code, subdivisions and a sequence number, using the connection and transaction held by the
' inherited Session. Write methods first persist a specific classification code or retention rule
' through that entity's own DAL, obtained from Factory with the same Session, and then write the
' row, so all of it shares one transaction. Each write method opens and commits its own
' transaction only when the session has none. Rows become Calendrier objects through a single
' reader mapper whose column ordinals follow the shared SELECT list. Sentinel values (0 IDs,
' Date.MinValue, subdivisions below 1, empty strings) are written as NULL and come back as those
' defaults, and two helpers scan stored sequence numbers to list them or to compute the next one
' under a mask.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
''' <summary>
''' Data access layer pour les objets Calendrier
''' </summary>
Public Class MssqlCalendrierDAL
    Inherits BaseDAL
    Implements ICalendrierDAL
    ''' <summary>
    ''' Format used for every DALException message: {0} takes the command name, and the caller
    ''' appends the inner exception's message after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order here is the contract for CreateCalendrierFromDataReader, which reads by
    ''' ordinals 0 to 15. The two list queries at the end repeat the same order, so adding or moving
    ''' a column means changing all three queries and the mapper together.
    ''' </summary>
    Private Const SQLFETCHCALENDRIER As String = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, idSubdUniforme, idSubdNominative, idSubdSpecifique, numeroSequence, RuleWithNoCodeClass, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT FROM CALENDRIER"

    ''' <summary>
    ''' Shared by all instances; every catch block logs here before rethrowing.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Returns the row for IDObjet, or throws RecordInexistantException when none exists. That
    ''' exception is rethrown unwrapped so that DeleteCalendrier and DeleteCalendrierPermanently can
    ''' catch it and treat a missing row as nothing to do. Any other failure is logged and wrapped
    ''' in DALException.
    ''' </summary>
    Public Function FetchCalendrier(ByVal IDObjet As Long) As Calendrier Implements ICalendrierDAL.FetchCalendrier
        Dim objReader As SqlDataReader = Nothing
        ' The WHERE clause is appended to the shared column list, so the ordinals read by the
        ' mapper stay aligned.
        Dim objCommand As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHCALENDRIER & " WHERE IDOBJET = @IDOBJET", DataSourceConnection)

        ' Enlists the command in the session's current transaction, so the read sees rows written
        ' earlier in that same transaction.
        Session.BindToTransaction(objCommand)
        AddParamToCommand(objCommand, "IDOBJET", SqlDbType.BigInt, IDObjet)
        Try
            ' SingleRow lets the provider stop after the first row, and only one Calendrier is
            ' built even if several rows matched.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                Return CreateCalendrierFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au Calendrier ID #" & IDObjet)
            End If
        Catch ex2 As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur de lecture: ", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchCodeClassification") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed. The Nothing and IsClosed checks
            ' cover the case where ExecuteReader itself failed.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCommand IsNot Nothing Then objCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes the specific classification code and retention rule of an entry when no other
    ''' CALENDRIER row references them. No DELETE is issued against CALENDRIER itself here;
    ''' DeleteCalendrierPermanently does that. A missing row makes the method return quietly.
    ''' </summary>
    Public Sub DeleteCalendrier(ByVal IdObjet As Long) Implements ICalendrierDAL.DeleteCalendrier
        Dim bNeedTransaction As Boolean
        Dim oCalend As Calendrier
        Dim oCommand As SqlCommand
        Dim numCodeClass As Long
        Dim numRegleCons As Long
        Dim bCodeClassSup As Boolean
        Dim bRegleConsSup As Boolean

        oCalend = Nothing

        Try
            ' Loading the row supplies the linked IDs and their Specifique flags. A missing row
            ' ends the method before any transaction starts, so a second call for the same ID just
            ' returns.
            oCalend = FetchCalendrier(IdObjet)
        Catch objRecordEx As Commun.DAL.RecordInexistantException
            Exit Sub
        End Try

        oCommand = Nothing
        numCodeClass = 0
        numRegleCons = 0
        'récupérer IDs
        If Not oCalend Is Nothing Then
            'code classif
            Try
                ' bCodeClassSup is only assigned when the check completes. If reading the ID or
                ' running the count fails, the error is logged and swallowed, bCodeClassSup stays
                ' False, and the code is left in place.
                numCodeClass = oCalend.CalendrierCodeClassification.ID
                ' True only for a Specifique code referenced by at most one CALENDRIER row. The
                ' count still includes this entry, so a count of 1 means deletable and a count of
                ' 2 means shared and kept.
                bCodeClassSup = CanDeleteCodeClassification(oCalend.CalendrierCodeClassification.Specifique, numCodeClass)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
                numCodeClass = 0
            End Try

            'règle conservation
            Try
                ' Same pattern for the retention rule: any failure leaves bRegleConsSup False, so
                ' the rule is not deleted.
                numRegleCons = oCalend.CalendrierRegleConservation.ID
                bRegleConsSup = CanDeleteRegleConservation(oCalend.CalendrierRegleConservation.Specifique, numRegleCons)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
                numRegleCons = 0
            End Try
        End If

        ' This method takes ownership of a transaction only if the caller has none. The count
        ' queries above have already run before this point. When bNeedTransaction stays False, the
        ' caller's transaction covers the deletes and the caller commits or rolls back.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If

        ' The sub-DALs are created with the same Session, so their deletes join the transaction
        ' above. A failure in either one undoes both when this method owns the transaction.
        Try
            'code classif
            If bCodeClassSup Then CType(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL).DeleteCodeClassification(numCodeClass)
            'règle conservation
            If bRegleConsSup Then CType(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL).DeleteRegleConservation(numRegleCons)

            If bNeedTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            ' Rollback happens only when this method began the transaction; otherwise the wrapped
            ' DALException leaves the decision to the caller.
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same reference checks as DeleteCalendrier, then deletes the CALENDRIER row and
    ''' afterwards the specific code and rule that only this entry used, all in one transaction.
    ''' </summary>
    Public Sub DeleteCalendrierPermanently(ByVal IdObjet As Long) Implements ICalendrierDAL.DeleteCalendrierPermanently
        Dim bNeedTransaction As Boolean
        Dim oCalend As Calendrier
        Dim oCommand As SqlCommand
        Dim numCodeClass As Long
        Dim numRegleCons As Long
        Dim bCodeClassSup As Boolean
        Dim bRegleConsSup As Boolean

        oCalend = Nothing

        Try
            ' A missing row means nothing to delete, and the method returns without opening a
            ' transaction.
            oCalend = FetchCalendrier(IdObjet)
        Catch objRecordEx As Commun.DAL.RecordInexistantException
            Exit Sub
        End Try

        oCommand = Nothing
        numCodeClass = 0
        numRegleCons = 0
        'récupérer IDs
        If Not oCalend Is Nothing Then
            'code classif
            Try
                numCodeClass = oCalend.CalendrierCodeClassification.ID
                ' Counted before the row is deleted, so the entry being removed is part of the
                ' total. A count of 1 means only this entry uses the code.
                bCodeClassSup = CanDeleteCodeClassification(oCalend.CalendrierCodeClassification.Specifique, numCodeClass)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrierPermanently'", ex)
                numCodeClass = 0
            End Try

            'règle conservation
            Try
                numRegleCons = oCalend.CalendrierRegleConservation.ID
                ' Same reasoning for the rule: the threshold of one reference accounts for the row
                ' about to be deleted.
                bRegleConsSup = CanDeleteRegleConservation(oCalend.CalendrierRegleConservation.Specifique, numRegleCons)
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrierPermanently'", ex)
                numRegleCons = 0
            End Try
        End If

        ' Ownership rule as in DeleteCalendrier: the commit and rollback below apply only when
        ' this method started the transaction.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' Built directly rather than through CreateMssqlTextCommand, so it has to be bound to
            ' the session transaction explicitly before it executes.
            oCommand = New SqlCommand
            oCommand.CommandType = CommandType.Text
            oCommand.Connection = DataSourceConnection
            Session.BindToTransaction(oCommand)
            ' The CALENDRIER row is removed first, so that when the code and rule are deleted
            ' next, this entry no longer references them.
            oCommand.CommandText = "DELETE CALENDRIER WHERE IDOBJET = @IDOBJET"
            Dim paramCalend As New SqlParameter
            paramCalend.SqlDbType = SqlDbType.BigInt
            paramCalend.Value = IdObjet
            paramCalend.ParameterName = "IDOBJET"
            oCommand.Parameters.Add(paramCalend)
            oCommand.ExecuteNonQuery()

            'code classif
            If bCodeClassSup Then CType(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL).DeleteCodeClassification(numCodeClass)
            'règle conservation
            If bRegleConsSup Then CType(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL).DeleteRegleConservation(numRegleCons)

            If bNeedTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            ' A failure in any of the three deletes rolls back all of them when this method owns
            ' the transaction.
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the specific code and rule if needed, then inserts the CALENDRIER row from
    ''' newCalendrier and returns the same instance. When this method opens the transaction, a
    ''' failed insert also undoes the saved code and rule.
    ''' </summary>
    Public Function InsertCalendrier(ByVal newCalendrier As Calendrier) As Calendrier Implements ICalendrierDAL.InsertCalendrier
        Dim bNeedTransaction As Boolean
        Dim oCommand As SqlCommand = Nothing
        ' Same ownership rule as the delete methods, so calls nested inside a caller's transaction
        ' join it.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            'sauvegarder CodeClassification
            If newCalendrier.CalendrierCodeClassification.Specifique And newCalendrier.CalendrierCodeClassification.Code IsNot Nothing Then
                SauvegardeCodeClassification(newCalendrier.CalendrierCodeClassification)
            End If
            'sauvegarder règle conservation
            If newCalendrier.CalendrierRegleConservation.Specifique And (newCalendrier.CalendrierRegleConservation.ExemplairePrimaire.IDDelaisActif <> 0 Or newCalendrier.CalendrierRegleConservation.ExemplaireSecondaire.IDDelaisActif <> 0) Then
                SauvegardeRegleConservation(newCalendrier.CalendrierRegleConservation)
            End If


            With newCalendrier

                'ON INSERT L'ENTRÉE CALENDRIER
                oCommand = MssqlCommun.CreateMssqlTextCommand( _
                    "INSERT INTO CALENDRIER (IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, idSubdUniforme, idSubdNominative, idSubdSpecifique, numeroSequence, ruleWithNoCodeClass, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT) " & _
                    "VALUES (@IDOBJET, @IDREGLE, @IDCODE, @EXEMPLAIRE, @ETAT, @DATETRANSFERT, @DATEDISPOSITION, @DATEDESTRUCTION, @idSubdUniforme, @idSubdNominative, @idSubdSpecifique, @numeroSequence, @ruleWithNoCodeClass, @RAISONPROLONGEMENT, @DATEPROLONGEMENT, @USAGERPROLONGEMENT)", _
                    DataSourceConnection)

                Session.BindToTransaction(oCommand)
                AddParamToCommand(oCommand, "IDOBJET", SqlDbType.BigInt, .IdObjet)
                ' ID 0 means no linked rule and is stored as NULL. The mapper skips the rule
                ' lookup on NULL, so the entry reads back without a rule.
                If .CalendrierRegleConservation.ID = 0 Then
                    AddParamToCommand(oCommand, "IDREGLE", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "IDREGLE", SqlDbType.BigInt, .CalendrierRegleConservation.ID)
                End If
                If .CalendrierCodeClassification.ID = 0 Then
                    AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, .CalendrierCodeClassification.ID)
                End If
                AddParamToCommand(oCommand, "EXEMPLAIRE", SqlDbType.Int, CType(.TypeExemplaire, Integer))
                AddParamToCommand(oCommand, "ETAT", SqlDbType.Int, CType(.Etat, Integer))
                ' Date.MinValue is the default Date and serves as the 'no date' value. It is
                ' written as NULL, and a NULL read back leaves the property at that default.
                If .DateTransfert = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATETRANSFERT", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATETRANSFERT", SqlDbType.DateTime, .DateTransfert)
                End If
                If .DateDisposition = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEDISPOSITION", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEDISPOSITION", SqlDbType.DateTime, .DateDisposition)
                End If
                If .DateDestruction = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEDESTRUCTION", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEDESTRUCTION", SqlDbType.DateTime, .DateDestruction)
                End If
                ' Subdivision IDs below 1 (0 or negative) are stored as NULL. A row saved with 0
                ' therefore never matches the 'IDSUBDUNIFORME = 0' filter that GetNumeroSequence
                ' adds when it is given 0.
                If .IDSubdivisionUniforme < 1 Then
                    AddParamToCommand(oCommand, "idSubdUniforme", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "idSubdUniforme", SqlDbType.BigInt, .IDSubdivisionUniforme)
                End If
                If .IDSubdivisionNominative < 1 Then
                    AddParamToCommand(oCommand, "idSubdNominative", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "idSubdNominative", SqlDbType.BigInt, .IDSubdivisionNominative)
                End If
                If .IDSubdivisionSpecifique < 1 Then
                    ' The other two subdivisions follow the same below-1 rule.
                    AddParamToCommand(oCommand, "idSubdSpecifique", SqlDbType.BigInt, DBNull.Value) 'True null
                Else
                    AddParamToCommand(oCommand, "idSubdSpecifique", SqlDbType.BigInt, .IDSubdivisionSpecifique)
                End If
                ' Both Nothing and empty strings become NULL, and a NULL read back leaves the
                ' property unset.
                If String.IsNullOrEmpty(.NumeroSequence) Then
                    AddParamToCommand(oCommand, "numeroSequence", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "numeroSequence", SqlDbType.NVarChar, .NumeroSequence)
                End If
                ' The Boolean is stored as a single character produced by GetCharFromBoolean; the
                ' mapper turns it back with SetBooleanFromChar.
                AddParamToCommand(oCommand, "ruleWithNoCodeClass", SqlDbType.Char, GetCharFromBoolean(.RuleWithNoCodeClass))
                If String.IsNullOrEmpty(.RaisonProlongement) Then
                    AddParamToCommand(oCommand, "RAISONPROLONGEMENT", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "RAISONPROLONGEMENT", SqlDbType.NVarChar, .RaisonProlongement)
                End If
                If .DateProlongement = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEPROLONGEMENT", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEPROLONGEMENT", SqlDbType.DateTime, .DateProlongement)
                End If
                If String.IsNullOrEmpty(.UsagerProlongement) Then
                    AddParamToCommand(oCommand, "USAGERPROLONGEMENT", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "USAGERPROLONGEMENT", SqlDbType.NVarChar, .UsagerProlongement)
                End If

                ' If this statement fails after the code or rule were saved, those saves are
                ' undone only when this method owns the transaction.
                oCommand.ExecuteNonQuery()

            End With
            If bNeedTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try
        ' Returns the instance it received. Nothing is read back from the database after the
        ' insert.
        Return newCalendrier
    End Function

    ''' <summary>
    ''' Rewrites every column of the row identified by IdObjet from objCalendrier, after saving its
    ''' specific code and rule. Unlike InsertCalendrier, a specific code or rule is saved whenever
    ''' Specifique is True, with no check on Code or on active delays. If no row matches IdObjet,
    ''' the UPDATE affects zero rows and no error is raised.
    ''' </summary>
    Public Sub UpdateCalendrier(ByVal objCalendrier As Calendrier) Implements ICalendrierDAL.UpdateCalendrier
        Dim oCommand As SqlCommand = Nothing
        Dim bNeedTransaction As Boolean

        ' Transaction ownership follows the same rule as InsertCalendrier.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If
        Try
            'sauvegarder CodeClassification
            If objCalendrier.CalendrierCodeClassification.Specifique Then
                SauvegardeCodeClassification(objCalendrier.CalendrierCodeClassification)
            End If
            'sauvegarder règle conservation
            If objCalendrier.CalendrierRegleConservation.Specifique Then
                SauvegardeRegleConservation(objCalendrier.CalendrierRegleConservation)
            End If

            'enregistrer
            With objCalendrier
                ' The parameters below apply the same NULL conventions as InsertCalendrier, so a
                ' row written by either method reads back identically.
                oCommand = MssqlCommun.CreateMssqlTextCommand( _
                    "UPDATE CALENDRIER SET IDREGLE =@IDREGLE, IDCODE =@IDCODE, EXEMPLAIRE =@EXEMPLAIRE, ETAT =@ETAT, DATETRANSFERT =@DATETRANSFERT, DATEDISPOSITION =@DATEDISPOSITION, DATEDESTRUCTION =@DATEDESTRUCTION , idSubdUniforme =@idSubdUniforme, idSubdNominative =@idSubdNominative, idSubdSpecifique =@idSubdSpecifique, numeroSequence =@numeroSequence, ruleWithNoCodeClass=@ruleWithNoCodeClass , RAISONPROLONGEMENT=@RAISONPROLONGEMENT, DATEPROLONGEMENT=@DATEPROLONGEMENT, USAGERPROLONGEMENT=@USAGERPROLONGEMENT WHERE IDOBJET = @IDOBJET", _
                                                   DataSourceConnection)
                Session.BindToTransaction(oCommand)

                If .CalendrierRegleConservation.ID = 0 Then
                    AddParamToCommand(oCommand, "IDREGLE", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "IDREGLE", SqlDbType.BigInt, .CalendrierRegleConservation.ID)
                End If
                If .CalendrierCodeClassification.ID = 0 Then
                    AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, .CalendrierCodeClassification.ID)
                End If
                AddParamToCommand(oCommand, "EXEMPLAIRE", SqlDbType.Int, CType(.TypeExemplaire, Integer))
                AddParamToCommand(oCommand, "ETAT", SqlDbType.Int, CType(.Etat, Integer))
                If .DateTransfert = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATETRANSFERT", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATETRANSFERT", SqlDbType.DateTime, .DateTransfert)
                End If
                If .DateDisposition = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEDISPOSITION", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEDISPOSITION", SqlDbType.DateTime, .DateDisposition)
                End If
                If .DateDestruction = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEDESTRUCTION", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEDESTRUCTION", SqlDbType.DateTime, .DateDestruction)
                End If
                ' IDOBJET appears only in the WHERE clause. Parameters are matched by name, so its
                ' position among the Add calls does not matter.
                AddParamToCommand(oCommand, "IDOBJET", SqlDbType.BigInt, .IdObjet)
                If .IDSubdivisionUniforme < 1 Then
                    AddParamToCommand(oCommand, "idSubdUniforme", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "idSubdUniforme", SqlDbType.BigInt, .IDSubdivisionUniforme)
                End If
                If .IDSubdivisionNominative < 1 Then
                    AddParamToCommand(oCommand, "idSubdNominative", SqlDbType.BigInt, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "idSubdNominative", SqlDbType.BigInt, .IDSubdivisionNominative)
                End If
                If .IDSubdivisionSpecifique < 1 Then
                    AddParamToCommand(oCommand, "idSubdSpecifique", SqlDbType.BigInt, DBNull.Value) 'True null
                Else
                    AddParamToCommand(oCommand, "idSubdSpecifique", SqlDbType.BigInt, .IDSubdivisionSpecifique)
                End If
                If String.IsNullOrEmpty(.NumeroSequence) Then
                    AddParamToCommand(oCommand, "numeroSequence", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "numeroSequence", SqlDbType.NVarChar, .NumeroSequence)
                End If
                AddParamToCommand(oCommand, "ruleWithNoCodeClass", SqlDbType.Char, GetCharFromBoolean(.RuleWithNoCodeClass))
                If String.IsNullOrEmpty(.RaisonProlongement) Then
                    AddParamToCommand(oCommand, "RAISONPROLONGEMENT", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "RAISONPROLONGEMENT", SqlDbType.NVarChar, .RaisonProlongement)
                End If
                If .DateProlongement = Date.MinValue Then
                    AddParamToCommand(oCommand, "DATEPROLONGEMENT", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "DATEPROLONGEMENT", SqlDbType.DateTime, .DateProlongement)
                End If
                If String.IsNullOrEmpty(.UsagerProlongement) Then
                    AddParamToCommand(oCommand, "USAGERPROLONGEMENT", SqlDbType.NVarChar, DBNull.Value)
                Else
                    AddParamToCommand(oCommand, "USAGERPROLONGEMENT", SqlDbType.NVarChar, .UsagerProlongement)
                End If

                ' The affected-row count is not checked.
                oCommand.ExecuteNonQuery()

            End With
            If bNeedTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Moves entries from idOldRule to idNewRule, limited to rows with the given classification
    ''' code and state whose three subdivision IDs are all NULL. Rows with any subdivision keep the
    ''' old rule. For example, with arguments (5, 9, 12, 1), rows with rule 5, code 12, state 1 and
    ''' no subdivisions get rule 9.
    ''' </summary>
    Public Sub ChangeRulesInCalendar(ByVal idOldRule As Long, ByVal idNewRule As Long, ByVal idCodeClassification As Long, ByVal etatCalendrier As Integer) Implements ICalendrierDAL.ChangeRulesInCalendar
        Dim oCommand As SqlCommand = Nothing
        Dim bNeedTransaction As Boolean
        Dim objCalendrier As New Calendrier

        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If
        Try
            ' One set-based UPDATE; it affects zero or more rows and never fails for lack of
            ' matches.
            oCommand = MssqlCommun.CreateMssqlTextCommand( _
                    "UPDATE CALENDRIER SET IDREGLE =@idNewRule WHERE IDREGLE = @idOldRule AND IDCODE = @idCodeClassification AND ETAT = @etatCalendrier AND IDSUBDUNIFORME IS NULL AND IDSUBDNOMINATIVE IS NULL AND IDSUBDSPECIFIQUE IS NULL", _
                                           DataSourceConnection)
            Session.BindToTransaction(oCommand)

            AddParamToCommand(oCommand, "idNewRule", SqlDbType.BigInt, idNewRule)
            AddParamToCommand(oCommand, "idOldRule", SqlDbType.BigInt, idOldRule)
            AddParamToCommand(oCommand, "idCodeClassification", SqlDbType.Int, idCodeClassification)
            AddParamToCommand(oCommand, "etatCalendrier", SqlDbType.Int, etatCalendrier)

            oCommand.ExecuteNonQuery()
            If bNeedTransaction Then Session.CommitTransaction()

        Catch ex As Exception
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'ChangeRulesInCalendar'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ChangeRulesInCalendar") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets ETAT on the row whose IDOBJET is idDossierPhysique. Unlike the other writers, it never
    ''' begins a transaction of its own and only binds to whatever transaction the session already
    ''' holds.
    ''' </summary>
    Public Sub MAJEtatDossierPhysiqueDansTableCalendrier(ByVal idDossierPhysique As Long, ByVal etat As Long) _
    Implements ICalendrierDAL.MAJEtatDossierPhysiqueDansTableCalendrier

        Dim oCommand As SqlCommand = Nothing
        Try
            oCommand = MssqlCommun.CreateMssqlTextCommand("UPDATE CALENDRIER SET Etat=@Etat WHERE IDOBJET=@idDossierPhysique", DataSourceConnection)
            Session.BindToTransaction(oCommand)
            AddParamToCommand(oCommand, "Etat", SqlDbType.BigInt, etat)
            AddParamToCommand(oCommand, "idDossierPhysique", SqlDbType.BigInt, idDossierPhysique)
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction MAJDosierPhysiqueDansTableCalendrier", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MAJDosierPhysiqueDansTableCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Declared Private but reachable through ICalendrierDAL. Repoints one entry to another
    ''' classification code; 0 clears the link by writing NULL, the same convention InsertCalendrier
    ''' uses.
    ''' </summary>
    Private Sub UpdateIDClassificationCalendrier(ByVal IDCodeClass As Long, ByVal IDObject As Long) Implements ICalendrierDAL.UpdateIDClassificationCalendrier
        Dim oCommand As SqlCommand = Nothing
        Dim bNeedTransaction As Boolean

        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bNeedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            oCommand = MssqlCommun.CreateMssqlTextCommand( _
                "UPDATE CALENDRIER SET IDCODE =@IDCODE WHERE IDOBJET = @IDOBJET", _
                DataSourceConnection)

            Session.BindToTransaction(oCommand)

            If IDCodeClass = 0 Then
                AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, DBNull.Value)
            Else
                AddParamToCommand(oCommand, "IDCODE", SqlDbType.BigInt, IDCodeClass)
            End If

            AddParamToCommand(oCommand, "IDOBJET", SqlDbType.BigInt, IDObject)

            oCommand.ExecuteNonQuery()
            If bNeedTransaction Then Session.CommitTransaction()
        Catch ex As Exception
            If bNeedTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIDClassificationCalendrier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIDClassificationCalendrier") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a Calendrier from the current reader row, using ordinals 0 to 15 in
    ''' SQLFETCHCALENDRIER order; FetchCalendrier and both list methods call it. The linked rule and
    ''' code are loaded through their own DALs while this reader is still open on the session
    ''' connection, so each row costs up to two further lookups.
    ''' </summary>
    Private Function CreateCalendrierFromDataReader(ByRef objReader As SqlDataReader) As Calendrier

        Dim calend As New Calendrier()
        With objReader
            calend.IdObjet = .GetInt64(0)

            ' A NULL IDREGLE or IDCODE leaves the Calendrier's own defaults in place instead of
            ' fetching anything.
            If Not .IsDBNull(1) Then calend.CalendrierRegleConservation = fetchRegleConservation(.GetInt64(1)) 'IdRegle
            If Not .IsDBNull(2) Then calend.CalendrierCodeClassification = fetchCodeClassification(.GetInt64(2)) 'IdCode

            ' EXEMPLAIRE and ETAT are read with GetDecimal, so these columns must come back as a
            ' decimal or numeric SQL type. The value is narrowed to Integer and then cast to the
            ' enum.
            calend.TypeExemplaire = CType(Convert.ToInt32(.GetDecimal(3)), ExemplaireTypes)
            calend.Etat = CType(Convert.ToInt32(.GetDecimal(4)), EtatsCalendrier)
            ' InitialEtat is seeded from the same ETAT column, so it starts equal to the state as
            ' loaded.
            calend.InitialEtat = CType(Convert.ToInt32(.GetDecimal(4)), InitialEtatsCalendrier)

            If Not .IsDBNull(5) Then calend.DateTransfert = .GetDateTime(5)
            If Not .IsDBNull(6) Then calend.DateDisposition = .GetDateTime(6)
            If Not .IsDBNull(7) Then calend.DateDestruction = .GetDateTime(7)

            If Not .IsDBNull(8) Then calend.IDSubdivisionUniforme = .GetInt64(8)
            If Not .IsDBNull(9) Then calend.IDSubdivisionNominative = .GetInt64(9)
            If Not .IsDBNull(10) Then calend.IDSubdivisionSpecifique = .GetInt64(10)
            ' Text columns pass through BaseDAL.EncodeString before they are stored on the object.
            If Not .IsDBNull(11) Then calend.NumeroSequence = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then calend.RuleWithNoCodeClass = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(12)))
            If Not .IsDBNull(13) Then calend.RaisonProlongement = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then calend.DateProlongement = .GetDateTime(14)
            If Not .IsDBNull(15) Then calend.UsagerProlongement = BaseDAL.EncodeString(.GetString(15))
        End With

        ' The complete classification string is built only when the linked code has Code text. It
        ' combines that code with the subdivision IDs, the convention and the sequence number, and
        ' it also needs the Session.
        If calend.CalendrierCodeClassification.Code IsNot Nothing Then
            calend.CalendrierCodeClassComplet = Calendrier.FormaterCodeClassComplet(calend.CalendrierCodeClassification.Code, calend.IDSubdivisionUniforme, calend.IDSubdivisionNominative, calend.IDSubdivisionSpecifique, calend.CalendrierCodeClassification.IdConvention, calend.NumeroSequence, Session)
        End If

        Return calend
    End Function

    ''' <summary>
    ''' Delegates to the rule DAL created with this Session, so the lookup runs on the same
    ''' connection and transaction.
    ''' </summary>
    Private Function fetchRegleConservation(ByVal IdRegle As Long) As RegleConservation
        Return CType(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL).GetRegleConservation(IdRegle)
    End Function

    ''' <summary>
    ''' ID 0 means the rule has not been stored yet and triggers an insert; any other ID updates it
    ''' in place.
    ''' </summary>
    Private Sub SauvegardeRegleConservation(ByRef regles As RegleConservation)
        Dim oRegleDAL As IRegleConservationDAL = CType(Factory.GetDAL(Session, "RegleConservation"), IRegleConservationDAL)
        If regles.ID = 0 Then
            oRegleDAL.InsertRegleConservation(regles)
        Else
            oRegleDAL.UpdateRegleConservation(regles)
        End If

    End Sub

    Private Function fetchCodeClassification(ByVal IdCode As Long) As CodeClassification
        Return CType(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL).FetchCodeClassification(IdCode)
    End Function

    ''' <summary>
    ''' Same insert-or-update choice as SauvegardeRegleConservation, applied to the classification
    ''' code.
    ''' </summary>
    Private Sub SauvegardeCodeClassification(ByRef CodeClassif As CodeClassification)
        Dim oCodeClassDAL As ICodeClassificationDAL = CType(Factory.GetDAL(Session, "CodeClassification"), ICodeClassificationDAL)
        If CodeClassif.ID = 0 Then
            oCodeClassDAL.InsertCodeClassification(CodeClassif)
        Else
            oCodeClassDAL.UpdateCodeClassification(CodeClassif)
        End If

    End Sub

    ''' <summary>
    ''' Every command in this class runs on the session's connection. The CType cast throws if
    ''' Session.Connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns False at once for a non-specific code, without querying. For a specific code it
    ''' counts all CALENDRIER rows that reference it, the caller's own row included, and allows
    ''' deletion only at a count of 0 or 1. Query errors are wrapped in DALException; both delete
    ''' methods catch and log it.
    ''' </summary>
    Private Function CanDeleteCodeClassification(ByVal IsSpecific As Boolean, ByVal IDCode As Long) As Boolean
        Dim bResult As Boolean

        bResult = IsSpecific
        If bResult Then
            Dim oCommand As SqlCommand = Nothing
            Try
                oCommand = MssqlCommun.CreateMssqlTextCommand( _
                    "select count(*) as nbr from calendrier where idcode = @IDCode", _
                    DataSourceConnection)

                Session.BindToTransaction(oCommand)
                AddParamToCommand(oCommand, "IDCode", SqlDbType.BigInt, IDCode)

                ' For example, a count of 3 gives False, while a count of 1 keeps the initial
                ' True.
                If CInt(oCommand.ExecuteScalar) > 1 Then
                    bResult = False
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteCodeClassification'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteCodeClassification") & ex.Message, ex)
            Finally
                If oCommand IsNot Nothing Then oCommand.Dispose()
            End Try
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' The same rule as CanDeleteCodeClassification, applied to IDREGLE: non-specific rules are
    ''' never deletable, and specific ones only while at most one row uses them.
    ''' </summary>
    Private Function CanDeleteRegleConservation(ByVal IsSpecific As Boolean, ByVal IDRegle As Long) As Boolean
        Dim bResult As Boolean

        bResult = IsSpecific
        If bResult Then
            Dim oCommand As SqlCommand = Nothing
            Try
                oCommand = MssqlCommun.CreateMssqlTextCommand( _
                    "select count(*) as nbr from calendrier where idregle = @IDRegle", _
                    DataSourceConnection)

                Session.BindToTransaction(oCommand)
                AddParamToCommand(oCommand, "IDRegle", SqlDbType.BigInt, IDRegle)

                If CInt(oCommand.ExecuteScalar) > 1 Then
                    bResult = False
                End If
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRegleConservation'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteRegleConservation") & ex.Message, ex)
            Finally
                If oCommand IsNot Nothing Then oCommand.Dispose()
            End Try
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Lists existing sequence numbers with the code and description of the owning object's
    ''' administrative unit, sorted by NUMEROSEQUENCE, in a DataTable with columns NoSequence,
    ''' UACode and UADescription. The IDCODE filter is dropped when selectMaxGlobal is True. Each
    ''' subdivision filter is added only for values above -1: -1 means no filter, and 0 or more
    ''' requires equality, which never matches NULL.
    ''' </summary>
    Public Function GetNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, Optional ByVal selectMaxGlobal As Boolean = False) As System.Data.DataTable Implements ICalendrierDAL.GetNumeroSequence

        Dim dt As New DataTable
        ' The three tables are joined in the WHERE clause appended below; the command text is
        ' completed piece by piece after the command is created.
        Dim sSQL As String = "SELECT CALENDRIER.NUMEROSEQUENCE, SYGID_UNITEADMINISTRATIVE.CODE, SYGID_UNITEADMINISTRATIVE.DESCRIPTION " & _
        "FROM CALENDRIER, OBJET, SYGID_UNITEADMINISTRATIVE"
        Dim sWhere As String
        Dim oCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        dt.Columns.Add("NoSequence", GetType(String))
        dt.Columns.Add("UACode", GetType(String))
        dt.Columns.Add("UADescription", GetType(String))


        oCommand = MssqlCommun.CreateMssqlTextCommand(sSQL, DataSourceConnection)
        Session.BindToTransaction(oCommand)


        If selectMaxGlobal = True Then
            sWhere = " WHERE CALENDRIER.IDOBJET = OBJET.ID AND OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE AND CALENDRIER.NUMEROSEQUENCE IS NOT NULL "
        Else
            sWhere = " WHERE CALENDRIER.IDOBJET = OBJET.ID AND OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE AND CALENDRIER.IDCODE = @IDCode AND CALENDRIER.NUMEROSEQUENCE IS NOT NULL "
            ' Parameters can be added before their placeholders are appended to CommandText,
            ' because nothing executes until ExecuteReader.
            AddParamToCommand(oCommand, "IDCode", SqlDbType.BigInt, IDCode)

        End If
        oCommand.CommandText &= sWhere

        If IDSubdUniforme > -1 Then
            oCommand.CommandText &= " AND CALENDRIER.IDSUBDUNIFORME = @IDSUBDUNIFORME"
            AddParamToCommand(oCommand, "IDSUBDUNIFORME", SqlDbType.BigInt, IDSubdUniforme)
        End If

        If IDSubdNominative > -1 Then
            oCommand.CommandText &= " AND CALENDRIER.IDSUBDNOMINATIVE = @IDSUBDNOMINATIVE"
            AddParamToCommand(oCommand, "IDSUBDNOMINATIVE", SqlDbType.BigInt, IDSubdNominative)
        End If

        If IDSubdSpecifique > -1 Then
            oCommand.CommandText &= " AND CALENDRIER.IDSUBDSPECIFIQUE = @IDSUBDSPECIFIQUE"
            AddParamToCommand(oCommand, "IDSUBDSPECIFIQUE", SqlDbType.BigInt, IDSubdSpecifique)
        End If

        ' Ordering is by the stored strings, so it is textual: '10' sorts before '9' unless the
        ' numbers are zero-padded.
        oCommand.CommandText &= " ORDER BY CALENDRIER.NUMEROSEQUENCE"

        Try
            objReader = oCommand.ExecuteReader
            While objReader.Read

                ' All three columns are read with GetString, so a NULL unit code or description
                ' fails the read and surfaces as DALException. NUMEROSEQUENCE is never NULL here
                ' because of the WHERE clause.
                dt.Rows.Add(New Object() {BaseDAL.EncodeString(objReader.GetString(0)), BaseDAL.EncodeString(objReader.GetString(1)), BaseDAL.EncodeString(objReader.GetString(2))})

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNumeroSequence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNumeroSequence") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Computes the next sequence number for a mask. It strips the mask's literal characters from
    ''' every stored number in scope, takes the largest numeric remainder, adds one, and left-pads
    ''' with zeros to the count of #, L and A characters in the mask. Scope and subdivision filters
    ''' follow the same rules as GetNumeroSequence. An empty mask returns an empty string without
    ''' querying.
    ''' </summary>
    Public Function GetNextNumeroSequence(ByVal IDCode As Long, ByVal IDSubdUniforme As Long, ByVal IDSubdNominative As Long, ByVal IDSubdSpecifique As Long, ByVal MasqueSequence As String, Optional ByVal selectMaxGlobal As Boolean = False) As String Implements ICalendrierDAL.GetNextNumeroSequence

        'Utilise un param pour determiner si le numéro de séquence doit être recherché uniquement pour le code passé en param ou pour toutes les classifications
        If MasqueSequence = "" Then
            Return String.Empty
        End If
        Dim sNumSeq As String = ""
        Dim sSQL As String = "SELECT NUMEROSEQUENCE FROM CALENDRIER"
        Dim sWhere As String
        Dim oCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim temp As String = ""
        Dim iloop As Integer

        oCommand = MssqlCommun.CreateMssqlTextCommand(sSQL, DataSourceConnection)
        Session.BindToTransaction(oCommand)

        If selectMaxGlobal = True Then
            sWhere = " WHERE NUMEROSEQUENCE IS NOT NULL"
        Else
            sWhere = " WHERE IDCODE = @IDCode AND NUMEROSEQUENCE IS NOT NULL"
            AddParamToCommand(oCommand, "IDCode", SqlDbType.BigInt, IDCode)
        End If


        oCommand.CommandText &= sWhere


        ' A value of -1 leaves a subdivision unfiltered; 0 or more adds an equality test.
        If IDSubdUniforme > -1 Then
            oCommand.CommandText &= " AND IDSUBDUNIFORME = @IDSUBDUNIFORME"
            AddParamToCommand(oCommand, "IDSUBDUNIFORME", SqlDbType.BigInt, IDSubdUniforme)
        End If

        If IDSubdNominative > -1 Then
            oCommand.CommandText &= " AND IDSUBDNOMINATIVE = @IDSUBDNOMINATIVE"
            AddParamToCommand(oCommand, "IDSUBDNOMINATIVE", SqlDbType.BigInt, IDSubdNominative)
        End If

        If IDSubdSpecifique > -1 Then
            oCommand.CommandText &= " AND IDSUBDSPECIFIQUE = @IDSUBDSPECIFIQUE"
            AddParamToCommand(oCommand, "IDSUBDSPECIFIQUE", SqlDbType.BigInt, IDSubdSpecifique)
        End If

        Dim CharComputed As String = ""
        Dim listchar As New List(Of String)

        ' Splits the mask: #, L and A are collected into CharComputed, which is used only for its
        ' length as the pad width, and every other character becomes a literal to strip. For
        ' example, mask 'D-####' gives the literals 'D' and '-' and a width of 4.
        For iloop = 1 To MasqueSequence.Length
            If (Mid(MasqueSequence, iloop, 1) <> "#") And (Mid(MasqueSequence, iloop, 1) <> "L") And (Mid(MasqueSequence, iloop, 1) <> "A") Then
                listchar.Add((Mid(MasqueSequence, iloop, 1)))
            Else
                CharComputed = CharComputed & Mid(MasqueSequence, iloop, 1)
            End If

        Next

        Try
            objReader = oCommand.ExecuteReader
            While objReader.Read
                temp = BaseDAL.EncodeString(objReader.GetString(0))

                For iloop = 0 To listchar.Count - 1

                    ' Each literal is removed wherever it appears in the value, not only at its
                    ' mask position. For example, 'D-0041' becomes '0041'.
                    If (temp.Contains(listchar(iloop))) Then
                        temp = temp.Replace(listchar(iloop), "")
                    End If
                Next
                ' Values that are not numeric after stripping are ignored. The maximum is compared
                ' as Long but kept as the stored text until the end.
                If IsNumeric(temp) Then
                    If sNumSeq = "" Then
                        sNumSeq = temp
                    Else
                        If CLng(sNumSeq) < CLng(temp) Then sNumSeq = temp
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
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try

        ' For example, a maximum of '0041' becomes 42 and is padded to '0042' for a width of 4.
        ' The Long result is converted back to String implicitly, and a number longer than the
        ' width is kept unpadded.
        If IsNumeric(sNumSeq) Then
            Dim nbChar As Integer = CharComputed.Length
            sNumSeq = CLng(sNumSeq) + 1
            While sNumSeq.Length < nbChar
                sNumSeq = "0" & sNumSeq
            End While
        ElseIf sNumSeq = "" Then
            ' Nothing numeric in scope, so numbering starts at 1, padded to the same width; for
            ' example '0001' for 'D-####'.
            sNumSeq = "1"
            Dim nbChar As Integer = CharComputed.Length
            While sNumSeq.Length < nbChar
                sNumSeq = "0" & sNumSeq
            End While
        Else
            sNumSeq = String.Empty
        End If

        Return sNumSeq

    End Function

    ''' <summary>
    ''' Reports whether no CALENDRIER row uses rule IDRegle. When one does, it returns False and
    ''' puts that object's Titre in objTitle. objTitle is reset first, so callers see an empty
    ''' string when deletion is allowed.
    ''' </summary>
    Private Function ICalendrierDAL_CanDeleteRuler(ByVal IDRegle As Long, ByRef objTitle As String) As Boolean Implements ICalendrierDAL.CanDeleteRuler
        Dim resultat As Boolean = True
        Dim oCommand As SqlCommand = Nothing
        Dim IDObjet As Long = 0

        objTitle = String.Empty

        Try
            oCommand = MssqlCommun.CreateMssqlTextCommand( _
                "select TOP 1 IDOBJET as idobj from calendrier where idregle = @IDRegle", _
                DataSourceConnection)

            Session.BindToTransaction(oCommand)
            AddParamToCommand(oCommand, "IDRegle", SqlDbType.BigInt, IDRegle)

            ' ExecuteScalar returns Nothing when no row matches, and CLng(Nothing) is 0, so 'no
            ' row' and an IDOBJET of 0 both count as unused.
            IDObjet = CLng(oCommand.ExecuteScalar)

            If IDObjet > 0 Then
                resultat = False
                ' TOP 1 has no ORDER BY, so which referencing object gets named is not fixed.
                objTitle = ObjetSysteme.GetObjet(IDObjet, Session).Titre
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteRuler'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteRuler") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try

        Return resultat
    End Function

    ''' <summary>
    ''' Same check for a classification code. On a match, objTitle receives the object's title
    ''' followed by its ID in parentheses, and codeTitle receives the code text. Both outputs are
    ''' reset to empty first.
    ''' </summary>
    Private Function ICalendrierDAL_CanDeleteClassificationCode(ByVal IDCode As Long, ByRef objTitle As String, ByRef codeTitle As String) As Boolean Implements ICalendrierDAL.CanDeleteClassificationCode
        Dim resultat As Boolean = True
        Dim oCommand As SqlCommand = Nothing
        Dim IDObjet As Long = 0

        objTitle = String.Empty
        codeTitle = String.Empty

        Try
            oCommand = MssqlCommun.CreateMssqlTextCommand( _
                "select TOP 1 IDOBJET as idobj from calendrier where idcode = @IDCode", _
                DataSourceConnection)

            Session.BindToTransaction(oCommand)
            AddParamToCommand(oCommand, "IDCode", SqlDbType.BigInt, IDCode)

            IDObjet = CLng(oCommand.ExecuteScalar)

            If IDObjet > 0 Then
                resultat = False
                ' Builds 'Titre(ID)', for example a title followed by '(42)'; GetObjet is called
                ' twice for the same ID.
                objTitle = ObjetSysteme.GetObjet(IDObjet, Session).Titre & "(" & ObjetSysteme.GetObjet(IDObjet, Session).ID.ToString & ")"
                codeTitle = CodeClassification.GetCodeClassification(Session, IDCode).Code
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteClassificationCode'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteClassificationCode") & ex.Message, ex)
        Finally
            If oCommand IsNot Nothing Then oCommand.Dispose()
        End Try

        Return resultat
    End Function

    ''' <summary>
    ''' Returns every entry for a classification code whose ETAT appears in a comma-separated list,
    ''' each row mapped by CreateCalendrierFromDataReader.
    ''' </summary>
    Function FetchCalendrierListSelonCodeClassList(ByVal IDCodeClass As Long, ByVal etat As String) As CalendrierList Implements ICalendrierDAL.FetchCalendrierListSelonCodeClassList
        Dim resultat As New CalendrierList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)
        ' {0} is filled by String.Format below with one parameter placeholder per state, so this
        ' text must contain no other braces.
        objCommand.CommandText = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, IDSUBDUNIFORME, IDSUBDNOMINATIVE, IDSUBDSPECIFIQUE, NUMEROSEQUENCE, RULEWITHNOCODECLASS, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT FROM CALENDRIER " & _
                                 "WHERE IDCODE = @IDCodeClass and ETAT in ({0})"

        Dim etatParams As New List(Of String)
        If etat IsNot Nothing Then
            ' Each token is trimmed of spaces and single quotes and kept only if it parses as an
            ' Integer. So "1, '3', x" yields @ETAT0 = 1 and @ETAT1 = 3 and drops x. Names are
            ' numbered by accepted tokens only, so they stay consecutive.
            For Each etatValue As String In etat.Split(","c)
                Dim etatNumber As Integer
                If Integer.TryParse(etatValue.Trim(" "c, "'"c), etatNumber) Then
                    Dim paramName As String = "ETAT" & etatParams.Count
                    etatParams.Add("@" & paramName)
                    AddParamToCommand(objCommand, paramName, SqlDbType.Int, etatNumber)
                End If
            Next
        End If
        ' If etat is Nothing or holds no integer token, the list is empty, the statement ends with
        ' 'IN ()', and execution fails as a DALException.
        objCommand.CommandText = String.Format(objCommand.CommandText, String.Join(", ", etatParams))
        AddParamToCommand(objCommand, "IDCodeClass", SqlDbType.BigInt, IDCodeClass)

        Try
            objReader = objCommand.ExecuteReader
            While objReader.Read
                resultat.Add(CreateCalendrierFromDataReader(objReader))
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

        Return resultat
    End Function

    ''' <summary>
    ''' Returns every entry linking the given classification code to the given rule, each mapped
    ''' like FetchCalendrier's row, so each one also triggers lookups of its rule and code.
    ''' </summary>
    Function FetchCalendrierListSelonCodeClassRegleList(ByVal IDCodeClass As Long, ByVal IDRegle As Long) As CalendrierList Implements ICalendrierDAL.FetchCalendrierListSelonCodeClassRegleList
        Dim resultat As New CalendrierList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = DataSourceConnection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = "SELECT IDOBJET, IDREGLE, IDCODE, EXEMPLAIRE, ETAT, DATETRANSFERT, DATEDISPOSITION, DATEDESTRUCTION, IDSUBDUNIFORME, IDSUBDNOMINATIVE, IDSUBDSPECIFIQUE, NUMEROSEQUENCE, RULEWITHNOCODECLASS, RAISONPROLONGEMENT, DATEPROLONGEMENT, USAGERPROLONGEMENT FROM CALENDRIER " & _
                                 "WHERE IDCODE = @IDCodeClass and IDREGLE = @IDRegle"
        AddParamToCommand(objCommand, "IDCodeClass", SqlDbType.BigInt, IDCodeClass)
        AddParamToCommand(objCommand, "IDRegle", SqlDbType.BigInt, IDRegle)

        Try
            objReader = objCommand.ExecuteReader
            While objReader.Read
                resultat.Add(CreateCalendrierFromDataReader(objReader))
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

        Return resultat
    End Function

End Class
