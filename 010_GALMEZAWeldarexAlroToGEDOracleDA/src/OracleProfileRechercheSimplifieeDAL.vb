' Reads and writes simplified search profiles, their search options, and their user or group
' assignments in Oracle tables. Every command runs on the inherited session's connection and is
' bound to that session's current transaction. Read methods build a text command, execute it, and
' map rows through the two private row-mapping helpers at the end. They close the reader and
' dispose the command in Finally blocks. Most write methods open a transaction only when the
' session has none, and commit or roll back only that one. Database failures are logged through
' the shared logger and rethrown as DALException, while a missing record on single-record lookups
' surfaces as RecordInexistantException.
Imports System.Runtime.InteropServices
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.Facades

Public Class OracleProfileRechercheSimplifieeDAL
    Inherits BaseDAL
    Implements IProfileRechercheSimplifieeDAL

#Region "Constants"
    ''' <summary>
    ''' Format string for wrapped errors: {0} receives the method name and the caller appends the
    ''' original exception's message. For example, String.Format(ERRORMESSAGE,
    ''' "GetAllOptionRecherche") &amp; ex.Message yields the fixed prefix with that name quoted,
    ''' followed by the provider's text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
#End Region

#Region "Champs privés"

    ''' <summary>
    ''' Selects every profile row with no filter or ordering. Column positions 0 to 6 are ID, TITRE,
    ''' DESCRIPTION, CREELE, CREEPAR, MODIFIELE and MODIFIEPAR.
    ''' CreateProfileRechercheSISFromDataReader reads by these positions, so this list and the
    ''' per-id, per-title, per-user and per-group queries must keep the same column order.
    ''' </summary>
    Private Const SQLFETCHPROFILERECHERCHESIMPLIFIEE As String = "SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                          "SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE," & _
                          " SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE"

    ''' <summary>
    ''' Shared, so one logger serves every instance of this DAL.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "constructeur"

    ''' <summary>
    ''' Nothing to initialise here; the connection and transaction used by each method come from the
    ''' inherited Session at call time.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Proprietes privees"

    ''' <summary>
    ''' Every command in this class is attached to this connection. Together with
    ''' Session.BindToTransaction, this makes all of them share the session's connection and
    ''' transaction state.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return Session.Connection
        End Get
    End Property

#End Region

#Region "methodes privees"

    ''' <summary>
    ''' Looks up one search option by exact name and maps it with
    ''' CreateOptionRechercheFromDataReader. If no row matches, it throws RecordInexistantException;
    ''' any other failure is logged and wrapped in DALException.
    ''' </summary>
    Public Function GetOptionRecherche(OptionRechercheName As String) As OptionRechercheData Implements IProfileRechercheSimplifieeDAL.GetOptionRecherche
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = OracleCommon.CreateOracleTextCommand("SELECT ID, OPTNAME FROM SIS_OPTRECHERCHE WHERE OPTNAME = :pOptionRechercheName", DataSourceConnection)
        Session.BindToTransaction(objCmd)
        OracleCommon.AddParamToCommand(objCmd, "pOptionRechercheName", OracleDbType.Varchar2, OptionRechercheName)

        Try
            ' SingleRow tells the provider only one row is wanted; if several options shared a
            ' name, only the first row returned would be mapped.
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                Return CreateOptionRechercheFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au OptionRechercheName :" & OptionRechercheName)
            End If

        Catch ex As RecordInexistantException
            ' Bare Throw keeps the original stack trace. This Catch must stay ahead of the general
            ' one, because the not-found exception is raised inside the Try and would otherwise be
            ' logged and wrapped as a DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOptionRechercheName'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetOptionRechercheName") & ex.Message, ex)
        Finally
            ' objReader stays Nothing when ExecuteReader throws, hence the check. The reader is
            ' closed before the command that produced it is disposed.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Returns the name of every search option, each passed through EncodeString. The order is
    ''' whatever the database returns, since the query has no ORDER BY.
    ''' </summary>
    Public Function GetAllOptionRecherche() As String() Implements IProfileRechercheSimplifieeDAL.GetAllOptionRecherche
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim profileRechercheOptionNames As New List(Of String)

        objCmd = OracleCommon.CreateOracleTextCommand("SELECT OPTNAME FROM SIS_OPTRECHERCHE", DataSourceConnection)
        Session.BindToTransaction(objCmd)

        Try
            objReader = objCmd.ExecuteReader()

            While (objReader.Read())
                profileRechercheOptionNames.Add(EncodeString(objReader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllOptionRecherche'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllOptionRecherche") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        ' When there are no rows, the result is an empty array rather than Nothing, so callers can
        ' loop over the result without a null check.
        If profileRechercheOptionNames.Count > 0 Then
            Return profileRechercheOptionNames.ToArray()
        Else
            Return New String() {}
        End If
    End Function

    ''' <summary>
    ''' Follows the link table from a profile to its options and returns their names. For example,
    ''' if profile 5 is linked to options 2 and 9, the result holds the names of options 2 and 9. An
    ''' unknown or unlinked id gives an empty array.
    ''' </summary>
    Public Function GetOptionsForProfileRecherche(IdProfileRecherche As Long) As String() Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetOptionsForProfileRecherche
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        Dim profileRechercheOptionNames As New List(Of String)
        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        ' BindByName makes the provider match parameters to :placeholders by name instead of by
        ' the order they were added; by default ODP.NET binds by position.
        objCmd.BindByName = True
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)

        objCmd.CommandText = "SELECT SIS_OPTRECHERCHE.OPTNAME FROM SIS_OPTRECHERCHE INNER JOIN SIS_OPTIONPROFILRECHERCHE" & _
                                " ON SIS_OPTRECHERCHE.ID = SIS_OPTIONPROFILRECHERCHE.IDOPTION INNER JOIN " & _
                                "SIS_PROFILRECHERCHE ON SIS_OPTIONPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID WHERE (SIS_PROFILRECHERCHE.ID = :pIdProfileRecherche)"

        OracleCommon.AddParamToCommand(objCmd, "pIdProfileRecherche", OracleDbType.Int64, IdProfileRecherche)

        Try
            objReader = objCmd.ExecuteReader()

            While (objReader.Read())
                profileRechercheOptionNames.Add(EncodeString(objReader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetOptionsForProfileRecherche'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetOptionsForProfileRecherche") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        If profileRechercheOptionNames.Count > 0 Then
            Return profileRechercheOptionNames.ToArray()
        Else
            Return New String() {}
        End If

    End Function


    ''' <summary>
    ''' Deletes the link row between one option and one profile. If no such link exists, the
    ''' statement affects zero rows and no error is raised.
    ''' </summary>
    Public Sub RemoveOptionsFromProfileRecherche(optionID As Long, profileRechercheID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.RemoveOptionsFromProfileRecherche
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        ' Opens a transaction only when none is active. Called alone, the method begins, commits,
        ' and on error rolls back its own transaction. Called inside a caller's transaction,
        ' shouldCommit stays False, so nothing is committed or rolled back here and the caller
        ' decides the outcome.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.BindByName = True
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)

            objCmd.CommandText = "DELETE SIS_OPTIONPROFILRECHERCHE WHERE  (SIS_OPTIONPROFILRECHERCHE.IDPROFILRECHERCHE" &
                                    " = :pIdOptionProfileRecherche AND SIS_OPTIONPROFILRECHERCHE.IDOPTION = :pIdOption)"

            ' The parameter named pIdOptionProfileRecherche receives the profile id and is
            ' compared with IDPROFILRECHERCHE; pIdOption carries the option id.
            OracleCommon.AddParamToCommand(objCmd, "pIdOptionProfileRecherche", OracleDbType.Int64, profileRechercheID)
            OracleCommon.AddParamToCommand(objCmd, "pIdOption", OracleDbType.Int64, optionID)
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only the transaction this method opened. An outer transaction is left
            ' intact for the caller, who receives the DALException.
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveOptionsFromProfileRecherche'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RemoveOptionsFromProfileRecherche") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one link row between an option and a profile, using the same transaction pattern as
    ''' RemoveOptionsFromProfileRecherche. The statement supplies NULL for ID, so this code does not
    ''' choose the key. No duplicate check is made before inserting.
    ''' </summary>
    Public Sub AddOptionsToProfileRecherche(optionID As Long, profileRechercheID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.AddOptionsToProfileRecherche
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If
        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            ' BindByName only needs to be set before ExecuteNonQuery, so its position after
            ' BindToTransaction is immaterial.
            objCmd.BindByName = True
            objCmd.CommandText = "INSERT INTO SIS_OPTIONPROFILRECHERCHE (ID, IDOPTION, IDPROFILRECHERCHE) VALUES (NULL, :pIdOption, :pIdProfileRecherche)"

            OracleCommon.AddParamToCommand(objCmd, "pIdOption", OracleDbType.Int64, optionID)
            OracleCommon.AddParamToCommand(objCmd, "pIdProfileRecherche", OracleDbType.Int64, profileRechercheID)
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddOptionsToProfileRecherche'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddOptionsToProfileRecherche") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    Public Sub CreateOptionRecherche(optionRechercheName As String) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.CreateOptionRecherche
    End Sub

    Public Function DeleteOptionRecherche(optionRechercheName As String) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.DeleteOptionRecherche
    End Function

    ''' <summary>
    ''' Inserts a new profile and stamps its creation and modification audit fields. It reads the
    ''' database-generated ID back through an output parameter and stores it in the passed object,
    ''' returning that same instance. Unlike the other write methods, it neither begins nor commits
    ''' a transaction; it only binds to the session's current one.
    ''' </summary>
    Public Function CreateProfileRechercheSIS(profile As ProfileRechercheSIS) As ProfileRechercheSIS Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.CreateProfileRechercheSIS

        Dim objCmd As OracleCommand = Nothing
        Dim profileId As OracleParameter
        ' An anonymous PL/SQL block is used so that RETURNING Id INTO :profileid can hand the new
        ' key back through a bound output parameter in the same round trip.
        Dim strSQL As String = " DECLARE profileid NUMBER(16); BEGIN insert into SIS_PROFILRECHERCHE (titre, description, creele, creepar, modifiele, modifiepar) values (:pTitre, :pDescription, :Creele, :CreePar, :Modifiele, :ModifiePar) returning Id into :profileid; END; "

        'NOTE: ID Oracle is generated in a before insert trigger

        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.BindByName = True
            objCmd.CommandText = strSQL
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)

            With profile
                OracleCommon.AddParamToCommand(objCmd, "pTitre", OracleDbType.Varchar2, .Titre)
                OracleCommon.AddParamToCommand(objCmd, "pDescription", OracleDbType.Varchar2, .Description)
                ' Refreshes the creation and modification stamps on the object. Their values are
                ' read when the four audit parameters below are added, so this call must come
                ' before them.
                profile.ModifyDateCreeUserProperties()
                OracleCommon.AddParamToCommand(objCmd, "Creele", OracleDbType.TimeStamp, profile.CreerLe)
                OracleCommon.AddParamToCommand(objCmd, "CreePar", OracleDbType.Varchar2, profile.CreerPar)
                OracleCommon.AddParamToCommand(objCmd, "Modifiele", OracleDbType.TimeStamp, profile.ModifieLe)
                OracleCommon.AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, profile.ModifiePar)
            End With

            ' The output parameter's name matches the :profileid placeholder, which BindByName
            ' relies on. Direction Output makes the provider fill Value after execution.
            profileId = New OracleParameter
            profileId.OracleDbType = OracleDbType.Int64
            profileId.Value = 34
            profileId.ParameterName = "profileid"
            profileId.Direction = ParameterDirection.Output
            objCmd.Parameters.Add(profileId)

            objCmd.ExecuteNonQuery()
            ' The provider's returned value is turned into text and parsed. For example, a
            ' generated key of 1234 becomes profile.ID = 1234.
            profile.ID = Int64.Parse(profileId.Value.ToString())
            Return profile
        Catch ex As Exception
            m_logger.Error("impossible de creer le profile de recherche simplifiée ", ex)
            ' Unlike the other methods, the wrapped exception carries only the original message,
            ' without the ERRORMESSAGE prefix.
            Throw New DALException(ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the title, description, and modification stamp of the row whose id equals
    ''' profile.ID, leaving the creation columns unchanged. An id with no row affects zero rows and
    ''' raises no error.
    ''' </summary>
    Public Sub UpdateProfileRechercheSIS(profile As ProfileRechercheSIS) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.UpdateProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.BindByName = True
            objCmd.CommandText = "UPDATE SIS_PROFILRECHERCHE SET titre=:pTitre, description=:pDescription, " &
                                    "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar WHERE id = :pID"

            With profile
                OracleCommon.AddParamToCommand(objCmd, "pTitre", OracleDbType.Varchar2, .Titre)
                OracleCommon.AddParamToCommand(objCmd, "pDescription", OracleDbType.Varchar2, .Description)
                ' Sets the modification date and user on the object before they are bound, so both
                ' the database row and the caller's object carry the new stamp.
                profile.ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(objCmd, "Modifiele", OracleDbType.TimeStamp, profile.ModifieLe)
                OracleCommon.AddParamToCommand(objCmd, "ModifiePar", OracleDbType.Varchar2, profile.ModifiePar)
                OracleCommon.AddParamToCommand(objCmd, "pID", OracleDbType.Int64, .ID)
            End With

            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateProfileRechercheSIS") & ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one profile row and returns True whenever no exception occurs, including when the id
    ''' matched nothing. This statement touches only SIS_PROFILRECHERCHE. It does not check
    ''' CanDeleteProfileRechercheSIS itself.
    ''' </summary>
    Public Function DeleteProfileRechercheSIS(profileID As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.DeleteProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing

        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try

            objCmd = OracleCommon.CreateOracleTextCommand("DELETE SIS_PROFILRECHERCHE WHERE Id = :pId", DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "pID", OracleDbType.Int64, profileID)
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfileRechercheSIS") & ex.Message, ex)
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reports whether a profile has no user or group assignments. A count of 3 gives False, and a
    ''' count of 0 gives True, which is also the result for an unknown id.
    ''' </summary>
    Public Function CanDeleteProfileRechercheSIS(profileID As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.CanDeleteProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim result As Boolean = True
        Try
            objCmd = OracleCommon.CreateOracleTextCommand("select count(*) as nbr from SIS_USAGERPROFILRECHERCHE where IDPROFILRECHERCHE = :profileID", DataSourceConnection)
            Session.BindToTransaction(objCmd)
            OracleCommon.AddParamToCommand(objCmd, "profileID", OracleDbType.Int64, profileID)
            ' ExecuteScalar returns the count as a boxed number; CType converts it to Integer
            ' before the comparison.
            If CType(objCmd.ExecuteScalar(), Integer) > 0 Then
                result = False
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteProfileRechercheSIS") & ex.Message, ex)

        Finally
            If (objCmd IsNot Nothing) Then
                objCmd.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps every profile row into a new list, which is returned empty, never Nothing, when the
    ''' table has no rows.
    ''' </summary>
    Public Function GetAllProfileRechercheSIS() As ProfileRechercheSISList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetAllProfileRechercheSIS
        Dim profileRechercheSIS As New ProfileRechercheSISList
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHPROFILERECHERCHESIMPLIFIEE, DataSourceConnection)
        Session.BindToTransaction(objCmd)
        Try
            objReader = objCmd.ExecuteReader()
            While objReader.Read()
                profileRechercheSIS.Add(CreateProfileRechercheSISFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllProfileRechercheSIS") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        Return profileRechercheSIS
    End Function

    ''' <summary>
    ''' Fetches one profile by id; an id with no row raises RecordInexistantException instead of
    ''' returning an empty profile.
    ''' </summary>
    Public Function GetProfileRechercheSIS(profileID As Long) As ProfileRechercheSIS Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = OracleCommon.CreateOracleTextCommand("SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                "SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE WHERE id = :pId", DataSourceConnection)
        Session.BindToTransaction(objCmd)
        OracleCommon.AddParamToCommand(objCmd, "pId", OracleDbType.Int64, profileID)

        Try
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                Return CreateProfileRechercheSISFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de recherche ID #" & profileID)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheSIS") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches a profile by exact title match. If several profiles shared a title, SingleRow means
    ''' only the first row returned is mapped. A title with no match raises
    ''' RecordInexistantException.
    ''' </summary>
    Public Function GetProfileRechercheSIS(titre As String) As ProfileRechercheSIS Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = OracleCommon.CreateOracleTextCommand("SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                "SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE WHERE titre = :titre", DataSourceConnection)
        Session.BindToTransaction(objCmd)
        OracleCommon.AddParamToCommand(objCmd, "titre", OracleDbType.Varchar2, titre)

        Try
            objReader = objCmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                Return CreateProfileRechercheSISFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au profile de recherche ID #" & titre)
            End If

        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheSIS'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheSIS") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds the profile assigned to a user by joining the assignment and user tables on USERNAME.
    ''' Each row read replaces the previous result, so with several assignments the last row read is
    ''' returned. With none, a freshly constructed ProfileRechercheSIS comes back instead of an
    ''' exception. BindByName is not set, and with a single parameter, positional binding gives the
    ''' same match.
    ''' </summary>
    Public Function GetProfileRechercheForUser(userName As String) As ProfileRechercheSIS Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetProfileRechercheForUser
        Dim profileRechercheSIS As New ProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)

        objCmd.CommandText = "SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                "SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE " & _
                "INNER JOIN SIS_USAGERPROFILRECHERCHE ON SIS_USAGERPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID " & _
                "INNER JOIN PGDOC_USAGER ON PGDOC_USAGER.ID = SIS_USAGERPROFILRECHERCHE.IDUSAGER WHERE (PGDOC_USAGER.USERNAME = :pUserName)"

        OracleCommon.AddParamToCommand(objCmd, "pUserName", OracleDbType.Varchar2, userName)

        Try
            objReader = objCmd.ExecuteReader()
            While objReader.Read()
                profileRechercheSIS = CreateProfileRechercheSISFromDataReader(objReader)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheForUser'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheForUser") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        Return profileRechercheSIS

    End Function

    ''' <summary>
    ''' Group counterpart of GetProfileRechercheForUser, matching PGDOC_GROUPE.NOM through IDGROUP.
    ''' It also returns the last row read, or a new empty ProfileRechercheSIS when the group has no
    ''' assignment.
    ''' </summary>
    Public Function GetProfileRechercheForGroup(groupName As String) As ProfileRechercheSIS Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.GetProfileRechercheForGroup
        Dim profileRechercheSIS As New ProfileRechercheSIS
        Dim objCmd As OracleCommand = Nothing
        Dim objReader As OracleDataReader = Nothing
        objCmd = New OracleCommand()
        objCmd.CommandType = CommandType.Text
        objCmd.Connection = DataSourceConnection
        Session.BindToTransaction(objCmd)

        objCmd.CommandText = "SELECT SIS_PROFILRECHERCHE.ID, SIS_PROFILRECHERCHE.TITRE, SIS_PROFILRECHERCHE.DESCRIPTION, " & _
                "SIS_PROFILRECHERCHE.CREELE, SIS_PROFILRECHERCHE.CREEPAR, SIS_PROFILRECHERCHE.MODIFIELE, SIS_PROFILRECHERCHE.MODIFIEPAR from SIS_PROFILRECHERCHE " & _
                "INNER JOIN SIS_USAGERPROFILRECHERCHE ON SIS_USAGERPROFILRECHERCHE.IDPROFILRECHERCHE = SIS_PROFILRECHERCHE.ID " & _
                "INNER JOIN PGDOC_GROUPE ON PGDOC_GROUPE.ID = SIS_USAGERPROFILRECHERCHE.IDGROUP WHERE (PGDOC_GROUPE.NOM = :pGroupName)"

        OracleCommon.AddParamToCommand(objCmd, "pGroupName", OracleDbType.Varchar2, groupName)

        Try
            objReader = objCmd.ExecuteReader()
            While objReader.Read()
                profileRechercheSIS = CreateProfileRechercheSISFromDataReader(objReader)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileRechercheForGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileRechercheForGroup") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
        Return profileRechercheSIS
    End Function

    ''' <summary>
    ''' Private yet implementing the interface, so it is reachable only through
    ''' IProfileRechercheSimplifieeDAL. It removes every assignment row for the user, whatever the
    ''' profile, under the same own-transaction-only-if-none pattern.
    ''' </summary>
    Private Sub DeleteProfileRechercheFromUser(usagerID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.DeleteProfileRechercheFromUser
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = OracleCommon.CreateOracleTextCommand("DELETE SIS_USAGERPROFILRECHERCHE WHERE  SIS_USAGERPROFILRECHERCHE.IDUSAGER = :pIdUsager", DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "pIdUsager", OracleDbType.Int64, usagerID)
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'RemoveUserFromRole'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RemoveUserFromRole") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes every assignment row for the group, whatever the profile. It is reachable only
    ''' through the interface and uses the same transaction pattern.
    ''' </summary>
    Private Sub DeleteProfileRechercheFromGroup(groupID As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.DeleteProfileRechercheFromGroup
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = OracleCommon.CreateOracleTextCommand("DELETE SIS_USAGERPROFILRECHERCHE WHERE  SIS_USAGERPROFILRECHERCHE.IDGROUP = :pIdGroup", DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "pIdGroup", OracleDbType.Int64, groupID)
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfileRechercheFromGroup'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfileRechercheFromGroup") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Passes 0 as the group, which AddProfileRechercheTo stores as NULL, so the new row belongs to
    ''' the user only.
    ''' </summary>
    Private Sub AddProfileRechercheToUser(usagerID As Long, IdProfileRecherche As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.AddProfileRechercheToUser
        AddProfileRechercheTo(usagerID, IdProfileRecherche, 0)
    End Sub

    ''' <summary>
    ''' For example, AddProfileRechercheToGroup(7, 3) calls AddProfileRechercheTo(0, 3, 7),
    ''' inserting IdUsager NULL, IdProfilRecherche 3 and idgroup 7.
    ''' </summary>
    Private Sub AddProfileRechercheToGroup(groupID As Long, IdProfileRecherche As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.AddProfileRechercheToGroup
        AddProfileRechercheTo(0, IdProfileRecherche, groupID)
    End Sub

    ''' <summary>
    ''' Inserts one assignment row, treating 0 as "absent" for the user and group ids and storing
    ''' NULL in that case. Passing both ids nonzero stores both, and passing both as 0 stores both
    ''' as NULL. Because 0 is the absent marker, a real id of 0 cannot be stored through this
    ''' method.
    ''' </summary>
    Private Sub AddProfileRechercheTo(usagerID As Long, IdProfilRecherche As Long, idGroup As Long) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileRechercheSimplifieeDAL.AddProfileRechercheTo
        Dim objCmd As OracleCommand = Nothing
        Dim shouldCommit As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            shouldCommit = True
            Session.BeginTransaction()
        End If

        Try
            objCmd = New OracleCommand()
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = DataSourceConnection
            Session.BindToTransaction(objCmd)
            objCmd.BindByName = True
            objCmd.CommandText = "INSERT INTO SIS_USAGERPROFILRECHERCHE (IdUsager, IdProfilRecherche, idgroup) VALUES (:pIdUsager, :pIdProfilRecherche, :idgroup)"
            ' DBNull.Value makes the provider send SQL NULL rather than the number 0.
            If usagerID = 0 Then
                OracleCommon.AddParamToCommand(objCmd, "pIdUsager", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCmd, "pIdUsager", OracleDbType.Int64, usagerID)
            End If
            OracleCommon.AddParamToCommand(objCmd, "pIdProfilRecherche", OracleDbType.Int64, IdProfilRecherche)
            If idGroup = 0 Then
                OracleCommon.AddParamToCommand(objCmd, "idgroup", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCmd, "idgroup", OracleDbType.Int64, idGroup)
            End If
            objCmd.ExecuteNonQuery()

            If (shouldCommit) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If (shouldCommit) Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la méthode 'AddProfileRechercheTo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "AddProfileRechercheTo") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then
                objCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps one row in the column order of SQLFETCHPROFILERECHERCHESIMPLIFIEE. ID at position 0 is
    ''' read without a null check. For the other columns, a NULL leaves the property at the value a
    ''' new ProfileRechercheSIS starts with. Text columns pass through EncodeString, and date
    ''' columns are copied as read.
    ''' </summary>
    Private Function CreateProfileRechercheSISFromDataReader(ByRef objReader As OracleDataReader) As ProfileRechercheSIS
        Dim profile As New ProfileRechercheSIS
        With objReader
            profile.ID = .GetInt64(0)
            If Not .IsDBNull(1) Then

                profile.Titre = EncodeString(.GetString(1))
            End If
            If Not .IsDBNull(2) Then

                profile.Description = EncodeString(.GetString(2))
            End If
            If Not .IsDBNull(3) Then
                profile.CreerLe = .GetDateTime(3)
            End If
            If Not .IsDBNull(4) Then
                profile.CreerPar = EncodeString(.GetString(4))
            End If
            If Not .IsDBNull(5) Then
                profile.ModifieLe = .GetDateTime(5)
            End If
            If Not .IsDBNull(6) Then
                profile.ModifiePar = EncodeString(.GetString(6))
            End If
        End With
        Return profile
    End Function

    ''' <summary>
    ''' Maps one option row, expecting ID at position 0 and OPTNAME at position 1 as selected by
    ''' GetOptionRecherche. A NULL name leaves OptionRchercheDataName at its initial value.
    ''' </summary>
    Private Function CreateOptionRechercheFromDataReader(ByRef objReader As OracleDataReader) As OptionRechercheData
        Dim optionRecherche As New OptionRechercheData
        With objReader
            optionRecherche.ID = .GetInt64(0)

            If Not .IsDBNull(1) Then

                optionRecherche.OptionRchercheDataName = EncodeString(.GetString(1))
            End If

        End With
        Return optionRecherche
    End Function

#End Region

End Class
