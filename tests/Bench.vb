''' <summary>
''' A smsversion1 on its own stand-in modem (stubs/Modem.exe with stubs/modem.txt), and a watcher
''' that closes each message box the component shows, keeping its caption in Boxes.
''' </summary>
Friend NotInheritable Class Bench
    Implements IDisposable

    Public ReadOnly Sms As New smsversion1
    Public ReadOnly Boxes As New List(Of String)
    Private ReadOnly m_Link As String = IO.Path.Combine(IO.Path.GetTempPath(), "modem-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Modem As Process
    Private m_Done As Boolean

    Sub New(Optional ByVal open As Boolean = True)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""",
            IO.Path.Combine(folder, "Modem.exe"), m_Link, IO.Path.Combine(folder, "modem.txt")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        m_Modem = Process.Start(info)
        Dim deadline As Date = Now.AddSeconds(20)
        Do Until IO.File.Exists(m_Link) OrElse m_Modem.HasExited OrElse Now > deadline
            Threading.Thread.Sleep(50)
        Loop
        Dim watcher As New Threading.Thread(AddressOf CloseBoxes)
        watcher.IsBackground = True
        watcher.Start()
        Sms.SerialPort = m_Link
        If open Then Sms.OpenSerialPort()
    End Sub

    Private Sub CloseBoxes()
        Dim closed As New HashSet(Of Windows.Forms.Form)
        Do Until m_Done
            Try
                For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                    If closed.Contains(box) Then Continue For
                    box.Invoke(Sub()
                                   Boxes.Add(box.Text)
                                   box.Close()
                               End Sub)
                    closed.Add(box)
                Next
            Catch ex As Exception
                ' A box not yet shown is closed on the next round.
            End Try
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Stops the modem and gives what it printed: a NUMBER: TEXT line for each SMS sent.</summary>
    Public Function Sent() As String
        If Not m_Modem.HasExited Then m_Modem.Kill()
        Return m_Modem.StandardOutput.ReadToEnd()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Done = True
        Sms.CloseSerialPort()
        Sent()
        IO.File.Delete(m_Link)
    End Sub

End Class
