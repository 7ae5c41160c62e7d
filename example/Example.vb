' Starts braneRen's smsversion1 on a modem: Example PORT COMMAND [ARGUMENTS]
'   info | send NUMBER TEXT | inbox [TYPE] [MEMORY] | delete INDEX | clear
'   contacts [STORAGE] | add NUMBER NAME
Module Example

    ''' <summary>
    ''' args(0) is the port and args(1) the command; later arguments are read by position without
    ''' checks, so a missing one throws IndexOutOfRangeException.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim sms As New smsversion1
        sms.SerialPort = args(0)
        sms.OpenSerialPort()
        ' OpenSerialPort shows its error in a box and does not throw.
        If Not sms.IsOpen() Then Return

        Select Case args(1)
            Case "info"
                Console.WriteLine("Manufacturer: " & sms.Manufacturer)
                Console.WriteLine("Model: " & sms.ModelInfo)
                Console.WriteLine("Firmware: " & sms.Firmware)
                Console.WriteLine("IMEI: " & sms.IMEI)
                Console.WriteLine("IMSI: " & sms.IMSI)
                Console.WriteLine("Network: " & sms.Network)
                Console.WriteLine("Licensed: " & sms.IsLicensed())
            Case "send"
                ' SendMessage takes the text before the number, so args(3) (TEXT) goes first and
                ' args(2) (NUMBER) second, the reverse of the command line.
                Console.WriteLine("Sent: " & sms.SendMessage(args(3), args(2)))
            Case "inbox"
                ' The memory type is set before ReadInbox runs, since the read uses it; TYPE is
                ' converted with CInt and is 0 when left out.
                If args.Length > 3 Then sms.InboxMemoryType = args(3)
                sms.ReadInbox(If(args.Length > 2, CInt(args(2)), 0))
                Console.WriteLine("Messages: " & sms.InboxReadCount)
                For i As Long = 0 To sms.InboxReadCount - 1
                    Console.WriteLine(String.Join(" | ", sms.InboxReadSMSIndex(i), sms.InboxReadStatusType(i),
                                                  sms.InboxReadDateTime(i), sms(i), sms.InboxReadTextMessage(i)))
                Next
            Case "delete"
                ' Delete and clear are each preceded by a ReadInbox, as the tests do; InboxClear
                ' removes what that read listed.
                sms.ReadInbox()
                Console.WriteLine("Deleted: " & sms.InboxDelete(CInt(args(2))))
            Case "clear"
                sms.ReadInbox()
                Console.WriteLine("Cleared: " & sms.InboxClear())
            Case "contacts"
                If args.Length > 2 Then sms.ReadPhoneBook(args(2)) Else sms.ReadPhoneBook()
                Console.WriteLine("Contacts: " & sms.PhoneBookCount())
                For i As Long = 0 To sms.PhoneBookCount() - 1
                    Console.WriteLine(String.Join(" | ", sms.ContactID(i), sms.ContactName(i), sms.ContactNumber(i)))
                Next
            Case "add"
                sms.ReadPhoneBook()
                Console.WriteLine("Saved: " & sms.WritePhoneBook(args(2), args(3)))
        End Select
        sms.CloseSerialPort()
    End Sub

End Module
