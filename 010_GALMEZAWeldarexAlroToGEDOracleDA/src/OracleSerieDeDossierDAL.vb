' Reads and writes rows of SYGID_SERIEDEDOSSIERS on Oracle: insert, update, fetch by key, fetch by
' convention and code, list by convention, and delete by key. Every command takes the session's
' connection and is passed to Session.BindToTransaction before it runs. The three reads share the
' SQLFETCHSERIEDEDOSSIER column list and CreateSerieDeDossierObjectFromDataReader, which maps
' those columns by position. An update first reloads the stored row through a
' SerieDeDossiersContexte and runs only if the new convention and code pair is not held by another
' row. Failures are logged in most methods, then rethrown as DALException with the original as
' inner exception.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports System.Data
Imports System.Text
Imports Oracle.DataAccess.Client

''' <summary>
''' Implements ISerieDeDossiersDAL on top of OracleObjetDAL, whose Session supplies the connection
''' and transaction binding used by every method here.
''' </summary>
Public Class OracleSerieDeDossierDAL
    Inherits OracleObjetDAL
    Implements ISerieDeDossiersDAL

    ''' <summary>
    ''' The {0} placeholder receives the method name, and each caller then appends ex.Message. For
    ''' example, the insert yields "...execute the 'InsererUneSerieDeDossiers' command on the Oracle
    ''' data source: " followed by the Oracle error text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = _
        "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Shared, so every instance of this class writes to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#Region "Variables contantes privées"
    ' Table : SYGID_SERIEDEDOSSIERS
    ' Structure : IDSERIEDEDOSSIERS, IDCONVENTION, CODE, DESCRIPTION
    Private Const SQLFETCHSERIEDEDOSSIER As String = "SELECT IDSERIEDEDOSSIERS, " &
        "IDCONVENTION, " &
        "CODE, " &
        "DESCRIPTION, " &
        "CREELE, " &
        "CREEPAR, " &
        "MODIFIELE, " &
        "MODIFIEPAR " &
        "FROM SYGID_SERIEDEDOSSIERS"
#End Region

    ''' <summary>
    ''' Retourne la connexion ORacle
    ''' </summary>
    Private ReadOnly Property ConnextionOracle As OracleConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection that is not an
            ' OracleConnection, so this class only works with an Oracle session.
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Elle sert à insérer une série de dossier dans la base.
    ''' </summary>
    ''' <param name="NewSerieDeDossiers">C'est l'objet SerieDeDossier à inserer dans la base.</param>
    ''' <remarks>
    ''' Date   :100907
    ''' </remarks>
    Public Sub InsererUneSerieDeDossiers(ByVal NewSerieDeDossiers As SerieDeDossiers) _
        Implements ISerieDeDossiersDAL.InsererUneSerieDeDossiers

        ' Declared outside the Try so the Finally block can dispose the command even if creating
        ' or setting it up fails.
        Dim cmd As OracleCommand = Nothing
        Dim hasOwnTransaction As Boolean

        Try
            cmd = New OracleCommand()
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Connection = ConnextionOracle
            ' Every command in this class is bound through the session after its connection is set
            ' and before it executes.
            Me.Session.BindToTransaction(cmd)

            ' An anonymous PL/SQL block is used so that RETURNING ... INTO can hand back the key
            ' the database assigns. IDSERIEDEDOSSIERS is not in the column list, and the bind
            ' variable :IDRETURN is filled through the output parameter added last.
            cmd.CommandText = " DECLARE IDRETURN NUMBER(16); " &
                           "BEGIN " &
                           "INSERT INTO SYGID_SERIEDEDOSSIERS (IDCONVENTION, " &
                                                          "CODE, " &
                                                          "DESCRIPTION, " &
                                                          "CREELE, " &
                                                          "CREEPAR, " &
                                                          "MODIFIELE, " &
                                                          "MODIFIEPAR) " &
                           "VALUES (:convention, :code, :description, :Creele, :CreePar, :Modifiele, :ModifiePar) returning IDSERIEDEDOSSIERS into :IDRETURN; " &
                           "END; "

            ' Parameters are added in the same order as their placeholders appear. ODP.NET binds
            ' by position by default, so the order here and in the SQL must stay in step.
            OracleCommon.AddParamToCommand(cmd _
                                             , "convention" _
                                             , OracleDbType.Int64 _
                                             , NewSerieDeDossiers.IdConvention)

            OracleCommon.AddParamToCommand(cmd _
                                            , "code" _
                                            , OracleDbType.Varchar2 _
                                            , NewSerieDeDossiers.Code)

            OracleCommon.AddParamToCommand(cmd _
                                           , "description" _
                                           , OracleDbType.Varchar2 _
                                           , NewSerieDeDossiers.Description)


            ' Called just before the four audit values are read into parameters, so whatever it
            ' sets on the object is what gets inserted.
            NewSerieDeDossiers.ModifyDateCreeUserProperties()
            OracleCommon.AddParamToCommand(cmd _
                                                , "Creele" _
                                                , OracleDbType.Date _
                                                , NewSerieDeDossiers.CreerLe)


            OracleCommon.AddParamToCommand(cmd _
                                                                , "CreePar" _
                                                                , OracleDbType.Varchar2 _
                                                                , NewSerieDeDossiers.CreerPar)

            OracleCommon.AddParamToCommand(cmd _
                                                                , "Modifiele" _
                                                                , OracleDbType.Date _
                                                                , NewSerieDeDossiers.ModifieLe)

            OracleCommon.AddParamToCommand(cmd _
                                                                    , "ModifiePar" _
                                                                    , OracleDbType.Varchar2 _
                                                                    , NewSerieDeDossiers.ModifiePar)

            ' The output parameter is added last because :IDRETURN is the last placeholder in the
            ' block. Its Int64 type matches the key read back by the mapper.
            Dim idreturn As New OracleParameter()
            idreturn.OracleDbType = OracleDbType.Int64
            idreturn.ParameterName = "IDRETURN"
            idreturn.Direction = ParameterDirection.Output
            cmd.Parameters.Add(idreturn)

            cmd.ExecuteNonQuery()

            ' Writes the new key back onto the caller's object, so after the call the same
            ' instance can be updated or deleted by key.
            NewSerieDeDossiers.IdSerieDeDossiers = Long.Parse(idreturn.Value.ToString)

        Catch ex As Exception
            If hasOwnTransaction Then
                Me.Session.RollbackTransaction()
            End If
            ' The exception is logged with its stack, then wrapped. The original stays reachable
            ' as InnerException of the DALException.
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneSerieDeDossiers'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneSerieDeDossiers") & ex.Message, ex)
        Finally
            ' Runs on success and on failure. The null check covers a failure before the command
            ' was created.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Méthode qui sert à mettre à jour une serie de dossier.
    ''' </summary>
    ''' <param name="oSerieDeDossiers">C'est le nouveau objet Serie de dossier à mettre à jour.</param>
    ''' <remarks>
    '''   Date de revue code 13/06/2005</remarks>
    Public Sub MettreAJourUneSerieDeDossiers(ByVal oSerieDeDossiers As SerieDeDossiers) _
        Implements ISerieDeDossiersDAL.MettreAJourUneSerieDeDossiers
        Dim cmd As OracleCommand = Nothing
        Dim ajoute As Boolean

        ' The stored row is read through SerieDeDossiersContexte, not through this class's own
        ' fetch method.
        Dim objBuilder As New SerieDeDossiersContexte
        Dim oAncienSerieDeDos As SerieDeDossiers
        ' The update proceeds by default and is cancelled only when the duplicate check below
        ' finds a clash.
        ajoute = True
        ' The current row is loaded first, so its stored code and convention can be compared
        ' with the incoming ones.
        oAncienSerieDeDos = objBuilder.ObtenirUneSerieDeDossiers(oSerieDeDossiers.IdSerieDeDossiers)
        'si l'ancien clef est differ que le nouvelle clef
        If (oSerieDeDossiers.Code <> oAncienSerieDeDos.Code) OrElse _
           (oSerieDeDossiers.IdConvention <> oAncienSerieDeDos.IdConvention) Then
            ' The lookup uses the incoming convention and code. Any row found there blocks
            ' the update; it is skipped when neither the code nor the convention changed.
            oAncienSerieDeDos = objBuilder.ObtenirUneSerieDeDossiersCode( _
                                    oSerieDeDossiers.IdConvention, _
                                    oSerieDeDossiers.Code)
            ' A row already holding the new pair cancels the update with no exception and no
            ' return value, so the caller gets no signal. For example, with stored (5, "A"),
            ' incoming (5, "B") and an existing row (5, "B"), nothing is written.
            If Not oAncienSerieDeDos Is Nothing Then
                ajoute = False
            End If
        End If

        If ajoute Then

            Try
                cmd = New OracleCommand()
                cmd.CommandType = System.Data.CommandType.Text
                cmd.Connection = ConnextionOracle
                Me.Session.BindToTransaction(cmd)

                ' CREELE and CREEPAR are not in the SET list, so creation audit values are kept.
                ' The row to change is chosen by its key, which therefore must already be set on
                ' the object.
                cmd.CommandText = "UPDATE SYGID_SERIEDEDOSSIERS SET IDCONVENTION = :convention, " &
                              "CODE = :code, " &
                              "DESCRIPTION = :description, " &
                              "MODIFIELE=:Modifiele, " &
                              "MODIFIEPAR=:ModifiePar " &
                              "WHERE IDSERIEDEDOSSIERS = :idSerieDeDos"

                ' Parameters follow the placeholder order: convention, code, description,
                ' Modifiele, ModifiePar, then the key.
                OracleCommon.AddParamToCommand(cmd _
                                              , "convention" _
                                              , OracleDbType.Int64 _
                                              , oSerieDeDossiers.IdConvention)

                OracleCommon.AddParamToCommand(cmd _
                                                , "code" _
                                                , OracleDbType.Varchar2 _
                                                , oSerieDeDossiers.Code)

                OracleCommon.AddParamToCommand(cmd _
                                               , "description" _
                                                , OracleDbType.Varchar2 _
                                                , oSerieDeDossiers.Description)

                ' Refreshes the modification audit values on the object before ModifieLe and
                ' ModifiePar are bound.
                oSerieDeDossiers.ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(cmd _
                                                    , "Modifiele" _
                                                    , OracleDbType.Date _
                                                    , oSerieDeDossiers.ModifieLe)

                OracleCommon.AddParamToCommand(cmd _
                                                                    , "ModifiePar" _
                                                                    , OracleDbType.Varchar2 _
                                                                    , oSerieDeDossiers.ModifiePar)

                ' The key is bound last because :idSerieDeDos is the last placeholder, in the
                ' WHERE clause.
                OracleCommon.AddParamToCommand(cmd _
                                               , "idSerieDeDos" _
                                               , OracleDbType.Int64 _
                                               , oSerieDeDossiers.IdSerieDeDossiers)

                ' If no row has this key, zero rows are affected and no error is raised, because
                ' the affected count is not checked.
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                ' Unlike the insert, this catch has no rollback step; it only logs and wraps the
                ' error.
                m_logger.Error("Erreur à l'éxécution de la fonction MettreAJourUneSerieDeDossier", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneSerieDeDossier") & ex.Message, ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
            End Try
        End If

    End Sub

#Region "Seléction"

    ''' <summary>
    ''' Cette méthode retourne l'objet SerieDeDossiers à partir de son Identifiant unique.
    ''' </summary>
    ''' <param name="idSerieDeDos">L'Identifiant unique de la SerieDeDossiers voulue.</param>
    ''' <returns>Retourne SerieDeDossiers; Retourne nothing s'il n'y a aucun résultats.</returns>
    ''' <exception cref="RecordInexistantException">
    '''     Erreur lancée si l'objet demandé est manquant.
    ''' </exception>
    Public Function ObtenirUneSerieDeDossiers(ByVal idSerieDeDos As Long) _
        As SerieDeDossiers Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiers

        ' Returns the mapped row for the key, or throws RecordInexistantException. When no row
        ' matches, the Else branch throws, so Nothing is never returned.
        Dim m_objSerieDeDos As SerieDeDossiers = Nothing
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = System.Data.CommandType.Text
        objCommand.Connection = ConnextionOracle
        Me.Session.BindToTransaction(objCommand)

        ' The WHERE clause is appended to the shared SELECT, so the column order the mapper relies
        ' on is kept.
        objCommand.CommandText = SQLFETCHSERIEDEDOSSIER & _
                                 " WHERE IDSERIEDEDOSSIERS = :idSerieDeDos"

        OracleCommon.AddParamToCommand(objCommand _
                           , "idSerieDeDos" _
                           , OracleDbType.Int64 _
                           , idSerieDeDos)

        Try
            ' SingleRow lets the provider stop after the first row. Only one Read is made in any
            ' case.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                m_objSerieDeDos = CreateSerieDeDossierObjectFromDataReader(objReader)
            Else
                Throw New RecordInexistantException( _
                     "There is no record to the data source that corresponds with ID #" & idSerieDeDos _
                     & " in the table SerieDeDossier.")
            End If

        Catch ex As RecordInexistantException
            ' Rethrown unchanged so the general handler below does not wrap it. Callers can then
            ' tell a missing row apart from a data-source failure.
            Throw
        Catch ex As Exception
            ' Only the key is logged here, not the exception object.
            m_logger.Error("Erreur à la lecture du SerieDeDossiers ID #" & idSerieDeDos)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSerieDeDossiers") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only if it was opened and is still open, then the
            ' command is disposed.
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not (objCommand Is Nothing) Then objCommand.Dispose()
        End Try

        Return m_objSerieDeDos
    End Function

    ''' <summary>
    ''' Retourne la série de dossiers liée au code.
    ''' </summary>
    ''' <param name="idConvention">IDentifiant de la convention</param>
    ''' <param name="CodeDos">Code de la série de dossiers.</param>
    ''' <returns>Retourne la série de dossiers liée au code.</returns>
    Public Function ObtenirUneSerieDeDossiersCode(ByVal idConvention As Long, ByVal CodeDos As String) As SerieDeDossiers Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiersCode
        ' Unlike the lookup by key, this returns Nothing when no row matches. The update relies on
        ' that to decide whether the new convention and code pair is free.
        Dim m_objSerieDeDos As SerieDeDossiers = Nothing
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = System.Data.CommandType.Text
        objCommand.Connection = ConnextionOracle
        Me.Session.BindToTransaction(objCommand)

        ' Both conditions must match. The code is compared exactly as passed, so a different case
        ' or trailing spaces count as a different code.
        objCommand.CommandText = SQLFETCHSERIEDEDOSSIER & _
                                 " WHERE IDCONVENTION = :idConvention AND CODE = :Code"
        OracleCommon.AddParamToCommand(objCommand _
                                                        , "idConvention" _
                                                        , OracleDbType.Int64 _
                                                        , idConvention)
        OracleCommon.AddParamToCommand(objCommand _
                                                                    , "Code" _
                                                                    , OracleDbType.Varchar2 _
                                                                    , CodeDos)
        Try
            ' If several rows share the pair, only the first one read is returned.
            objReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then
                m_objSerieDeDos = CreateSerieDeDossierObjectFromDataReader(objReader)
            End If

        Catch ex As Exception
            ' No logging happens here, and the message names ObtenirUneSerieDeDossiers, not this
            ' method.
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSerieDeDossiers") & ex.Message, ex)
        Finally
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not (objCommand Is Nothing) Then objCommand.Dispose()
        End Try
        Return m_objSerieDeDos
    End Function

    ''' <summary>
    ''' Returns every series for the convention in the order Oracle yields them, since there is no
    ''' ORDER BY. No rows gives an empty list, never Nothing.
    ''' </summary>
    Public Function ObtenirUneSerieDeDossiersList(ByVal idConvention As Long) As SerieDeDossiersList _
        Implements ISerieDeDossiersDAL.ObtenirUneSerieDeDossiersList

        Dim lstActionAsgn As New SerieDeDossiersList
        Dim objCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        objCommand.CommandType = System.Data.CommandType.Text
        objCommand.Connection = ConnextionOracle
        Me.Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHSERIEDEDOSSIER & _
                                 " WHERE IDCONVENTION = :idConvention"

        OracleCommon.AddParamToCommand(objCommand _
                                                        , "idConvention" _
                                                        , OracleDbType.Int64 _
                                                        , idConvention)
        Try
            ' There is no SingleRow hint here, because every matching row is read.
            objReader = objCommand.ExecuteReader()

            While objReader.Read()
                ' Each row is mapped the same way as in the single-row lookups.
                lstActionAsgn.Add(CreateSerieDeDossierObjectFromDataReader(objReader))
            End While

        Catch ex As Exception
            ' The message is logged without the exception object; the error text reaches the
            ' caller only through the DALException.
            m_logger.Error("Erreur à la lecture de premier Serie de dossier Id")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneSerieDeDossiersList") & ex.Message, ex)
        Finally
            If Not (objReader Is Nothing) AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not (objCommand Is Nothing) Then objCommand.Dispose()
        End Try

        Return lstActionAsgn
    End Function

    ''' <summary>
    ''' Supprime la série de dossiers ayant l'identifiant unique spécifié.
    ''' </summary>
    ''' <param name="idSerieDeDossiers">IDentifiant de la SerieDeDossiers à supprimer.</param>
    Public Sub SupprimerUneSerieDeDossiers(ByVal idSerieDeDossiers As Long _
        ) Implements ISerieDeDossiersDAL.SupprimerUneSerieDeDossiers
        ' The command is created before the Try, so Finally always has an instance to dispose.
        Dim objCommand As New OracleCommand()

        Try
            objCommand.CommandType = System.Data.CommandType.Text
            objCommand.Connection = ConnextionOracle
            Me.Session.BindToTransaction(objCommand)

            ' Oracle accepts DELETE without FROM. A key that matches no row deletes nothing and
            ' raises no error.
            objCommand.CommandText = "DELETE SYGID_SERIEDEDOSSIERS " & _
                "WHERE IDSERIEDEDOSSIERS = :idSerieDeDos"

            OracleCommon.AddParamToCommand(objCommand _
                                            , "idSerieDeDos" _
                                            , OracleDbType.Int64 _
                                            , idSerieDeDossiers)

            objCommand.ExecuteNonQuery()


        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction 'SupprimerUneSerieDeDossier'", ex)
            ' The method name is passed with quotes, so the message shows it quoted twice, as in
            ' "''SupprimerUneSerieDeDossier''".
            Throw New DALException(String.Format(ERRORMESSAGE, "'SupprimerUneSerieDeDossier'") & ex.Message, ex)
        Finally
            If Not (objCommand Is Nothing) Then objCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Cette méthode construit un objet SerieDeDossiers à partir du DataReader.
    ''' </summary>
    ''' <param name="objReader">DataReader</param>
    ''' <returns>Retourne un SerieDeDossiers</returns>
    Private Function CreateSerieDeDossierObjectFromDataReader( _
        ByRef objReader As OracleDataReader) As SerieDeDossiers

        ' Columns are read by ordinal 0 to 7 in the order of SQLFETCHSERIEDEDOSSIER. Adding or
        ' reordering columns there must be mirrored here.
        Dim m_objSerieDeDos As New SerieDeDossiers()

        With objReader
            ' The two key columns are read without a DBNull check, so a NULL in either would throw
            ' and end up as a DALException in the calling method.
            m_objSerieDeDos.IdSerieDeDossiers = .GetInt64(0)
            m_objSerieDeDos.IdConvention = .GetInt64(1)
            ' A NULL column leaves the property at its value on a newly created SerieDeDossiers.
            ' Text columns pass through EncodeString; date columns are read as they are.
            If Not .IsDBNull(2) Then m_objSerieDeDos.Code = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then m_objSerieDeDos.Description = EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then m_objSerieDeDos.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then m_objSerieDeDos.CreerPar = EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then m_objSerieDeDos.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then m_objSerieDeDos.ModifiePar = EncodeString(.GetString(7))
        End With

        Return m_objSerieDeDos
    End Function

#End Region

End Class
