' Turns application events into stored notification messages, writing one row per recipient for
' each matching rule. Callers fill an EventInfo and call RaiseEvent. The shared
' ApplicationEventOccurred event is handled inside the class, which starts a background thread
' running processEvent, so RaiseEvent returns before any database work happens. processEvent
' builds a Processor, which loads the event definition, gets the matching notification rules from
' the database, resolves each rule's recipients through AddToNotificationList, fills the message
' templates per recipient and inserts rows into NotificationMessages. The outcome, including any
' exception, is written back onto the ApplicationEventArgs that every handler receives.
Imports System.Threading
Imports BRALEVO.Helpers.Data
Imports BRALEVO.Helpers

''' <summary>
''' Example usage:
'''
''' Dim dda As DirectDataAccess = TryCast(Session("DDA"), DirectDataAccess)
''' If IsNothing(dda) = False Then
'''     Dim info As New Notifications.EventInfo()
'''     info.EventID = "eventOnline"
'''     info.EventTime = Now
'''     info.Parameters.Add(Tuple.Create(Of String, Object)("CustomerID", id))
'''     info.Parameters.Add(Tuple.Create(Of String, Object)("FileName", fName))
'''     info.FileIDs = String.Join(",", lstFileIDs.ToArray())
'''     info.Parameters.Add(Tuple.Create(Of String, Object)("CompanyName", ClientDetail.Row("CompanyName").ToString()))
'''     info.Parameters.Add(Tuple.Create(Of String, Object)("ClientFirstName", ClientDetail.Row("IndividualFirstName").ToString()))
'''     info.Parameters.Add(Tuple.Create(Of String, Object)("ClientLastName", ClientDetail.Row("IndividualLastName").ToString()))
'''     info.ExpireAfter = Now.AddDays(3)
'''     info.SendAfter = Now.AddHours(3)
'''     Notifications.RaiseEvent(Me, dda, info)
''' End If
''' </summary>
Public Class Notifications
    ''' <summary>
    ''' Carries one raised event to its handlers. RaiseEvent sets DDA and EventInfo. processEvent
    ''' sets Processor, IsProcessed, IsError and Exception later, on the background thread, so a
    ''' handler that reads them right after the event fires may still see their initial values.
    ''' </summary>
    Public Class ApplicationEventArgs
        Public Property DDA As DirectDataAccess
        Public Property EventInfo As New EventInfo
        Public Property IsProcessed As Boolean = False
        Public Property IsError As Boolean = False
        Public Property Exception As Exception
        Public Property Processor As Processor
    End Class

    ''' <summary>
    ''' Describes one occurrence of an event. EventID selects the Events row. SendAfter, FileIDs and
    ''' the calendar fields are stored unchanged with every message. When ExpireAfter is Nothing,
    ''' the processor's default replaces it for each rule.
    ''' </summary>
    Class EventInfo
        Public Property EventID As String
        ''' <summary>
        ''' Set when the object is created, so an EventInfo built early and raised later carries its
        ''' creation time unless the caller overwrites it.
        ''' </summary>
        Public Property EventTime As DateTime = Now
        ''' <summary>
        ''' Name/value pairs that fill [LIVE_name] tokens in the detailed message and are also sent,
        ''' serialized, to the rule-matching stored procedure.
        ''' </summary>
        Public Property Parameters As New EventParameters()
        ''' <summary>
        ''' Placed in the detailed e-mail body between the rule's header and footer.
        ''' </summary>
        Public Property NotificationText As String
        Public Property FileIDs As String
        Public Property ExpireAfter As Date?
        Public Property SendAfter As Date?
        Public Property CalendarStart As Date?
        Public Property CalendarEnd As Date?
        Public Property CalendarLocation As String
        Public Property CalendarBody As String
        ''' <summary>
        ''' Each of these IDs adds the related person only when both the event row's HasX column and
        ''' the rule's NotifyEventRelatedX column are true; an ID of Nothing adds no one.
        ''' </summary>
        Public Property CustomerID As Integer?
        Public Property CustomerContactID As Integer?
        Public Property VendorID As Integer?
        Public Property VendorContactID As Integer?
        Public Property EmployeeID As Integer?

    End Class

    ''' <summary>
    ''' Contact data of one resolved recipient. AddToNotificationList fills only company, names,
    ''' e-mail and phone, so the device fields stay Nothing and are inserted that way.
    ''' </summary>
    Class NotifyPersonDetail
        Public Property CompanyName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Phone As String
        Public Property Email As String
        Public Property DeviceType As String
        Public Property DeviceID As String
        Public Property DeviceToken As String
        Public Property DeviceRegistrationID As String
    End Class
    ''' <summary>
    ''' A plain list rather than a dictionary: a name may appear more than once, and lookups use
    ''' Find, so the first pair whose name matches case-insensitively wins.
    ''' </summary>
    Public Class EventParameters
        Inherits List(Of Tuple(Of String, Object))
    End Class

    ''' <summary>
    ''' Does the work for one EventInfo against one DirectDataAccess. Create it, optionally set
    ''' CompanyName and DefaultExpireNotificationTimeInHours, then call
    ''' ProcessAndCreateNotifications; each run clears and refills MatchingNotificationRuleIDs.
    ''' </summary>
    Class Processor
        Private _eventID As String
        ''' <summary>
        ''' Copied from the EventInfo in the constructor and used to look up both the Events row and
        ''' the matching rules; later changes to the EventInfo's EventID are not seen.
        ''' </summary>
        Public ReadOnly Property EventID As String
            Get
                Return _eventID
            End Get
        End Property

        Private _eventInfo As EventInfo
        Public ReadOnly Property EventInfo As EventInfo
            Get
                Return _eventInfo
            End Get
        End Property

        Private _CompanyName As String
        ''' <summary>
        ''' Used only as the company name of EMPLOYEE recipients, whose query has no company column;
        ''' it stays Nothing unless the caller sets it.
        ''' </summary>
        Public Property CompanyName As String
            Get
                Return _CompanyName
            End Get
            Set(value As String)
                _CompanyName = value
            End Set
        End Property

        Private _Parameters As EventParameters
        ''' <summary>
        ''' Starts as the same list instance as the EventInfo's Parameters, so pairs added to either
        ''' one after construction are seen by both.
        ''' </summary>
        Public Property Parameters As EventParameters
            Get
                Return _Parameters
            End Get
            Set(value As EventParameters)
                _Parameters = value
            End Set
        End Property

        Private _dda As DirectDataAccess
        Public ReadOnly Property DDA As DirectDataAccess
            Get
                Return _dda
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are required; a missing one throws before any field is set.
        ''' </summary>
        Public Sub New(DDA As DirectDataAccess, info As EventInfo)
            If IsNothing(DDA) = True Then
                Throw New Exception("No data access method specified.")
            End If

            If IsNothing(info) = True Then
                Throw New Exception("Event Information was not provided.")
            End If

            _eventID = info.EventID
            _Parameters = info.Parameters
            _dda = DDA
            _eventInfo = info
        End Sub
        ''' <summary>
        ''' Holds the rule ID of each row read from the matching-rules reader during the last run.
        ''' Each ID is added before the rule's notification method is checked, so a rule that then
        ''' fails is still listed.
        ''' </summary>
        Private _MatchingNotificationRuleIDs As New List(Of Guid)
        Public Property MatchingNotificationRuleIDs As List(Of Guid)
            Get
                Return _MatchingNotificationRuleIDs
            End Get
            Set(value As List(Of Guid))
                _MatchingNotificationRuleIDs = value
            End Set
        End Property

        ''' <summary>
        ''' Hours from processing time used as the expiry of every message when the EventInfo has no
        ''' ExpireAfter. With the default of 24, a rule processed at 10:00 gives an expiry of 10:00
        ''' the next day.
        ''' </summary>
        Private _DefaultExpireNotificationTimeInHours As Double = 24
        Public Property DefaultExpireNotificationTimeInHours As Double
            Get
                Return _DefaultExpireNotificationTimeInHours
            End Get
            Set(value As Double)
                _DefaultExpireNotificationTimeInHours = value
            End Set
        End Property

        Private _isProcessed As Boolean = False
        ''' <summary>
        ''' Runs the event through the rules in nested loops. For each matching rule it builds
        ''' message templates and collects recipients, then, per recipient, fills the templates and
        ''' inserts one NotificationMessages row. An exception at any level is rethrown unchanged,
        ''' so the first failure stops all remaining recipients and rules, while rows already
        ''' inserted stay in place. Nothing is done when the event row is missing or the event is
        ''' not enabled.
        ''' </summary>
        Public Sub ProcessAndCreateNotifications()
            ' Cleared first so the list reflects only this run when the same processor is run
            ' again.
            MatchingNotificationRuleIDs.Clear()
            Dim dtr As DataRow = GetEventDetails()
            If IsNothing(dtr) = False Then
                ' IsEnabled is checked in addition to the LicenseEnabled filter in
                ' GetEventDetails; both must hold before any rule is read.
                If ValueOrDefault(dtr("IsEnabled"), False) Then

                    ' This local EventID comes from the Events row and shadows the property; it is
                    ' the value stored with each message and passed to GetEventParameters.
                    Dim EventID As String = dtr("EventID").ToString()
                    Dim EventName As String = dtr("Name").ToString()
                    Dim EventDescription As String = dtr("Description").ToString()
                    Dim EventCategoryID As Guid
                    Guid.TryParse(dtr("EventCategoryID").ToString(), EventCategoryID)
                    Dim EventTime As Date

                    ' These flags say which kinds of related party the event can have; further
                    ' down, each is combined with the rule's own flag.
                    Dim EventHasAppointment As Boolean = ValueOrDefault(dtr("HasAppointment"), False)
                    Dim EventHasCustomer As Boolean = ValueOrDefault(dtr("HasCustomer"), False)
                    Dim EventHasCustomerContact As Boolean = ValueOrDefault(dtr("HasCustomerContact"), False)
                    Dim EventHasVendor As Boolean = ValueOrDefault(dtr("HasVendor"), False)
                    Dim EventHasVendorContact As Boolean = ValueOrDefault(dtr("HasVendorContact"), False)
                    Dim EventHasEmployee As Boolean = ValueOrDefault(dtr("HasEmployee"), False)
                    Dim EventRedirectUrl As String = dtr("RedirectUrl").ToString()
                    ' EventInfo here is the property, so the time comes from the caller's
                    ' EventInfo rather than from the Events row.
                    EventTime = ValueOrDefault(EventInfo.EventTime, Now)

                    Try
                        ' The stored procedure chooses the rules; this loop only builds and stores
                        ' messages for each row it returns. The reader stays open while the other
                        ' queries inside the loop run.
                        Using dtReader As IDataReader = GetMatchingNotificationRuleIDs()
                            While dtReader.Read()
                                Try
                                    Dim IsActive As Boolean
                                    Dim UserConfirmationNeeded As Boolean
                                    Dim RedirectUser As Boolean
                                    Dim AllowAttachments As Boolean
                                    Dim RecipientType As String
                                    Dim RecipientID As String
                                    Dim NotificationDescription As String
                                    Dim NotificationSeverity As Integer
                                    Dim EventNotificationRuleID As Guid
                                    Dim NotifyEventRelatedCustomer As Boolean
                                    Dim NotifyEventRelatedCustomerContact As Boolean
                                    Dim NotifyEventRelatedVendor As Boolean
                                    Dim NotifyEventRelatedVendorContact As Boolean
                                    Dim NotifiyEventRelatedEmployee As Boolean

                                    Guid.TryParse(dtReader("NotificationRuleID").ToString(), EventNotificationRuleID)
                                    RecipientType = dtReader("RecipientType").ToString()
                                    RecipientID = dtReader("RecipientID").ToString()
                                    NotificationDescription = dtReader("Description").ToString()
                                    ' This rule's severity; AddToNotificationList compares it with
                                    ' each person's own minimum.
                                    NotificationSeverity = ValueOrDefault(dtReader("Severity"), 0)

                                    Dim NotificationMethodId As String = dtReader("NotificationMethodID").ToString()
                                    Dim NotificationMessageShort As String = dtReader("ShortMessage").ToString()
                                    Dim NotificationMessageHeader As String = dtReader("Header").ToString()
                                    Dim NotificationMessageFooter As String = dtReader("Footer").ToString()
                                    AllowAttachments = ValueOrDefault(dtReader("AllowAttachments"), False)
                                    UserConfirmationNeeded = ValueOrDefault(dtReader("UserConfirmationNeeded"), False)
                                    RedirectUser = ValueOrDefault(dtReader("RedirectUser"), False)
                                    IsActive = ValueOrDefault(dtReader("IsActive"), False)
                                    ' A related party is notified only when the event can have
                                    ' that kind of party and the rule asks for it. For example,
                                    ' HasCustomer true with a rule flag of false gives False, so
                                    ' the customer is skipped even when CustomerID is set.
                                    NotifyEventRelatedCustomer = EventHasCustomer And CBool(ValueOrDefault(dtReader("NotifyEventRelatedCustomer"), False))
                                    NotifyEventRelatedCustomerContact = EventHasCustomerContact And CBool(ValueOrDefault(dtReader("NotifyEventRelatedCustomerContact"), False))
                                    NotifyEventRelatedVendor = EventHasVendor And CBool(ValueOrDefault(dtReader("NotifyEventRelatedVendor"), False))
                                    NotifyEventRelatedVendorContact = EventHasVendorContact And CBool(ValueOrDefault(dtReader("NotifyEventRelatedVendorContact"), False))
                                    NotifiyEventRelatedEmployee = EventHasEmployee And CBool(ValueOrDefault(dtReader("NotifiyEventRelatedEmployee"), False))

                                    ' SendAfter is passed through as it is, so Nothing stays
                                    ' Nothing in the inserted row.
                                    Dim NotifyAfter As Nullable(Of DateTime) = EventInfo.SendAfter
                                    Dim ExpireAfter As Nullable(Of DateTime)
                                    If EventInfo.ExpireAfter.HasValue = True Then
                                        ExpireAfter = EventInfo.ExpireAfter.Value
                                    Else
                                        ' Computed for each rule row, so rules processed a moment
                                        ' apart get slightly different expiry times.
                                        ExpireAfter = Now.AddHours(DefaultExpireNotificationTimeInHours)
                                    End If
                                    Dim EventFileIDs As String = EventInfo.FileIDs
                                    ' Each recipient's new message GUID is appended to this link,
                                    ' and the same GUID is stored as NotificationMessageID.
                                    Dim UserConfirmationLink As String = "~/confirmnotification?id="
                                    Dim CalendarStart As Nullable(Of DateTime) = EventInfo.CalendarStart
                                    Dim CalendarEnd As Nullable(Of DateTime) = EventInfo.CalendarEnd
                                    Dim CalendarLocation As String = EventInfo.CalendarLocation
                                    Dim CalendarBody As String = EventInfo.CalendarBody

                                    MatchingNotificationRuleIDs.Add(EventNotificationRuleID)

                                    Dim NotificationMethod As NotificationManager.NotificationMethod
                                    ' The parse ignores case, so a stored method ID of email or
                                    ' EMAIL both select Email; text that matches no member throws
                                    ' and ends the whole run.
                                    If [Enum].TryParse(NotificationMethodId, True, NotificationMethod) = False Then
                                        Throw New Exception("Invalid notification method defined in rule.")
                                    End If

                                    Dim NotificationMessageDetailed As String
                                    ' Email is the only method that gets a body; any other parsed
                                    ' method throws here, which stops processing of the remaining
                                    ' rules.
                                    Select Case NotificationMethod
                                        Case NotificationManager.NotificationMethod.Email
                                            NotificationMessageDetailed = ""
                                            ' Short texts longer than 250 characters are kept
                                            ' whole at the top of the detailed body and shortened
                                            ' for the short message. For a 300-character text, the
                                            ' detailed body starts with all 300 characters and
                                            ' three line breaks, then the header, while the short
                                            ' message is passed through EllipseString with a limit
                                            ' of 250.
                                            If NotificationMessageShort.Length > 250 Then
                                                NotificationMessageDetailed = NotificationMessageShort & vbCrLf & vbCrLf & vbCrLf
                                                NotificationMessageShort = EllipseString(NotificationMessageShort, 250)
                                            End If

                                            NotificationMessageDetailed = NotificationMessageDetailed & NotificationMessageHeader & vbCrLf & vbCrLf
                                            NotificationMessageDetailed = NotificationMessageDetailed & Me.EventInfo.NotificationText & vbCrLf & vbCrLf
                                            ' The token added here is replaced per recipient with
                                            ' the confirmation link; a rule's short text, header
                                            ' or footer that contains the same token is filled the
                                            ' same way.
                                            If UserConfirmationNeeded = True Then
                                                NotificationMessageDetailed = NotificationMessageDetailed & "Please click here [USERCONFIRMATIONLINK]" & vbCrLf & vbCrLf
                                            End If
                                            NotificationMessageDetailed = NotificationMessageDetailed & NotificationMessageFooter & vbCrLf

                                        Case Else
                                            Throw New Exception("Notification method """ & NotificationMethod.ToString() & """ not implemented.")
                                    End Select

                                    ' Each entry holds a recipient type, an ID and person details.
                                    ' AddToNotificationList appends without checking for repeats,
                                    ' so a person reached both as a related party and through the
                                    ' rule's recipient gets one message per entry.
                                    Dim ListOfDistinctRecipients = New List(Of Tuple(Of String, String, NotifyPersonDetail))

                                    ' For CustomerID 42 with both flags true, all contacts of
                                    ' client 42 above the severity threshold are added as
                                    ' CUSTOMERCONTACT entries.
                                    If EventInfo.CustomerID IsNot Nothing And NotifyEventRelatedCustomer = True Then
                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, "CUSTOMER", EventInfo.CustomerID.ToString())
                                    End If
                                    If EventInfo.CustomerContactID IsNot Nothing And NotifyEventRelatedCustomerContact = True Then
                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, "CUSTOMERCONTACT", EventInfo.CustomerContactID.ToString())
                                    End If
                                    If EventInfo.VendorID IsNot Nothing And NotifyEventRelatedVendor = True Then
                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, "VENDOR", EventInfo.VendorID.ToString())
                                    End If
                                    If EventInfo.VendorContactID IsNot Nothing And NotifyEventRelatedVendorContact = True Then
                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, "VENDORCONTACT", EventInfo.VendorContactID.ToString())
                                    End If
                                    If EventInfo.EmployeeID IsNot Nothing And NotifiyEventRelatedEmployee = True Then
                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, "EMPLOYEE", EventInfo.EmployeeID.ToString())
                                    End If

                                    ' An empty RecipientType means the rule adds no fixed
                                    ' recipient, which leaves only the event-related parties.
                                    If RecipientType <> "" Then
                                        Select Case RecipientType.ToUpper()
                                            ' A distribution list is expanded one level: each
                                            ' member row goes through AddToNotificationList with
                                            ' its own type upper-cased. A member whose type is not
                                            ' one of the five cases handled there adds no one.
                                            Case "DISTRIBUTIONLIST"
                                                Dim listValues As New Dictionary(Of String, Object)
                                                listValues.Add("DistributionListID", RecipientID)
                                                Using emdtrLst As IDataReader = DDA.SelectData("SELECT * FROM DistributionListMembers dl WHERE dl.DistributionListID = @DistributionListID", listValues)
                                                    While emdtrLst.Read()
                                                        AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, emdtrLst("RecipientType").ToString().ToUpper(), emdtrLst("RecipientID").ToString())
                                                    End While
                                                    emdtrLst.Close()
                                                End Using
                                            Case Else
                                                ' Upper-casing lets rules store types in any case,
                                                ' since AddToNotificationList compares them against
                                                ' upper-case names.
                                                Dim RecipientTypeFormatted As String = RecipientType.ToUpper()
                                                AddToNotificationList(ListOfDistinctRecipients, NotificationSeverity, RecipientTypeFormatted, RecipientID)
                                        End Select
                                    End If

                                    ' The templates are saved because each recipient's
                                    ' replacements overwrite the working strings; every pass of
                                    ' the loop below starts again from these.
                                    Dim NotificationMessageShortTemplate As String = NotificationMessageShort
                                    Dim NotificationMessageDetailedTemplate As String = NotificationMessageDetailed

                                    For Each notifyRecipient As Tuple(Of String, String, NotifyPersonDetail) In ListOfDistinctRecipients

                                        Try
                                            NotificationMessageShort = NotificationMessageShortTemplate
                                            NotificationMessageDetailed = NotificationMessageDetailedTemplate

                                            ' The same GUID becomes the row's
                                            ' NotificationMessageID and the id in the confirmation
                                            ' link, so a confirmation can be matched to its row.
                                            Dim notificationMessageID As Guid = Guid.NewGuid()  'Generate new ID for this message

                                            Dim personDetail As NotifyPersonDetail
                                            Dim ToRecipientType As String
                                            Dim ToRecipientID As String

                                            ToRecipientType = notifyRecipient.Item1
                                            ToRecipientID = notifyRecipient.Item2
                                            personDetail = notifyRecipient.Item3

                                            Dim RecipientCompanyName As String = personDetail.CompanyName
                                            Dim RecipientFirstName As String = personDetail.FirstName
                                            Dim RecipientLastName As String = personDetail.LastName
                                            Dim RecipientPhone As String = personDetail.Phone
                                            Dim RecipientEmail As String = personDetail.Email
                                            Dim RecipientDeviceType As String = personDetail.DeviceType
                                            Dim RecipientDeviceID As String = personDetail.DeviceID
                                            Dim RecipientDeviceToken As String = personDetail.DeviceToken
                                            Dim RecipientDeviceRegistrationID As String = personDetail.DeviceRegistrationID

                                            'Compose MESSAGE

                                            NotificationMessageShort = NotificationMessageShort.Replace("[COMPANYNAME]", RecipientCompanyName)
                                            ' In these replacements a Nothing value deletes the
                                            ' token, as String.Replace does. [NAME] becomes a
                                            ' single space when both names are empty.
                                            NotificationMessageShort = NotificationMessageShort.Replace("[FIRSTNAME]", RecipientFirstName)
                                            NotificationMessageShort = NotificationMessageShort.Replace("[LASTNAME]", RecipientLastName)
                                            NotificationMessageShort = NotificationMessageShort.Replace("[NAME]", RecipientFirstName & " " & RecipientLastName)
                                            NotificationMessageShort = NotificationMessageShort.Replace("[EMAIL]", RecipientEmail)
                                            NotificationMessageShort = NotificationMessageShort.Replace("[PHONE]", RecipientPhone)
                                            NotificationMessageShort = NotificationMessageShort.Replace("[USERCONFIRMATIONLINK]", UserConfirmationLink & notificationMessageID.ToString())

                                            ' The detailed text gets the same recipient tokens
                                            ' filled. Only the detailed text receives the [LIVE_
                                            ' and [RULE_ replacements below, so any such tokens in
                                            ' the short message stay as written.
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[COMPANYNAME]", RecipientCompanyName)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[FIRSTNAME]", RecipientFirstName)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[LASTNAME]", RecipientLastName)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[NAME]", RecipientFirstName & " " & RecipientLastName)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[EMAIL]", RecipientEmail)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[PHONE]", RecipientPhone)
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace("[USERCONFIRMATIONLINK]", UserConfirmationLink & notificationMessageID.ToString())


                                            ' Rule parameters go first: for each one, [LIVE_name]
                                            ' takes the caller's value for that name and
                                            ' [RULE_name] takes the rule's stored Value. The
                                            ' lookup ignores case but the token replacement does
                                            ' not. For a rule parameter Amount with Value 100 and
                                            ' a caller pair amount = 250, [LIVE_Amount] becomes
                                            ' 250 and [RULE_Amount] becomes 100.
                                            Using emParamReader As IDataReader = GetNotificationRuleParameters(EventNotificationRuleID.ToString())
                                                While emParamReader.Read()
                                                    Dim par = Parameters.Find(Function(item) (item.Item1.ToLower() = emParamReader("EventParameterID").ToString().ToLower()))
                                                    If par IsNot Nothing Then
                                                        NotificationMessageDetailed = NotificationMessageDetailed.Replace("[LIVE_" & emParamReader("EventParameterID").ToString() & "]", par.Item2.ToString())
                                                    Else
                                                        ' A live value the caller did not supply removes the
                                                        ' token instead of leaving it visible.
                                                        NotificationMessageDetailed = NotificationMessageDetailed.Replace("[LIVE_" & emParamReader("EventParameterID").ToString() & "]", "")
                                                    End If
                                                    NotificationMessageDetailed = NotificationMessageDetailed.Replace("[RULE_" & emParamReader("EventParameterID").ToString() & "]", emParamReader("Value").ToString())
                                                End While
                                                emParamReader.Close()
                                            End Using


                                            ' The event's declared parameters are applied after
                                            ' the rule's. Any [RULE_name] still left at this point
                                            ' has no rule value and is removed, and [LIVE_name]
                                            ' tokens for parameters the rule does not list are
                                            ' filled too. Running this pass first would blank
                                            ' [RULE_ tokens that the rule could have filled.
                                            Using emParamReader As IDataReader = GetEventParameters(EventID)
                                                While emParamReader.Read()
                                                    Dim par = Parameters.Find(Function(item) (item.Item1.ToLower() = emParamReader("EventParameterID").ToString().ToLower()))
                                                    If par IsNot Nothing Then
                                                        NotificationMessageDetailed = NotificationMessageDetailed.Replace("[LIVE_" & emParamReader("EventParameterID").ToString() & "]", par.Item2.ToString())
                                                    Else
                                                        NotificationMessageDetailed = NotificationMessageDetailed.Replace("[LIVE_" & emParamReader("EventParameterID").ToString() & "]", "")
                                                    End If
                                                    NotificationMessageDetailed = NotificationMessageDetailed.Replace("[RULE_" & emParamReader("EventParameterID").ToString() & "]", "")
                                                End While
                                                emParamReader.Close()
                                            End Using

                                            ' Each CRLF keeps its line break and gains an HTML
                                            ' break, so A, CRLF, B becomes A, CRLF, <br />B. It
                                            ' runs last so that line breaks coming from parameter
                                            ' values are converted too; the short message is left
                                            ' unconverted.
                                            NotificationMessageDetailed = NotificationMessageDetailed.Replace(vbCrLf, vbCrLf & "<br />")

                                            ' Column names for the NotificationMessages insert.
                                            ' The values are the per-recipient texts and contact
                                            ' data plus event-level data that is the same for
                                            ' every row of this rule.
                                            Dim messageValues As New Dictionary(Of String, Object)
                                            messageValues.Add("NotificationMessageID", notificationMessageID)
                                            messageValues.Add("EventID", EventID)
                                            messageValues.Add("EventTime", EventTime)
                                            messageValues.Add("NotificationMethodID", NotificationMethodId)
                                            messageValues.Add("NotifyAfter", NotifyAfter)
                                            messageValues.Add("NotificationExpiryDate", ExpireAfter)
                                            messageValues.Add("UserConfirmationNeeded", UserConfirmationNeeded)
                                            messageValues.Add("RecipientType", ToRecipientType)
                                            messageValues.Add("RecipientID", ToRecipientID)
                                            messageValues.Add("FirstName", RecipientFirstName)
                                            messageValues.Add("LastName", RecipientLastName)
                                            messageValues.Add("Phone", RecipientPhone)
                                            messageValues.Add("Email", RecipientEmail)
                                            messageValues.Add("DeviceType", RecipientDeviceType)
                                            messageValues.Add("DeviceID", RecipientDeviceID)
                                            messageValues.Add("DeviceToken", RecipientDeviceToken)
                                            messageValues.Add("DeviceRegistrationID", RecipientDeviceRegistrationID)

                                            messageValues.Add("ShortMessage", NotificationMessageShort)
                                            messageValues.Add("DetailedMessage", NotificationMessageDetailed)

                                            ' FileIDs and the calendar fields come straight from
                                            ' EventInfo and are identical for every row of the
                                            ' event.
                                            messageValues.Add("FileIDs", EventFileIDs)
                                            messageValues.Add("CalendarStart", CalendarStart)
                                            messageValues.Add("CalendarEnd", CalendarEnd)
                                            messageValues.Add("CalendarLocation", CalendarLocation)

                                            ' The redirect URL comes from the Events row, not from
                                            ' the rule.
                                            messageValues.Add("RedirectURL", EventRedirectUrl)

                                            messageValues.Add("CreatedDate", Now)
                                            messageValues.Add("IsReady", True)
                                            DDA.Insert("NotificationMessages", messageValues)

                                        Catch ex As Exception
                                            Throw
                                        End Try
                                    Next

                                Catch ex As Exception
                                    Throw
                                End Try


                            End While
                        End Using
                    Catch ex As Exception
                        Throw
                    End Try
                End If
            End If

            ' Also reached when no event row was found or the event was disabled; it is not
            ' reached when an exception leaves the method.
            _isProcessed = True
        End Sub

        'Used to add the detailed notificationlist, the person's details by coll
        Private Function AddToNotificationList(ByRef lst As List(Of Tuple(Of String, String, NotifyPersonDetail)), Severity As Integer, RecipientType As String, RecipientID As String) As List(Of Tuple(Of String, String, NotifyPersonDetail))
            ' Resolves one recipient type and ID into person entries appended to lst. It keeps
            ' only people whose ReceiveNotificationMinSeverity is strictly below Severity: with
            ' Severity 3, a person with minimum 2 is added and one with minimum 3 is not. The
            ' return value is the same list, which callers ignore because they rely on the ByRef
            ' argument. Types not listed below add nothing.
            If lst Is Nothing Then
                lst = New List(Of Tuple(Of String, String, NotifyPersonDetail))
            End If

            ' Used by the single-row cases; the CUSTOMER case creates a fresh object per row so
            ' that its entries do not share one instance.
            Dim personDetail As New NotifyPersonDetail

            Dim sqlValues As New Dictionary(Of String, Object)
            sqlValues.Add("RecipientID", RecipientID)

            ' The cases compare upper-case strings exactly, which is why callers upper-case types
            ' before calling.
            Select Case RecipientType
                ' A customer expands to every contact belonging to that client, each stored as a
                ' CUSTOMERCONTACT entry. When the client has no company name, the SQL falls back
                ' to the individual's first and last name joined by a space.
                Case "CUSTOMER"
                    Using dtr As IDataReader = DDA.SelectData("SELECT cc.*, (CASE WHEN ISNULL(CompanyName,'') = '' THEN ISNULL(IndividualFirstName,'') + ' ' + ISNULL(IndividualLastName,'') ELSE CompanyName END) AS CompanyName FROM Contacts cc INNER JOIN Clients c ON c.ID = cc.BelongsTo WHERE cc.BelongsTo = @RecipientID", sqlValues)
                        While dtr.Read()
                            If Severity > CInt(ValueOrDefault(dtr("ReceiveNotificationMinSeverity"), 0)) Then
                                personDetail = New NotifyPersonDetail
                                personDetail.CompanyName = dtr("CompanyName").ToString()
                                personDetail.FirstName = dtr("FirstName").ToString()
                                personDetail.LastName = dtr("LastName").ToString()
                                personDetail.Email = dtr("Email").ToString()
                                personDetail.Phone = dtr("Phone_Mobile").ToString()
                                lst.Add(Tuple.Create("CUSTOMERCONTACT", dtr("CustomerContactID").ToString(), personDetail))
                            End If
                        End While
                    End Using
                    Return lst
                ' Reads one contact by its own ID; a missing row adds nothing.
                Case "CUSTOMERCONTACT"
                    Using dtr As IDataReader = DDA.SelectData("SELECT cc.*, (CASE WHEN ISNULL(CompanyName,'') = '' THEN ISNULL(IndividualFirstName,'') + ' ' + ISNULL(IndividualLastName,'') ELSE CompanyName END) AS CompanyName FROM Contacts cc INNER JOIN Clients c ON c.ID = cc.BelongsTo WHERE cc.ID = @RecipientID", sqlValues)
                        If dtr.Read() = True Then
                            If Severity > CInt(ValueOrDefault(dtr("ReceiveNotificationMinSeverity"), 0)) Then
                                personDetail.CompanyName = dtr("CompanyName").ToString()
                                personDetail.FirstName = dtr("FirstName").ToString()
                                personDetail.LastName = dtr("LastName").ToString()
                                personDetail.Email = dtr("Email").ToString()
                                personDetail.Phone = dtr("Phone_Mobile").ToString()
                                lst.Add(Tuple.Create("CUSTOMERCONTACT", dtr("CustomerContactID").ToString(), personDetail))
                            End If
                        End If
                    End Using
                    Return lst
                ' A vendor yields only the first contact row the query returns, whereas CUSTOMER
                ' takes all contacts.
                Case "VENDOR"
                    Using dtr As IDataReader = DDA.SelectData("SELECT vc.*, v.Name AS CompanyName FROM VendorContacts vc INNER JOIN Vendors v ON v.VendorID = vc.VendorID WHERE vc.VendorID = @RecipientID", sqlValues)
                        If dtr.Read() = True Then
                            If Severity > CInt(ValueOrDefault(dtr("ReceiveNotificationMinSeverity"), 0)) Then
                                personDetail.CompanyName = dtr("CompanyName").ToString()
                                personDetail.FirstName = dtr("FirstName").ToString()
                                personDetail.LastName = dtr("LastName").ToString()
                                personDetail.Email = dtr("Email").ToString()
                                ' Vendor contacts and employees take their phone from PhoneCell,
                                ' while customer contacts use Phone_Mobile.
                                personDetail.Phone = dtr("PhoneCell").ToString()
                                lst.Add(Tuple.Create("VENDORCONTACT", dtr("VendorContactID").ToString(), personDetail))
                            End If
                        End If
                    End Using
                    Return lst
                Case "VENDORCONTACT"
                    Using dtr As IDataReader = DDA.SelectData("SELECT vc.*, v.Name AS CompanyName FROM VendorContacts vc INNER JOIN Vendors v ON v.VendorID = vc.VendorID WHERE vc.VendorContactID = @RecipientID", sqlValues)
                        If dtr.Read() = True Then
                            If Severity > CInt(ValueOrDefault(dtr("ReceiveNotificationMinSeverity"), 0)) Then
                                personDetail.CompanyName = dtr("CompanyName").ToString()
                                personDetail.FirstName = dtr("FirstName").ToString()
                                personDetail.LastName = dtr("LastName").ToString()
                                personDetail.Email = dtr("Email").ToString()
                                personDetail.Phone = dtr("PhoneCell").ToString()
                                lst.Add(Tuple.Create("VENDORCONTACT", dtr("VendorContactID").ToString(), personDetail))
                            End If
                        End If
                    End Using
                    Return lst
                ' Employees get the Processor's CompanyName, since the Employees query has no
                ' company column.
                Case "EMPLOYEE"
                    Using dtr As IDataReader = DDA.SelectData("SELECT * FROM Employees emp WHERE emp.EmployeeID = @RecipientID", sqlValues)
                        If dtr.Read() = True Then
                            If Severity > CInt(ValueOrDefault(dtr("ReceiveNotificationMinSeverity"), 0)) Then
                                personDetail.CompanyName = CompanyName
                                personDetail.FirstName = dtr("FirstName").ToString()
                                personDetail.LastName = dtr("LastName").ToString()
                                personDetail.Email = dtr("Email").ToString()
                                personDetail.Phone = dtr("PhoneCell").ToString()
                                lst.Add(Tuple.Create("EMPLOYEE", dtr("EmployeeID").ToString(), personDetail))
                            End If
                        End If
                    End Using
                    Return lst
            End Select

            ' Reached for types that have no case above, such as a distribution list listed inside
            ' another one.
            Return lst
        End Function


        ''' <summary>
        ''' Finds an event only when LicenseEnabled is 1, with NULL counted as 0. The row from
        ''' FirstOrNothing is returned as it is, and when it is Nothing,
        ''' ProcessAndCreateNotifications skips all work.
        ''' </summary>
        Function GetEventDetails() As DataRow
            'Lees het event uit
            Dim emValues As New Dictionary(Of String, Object)
            emValues.Add("EventID", EventID)

            Dim tbl As DataTable = ToDataTable(DDA.SelectData("SELECT * FROM Events WHERE EventID=@EventID AND ISNULL(LicenseEnabled,0)=1", emValues))
            Dim dtr As DataRow = FirstOrNothing(tbl)
            Return dtr
        End Function


        ''' <summary>
        ''' Rule matching happens in the Notifications_GetMatchingRules stored procedure, which
        ''' receives the event ID and the parameters flattened by DictionaryToString. The returned
        ''' reader is left open for the caller, which disposes of it with Using.
        ''' </summary>
        Function GetMatchingNotificationRuleIDs() As IDataReader
            Dim emValues As New Dictionary(Of String, Object)
            emValues.Add("EventID", EventID)
            emValues.Add("Params", DictionaryToString(Parameters))
            Return DDA.ExecuteStoredProcedure("Notifications_GetMatchingRules", emValues)
        End Function

        ''' <summary>
        ''' Lists the parameters declared for the event; ProcessAndCreateNotifications uses them to
        ''' fill remaining [LIVE_ tokens and remove remaining [RULE_ tokens.
        ''' </summary>
        Function GetEventParameters(EventID As String) As IDataReader
            Dim sql As String = "SELECT * FROM EventParameters WHERE EventID = @EventID "
            Dim emValues As New Dictionary(Of String, Object)
            emValues.Add("EventID", EventID)
            Return DDA.SelectData(sql, emValues)
        End Function

        ''' <summary>
        ''' Rows carry EventParameterID and Value; the rule GUID is passed in its string form.
        ''' </summary>
        Function GetNotificationRuleParameters(NotificationRuleID As String) As IDataReader
            Dim sql As String = "SELECT * FROM NotificationRulesParameters WHERE NotificationRuleID = @NotificationRuleID "
            Dim emValues As New Dictionary(Of String, Object)
            emValues.Add("NotificationRuleID", NotificationRuleID)
            Return DDA.SelectData(sql, emValues)
        End Function
    End Class

    ''' <summary>
    ''' Appends the extra pairs to the caller's EventInfo.Parameters before raising, so the caller's
    ''' object is changed, and raising the same EventInfo twice adds the pairs twice.
    ''' </summary>
    Public Shared Sub [RaiseEvent](sender As Object, DDA As DirectDataAccess, EventInfo As EventInfo, ParamArray ParameterValues As Tuple(Of String, Object)())

        For Each param As Tuple(Of String, Object) In ParameterValues
            EventInfo.Parameters.Add(param)
        Next

        RaiseEvent ApplicationEventOccurred(sender, New ApplicationEventArgs() With {.DDA = DDA, .EventInfo = EventInfo})

    End Sub

    Public Shared Sub [RaiseEvent](sender As Object, DDA As DirectDataAccess, eventInfo As EventInfo)
        RaiseEvent ApplicationEventOccurred(sender, New ApplicationEventArgs() With {.DDA = DDA, .EventInfo = eventInfo})
    End Sub


    ''' <summary>
    ''' Raised by both RaiseEvent overloads and handled by the class's own shared handler below; any
    ''' other handler attached to it receives the same args object.
    ''' </summary>
    Public Shared Event ApplicationEventOccurred(sender As Object, args As ApplicationEventArgs)

    ''' <summary>
    ''' Processing runs on a new background thread, so RaiseEvent returns at once and process
    ''' shutdown does not wait for unfinished notifications. The args object is shared with the
    ''' raiser and with other handlers, and it is updated from that thread.
    ''' </summary>
    Private Shared Sub Notifications_ApplicationEventOccurred(sender As Object, args As ApplicationEventArgs) Handles Me.ApplicationEventOccurred
        Dim t As New Thread(Sub() processEvent(sender, args))
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Pairs a recipient kind with an ID; its enum lists the same six kinds that the processor
    ''' handles as upper-case strings.
    ''' </summary>
    Public Class Recipient
        Enum RecipientTypes
            Customer
            CustomerContact
            Vendor
            VendorContact
            Employee
            DistributionList
        End Enum
        Public Property RecipientType As RecipientTypes
        Public Property RecipientID As Object

    End Class
    ''' <summary>
    ''' Catches every exception, including the constructor's checks for a missing DDA or EventInfo,
    ''' and records it on args instead of rethrowing, so failures on the background thread show only
    ''' through IsError and Exception.
    ''' </summary>
    Public Shared Sub processEvent(sender As Object, args As ApplicationEventArgs)
        Try
            ' The Processor is stored on args before it runs, so its MatchingNotificationRuleIDs
            ' stay reachable even when processing fails.
            Dim p As New Processor(args.DDA, args.EventInfo)
            args.Processor = p
            p.ProcessAndCreateNotifications()
            args.IsProcessed = True
        Catch ex As Exception
            args.IsError = True
            args.Exception = ex
        End Try
    End Sub

End Class
