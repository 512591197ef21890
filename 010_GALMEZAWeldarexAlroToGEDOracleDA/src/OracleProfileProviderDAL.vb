Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle.OracleCommon
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports System.Data
Imports System.Configuration

''' <summary>
''' Oracle data access for the PGDOC_Profile table: it inserts, updates and deletes rows, reads one
''' profile or lists of them, pages results and counts rows, all on the connection and transaction
''' held by the inherited Session. Writing methods open a transaction only when the session has
''' none, and then commit or roll back only that one; when a caller already holds a transaction, the
''' caller decides the outcome. Every read maps rows through CreateProfileFromDataReader, so each
''' SELECT list here must keep the same 40 columns in the same order.
''' </summary>
Public Class OracleProfileProviderDAL : Inherits BaseDAL : Implements IProfileProviderDAL

    ''' <summary>
    ''' Format template for DALException messages. {0} receives the method name and the caught
    ''' exception's message is appended after the colon, for example "...execute the 'DeleteProfile'
    ''' command on the Oracle data source: " followed by the driver's text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "


    ''' <summary>
    ''' Base query for GetProfileInfo. It has no WHERE clause, so that method can append its own
    ''' filters. Its column order is the one CreateProfileFromDataReader reads by ordinal, from 0 =
    ''' Id through 39 = CONNECTTOSYGEDSIMPLIFIED.
    ''' </summary>
    Private Const SQLFETCHPROFILE As String = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, DateDerniereActivite, " & _
                                               "CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, " & _
                                               "ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, " & _
                                               "TASKSGRANTMODIFY, TASKSGRANTDELETE, " & _
                                               "STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, " & _
                                               "EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, " & _
                                               "USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, " & _
                                               "IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, " & _
                                               "GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, " & _
                                               "GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED " & _
                                               "from PGDOC_Profile"


    ''' <summary>
    ''' Base count for GetNumberOfInactiveProfiles; without the WHERE that method appends, it counts
    ''' every profile row.
    ''' </summary>
    Private Const SQLCOUNTPROFILE As String = "SELECT Count(*) from PGDOC_Profile"

    ''' <summary>
    ''' One logger shared by all instances; each method logs a failure before wrapping it in a
    ''' DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Rewrites every editable column of the row whose USERNAME equals objProfile.UserName;
    ''' USERNAME, Id and the creation columns are not changed. When detailed history is enabled,
    ''' ProfileUserHistoUtils validates the change first on the same session, so when this method
    ''' owns the transaction, a failure in either step rolls back the work of both.
    ''' </summary>
    Public Sub UpdateProfileData(objProfile As ProfileData, objProfileUserHistoUtils As ProfileUserHistoUtils, verificationSecuriteEtat As Boolean, verificationSecuriteTache As Boolean) Implements IProfileProviderDAL.UpdateProfileData
        Dim bLocalTransactionStarted As Boolean
        ' A local transaction is begun only when the session has none open. The flag records that
        ' ownership, so the commit and rollbacks below act only on a transaction this method
        ' began.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bLocalTransactionStarted = True
            Me.Session.BeginTransaction()

        End If

        ' The history step runs when the setting is missing, empty (VB string comparison treats
        ' Nothing and "" as equal) or exactly "TRUE". Under the default Option Compare Binary the
        ' comparison is case-sensitive, so "true" and "FALSE" both skip it.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse
            ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

            Try
                ' A second profile DAL is obtained from the factory on the same session and handed
                ' to the history helper, so whatever it does goes through the same connection and
                ' transaction.
                Dim verificationSecuriteEtatProfileBLL As IProfileProviderDAL = CType(Me.Factory.GetDAL(Me.Session, "ProfileProvider"), IProfileProviderDAL)
                objProfileUserHistoUtils.ValiderModificationsProfile(Me.Session, verificationSecuriteEtatProfileBLL, objProfile, verificationSecuriteEtat, verificationSecuriteTache)
            Catch
                ' A validation failure is rethrown unchanged, neither logged nor wrapped in
                ' DALException, after rolling back a transaction this method started; the UPDATE
                ' is then never attempted.
                If bLocalTransactionStarted Then
                    Me.Session.RollbackTransaction()
                End If
                Throw
            End Try

        End If

        ' Declared outside the Try so the Finally block can dispose it whatever happens inside.
        Dim command As OracleCommand = Nothing
        Try

            With objProfile
                command = New OracleCommand()

                command.CommandType = CommandType.Text
                command.Connection = Me.DataSourceConnection
                ' The command must be bound to the session's transaction before it runs, so the
                ' UPDATE joins the open transaction, whether it belongs to the caller or was begun
                ' above.
                Me.Session.BindToTransaction(command)
                ' BindByName makes ODP.NET match parameters to placeholders by name rather than by
                ' the order they are added. pUSERNAME is added last even though the SQL text lists
                ' the SET columns first.
                command.BindByName = True

                command.CommandText = "UPDATE PGDOC_Profile SET PRENOM=:pPRENOM, " & _
                                      "NOM=:pNOM, LANGAGE=:pLANGAGE, TELEPHONE=:pTELEPHONE, " & _
                                      "POSTE=:pPOSTE, " & _
                                      "DATEDERNIEREACTIVITE=:pDATEDERNIEREACTIVITE, " & _
                                      "DATEMODIFICATION=:ModifieLe, MODIFIEPAR=:ModifiePar, " & _
                                      "ISSYSTEMUSER=:IsSystemUser, ISEXPDEST=:IsExpDest, " & _
                                      "TASKSGRANTREAD=:tasksgrantread, TASKSGRANTADD=:tasksgrantadd, " & _
                                      "TASKSGRANTMODIFY=:tasksgrantmodify, TASKSGRANTDELETE=:tasksgrantdelete, " & _
                                      "STATEACTIVEGRANT=:stateactivegrant, STATESEMIACTIVEGRANT=:statesemiactivegrant, " & _
                                      "STATEINACTIVEGRANT=:stateinactivegrant, EXTRACTIONARCHIVING=:extractionarchiving, " & _
                                      "NOSYNCHROSECURGRP=:nosynchrosecurgrp, DEFAULTCONFIDENTIALITY=:DefaultConfidentiality, " & _
                                      "USERTYPE=:usertype, BRANCHELDAP=:brancheldap, SHAREDFOLDERNAME=:sharedfoldername, " & _
                                      "DOMAINPATHAD=:domainpathad, ADMINALLREPOSITORY=:adminallrepository, " & _
                                      "IMAP_SERVER=:imapserver, IMAP_PORT=:imapport, IMAP_SSLENABLED=:imapsslenabled, " & _
                                      "IMAP_USERNAME=:imapusername, IMAP_PASSWORD=:imappassword, IMAP_AUTHENTICATEMODE=:imapauthenticatemode, " & _
                                      "GMAILLINKENABLED=:gmaillinkenabled, GOOGLEDRIVELINKENABLED=:googledrivelinkenabled, " & _
                                      "GOOGLEACCOUNTUSERNAME=:googleaccountusername, GOOGLEACCOUNTPASSWORD=:googleaccountpassword, " & _
                                      "CONNECTTOSYGEDSIMPLIFIED=:connecttosygedsimplified " & _
                                      "WHERE USERNAME = :pUSERNAME"

                ' Unlike the optional fields further down, these five strings get no
                ' empty-to-DBNull conversion here, so an empty Telephone or Poste is passed
                ' through as given.
                AddParamToCommand(command, "pPRENOM", OracleDbType.Varchar2, .Prenom)
                AddParamToCommand(command, "pNOM", OracleDbType.Varchar2, .Nom)
                AddParamToCommand(command, "pLANGAGE", OracleDbType.Varchar2, .Langage)
                AddParamToCommand(command, "pTELEPHONE", OracleDbType.Varchar2, .Telephone)
                AddParamToCommand(command, "pPOSTE", OracleDbType.Varchar2, .Poste)

                ' A date equal to Nothing is written as SQL NULL. GetProfileInfo and
                ' GetNumberOfInactiveProfiles then leave such a row out of their date filters,
                ' because NULL never satisfies <=.
                If .DateDerniereActivite = Nothing Then
                    AddParamToCommand(command, "pDATEDERNIEREACTIVITE", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    AddParamToCommand(command, "pDATEDERNIEREACTIVITE", OracleDbType.TimeStamp, .DateDerniereActivite)
                End If

                ' Called before ModifieLe and ModifiePar are read on the next two lines, so
                ' whatever it sets on those properties is what reaches DATEMODIFICATION and
                ' MODIFIEPAR. Moved after the bindings, the previous values would be written.
                objProfile.ModifyDateModifUserProperties()
                AddParamToCommand(command, "Modifiele", OracleDbType.TimeStamp, objProfile.ModifieLe)
                AddParamToCommand(command, "ModifiePar", OracleDbType.Varchar2, objProfile.ModifiePar)
                ' Boolean flags go through GetCharFromBoolean into one-character columns, and
                ' CreateProfileFromDataReader turns them back with SetBooleanFromChar, so the two
                ' helpers must stay symmetric.
                AddParamToCommand(command, "IsSystemUser", OracleDbType.Char, GetCharFromBoolean(.IsSystemUser))
                AddParamToCommand(command, "IsExpDest", OracleDbType.Char, GetCharFromBoolean(.IsExpDest))
                AddParamToCommand(command, "tasksgrantread", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantRead))
                AddParamToCommand(command, "tasksgrantadd", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantAdd))
                AddParamToCommand(command, "tasksgrantmodify", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantModify))
                AddParamToCommand(command, "tasksgrantdelete", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantDelete))
                ' The three state grants are bound as Varchar2 rather than Char but carry the same
                ' one-character value from GetCharFromBoolean.
                AddParamToCommand(command, "stateactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateActiveGrant))
                AddParamToCommand(command, "statesemiactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateSemiActiveGrant))
                AddParamToCommand(command, "stateinactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateInactiveGrant))
                AddParamToCommand(command, "extractionarchiving", OracleDbType.Char, GetCharFromBoolean(.CanExtractionArchiving))
                AddParamToCommand(command, "nosynchrosecurgrp", OracleDbType.Char, GetCharFromBoolean(.NoSynchroSecurGrp))

                ' Both 0 and -1 mean "no default confidentiality" and are stored as NULL; a value
                ' of 3 is stored as 3. When NULL is read back, the property keeps ProfileData's
                ' default.
                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    AddParamToCommand(command, "DefaultConfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    AddParamToCommand(command, "DefaultConfidentiality", OracleDbType.Int64, .DefaultConfidentiality)
                End If

                ' The enum is stored as the text of its numeric value: a TypeOfUser whose
                ' underlying value is 1 becomes "1", the value CountUserAdmin counts with USERTYPE
                ' = 1.
                AddParamToCommand(command, "usertype", OracleDbType.Varchar2, CInt(.TypeOfUser).ToString())
                AddParamToCommand(command, "brancheldap", OracleDbType.Varchar2, .BrancheLDAP)
                AddParamToCommand(command, "sharedfoldername", OracleDbType.Varchar2, .SharedFolderName)

                ' An empty or Nothing optional string becomes NULL rather than an empty string.
                ' The same rule is repeated below for the IMAP server, user name and password and
                ' for the Google account fields.
                If String.IsNullOrEmpty(.DomainPathAD) Then
                    AddParamToCommand(command, "domainpathad", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "domainpathad", OracleDbType.Varchar2, .DomainPathAD)
                End If

                AddParamToCommand(command, "adminallrepository", OracleDbType.Char, GetCharFromBoolean(.AdminAllRepository))

                If String.IsNullOrEmpty(.IMAPServer) Then
                    AddParamToCommand(command, "imapserver", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapserver", OracleDbType.Varchar2, .IMAPServer)
                End If

                ' Port 0 means "not set" and is stored as NULL. A NULL read back by
                ' CreateProfileFromDataReader leaves IMAPPort at its default.
                If .IMAPPort = 0 Then
                    AddParamToCommand(command, "imapport", OracleDbType.Int64, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapport", OracleDbType.Int64, .IMAPPort)
                End If

                AddParamToCommand(command, "imapsslenabled", OracleDbType.Char, GetCharFromBoolean(.IMAPSSLEnabled))

                If String.IsNullOrEmpty(.IMAPUserName) Then
                    AddParamToCommand(command, "imapusername", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapusername", OracleDbType.Varchar2, .IMAPUserName)
                End If

                If String.IsNullOrEmpty(.IMAPPassword) Then
                    AddParamToCommand(command, "imappassword", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imappassword", OracleDbType.Varchar2, .IMAPPassword)
                End If

                ' Unlike the port, the authentication mode has no zero-to-NULL rule, so 0 is
                ' stored as 0.
                AddParamToCommand(command, "imapauthenticatemode", OracleDbType.Int64, .IMAPAuthenticateMode)

                AddParamToCommand(command, "gmaillinkenabled", OracleDbType.Char, GetCharFromBoolean(.IsGMailLinkEnabled))
                AddParamToCommand(command, "googledrivelinkenabled", OracleDbType.Char, GetCharFromBoolean(.IsGoogleDriveLinkEnabled))

                If String.IsNullOrEmpty(.GoogleAccountUserName) Then
                    AddParamToCommand(command, "googleaccountusername", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "googleaccountusername", OracleDbType.Varchar2, .GoogleAccountUserName)
                End If

                If String.IsNullOrEmpty(.GoogleAccountPassword) Then
                    AddParamToCommand(command, "googleaccountpassword", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "googleaccountpassword", OracleDbType.Varchar2, .GoogleAccountPassword)
                End If

                AddParamToCommand(command, "connecttosygedsimplified", OracleDbType.Char, GetCharFromBoolean(.ConnectToAlroToSimplified))

                ' The key comes from the same object, so the row changed is the one whose USERNAME
                ' equals objProfile.UserName, compared with Oracle's case-sensitive string
                ' equality.
                AddParamToCommand(command, "pUSERNAME", OracleDbType.Varchar2, .UserName)
                ' The affected-row count is not used, so an UPDATE that matches no row finishes
                ' without an error.
                command.ExecuteNonQuery()

            End With

            ' The commit happens only after ExecuteNonQuery succeeded, and only for a transaction
            ' begun here. With a caller-owned transaction nothing is committed yet.
            If bLocalTransactionStarted Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' Any failure while building or running the UPDATE, the commit included, rolls back a
            ' local transaction, is logged, and is rethrown as a DALException whose InnerException
            ' keeps the original error.
            If bLocalTransactionStarted Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateProfileData'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateProfileData") & ex.Message, ex)
        Finally
            ' command is still Nothing only if its constructor failed; the check keeps Finally
            ' from replacing that error with a NullReferenceException.
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a new profile row and returns the same object with ID set to the Id the inserted row
    ''' received. HiddenUser is always written as '0', so new profiles pass GetProfile's hidden-user
    ''' filter. The history step, transaction ownership and NULL rules follow the same pattern as
    ''' UpdateProfileData.
    ''' </summary>
    Public Function InsertProfileData(newProfile As ProfileData, objProfileUserHistoUtils As ProfileUserHistoUtils, verificationSecuriteEtat As Boolean, verificationSecuriteTache As Boolean) As ProfileData Implements IProfileProviderDAL.InsertProfileData
        ' The INSERT is wrapped in an anonymous PL/SQL block so that RETURNING Id INTO can hand
        ' the new Id back through the output bind :rProfileID within the same execution.
        Dim sqlCommand As String = " DECLARE usagerid NUMBER(16); BEGIN " &
                                " INSERT INTO PGDOC_Profile (USERNAME, PRENOM, NOM, LANGAGE, TELEPHONE, " &
                                "POSTE, DATEDERNIEREACTIVITE, CREELE, CREEPAR, DATEMODIFICATION, MODIFIEPAR, HiddenUser, IsSystemUser, " &
                                "IsExpDest, TASKSGRANTREAD, TASKSGRANTADD, TASKSGRANTMODIFY, " &
                                "TASKSGRANTDELETE, STATEACTIVEGRANT, STATESEMIACTIVEGRANT, " &
                                "STATEINACTIVEGRANT, EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, " &
                                "DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, " &
                                "GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, " &
                                "GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED) " &
                                "VALUES (:pUSERNAME, :pPRENOM, :pNOM, :pLANGAGE, :pTELEPHONE, :pPOSTE, " &
                                ":pDATEDERNIEREACTIVITE, :Creele, :CreePar, :Modifiele, :ModifiePar, :HiddenUser, :IsSystemUser, " &
                                ":IsExpDest, :tasksgrantread, :tasksgrantadd, :tasksgrantmodify, " &
                                ":tasksgrantdelete, :stateactivegrant, " &
                                ":statesemiactivegrant, :stateinactivegrant, :extractionarchiving, " &
                                ":nosynchrosecurgrp, :DefaultConfidentiality, :usertype, :brancheldap, :sharedfoldername, :domainpathad, " &
                                ":adminallrepository, :imapserver, :imapport, :imapsslenabled, " &
                                ":imapusername, :imappassword, :imapauthenticatemode, :gmaillinkenabled, :googledrivelinkenabled, " &
                                ":googleaccountusername, :googleaccountpassword, :connecttosygedsimplified) returning Id into :rProfileID; END; "

        Dim bLocalTransactionStarted As Boolean

        ' Same ownership rule as in UpdateProfileData: begin a local transaction only when the
        ' session has none, and commit or roll back only that one.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            bLocalTransactionStarted = True
            Me.Session.BeginTransaction()
        End If

        ' Same switch as in UpdateProfileData: a missing, empty or exactly "TRUE" setting enables
        ' CreationProfilUsager before the INSERT.
        If ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = Nothing OrElse
            ConfigurationManager.AppSettings("ConserverHistoriqueDetaille") = "TRUE" Then

            Try
                ' Runs before the row exists, on the same session. If it throws, a local
                ' transaction is rolled back and the exception propagates unwrapped, so no INSERT
                ' happens.
                objProfileUserHistoUtils.CreationProfilUsager(Me.Session, newProfile, verificationSecuriteEtat, verificationSecuriteTache)
            Catch
                If bLocalTransactionStarted Then
                    Me.Session.RollbackTransaction()
                End If
                Throw
            End Try
        End If

        Dim command As OracleCommand = Nothing
        Try
            With newProfile
                command = New OracleCommand()

                command.CommandType = System.Data.CommandType.Text
                command.Connection = Me.DataSourceConnection
                Me.Session.BindToTransaction(command)
                ' Binding by name matters here, because the output parameter rProfileID is added
                ' after all the input values and each placeholder is matched by its name.
                command.BindByName = True

                command.CommandText = sqlCommand

                AddParamToCommand(command, "pUSERNAME", OracleDbType.Varchar2, .UserName)
                AddParamToCommand(command, "pPRENOM", OracleDbType.Varchar2, .Prenom)
                AddParamToCommand(command, "pNOM", OracleDbType.Varchar2, .Nom)
                AddParamToCommand(command, "pLANGAGE", OracleDbType.Varchar2, .Langage)
                AddParamToCommand(command, "pTELEPHONE", OracleDbType.Varchar2, .Telephone)
                AddParamToCommand(command, "pPOSTE", OracleDbType.Varchar2, .Poste)

                If .DateDerniereActivite = Nothing Then
                    AddParamToCommand(command, "pDATEDERNIEREACTIVITE", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    AddParamToCommand(command, "pDATEDERNIEREACTIVITE", OracleDbType.TimeStamp, .DateDerniereActivite)
                End If

                ' Must precede the four bindings below, which read CreerLe, CreerPar, ModifieLe
                ' and ModifiePar from the profile after this call.
                newProfile.ModifyDateCreeUserProperties()
                AddParamToCommand(command, "Creele", OracleDbType.TimeStamp, newProfile.CreerLe)
                AddParamToCommand(command, "CreePar", OracleDbType.Varchar2, newProfile.CreerPar)
                AddParamToCommand(command, "Modifiele", OracleDbType.TimeStamp, newProfile.ModifieLe)
                AddParamToCommand(command, "ModifiePar", OracleDbType.Varchar2, newProfile.ModifiePar)
                ' The fixed '0' marks the profile as visible; GetProfile with checkHiddenUser
                ' accepts only NULL or '0'.
                AddParamToCommand(command, "HiddenUser", OracleDbType.Char, "0")
                AddParamToCommand(command, "IsSystemUser", OracleDbType.Char, GetCharFromBoolean(.IsSystemUser))
                AddParamToCommand(command, "IsExpDest", OracleDbType.Char, GetCharFromBoolean(.IsExpDest))
                AddParamToCommand(command, "tasksgrantread", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantRead))
                AddParamToCommand(command, "tasksgrantadd", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantAdd))
                AddParamToCommand(command, "tasksgrantmodify", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantModify))
                AddParamToCommand(command, "tasksgrantdelete", OracleDbType.Char, GetCharFromBoolean(.IsTasksGrantDelete))
                AddParamToCommand(command, "stateactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateActiveGrant))
                AddParamToCommand(command, "statesemiactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateSemiActiveGrant))
                AddParamToCommand(command, "stateinactivegrant", OracleDbType.Varchar2, GetCharFromBoolean(.IsStateInactiveGrant))
                AddParamToCommand(command, "extractionarchiving", OracleDbType.Varchar2, GetCharFromBoolean(.CanExtractionArchiving))
                AddParamToCommand(command, "nosynchrosecurgrp", OracleDbType.Char, GetCharFromBoolean(.NoSynchroSecurGrp))

                If .DefaultConfidentiality = 0 OrElse .DefaultConfidentiality = -1 Then
                    AddParamToCommand(command, "DefaultConfidentiality", OracleDbType.Int64, DBNull.Value)
                Else
                    AddParamToCommand(command, "DefaultConfidentiality", OracleDbType.Int64, .DefaultConfidentiality)
                End If

                AddParamToCommand(command, "usertype", OracleDbType.Varchar2, CInt(.TypeOfUser).ToString())
                AddParamToCommand(command, "brancheldap", OracleDbType.Varchar2, .BrancheLDAP)
                AddParamToCommand(command, "sharedfoldername", OracleDbType.Varchar2, .SharedFolderName)

                If String.IsNullOrEmpty(.DomainPathAD) Then
                    AddParamToCommand(command, "domainpathad", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "domainpathad", OracleDbType.Varchar2, .DomainPathAD)
                End If

                AddParamToCommand(command, "adminallrepository", OracleDbType.Char, GetCharFromBoolean(.AdminAllRepository))

                If String.IsNullOrEmpty(.IMAPServer) Then
                    AddParamToCommand(command, "imapserver", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapserver", OracleDbType.Varchar2, .IMAPServer)
                End If

                If .IMAPPort = 0 Then
                    AddParamToCommand(command, "imapport", OracleDbType.Int64, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapport", OracleDbType.Int64, .IMAPPort)
                End If

                AddParamToCommand(command, "imapsslenabled", OracleDbType.Char, GetCharFromBoolean(.IMAPSSLEnabled))

                If String.IsNullOrEmpty(.IMAPUserName) Then
                    AddParamToCommand(command, "imapusername", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imapusername", OracleDbType.Varchar2, .IMAPUserName)
                End If

                If String.IsNullOrEmpty(.IMAPPassword) Then
                    AddParamToCommand(command, "imappassword", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "imappassword", OracleDbType.Varchar2, .IMAPPassword)
                End If

                AddParamToCommand(command, "imapauthenticatemode", OracleDbType.Int64, .IMAPAuthenticateMode)

                AddParamToCommand(command, "gmaillinkenabled", OracleDbType.Char, GetCharFromBoolean(.IsGMailLinkEnabled))
                AddParamToCommand(command, "googledrivelinkenabled", OracleDbType.Char, GetCharFromBoolean(.IsGoogleDriveLinkEnabled))

                If String.IsNullOrEmpty(.GoogleAccountUserName) Then
                    AddParamToCommand(command, "googleaccountusername", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "googleaccountusername", OracleDbType.Varchar2, .GoogleAccountUserName)
                End If

                If String.IsNullOrEmpty(.GoogleAccountPassword) Then
                    AddParamToCommand(command, "googleaccountpassword", OracleDbType.Varchar2, DBNull.Value)
                Else
                    AddParamToCommand(command, "googleaccountpassword", OracleDbType.Varchar2, .GoogleAccountPassword)
                End If

                AddParamToCommand(command, "connecttosygedsimplified", OracleDbType.Char, GetCharFromBoolean(.ConnectToAlroToSimplified))

                ' Récupérer l'ID inséré
                Dim oParam As OracleParameter
                ' Output parameter that receives the Id from RETURNING ... INTO. Int64 matches the
                ' 64-bit ID that CreateProfileFromDataReader reads with GetInt64.
                oParam = New OracleParameter()
                oParam.OracleDbType = OracleDbType.Int64
                oParam.ParameterName = "rProfileID"
                oParam.Direction = ParameterDirection.Output
                command.Parameters.Add(oParam)

                ' One execution runs the whole PL/SQL block, so the INSERT and the Id assignment
                ' to the output bind happen in a single round trip.
                command.ExecuteNonQuery()

                ' The returned value is parsed from its text form. Parse throws when no usable
                ' number came back, and the Catch below turns that into a rollback and a
                ' DALException.
                newProfile.ID = Int64.Parse(oParam.Value.ToString())
            End With

            If bLocalTransactionStarted Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If bLocalTransactionStarted Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertProfileData'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertProfileData") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        ' Returns the same instance that was passed in, now with ID filled, so the caller's own
        ' reference already shows the new Id.
        Return newProfile
    End Function

    ''' <summary>
    ''' Fonction utilisée pour effectuer la requête pour recuperer la información d'un usager dans la table Profile
    ''' </summary>
    ''' <param name="usernameToMatch">Le nom d'utilisateur (recherche exacte ou Like)</param>
    ''' <param name="userInactiveSinceDate">La date d'inactivité</param>
    ''' <returns>Liste de ProfileData</returns>
    Public Function GetProfileInfo(usernameToMatch As String, userInactiveSinceDate As Object, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As ProfileDataList Implements IProfileProviderDAL.GetProfileInfo
        ' Builds the filter text at run time, reads the whole filtered result, keeps only the rows
        ' of the requested page and counts every row to fill totalRecords. Paging happens in this
        ' loop, so every matching row is still fetched from Oracle.
        Dim obj As New ProfileDataList()
        Dim command As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        ' The flag becomes True once the WHERE keyword has been written, so later filters are
        ' joined with AND. With both filters the text ends "... WHERE Username LIKE :pUserName AND
        ' DateDerniereActivite <= :pDateDerniereActivite".
        Dim isFirstCondition = False

        command = New OracleCommand()
        command.CommandType = CommandType.Text
        command.Connection = Me.DataSourceConnection
        ' BindByName is not set, so ODP.NET binds these parameters by position. The Add calls
        ' below run in the same order as their placeholders are appended, and that order must be
        ' kept if filters are added or reordered.
        Me.Session.BindToTransaction(command)

        command.CommandText = SQLFETCHPROFILE

        ' Nothing skips this filter; any other value is applied with LIKE. The caller supplies %
        ' or _ wildcards for a partial match, and text without wildcards matches exactly. An empty
        ' string is NULL to Oracle and matches no row.
        If usernameToMatch IsNot Nothing Then
            If Not isFirstCondition Then
                command.CommandText += " WHERE "
                isFirstCondition = True
            Else
                command.CommandText += " AND "
            End If

            command.CommandText += " Username LIKE :pUserName "
            ' Declared as Varchar2 with a size of 255.
            command.Parameters.Add("pUsername", OracleDbType.Varchar2, 255).Value = usernameToMatch
        End If

        ' Passed as Object so that Nothing can mean "no date filter". Otherwise CDate converts it,
        ' and a value that is not a date raises InvalidCastException here, before the Try, so that
        ' error is neither logged nor wrapped.
        If userInactiveSinceDate IsNot Nothing Then
            If Not isFirstCondition Then
                command.CommandText += " WHERE "
                isFirstCondition = True
            Else
                command.CommandText += " AND "
            End If

            ' Rows whose DateDerniereActivite is NULL never satisfy <=, so they are left out.
            command.CommandText += " DateDerniereActivite <= :pDateDerniereActivite "
            command.Parameters.Add(":pDateDerniereActivite", OracleDbType.Date).Value = CDate(userInactiveSinceDate)
        End If

        Try

            reader = command.ExecuteReader()

            Dim nbRecords As Integer = 0
            ' pageIndex is 1-based. With pageIndex = 2 and pageSize = 10, beginning = 10 and
            ' ending = 19, so the rows at zero-based positions 10 to 19 (the 11th to 20th) are
            ' kept. With pageIndex = 1 the first pageSize rows are kept.
            Dim beginning As Integer = pageSize * (pageIndex - 1)
            Dim ending As Integer = beginning + pageSize - 1

            ' The loop reads to the end even after the page is full, because nbRecords must count
            ' every matching row to give totalRecords.
            While reader.Read()
                If nbRecords >= beginning AndAlso nbRecords <= ending Then
                    Dim objProfile As ProfileData = CreateProfileFromDataReader(reader)
                    obj.Add(objProfile)
                End If

                nbRecords += 1
            End While

            ' Set only when the read succeeds; if an exception is thrown, totalRecords keeps the
            ' value the caller passed in.
            totalRecords = nbRecords
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfileInfo'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfileInfo") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed before the command is disposed; a reader that is
            ' already closed is left as it is.
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        ' The list is empty when no row matches or when the page starts beyond the last row.
        Return obj
    End Function

    ''' <summary>
    ''' Fonction utilisée pour effectuer la requête pour recuperer le nombre de profils inactifs
    ''' </summary>
    ''' <param name="userInactiveSinceDate">La date d'inactivité</param>
    ''' <returns>Nombre de profils inactifs</returns>
    Public Function GetNumberOfInactiveProfiles(userInactiveSinceDate As Object) As Integer Implements IProfileProviderDAL.GetNumberOfInactiveProfiles
        ' Counts profiles whose last activity is on or before the given date, or all profiles when
        ' the argument is Nothing. The filtered form never counts rows whose activity date is
        ' NULL.
        Dim command As New OracleCommand()
        Dim countResult As Integer = 0 'Le résultat du compte

        command.CommandType = CommandType.Text
        command.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(command)
        command.CommandText = SQLCOUNTPROFILE

        If userInactiveSinceDate IsNot Nothing Then
            command.CommandText += " WHERE DateDerniereActivite <= :pDateDerniereActivite"
            ' CDate runs here, outside the Try, so an argument that is not a date throws
            ' InvalidCastException directly instead of a DALException.
            AddParamToCommand(command, "pDateDerniereActivite", OracleDbType.Date, CDate(userInactiveSinceDate))
        End If

        Try
            ' ExecuteScalar returns the COUNT as a boxed number, and CInt converts it to the
            ' Integer result.
            countResult = CInt(command.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetNumberOfInactiveProfiles'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetNumberOfInactiveProfiles") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return countResult
    End Function

    ''' <summary>
    ''' Deletes the profile row with this exact user name and returns how many rows were removed.
    ''' The result is 0 when no row matched, so a missing user shows up as 0 rather than as an
    ''' exception. The argument checks run before any transaction is begun.
    ''' </summary>
    Public Function DeleteProfile(username As String) As Integer Implements IProfileProviderDAL.DeleteProfile
        If username Is Nothing Then
            Throw New ArgumentNullException("username")
        End If

        ' 510 characters is the longest name accepted. A 511-character name fails here with
        ' ArgumentException before the database is touched.
        If username.Length > 510 Then
            Throw New ArgumentException("Le nom d'usager dépasse la limite de 510 caractères")
        End If

        Dim blnLocalTransactionStarted As Boolean
        Dim command As OracleCommand = Nothing
        Dim nbRows As Integer = 0

        ' Same ownership rule as the other writers: a local transaction only when none is open,
        ' and commit or roll back only that one.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            blnLocalTransactionStarted = True
            Me.Session.BeginTransaction()
        End If

        Try
            command = New OracleCommand()

            command.CommandType = CommandType.Text
            command.BindByName = True
            command.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(command)

            command.CommandText = "DELETE PGDOC_Profile WHERE UserName = :UserName"
            AddParamToCommand(command, "UserName", OracleDbType.Varchar2, username)

            ' The affected-row count is kept for the return value; the commit follows only when
            ' this method began the transaction.
            nbRows = command.ExecuteNonQuery()

            If blnLocalTransactionStarted Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' On any failure, a local transaction is undone and the error is logged and wrapped in
            ' DALException; no row count is returned in that case.
            If blnLocalTransactionStarted Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteProfile'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteProfile") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return nbRows
    End Function

    ''' <summary>
    ''' Returns the one profile whose UserName equals userName exactly, or throws
    ''' RecordInexistantException when there is none. When checkHiddenUser is True, a profile whose
    ''' HiddenUser holds anything other than NULL or '0' is treated as missing.
    ''' </summary>
    Public Function GetProfile(userName As String, checkHiddenUser As Boolean) As ProfileData Implements IProfileProviderDAL.GetProfile
        Dim returnProfile As ProfileData = Nothing
        Dim sqlSelectComm As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        sqlSelectComm = New OracleCommand
        sqlSelectComm.CommandType = System.Data.CommandType.Text
        sqlSelectComm.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(sqlSelectComm)

        sqlSelectComm.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, " & _
                                    "DateDerniereActivite, " & _
                                    "CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, " & _
                                    "ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, " & _
                                    "TASKSGRANTMODIFY, TASKSGRANTDELETE, " & _
                                    "STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, " & _
                                    "EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, " & _
                                    "USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, " & _
                                    "IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, " & _
                                    "GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, " & _
                                    "GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED " & _
                                    "from PGDOC_Profile " & _
                                    "WHERE UserName = :pUserName"

        If checkHiddenUser Then
            ' Appended after the WHERE text, so it narrows the user-name match; a NULL HiddenUser
            ' counts as visible.
            sqlSelectComm.CommandText += " and (HiddenUser is Null or HiddenUser = '0') "
        End If

        ' Called through the module name here; it is the same helper the other methods call
        ' unqualified through the Imports.
        OracleCommon.AddParamToCommand(sqlSelectComm, "pUserName", OracleDbType.Varchar2, userName)

        Try
            ' SingleRow tells the provider that only one row is wanted; any further row with the
            ' same user name is ignored.
            reader = sqlSelectComm.ExecuteReader(System.Data.CommandBehavior.SingleRow)

            If reader.Read() Then
                returnProfile = CreateProfileFromDataReader(reader)
            Else
                ' Thrown inside the Try. The first Catch below rethrows it unchanged, so callers
                ' receive RecordInexistantException instead of the DALException the general Catch
                ' would produce.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au UserName :" & userName)
            End If
        Catch ex As RecordInexistantException
            ' This clause must stay ahead of the general Exception clause; VB tries Catch clauses
            ' in order, so placed after it, the not-found case would be logged and wrapped.
            Throw
        Catch ex1 As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetProfile'", ex1)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetProfile") & ex1.Message, ex1)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If sqlSelectComm IsNot Nothing Then
                sqlSelectComm.Dispose()
            End If
        End Try

        Return returnProfile
    End Function

    ''' <summary>
    ''' Lists profiles whose shared folder name matches regardless of case and whose
    ''' EXTRACTIONARCHIVING column holds 1. An empty list means no match.
    ''' </summary>
    Public Function GetListProfileBySharedFolderName(sharedFolderName As String) As ProfileDataList Implements IProfileProviderDAL.GetListProfileBySharedFolderName
        Dim obj As New ProfileDataList()
        Dim sqlSelectComm As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        sqlSelectComm = New OracleCommand
        sqlSelectComm.CommandType = System.Data.CommandType.Text
        sqlSelectComm.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(sqlSelectComm)

        sqlSelectComm.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, " &
                                    "DateDerniereActivite, " &
                                    "CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, " &
                                    "ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, " &
                                    "TASKSGRANTMODIFY, TASKSGRANTDELETE, " &
                                    "STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, " &
                                    "EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, " &
                                    "USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, " &
                                    "IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, " &
                                    "GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, " &
                                   "GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED " &
                                   "from PGDOC_Profile " &
                                   "WHERE lower(SharedFolderName) = :sharedFolderName and extractionarchiving = 1 "

        ' Both sides are lowered, the column in the SQL and the argument here, so "Docs" matches
        ' "docs" and "DOCS". A Nothing argument throws NullReferenceException here, before the
        ' Try, so it is neither logged nor wrapped.
        AddParamToCommand(sqlSelectComm, "sharedFolderName", OracleDbType.Varchar2, sharedFolderName.ToLower())

        Try
            reader = sqlSelectComm.ExecuteReader()

            While reader.Read()
                Dim objProfile As ProfileData = CreateProfileFromDataReader(reader)
                obj.Add(objProfile)
            End While

        Catch ex As RecordInexistantException
            ' Keeps the same propagation as GetProfile: a RecordInexistantException passes through
            ' unwrapped, while any other error is logged and wrapped.
            Throw
        Catch ex1 As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListProfileBySharedFolderName'", ex1)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListProfileBySharedFolderName") & ex1.Message, ex1)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If sqlSelectComm IsNot Nothing Then
                sqlSelectComm.Dispose()
            End If
        End Try

        Return obj
    End Function

    ''' <summary>
    ''' Fonction utilisée dans le service windows
    ''' Le count sert à verifier qu'il existe au moins un super administrateur qui va se connecter à l'application
    ''' </summary>
    Public Function CountUserAdmin() As Integer Implements IProfileProviderDAL.CountUserAdmin
        ' Counts rows with USERTYPE = 1, the value stored for a TypeOfUser whose numeric value is
        ' 1 (see the usertype binding in the write methods). A result of 0 means no such profile
        ' exists.
        Dim iCount As Integer = 0
        Dim command As New OracleCommand()

        command.CommandType = CommandType.Text
        command.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(command)
        command.CommandText = "SELECT Count(*) from PGDOC_Profile WHERE USERTYPE = 1"

        Try
            ' The COUNT comes back from ExecuteScalar as a boxed number that CInt converts; any
            ' error is logged and wrapped as a DALException.
            iCount = CInt(command.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CountUserAdmin'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CountUserAdmin") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try

        Return iCount
    End Function

    ''' <summary>
    ''' Maps the reader's current row by ordinal, so it depends on the 40-column order shared by
    ''' every SELECT in this class: changing one query without the others shifts every field.
    ''' Columns 0 to 4 (Id, UserName, Prenom, Nom, Langage) are read without a NULL check and must
    ''' never be NULL. Any other NULL column leaves the matching ProfileData property at its
    ''' default.
    ''' </summary>
    Private Function CreateProfileFromDataReader(ByRef objReader As OracleDataReader) As ProfileData
        Dim result As New ProfileData()

        With objReader
            result.ID = .GetInt64(0)
            ' Every string value passes through EncodeString, including the one-character flags
            ' before SetBooleanFromChar converts them.
            result.UserName = EncodeString(.GetString(1))
            result.Prenom = EncodeString(.GetString(2))
            result.Nom = EncodeString(.GetString(3))
            result.Langage = EncodeString(.GetString(4))

            If Not .IsDBNull(5) Then
                result.Telephone = EncodeString(.GetString(5))
            End If

            If Not .IsDBNull(6) Then
                result.DateDerniereActivite = .GetDateTime(6)
            End If

            If Not .IsDBNull(7) Then
                result.CreerLe = .GetDateTime(7)
            End If

            If Not .IsDBNull(8) Then
                result.CreerPar = EncodeString(.GetString(8))
            End If

            If Not .IsDBNull(9) Then
                result.ModifieLe = .GetDateTime(9)
            End If

            If Not .IsDBNull(10) Then
                result.ModifiePar = EncodeString(.GetString(10))
            End If

            If Not .IsDBNull(11) Then
                result.Poste = EncodeString(.GetString(11))
            End If

            ' Flag columns are read as strings and converted with SetBooleanFromChar, the reverse
            ' of GetCharFromBoolean used by the write methods.
            If Not .IsDBNull(12) Then
                result.IsSystemUser = SetBooleanFromChar(EncodeString(.GetString(12)))
            End If

            If Not .IsDBNull(13) Then
                result.IsExpDest = SetBooleanFromChar(EncodeString(.GetString(13)))
            End If

            If Not .IsDBNull(14) Then
                result.IsTasksGrantRead = SetBooleanFromChar(EncodeString(.GetString(14)))
            End If

            If Not .IsDBNull(15) Then
                result.IsTasksGrantAdd = SetBooleanFromChar(EncodeString(.GetString(15)))
            End If

            If Not .IsDBNull(16) Then
                result.IsTasksGrantModify = SetBooleanFromChar(EncodeString(.GetString(16)))
            End If

            If Not .IsDBNull(17) Then
                result.IsTasksGrantDelete = SetBooleanFromChar(EncodeString(.GetString(17)))
            End If

            If Not .IsDBNull(18) Then
                result.IsStateActiveGrant = SetBooleanFromChar(EncodeString(.GetString(18)))
            End If

            If Not .IsDBNull(19) Then
                result.IsStateSemiActiveGrant = SetBooleanFromChar(EncodeString(.GetString(19)))
            End If

            If Not .IsDBNull(20) Then
                result.IsStateInactiveGrant = SetBooleanFromChar(EncodeString(.GetString(20)))
            End If

            If Not .IsDBNull(21) Then
                result.CanExtractionArchiving = SetBooleanFromChar(EncodeString(.GetString(21)))
            End If

            If Not .IsDBNull(22) Then
                result.NoSynchroSecurGrp = SetBooleanFromChar(EncodeString(.GetString(22)))
            End If

            ' Read with GetInt64. NULL, which the write methods store for a confidentiality of 0
            ' or -1, leaves the property at its default.
            If Not .IsDBNull(23) Then
                result.DefaultConfidentiality = .GetInt64(23)
            End If

            ' USERTYPE comes back as the text written from CInt(TypeOfUser).ToString() and is
            ' assigned after EncodeString.
            If Not .IsDBNull(24) Then
                result.TypeOfUser = EncodeString(.GetString(24))
            End If

            If Not .IsDBNull(25) Then
                result.BrancheLDAP = EncodeString(.GetString(25))
            End If

            If Not .IsDBNull(26) Then
                result.SharedFolderName = EncodeString(.GetString(26))
            End If

            If Not .IsDBNull(27) Then
                result.DomainPathAD = EncodeString(.GetString(27))
            End If

            If Not .IsDBNull(28) Then
                result.AdminAllRepository = SetBooleanFromChar(EncodeString(.GetString(28)))
            End If

            If Not .IsDBNull(29) Then
                result.IMAPServer = EncodeString(.GetString(29))
            End If

            ' A NULL port, written when IMAPPort was 0, leaves IMAPPort at its default.
            If Not .IsDBNull(30) Then
                result.IMAPPort = .GetInt64(30)
            End If

            If Not .IsDBNull(31) Then
                result.IMAPSSLEnabled = SetBooleanFromChar(EncodeString(.GetString(31)))
            End If

            If Not .IsDBNull(32) Then
                result.IMAPUserName = EncodeString(.GetString(32))
            End If

            If Not .IsDBNull(33) Then
                result.IMAPPassword = EncodeString(.GetString(33))
            End If

            If Not .IsDBNull(34) Then
                result.IMAPAuthenticateMode = .GetInt64(34)
            End If

            If Not .IsDBNull(35) Then
                result.IsGMailLinkEnabled = SetBooleanFromChar(EncodeString(.GetString(35)))
            End If

            If Not .IsDBNull(36) Then
                result.IsGoogleDriveLinkEnabled = SetBooleanFromChar(EncodeString(.GetString(36)))
            End If

            If Not .IsDBNull(37) Then
                result.GoogleAccountUserName = EncodeString(.GetString(37))
            End If

            If Not .IsDBNull(38) Then
                result.GoogleAccountPassword = EncodeString(.GetString(38))
            End If

            If Not .IsDBNull(39) Then
                result.ConnectToAlroToSimplified = SetBooleanFromChar(EncodeString(.GetString(39)))
            End If

        End With

        Return result
    End Function

    ''' <summary>
    ''' Returns every profile whose ADMINALLREPOSITORY holds 1. Being Private, it can be called from
    ''' outside only through IProfileProviderDAL.GetListeProfile.
    ''' </summary>
    Private Function GetListeProfile() As ProfileDataList Implements IProfileProviderDAL.GetListeProfile
        Dim obj As New ProfileDataList()
        Dim objProfile As ProfileData = Nothing
        Dim sqlSelectComm As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing

        sqlSelectComm = New OracleCommand
        sqlSelectComm.CommandType = System.Data.CommandType.Text
        sqlSelectComm.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(sqlSelectComm)

        sqlSelectComm.CommandText = "SELECT Id, UserName, Prenom, Nom, Langage, Telephone, " & _
                                    "DateDerniereActivite, " & _
                                    "CREELE, CREEPAR, DateModification, MODIFIEPAR, Poste, " & _
                                    "ISSYSTEMUSER, ISEXPDEST, TASKSGRANTREAD, TASKSGRANTADD, " & _
                                    "TASKSGRANTMODIFY, TASKSGRANTDELETE, " & _
                                    "STATEACTIVEGRANT, STATESEMIACTIVEGRANT, STATEINACTIVEGRANT, " & _
                                    "EXTRACTIONARCHIVING, NOSYNCHROSECURGRP, DEFAULTCONFIDENTIALITY, " & _
                                    "USERTYPE, BRANCHELDAP, SHAREDFOLDERNAME, DOMAINPATHAD, ADMINALLREPOSITORY, IMAP_SERVER, " & _
                                    "IMAP_PORT, IMAP_SSLENABLED, IMAP_USERNAME, IMAP_PASSWORD, IMAP_AUTHENTICATEMODE, " & _
                                    "GMAILLINKENABLED, GOOGLEDRIVELINKENABLED, " & _
                                    "GOOGLEACCOUNTUSERNAME, GOOGLEACCOUNTPASSWORD, CONNECTTOSYGEDSIMPLIFIED " & _
                                    "from PGDOC_Profile WHERE ADMINALLREPOSITORY = 1"

        Try
            reader = sqlSelectComm.ExecuteReader()

            While reader.Read()
                objProfile = CreateProfileFromDataReader(reader)
                obj.Add(objProfile)
            End While
        Catch ex As RecordInexistantException
            Throw
        Catch ex1 As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListProfileByConvention'", ex1)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListProfileByConvention") & ex1.Message, ex1)
        Finally
            If sqlSelectComm IsNot Nothing Then
                sqlSelectComm.Dispose()
            End If
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try


        Return obj
    End Function

#Region "Propriétés privées"

    'Need to have a connection type oracle connection so we have a gettter for the session connection
    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            ' DirectCast requires the session's connection to be an OracleConnection; any other
            ' connection type throws InvalidCastException when this property is read.
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

#End Region

End Class
