' Stand-in for the GSM modem (a device), not a modem: it serves, on a pseudo-terminal, the AT
' commands that braneRen's smsversion1 sends, so the component's jobs run without hardware.
'
' Usage: mono Modem.exe LINK DATA
' LINK becomes a symbolic link to the pseudo-terminal's slave end: give it to smsversion1 as
' SerialPort. It runs until stopped. Like a modem with a fixed rate, it answers nothing while the
' line is not 115200 baud, 8 data bits, no parity, 1 stop bit. Each SMS sent is printed on
' standard output as NUMBER: TEXT.
'
' DATA is a text file, one record a line, fields split by |; blank lines and lines starting
' with # are skipped:
'   ID|MANUFACTURER|MODEL|FIRMWARE|IMEI|IMSI|OPERATOR
'   SMS|STORAGE|INDEX|STATUS|NUMBER|yy/MM/dd,hh:mm:ss+zz|TEXT   (STORAGE SM or ME)
'   BOOK|STORAGE|SIZE                                           (the phone book)
'   PB|SLOT|NUMBER|TYPE|NAME                                    (a phone book entry)
' State lives in memory: the file is only read at start.
Module Modem

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal link As String) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios() As Byte) As Integer
    Private Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal action As Integer, ByVal termios() As Byte) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal termios() As Byte)
    Private Declare Function cfgetospeed Lib "libc" (ByVal termios() As Byte) As UInteger

    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100
    Private Const B115200 As UInteger = &O10002, CSIZE As UInteger = &O60, CS8 As UInteger = &O60
    Private Const CSTOPB As UInteger = &O100, PARENB As UInteger = &O400

    Private ReadOnly Identity As New Dictionary(Of String, String)
    Private ReadOnly Messages As New List(Of String())
    Private ReadOnly Book As New Dictionary(Of Integer, String())
    Private BookStorage As String = "SM", BookSize As Integer
    Private Storage As String = "SM"
    Private SendTo As String, Body As New Text.StringBuilder
    Private Line As New Text.StringBuilder, SkipLf As Boolean, Reference As Integer
    Private Reply As New Text.StringBuilder

    Sub Main(ByVal args() As String)
        For Each record As String In IO.File.ReadAllLines(args(1))
            Dim f() As String = record.Split("|"c)
            Select Case f(0)
                Case "ID"
                    For i As Integer = 1 To 6
                        Identity({"AT+CGMI", "AT+CGMM", "AT+CGMR", "AT+CGSN", "AT+CIMI", "AT+COPS?"}(i - 1)) = f(i)
                    Next
                Case "SMS" : Messages.Add(f)
                Case "BOOK" : BookStorage = f(1) : BookSize = CInt(f(2))
                Case "PB" : Book(CInt(f(1))) = {f(2), f(3), f(4)}
            End Select
        Next

        Dim master As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IO.IOException("no pseudo-terminal")
        Dim slavePath As String = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(master))
        ' The slave end stays open here too, so the line lives through the port's opens and closes.
        Dim slave As Integer = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(63) As Byte
        tcgetattr(slave, termios) : cfmakeraw(termios) : tcsetattr(slave, 0, termios)
        IO.File.Delete(args(0))
        If symlink(slavePath, args(0)) <> 0 Then Throw New IO.IOException("cannot link " & args(0))

        Dim buffer(4095) As Byte
        Do
            Dim count As Integer = read(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then Threading.Thread.Sleep(10) : Continue Do
            tcgetattr(master, termios)
            Dim cflag As UInteger = BitConverter.ToUInt32(termios, 8)
            If cfgetospeed(termios) <> B115200 OrElse (cflag And CSIZE) <> CS8 OrElse (cflag And (CSTOPB Or PARENB)) <> 0 Then Continue Do
            For i As Integer = 0 To count - 1
                Feed(ChrW(buffer(i)))
            Next
            If Reply.Length > 0 Then
                Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(Reply.ToString())
                write(master, bytes, New IntPtr(bytes.Length))
                Reply.Clear()
            End If
        Loop
    End Sub

    Private Sub Feed(ByVal c As Char)
        Dim skip As Boolean = SkipLf AndAlso c = vbLf
        SkipLf = False
        If skip Then Return
        If SendTo IsNot Nothing Then
            If c = ChrW(26) Then
                Console.WriteLine(SendTo & ": " & Body.ToString().TrimEnd(ChrW(13), ChrW(10)))
                Reference += 1
                Answer("+CMGS: " & Reference)
                SendTo = Nothing
            ElseIf c = ChrW(27) Then
                Answer()
                SendTo = Nothing
            Else
                Body.Append(c)
            End If
        ElseIf c = vbCr Then
            Dim command As String = Line.ToString().Trim()
            Line.Clear()
            SkipLf = True
            If command <> "" Then Execute(command)
        ElseIf c <> ChrW(26) AndAlso c <> ChrW(27) Then
            Line.Append(c)
        End If
    End Sub

    ''' <summary>Frames the lines as a modem does and ends them in OK.</summary>
    Private Sub Answer(ByVal ParamArray lines() As String)
        For Each l As String In lines
            Reply.Append(vbCrLf & l & vbCrLf)
        Next
        Reply.Append(vbCrLf & "OK" & vbCrLf)
    End Sub

    Private Sub Fail(ByVal result As String)
        Reply.Append(vbCrLf & result & vbCrLf)
    End Sub

    ''' <summary>Splits AT arguments at the commas outside quotes, without the quotes.</summary>
    Private Function Fields(ByVal value As String) As List(Of String)
        Dim result As New List(Of String), field As New Text.StringBuilder, quoted As Boolean
        For Each c As Char In value
            If c = """"c Then
                quoted = Not quoted
            ElseIf c = ","c AndAlso Not quoted Then
                result.Add(field.ToString().Trim()) : field.Clear()
            Else
                field.Append(c)
            End If
        Next
        result.Add(field.ToString().Trim())
        Return result
    End Function

    Private Sub Execute(ByVal command As String)
        Dim name As String = command.ToUpperInvariant(), args As New List(Of String)
        Dim equals As Integer = command.IndexOf("="c)
        If equals >= 0 Then
            name = command.Substring(0, equals).Trim().ToUpperInvariant() & "="
            args = Fields(command.Substring(equals + 1))
        End If
        Dim number As Integer
        Dim numeric As Boolean = args.Count > 0 AndAlso Integer.TryParse(args(0), number)
        Select Case name
            Case "AT+CGMI", "AT+CGMM", "AT+CGMR", "AT+CGSN", "AT+CIMI"
                Answer(Identity(name))
            Case "AT+COPS?"
                Answer("+COPS: 0,0,""" & Identity(name) & """,2")
            Case "AT+CMGF="
                If args(0) = "1" Then Answer() Else Fail("ERROR")
            Case "AT+CPMS="
                If args(0) = "SM" OrElse args(0) = "ME" Then Storage = args(0) : Answer() Else Fail("+CMS ERROR: 302")
            Case "AT+CMGL="
                Dim lines As New List(Of String)
                For Each m As String() In Messages.FindAll(Function(x) x(1) = Storage AndAlso (args(0) = "ALL" OrElse x(3) = args(0)))
                    lines.Add("+CMGL: " & m(2) & ",""" & m(3) & """,""" & m(4) & """,,""" & m(5) & """" & vbCrLf & m(6))
                    If m(3) = "REC UNREAD" Then m(3) = "REC READ"
                Next
                Reply.Append(vbCrLf & String.Join(vbCrLf, lines) & If(lines.Count > 0, vbCrLf, ""))
                Answer()
            Case "AT+CMGD="
                If Messages.RemoveAll(Function(x) numeric AndAlso x(1) = Storage AndAlso CInt(x(2)) = number) > 0 Then Answer() Else Fail("+CMS ERROR: 321")
            Case "AT+CMGS="
                If Not Text.RegularExpressions.Regex.IsMatch(args(0), "^\+?[0-9]+$") Then
                    Fail("+CMS ERROR: 304")
                Else
                    SendTo = args(0) : Body.Clear()
                    Reply.Append(vbCrLf & "> ")
                End If
            Case "AT+CPBS="
                If args(0) = BookStorage Then Answer() Else Fail("+CME ERROR: 3")
            Case "AT+CPBR="
                If args(0) = "?" Then
                    Answer("+CPBR: (1-" & BookSize & "),40,18")
                ElseIf Not numeric OrElse number < 1 OrElse number > BookSize Then
                    Fail("+CME ERROR: 21")
                ElseIf Not Book.ContainsKey(number) Then
                    Answer()
                Else
                    Dim e() As String = Book(number)
                    Answer("+CPBR: " & number & ",""" & e(0) & """," & e(1) & ",""" & e(2) & """")
                End If
            Case "AT+CPBW="
                ' With the slot left out, the entry goes into the first free slot.
                If args(0) = "" Then number = Enumerable.Range(1, BookSize).FirstOrDefault(Function(n) Not Book.ContainsKey(n)) : numeric = True
                If numeric AndAlso number >= 1 AndAlso number <= BookSize AndAlso args.Count = 4 Then
                    Book(number) = {args(1), args(2), args(3)} : Answer()
                Else
                    Fail("+CME ERROR: 21")
                End If
            Case Else
                Fail("ERROR")
        End Select
    End Sub

End Module
