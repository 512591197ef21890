Imports GALMEZA.Weldarex.AlroTo
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports Oracle.DataAccess.Client

' Parts 007 (Commun.Oracle) and 011 (and 004/010 for a missing record) on the Oracle back-end, run on the private MariaDB of
' scripts/start-db.sh through stubs/Oracle.DataAccess. The factory comes from the "default" connection
' string of App.config (providerName Oracle.DataAccess.Client), as the programs take it.
<Collection("Database")>
Public Class OracleBackendTests

    ''' <summary>
    ''' The factory every test of the class opens its sessions from; the constructor fills it.
    ''' </summary>
    Private ReadOnly m_factory As DALFactory

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and reads the
    ''' factory from DALFactory.GetInstance each time.
    ''' </summary>
    Public Sub New()
        m_factory = DALFactory.GetInstance()
        ' GEDEntite.DALFactory gets the same instance the tests open sessions from, so the entity
        ' calls and the SQL helpers share one factory.
        GEDEntite.DALFactory = m_factory
    End Sub

    ''' <summary>Rows the tests start from, written as the GED part writes them.</summary>
    Private Shared Sub Execute(session As DALSession, sql As String, ParamArray values As Object())
        ' The values come as name/value pairs: index 0 is a parameter name and index 1 its value,
        ' then 2 and 3, and so on. The count must be even, because values(i + 1) is read for each
        ' name.
        Using cmd As New OracleCommand(sql, CType(session.Connection, OracleConnection))
            ' With BindByName set, ":titre" and ":sid" in the SQL are matched to parameters by
            ' name, so the pairs may come in any order.
            cmd.BindByName = True
            For i As Integer = 0 To values.Length - 1 Step 2
                cmd.Parameters.Add(CStr(values(i)), values(i + 1))
            Next
            ' The command is handed to the session's BindToTransaction before it runs. Count skips
            ' this step.
            session.BindToTransaction(cmd)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Count binds its pairs the same way as Execute and returns the first column of the first row
    ''' as a Long. Convert.ToInt64 throws on DBNull, so it suits COUNT(*), which always yields a
    ''' number.
    ''' </summary>
    Private Shared Function Count(session As DALSession, sql As String, ParamArray values As Object()) As Long
        Using cmd As New OracleCommand(sql, CType(session.Connection, OracleConnection))
            cmd.BindByName = True
            For i As Integer = 0 To values.Length - 1 Step 2
                cmd.Parameters.Add(CStr(values(i)), values(i + 1))
            Next
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Returns the prefix, a dash and the first 10 hex digits of a new GUID, for example "Config-"
    ''' followed by 10 characters. Runs against the same database then never share a group, user or
    ''' login key.
    ''' </summary>
    Private Shared Function NewKey(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' A minimal IObjetSecure for the ACL code. It answers with its SID, the fixed type DOSSIER and
    ''' its owner, and carries nothing else.
    ''' </summary>
    Private Class SecuredObject
        Implements IObjetSecure

        Public Sid As String
        Public Owner As String

        Public Function GetSID() As String Implements IObjetSecure.GetSID
            Return Sid
        End Function

        Public Function GetTypeObjetSecure() As ObjetSecureType Implements IObjetSecure.GetTypeObjetSecure
            Return ObjetSecureType.DOSSIER
        End Function

        Public Function GetProprietaire() As String Implements IObjetSecure.GetProprietaire
            Return Owner
        End Function
    End Class

    ''' <summary>An OBJET row carrying the secure SID, as the GED part stores a secured object.</summary>
    Private Shared Function NewSecuredObject(session As DALSession, owner As String, Optional parent As SecuredObject = Nothing) As SecuredObject
        Dim obj As New SecuredObject With {.Sid = Guid.NewGuid().ToString(), .Owner = owner}
        Execute(session, "INSERT INTO OBJET (TITRE, TYPE, OBJETSECURESID, SUPPRIME) VALUES (:titre, 3, :sid, 'N')", "titre", "Dossier " & owner, "sid", obj.Sid)
        ' The standard ACL is built after the OBJET row exists. When a parent is given, the
        ' child's ACL later reads back that parent's SID as SIDParent.
        DACLManager.GetInstance().CreerACLStandard(session, obj, parent)
        Return obj
    End Function

    <Fact>
    Public Sub Session_CommitKeepsAndRollbackDropsTheWork()
        ' A group of its own, so the read-back below starts from no rows of earlier runs.
        Dim groupe As String = NewKey("Session")
        Using session As DALSession = m_factory.OpenSession()
            session.BeginTransaction()
            Config.InsererGroupeCle(groupe, "annule", "1", session)
            Assert.Equal(DALSession.TransactionStates.InTransaction, session.TransactionState)
            ' The rollback drops the "annule" insert, and the same session then starts a second
            ' transaction for "garde".
            session.RollbackTransaction()

            session.BeginTransaction()
            Config.InsererGroupeCle(groupe, "garde", "2", session)
            session.CommitTransaction()
            Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)
        End Using

        ' A new session reads only what was committed: the rolled-back key gives Nothing and the
        ' committed one gives "2".
        Using session As DALSession = m_factory.OpenSession()
            Assert.Null(Config.ObtenirValeurParGroupeCle(groupe, "annule", session))
            Assert.Equal("2", Config.ObtenirValeurParGroupeCle(groupe, "garde", session))
        End Using
    End Sub

    <Fact>
    Public Sub Config_ValuesReadByGroupAndKey()
        Dim groupe As String = NewKey("Config")
        Using session As DALSession = m_factory.OpenSession()
            Config.InsererGroupeCle(groupe, "MAX", "10", session)
            Config.InsererGroupeCle(groupe, "MIN", "1", session)
            ' MAX goes from "10" to "20" before anything is read, so the reads see the updated
            ' value.
            Config.MettreAJourGroupeCle(groupe, "MAX", "20", session)

            Assert.Equal("20", Config.ObtenirValeurParGroupeCle(groupe, "MAX", session))
            Assert.Null(Config.ObtenirValeurParGroupeCle(groupe, "ABSENT", session))
            ' The values are sorted as strings before the comparison, so the test does not depend
            ' on the order the list comes back in.
            Assert.Equal({"1", "20"}, Config.ObtenirValeurParGroupeList(groupe, session).OrderBy(Function(v) v).ToArray())
            ' Each item is a key/value pair. Sorting on the key puts MAX before MIN.
            Dim pairs = Config.ObtenirValeurParGroupeList2(groupe, session).OrderBy(Function(p) p(0)).ToList()
            Assert.Equal({"MAX", "20"}, pairs(0))
            Assert.Equal({"MIN", "1"}, pairs(1))
        End Using
    End Sub

    <Fact>
    Public Sub Config_InsertOfAnExistingKey_RaisesDALExceptionAndKeepsTheValue()
        Dim groupe As String = NewKey("Doublon")
        Using session As DALSession = m_factory.OpenSession()
            Config.InsererGroupeCle(groupe, "CLE", "premier", session)
            ' A second insert of the same group and key must throw DALException.
            Assert.Throws(Of DALException)(Sub() Config.InsererGroupeCle(groupe, "CLE", "second", session))
            ' The failed insert must not leave a transaction open on the session.
            Assert.Equal(DALSession.TransactionStates.NoTransaction, session.TransactionState)
            ' The first value stays in place after the refused insert.
            Assert.Equal("premier", Config.ObtenirValeurParGroupeCle(groupe, "CLE", session))
        End Using
    End Sub

    <Fact>
    Public Sub UserData_ReadBackAndListed()
        Dim username As String = NewKey("jtremblay").ToLowerInvariant()
        Using session As DALSession = m_factory.OpenSession()
            ' The first user gets a profile, an approved PGDOC_USAGER row with a creation time and
            ' a function row whose email differs from the user's own.
            Execute(session, "INSERT INTO PGDOC_PROFILE (USERNAME, PRENOM, NOM, LANGAGE, USERTYPE, ISEXPDEST, ISSYSTEMUSER, NOSYNCHROSECURGRP) VALUES (:u, 'Jean', 'Tremblay', 'fr', '1', '1', '0', '0')", "u", username)
            Execute(session, "INSERT INTO PGDOC_USAGER (USERNAME, EMAIL, ESTAPPROUVE, DATECREATION) VALUES (:u, :email, '1', :creele)", "u", username, "email", username & "@example.org", "creele", New Date(2024, 5, 1, 10, 30, 0))
            Execute(session, "INSERT INTO PGDOC_USAGERFONCTIONS (USERNAME, TITREFONCTION, EMAIL) VALUES (:u, 'Archiviste', :email)", "u", username, "email", "archives@example.org")
            ' The second user's name is the first's plus "-x", and its PGDOC_USAGER row has
            ' ESTAPPROUVE '0'.
            Dim absent As String = username & "-x"
            Execute(session, "INSERT INTO PGDOC_PROFILE (USERNAME, PRENOM, NOM) VALUES (:u, 'Ariane', 'Tremblay')", "u", absent)
            Execute(session, "INSERT INTO PGDOC_USAGER (USERNAME, EMAIL, ESTAPPROUVE) VALUES (:u, :email, '0')", "u", absent, "email", absent & "@example.org")

            Dim user As UserData = UserData.GetUser(session, username, 0, 0, True)
            Assert.Equal(username, user.UserName)
            ' Nom is expected as the NOM column, a comma, then PRENOM.
            Assert.Equal("Tremblay, Jean", user.Nom)
            Assert.Equal(username & "@example.org", user.Email)
            Assert.True(user.IsAdministrator)
            Assert.True(user.IsApproved)
            Assert.Equal(New Date(2024, 5, 1, 10, 30, 0), user.CreerLe)
            Assert.True(user.IdUser > 0)
            ' A lookup by IdUser alone, with the username passed as Nothing, must find the same
            ' user.
            Assert.Equal(username, UserData.GetUser(session, Nothing, user.IdUser, 0, False).UserName)

            ' Not approved: listed only when absent users are shown.
            Dim prefix As String = username.Substring(0, 15)
            ' The key is 9 letters, a dash and 10 hex digits, 20 characters in all. Its first 15
            ' characters keep 5 of those digits, which both users share, since the second only
            ' appends "-x".
            Assert.Equal({username}, UserData.FindUsersBy(session, "username", prefix, False).Select(Function(u) u.UserName).ToArray())
            ' With absent users shown, both rows come back, sorted here so the order does not
            ' matter.
            Assert.Equal({username, absent}, UserData.FindUsersBy(session, "username", prefix, True).Select(Function(u) u.UserName).OrderBy(Function(u) u).ToArray())

            ' Single requires exactly one match for the exact username. The expected title and
            ' email are those of the PGDOC_USAGERFONCTIONS row, not the user's own email.
            Dim withFunction = UserData.FindUsersAndFunctionsBy(session, "codeusager", username, 0, False, False, False).Single()
            Assert.Equal("Archiviste", withFunction.FunctionTitle)
            Assert.Equal("archives@example.org", withFunction.Email)
            ' The lookup by email must lead back to the same username.
            Assert.Equal(username, UserData.GetUniqueUserNameViaMail(session, username & "@example.org", False))
        End Using
    End Sub

    <Fact>
    Public Sub Permissions_AclCreatedForAnObject_AnswerPermissionEstAccorde()
        Dim manager As DACLManager = DACLManager.GetInstance()
        manager.Init("Administrateurs")
        Using session As DALSession = m_factory.OpenSession()
            Dim dossier As SecuredObject = NewSecuredObject(session, "alice")
            ' The entry grants mask 1 to the group "Lecteurs" on the ACL whose id is the object's
            ' SID.
            manager.InsertACE(session, New ACE With {.IdACL = dossier.Sid, .Identite = "Lecteurs", .IdentiteType = IdentiteType.GROUPE, .GrantedPermissionMask = 1})

            Dim acl As GALMEZA.Weldarex.AlroTo.Commun.ACL.ACL = manager.GetACL(dossier.Sid)
            Assert.Equal("alice", acl.Proprietaire)
            ' The owner is asked in another letter case with mask 7 (bits 1, 2 and 4) and no
            ' groups, and the test expects the grant.
            Assert.True(manager.PermissionEstAccorde(7, "Alice", New String() {}, dossier))
            ' The group is given in lower case and still matches the "Lecteurs" entry for bit 1.
            Assert.True(manager.PermissionEstAccorde(1, "bob", {"lecteurs"}, dossier))
            ' Bit 2 is not in the granted mask 1, so it is refused.
            Assert.False(manager.PermissionEstAccorde(2, "bob", {"lecteurs"}, dossier))
            ' Without the group membership, no entry matches.
            Assert.False(manager.PermissionEstAccorde(1, "bob", New String() {}, dossier))
        End Using
    End Sub

    <Fact>
    Public Sub Permissions_ChildAsksParentWhenNoEntryMatches_AndUpdatedDenialWins()
        Dim manager As DACLManager = DACLManager.GetInstance()
        Using session As DALSession = m_factory.OpenSession()
            Dim parent As SecuredObject = NewSecuredObject(session, "alice")
            Dim child As SecuredObject = NewSecuredObject(session, "carl", parent)
            ' The parent's owner has no entry of its own on the child, yet bit 4 is expected to be
            ' granted through the parent.
            Assert.True(manager.PermissionEstAccorde(4, "alice", New String() {}, child))

            Dim acl As GALMEZA.Weldarex.AlroTo.Commun.ACL.ACL = manager.GetACL(child.Sid)
            ' A denial of bit 4 for the parent's owner is added to the ACL read back, then written
            ' back with UpdateACL.
            acl.AjouterACE(New ACE With {.Identite = "alice", .IdentiteType = IdentiteType.USAGER, .DeniedPermissionMask = 4})
            manager.UpdateACL(session, acl)

            ' Updating the entries must keep the link to the parent.
            Assert.Equal(parent.Sid, manager.GetACL(child.Sid).SIDParent)
            ' The child's own denial now decides over the grant the parent gave.
            Assert.False(manager.PermissionEstAccorde(4, "alice", New String() {}, child))
            ' The child's owner keeps all three bits.
            Assert.True(manager.PermissionEstAccorde(7, "carl", New String() {}, child))
        End Using
    End Sub

    <Fact>
    Public Sub Permissions_ObjectWithoutAcl_IsRefused()
        Dim manager As DACLManager = DACLManager.GetInstance()
        ' A SID that was never stored, so no ACL row exists for it.
        Dim unknown As New SecuredObject With {.Sid = Guid.NewGuid().ToString(), .Owner = "alice"}
        Assert.Null(manager.GetACL(unknown.Sid))
        ' An object without an ACL is refused outright, with no exception.
        Assert.False(manager.PermissionEstAccorde(1, "alice", New String() {}, unknown))
    End Sub

    <Fact>
    Public Sub MissingRecord_RaisesRecordInexistantException()
        Using session As DALSession = m_factory.OpenSession()
            ' No row has this id. The exception's message must carry the id that was asked for.
            Dim ex = Assert.Throws(Of RecordInexistantException)(Function() GED.Confidentiality.GetConfidentiality(session, 987654321L))
            Assert.Contains("987654321", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Tracking_LoginRecordedAndLogoutRemovesIt()
        ' A user id of its own, since LogOUT and the final count filter on it.
        Dim userId As String = NewKey("user")
        Dim guid As String = System.Guid.NewGuid().ToString()
        Using session As DALSession = m_factory.OpenSession()
            Dim tracking = CType(m_factory.GetDAL(session, "Tracking"), ITrackingDAL)
            ' Two logins with the same user and GUID but different session ids must make two rows
            ' with LOGINTIME set.
            tracking.LogIN(userId, "Standard", "session-1", guid)
            tracking.LogIN(userId, "Standard", "session-2", guid)
            Assert.Equal(2L, Count(session, "SELECT COUNT(*) FROM USER_LOGTIME WHERE USERID = :u AND USERGUID = :g AND LOGINTIME IS NOT NULL", "u", userId, "g", guid))

            ' A single LogOUT by user and GUID removes both rows. The count after it filters on
            ' the user only.
            tracking.LogOUT(userId, guid)
            Assert.Equal(0L, Count(session, "SELECT COUNT(*) FROM USER_LOGTIME WHERE USERID = :u", "u", userId))
        End Using
    End Sub

    <Fact>
    Public Sub UserData_SendersListedWhenSearchedByAnotherType()
        Dim username As String = NewKey("mgagnon").ToLowerInvariant()
        Using session As DALSession = m_factory.OpenSession()
            Execute(session, "INSERT INTO PGDOC_PROFILE (USERNAME, PRENOM, NOM, ISEXPDEST) VALUES (:u, 'Marie', 'Gagnon', '1')", "u", username)
            Execute(session, "INSERT INTO PGDOC_USAGER (USERNAME, EMAIL, ESTAPPROUVE) VALUES (:u, :email, '1')", "u", username, "email", username & "@example.org")

            ' The search type is "nom", yet with the fifth argument True a user flagged ISEXPDEST
            ' '1' must be among the results. Other users may match too, hence Contains.
            Dim senders As UserDataList = UserData.FindUsersAndFunctionsBy(session, "nom", "Gagnon", 0, True, False, False)
            Assert.Contains(senders, Function(u) u.UserName = username)
        End Using
    End Sub

    <Fact>
    Public Sub Permissions_RecursiveEntriesOfAChildWhoseParentAclWasDestroyed_AreTheChildsOwn()
        Dim manager As DACLManager = DACLManager.GetInstance()
        Using session As DALSession = m_factory.OpenSession()
            Dim parent As SecuredObject = NewSecuredObject(session, "alice")
            Dim child As SecuredObject = NewSecuredObject(session, "carl", parent)
            ' The parent's ACL is destroyed before the child's entries are read.
            manager.DeleteACL(session, parent.Sid)

            ' The recursive read names the deleted parent's SID. It must not fail, and it must
            ' return only the child owner's own entry.
            Dim entries As ACEList = manager.GetACElist(session, child.Sid, parent.Sid, True)
            Assert.Equal({"carl"}, entries.Select(Function(a) a.Identite).ToArray())
        End Using
    End Sub

End Class
