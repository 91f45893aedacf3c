Imports BRALEVO.Helpers.Data
Imports BRALEVO.Notifier

''' <summary>
''' The caller's part of the notifier: an event with a rule that mails a distribution list of two people,
''' a monitor that delivers pending messages, and the event raised once.
''' </summary>
Module Program
    ''' <summary>
    ''' Builds a row from alternating names and values: Row("A", 1, "B", 2) gives A=1, B=2. An odd
    ''' count throws when it reads pairs(i + 1), and a repeated name throws in Dictionary.Add.
    ''' </summary>
    Private Function Row(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(CStr(pairs(i)), pairs(i + 1))
        Next
        Return d
    End Function

    Function Main() As Integer
        Dim dda As New DirectDataAccess("Notifier")
        dda.Insert("Events", Row("EventID", "OrderShipped", "Name", "Order shipped", "RedirectUrl", "~/orders"))
        dda.Insert("EventParameters", Row("EventID", "OrderShipped", "EventParameterID", "OrderNo"))
        ' The rule mails the distribution list "warehouse", whose members the loop below adds, so
        ' one rule reaches both people.
        dda.Insert("NotificationRules", Row("NotificationRuleID", Guid.NewGuid, "EventID", "OrderShipped", "RecipientType", "DistributionList",
                                            "RecipientID", "warehouse", "Severity", 2, "NotificationMethodID", "Email",
                                            "ShortMessage", "Order shipped", "Header", "Hello [NAME],", "Footer", "The shop"))
        For Each person In {"Ann", "Bob"}
            ' The id that Insert returns for each employee becomes that member's RecipientID, as
            ' text.
            Dim id = dda.Insert("Employees", Row("FirstName", person, "LastName", "Smith", "Email", person.ToLower & "@example.com"))
            dda.Insert("DistributionListMembers", Row("DistributionListID", "warehouse", "RecipientType", "Employee", "RecipientID", id.ToString))
        Next

        Using monitor As New PendingNotificationsMonitor(dda, "example")
            monitor.NotificationManager.EmailNotifierSettings.FromEmailAddress = "shop@localhost"
            monitor.PollingInterval = 500
            monitor.Start()
            ' The OrderNo value goes with the event as a name/value tuple, matching the parameter
            ' registered for OrderShipped above.
            Notifications.RaiseEvent(Nothing, dda, New Notifications.EventInfo With {.EventID = "OrderShipped", .NotificationText = "Order [LIVE_OrderNo] is on its way."},
                                     Tuple.Create("OrderNo", CObj("1001")))
            Dim deadline = Now.AddSeconds(60)
            ' Waits in 200 ms steps, for at most 60 seconds, until two messages (one per person)
            ' are completed and no longer locked, so the monitor isn't disposed in the middle of a
            ' delivery.
            Do While CInt(dda.ExecuteScalar("SELECT COUNT(*) FROM NotificationMessages WHERE IsCompleted = 1 AND ProcessorLockTime IS NULL")) < 2 AndAlso Now < deadline
                Threading.Thread.Sleep(200)
            Loop
        End Using

        Using r = dda.SelectData("SELECT RecipientType, RecipientID, Email, IsNotified, IsCompleted, FailedAttempts FROM NotificationMessages ORDER BY Email")
            While r.Read()
                Console.WriteLine(String.Format("{0} {1} <{2}> notified={3} completed={4} failed attempts={5}", r(0), r(1), r(2), r(3), r(4), r(5)))
            End While
        End Using
        Dim mails = IO.Directory.GetFiles("/tmp/notifier-example/mail", "*.eml")
        Console.WriteLine(mails.Length & " mail files in /tmp/notifier-example/mail")
        ' Exit code 0 only when exactly two mail files were written, one per recipient; any other
        ' count gives 1.
        Return If(mails.Length = 2, 0, 1)
    End Function
End Module
