' Reads and writes model-template rows in the Oracle table CSP_MODEL_TEMPLATE, joining each to its
' row in OBJET and keeping only templates whose object has SUPPRIME = 'N'. The read methods start
' from shared SELECT text, append filters, run on the session's Oracle connection inside whatever
' transaction the session holds, and turn each row into a ModelTemplate through
' CreateModelFromDataReader. Save and Delete start a transaction only when the session has none,
' and commit or roll back only the one they started. Each method disposes its command and reader
' in Finally, logs failures and rethrows them as DALException, except the not-found case in Get.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass

Namespace Form

Public Class OracleModelTemplateDAL
    Inherits Commun.DAL.BaseDAL
    Implements IModelTemplateDAL

    ''' <summary>
    ''' Format text for every wrapped error: {0} receives the method name and the caught exception's
    ''' message is appended after the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_MODEL_TEMPLATE WHERE Id = :Id"
    ''' <summary>
    ''' Wrapped in an anonymous PL/SQL block so that RETURNING can write the generated ID into the
    ''' :Id bind. Save reads that ID back from an output parameter.
    ''' </summary>
    Private Const SQL_INSERT As String = " DECLARE " & _
                                   " BEGIN " & _
                                   " INSERT INTO CSP_MODEL_TEMPLATE (MODELTITLE, IDOBJECT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPETEMPLATE, INCONTINUOUS, LANGUAGEUSED, USERTFTITLE) " & _
                                   "  VALUES (:modeltitle, :idobject, :creele, :creepar, :modifiele, :modifiepar, :typetemplate, :incontinuous, :languageused, :usertftitle) " & _
                                   "  returning id into :Id; " & _
                                   " END;"
    ''' <summary>
    ''' CREELE and CREEPAR are left out of the SET list, so an update keeps the original creation
    ''' date and author and only refreshes the modification stamp.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_MODEL_TEMPLATE SET MODELTITLE=:modeltitle, IDOBJECT=:idobject, MODIFIELE=:modifiele, MODIFIEPAR=:modifiepar, TYPETEMPLATE=:typetemplate, INCONTINUOUS=:incontinuous, LANGUAGEUSED=:languageused, USERTFTITLE=:usertftitle " & _
                                         " WHERE Id=:id "
    ''' <summary>
    ''' The text ends inside the JOIN's ON condition, so filters appended with " and ..." extend
    ''' that condition. With an INNER JOIN this drops rows just as a WHERE would. The column order
    ''' here fixes the ordinals read in CreateModelFromDataReader (0 = ID through 11 = OBJET.TITRE).
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT CSP_MODEL_TEMPLATE.ID, CSP_MODEL_TEMPLATE.MODELTITLE, CSP_MODEL_TEMPLATE.IDOBJECT, CSP_MODEL_TEMPLATE.CREELE, CSP_MODEL_TEMPLATE.CREEPAR, CSP_MODEL_TEMPLATE.MODIFIELE, CSP_MODEL_TEMPLATE.MODIFIEPAR, CSP_MODEL_TEMPLATE.TYPETEMPLATE, CSP_MODEL_TEMPLATE.INCONTINUOUS, CSP_MODEL_TEMPLATE.LANGUAGEUSED, CSP_MODEL_TEMPLATE.USERTFTITLE , OBJET.TITRE FROM CSP_MODEL_TEMPLATE INNER JOIN OBJET ON CSP_MODEL_TEMPLATE.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' "
    ''' <summary>
    ''' Shared by every instance of this class.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#Region " Properties "
    ''' <summary>
    ''' DirectCast throws InvalidCastException if the session holds a connection that is not an
    ''' OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As Global.Oracle.DataAccess.Client.OracleConnection
        Get
            Return DirectCast(Session.Connection, Global.Oracle.DataAccess.Client.OracleConnection)
        End Get
    End Property
#End Region

#Region " Write methods "

    ''' <summary>
    ''' Returns True once the DELETE runs without error. The affected-row count is not checked, so
    ''' an id with no matching row also returns True.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements IModelTemplateDAL.Delete
        Dim isTransactionStartedHere As Boolean
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        ' Only a transaction started here is committed or rolled back here. Inside a caller's
        ' transaction, the caller decides the outcome, including after a failure.
        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isTransactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
            ' Enlists the command in the session's current transaction, which was either started
            ' just above or already existed.
            Session.BindToTransaction(cmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, id)
            cmd.ExecuteNonQuery()

            If (isTransactionStartedHere = True) Then
                Session.CommitTransaction()
            End If
            Return True
        Catch oException As Exception
            If (isTransactionStartedHere = True) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Delete") & oException.Message, oException)
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Throws RecordInexistantException when no live row matches. A template whose OBJET row is
    ''' missing or has SUPPRIME other than 'N' is reported the same way.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As ModelTemplate Implements IModelTemplateDAL.Get
        Dim oModel As New ModelTemplate
        ' Same columns and order as SQL_SELECT plus an id filter. It must stay in step with
        ' SQL_SELECT, because both feed CreateModelFromDataReader by ordinal.
        Dim SQL_SELECT_LOCAL As String = "SELECT CSP_MODEL_TEMPLATE.ID, CSP_MODEL_TEMPLATE.MODELTITLE, CSP_MODEL_TEMPLATE.IDOBJECT, CSP_MODEL_TEMPLATE.CREELE, CSP_MODEL_TEMPLATE.CREEPAR, CSP_MODEL_TEMPLATE.MODIFIELE, CSP_MODEL_TEMPLATE.MODIFIEPAR, CSP_MODEL_TEMPLATE.TYPETEMPLATE, CSP_MODEL_TEMPLATE.INCONTINUOUS, CSP_MODEL_TEMPLATE.LANGUAGEUSED, CSP_MODEL_TEMPLATE.USERTFTITLE , OBJET.TITRE FROM CSP_MODEL_TEMPLATE INNER JOIN OBJET ON CSP_MODEL_TEMPLATE.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' " & _
                                         " WHERE CSP_MODEL_TEMPLATE.Id = :id"

        Dim oReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Try
            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_SELECT_LOCAL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, id)

            oReader = cmd.ExecuteReader

            ' Only the first row is mapped. Because ID is the key filter, at most one row is
            ' expected.
            If (oReader.Read()) Then
                oModel = CreateModelFromDataReader(oReader)
            Else
                Throw New Commun.DAL.RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
            End If

        Catch c As Commun.DAL.RecordInexistantException
            Throw
        Catch e As Commun.DAL.DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", e)
            Throw
        Catch oException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "[Get]") & oException.Message, oException)
        Finally
            ' The reader is closed and disposed only while still open. It is disposed before the
            ' command that produced it.
            If Not (oReader Is Nothing) Then
                If (oReader.IsClosed = False) Then
                    oReader.Close()
                    oReader.Dispose()
                End If
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return oModel
    End Function

    ''' <summary>
    ''' Forwards to the single-argument Get. The result is the same object that call returns.
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelTemplate Implements IModelTemplateDAL.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' Forwards to the three-argument GetAll with Nothing for both search arguments.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As Commun.SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Forwards to the three-argument GetAll with Nothing for both search arguments.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As Commun.SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' With idConvention of zero or less, no convention filter is added and every template with a
    ''' live object is returned. An empty result gives an empty list, not an exception.
    ''' </summary>
    Public Function GetAll(typeSearch As String, textSearch As String, ByVal idConvention As Long) As Commun.SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Dim oModels As New Commun.SortableBindingList(Of ModelTemplate)
        Dim oReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim sbOracleQuery As New System.Text.StringBuilder

        Try
            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)

            ' convention
            If (idConvention > 0) Then
                ' Joined with " and " because the base text ends in the JOIN condition. Example:
                ' with idConvention = 4 the command becomes SQL_SELECT + " and  OBJET.idconvention
                ' = :idconv " and binds 4 to :idconv.
                sbOracleQuery.Append(" and ")
                sbOracleQuery.Append(" OBJET.idconvention = :idconv ")
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "idconv", Global.Oracle.DataAccess.Client.OracleDbType.Int64, idConvention)
            End If

            If Not sbOracleQuery.Length = 0 Then
                ' The filter text is appended after the command was created, so the parameter
                ' bound above must match a name that appears only in this appended text.
                cmd.CommandText += sbOracleQuery.ToString
            End If

            oReader = cmd.ExecuteReader

            ' Rows keep the order in which the database returns them. The query has no ORDER BY.
            While oReader.Read
                oModels.Add(CreateModelFromDataReader(oReader))
            End While

        Catch oException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAll") & oException.Message, oException)
        Finally
            If Not (oReader Is Nothing) Then
                If (oReader.IsClosed = False) Then
                    oReader.Close()
                    oReader.Dispose()
                End If
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return oModels
    End Function

    ''' <summary>
    ''' Forwards to the three-argument GetAll with Nothing for both search arguments.
    ''' </summary>
    Public Function GetAll(typeSearch As String, textSearch As String, loadAllChild As Boolean, ByVal idConvention As Long) As Commun.SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' An Id of 0 selects INSERT and any other Id selects UPDATE. The same instance that was passed
    ''' in is returned, with Id, creation and modification fields updated in place.
    ''' </summary>
    Public Function Save(ByVal model As ModelTemplate) As ModelTemplate Implements IModelTemplateDAL.Save
        Dim myModel As ModelTemplate = model
        Dim isTransactionStartedHere As Boolean
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        If Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            isTransactionStartedHere = True
            Session.BeginTransaction()
        End If

        Try
            ' Example: a new model with Id 0 runs SQL_INSERT. If the database generates 57,
            ' model.Id becomes 57 before the method returns.
            If (myModel.Id = 0) Then
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                Session.BindToTransaction(cmd)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "modeltitle", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.Title)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "idobject", Global.Oracle.DataAccess.Client.OracleDbType.Int64, myModel.IDObject)

                ' Must run before the Creele through ModifiePar parameters are added, because each
                ' AddParamToCommand call reads the property value at the moment it is made.
                myModel.ModifyDateCreeUserProperties()

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "Creele", Global.Oracle.DataAccess.Client.OracleDbType.Date, myModel.CreerLe)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "CreePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.CreerPar)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.Date, myModel.ModifieLe)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.ModifiePar)
                ' The enum is stored as its integer value, and CreateModelFromDataReader casts it
                ' back with CType.
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "TypeTemplate", Global.Oracle.DataAccess.Client.OracleDbType.Int64, CInt(myModel.TypeTemplate))
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "InContinuous", Global.Oracle.DataAccess.Client.OracleDbType.Byte, myModel.InContinuous)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "languageused", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.Language)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "usertftitle", Global.Oracle.DataAccess.Client.OracleDbType.Byte, myModel.UseRtfTitle)

                ' Output-only parameter that receives the ID from the RETURNING clause. It is read
                ' only after ExecuteNonQuery.
                Dim IdParam As New Global.Oracle.DataAccess.Client.OracleParameter(":Id", Global.Oracle.DataAccess.Client.OracleDbType.Int64)
                IdParam.Direction = Data.ParameterDirection.Output
                cmd.Parameters.Add(IdParam)
                cmd.ExecuteNonQuery()

                ' Goes through ToString and Int64.Parse to turn the provider's output value into a
                ' Long.
                myModel.Id = Int64.Parse(IdParam.Value.ToString)
            Else
                cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_UPDATE, DataSourceConnection)
                Session.BindToTransaction(cmd)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "modeltitle", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.Title)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "idobject", Global.Oracle.DataAccess.Client.OracleDbType.Int64, myModel.IDObject)

                ' Refreshes only the modification date and user. It is called before those two
                ' parameters are bound, for the same reason as on the insert path.
                myModel.ModifyDateModifUserProperties()

                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "Modifiele", Global.Oracle.DataAccess.Client.OracleDbType.Date, myModel.ModifieLe)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "ModifiePar", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.ModifiePar)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "TypeTemplate", Global.Oracle.DataAccess.Client.OracleDbType.Int64, CInt(myModel.TypeTemplate))
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "InContinuous", Global.Oracle.DataAccess.Client.OracleDbType.Byte, myModel.InContinuous)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "languageused", Global.Oracle.DataAccess.Client.OracleDbType.Varchar2, myModel.Language)
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "usertftitle", Global.Oracle.DataAccess.Client.OracleDbType.Byte, myModel.UseRtfTitle)
                ' Bound last to match the position of :id at the end of SQL_UPDATE.
                Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, myModel.Id)
                cmd.ExecuteNonQuery()
            End If
            ' Clears only the local reference. The caller's object, returned below as model, is
            ' unaffected.
            myModel = Nothing

            If (isTransactionStartedHere = True) Then
                Session.CommitTransaction()
            End If
        Catch oException As Exception
            ' When a transaction was started here, a failure in either the INSERT or the UPDATE
            ' path rolls it back before the wrapped exception is thrown.
            If (isTransactionStartedHere = True) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") & oException.Message, oException)
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return model
    End Function

    ''' <summary>
    ''' Returns templates whose TYPETEMPLATE is in the given list and whose object belongs to
    ''' idConvention. An empty list adds no type filter. A list of Nothing fails inside For Each and
    ''' surfaces as DALException.
    ''' </summary>
    Public Function GetAllByTypeTemplate(ByVal listTypeTemplate As List(Of Commun.Enums.TemplateTypeEnum), idConvention As Long) As Commun.SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAllByTypeTemplate

        Dim oModels As New Commun.SortableBindingList(Of ModelTemplate)
        Dim oReader As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        Dim sbOracleQuery As New System.Text.StringBuilder
        Dim strSQLQueryByTypeTemplateFilter As String = ""
        Dim _type As Commun.Enums.TemplateTypeEnum

        Try
            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
            Session.BindToTransaction(cmd)

            'Parcourir la liste des Types de templates à charger  afin d'ajouter un filtre par Types de templates
            For Each _type In listTypeTemplate
                ' The first type opens the IN list and each later type adds a comma. For example,
                ' enum values 2 and 5 produce " and CSP_MODEL_TEMPLATE.TYPETEMPLATE in(2,5)".
                If sbOracleQuery.Length = 0 Then
                    'obtenir la chane de filtre des types dans la requête SQL
                    strSQLQueryByTypeTemplateFilter = " and CSP_MODEL_TEMPLATE.TYPETEMPLATE in(" & CInt(_type).ToString
                    'Ajouter le 1er filtre.
                    sbOracleQuery.Append(strSQLQueryByTypeTemplateFilter)
                Else
                    ' Values are cast enum integers concatenated into the text, so no bind
                    ' parameter is used for them.
                    sbOracleQuery.Append("," & CInt(_type).ToString)
                End If
            Next

            ' The parenthesis is closed only when at least one type opened the IN list, which
            ' keeps the SQL valid for an empty list.
            If Not sbOracleQuery.Length = 0 Then
                'terminer la requéte filtre
                sbOracleQuery.Append(")")
            End If

            ' Ajout du filtre par convention
            sbOracleQuery.Append(" and OBJET.idconvention = :idconv")
            ' The convention filter is added on every call, even when idConvention is 0, so 0
            ' matches only objects whose idconvention is 0. The GetAll methods differ here: they
            ' skip the filter for values of 0 or less.
            Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "idconv", Global.Oracle.DataAccess.Client.OracleDbType.Int64, idConvention)

            If Not sbOracleQuery.Length = 0 Then
                cmd.CommandText += sbOracleQuery.ToString
            End If

            oReader = cmd.ExecuteReader

            While oReader.Read
                oModels.Add(CreateModelFromDataReader(oReader))
            End While

        Catch oException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByTypeTemplate'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllByTypeTemplate") & oException.Message, oException)
        Finally
            If Not (oReader Is Nothing) Then
                If (oReader.IsClosed = False) Then
                    oReader.Close()
                    oReader.Dispose()
                End If
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return oModels
    End Function

#End Region

    ''' <summary>
    ''' Counts rows by template ID alone, without the OBJET join. A template whose object is flagged
    ''' deleted therefore still counts as existing.
    ''' </summary>
    Public Function ModelExists(ByVal id As Long) As Boolean Implements IModelTemplateDAL.ModelExists
        Dim returnValue As Boolean
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing

        Dim SQL_SELECT_COUNT_LOCAL As String = "select count(*) FROM CSP_MODEL_TEMPLATE where CSP_MODEL_TEMPLATE.Id =" +
                                               " :id "

        Try

            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_SELECT_COUNT_LOCAL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, id)

            ' COUNT(*) always returns one row. CLng converts its scalar, and any count above zero
            ' gives True.
            returnValue = (CLng(cmd.ExecuteScalar) > 0)

        Catch oException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ModelExists'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ModelExists") & oException.Message, oException)
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' The argument is matched against IDOBJECT, not the template ID. The result is True when at
    ''' least one template refers to that object.
    ''' </summary>
    Public Function IsUsedInModelTemplate(ByVal ID As Long) As Boolean Implements IModelTemplateDAL.IsUsedInModelTemplate
        Dim _resultValue As Boolean
        Dim cmd As Global.Oracle.DataAccess.Client.OracleCommand = Nothing
        ' ROWNUM = 1, together with CommandBehavior.SingleRow below, stops the search after the
        ' first matching template.
        Dim SQL_SELECT_USED As String = "select IDOBJECT from CSP_MODEL_TEMPLATE" +
                                        " where CSP_MODEL_TEMPLATE.IDOBJECT = :Id" +
                                        " and ROWNUM = 1"

        Dim dr As Global.Oracle.DataAccess.Client.OracleDataReader = Nothing
        Try
            cmd = Commun.Oracle.OracleCommon.CreateOracleTextCommand(SQL_SELECT_USED, DataSourceConnection)
            Session.BindToTransaction(cmd)
            Commun.Oracle.OracleCommon.AddParamToCommand(cmd, "id", Global.Oracle.DataAccess.Client.OracleDbType.Int64, ID)

            dr = cmd.ExecuteReader(Data.CommandBehavior.SingleRow)
            If dr.Read Then
                _resultValue = True
            End If

            ' Returning from inside Try still runs the Finally block, so the reader and command
            ' are released before the value reaches the caller.
            Return _resultValue
        Catch oException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsUsedInModelTemplate'", oException)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "IsUsedInModelTemplate") & oException.Message, oException)
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed() Then
                dr.Close()
                dr.Dispose()
            End If

            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Function

#Region " Private methods "

    ''' <summary>
    ''' Reads by ordinal, so it depends on the exact column order of SQL_SELECT and of the query in
    ''' Get. Columns 0 to 2 are read without a null check and must not be NULL. Other NULL columns
    ''' leave the new model's defaults in place.
    ''' </summary>
    Private Function CreateModelFromDataReader(ByRef objReader As Global.Oracle.DataAccess.Client.OracleDataReader) As ModelTemplate
        Dim oModel As New ModelTemplate
        With objReader
            oModel.Id = .GetInt64(0)
            ' Text columns pass through BaseDAL.EncodeString before being stored on the model.
            oModel.Title = Commun.DAL.BaseDAL.EncodeString(.GetString(1))
            oModel.IDObject = .GetInt64(2)
            If (.IsDBNull(3) = False) Then oModel.CreerLe = .GetDateTime(3)
            If (.IsDBNull(4) = False) Then oModel.CreerPar = Commun.DAL.BaseDAL.EncodeString(.GetString(4))
            If (.IsDBNull(5) = False) Then oModel.ModifieLe = .GetDateTime(5)
            If (.IsDBNull(6) = False) Then oModel.ModifiePar = Commun.DAL.BaseDAL.EncodeString(.GetString(6))
            ' The stored integer is cast back to TemplateTypeEnum, the reverse of the CInt used in
            ' Save.
            If (.IsDBNull(7) = False) Then oModel.TypeTemplate = CType(.GetInt32(7), Commun.Enums.TemplateTypeEnum)
            ' The flag is stored as character data and turned into a Boolean by
            ' SetBooleanFromChar, after the same EncodeString pass used for text.
            If (.IsDBNull(8) = False) Then oModel.InContinuous = Commun.Oracle.OracleCommon.SetBooleanFromChar(Commun.DAL.BaseDAL.EncodeString(.GetString(8)))
            If (.IsDBNull(9) = False) Then oModel.Language = Commun.DAL.BaseDAL.EncodeString(.GetString(9))
            If (Not .IsDBNull(10)) Then oModel.UseRtfTitle = Commun.Oracle.OracleCommon.SetBooleanFromChar(Commun.DAL.BaseDAL.EncodeString(.GetString(10)))
            ' Column 11 is OBJET.TITRE from the join, not a CSP_MODEL_TEMPLATE column. It is why
            ' every row-mapped query must include the OBJET join.
            If (.IsDBNull(11) = False) Then oModel.ObjectTitle = Commun.DAL.BaseDAL.EncodeString(.GetString(11))
        End With

        Return oModel
    End Function

#End Region

End Class

End Namespace
