''' <summary>
''' One test a job of smsversion1, each on its own stand-in modem with stubs/modem.txt, plus the
''' error paths the jobs rest on. All in one class, so they run one at a time.
''' </summary>
Public Class SmsTests

    <Fact>
    Public Sub TrialLicenceHoldsAndAMissingPortStaysClosed()
        Using bench As New Bench(False)
            Assert.False(bench.Sms.IsLicensed())
            bench.Sms.SerialPort = "/no/such/port"
            bench.Sms.OpenSerialPort()
            Assert.False(bench.Sms.IsOpen())
            Assert.Equal({"ERROR"}, bench.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub OpenAndClose()
        Using bench As New Bench()
            Assert.True(bench.Sms.IsOpen())
            bench.Sms.CloseSerialPort()
            Assert.False(bench.Sms.IsOpen())
        End Using
    End Sub

    <Fact>
    Public Sub LineSettingsReachThePort()
        Using bench As New Bench()
            Assert.Equal("GM-200", bench.Sms.ModelInfo)
            bench.Sms.CloseSerialPort()
            bench.Sms.BaudRate = "9600"
            bench.Sms.OpenSerialPort()
            Assert.True(bench.Sms.IsOpen())
            Assert.Equal("", bench.Sms.ModelInfo)
            Assert.Null(bench.Sms.Network)
            Assert.False(bench.Sms.ReadPhoneBook())
        End Using
    End Sub

    <Fact>
    Public Sub InfoGivesTheModemIdentity()
        Using bench As New Bench()
            Assert.Equal("Acme Wireless", bench.Sms.Manufacturer)
            Assert.Equal("GM-200", bench.Sms.ModelInfo)
            Assert.Equal("GM200_R01.02", bench.Sms.Firmware)
            Assert.Equal("861234567890123", bench.Sms.IMEI)
            Assert.Equal("310260123456789", bench.Sms.IMSI)
            Assert.Equal("Example Net", bench.Sms.Network)
        End Using
    End Sub

    ''' <summary>
    ''' A blank number makes SendMessage return False and leaves no line on the modem's output. Sent
    ''' kills the modem, so it comes last, and its single line shows the trial footer put in front
    ''' of the text.
    ''' </summary>
    <Fact>
    Public Sub SendMessageSendsTheTrialFooterAndTheText()
        Using bench As New Bench()
            Assert.True(bench.Sms.SendMessage("Hello there", "+15550199"))
            Assert.False(bench.Sms.SendMessage("Nobody", ""))
            Assert.Equal("+15550199: Powered by : Sam Harlow [sam.harlow@mail.example]Hello there" & vbLf, bench.Sent())
        End Using
    End Sub

    <Fact>
    Public Sub ReadInboxByTypeAndMemory()
        Using bench As New Bench()
            Assert.True(bench.Sms.ReadInbox(smsversion1.ReadType.ReadNewMessage))
            Assert.Equal({"2", "5", "8"}, Listed(bench.Sms))
            Assert.Equal("REC UNREAD", bench.Sms.InboxReadStatusType(0))
            Assert.Equal("Call me back", bench.Sms.InboxReadTextMessage(0))
            Assert.Equal(1, bench.Boxes.Count)

            bench.Sms.ReadInbox()
            Assert.Equal({"1", "2", "3", "5"}, Listed(bench.Sms))
            Assert.Equal("REC READ", bench.Sms.InboxReadStatusType(1))
            ' Indexing the component returns a fixed trial text.
            Assert.Equal("NOT AVAILABLE IN TRIAL VERSION", bench.Sms(0))
            Assert.StartsWith("24/05/01 ", bench.Sms.InboxReadDateTime(0))

            ' With ME as memory type, only messages stored in ME are listed, here just index 1.
            bench.Sms.InboxMemoryType = "ME"
            bench.Sms.ReadInbox(smsversion1.ReadType.ReadAll)
            Assert.Equal({"1"}, Listed(bench.Sms))
            Assert.Equal("Stored on the phone", bench.Sms.InboxReadTextMessage(0))
        End Using
    End Sub

    <Fact>
    Public Sub ReadInboxOnAClosedPortIsEmpty()
        Using bench As New Bench(False)
            Assert.False(bench.Sms.ReadInbox())
            Assert.Equal(0, bench.Sms.InboxReadCount)
            Assert.Equal({"ERROR PORT"}, bench.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub InboxDeleteRemovesThatMessageOnly()
        Using bench As New Bench()
            bench.Sms.ReadInbox()
            Assert.False(bench.Sms.InboxDelete(4))
            Assert.True(bench.Sms.InboxDelete(3))
            bench.Sms.ReadInbox()
            Assert.Equal({"1", "2", "5", "6"}, Listed(bench.Sms))
        End Using
    End Sub

    <Fact>
    Public Sub InboxClearRemovesWhatTheLastReadListed()
        Using bench As New Bench()
            ' InboxClear removes what the preceding read listed; messages 6 and 8, absent from
            ' that list, remain.
            bench.Sms.ReadInbox()
            Assert.True(bench.Sms.InboxClear())
            bench.Sms.ReadInbox()
            Assert.Equal({"6", "8"}, Listed(bench.Sms))
        End Using
    End Sub

    <Fact>
    Public Sub PhoneBookReadAndWrite()
        Using bench As New Bench()
            ' Entries go into the first free slot: 4, then 6. Empty slots are skipped.
            Assert.True(bench.Sms.WritePhoneBook("+15550104", "Dave"))
            Assert.True(bench.Sms.ReadPhoneBook())
            Assert.Equal(6, bench.Sms.PhoneBookCount())
            Assert.Equal("2", bench.Sms.ContactID(1))
            Assert.Equal("Bob", bench.Sms.ContactName(1))
            Assert.Equal("5550102", bench.Sms.ContactNumber(1))
            Assert.Equal("Dave", bench.Sms.ContactName(3))
            Assert.True(bench.Sms.WritePhoneBook("+15550106", "Frank"))
            bench.Sms.ReadPhoneBook()
            ' After the second write the seven entries fill slots 1 to 7, so position i holds slot
            ' i + 1 and the IDs are the slot numbers.
            Assert.Equal({"1", "2", "3", "4", "5", "6", "7"}, Enumerable.Range(0, 7).Select(Function(i) bench.Sms.ContactID(i)))
            Assert.Equal("Frank", bench.Sms.ContactName(5))
            Assert.Equal("+15550106", bench.Sms.ContactNumber(5))
            Assert.Equal("Grace", bench.Sms.ContactName(6))
        End Using
    End Sub

    ''' <summary>
    ''' Collects the index of each message the last ReadInbox found, in list order, for comparing
    ''' against the expected sets.
    ''' </summary>
    Private Shared Function Listed(ByVal sms As smsversion1) As String()
        Return Enumerable.Range(0, CInt(sms.InboxReadCount)).Select(Function(i) sms.InboxReadSMSIndex(i)).ToArray()
    End Function

End Class
