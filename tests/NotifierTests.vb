Imports NUnit.Framework
Imports BRALEVO.Helpers.Data
Imports BRALEVO.Notifier

''' <summary>
''' The notifier's jobs (005) on a fresh database made from its schema; mail goes to a pickup folder.
''' </summary>
<TestFixture, NonParallelizable>
Public Class NotifierTests
    ''' <summary>
    ''' Removed and recreated before every test, so each test counts and reads only the mail files
    ''' its own sends left there.
    ''' </summary>
    Private Const MailFolder As String = "/tmp/proofs-test-mail"
    ''' <summary>
    ''' Created fresh in each SetUp and handed to every Notifications call, NotificationManager and
    ''' monitor, so they all work on the same newly built database.
    ''' </summary>
    Private DDA As DirectDataAccess

    ''' <summary>
    ''' Builds a column map from alternating name/value arguments, e.g. Row("A", 1, "B", 2) gives
    ''' A=1, B=2. An odd count throws on pairs(i + 1), and a repeated name throws from
    ''' Dictionary.Add.
    ''' </summary>
    Private Shared Function Row(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(CStr(pairs(i)), pairs(i + 1))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Runs before each test. It rebuilds the database from the notifier schema before opening DDA
    ''' on it, empties the mail folder, then seeds the single event "Shipped" with all four
    ''' related-party flags set and its one parameter OrderNo, which the rules and messages below
    ''' refer to.
    ''' </summary>
    <SetUp>
    Public Sub NewDatabase()
        Databases.Create(IO.Path.Combine(WebSite.RepoRoot, "005_BRALEVONotifier", "src", "Schema.sql"))
        DDA = New DirectDataAccess("Data")
        If IO.Directory.Exists(MailFolder) Then IO.Directory.Delete(MailFolder, True)
        IO.Directory.CreateDirectory(MailFolder)
        DDA.Insert("Events", Row("EventID", "Shipped", "Name", "Order shipped", "RedirectUrl", "~/orders",
                                 "HasCustomer", True, "HasCustomerContact", True, "HasVendorContact", True, "HasEmployee", True))
        DDA.Insert("EventParameters", Row("EventID", "Shipped", "EventParameterID", "OrderNo"))
    End Sub

    ''' <summary>
    ''' Calls processEvent directly, so the messages are queued by the time it returns. An error
    ''' reported only through args is rethrown here, so the test fails at the raise and not at a
    ''' later assertion.
    ''' </summary>
    Private Function Raise(info As Notifications.EventInfo) As Notifications.ApplicationEventArgs
        Dim args As New Notifications.ApplicationEventArgs With {.DDA = DDA, .EventInfo = info}
        Notifications.processEvent(Nothing, args)
        If args.IsError Then Throw args.Exception
        Return args
    End Function

    ''' <summary>
    ''' Adds an email rule for "Shipped" at severity 2. Its short message and header hold
    ''' [FIRSTNAME], [COMPANYNAME] and [NAME] placeholders. The related flag sets all four
    ''' NotifyEventRelated columns together, including the column spelled
    ''' NotifiyEventRelatedEmployee as it stands.
    ''' </summary>
    Private Sub Rule(recipientType As String, recipientID As String, Optional related As Boolean = False)
        DDA.Insert("NotificationRules", Row("NotificationRuleID", Guid.NewGuid, "EventID", "Shipped", "RecipientType", recipientType, "RecipientID", recipientID,
                                            "Severity", 2, "NotificationMethodID", "Email", "ShortMessage", "Shipped, [FIRSTNAME] ([COMPANYNAME])", "Header", "Hello [NAME],",
                                            "Footer", "The shop", "NotifyEventRelatedCustomer", related, "NotifyEventRelatedCustomerContact", related,
                                            "NotifyEventRelatedVendorContact", related, "NotifiyEventRelatedEmployee", related))
    End Sub

    ''' <summary>
    ''' Flattens each queued message to "TYPE:ID:email", with a missing email as empty text, sorted
    ''' by type and then ID, so a test can compare the whole queue as one ordered list.
    ''' </summary>
    Private Function Messages() As List(Of String)
        Return BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData("SELECT RecipientType || ':' || RecipientID || ':' || IFNULL(Email, '') FROM NotificationMessages ORDER BY RecipientType, RecipientID")).Select(Function(o) o.ToString).ToList
    End Function

    <Test>
    Public Sub RaiseEventQueuesOneMessagePerRecipient()
        Dim ann = DDA.Insert("Employees", Row("FirstName", "Ann", "LastName", "Smith", "Email", "ann@example.com"))
        Dim bob = DDA.Insert("Employees", Row("FirstName", "Bob", "LastName", "Jones", "Email", "bob@example.com"))
        Dim vendor = DDA.Insert("Vendors", Row("Name", "Tapes Inc"))
        Dim vic = DDA.Insert("VendorContacts", Row("VendorID", vendor, "FirstName", "Vic", "Email", "vic@example.com"))
        ' List members name their recipient by type and by the ID as text, so the inserted IDs are
        ' converted with ToString.
        DDA.Insert("DistributionListMembers", Row("DistributionListID", "team", "RecipientType", "Employee", "RecipientID", bob.ToString))
        DDA.Insert("DistributionListMembers", Row("DistributionListID", "team", "RecipientType", "VendorContact", "RecipientID", vic.ToString))
        Dim client = DDA.Insert("Clients", Row("CompanyName", "Buyer Ltd"))
        Dim cat = DDA.Insert("Contacts", Row("BelongsTo", client, "FirstName", "Cat", "Email", "cat@example.com"))
        Rule("Employee", ann.ToString)
        Rule("DistributionList", "team")
        ' Empty type and ID with related:=True; in this test this rule produces the messages for
        ' the event's customer contact and vendor contact.
        Rule("", "", related:=True)
        Raise(New Notifications.EventInfo With {.EventID = "Shipped", .NotificationText = "Order [LIVE_OrderNo]", .CustomerContactID = cat, .VendorContactID = vic})
        ' Five rows: cat through the related rule, ann through her own rule, bob through the list,
        ' and vic twice, once through the list and once as the event's vendor contact. Messages
        ' are therefore not merged across rules. The event names no customer or employee, so the
        ' related rule adds no rows for them.
        Assert.That(Messages, [Is].EqualTo({"CUSTOMERCONTACT:" & cat & ":cat@example.com", "EMPLOYEE:" & ann & ":ann@example.com", "EMPLOYEE:" & bob & ":bob@example.com",
                                             "VENDORCONTACT:" & vic & ":vic@example.com", "VENDORCONTACT:" & vic & ":vic@example.com"}))
        ' Both vic rows must carry the same resolved text for DISTINCT to leave one row.
        ' [FIRSTNAME] became Vic and [COMPANYNAME] became the vendor's name.
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData("SELECT DISTINCT ShortMessage FROM NotificationMessages WHERE RecipientType = 'VENDORCONTACT'")), [Is].EqualTo({"Shipped, Vic (Tapes Inc)"}))
    End Sub
    ''' <summary>
    ''' Queues a ready message directly, bypassing rules and events, and returns its ID. Other tests
    ''' pass an empty email to force a failed send.
    ''' </summary>
    Private Function Queue(email As String) As Guid
        Dim id = Guid.NewGuid
        DDA.Insert("NotificationMessages", Row("NotificationMessageID", id, "EventID", "Shipped", "NotificationMethodID", "Email", "Email", email,
                                               "ShortMessage", "Shipped", "DetailedMessage", "Order 7", "RedirectURL", "~/orders/7", "IsReady", True))
        Return id
    End Function

    Private Function Field(id As Guid, column As String) As Object
        Return NotificationManager.GetNotification(DDA, id)(column)
    End Function

    <Test>
    Public Sub MonitorDeliversRaisedEventsByMail()
        DDA.Insert("Employees", Row("FirstName", "Ann", "LastName", "Smith", "Email", "ann@example.com"))
        DDA.Insert("Employees", Row("FirstName", "Bob", "LastName", "Jones", "Email", "bob@example.com"))
        ' "1" and "2" rely on Ann and Bob getting employee IDs 1 and 2 in the freshly built
        ' database.
        DDA.Insert("DistributionListMembers", Row("DistributionListID", "team", "RecipientType", "Employee", "RecipientID", "1"))
        DDA.Insert("DistributionListMembers", Row("DistributionListID", "team", "RecipientType", "Employee", "RecipientID", "2"))
        Rule("DistributionList", "team")
        Using monitor As New PendingNotificationsMonitor(DDA, "tests")
            monitor.PollingInterval = 200
            monitor.Start()
            ' The tuple supplies OrderNo = "1001", which fills the [LIVE_OrderNo] placeholder in
            ' the notification text.
            Notifications.RaiseEvent(Nothing, DDA, New Notifications.EventInfo With {.EventID = "Shipped", .NotificationText = "Order [LIVE_OrderNo]"}, Tuple.Create("OrderNo", CObj("1001")))
            ' Waits up to 30 seconds until both messages are notified and their locks are cleared,
            ' so the assertions after the Using see settled rows.
            Dim deadline = Now.AddSeconds(30)
            Do While CInt(DDA.ExecuteScalar("SELECT COUNT(*) FROM NotificationMessages WHERE IsNotified = 1 AND ProcessorLockTime IS NULL")) < 2 AndAlso Now < deadline
                Threading.Thread.Sleep(100)
            Loop
        End Using
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData("SELECT Email || ':' || IsCompleted || ':' || FailedAttempts FROM NotificationMessages ORDER BY Email")),
                    [Is].EqualTo({"ann@example.com:1:0", "bob@example.com:1:0"}))
        Dim mails = IO.Directory.GetFiles(MailFolder).Select(AddressOf IO.File.ReadAllText).ToList
        Assert.That(mails.Count, [Is].EqualTo(2))
        ' The header's [NAME] expanded to first and last name, and the detailed text carries the
        ' resolved order number.
        Assert.That(mails.Any(Function(m) m.Contains("To: ann@example.com") AndAlso m.Contains("Hello Ann Smith,") AndAlso m.Contains("Order 1001")), [Is].True)
    End Sub

    <Test>
    Public Sub MonitorPollsAgainAfterAFailedPoll()
        ' With the table renamed away, every poll fails until it is renamed back. At 100 ms
        ' intervals, the 400 ms sleep spans several failed polls.
        DDA.ExecuteNonQuery("ALTER TABLE NotificationMessages RENAME TO Parked")
        Using monitor As New PendingNotificationsMonitor(DDA, "tests")
            monitor.PollingInterval = 100
            monitor.Start()
            Threading.Thread.Sleep(400)
            DDA.ExecuteNonQuery("ALTER TABLE Parked RENAME TO NotificationMessages")
            Queue("cat@example.com")
            ' Retries every 100 ms for up to 15 seconds. Passing shows the monitor kept polling
            ' after its failures.
            Assert.That(New Constraints.ActualValueDelegate(Of Object)(Function() DDA.ExecuteScalar("SELECT COUNT(*) FROM NotificationMessages WHERE IsNotified = 1")), [Is].EqualTo(1).After(15000, 100), "delivered once the table is back")
        End Using
    End Sub

    <Test>
    Public Sub AMessageLockedElsewhereIsTakenOnceReleasedAndAFailedUpdateReleasesItsLock()
        Dim id = Queue("cat@example.com")
        ' Two managers on one DDA act as two processors competing for the same message.
        Dim other As New NotificationManager(DDA), manager As New NotificationManager(DDA)
        Dim available As New NotificationMonitorEventArgs With {.MessageIDs = New List(Of Guid) From {id}}
        other.LockNotification(id)
        ' The message is offered while other holds its lock.
        manager.HandleNotificationAvailableForProcessing(Nothing, available)
        Threading.Thread.Sleep(500)
        other.ReleaseNotification(id)
        ' The trigger aborts any update of IsNotified, so the second handling can send but cannot
        ' record its result.
        DDA.ExecuteNonQuery("CREATE TRIGGER NoResult BEFORE UPDATE OF IsNotified ON NotificationMessages BEGIN SELECT RAISE(ABORT, 'no result'); END")
        manager.HandleNotificationAvailableForProcessing(Nothing, available)
        ' Exactly one file: the mail goes out once, after other releases its lock.
        Assert.That(New Constraints.ActualValueDelegate(Of Integer)(Function() IO.Directory.GetFiles(MailFolder).Length), [Is].EqualTo(1).After(15000, 100), "sent once the lock is gone")
        Assert.That(New Constraints.ActualValueDelegate(Of Object)(Function() Field(id, "ProcessorLockTime")), [Is].EqualTo(DBNull.Value).After(5000, 100), "released though its result could not be written")
    End Sub

    <Test>
    Public Sub AFailedSendIsRecordedUntilTheRetriesRunOut()
        ' An empty address makes every send fail, so each of the three rounds records a failure.
        Dim id = Queue("")
        Dim manager As New NotificationManager(DDA)
        For attempt = 1 To 3
            Using notifier As New EmailNotifier(id, manager, manager.EmailNotifierSettings)
                Dim result = notifier.Notify()
                Assert.That(result.IsError AndAlso Not result.IsNotified, [Is].True)
                manager.NotificationCompleted(id, result)
            End Using
            Assert.That(Field(id, "FailedAttempts"), [Is].EqualTo(attempt))
            ' IsCompleted stays false until the third failure. With these settings the message
            ' stops being retried after three attempts.
            Assert.That(CBool(Field(id, "IsCompleted")), [Is].EqualTo(attempt = 3))
        Next
        ' ErrorDetails tags each failure with its attempt number, e.g. "Attempt3:" followed by the
        ' error text.
        Assert.That(Field(id, "ErrorDetails").ToString, Does.Contain("Attempt3:Invalid TO email address"))
        Assert.That(IO.Directory.GetFiles(MailFolder), [Is].Empty)
    End Sub

    <Test>
    Public Sub EmailNotifierSendsOneMessage()
        Dim id = Queue("cat@example.com")
        Dim manager As New NotificationManager(DDA)
        ' Set on the manager's settings object, which the notifier below receives and uses as the
        ' From header.
        manager.EmailNotifierSettings.FromEmailAddress = "shop@example.com"
        Using notifier As New EmailNotifier(id, manager, manager.EmailNotifierSettings)
            ' A second notifier for a message that already has an open notifier throws in its
            ' constructor.
            Assert.Throws(Of Exception)(Sub()
                                            Dim second As New EmailNotifier(id, manager, manager.EmailNotifierSettings)
                                        End Sub)
            Assert.That(notifier.Notify().IsNotified, [Is].True)
        End Using
        ' The mail body carries the queued DetailedMessage "Order 7".
        Assert.That(IO.File.ReadAllText(IO.Directory.GetFiles(MailFolder).Single), Does.Contain("From: shop@example.com").And.Contain("To: cat@example.com").And.Contain("Order 7"))
    End Sub

    <Test>
    Public Sub LocksAreTakenRenewedAndReleased()
        Dim id = Queue("cat@example.com")
        Dim manager As New NotificationManager(DDA)
        Assert.That(manager.LockNotification(id), [Is].True)
        ' A held lock is refused even to the manager that took it.
        Assert.That(manager.LockNotification(id), [Is].False, "held by another processor")
        Assert.That(manager.ReLockNotification(id), [Is].False, "not this processor's")
        manager.ReleaseNotification(id)
        Assert.That(Field(id, "ProcessorLockTime"), [Is].EqualTo(DBNull.Value))
        ' After the release clears ProcessorLockTime, ReLockNotification succeeds.
        Assert.That(manager.ReLockNotification(id), [Is].True)
        ' Moves the lock time three hours back, so ReleaseTimedOutLocks runs against an aged lock.
        DDA.Update("NotificationMessages", Row("ProcessorLockTime", Now.AddHours(-3)), "NotificationMessageID = '" & id.ToString & "'")
        manager.ReleaseTimedOutLocks()
    End Sub

    <Test>
    Public Sub DeliveryGuaranteeAndUserConfirmation()
        Dim id = Queue("cat@example.com")
        NotificationManager.NotificationDeliveryGuaranteed(DDA, id)
        Assert.That(CBool(Field(id, "DeliveryGuaranteed")), [Is].True)
        ' Confirmation records user 42 and returns a redirect to the message's RedirectURL.
        Dim action = NotificationManager.NotificationUserConfimed(DDA, id, 42)
        Assert.That(action.DoRedirect AndAlso action.RedirectURL = "~/orders/7" AndAlso action.MessageID = id, [Is].True)
        Assert.That(Field(id, "UserConfirmedUserID"), [Is].EqualTo(42))
        ' An unknown message ID yields an action whose MessageID is Guid.Empty.
        Assert.That(NotificationManager.NotificationUserConfimed(DDA, Guid.NewGuid, 42).MessageID, [Is].EqualTo(Guid.Empty))
    End Sub
End Class
