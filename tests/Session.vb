' Runs Form1 as the program opens it, in a temporary run folder that stands for the program's
' working folder; with device settings, the device stand-in (start.exe) serves the drive e: there.
' A timer closes the message boxes, keeping "title: text" of each, and hands each tick to the test.
Public Class Session
    Implements IDisposable

    Private ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(Session).Assembly.Location)
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "tcu-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Drive As String = IO.Path.Combine(Folder, "e:")
    Public ReadOnly Messages As New List(Of String)
    Public Form As Form1
    Public Journal As String

    Public Sub New(ParamArray i_device() As String)
        IO.Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        If i_device.Length = 0 Then Exit Sub
        IO.Directory.CreateDirectory(Drive)
        IO.File.Copy(IO.Path.Combine(Bin, "start.exe"), IO.Path.Combine(Drive, "start.exe"))
        Dim i_info As New Diagnostics.ProcessStartInfo("mono", """" & IO.Path.Combine(Drive, "start.exe") & """ /silent " & String.Join(" ", i_device))
        i_info.UseShellExecute = False
        i_info.WorkingDirectory = Drive
        Diagnostics.Process.Start(i_info)
        Do Until IO.File.Exists(IO.Path.Combine(Drive, "sslgate.url"))
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ' Opens a new Form1 and calls i_step on each tick until it returns True or the program exits.
    Public Sub Run(ByVal i_step As Func(Of Form1, Boolean))
        Dim i_log As String = IO.Path.Combine(Bin, "TokenContentUpdater.log")
        Dim i_start As Long = If(IO.File.Exists(i_log), New IO.FileInfo(i_log).Length, 0)
        Dim i_deadline As Date = Now.AddSeconds(60)
        Form = New Form1()
        Using i_timer As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler i_timer.Tick,
                Sub()
                    Dim i_boxes = Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                    For Each i_box As Form In i_boxes
                        Messages.Add(i_box.Text & ": " & CStr(i_box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(i_box)))
                        i_box.Close()
                    Next
                    If i_boxes.Count = 0 AndAlso (i_step(Form) OrElse Now > i_deadline) Then Form.Close()
                End Sub
            Application.Run(Form)
        End Using
        Assert.True(Now <= i_deadline, "the test's time ran out")
        Dim i_bytes() As Byte = IO.File.ReadAllBytes(i_log)
        Journal = System.Text.Encoding.UTF8.GetString(i_bytes, i_start, i_bytes.Length - i_start)
    End Sub

    ' Sends a command to the device stand-in (after LOGIN as user where i_login is set) and returns the answer.
    Public Function Device(ByVal i_command As String, Optional ByVal i_login As Boolean = False) As String
        Dim i_url As String = IO.File.ReadAllLines(IO.Path.Combine(Drive, "sslgate.url"))(1).Substring(4)
        Dim i_client As New Net.WebClient()
        If i_login Then
            Dim i_answer As String = i_client.UploadString(i_url, "id=LOGIN&user=user&pin=12345678")
            i_url = i_url.Substring(0, i_url.Length - 34) & i_answer.Substring(6, 34)
        End If
        Return i_client.UploadString(i_url, i_command)
    End Function

    ' A step: once the account and PIN fields show, types i_pin and clicks Button1, or presses Enter in
    ' the PIN field; then it waits until a message box has come and the prompt is back (or the program exits).
    Public Function Update(ByVal i_pin As String, Optional ByVal i_enter As Boolean = False) As Func(Of Form1, Boolean)
        Dim i_sent As Boolean
        Return Function(f)
                   If i_sent Then Return Messages.Count > 0 AndAlso f.Button1.Enabled
                   If Not f.TextBox1.Visible Then Return False
                   f.TextBox1.Text = i_pin
                   If i_enter Then
                       Dim i_enter_key() As Object = {Message.Create(f.TextBox1.Handle, &H102, New IntPtr(13), IntPtr.Zero)} 'WM_CHAR
                       f.BeginInvoke(New MethodInvoker(Sub() GetType(TextBox).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.TextBox1, i_enter_key)))
                   Else
                       Click(f.Button1)
                   End If
                   i_sent = True
                   Return False
               End Function
    End Function

    ' Clicks a button as the user does: from the message queue, not from within the test's own tick.
    Public Sub Click(ByVal i_button As Button)
        Form.BeginInvoke(New MethodInvoker(AddressOf i_button.PerformClick))
    End Sub

    Public Sub StopDevice()
        Diagnostics.Process.Start("pkill", "-f " & Folder).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopDevice()
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
