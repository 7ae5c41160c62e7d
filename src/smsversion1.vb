''' <summary>
''' Drives a GSM modem over a serial port with text-mode AT commands to send SMS, list and delete
''' stored messages, read and write phone book entries and query identity strings. Each operation
''' writes a command, sleeps a fixed time and takes whatever ReadExisting has collected, so a reply
''' is judged by searching it for "OK" or "ERROR" rather than by waiting for a terminator. ReadInbox
''' fills five parallel lists kept in step by position, which the InboxRead properties, InboxDelete
''' and InboxClear then read, so it must run after OpenSerialPort and before them. ReadPhoneBook
''' likewise fills three parallel lists read by the Contact properties and PhoneBookCount. Port
''' settings live in fields and reach the port only when OpenSerialPort opens it.
''' </summary>
Public NotInheritable Class smsversion1

#Region "INITIALIZATION"

    ''' <summary>
    ''' The values match the Int32 cases that ReadInbox selects on: 0 lists every message, 1 unread
    ''' ones and 2 read ones.
    ''' </summary>
    Public Enum ReadType
        ReadAll = 0
        ReadNewMessage = 1
        ReadMessage = 2
    End Enum

    ''' <summary>
    ''' Created once in the constructor and shared by every method, so all commands and replies pass
    ''' through this single port object.
    ''' </summary>
    Private WithEvents m_SerialPort As System.IO.Ports.SerialPort
    Private m_ErrorDescription As System.IO.Ports.SerialError
    ''' <summary>
    ''' Held as strings and converted implicitly when OpenSerialPort assigns them, so a non-numeric
    ''' value fails there and is reported in a message box.
    ''' </summary>
    Private m_BaudRate As String = "115200"
    Private m_DataBits As String = "8"
    Private m_Parity As System.IO.Ports.Parity = IO.Ports.Parity.None
    Private m_StopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.One
    ''' <summary>
    ''' Used until the SerialPort property sets another name; the port name can only be changed
    ''' while the port is closed.
    ''' </summary>
    Private m_DefaultPort As String = "COM6"

    'Phone Book
    'Storage for Phone Book
    Private mContactID As ArrayList
    Private mContactName As ArrayList
    Private mContactNumber As ArrayList
    Private mMaxRange As Long
    Private mEndRange As Long

    ''' <summary>
    ''' Filled by ReadPhoneBook; entry i of each list belongs to the same phone book slot.
    ''' </summary>
    Private StorePhoneBookID As New ArrayList
    Private StorePhoneBookName As New ArrayList
    Private StorePhoneBookMobileNo As New ArrayList
    Private TotalPhoneBookCount As Long = 0 'Default Value

    'Message Storage
    Private m_StrDataFromPort() As String = Nothing
    Private m_StrMessageArray() As String = Nothing
    Private m_StrTextMessageArray() As String = Nothing
    ''' <summary>
    ''' Scratch buffer for the latest reply; nearly every method overwrites it, so it only means
    ''' something right after a read.
    ''' </summary>
    Private receivedData As String
    Private m_InboxMemoryType As String = "SM"
    'InBox
    'Info/INbox
    Private m_InboxDateTimeList As ArrayList = New ArrayList
    Private m_InboxMobileNoList As ArrayList = New ArrayList
    Private m_InboxTextMessageList As ArrayList = New ArrayList
    Private m_InboxIndex As ArrayList = New ArrayList
    Private m_InboxRecordType As ArrayList = New ArrayList
    Private m_InboxCount As Long = 0

    'Info
    Private m_ModelInfo As String
    Private m_FirmWare As String
    Private m_IMEI As String
    Private m_IMSI As String
    Private m_Manufacturer As String
    Private m_Network As String

    Sub New()
        m_SerialPort = New IO.Ports.SerialPort
        m_SerialPort.PortName = m_DefaultPort
    End Sub

    Public Property SerialPort() As String
        Get
            Return m_SerialPort.PortName
        End Get
        Set(ByVal value As String)
            m_SerialPort.PortName = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Removes double quotes and control characters so a value placed inside a quoted AT argument
    ''' cannot close the quote or end the command with a CR; for example a"b&lt;CR&gt;c becomes abc,
    ''' and Nothing becomes an empty string.
    ''' </summary>
    Private Function AtParameter(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If c <> """"c AndAlso Not Char.IsControl(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads with no delay and without appending a CR, so it returns only what has already arrived;
    ''' any exception gives an empty string.
    ''' </summary>
    Private Function ModemInfo(ByVal ATCommand As String) As String
        Dim strInfo As String = String.Empty
        Try
            m_SerialPort.Write(ATCommand)
            strInfo = m_SerialPort.ReadExisting
        Catch ex As Exception

        End Try

        Return strInfo
    End Function

    ''' <summary>
    ''' Maps a modem storage index to its position in m_InboxIndex, returned as a string. With
    ''' {"3","7"}, "7" gives "1". An index that is not in the list gives "-1".
    ''' </summary>
    Private Function FindSMSIndex(ByVal Index As String) As String

        Dim count As Long = 0

        For count = 0 To (m_InboxIndex.Count - 1)
            ' The list holds strings, so this is a text comparison: a caller's Int32 7 becomes "7"
            ' and matches "7" but not "07".
            If Index = m_InboxIndex.Item(count) Then
                Return count
            End If
        Next
        Return -1

    End Function


    'InBOXCLEARALL
    Public Function InboxClear() As Boolean
        ' Sends CMGD for every index the last ReadInbox listed, without reading any reply; the
        ' lists are left as they were, and a closed port returns False.
        If Me.IsOpen() = True Then
            Dim count As Long = 0
            For count = 0 To m_InboxIndex.Count - 1
                m_SerialPort.Write("AT+CMGD=" & m_InboxIndex.Item(count) & vbCr)
            Next
            Me.AboutME()
            Return True
        End If
    End Function

    Public Function InboxDelete(ByVal SMSIndex As Int32) As Boolean
        If Me.IsOpen() Then
            ' An index that the last ReadInbox did not list deletes nothing.
            If FindSMSIndex(SMSIndex) < 0 Then Return False
            ' The pause and the bare CR before the command let any earlier reply or partial input
            ' settle first.
            System.Threading.Thread.Sleep(200)
            m_SerialPort.WriteLine(vbCr)
            ' FindSMSIndex gives the list position, which turns back into the stored index text;
            ' delete flag 0 removes only the message at that index.
            m_SerialPort.Write("AT+CMGD=" & m_InboxIndex(FindSMSIndex(SMSIndex)) & ", 0 " & vbCr)
            System.Threading.Thread.Sleep(200)
            m_SerialPort.WriteLine(vbCr)
            receivedData = m_SerialPort.ReadExisting()
            ' Split yields one piece when "ERROR" is absent: "OK" gives UBound 0 and True, while
            ' "+CMS ERROR: 500" gives UBound 1 and False. The inbox lists still hold the message
            ' until the next ReadInbox.
            Return UBound(Split(receivedData, "ERROR")) = 0
        End If
    End Function


    Public Function SendMessage(ByVal TextMessage As String, ByVal DestinationNo As String) As Boolean

        If Me.IsOpen() Then

            ' Text mode is set first so CMGS below takes a number and plain text; the pause lets
            ' the modem send its prompt before the body.
            m_SerialPort.WriteLine("AT+CMGF=1" & vbCr)
            System.Threading.Thread.Sleep(200)
            m_SerialPort.WriteLine("AT+CMGS=""" & AtParameter(DestinationNo) & """" & vbCr)
            System.Threading.Thread.Sleep(200)

            'You can Check if the Component is REGISTERED or not.
            If Me.IsLicensed Then
                ' In text mode Ctrl-Z (26) submits the message and Esc (27) cancels it, so both
                ' are removed from the body and only the trailing Chr(26) submits.
                m_SerialPort.Write(Replace(Replace(TextMessage, Chr(26), ""), Chr(27), "") & vbCrLf & Chr(26))
            Else
                ' Without a license a fixed credit line is put before the body, so the sent text
                ' is longer than TextMessage.
                m_SerialPort.Write("Powered by : Sam Harlow [sam.harlow@mail.example]" & Replace(Replace(TextMessage, Chr(26), ""), Chr(27), "") & vbCrLf & Chr(26))
            End If

            System.Threading.Thread.Sleep(200)

            ' Only the 200 ms after submission is read, so True means no "ERROR" arrived in that
            ' window, not that the network accepted the message.
            receivedData = m_SerialPort.ReadExisting()
            Dim result() As String = Split(receivedData, "ERROR")
            'If Mobile SIM isnt Available then the Result Will be Error
            If UBound(result) = 0 Then
                Return True
            Else
                Return False
            End If
        Else
            'Error Port
            Me.AboutME()
        End If
    End Function


    Public Sub CloseSerialPort()
        If m_SerialPort.IsOpen Then
            m_SerialPort.Close()
        End If
    End Sub

    ''' <summary>
    ''' Settings changed while the port is open take effect only after CloseSerialPort and another
    ''' call here.
    ''' </summary>
    Public Sub OpenSerialPort()

        If Not m_SerialPort.IsOpen Then
            Try
                m_SerialPort.BaudRate = m_BaudRate
                m_SerialPort.DataBits = m_DataBits
                m_SerialPort.Parity = m_Parity
                m_SerialPort.StopBits = m_StopBits
                m_SerialPort.Open()
            Catch ex As Exception
                ' On failure the port stays closed and nothing is returned; callers find out
                ' through IsOpen.
                MsgBox(ex.Message, MsgBoxStyle.Information, "ERROR")
                Exit Sub
            End Try
        End If

    End Sub

    Public Function IsOpen() As Boolean
        Try
            If Not m_SerialPort.IsOpen Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Gates the trial limits in SendMessage, ReadInbox and InboxReadPhone by comparing LicenseNo()
    ''' with a fixed key.
    ''' </summary>
    Public Function IsLicensed() As Boolean

        Dim value As Boolean = False

        If LicenseNo() = "1234" Then
            Return True
        End If
        Return value

    End Function


    Public Function LicenseNo(ByVal LicenseType As String, ByVal LicenseKey As String) As String
        Return "1234x"
    End Function


    Public Function LicenseNo() As String
        Return "1234x"
    End Function

    ''' <summary>
    ''' Every info property calls this with a fresh query; a 100 ms wait follows each command.
    ''' </summary>
    Private Function GetModemInfo(ByVal ATCommand As String) As String

        Dim pieces() As String
        Dim quoted() As String

        m_SerialPort.Write(ATCommand & vbCr)
        System.Threading.Thread.Sleep(100)
        receivedData = m_SerialPort.ReadExisting
        Select Case ATCommand
            Case "AT+COPS?"
                ' A COPS? reply has the operator name as its first quoted field, element 1 after
                ' splitting on quotes; a reply with no quote leaves the Select and returns
                ' Nothing.
                quoted = Split(receivedData, """")
                If quoted.Count > 1 Then
                    Return Replace(quoted(1), vbCr, "")
                End If
            Case Else
                ' Unsolicited ^BOOT and ^RSSI markers and commas become CR breaks so that such
                ' text is cut into separate pieces rather than merged into the answer.
                receivedData = Replace(receivedData, "^BOOT:", vbCr)
                receivedData = Replace(receivedData, ",", vbCr)
                receivedData = Replace(receivedData, "^RSSI:", vbCr)
                pieces = Split(receivedData, vbCr)

                Dim count As Long = 0
                Dim MyLen As Long
                Dim HowLong As Long = 0
                Dim OutString As String
                Dim SearchResult As Long = 0

                ' The longest piece wins, the first one on a tie: for
                ' "AT+CGSN<CR><CR><LF>12345678<CR><LF>" the piece "<LF>12345678" (9 characters)
                ' beats the 7-character echo.
                For count = 0 To pieces.Count - 1
                    MyLen = Len(pieces(count))
                    If MyLen > HowLong Then
                        HowLong = MyLen
                        SearchResult = count
                    End If
                Next
                OutString = Trim(Replace(pieces(SearchResult), vbCr, ""))
                ' Splitting on CR alone leaves each line's LF at its start, and Trim only removes
                ' spaces, so the first character is dropped here: "<LF>12345678" becomes
                ' "12345678".
                OutString = Mid(OutString, 2, Len(OutString))
                Return OutString
        End Select
    End Function
    'InboxReadAll

    Public Function ReadInbox(Optional ByVal ReadTypes As Int32 = 0) As Boolean
        Dim ReadAT As String = String.Empty
        ' Any other value leaves ReadAT empty, so nothing is requested and the entries are parsed
        ' from whatever reply arrives.
        Select Case ReadTypes
            Case 0 'ReadAll
                ReadAT = "AT+CMGL=""ALL""" & vbCr
            Case 1
                ReadAT = "AT+CMGL=""REC UNREAD""" & vbCr
            Case 2
                ReadAT = "AT+CMGL=""REC READ""" & vbCr
        End Select

        ' Cleared before the port check, so a closed port also leaves the lists empty.
        m_InboxDateTimeList.Clear()
        m_InboxMobileNoList.Clear()
        m_InboxTextMessageList.Clear()
        m_InboxIndex.Clear()
        m_InboxRecordType.Clear()
        m_InboxCount = 0

        If Me.IsOpen() Then
            With m_SerialPort
                ' Selects the storage given by InboxMemoryType for the listing that follows; its
                ' reply is read only to discard it.
                .Write("AT+CPMS = """ & AtParameter(Me.InboxMemoryType) & """" & vbCr)
                System.Threading.Thread.Sleep(200)
                receivedData = .ReadExisting()
                .Write("AT+CMGF=1" & vbCr)
                System.Threading.Thread.Sleep(200)
                receivedData = .ReadExisting
                receivedData = .ReadExisting
                .Write(ReadAT)
                System.Threading.Thread.Sleep(200)
                receivedData = .ReadExisting()
            End With
            Dim Counter As Long = 1
            ' Entries start at element 1 because element 0 holds the echo and anything else before
            ' the first header.
            m_StrDataFromPort = Split(receivedData, "+CMGL: ")
            System.Threading.Thread.Sleep(200)
            'if no record the ubound will be -1 so the While to be triggered wont run.
            While Counter <= UBound(m_StrDataFromPort)
                Dim tempDateTime As String
                Dim tempMobileNo As String
                Dim tempTextMessage As String
                Dim tempIndex As String
                Dim tempRecordType As String

                ' A text-mode header such as 3,"REC
                ' READ","+123",,"yy/MM/dd,hh:mm:ss+zz"<CR><LF>body splits on commas into index,
                ' status, number, name, date and then time plus body, because the timestamp holds
                ' a comma.
                m_StrMessageArray = Split(m_StrDataFromPort(Counter), ",")

                ' From here to the end of the function a failing step, such as a missing field or
                ' an unparsable time, is skipped and the entry is still added.
                On Error Resume Next
                Dim day As String
                ' The first 8 characters of field 5 are hh:mm:ss; FormatDateTime rewrites them in
                ' the system's long time format.
                day = Mid(m_StrMessageArray(5), 1, 8)
                day = FormatDateTime(day, DateFormat.LongTime)

                tempIndex = m_StrMessageArray(0)
                tempRecordType = Replace(m_StrMessageArray(1), """", "")
                tempMobileNo = Replace(m_StrMessageArray(2), """", "")

                tempDateTime = Replace(m_StrMessageArray(4), """", "")
                tempDateTime = tempDateTime & " " & day

                ' The body is the line after the header, the second piece when field 5 is split on
                ' CRLF.
                Dim temp() As String = Split(m_StrMessageArray(5), vbCrLf)
                tempTextMessage = Replace(temp(1), vbCr, " ")
                Dim others As String = ""

                'DIFFERENTIATES SOME SYMBOLS ON TEXTMESSAGE
                If m_StrMessageArray.Length > 5 Then
                    For i As Integer = 6 To m_StrMessageArray.Length
                        others = others & "," & m_StrMessageArray(i)
                    Next
                End If

                tempTextMessage = tempTextMessage & others

                tempTextMessage = Replace(tempTextMessage, vbCr, " ")
                tempTextMessage = Replace(tempTextMessage, vbCrLf, "")

                ' The text is cut at the first "OK", then at "ERROR", then at the first LF,
                ' dropping the trailing result code and any later lines; a body such as "Call me
                ' OK?" is therefore stored as "Call me ".
                Dim okParts() As String = Split(tempTextMessage, "OK")
                Dim errorParts() As String = Split(okParts(0), "ERROR")
                Dim lines() As String = Split(errorParts(0), vbLf)
                tempTextMessage = lines(0)

                m_InboxDateTimeList.Add(tempDateTime)
                m_InboxMobileNoList.Add(tempMobileNo)
                m_InboxTextMessageList.Add(tempTextMessage)
                m_InboxIndex.Add(tempIndex)
                m_InboxRecordType.Add(tempRecordType)

                Counter = Counter + 1
                m_InboxCount = m_InboxCount + 1

                ' Counter reaches 5 after the fourth entry, so without a license at most four
                ' messages are listed.
                If Not Me.IsLicensed Then
                    If Counter = 5 Then
                        Exit While
                    End If
                End If

            End While

            Me.AboutME()
            Return True
        Else
            ' A closed port shows this box and returns False.
            MsgBox("Invalid Port!Make sure your port is available", MsgBoxStyle.Information, "ERROR PORT")
            Exit Function
        End If

    End Function

    Public ReadOnly Property InboxReadCount() As Long
        Get
            'Returns the Count of All Received Messages in INBOX
            Try
                ' Comparing a Long with Nothing compares it with 0, so both branches return the
                ' same count.
                If m_InboxCount <> Nothing Then
                    Return m_InboxCount
                Else
                    Return 0
                End If
            Catch ex As Exception
                Exit Property
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The default property, so instance(i) gives the sender of message i, for i from 0 to
    ''' InboxReadCount - 1; without a license it returns a fixed notice instead.
    ''' </summary>
    Default Public ReadOnly Property InboxReadPhone(ByVal Number As Long) As String
        Get
            If Me.IsLicensed Then
                Return m_InboxMobileNoList(Number)
            Else
                Return "NOT AVAILABLE IN TRIAL VERSION"
            End If

        End Get
    End Property

    ''' <summary>
    ''' The status text from the header with its quotes removed, such as REC READ.
    ''' </summary>
    Public ReadOnly Property InboxReadStatusType(ByVal Number As Long) As String
        Get
            Return m_InboxRecordType(Number)
        End Get
    End Property

    Public ReadOnly Property InboxReadTextMessage(ByVal Number As Long) As String
        Get
            Return m_InboxTextMessageList(Number)
        End Get
    End Property

    ''' <summary>
    ''' Read by the next ReadInbox, which strips quotes and control characters before sending it in
    ''' CPMS.
    ''' </summary>
    Public Property InboxMemoryType() As String
        Get
            Return m_InboxMemoryType
        End Get
        Set(ByVal value As String)
            m_InboxMemoryType = value
        End Set
    End Property

    Public ReadOnly Property InboxReadDateTime(ByVal Number As Long) As String
        Get
            Return m_InboxDateTimeList(Number)
        End Get
    End Property

    ''' <summary>
    ''' The modem storage index as text; InboxDelete takes this number, not the list position.
    ''' </summary>
    Public ReadOnly Property InboxReadSMSIndex(ByVal NUMBER As Long) As String
        Get
            Return m_InboxIndex.Item(NUMBER)
        End Get
    End Property

    'Info
    Public ReadOnly Property ModelInfo() As String
        Get
            Return Me.GetModemInfo("AT+CGMM")
        End Get
    End Property
    Public ReadOnly Property Firmware() As String
        Get
            Return Me.GetModemInfo("AT+CGMR")
        End Get
    End Property
    Public ReadOnly Property IMEI() As String
        Get
            Return Me.GetModemInfo("AT+CGSN")
        End Get
    End Property

    Public ReadOnly Property IMSI() As String
        Get
            Return Me.GetModemInfo("AT+CIMI")
        End Get
    End Property

    Public ReadOnly Property Manufacturer() As String
        Get
            Return Me.GetModemInfo("AT+CGMI")
        End Get
    End Property

    Public ReadOnly Property Network() As String
        Get
            Return Me.GetModemInfo("AT+COPS?")
        End Get
    End Property

    'SETTINGS
    Public Property Databits() As String
        Get
            Return m_DataBits
        End Get
        Set(ByVal value As String)
            m_DataBits = value
        End Set
    End Property

    Public Property BaudRate() As String
        Get
            Return m_BaudRate
        End Get
        Set(ByVal value As String)
            m_BaudRate = value
        End Set
    End Property

    Public Property StopBits() As System.IO.Ports.StopBits
        Get
            Return m_StopBits
        End Get
        Set(ByVal value As System.IO.Ports.StopBits)
            m_StopBits = value
        End Set
    End Property

    Public Property Parity() As System.IO.Ports.Parity
        Get
            Return m_Parity
        End Get
        Set(ByVal value As System.IO.Ports.Parity)
            m_Parity = value
        End Set
    End Property

    'ABOUT ME
    Public Sub AboutME()
        MsgBox("Powered By : Sam Harlow [sam.harlow@mail.example]" & vbCr & "braneRen v1.0 @2011")
    End Sub

    ''' <summary>
    ''' Valid positions run from 0 to PhoneBookCount - 1; anything else throws from the ArrayList.
    ''' </summary>
    Public ReadOnly Property ContactID(ByVal number As Long) As String
        Get
            Return StorePhoneBookID.Item(number)
        End Get
    End Property

    Public ReadOnly Property ContactName(ByVal number As Long) As String
        Get
            Return StorePhoneBookName.Item(number)
        End Get
    End Property

    Public ReadOnly Property ContactNumber(ByVal number As Long) As String
        Get
            Return StorePhoneBookMobileNo.Item(number)
        End Get
    End Property

    ''' <summary>
    ''' Returns False with no message when the port is closed.
    ''' </summary>
    Public Function WritePhoneBook(ByVal ContactNo As String, ByVal ContactName As String) As Boolean

        If Me.IsOpen Then

            ' The slot is left out, so the modem writes the new entry into its first free slot.
            m_SerialPort.Write("AT+CPBW=,""" & AtParameter(ContactNo) & """,128,""" & AtParameter(ContactName) & """" & vbCr)
            System.Threading.Thread.Sleep(50)
            receivedData = m_SerialPort.ReadExisting

            Dim strerror() As String
            strerror = Split(receivedData, "OK")
            ' More than one piece means "OK" arrived in the 50 ms window: "<CR><LF>OK<CR><LF>"
            ' splits in two and counts as saved.
            If strerror.Length <> 1 Then
                MsgBox("Saved Succesfully!", MsgBoxStyle.Information)
                Return True
            Else
                MsgBox("Data has not been Saved!Please Try it again!", MsgBoxStyle.Information)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False when the port is closed or no numeric range is found; the lists are cleared
    ''' only once the port is known to be open.
    ''' </summary>
    Public Function ReadPhoneBook(Optional ByVal Storage As String = "SM") As Boolean

        If Me.IsOpen() Then
            'PhoneBook Storages
            StorePhoneBookID.Clear()
            StorePhoneBookName.Clear()
            StorePhoneBookMobileNo.Clear()
            TotalPhoneBookCount = 0

            'Storage SIM, EDIAL, EMA, SM(SIM No. Storage)
            m_SerialPort.Write("AT+CPBS=""" & AtParameter(Storage) & """" & vbCr)
            receivedData = m_SerialPort.ReadExisting
            System.Threading.Thread.Sleep(50)
            'Determine no. of Storage e.g ----> (0-999)
            m_SerialPort.Write("AT+CPBR=?" & vbCr)
            System.Threading.Thread.Sleep(50)
            receivedData = m_SerialPort.ReadExisting
            ' For "+CPBR: (1-250),40,14" the piece after "-" is "250),40,14" and the text before
            ' ")" gives 250 as the highest slot.
            Dim PBCount() As String = Split(receivedData, "-")
            ' Without a range, as when the modem answers ERROR, nothing is read.
            If UBound(PBCount) < 1 Then Return False
            Dim RangeToNum() As String = Split(PBCount(1), ")")
            'Must Have Dim 
            Dim result() As String = Nothing
            Dim temp() As String = Nothing
            Dim tempID As String = ""
            Dim tempName As String = ""
            Dim tempMobileNo As String = ""

            If IsNumeric(RangeToNum(0)) Then
                Dim convertedMaxRange As Long = RangeToNum(0)
                ' Every slot is queried in turn with a 10 ms wait, so 250 slots take at least 2.5
                ' seconds.
                For counter As Long = 1 To convertedMaxRange
                    m_SerialPort.Write("AT+CPBR=" & counter & vbCr)
                    System.Threading.Thread.Sleep(10)
                    receivedData = m_SerialPort.ReadExisting
                    result = Split(receivedData, "+CPBR: ")
                    'Result Output 1!
                    Dim strerror() As String
                    ' A "+CME ERROR:" ahead of any entry ends the scan, and the entries read so
                    ' far are kept.
                    strerror = Split(result(0), "+CME ERROR:")
                    If strerror.Length <> 1 Then
                        Exit For
                    Else
                        ' For "+CPBR: 5,"12345",129,"Ann"<CR><LF>" the second piece splits into id
                        ' 5, number, type and name; the name is cut at its first CR and at any
                        ' comma inside it.
                        If result.Length = 1 Then
                            temp = Split(result(0), ",")
                        Else
                            temp = Split(result(1), ",")
                        End If
                        ' An empty slot answers only OK, and a cut-off reply has fewer fields:
                        ' neither is added.
                        If temp.Length < 4 Then Continue For

                        For resultIndex As Long = 0 To result.Length - 1
                            'Assign
                            tempID = temp(0)
                            tempName = temp(3)
                            tempName = Replace(tempName, """", "")
                            tempName = Split(tempName, vbCr)(0)
                            tempMobileNo = Replace(temp(1), """", "")
                        Next
                    End If

                    ' Only slots with an entry are added, so TotalPhoneBookCount counts filled slots.
                    StorePhoneBookID.Add(tempID)
                    StorePhoneBookName.Add(tempName)
                    StorePhoneBookMobileNo.Add(tempMobileNo)

                    TotalPhoneBookCount = TotalPhoneBookCount + 1

                Next
                ' Returns True once the scan ends, whether it covered the full range or stopped on
                ' an error.
                Return True

            End If

        End If

    End Function

    ''' <summary>
    ''' Equals the length of each phone book list after the last ReadPhoneBook.
    ''' </summary>
    Public Function PhoneBookCount() As Long
        Return TotalPhoneBookCount
    End Function

End Class
