Imports System.Web

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Globals"
    ''' <summary>
    ''' Target firmware version and build. TryUpdate compares the device's reported values against
    ''' them, and after the reboot UpdateFW requires the device to report exactly these two numbers.
    ''' </summary>
    Const CURRENT_FW_VERSION As Long = 505
    Const CURRENT_FW_BUILD As Long = 23

    ''' <summary>
    ''' Counter for the waiting animation in TimerProc. Only its low two bits are used, so each tick
    ''' adds 1 to 4 dots in a repeating cycle.
    ''' </summary>
    Private g_anima As Long
    ''' <summary>
    ''' Set by LoadDevinfo when "BU" appears anywhere after the "_VT" marker. TryUpdate uses it to
    ''' pick image 2 or 6 instead of 1 or 5.
    ''' </summary>
    Private g_button As Boolean
    ''' <summary>
    ''' A single character taken from the devcfg value. TryUpdate supports only "T" and "A"; any
    ''' other value, including an empty one, counts as an unsupported platform.
    ''' </summary>
    Private g_cpu_type As String
    Private g_fw_build As Long
    Private g_fw_version As Long
    ''' <summary>
    ''' Selects the text TimerProc shows while searching. UpdateFW clears it during the reboot wait
    ''' so the status reads as an update in progress, then sets it again afterwards.
    ''' </summary>
    Private g_first_search As Boolean
    ''' <summary>
    ''' Base URL read from the gateway .url file, ending with "/vpnkeylocal/". POST appends a
    ''' session path to it.
    ''' </summary>
    Private g_http_address As String
    ''' <summary>
    ''' g_sid0 is the session path used before login (POST with i_sid = 0). g_sid1 is the
    ''' 34-character token from CmdLogin, used for every POST with a nonzero i_sid.
    ''' </summary>
    Private g_sid0 As String
    Private g_sid1 As String
    ''' <summary>
    ''' Root of the drive where the .url file was found, for example "e:\". StartStartExe launches
    ''' the gateway programs from here.
    ''' </summary>
    Private g_sslgate_path As String
    ''' <summary>
    ''' Holds the account text chosen in ComboBox1, which CmdLogin sends as user=. The PIN itself is
    ''' read from TextBox1.
    ''' </summary>
    Private g_pin As String
    Private g_serial As String
    ''' <summary>
    ''' TimerProc scans drives only while this is False. UpdateFW resets it to False after a reboot
    ''' starts and then spins until TimerProc sets it back to True.
    ''' </summary>
    Private g_token_connected As Boolean
    ''' <summary>
    ''' Re-entrancy guard. TimerProc calls Application.DoEvents, which can dispatch another timer
    ''' tick while a scan is still running.
    ''' </summary>
    Private g_timer_buzy As Boolean
    Private g_app_name As String
    ''' <summary>
    ''' Certificates that UpdImpl passes to ProcessCert one by one, in array order.
    ''' </summary>
    Private g_certs() As cert_t
    ''' <summary>
    ''' Seven firmware images. The image number used by TryUpdate (1 to 7) is stored at that number
    ''' minus 1.
    ''' </summary>
    Private g_updates() As upd_t
    ''' <summary>
    ''' Saved {start, size} pairs of enclosing progress windows. Every ProgressBarDivide must be
    ''' matched by one ProgressBarDivComplete; a Pop on an empty stack throws.
    ''' </summary>
    Private g_progress As New Stack(Of Double())
    ''' <summary>
    ''' The current progress window in bar units. It starts as the whole bar, 0 to 100.
    ''' </summary>
    Private g_progress_start As Double
    Private g_progress_size As Double = 100

    ''' <summary>
    ''' name appears only in journal lines. serial is the lookup key for GET_CERT_ID, and data is
    ''' the PEM text sent with SET_CERT_D_ID.
    ''' </summary>
    Private Structure cert_t
        Dim name As String
        Dim serial As String
        Dim data As String
    End Structure

    Private Structure upd_t
        Dim name As String
        Dim data As String
    End Structure

    'Является обязательной для конструктора форм
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Win32 HideCaret, used to keep the read-only status box from showing a blinking caret.
    ''' </summary>
    Private Declare Function HideCaret Lib "user32" (ByVal wHandle As Integer) As Integer

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
#End Region

#Region "EventHandlers"
    ''' <summary>
    ''' Runs the whole update synchronously on the UI thread; responsiveness comes from the DoEvents
    ''' calls inside. PrintWait disables the inputs first, and they are re-enabled here if UpdImpl
    ''' returns rather than exiting the application.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        g_pin = ComboBox1.Text
        PrintWait()
        UpdImpl()
        Button1.Enabled = True
        ComboBox1.Enabled = True
        TextBox1.Enabled = True
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shows the about text, building the target version from the two constants, for example
    ''' "505.23".
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        MsgBox("Настоящая утилита предназначена для обновления устройств VPN-Key-TLS в стандартном исполнении и исполнении с кнопкой с версиями прошивки 406, 407, 408, 503 или 505 до версии прошивки " & CURRENT_FW_VERSION & "." & CURRENT_FW_BUILD & ".", MsgBoxStyle.Information, "О программе")
    End Sub

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Journal("Завершение приложения")
    End Sub

    ''' <summary>
    ''' initstatic has to run first because the title and the static payloads come from it. The two
    ''' flags then let the timer begin searching for a device with the "connect device" text.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        initstatic()
        Text = g_app_name
        Journal("Запуск приложения '" & g_app_name)
        g_token_connected = False
        g_first_search = True
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ComboBox1.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The update can be started only when a PIN has been typed.
    ''' </summary>
    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        Button1.Enabled = (TextBox1.Text.Length <> 0)
    End Sub

    ''' <summary>
    ''' Pressing Enter in the PIN box behaves like clicking the button, but only while the button is
    ''' enabled.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        If e.KeyChar = ControlChars.Cr And Button1.Enabled Then
            Button1_Click(sender, e)
        End If
    End Sub

    Private Sub TextBox2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox2.GotFocus
        HideCaret(TextBox2.Handle.ToInt32())
    End Sub

    ''' <summary>
    ''' Looks for a device by scanning drive letters from z down to c for the gateway .url file. For
    ''' each drive where the file parses, it first queries the device; if that fails, it starts the
    ''' gateway program and queries again. Success ends the loop early and reveals the login
    ''' controls. Otherwise the status text keeps animating until the next tick.
    ''' </summary>
    Private Sub TimerProc()
        If Not g_token_connected And Not g_timer_buzy Then
            g_timer_buzy = True
            Dim i_drive As Long = Asc("z")
            Do While i_drive >= Asc("c")
                ' LoadSslGateUrl returns 0 on success and a nonzero error number or -1 otherwise.
                If LoadSslGateUrl(Chr(i_drive) & ":\") = 0 Then
                    TextBox2.Text = TextBox2.Text & ".."
                    Application.DoEvents()
                    If LoadDevinfo() = 1 Then
                        ' Setting i_drive to 0 makes the decrement below produce -1. That ends the
                        ' loop and also makes the i_drive > 0 test false.
                        i_drive = 0
                    Else
                        If StartStartExe() = 1 Then
                            i_drive = 0
                        End If
                    End If
                End If
                i_drive = i_drive - 1
            Loop
            ' If no drive succeeded, the loop ran out at Asc("c") - 1 = 98, which is still
            ' positive, so the search text is shown again.
            If i_drive > 0 Then
                If g_first_search Then
                    TextBox2.Text = "Подключите устройство VPN-Key"
                Else
                    TextBox2.Text = "Идёт обновление устройства"
                End If
                Dim i_anima As Long
                ' For example, g_anima = 6 gives 6 And 3 = 2, so the loop runs for 0..2 and adds
                ' three dots.
                For i_anima = 0 To g_anima And &H3
                    TextBox2.Text &= "."
                Next
                g_anima += 1
            Else
                PrintPrompt()
                ComboBox1.Visible = True
                ComboBox1.Select()
                Label8.Visible = True
                Label5.Visible = True
                TextBox1.Visible = True
                ' This stops further scans. It is also the signal that ends UpdateFW's wait for
                ' the rebooted device.
                g_token_connected = True
            End If
            g_timer_buzy = False
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        TimerProc()
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Relies on On Error Resume Next. If evaluating the expression raises, the assignment is
    ''' skipped and the function keeps its default value, False.
    ''' </summary>
    Public Function IsArrayAllocated(ByVal Arr As System.Array) As Boolean
        On Error Resume Next
        IsArrayAllocated = (IsArray(Arr)) And _
                           (Not IsError(LBound(Arr, 1))) And _
                           (LBound(Arr, 1) <= UBound(Arr, 1))
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Always returns -1. UpdateBS passes this value on when it succeeds, so UpdImpl treats a
    ''' successful BS update as making no change to the up-to-date status.
    ''' </summary>
    Private Function AnalyzeExistingBSS() As Long
        AnalyzeExistingBSS = -1
    End Function

    ''' <summary>
    ''' Logs in with the chosen account and the URL-encoded PIN over the pre-login session. It
    ''' extracts the sid2 token that all later calls use, then logs the device storage and fills the
    ''' current progress window. It returns 1 on success, and otherwise the POST result or 10002.
    ''' </summary>
    Private Function CmdLogin() As Long
        Dim i_url As String = "id=LOGIN&user=" & g_pin
        If TextBox1.Text <> "" Then
            i_url &= "&pin=" & HttpUtility.UrlEncode(TextBox1.Text)
        End If

        Dim o_cont As String = ""
        Dim i_result As Long = POST(i_url, 0, o_cont)
        If (i_result <> 1) Then
            Journal("Авторизация учётной записи """ & g_pin & """ : " & GetErrComment(i_result))
            CmdLogin = i_result
            Exit Function
        End If

        Dim i_ind As Long
        i_ind = o_cont.IndexOf("sid2=""")
        ' The response must hold at least 40 characters from the marker: 6 for `sid2="` plus 34
        ' for the token.
        If i_ind < 0 Or o_cont.Length < i_ind + 40 Then
            CmdLogin = 10002 'Ошибка в ответе сервера
            Exit Function
        End If
        g_sid1 = o_cont.Substring(i_ind + 6, 34)
        Journal("Авторизация учётной записи """ & g_pin & """ произведена успешно")

        ' Every successful login, including the one after each firmware reboot, logs all eight
        ' object types. That costs several extra requests.
        DumpStorage()

        ProgressBarUpdate(100)

        CmdLogin = i_result
    End Function

    ''' <summary>
    ''' Asks for the ids of all objects of type t, then fetches each object and writes it to the
    ''' journal. Failures are logged only; nothing is returned.
    ''' </summary>
    Private Sub DumpObj(ByVal t As Long)
        'Запрос количества объектов
        Dim i_url As String = "id=GET_OBJ_LIST_ID&obj_type=" & t
        Dim i_cont As String = ""
        Dim i_result As Long = POST(i_url, 1, i_cont)

        Dim i_ind As Long
        i_ind = i_cont.IndexOf("data=""")
        ' A missing data field overrides whatever code POST returned.
        If i_ind < 0 Then
            i_result = 10002 'Ошибка в ответе сервера
        End If

        If i_result <> 1 Then
            Journal("Запрос количества: " + GetErrComment(i_result))
            Exit Sub
        End If

        ' Mid is 1-based. If `data="` starts at 0-based index i_ind, the value begins at 1-based
        ' position i_ind + 7.
        i_cont = Mid(i_cont, i_ind + 7)
        i_ind = i_cont.IndexOf(""""c)
        If i_ind < 0 Then
            Journal("Некорректный ответ: " & i_cont)
            Exit Sub
        End If
        ' Keeps the list up to and including the closing quote. Each entry is 8 characters plus
        ' ";", so n entries give 9n + 1 characters. For example, "00000147;00000150;" plus the
        ' quote is 19 characters, and 19 / 9 = 2.11 rounds to 2. An empty list is 1 character,
        ' which rounds to 0.
        i_cont = Mid(i_cont, 1, i_ind + 1)

        Dim count As Long = Len(i_cont) / 9
        Journal("Количество объектов: " & count)

        ' For types 6 and 7, an empty list is replaced by a single fixed id, so that object is
        ' still requested.
        If (count = 0) And ((t = 6) Or (t = 7)) Then
            Journal("*Корректировка количества технологических объектов для старых прошивок*")
            count = 1
            If t = 6 Then
                i_cont = "00000147;"
            End If
            If t = 7 Then
                i_cont = "00000150;"
            End If
        End If
        Dim i, i_ind_ As Long
        For i = 1 To count
            Dim ind As String = Mid(i_cont, 1, 8)
            Journal("Объект """ & ind & """:")
            'Запрос объекта
            Dim cont As String = ""
            i_url = "id=GET_OBJ_CERT_D_ID&obj_id=" & ind
            i_result = POST(i_url, 1, cont)

            i_ind_ = cont.IndexOf("data=""")
            If i_ind_ < 0 Then
                i_result = 10002 'Ошибка в ответе сервера
            End If

            If i_result <> 1 Then
                Journal("Ошибка при получении объекта: " + GetErrComment(i_result))
            Else
                cont = Mid(cont, i_ind_ + 7)
                i_ind_ = cont.IndexOf(""""c)
                If i_ind_ < 0 Then
                    Journal("Некорректный ответ: " & cont)
                Else
                    ' Unlike the id list, the object value here is cut just before its closing
                    ' quote.
                    cont = Mid(cont, 1, i_ind_)
                    Journal(cont)
                End If
            End If
            i_cont = Mid(i_cont, 10)
        Next i

    End Sub

    ''' <summary>
    ''' Writes the eight object types to the journal in this fixed order. It only logs and returns
    ''' nothing.
    ''' </summary>
    Private Sub DumpStorage()
        Journal("Корневые сертификаты:")
        DumpObj(2)
        Journal("УЦ-сертификаты:")
        DumpObj(5)
        Journal("Транспортные сертификаты:")
        DumpObj(7)
        Journal("Первичные ТЛС сертификаты:")
        DumpObj(6)
        Journal("Личные запросы ЭП:")
        DumpObj(3)
        Journal("Личные сертификаты ЭП:")
        DumpObj(0)
        Journal("Личные запросы ТЛС:")
        DumpObj(4)
        Journal("Личные сертификаты ТЛС:")
        DumpObj(1)
    End Sub

    ''' <summary>
    ''' Maps a result code to a message. 10001 means the gateway is not responding, 10002 to 10004
    ''' mean an unparsable response, and every other value is reported as a device error with its
    ''' number.
    ''' </summary>
    Private Function GetErrComment(ByVal i_code As Long) As String
        Select Case i_code
            Case 10001
                GetErrComment = "SSLGate не отвечает"
            Case 10002 To 10004
                GetErrComment = "Ошибка в ответе сервера"
            Case Else
                GetErrComment = "Ошибка устройства " & i_code
        End Select
    End Function

    Private Sub GetFWHash()
    End Sub

    ''' <summary>
    ''' Sets the window title and fills the certificate and image tables. It must run before
    ''' ProcessCert or UpdateFW index into them.
    ''' </summary>
    Private Sub initstatic()
        g_app_name = "Обновление VPN-Key-TLS до версии " & CURRENT_FW_VERSION & "." & CURRENT_FW_BUILD

        'Сертификаты-заглушки проекта: корневой и подписанный им УЦ
        g_certs = New cert_t() { _
            New cert_t With {.name = "Корневой сертификат", .serial = "7C0A0001", .data = _
"-----BEGIN CERTIFICATE-----" & vbCrLf & _
"MIIB4DCCAYegAwIBAgIEfAoAATAKBggqhkjOPQQDAjBOMQswCQYDVQQGEwJSVTEc" & vbCrLf & _
"MBoGA1UECgwTVG9rZW5Db250ZW50VXBkYXRlcjEhMB8GA1UEAwwYVG9rZW5Db250" & vbCrLf & _
"ZW50VXBkYXRlciBSb290MB4XDTI2MTIxNjAxMjQxNVoXDTQ2MTIxMTAxMjQxNVow" & vbCrLf & _
"TjELMAkGA1UEBhMCUlUxHDAaBgNVBAoME1Rva2VuQ29udGVudFVwZGF0ZXIxITAf" & vbCrLf & _
"BgNVBAMMGFRva2VuQ29udGVudFVwZGF0ZXIgUm9vdDBZMBMGByqGSM49AgEGCCqG" & vbCrLf & _
"SM49AwEHA0IABPERDco96wu+SriZKWjahVoTz1YYLRoTugEHMrjGJeh54ORy1vOt" & vbCrLf & _
"yxM6HdYxu87HMOdAzi38mGqQMnSeEc8Q6XOjUzBRMB0GA1UdDgQWBBRzmDgil5JB" & vbCrLf & _
"EKqZvo7VWk7A9uYfkzAfBgNVHSMEGDAWgBRzmDgil5JBEKqZvo7VWk7A9uYfkzAP" & vbCrLf & _
"BgNVHRMBAf8EBTADAQH/MAoGCCqGSM49BAMCA0cAMEQCIEAOn+z2VQzk8S7sjLGY" & vbCrLf & _
"2dU8Ix0TnvEm1IX+i5FW/EEbAiA8KBkMxKsff4JToZtiD56jIZW3LQrLjILQIWhi" & vbCrLf & _
"izu5dQ==" & vbCrLf & _
"-----END CERTIFICATE-----"}, _
            New cert_t With {.name = "Сертификат УЦ", .serial = "7C0A0002", .data = _
"-----BEGIN CERTIFICATE-----" & vbCrLf & _
"MIIB7zCCAZWgAwIBAgIEfAoAAjAKBggqhkjOPQQDAjBOMQswCQYDVQQGEwJSVTEc" & vbCrLf & _
"MBoGA1UECgwTVG9rZW5Db250ZW50VXBkYXRlcjEhMB8GA1UEAwwYVG9rZW5Db250" & vbCrLf & _
"ZW50VXBkYXRlciBSb290MB4XDTI2MTIxNjAxMjQxNVoXDTQ2MTIxMTAxMjQxNVow" & vbCrLf & _
"TDELMAkGA1UEBhMCUlUxHDAaBgNVBAoME1Rva2VuQ29udGVudFVwZGF0ZXIxHzAd" & vbCrLf & _
"BgNVBAMMFlRva2VuQ29udGVudFVwZGF0ZXIgQ0EwWTATBgcqhkjOPQIBBggqhkjO" & vbCrLf & _
"PQMBBwNCAAQ/FQtdLDwPYeeAmk+R/+tGHe8oO6eDtxVvBfk4oVuxTXYwRjWMUsg+" & vbCrLf & _
"XRMPIvcu4U3GIG9msNYyHoK8C4qvHvuqo2MwYTAPBgNVHRMBAf8EBTADAQH/MA4G" & vbCrLf & _
"A1UdDwEB/wQEAwIBBjAdBgNVHQ4EFgQUQzPEVSk/jPoxDhFGm7TTJuExS0QwHwYD" & vbCrLf & _
"VR0jBBgwFoAUc5g4IpeSQRCqmb6O1VpOwPbmH5MwCgYIKoZIzj0EAwIDSAAwRQIh" & vbCrLf & _
"AImrsFGWLDDNHly3lXq14h2v3Xa2wcLcGA761ZAjCsBRAiAtsFz3Pm6x4/2W9+Kh" & vbCrLf & _
"/j/jMDUaL+0iaYT28RM0sdBT1Q==" & vbCrLf & _
"-----END CERTIFICATE-----"}}

        'Образы-заглушки обновлений 1-7: каждый называет прошивку так, как её сообщает устройство
        ReDim g_updates(6)
        Dim i As Long
        ' Image i + 1 goes into slot i. Each data text carries devcfg and buildid fields built
        ' from the target version and build.
        For i = 0 To 6
            g_updates(i).name = "Прошивка " & CURRENT_FW_VERSION & "." & CURRENT_FW_BUILD & ", образ " & (i + 1)
            g_updates(i).data = "Образ " & (i + 1) & ": devcfg=""VPNK_VT" & CURRENT_FW_VERSION & """ buildid=""" & CURRENT_FW_BUILD & """"
        Next
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to a file next to the executable that has the same name and a
    ''' .log extension. AppendAllText creates the file on first use.
    ''' </summary>
    Private Sub Journal(ByVal i_text As String)
        System.IO.File.AppendAllText(System.IO.Path.ChangeExtension(System.Reflection.Assembly.GetExecutingAssembly().Location, "log"), _
                                     Now.ToString("dd.MM.yyyy HH:mm:ss ") & i_text & vbCrLf)
    End Sub

    ''' <summary>
    ''' Queries the device configuration over the pre-login session and parses the CPU type,
    ''' firmware version, button flag, build and serial number. It returns 1 on success, or the POST
    ''' error, or 10002, 10003 or 10004 depending on which field is missing. The fields are reset
    ''' before parsing, so a later failure leaves them zeroed or empty.
    ''' </summary>
    Private Function LoadDevinfo() As Long
        Dim i_url As String = "id=GET_SYS_INFO_ID"
        Dim o_cont As String = ""
        Dim i_result As Long = POST(i_url, 0, o_cont)

        If i_result <> 1 Then
            Journal("Ошибка определения конфигурации устройства : " + GetErrComment(i_result))
            LoadDevinfo = i_result
            Exit Function
        End If

        If i_result = 1 Then
            Journal("Конфигурация устройства : " & o_cont)
            g_button = False
            g_cpu_type = ""
            g_fw_build = 0
            g_fw_version = 0

            Dim i_ind As Long
            i_ind = o_cont.IndexOf("devcfg=""")
            If i_ind < 0 Or o_cont.Length < i_ind + 10 Then
                LoadDevinfo = 10002 'Ошибка в ответе сервера
                Exit Function
            End If
            ' `devcfg="` is 8 characters long. 1-based position i_ind + 13 is 0-based i_ind + 12,
            ' so this is the fifth character of the value. If the response is shorter than that,
            ' Mid returns "", and TryUpdate rejects it as an unsupported platform.
            g_cpu_type = Mid(o_cont, i_ind + 13, 1)
            i_ind = o_cont.IndexOf("_VT")
            If i_ind < 0 Or o_cont.Length < i_ind + 5 Then
                LoadDevinfo = 10003 'Ошибка в ответе сервера
                Exit Function
            End If
            ' Reads the three characters right after "_VT". Val stops at the first non-digit, so
            ' "_VT505" gives 505.
            g_fw_version = Val(Mid(o_cont, i_ind + 4, 3))
            ' The search starts at the "T" of "_VT" and covers the rest of the whole response, not
            ' just the devcfg value.
            g_button = (Mid(o_cont, i_ind + 3).IndexOf("BU") >= 0)
            i_ind = o_cont.IndexOf("buildid=")
            ' Skips `buildid="` (9 characters) and reads up to three digits. If the field is
            ' missing, or found at index 0, the build stays 0.
            If i_ind > 0 Then
                g_fw_build = Val(Mid(o_cont, i_ind + 10, 3))
            End If

            i_ind = o_cont.IndexOf("serial=""")
            If i_ind < 0 Or o_cont.Length < i_ind + 20 Then
                LoadDevinfo = 10004 'Ошибка в ответе сервера
                Exit Function
            End If
            ' The serial is the 12 characters after `serial="`. The length check above guarantees
            ' 8 + 12 characters are available.
            g_serial = o_cont.Substring(i_ind + 8, 12)
        End If

        LoadDevinfo = i_result
    End Function

    ''' <summary>
    ''' Reads the .url file at the root of i_path using the system default encoding. It expects the
    ''' second line to be "URL=" followed by an address containing "/vpnkeylocal/" and then at least
    ''' 34 characters of session path. It returns 0 on success, the runtime error number if reading
    ''' fails, and -1 if the format is wrong.
    ''' </summary>
    Private Function LoadSslGateUrl(ByVal i_path As String) As Long
        Application.DoEvents()
        Dim i_fname As String
        i_fname = i_path & "sslgate.url"
        Dim lines() As String
        Dim i_err As Long
        On Error Resume Next
        lines = System.IO.File.ReadAllLines(i_fname, System.Text.Encoding.Default)
        i_err = Err.Number
        On Error GoTo 0

        If i_err Then
            LoadSslGateUrl = i_err
            Exit Function
        End If

        ' The first line is ignored; only the second line is parsed.
        If lines.Count <= 1 Then
            LoadSslGateUrl = -1 'Ошибка в sslgate.url
            Exit Function
        End If

        Dim i_ind As Long
        Dim j_ind As Long

        i_ind = lines(1).IndexOf("URL=")
        j_ind = lines(1).IndexOf("/vpnkeylocal/")
        ' "URL=" must begin the line (index 0), and the marker must appear after it.
        If i_ind <> 0 Or j_ind <= 0 Or lines(1).Length < j_ind + 47 Then
            LoadSslGateUrl = -1 'Ошибка в sslgate.url
            Exit Function
        End If

        g_http_address = lines(1).Substring(4, j_ind + 9)
        g_sid0 = lines(1).Substring(j_ind + 13, 34)
        g_sslgate_path = i_path
        LoadSslGateUrl = i_err
    End Function

    ''' <summary>
    ''' Sends a form-encoded UTF-8 body to the base address plus the session chosen by i_sid: g_sid0
    ''' when i_sid is 0, otherwise g_sid1. The whole response is returned through o_cont. The
    ''' function returns the number in the last result field, 10001 on a WebException, or 10002 if
    ''' there is no result field. Other exceptions are not caught.
    ''' </summary>
    Private Function POST(ByVal i_url As String, ByVal i_sid As Long, ByRef o_cont As String) As Long
        Dim i_client As New System.Net.WebClient()
        i_client.Encoding = System.Text.Encoding.UTF8
        i_client.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
        Try
            o_cont = i_client.UploadString(g_http_address & If(i_sid = 0, g_sid0, g_sid1), i_url)
        Catch ex As System.Net.WebException
            POST = 10001 'SSLGate не отвечает
            Exit Function
        End Try

        ' The last occurrence is used so that a result= appearing earlier in the payload is not
        ' mistaken for the status.
        Dim i_ind As Long = o_cont.LastIndexOf("result=""")
        If i_ind < 0 Then
            POST = 10002 'Ошибка в ответе сервера
            Exit Function
        End If
        ' 1-based i_ind + 9 is the first character after `result="`. Val reads the leading digits,
        ' so `result="1"` gives 1, and a non-numeric value gives 0.
        POST = Val(Mid(o_cont, i_ind + 9))
    End Function

    ''' <summary>
    ''' Logs the device details and shows them with instructions. It is used both when a device is
    ''' first found and to restore the status box after a failure.
    ''' </summary>
    Private Sub PrintPrompt()
        Dim i_text As String
        i_text = "Подключено устройство s/n " & g_serial & " fw " & g_fw_version & "." & g_fw_build
        Journal(i_text)
        TextBox2.Text = i_text
        TextBox2.Text &= vbCrLf & "Для продолжения выберите нужную учётную запись, введите PIN-код и нажмите ""Обновить устройство VPN-Key"""
    End Sub

    ''' <summary>
    ''' Locks the inputs and shows the busy cursor and text. Button1_Click undoes this after UpdImpl
    ''' returns.
    ''' </summary>
    Private Sub PrintWait()
        Button1.Enabled = False
        ComboBox1.Enabled = False
        TextBox1.Enabled = False

        Cursor = Cursors.WaitCursor
        TextBox2.Text = "Идёт обновление устройства"
    End Sub

    ''' <summary>
    ''' Looks the certificate up on the device by serial number. An empty data field means it is
    ''' absent, so it is installed. It returns 1 when installed, -1 when already present, and
    ''' otherwise an error code. Progress reaches 50% of the window after the lookup and 100% after
    ''' the install.
    ''' </summary>
    Private Function ProcessCert(ByVal i_cert As cert_t) As Long
        Dim i_url As String = "id=GET_CERT_ID&serial=" & i_cert.serial & "&l=&ea=&c=RU&st=&charset=3"
        Dim o_cont As String = ""
        Dim i_result As Long = POST(i_url, 1, o_cont)

        ' For the lookup, a result of 0 counts as success.
        If i_result = 0 Then i_result = 1

        ProgressBarUpdate(50)

        If i_result <> 1 Then
            Journal("Ошибка при поиске сертификата """ & i_cert.name & """ : " & GetErrComment(i_result))
            ProcessCert = i_result
            Exit Function
        End If


        Dim i_ind As Long
        i_ind = o_cont.IndexOf("data=""")
        If i_ind < 0 Or o_cont.Length < i_ind + 10 Then
            ProcessCert = 10002 'Ошибка в ответе сервера
            Exit Function
        End If
        ' The character right after `data="`. If it is another quote, the value is empty and the
        ' certificate is not on the device.
        If Mid(o_cont, i_ind + 7, 1) <> """" Then
            Journal("Сертификат """ & i_cert.name & """ уже установлен на устройстве.")
            ProcessCert = -1
            Exit Function
        End If

        i_url = "id=SET_CERT_D_ID&data=" & HttpUtility.UrlEncode(i_cert.data)
        i_result = POST(i_url, 1, o_cont)

        ProgressBarUpdate(100)

        If (i_result <> 1) Then
            Journal("Ошибка при установке сертификата """ & i_cert.name & """ : " & GetErrComment(i_result))
            ProcessCert = i_result
            Exit Function
        End If

        Journal("Сертификат """ & i_cert.name & """ установлен.")
        ProcessCert = 1
    End Function

    ''' <summary>
    ''' Fills the current window, then restores the enclosing window saved by the matching
    ''' ProgressBarDivide.
    ''' </summary>
    Private Sub ProgressBarDivComplete()
        ProgressBarUpdate(100)
        Dim i_outer() As Double = g_progress.Pop()
        g_progress_start = i_outer(0)
        g_progress_size = i_outer(1)
    End Sub

    ''' <summary>
    ''' Opens a nested window that starts at the bar's current value and covers i_percent of the
    ''' current window. For example, from 0/100, Divide(5) gives start 0 and size 5. After
    ''' completing it, Divide(70) gives start 5 and size 70, and a further Divide(75) inside that
    ''' gives size 52.5.
    ''' </summary>
    Private Sub ProgressBarDivide(ByVal i_percent As Double)
        g_progress.Push(New Double() {g_progress_start, g_progress_size})
        g_progress_start = ProgressBar1.Value
        g_progress_size = g_progress_size * i_percent / 100
    End Sub

    Private Sub ProgressBarUpdate(ByVal i_percent As Double)
        ' Maps a percentage of the current window onto the bar, capped at 100. For example, start
        ' 5, size 70 and 50% gives 40.
        ProgressBar1.Value = Math.Min(100, g_progress_start + g_progress_size * i_percent / 100)
    End Sub

    ''' <summary>
    ''' Starts the gateway from the found drive, trying start.exe first and tlsapp.exe if that
    ''' launch raises an error. The working drive and directory are restored afterwards. It then
    ''' waits two seconds and returns LoadDevinfo's result, or 10001 if both launches fail. On Error
    ''' Resume Next also hides any failure in ChDrive or ChDir.
    ''' </summary>
    Private Function StartStartExe() As Long
        On Error Resume Next
        Dim oldPath As String
        oldPath = CurDir()
        ChDrive(g_sslgate_path)

        Dim i_path As String
        i_path = g_sslgate_path + "start.exe /silent"
        ' With Wait set to False, Shell returns as soon as the process starts.
        Shell(i_path, AppWinStyle.MinimizedFocus, False)
        Dim i_err As Long = Err.Number
        If (i_err) Then
            Err.Clear()
            Shell(g_sslgate_path + "tlsapp.exe /silent", AppWinStyle.MinimizedFocus, False)
            i_err = Err.Number
        End If

        ChDrive(oldPath)
        ChDir(oldPath)
        On Error GoTo 0

        If (i_err) Then
            StartStartExe = 10001 'Ошибка при запуске SSLGate
            Exit Function
        End If

        Wait(2000)

        StartStartExe = LoadDevinfo()
    End Function

    ''' <summary>
    ''' Chooses an image from the CPU type, version, build and button flag, then runs UpdateFW. It
    ''' returns 1 after an update, -1 when none is needed, -2 for an unsupported platform, -3 when
    ''' the version is below 398, and otherwise UpdateFW's error.
    ''' </summary>
    Private Function TryUpdate() As Long
        GetFWHash()

        If g_fw_version < 398 Then
            TryUpdate = -3
            Exit Function
        End If

        Dim i_update As Long
        Dim i_total_size As Long
        Dim i_unlock_passwd As Boolean
        Dim i_pre_update As Boolean
        Dim i_part_len As Long

        ' For example, type "T" at 505 build 20 uses 0x5000 (20480-character) blocks and image 4.
        ' At build 18 it uses image 3. At 505.23 or any higher version i_update stays 0, so no
        ' update is needed.
        If g_cpu_type = "T" Then
            If g_fw_version < 500 Then
                If g_button = True Then
                    i_update = 2
                Else
                    i_update = 1
                End If
                ' 0x800 is a 2048-character block. i_unlock_passwd is passed to UpdateFW as its
                ' extra-time flag, adding 90 seconds to the expected reboot time.
                i_part_len = &H800
                i_unlock_passwd = True
            Else
                i_part_len = &H5000

                If g_fw_version < CURRENT_FW_VERSION Then
                    i_update = 3
                Else
                    If g_fw_version = CURRENT_FW_VERSION Then
                        If g_fw_build < 19 Then
                            i_update = 3
                        ElseIf g_fw_build < CURRENT_FW_BUILD Then
                            i_update = 4
                        End If
                    End If
                End If
            End If
        ElseIf g_cpu_type = "A" Then
            If g_fw_version < CURRENT_FW_VERSION Then
                If g_button Then
                    i_update = 6
                Else
                    i_update = 5
                End If
                i_part_len = &H800
                i_unlock_passwd = True
                i_pre_update = True
            Else
                If g_fw_version = CURRENT_FW_VERSION And g_fw_build < CURRENT_FW_BUILD Then
                    i_part_len = &H5000
                    i_unlock_passwd = True
                    i_update = 7
                Else
                    i_update = 0
                End If
            End If
        Else
            i_update = -1
        End If

        If i_update = 0 Then
            Journal("Обновление прошивки не требуется")
            TryUpdate = -1
            Exit Function
        ElseIf i_update < 0 Then
            Journal("Неподдерживаемая аппаратная платформа устройства")
            TryUpdate = -2
            Exit Function
        End If

        ' Two-stage path: the migration image gets 75% of the window. The permanent image 7
        ' follows with 20480-character blocks and no extra wait, in a window that starts wherever
        ' the first stage left the bar.
        If i_pre_update Then
            ProgressBarDivide(75)
            Journal("Обновление на миграционную прошивку")
            Dim i_prouderr As Long
            i_prouderr = UpdateFW(i_update, i_unlock_passwd, i_part_len)
            ProgressBarDivComplete()
            If i_prouderr <> 1 Then
                TryUpdate = i_prouderr
                Exit Function
            End If
            ProgressBarDivide(100)
            Journal("Обновление на постоянную прошивку")
            i_prouderr = UpdateFW(7, False, &H5000)
            ProgressBarDivComplete()
            If i_prouderr <> 1 Then
                TryUpdate = i_prouderr
                Exit Function
            End If
        Else
            Dim i_result As Long
            i_result = UpdateFW(i_update, i_unlock_passwd, i_part_len)
            If i_result <> 1 Then
                TryUpdate = i_result
                Exit Function
            End If
        End If

        ProgressBarUpdate(100)

        Journal("Обновление " & CURRENT_FW_VERSION & "." & CURRENT_FW_BUILD & " установлено")
        TryUpdate = 1
    End Function

    ''' <summary>
    ''' Posts a fixed CMS block, URL-encoded, with SET_MC_D_ID. It returns AnalyzeExistingBSS's
    ''' value (-1) on success, or the POST error otherwise.
    ''' </summary>
    Private Function UpdateBS() As Long
        Dim i_bssup As Long
        i_bssup = AnalyzeExistingBSS()

        Dim i_url As String = "id=SET_MC_D_ID&data="
        Dim o_cont As String = ""
        Dim i_data As String = _
"-----BEGIN CMS-----" & vbCrLf & _
"MIIDLgYJKoZIhvcNAQcCoIIDHzCCAxsCAQExDDAKBgYqhQMCAgkFADCCAXMGCSqGSIb3DQEH" & vbCrLf & _
"AaCCAWQEggFgSUNNU0MNCtHh5fDh4O3qIMHo5+3l8SDO7evg6e07aHR0cDovLzEwLjIxLjEz" & vbCrLf & _
"Mi4xMjQvaWMvZGNiLztGVExTLlNCRVJCQU5LLlJVOzE7MA0K0eHl8OHg7eogyu7w7+7wQPbo" & vbCrLf & _
"/ztodHRwOi8vMTAuMjEuMTMyLjE1OC9wcm94eS87RlNCSy5TQkVSQkFOSy5SVTsyOzANCtPP" & vbCrLf & _
"2CDRwcHOyztodHRwOi8vMTAuMjEuMTMzLjEyOS9zYm5zLXVwZy87RlVQU0guU0JFUkJBTksu" & vbCrLf & _
"UlU7MjswDQpFLUludm9pY2luZztodHRwOi8vMTcyLjE3LjI1MS4yMjEvO0ZUTFNfUFJPRC5F" & vbCrLf & _
"U1BIRVJFLlJVOzI7MA0Kwe7r/Pjo5SDU4Onr+yDRwcHOyztodHRwOi8vYmlnZmlsZXNzYmJv" & vbCrLf & _
"bC9zYm5zLWFwcC87QkZUTFMuU0JFUkJBTksuUlU7MjswDQoNCjGCAY8wggGLAgEBMIHCMIGz" & vbCrLf & _
"MQswCQYDVQQGEwJSVTEgMB4GA1UECgwX0J/QkNCeINCh0LHQtdGA0LHQsNC90LoxODA2BgNV" & vbCrLf & _
"BAsML9CU0LXQv9Cw0YDRgtCw0LzQtdC90YIg0LHQtdC30L7Qv9Cw0YHQvdC+0YHRgtC4MSUw" & vbCrLf & _
"IwYDVQQDDBzQo9CmINCf0JDQniDQodCx0LXRgNCx0LDQvdC6MSEwHwYJKoZIhvcNAQkBFhJj" & vbCrLf & _
"YXNicmZAc2JlcmJhbmsucnUCCnOdtKq43jQ7FscwCgYGKoUDAgIJBQCgaTAYBgkqhkiG9w0B" & vbCrLf & _
"CQMxCwYJKoZIhvcNAQcBMBwGCSqGSIb3DQEJBTEPFw0xODEyMDMxMzM5NTdaMC8GCSqGSIb3" & vbCrLf & _
"DQEJBDEiBCDw45LtVCgyk2OVgtOdPIgk+bgf1ZCz/XgJu+2zxhlTgzAIBgYqhQMCAhMEQGcK" & vbCrLf & _
"xHeEY9AwOTUsyHPVo3Kf7wJ14h2TrOIM/PKo4th7NrPDNi7NHQQxzHUmT13XHhTrHKN4Pr/i" & vbCrLf & _
"erbJG12dEXg=" & vbCrLf & _
"-----END CMS-----"

        i_url &= HttpUtility.UrlEncode(i_data)

        Dim i_res As Long = POST(i_url, 1, o_cont)

        If (i_res <> 1) Then
            Journal("Ошибка при обновлении конфигурации БС : " + GetErrComment(i_res))
            UpdateBS = i_res
            Exit Function
        End If

        Journal("Конфигурация БС обновлена.")

        UpdateBS = i_bssup
    End Function

    ''' <summary>
    ''' Flashes image i_ind (1-based). It initialises the update, uploads the image in numbered
    ''' blocks (0 to 50% of the window), and finishes the update. It then waits for the device to
    ''' reappear (50 to 100%), logs in again, and checks that the device now reports the target
    ''' version and build. It returns 1, -4 if the version did not change, or the first error code.
    ''' </summary>
    Private Function UpdateFW(ByVal i_ind As Long, ByVal i_additional_time_required As Boolean, ByVal i_part_len As Long) As Long
        Dim i_url As String
        Dim o_cont As String
        Dim i_result As Long

        Dim i As Long
        i = i_ind - 1

        Journal("Обновление прошивки на """ & g_updates(i).name & """")

        Application.DoEvents()

        i_url = "id=INIT_UPD_ID"
        o_cont = ""
        i_result = POST(i_url, 1, o_cont)

        If (i_result <> 1) Then
            Journal("Ошибка инициализации обновления прошивки : " + GetErrComment(i_result))
            UpdateFW = i_result
            Exit Function
        End If

        Dim i_len As Long
        i_len = Len(g_updates(i).data)

        Dim i_blocknum As Long

        i_blocknum = 1
        Dim i_pos As Long
        i_pos = 1

        Dim i_part As String
        ' Mid returns a shorter last block, and i_pos advances by the real length, so the loop
        ' ends. For example, 45000 characters in 20480-character blocks gives blocks 1 to 3 of
        ' 20480, 20480 and 4040 characters. After block 1 the progress is 20481 * 50 / 45000,
        ' about 22.8%.
        Do While i_pos <= i_len
            i_part = Mid(g_updates(i).data, i_pos, i_part_len)
            i_pos += Len(i_part)
            i_part = HttpUtility.UrlEncode(i_part)
            i_url = "id=SET_UPD_D_ID&blocknum=" & i_blocknum & "&data=" & i_part
            i_result = POST(i_url, 1, o_cont)

            ' Besides 1, the block upload also accepts 793.
            If i_result <> 1 And i_result <> 793 Then
                Journal("Ошибка загрузки " & i_blocknum & "-го блока прошивки : " & GetErrComment(i_result))
                UpdateFW = i_result
                Exit Function
            End If

            i_blocknum += 1

            ProgressBarUpdate(i_pos * 50 / i_len)

            Application.DoEvents()
        Loop

        ' Cleared before FIN_UPD_ID so that if the device drops off, the timer shows "update in
        ' progress" rather than the connect prompt.
        g_first_search = False

        i_url = "id=FIN_UPD_ID"
        i_result = POST(i_url, 1, o_cont)

        ' FIN_UPD_ID is also accepted when the gateway stops answering (10001), or with 793 or 0,
        ' since the device may restart while handling it.
        If i_result <> 1 And i_result <> 10001 And i_result <> 793 And i_result <> 0 Then
            g_first_search = True
            Journal("Ошибка запуска обновления : " + GetErrComment(i_result))
            UpdateFW = i_result
            Exit Function
        End If

        Journal("Прошивка загружена, обновление запущено")

        g_first_search = False

        Wait(2000)
        ' Clearing the flag restarts TimerProc's drive scan. TimerProc runs from ticks dispatched
        ' by the DoEvents loop below and sets the flag once the device answers again.
        g_token_connected = False


        Dim wait_time As Integer
        wait_time = 20
        If i_additional_time_required Then
            wait_time += 90
        End If


        Dim start_time, cur_time As Long
        start_time = Now().ToBinary()


        Dim rebootInProgress As Boolean

        Do
            Application.DoEvents()
            cur_time = Now().ToBinary()
            Dim i_wait_percent As Long
            ' Elapsed ticks are scaled so that the expected wait maps to 0 to 50. For example,
            ' with wait_time 20, ten seconds in gives 25, and the bar shows 75% of the window.
            i_wait_percent = 50 * (cur_time - start_time) / (wait_time * TimeSpan.TicksPerSecond)
            If i_wait_percent <= 50 Then
                ProgressBarUpdate(50 + i_wait_percent)
            Else
                ' Past the expected time, the loop logs once and keeps waiting with no time limit
                ' until the device is found.
                If Not rebootInProgress Then
                    rebootInProgress = True
                    Journal("Ожидание отклика от устройства...")
                End If
            End If
        Loop Until g_token_connected


        g_first_search = True

        ' The device rebooted, so a fresh login obtains a new g_sid1. CmdLogin also logs the
        ' storage again.
        i_result = CmdLogin()

        If i_result <> 1 Then
            MsgBox("Ошибка авторизации на устройстве: " & vbCrLf & """" & GetErrComment(i_result) & """", MsgBoxStyle.Exclamation, "Ошибка авторизации")
            UpdateFW = i_result
            Exit Function
        End If

        i_result = LoadDevinfo()
        If (i_result <> 1) Then
            UpdateFW = i_result
            Exit Function
        End If

        If (g_fw_version <> CURRENT_FW_VERSION) Or (g_fw_build <> CURRENT_FW_BUILD) Then
            Journal("Прошивка не была обновлена")
            MsgBox("Обновление не было установлено.", MsgBoxStyle.Information, "Ок")
            UpdateFW = -4
            Exit Function
        End If

        ' Restores the busy state and text that TimerProc's PrintPrompt replaced when the device
        ' reconnected.
        PrintWait()

        UpdateFW = i_result

    End Function

    ''' <summary>
    ''' Login takes 5% of the bar, firmware 70%, and certificates plus the BS configuration 25%. On
    ''' success it reports the result and ends the application. On failure it shows a message and
    ''' the prompt again so the user can retry.
    ''' </summary>
    Private Sub UpdImpl()
        Dim i_result As Long

        ProgressBarDivide(5)
        i_result = CmdLogin()
        ProgressBarDivComplete()

        ' i_uptodate remains True only if every step returns -1. i_warn records any certificate
        ' that ended with a result other than 1 or -1.
        Dim i_uptodate As Boolean = True
        Dim i_warn As Boolean = False

        If i_result <> 1 Then
            MsgBox("Ошибка авторизации на устройстве:" & vbCrLf & """" & GetErrComment(i_result) & """", MsgBoxStyle.Exclamation, "Ошибка авторизации")
            PrintPrompt()
            Exit Sub
        End If

        ProgressBarDivide(70)
        Dim i_updateok As Long = TryUpdate()
        ProgressBarDivComplete()

        If i_updateok <> -1 Then
            i_uptodate = False
        End If

        ' Results -2 and -3 get their own messages. Any other error skips the certificate stage
        ' and, because its absolute value is not 1, reaches the general error message below after
        ' the storage dump.
        If Math.Abs(i_updateok) <> 1 Then
            If i_updateok = -2 Then
                MsgBox("Обновление данного устройства невозможно", MsgBoxStyle.Information, "Ок")
                PrintPrompt()
                Exit Sub
            ElseIf i_updateok = -3 Then
                MsgBox("Перед обновлением данного устройства до версии " & CURRENT_FW_VERSION & " необходимо обновить его как минимум до версии 407.", MsgBoxStyle.Information, "Ок")
                PrintPrompt()
                Exit Sub
            End If
        Else
            ProgressBarDivide(25)

            Dim i As Long
            For i = 0 To UBound(g_certs)
                ' Each certificate gets an equal share of the stage; with two certificates, 50%
                ' each.
                ProgressBarDivide(100 / (UBound(g_certs) + 1))

                i_updateok = ProcessCert(g_certs(i))

                ProgressBarDivComplete()

                If (Math.Abs(i_updateok) <> 1) Then
                    i_warn = True
                End If

                If i_updateok <> -1 Then
                    i_uptodate = False
                End If
            Next

            ' i_updateok still holds the last certificate's result, so UpdateBS runs unless that
            ' result was 0. UpdateBS's result then replaces it.
            If (i_updateok <> 0) Then
                i_updateok = UpdateBS()
            End If

            If i_updateok <> -1 Then
                i_uptodate = False
            End If

            ProgressBarDivComplete()
        End If

        Journal("Содержимое хранилища:")
        DumpStorage()

        ' Success needs the last result to be 1 or -1 and no certificate warnings.
        If (Math.Abs(i_updateok) = 1) And Not i_warn Then
            ProgressBarUpdate(100)
            If (i_uptodate) Then
                Journal("Обновление устройства не требуется")
                MsgBox("Обновление устройства не требуется. Устройство уже содержит последнюю прошивку и актуальный набор сертификатов.", MsgBoxStyle.Information, "Ок")
            Else
                Journal("Обновление успешно завершено")
                MsgBox("Обновление устройства завершено." & vbCrLf & "Для начала работы с устройством переподключите его к компьютеру.", MsgBoxStyle.Information, "Ок")
            End If
            Application.Exit()
        Else
            MsgBox("При обновлении устройства произошла ошибка, обратитесь в службу технической поддержки", MsgBoxStyle.Exclamation, "Ошибка обновления")
            PrintPrompt()
        End If
    End Sub

    ''' <summary>
    ''' Busy-waits until the deadline while pumping messages, so the UI and timer ticks keep running
    ''' during the pause.
    ''' </summary>
    Private Sub Wait(ByVal i_ms As Long)
        Dim i_end As Date = Now.AddMilliseconds(i_ms)
        Do While Now < i_end
            Application.DoEvents()
        Loop
    End Sub
#End Region

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Disposes the designer's component container before the base form cleanup.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
