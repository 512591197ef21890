Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Classe servant àl'accès aux données concernant la classe ProfileData pour une source de données SQL-Server
''' </summary>
''' <remarks></remarks>
Public Class MssqlProfileProviderDAL
    Inherits GALMEZA.Weldarex.AlroTo.Commun.DAL.BaseDAL
    Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL

#Region "Declarations constantes"

    ''' <summary>
    ''' Le message envoyé lors d'une exception de type DALException
    ''' </summary>
    ''' <remarks></remarks>
    Private Const ERRORMESSAGE As String = _
    "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Column list shared with the inline SELECTs in GetProfile, GetListProfileBySharedFolderName
    ''' and IProfileProviderDAL_GetListeProfile. CreateProfileFromDataReader reads columns by
    ''' ordinal, from Id at 0 to CONNECTTOSYGEDSIMPLIFIED at 39. Adding, removing or reordering a
    ''' column here must therefore be mirrored in all four queries and in that mapping.
    ''' GetProfileInfo appends WHERE clauses directly to this text, so the text must not end with
    ''' its own WHERE or ORDER BY.
    ''' </summary>
    Private Const SQLFETCHPROFILE As String = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, DateDerniereActivite, CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED from PGDOC_Profile"
    ''' <summary>
    ''' Counts every row of PGDOC_Profile. GetNumberOfInactiveProfiles appends a WHERE clause when a
    ''' date is given, so the text must end without a filter.
    ''' </summary>
    Private Const SQLCOUNTPROFILE As String = "SELECT Count(*) from PGDOC_Profile"

#End Region

#Region "Déclaration Variables"

    ''' <summary>
    ''' La référence du logger pour cette classe
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

#Region "Propritétés"

    ''' <summary>
    ''' Casts the session's shared connection to SqlConnection for every command built in this
    ''' class. DirectCast throws InvalidCastException if the session holds another connection type,
    ''' so the class only works with a SQL Server session. The connection belongs to the Session:
    ''' nothing here opens, closes or disposes it.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region "Methodes"

#Region "IProfileProviderDAL"

    ''' <summary>
    ''' Supprime un enregistrement dans la base de données
    ''' </summary>
    ''' <param name="username">Nom d'utilisateur du profil à supprimer</param>
    ''' <remarks>Pourrait baisser le flag IsDeleted</remarks>
    Public Function DeleteProfile(ByVal username As String) As Integer Implements IProfileProviderDAL.DeleteProfile

        ' True only when this call opened the transaction itself, in which case it owns the commit
        ' or rollback. When a caller already has a transaction open, the delete joins it and
        ' leaves the outcome to that caller.
        Dim mustCleanupTransaction As Boolean

        ' The argument checks run before any transaction is begun, so a bad username throws
        ' without leaving an open transaction behind.
        If username Is Nothing Then
            Throw New ArgumentNullException("username")
        End If
        ' A 511-character name throws ArgumentException here, while a 510-character name passes.
        ' An empty string also passes and only deletes a row stored with an empty UserName.
        If username.Length > 510 Then
            Throw New ArgumentException("Le nom d'usager dépasse la limite de 510 caractères")
        End If

        'Check if the function scope hat to manage the transaction
        If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            ' Begins a transaction on the shared session. The flag set just above guarantees the
            ' matching commit in the Try or the rollback in the Catch.
            mustCleanupTransaction = True
            Session.BeginTransaction()
        End If

        Dim objCommand As SqlCommand = Nothing
        Dim RowsAffected As Integer = 0

        Try
            objCommand = New SqlCommand
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = Me.DataSourceConnection

            ' Enlists the command in the session's current transaction. SqlClient refuses to
            ' execute a command on a connection with a pending local transaction unless the
            ' command is bound to it.
            Session.BindToTransaction(objCommand)

            objCommand.CommandText = "DELETE PGDOC_Profile WHERE UserName = @UserName"

            MssqlCommun.AddParamToCommand(objCommand, "UserName", SqlDbType.VarChar, username)

            ' Returns the number of deleted rows. It is 0 when no profile has that UserName, which
            ' is not treated as an error, and more than 1 only if several rows share the name.
            RowsAffected = objCommand.ExecuteNonQuery()

            If mustCleanupTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only the transaction this call began. An outer transaction is left to its
            ' owner, who receives the DALException below and decides what to do.
            If mustCleanupTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfile'", ex)
            ' Logs the failure, then wraps it in a DALException. Its message is ERRORMESSAGE with
            ' the method name inserted, followed by the original message, and the original
            ' exception stays available as InnerException.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfile") & ex.Message, ex)
        Finally
            ' The command is disposed in Finally, so this runs on success and on failure; the
            ' session's connection is not touched.
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return RowsAffected

    End Function

    ''' <summary>
    ''' Mise a jour d'un enregistrement dans la base de données
    ''' </summary>
    ''' <param name="objProfile">Objet qu'on envoie àla base de données</param>
    ''' <remarks></remarks>
    Public Sub UpdateProfileData(ByVal objProfile As ProfileData, ByVal objProfileUserHistoUtils As GALMEZA.Weldarex.AlroTo.GED.ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.UpdateProfileData
        'Check if the function scope hat to manage the transaction
        Dim mustCleanupTransaction As Boolean
        ' Same ownership rule as DeleteProfile: a transaction is begun only if none is active. It
        ' is begun before the history step, so that when this call owns it, a failure in that step
        ' can roll it back.
        If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            mustCleanupTransaction = True
            Session.BeginTransaction()
        End If

        ' History validation runs when the ConserverHistoriqueDetaille setting is absent or empty,
        ' since VB's = Nothing comparison is true for both. It also runs when the setting is
        ' exactly "TRUE". Under VB's default binary string compare, a value such as "true" skips
        ' the step.
        If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                    OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            Try
            ' Obtains a profile DAL from Factory on this same Session and hands it to
            ' ValiderModificationsProfile, together with the modified profile and the two
            ' verification flags. The step runs before the UPDATE, so anything it reads through
            ' that DAL still shows the stored row rather than the new values.
            Dim objProfileProviderDal As IProfileProviderDAL = CType(Factory.GetDAL(session:=Session, dalType:="ProfileProvider"), IProfileProviderDAL)
            'Pas besoin de AutoCorrection car c'est seulement une alerte. Si l'usager acquiert tout de même la tache lors de la modif, il 
            'l,obtient ailleurs dans la structure qu'il doit acquerir; donc, le IMessagerie sert seulement a valider snr l,usager donné a 
            'acquis ou non une tache.
            objProfileUserHistoUtils.ValiderModificationsProfile(Session, objProfileProviderDal,
                objProfile,
                verificationSecuriteEtat,
                verificationSecuriteTache)
            Catch
                ' A failure in the history step rolls back an owned transaction and rethrows the
                ' original exception unchanged. Unlike an UPDATE failure below, it is neither
                ' logged here nor wrapped in a DALException, so callers can receive either kind.
                If mustCleanupTransaction Then
                    Session.RollbackTransaction()
                End If
                Throw
            End Try
        End If

        ' Valider Les Modifications
        Dim objCommand As SqlCommand = Nothing

        ' Binds every column from objProfile inside the With block, and each parameter name must
        ' match a placeholder in the UPDATE text. USERNAME, CREELE, CREEPAR and HiddenUser are
        ' absent from the SET list, so an update never changes them.
        Try
            With objProfile
                objCommand = New SqlCommand
                objCommand.CommandType = CommandType.Text
                objCommand.Connection = Me.DataSourceConnection

                Session.BindToTransaction(objCommand)

                objCommand.CommandText = "UPDATE PGDOC_Profile SET PRENOM=@pPRENOM, NOM=@pNOM, LANGAGE=@pLANGAGE, TELEPHONE=@pTELEPHONE, POSTE=@pPOSTE, DATEDERNIEREACTIVITE=@pDATEDERNIEREACTIVITE, DATEMODIFICATION=@ModifieLe, MODIFIEPAR=@ModifiePar, ISSYSTEMUSER=@IsSystemUser, ISEXPDEST=@IsExpDest, TASKSGRANTREAD=@tasksgrantread, TASKSGRANTADD=@tasksgrantadd, TASKSGRANTMODIFY=@tasksgrantmodify, TASKSGRANTDELETE=@tasksgrantdelete, STATEACTIVEGRANT=@stateactivegrant, STATESEMIACTIVEGRANT=@statesemiactivegrant, STATEINACTIVEGRANT=@stateinactivegrant, EXTRACTIONARCHIVING=@extractionarchiving, NOSYNCHROSECURGRP=@nosynchrosecurgrp, DEFAULTCONFIDENTIALITY=@DefaultConfidentiality,USERTYPE=@usertype, BRANCHELDAP=@brancheldap, SHAREDFOLDERNAME=@sharedfoldername, DOMAINPATHAD=@domainpathad, ADMINALLREPOSITORY=@adminallrepository, IMAP_SERVER=@imapserver, IMAP_PORT=@imapport, IMAP_SSLENABLED=@imapsslenabled, IMAP_USERNAME=@imapusername, IMAP_PASSWORD=@imappassword, IMAP_AUTHENTICATEMODE=@imapauthenticatemode, GMAILLINKENABLED=@gmaillinkenabled, GOOGLEDRIVELINKENABLED=@googledrivelinkenabled, GOOGLEACCOUNTUSERNAME=@googleaccountusername, GOOGLEACCOUNTPASSWORD=@googleaccountpassword, CONNECTTOSYGEDSIMPLIFIED=@connecttosygedsimplified WHERE USERNAME = @pUSERNAME "

                MssqlCommun.AddParamToCommand(objCommand, "pPRENOM", SqlDbType.VarChar, .Prenom)
                MssqlCommun.AddParamToCommand(objCommand, "pNOM", SqlDbType.VarChar, .Nom)
                MssqlCommun.AddParamToCommand(objCommand, "pLANGAGE", SqlDbType.VarChar, .Langage)
                MssqlCommun.AddParamToCommand(objCommand, "pTELEPHONE", SqlDbType.VarChar, .Telephone)
                MssqlCommun.AddParamToCommand(objCommand, "pPOSTE", SqlDbType.VarChar, .Poste)

                ' A DateDerniereActivite equal to the default Date (VB's Nothing for a value type,
                ' 01/01/0001) is stored as NULL. This also keeps it clear of the SQL Server
                ' datetime lower bound of 1753.
                If .DateDerniereActivite = Nothing Then
                    MssqlCommun.AddParamToCommand(objCommand, "pDATEDERNIEREACTIVITE", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "pDATEDERNIEREACTIVITE", SqlDbType.DateTime, .DateDerniereActivite)
                End If

                'Mise à jour des propriétés de modification
                .ModifyDateModifUserProperties()

                ' The call just above runs before ModifieLe and ModifiePar are read here, so
                ' whatever it sets on objProfile is what gets written. Moving that call below
                ' these lines would bind the earlier values.
                MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Each Boolean flag is written as a single character through GetCharFromBoolean.
                ' CreateProfileFromDataReader turns it back with SetBooleanFromChar, so the two
                ' helpers must stay paired.
                MssqlCommun.AddParamToCommand(objCommand, "IsSystemUser", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSystemUser))
                MssqlCommun.AddParamToCommand(objCommand, "IsExpDest", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsExpDest))
                MssqlCommun.AddParamToCommand(objCommand, "tasksgrantread", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantRead))
                MssqlCommun.AddParamToCommand(objCommand, "tasksgrantadd", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantAdd))
                MssqlCommun.AddParamToCommand(objCommand, "tasksgrantmodify", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantModify))
                MssqlCommun.AddParamToCommand(objCommand, "tasksgrantdelete", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantDelete))
                MssqlCommun.AddParamToCommand(objCommand, "stateactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateActiveGrant))
                MssqlCommun.AddParamToCommand(objCommand, "statesemiactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateSemiActiveGrant))
                MssqlCommun.AddParamToCommand(objCommand, "stateinactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateInactiveGrant))
                MssqlCommun.AddParamToCommand(objCommand, "extractionarchiving", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CanExtractionArchiving))
                MssqlCommun.AddParamToCommand(objCommand, "nosynchrosecurgrp", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.NoSynchroSecurGrp))

                ' Both 0 and -1 are stored as NULL, while any other number, for example 5, is
                ' stored as 5. Reading a NULL back leaves DefaultConfidentiality at whatever a new
                ' ProfileData holds, so a profile saved with 0 or -1 does not necessarily read
                ' back with that number.
                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    MssqlCommun.AddParamToCommand(objCommand, "DefaultConfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "DefaultConfidentiality", SqlDbType.BigInt, .DefaultConfidentiality)
                End If

                ' The UserType enum is stored as the text of its integer value, so a member with
                ' value 1 becomes "1". CountUserAdmin filters on USERTYPE = 1, and
                ' CreateProfileFromDataReader parses the text back with CInt.
                MssqlCommun.AddParamToCommand(objCommand, "usertype", SqlDbType.Char, CInt(.TypeOfUser).ToString)
                MssqlCommun.AddParamToCommand(objCommand, "brancheldap", SqlDbType.VarChar, .BrancheLDAP)
                MssqlCommun.AddParamToCommand(objCommand, "sharedfoldername", SqlDbType.VarChar, .SharedFolderName)
                ' A null or empty DomainPathAD becomes NULL. BrancheLDAP and SharedFolderName just
                ' above are passed as they are, without this empty-to-NULL conversion.
                If String.IsNullOrEmpty(.DomainPathAD) Then
                    MssqlCommun.AddParamToCommand(objCommand, "domainpathad", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "domainpathad", SqlDbType.VarChar, .DomainPathAD)
                End If

                MssqlCommun.AddParamToCommand(objCommand, "adminallrepository", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AdminAllRepository))

                ' The IMAP server, IMAP user name, IMAP password and the two Google account
                ' strings all follow the same rule. Null or empty is written as NULL; otherwise
                ' the text is bound with SqlDbType.Char.
                If String.IsNullOrEmpty(.IMAPServer) Then
                    MssqlCommun.AddParamToCommand(objCommand, "imapserver", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "imapserver", SqlDbType.Char, .IMAPServer)
                End If

                ' Port 0 is stored as NULL, so an unset port and a NULL column mean the same
                ' thing; a port such as 993 is stored as 993.
                If (.IMAPPort) = 0 Then
                    MssqlCommun.AddParamToCommand(objCommand, "imapport", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "imapport", SqlDbType.BigInt, (.IMAPPort))
                End If

                MssqlCommun.AddParamToCommand(objCommand, "imapsslenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IMAPSSLEnabled))

                If String.IsNullOrEmpty(.IMAPUserName) Then
                    MssqlCommun.AddParamToCommand(objCommand, "imapusername", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "imapusername", SqlDbType.Char, .IMAPUserName)
                End If

                If String.IsNullOrEmpty(.IMAPPassword) Then
                    MssqlCommun.AddParamToCommand(objCommand, "imappassword", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "imappassword", SqlDbType.Char, .IMAPPassword)
                End If

                ' IMAPAuthenticateMode has no NULL mapping, so whatever number it holds, including
                ' 0, is written as is.
                MssqlCommun.AddParamToCommand(objCommand, "imapauthenticatemode", SqlDbType.BigInt, (.IMAPAuthenticateMode))
                MssqlCommun.AddParamToCommand(objCommand, "gmaillinkenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGMailLinkEnabled))
                MssqlCommun.AddParamToCommand(objCommand, "googledrivelinkenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGoogleDriveLinkEnabled))

                If String.IsNullOrEmpty(.GoogleAccountUserName) Then
                    MssqlCommun.AddParamToCommand(objCommand, "googleaccountusername", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "googleaccountusername", SqlDbType.Char, .GoogleAccountUserName)
                End If

                If String.IsNullOrEmpty(.GoogleAccountPassword) Then
                    MssqlCommun.AddParamToCommand(objCommand, "googleaccountpassword", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(objCommand, "googleaccountpassword", SqlDbType.Char, .GoogleAccountPassword)
                End If

                MssqlCommun.AddParamToCommand(objCommand, "connecttosygedsimplified", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ConnectToAlroToSimplified))

                ' The WHERE key is the profile's UserName. The row count from ExecuteNonQuery is
                ' not inspected, so an update that matches no row completes and commits without
                ' any error.
                MssqlCommun.AddParamToCommand(objCommand, "pUSERNAME", SqlDbType.VarChar, .UserName)

                objCommand.ExecuteNonQuery()
            End With

            ' Commits only when this call began the transaction; otherwise the UPDATE stays
            ' pending until the caller commits or rolls back.
            If mustCleanupTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If mustCleanupTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileData'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateProfileData") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Insére un enregistrement dans la base de données
    ''' </summary>
    ''' <param name="newProfile">le nouvel enregistrement à insérer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertProfileData(ByVal newProfile As ProfileData, ByVal objProfileUserHistoUtils As GALMEZA.Weldarex.AlroTo.GED.ProfileUserHistoUtils, ByVal verificationSecuriteEtat As Boolean, ByVal verificationSecuriteTache As Boolean) As ProfileData Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.InsertProfileData
        ' The INSERT and SET @Id = SCOPE_IDENTITY() run as one batch. The output parameter
        ' therefore receives the identity produced by this INSERT in this scope, not one produced
        ' by triggers or other sessions. The column list and the VALUES list are positional: the
        ' nth column takes the nth placeholder.
        Dim commandToExecute As String = "INSERT INTO PGDOC_Profile (USERNAME, PRENOM, NOM, LANGAGE, TELEPHONE, POSTE, DATEDERNIEREACTIVITE, CREELE, CREEPAR, DATEMODIFICATION, MODIFIEPAR, HiddenUser, IsSystemUser, IsExpDest, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINAllREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED) VALUES (@pUSERNAME, @pPRENOM, @pNOM, @pLANGAGE, @pTELEPHONE, @pPOSTE, @pDATEDERNIEREACTIVITE, @Creele, @CreePar, @Modifiele, @ModifiePar, @HiddenUser, @IsSystemUser, @IsExpDest, @tasksgrantread, @tasksgrantadd, @tasksgrantmodify, @tasksgrantdelete, @stateactivegrant, @statesemiactivegrant, @stateinactivegrant, @extractionarchiving, @nosynchrosecurgrp, @DefaultConfidentiality, @usertype, @brancheldap, @sharedfoldername, @domainpathad, @adminallrepository, @imapserver, @imapport, @imapsslenabled, @imapusername, @imappassword, @imapauthenticatemode, @gmaillinkenabled, @googledrivelinkenabled, @googleaccountusername, @googleaccountpassword, @connecttosygedsimplified) SET @Id = SCOPE_IDENTITY()"

        'Check if the function scope hat to manage the transaction
        Dim mustCleanupTransaction As Boolean
        ' Transaction ownership works as in UpdateProfileData. A transaction is begun here only if
        ' none is active, and before the history step, so a failure there can roll it back.
        If Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            mustCleanupTransaction = True
            Session.BeginTransaction()
        End If

        ' Same configuration gate as UpdateProfileData: the history step runs when
        ' ConserverHistoriqueDetaille is missing, empty or exactly "TRUE".
        If System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing _
                    OrElse System.Configuration.ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then
            'ajout historique 
            'Pas besoin de AutoCorrection car seulement une alerte. Si l,usager est réeelemnt habilite, l,objet qui correspond aux droits d,usagers
            'Va le permettre ou non.
            Try
                ' CreationProfilUsager receives the Session, the profile and both verification
                ' flags before the row exists. At this point newProfile.ID has not yet been set
                ' from the database.
                objProfileUserHistoUtils.CreationProfilUsager(Session, newProfile, verificationSecuriteEtat, verificationSecuriteTache)
            Catch
                If mustCleanupTransaction Then
                    Session.RollbackTransaction()
                End If
                Throw
            End Try
        End If

        Dim cmd As SqlCommand = Nothing

        Try
            With newProfile
                cmd = New SqlCommand()
                cmd.CommandType = CommandType.Text
                cmd.Connection = Me.DataSourceConnection

                Session.BindToTransaction(cmd)

                cmd.CommandText = commandToExecute

                ' Parameters are bound from newProfile, and each name must match a placeholder in
                ' commandToExecute. Nullable columns follow the same NULL rules as
                ' UpdateProfileData: default date, confidentiality 0 or -1, port 0, and empty
                ' strings.
                MssqlCommun.AddParamToCommand(cmd, "pUSERNAME", SqlDbType.VarChar, .UserName)
                MssqlCommun.AddParamToCommand(cmd, "pPRENOM", SqlDbType.VarChar, .Prenom)
                MssqlCommun.AddParamToCommand(cmd, "pNOM", SqlDbType.VarChar, .Nom)
                MssqlCommun.AddParamToCommand(cmd, "pLANGAGE", SqlDbType.VarChar, .Langage)
                MssqlCommun.AddParamToCommand(cmd, "pTELEPHONE", SqlDbType.VarChar, .Telephone)
                MssqlCommun.AddParamToCommand(cmd, "pPOSTE", SqlDbType.VarChar, .Poste)

                If .DateDerniereActivite = Nothing Then
                    MssqlCommun.AddParamToCommand(cmd, "pDATEDERNIEREACTIVITE", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "pDATEDERNIEREACTIVITE", SqlDbType.DateTime, .DateDerniereActivite)
                End If

                'Mettre àjour les propriétés de création dans gedEntiteBase
                .ModifyDateCreeUserProperties()

                ' The call just above runs before CreerLe, CreerPar, ModifieLe and ModifiePar are
                ' read here, so whatever it sets on newProfile is what gets inserted.
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Every new profile is inserted with HiddenUser "0", so GetProfile with
                ' checkHiddenUser still finds it. UpdateProfileData never changes this column.
                MssqlCommun.AddParamToCommand(cmd, "HiddenUser", SqlDbType.Char, "0")
                MssqlCommun.AddParamToCommand(cmd, "IsSystemUser", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsSystemUser))
                MssqlCommun.AddParamToCommand(cmd, "IsExpDest", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsExpDest))
                MssqlCommun.AddParamToCommand(cmd, "tasksgrantread", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantRead))
                MssqlCommun.AddParamToCommand(cmd, "tasksgrantadd", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantAdd))
                MssqlCommun.AddParamToCommand(cmd, "tasksgrantmodify", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantModify))
                MssqlCommun.AddParamToCommand(cmd, "tasksgrantdelete", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsTasksGrantDelete))
                MssqlCommun.AddParamToCommand(cmd, "stateactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateActiveGrant))
                MssqlCommun.AddParamToCommand(cmd, "statesemiactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateSemiActiveGrant))
                MssqlCommun.AddParamToCommand(cmd, "stateinactivegrant", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsStateInactiveGrant))
                MssqlCommun.AddParamToCommand(cmd, "extractionarchiving", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.CanExtractionArchiving))
                MssqlCommun.AddParamToCommand(cmd, "nosynchrosecurgrp", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.NoSynchroSecurGrp))

                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    MssqlCommun.AddParamToCommand(cmd, "DefaultConfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "DefaultConfidentiality", SqlDbType.BigInt, .DefaultConfidentiality)
                End If

                MssqlCommun.AddParamToCommand(cmd, "usertype", SqlDbType.Char, CInt(.TypeOfUser).ToString)
                MssqlCommun.AddParamToCommand(cmd, "brancheldap", SqlDbType.VarChar, .BrancheLDAP)
                MssqlCommun.AddParamToCommand(cmd, "sharedfoldername", SqlDbType.VarChar, .SharedFolderName)
                If String.IsNullOrEmpty(.DomainPathAD) Then
                    MssqlCommun.AddParamToCommand(cmd, "domainpathad", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "domainpathad", SqlDbType.VarChar, .DomainPathAD)
                End If

                MssqlCommun.AddParamToCommand(cmd, "adminallrepository", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.AdminAllRepository))

                If String.IsNullOrEmpty(.IMAPServer) Then
                    MssqlCommun.AddParamToCommand(cmd, "imapserver", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "imapserver", SqlDbType.Char, .IMAPServer)
                End If

                If (.IMAPPort) = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "imapport", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "imapport", SqlDbType.BigInt, (.IMAPPort))
                End If

                MssqlCommun.AddParamToCommand(cmd, "imapsslenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IMAPSSLEnabled))

                If String.IsNullOrEmpty(.IMAPUserName) Then
                    MssqlCommun.AddParamToCommand(cmd, "imapusername", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "imapusername", SqlDbType.Char, .IMAPUserName)
                End If

                If String.IsNullOrEmpty(.IMAPPassword) Then
                    MssqlCommun.AddParamToCommand(cmd, "imappassword", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "imappassword", SqlDbType.Char, .IMAPPassword)
                End If

                MssqlCommun.AddParamToCommand(cmd, "imapauthenticatemode", SqlDbType.BigInt, (.IMAPAuthenticateMode))
                MssqlCommun.AddParamToCommand(cmd, "gmaillinkenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGMailLinkEnabled))
                MssqlCommun.AddParamToCommand(cmd, "googledrivelinkenabled", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsGoogleDriveLinkEnabled))

                If String.IsNullOrEmpty(.GoogleAccountUserName) Then
                    MssqlCommun.AddParamToCommand(cmd, "googleaccountusername", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "googleaccountusername", SqlDbType.Char, .GoogleAccountUserName)
                End If

                If String.IsNullOrEmpty(.GoogleAccountPassword) Then
                    MssqlCommun.AddParamToCommand(cmd, "googleaccountpassword", SqlDbType.Char, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "googleaccountpassword", SqlDbType.Char, .GoogleAccountPassword)
                End If

                MssqlCommun.AddParamToCommand(cmd, "connecttosygedsimplified", SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.ConnectToAlroToSimplified))

                ' Output parameter filled by SET @Id = SCOPE_IDENTITY(). It is created by hand and
                ' kept in idParam because its value has to be read back after execution.
                Dim idParam As New SqlParameter("@Id", SqlDbType.BigInt)
                idParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(idParam)

                cmd.ExecuteNonQuery()

                ' The generated identity is written onto the caller's object itself. If the
                ' enclosing transaction is later rolled back, this ID no longer refers to a stored
                ' row.
                newProfile.ID = CLng(idParam.Value)

            End With

            If mustCleanupTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If mustCleanupTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertProfileData'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertProfileData") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' Returns the same instance that was passed in, now carrying the database ID and the
        ' values bound above.
        Return newProfile
    End Function

    ''' <summary>
    ''' récupère un enregistrement 
    ''' </summary>
    ''' <param name="usernameToMatch"></param>
    ''' <param name="userInactiveSinceDate"></param>
    ''' <param name="pageIndex"></param>
    ''' <param name="pageSize"></param>
    ''' <param name="totalRecords"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProfileInfo(ByVal usernameToMatch As String, ByVal userInactiveSinceDate As Object, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As ProfileDataList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.GetProfileInfo

        ' Builds a filtered SELECT, reads every matching row, keeps only those on the requested
        ' page, and reports the full match count through totalRecords. Paging is done in memory
        ' rather than by the server, so the cost grows with the total number of matches.
        Dim returnValue As New ProfileDataList
        Dim objCommand As SqlCommand = Nothing
        Dim dbReader As SqlDataReader = Nothing
        ' Tracks whether WHERE has already been written, so the second filter is joined with AND.
        ' With both filters the text ends "WHERE Username LIKE @pUserName AND DateDerniereActivite
        ' <= @pDateDerniereActivite".
        Dim firstCriteria As Boolean = False

        ' VB.NET & SQL-Server does not help very much at paging data efficiently
        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        ' Joins the session's current transaction if there is one, but never starts or ends one.
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLFETCHPROFILE

        ' A non-null usernameToMatch is used as a LIKE pattern bound as VarChar(255), so the
        ' caller supplies any % or _ wildcards. For example, "jo%" matches every name starting
        ' with jo, while a pattern without wildcards matches only that exact name.
        If usernameToMatch IsNot Nothing Then
            If Not firstCriteria Then
                objCommand.CommandText &= " WHERE "
                firstCriteria = True
            Else
                objCommand.CommandText &= " AND "
            End If
            objCommand.CommandText &= " Username LIKE @pUserName "
            objCommand.Parameters.Add("pUsername", SqlDbType.VarChar, 255).Value = usernameToMatch
        End If

        ' A non-null userInactiveSinceDate keeps only profiles whose last activity is on or before
        ' that date. Rows with a NULL DateDerniereActivite never satisfy a <= comparison.
        If userInactiveSinceDate IsNot Nothing Then
            If Not firstCriteria Then
                objCommand.CommandText &= " WHERE "
                firstCriteria = True
            Else
                objCommand.CommandText &= " AND "
            End If
            objCommand.CommandText &= " DateDerniereActivite <= @pDateDerniereActivite "
            ' CDate runs outside the Try, so a value that cannot convert throws
            ' InvalidCastException straight to the caller. A default Date is bound as NULL, and
            ' since a comparison with NULL is never true, the query then returns no rows.
            If CDate(userInactiveSinceDate) = Nothing Then
                objCommand.Parameters.Add("@pDateDerniereActivite", SqlDbType.DateTime).Value = DBNull.Value
            Else
                objCommand.Parameters.Add("@pDateDerniereActivite", SqlDbType.DateTime).Value = CDate(userInactiveSinceDate)
            End If
        End If

        Try

            dbReader = objCommand.ExecuteReader

            Dim recordCounter As Integer = 0
            ' Pages are 1-based. pageIndex 3 with pageSize 10 gives 20 and 29, so zero-based rows
            ' 20 to 29 (the 21st to 30th) are kept. pageIndex 0 gives -10 and -1, which no counter
            ' value reaches, so that page is empty. The SELECT has no ORDER BY, so which rows land
            ' on a page follows the order in which SQL Server returns them.
            Dim maxRecordNbr As Integer = pageSize * (pageIndex - 1) 'first record number to fectch
            Dim minRecordNbr As Integer = maxRecordNbr + pageSize - 1 'last record number to fetch

            ' Every matching row is read, even after the page is full, because the loop also
            ' counts rows for totalRecords. Only rows inside the page go through
            ' CreateProfileFromDataReader.
            While dbReader.Read
                If recordCounter >= maxRecordNbr AndAlso recordCounter <= minRecordNbr Then
                    Dim profile As ProfileData
                    profile = CreateProfileFromDataReader(dbReader)
                    returnValue.Add(profile)

                End If

                recordCounter += 1
            End While

            ' totalRecords counts all matching rows, not just the page. It is assigned only after
            ' the read completes, so on an exception the caller's variable keeps its previous
            ' value.
            totalRecords = recordCounter

        Catch ex As Exception
            'journalise l´erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileInfo'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileInfo") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
            ' The reader is closed after the command is disposed. The Nothing check covers the
            ' case where ExecuteReader failed and dbReader was never assigned.
            If (Not dbReader Is Nothing) AndAlso Not dbReader.IsClosed Then dbReader.Close()
        End Try

        Return returnValue
    End Function

    Public Function GetNumberOfInactiveProfiles(ByVal userInactiveSinceDate As Object) As Integer Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.GetNumberOfInactiveProfiles
        ' Counts profiles whose last activity is on or before userInactiveSinceDate. With a null
        ' argument, the bare SQLCOUNTPROFILE runs and every profile is counted.
        Dim count As Integer = 0

        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = SQLCOUNTPROFILE

        If userInactiveSinceDate IsNot Nothing Then
            objCommand.CommandText &= " WHERE DateDerniereActivite <= @pDateDerniereActivite"
            ' A default Date binds NULL, so the comparison never holds and the count is 0. As in
            ' GetProfileInfo, the CDate conversion happens outside the Try, and an unconvertible
            ' value escapes unwrapped.
            If CDate(userInactiveSinceDate) = Nothing Then

                MssqlCommun.AddParamToCommand(objCommand, "pDateDerniereActivite", SqlDbType.DateTime, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(objCommand, "pDateDerniereActivite", SqlDbType.DateTime, CDate(userInactiveSinceDate))

            End If
        End If

        ' Count(*) always returns one row, so ExecuteScalar yields a number even when nothing
        ' matches, giving 0.
        Try
            'Exécute la commande et traite la valeur retournée
            count = CInt(objCommand.ExecuteScalar())

        Catch ex As Exception
            'Journalise l'erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNumberOfInactiveProfiles'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNumberOfInactiveProfiles") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Recupère un enregistrement de la base de données en fonction du UserName
    ''' </summary>
    ''' <param name="userName">Criteria</param>
    ''' <returns>Un objet de type ProfileData</returns>
    ''' <remarks></remarks>
    Public Function GetProfile(ByVal userName As String, ByVal checkHiddenUser As Boolean) As ProfileData Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.GetProfile
        ' Looks up a single profile by exact UserName. It either returns a filled ProfileData or
        ' throws, and never returns Nothing, because a missing row raises
        ' RecordInexistantException.
        Dim record As ProfileData = Nothing
        Dim objCommand As SqlCommand = Nothing
        Dim dbReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, DateDerniereActivite, CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED from PGDOC_Profile WHERE UserName = @pUserName "

        ' With checkHiddenUser, a row whose HiddenUser is '0' or NULL is found. Any other
        ' HiddenUser value makes the lookup behave as if the user did not exist.
        If checkHiddenUser = True Then
            objCommand.CommandText &= " and (HiddenUser is Null or HiddenUser = '0') "
        End If

        MssqlCommun.AddParamToCommand(objCommand, "pUserName", SqlDbType.VarChar, userName)

        Try
            ' SingleRow lets the provider stop after the first row. If several rows share the
            ' UserName, only the first one returned is mapped.
            dbReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)

            If dbReader.Read() = True Then
                record = CreateProfileFromDataReader(dbReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au UserName :" & userName)
            End If

        Catch resultsEx As RecordInexistantException
            ' RecordInexistantException is rethrown as is, neither logged nor wrapped. Callers can
            ' therefore tell the not-found case apart from data access failures, which become
            ' DALException below.
            Throw
        Catch ex As Exception
            'journalise l´erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfile'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfile") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
            If (Not dbReader Is Nothing) AndAlso Not dbReader.IsClosed Then dbReader.Close()
        End Try

        Return record

    End Function

    ''' <summary>
    ''' Returns every profile whose SharedFolderName equals the argument and whose
    ''' EXTRACTIONARCHIVING column equals 1. When none match, the result is an empty list rather
    ''' than an exception.
    ''' </summary>
    Public Function GetListProfileBySharedFolderName(ByVal sharedFolderName As String) As ProfileDataList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.GetListProfileBySharedFolderName
        Dim returnValue As New ProfileDataList
        Dim objCommand As SqlCommand = Nothing
        Dim dbReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, DateDerniereActivite, CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED from PGDOC_Profile WHERE SharedFolderName = @sharedFolderName and extractionarchiving = 1 "

        MssqlCommun.AddParamToCommand(objCommand, "sharedFolderName", SqlDbType.VarChar, sharedFolderName)

        Try
            dbReader = objCommand.ExecuteReader()

            While dbReader.Read() = True
                Dim profile As ProfileData
                profile = CreateProfileFromDataReader(dbReader)
                returnValue.Add(profile)
            End While

        Catch resultsEx As RecordInexistantException
            Throw
        Catch ex As Exception
            'journalise l´erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListProfileBySharedFolderName'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListProfileBySharedFolderName") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
            If (Not dbReader Is Nothing) AndAlso Not dbReader.IsClosed Then dbReader.Close()
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Counts rows whose USERTYPE is 1. Since both writers store CInt(TypeOfUser).ToString, this
    ''' counts profiles whose UserType enum value is 1, and gives 0 when there are none.
    ''' </summary>
    Public Function CountUserAdmin() As Integer Implements IProfileProviderDAL.CountUserAdmin
        Dim count As Integer = 0

        Dim objCommand As New SqlCommand()
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT Count(*) from PGDOC_Profile WHERE USERTYPE = 1"

        Try
            'Exécute la commande et traite la valeur retournée
            count = CInt(objCommand.ExecuteScalar())

        Catch ex As Exception
            'Journalise l'erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'CountUserAdmin'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "CountUserAdmin") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Maps the reader's current row to a new ProfileData by column ordinal, assuming the 40-column
    ''' order of SQLFETCHPROFILE. Each caller must have called Read and received True first. A NULL
    ''' column leaves the matching property at the value a new ProfileData starts with.
    ''' </summary>
    Private Function CreateProfileFromDataReader(ByRef objReader As SqlDataReader) As ProfileData

        Dim record As New ProfileData()
        With objReader
            ' Columns 0 to 4 (Id, UserName, Prenom, Nom, Langage) are read without a NULL check,
            ' so those columns must never be NULL. GetInt64 also requires Id to be bigint, because
            ' SqlDataReader does not convert between types.
            record.ID = .GetInt64(0)
            record.UserName = BaseDAL.EncodeString(.GetString(1))
            record.Prenom = BaseDAL.EncodeString(.GetString(2))
            record.Nom = BaseDAL.EncodeString(.GetString(3))
            record.Langage = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then
                record.Telephone = BaseDAL.EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                record.DateDerniereActivite = .GetDateTime(6)
            End If
            If Not .IsDBNull(7) Then
                record.CreerLe = .GetDateTime(7)
            End If
            If Not .IsDBNull(8) Then
                record.CreerPar = BaseDAL.EncodeString(.GetString(8))
            End If
            If Not .IsDBNull(9) Then
                record.ModifieLe = .GetDateTime(9)
            End If
            If Not .IsDBNull(10) Then
                record.ModifiePar = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not .IsDBNull(11) Then
                record.Poste = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not .IsDBNull(12) Then
                ' Flag columns are read as strings and turned back into Booleans by
                ' SetBooleanFromChar, the counterpart of the GetCharFromBoolean used on write. A
                ' NULL flag keeps the property's initial value.
                record.IsSystemUser = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(12)))
            End If
            If Not .IsDBNull(13) Then
                record.IsExpDest = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(13)))
            End If
            If Not .IsDBNull(14) Then
                record.IsTasksGrantRead = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(14)))
            End If
            If Not .IsDBNull(15) Then
                record.IsTasksGrantAdd = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(15)))
            End If
            If Not .IsDBNull(16) Then
                record.IsTasksGrantModify = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(16)))
            End If
            If Not .IsDBNull(17) Then
                record.IsTasksGrantDelete = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(17)))
            End If

            'Gestion des etat et des tasks
            If Not .IsDBNull(18) Then
                record.IsStateActiveGrant = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(18)))
            End If
            If Not .IsDBNull(19) Then
                record.IsStateSemiActiveGrant = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(19)))
            End If
            If Not .IsDBNull(20) Then
                record.IsStateInactiveGrant = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(20)))
            End If

            'Mise a jour gestion extraction / archivage
            If Not .IsDBNull(21) Then
                record.CanExtractionArchiving = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(21)))
            End If

            'Modif groupe de sécurité
            If Not .IsDBNull(22) Then
                record.NoSynchroSecurGrp = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(22)))
            End If

            If Not .IsDBNull(23) Then
                ' DEFAULTCONFIDENTIALITY, IMAP_PORT and IMAP_AUTHENTICATEMODE are read with
                ' GetInt64, so these columns must be bigint. A NULL in the first two is what the
                ' writers store for confidentiality 0 or -1 and for port 0.
                record.DefaultConfidentiality = .GetInt64(23)
            End If

            If Not .IsDBNull(24) Then
                ' The USERTYPE text is parsed with CInt and cast to Enums.UserType, so "1" becomes
                ' the member with value 1. CType does not check that the number is a defined
                ' member. Non-numeric text throws, and the calling method wraps that error in
                ' DALException.
                record.TypeOfUser = CType(CInt(BaseDAL.EncodeString(.GetString(24))), Enums.UserType)
            End If

            'Lecture de la branche AD
            If Not .IsDBNull(25) Then
                record.BrancheLDAP = BaseDAL.EncodeString(.GetString(25))
            End If

            If Not .IsDBNull(26) Then
                record.SharedFolderName = BaseDAL.EncodeString(.GetString(26))
            End If

            If Not .IsDBNull(27) Then
                record.DomainPathAD = BaseDAL.EncodeString(.GetString(27))
            End If

            If Not .IsDBNull(28) Then
                record.AdminAllRepository = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(28)))
            End If

            If Not .IsDBNull(29) Then
                record.IMAPServer = BaseDAL.EncodeString(.GetString(29))
            End If
            If Not .IsDBNull(30) Then
                record.IMAPPort = .GetInt64(30)
            End If
            If Not .IsDBNull(31) Then
                record.IMAPSSLEnabled = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(31)))
            End If
            If Not .IsDBNull(32) Then
                record.IMAPUserName = BaseDAL.EncodeString(.GetString(32))
            End If
            If Not .IsDBNull(33) Then
                record.IMAPPassword = BaseDAL.EncodeString(.GetString(33))
            End If
            If Not .IsDBNull(34) Then
                record.IMAPAuthenticateMode = .GetInt64(34)
            End If
            If Not .IsDBNull(35) Then
                record.IsGMailLinkEnabled = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(35)))
            End If
            If Not .IsDBNull(36) Then
                record.IsGoogleDriveLinkEnabled = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(36)))
            End If
            If Not .IsDBNull(37) Then
                record.GoogleAccountUserName = BaseDAL.EncodeString(.GetString(37))
            End If
            If Not .IsDBNull(38) Then
                record.GoogleAccountPassword = BaseDAL.EncodeString(.GetString(38))
            End If
            If Not .IsDBNull(39) Then
                record.ConnectToAlroToSimplified = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(39)))
            End If
        End With
        Return record
    End Function




    ''' <summary>
    ''' Returns every profile whose ADMINALLREPOSITORY column equals 1, reading each row through
    ''' CreateProfileFromDataReader; with no match the list is empty. Errors are logged and wrapped
    ''' under the name GetListProfileByConvention, which is the name to search for in logs.
    ''' </summary>
    Private Function IProfileProviderDAL_GetListeProfile() As ProfileDataList Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IProfileProviderDAL.GetListeProfile
        Dim returnValue As New ProfileDataList
        Dim objCommand As SqlCommand = Nothing
        Dim dbReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection

        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, DateDerniereActivite, CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED from PGDOC_Profile WHERE ADMINALLREPOSITORY = 1"

        Try
            dbReader = objCommand.ExecuteReader()

            While dbReader.Read() = True
                Dim profile As ProfileData
                profile = CreateProfileFromDataReader(dbReader)
                returnValue.Add(profile)
            End While

        Catch resultsEx As RecordInexistantException
            Throw
        Catch ex As Exception
            'journalise l´erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListProfileByConvention'", ex)
            'Sur apparition d´une exception, bubbler celle-ci dans une Exception de type DALException.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListProfileByConvention") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
            If (Not dbReader Is Nothing) AndAlso Not dbReader.IsClosed Then dbReader.Close()
        End Try

        Return returnValue
    End Function


#End Region

#End Region

End Class
