Public Class Form1Tests
    Const PIN As String = "12345678"

    <Fact>
    Sub StartsAndWaitsForTheDevice()
        ' No device settings are given, so no drive exists, and the step closes the form as soon
        ' as the prompt appears.
        Using s As New Session()
            s.Run(Function(f) f.TextBox2.Text.StartsWith("Подключите устройство VPN-Key."))
            Assert.Equal("Обновление VPN-Key-TLS до версии 505.23", s.Form.Text)
            Assert.Contains("Запуск приложения 'Обновление VPN-Key-TLS до версии 505.23", s.Journal)
            Assert.Contains("Завершение приложения", s.Journal)
        End Using
    End Sub

    <Fact>
    Sub AboutNamesTheFirmwareVersion()
        Using s As New Session()
            Dim i_clicked As Boolean
            ' The click goes through BeginInvoke so the About box opens from the message queue and
            ' not inside this tick. The step then waits until the timer has closed that box and
            ' recorded it.
            s.Run(Function(f)
                      If Not i_clicked Then s.Click(f.Button2)
                      i_clicked = True
                      Return s.Messages.Count > 0
                  End Function)
            Assert.StartsWith("О программе: Настоящая утилита", s.Messages.Single())
            Assert.EndsWith("до версии прошивки 505.23.", s.Messages.Single())
        End Using
    End Sub

    <Fact>
    Sub UpdateButtonIsEnabledOnlyWhileAPinIsTyped()
        Using s As New Session()
            ' This step returns True on its first tick, so these checks run once, each straight
            ' after its text change.
            s.Run(Function(f)
                      Assert.False(f.Button1.Enabled)
                      f.TextBox1.Text = "1"
                      Assert.True(f.Button1.Enabled)
                      f.TextBox1.Text = ""
                      Assert.False(f.Button1.Enabled)
                      Return True
                  End Function)
        End Using
    End Sub

    <Fact>
    Sub StartsSslGateFromTheDriveAndShowsTheDevice()
        Using s As New Session("cpu=A")
            s.StopDevice()
            s.Run(Function(f) f.TextBox1.Visible)
            Assert.StartsWith("Подключено устройство s/n 0123456789AB fw 503.12" & vbCrLf, s.Form.TextBox2.Text)
            Assert.True(s.Form.ComboBox1.Visible AndAlso s.Form.Label8.Visible AndAlso s.Form.Label5.Visible)
            Assert.Contains("Конфигурация устройства : devcfg=""VPNKA_VT503BU""", s.Journal)
        End Using
    End Sub

    <Fact>
    Sub UpdatesAnADeviceWithAButtonAt503ThroughTheMigrationImageThenFindsItUpToDate()
        Using s As New Session("cpu=A", "version=503", "button=1")
            s.Run(s.Update(PIN))
            Assert.True(s.Form.IsDisposed, "the program exits")
            Assert.Equal("Ок: Обновление устройства завершено." & vbCrLf & "Для начала работы с устройством переподключите его к компьютеру.", s.Messages.Single())
            ' Each search starts where the last match was found, so the journal lines must appear
            ' in this order.
            Dim i_at As Integer = 0
            For Each i_line In {"Обновление на миграционную прошивку", "на ""Прошивка 505.23, образ 6""", "Подключено устройство s/n 0123456789AB fw 505.23", "Обновление на постоянную прошивку",
                                "на ""Прошивка 505.23, образ 7""", "Подключено устройство s/n 0123456789AB fw 505.23", "Обновление 505.23 установлено", "Сертификат ""Корневой сертификат"" установлен.",
                                "Сертификат ""Сертификат УЦ"" установлен.", "Конфигурация БС обновлена.", "Содержимое хранилища:", "-----BEGIN CERTIFICATE-----", "Обновление успешно завершено"}
                i_at = s.Journal.IndexOf(i_line, i_at)
                Assert.True(i_at >= 0, "journal: " & i_line)
            Next
            ' Without i_login the command goes to the address in sslgate.url, which needs no
            ' session.
            Assert.Contains("_VT505BU"" buildid=""23""", s.Device("id=GET_SYS_INFO_ID"))
            Assert.Matches("^data=""\d{8};"" ", s.Device("id=GET_OBJ_LIST_ID&obj_type=2", True))
            Assert.Matches("^data=""\d{8};"" ", s.Device("id=GET_OBJ_LIST_ID&obj_type=5", True))
            Assert.StartsWith("-----BEGIN CMS-----" & vbCrLf & "MIIDLgYJ", IO.File.ReadAllText(IO.Path.Combine(s.Drive, "bs.cms")))

            s.Messages.Clear()
            s.Run(s.Update(PIN))
            Assert.StartsWith("Ок: Обновление устройства не требуется.", s.Messages.Single())
            Assert.Contains("Сертификат ""Сертификат УЦ"" уже установлен на устройстве.", s.Journal)
            Assert.DoesNotContain("Обновление прошивки на", s.Journal)
        End Using
    End Sub

    <Fact>
    Sub UpdatesATDeviceAt406WithImage1()
        Using s As New Session("cpu=T", "version=406", "button=0")
            ' Image 1 one character longer than a whole block (&H800): the device reads its firmware off the last characters.
            Dim i_update = s.Update(PIN)
            ' The image entry is a value type, so GetValue hands back a boxed copy. SetValue on
            ' the field changes that box, and writing it back at index 0 is what reaches the
            ' array. &H801 is 2049, one more than 2048. Because PadLeft never shortens a string,
            ' repeating this on later ticks changes nothing more.
            s.Run(Function(f)
                      Dim i_images As Array = GetType(Form1).GetField("g_updates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                      Dim i_image As ValueType = i_images.GetValue(0)
                      Dim i_data As Reflection.FieldInfo = i_image.GetType().GetField("data")
                      i_data.SetValue(i_image, CStr(i_data.GetValue(i_image)).PadLeft(&H801))
                      i_images.SetValue(i_image, 0)
                      Return i_update(f)
                  End Function)
            Assert.StartsWith("Ок: Обновление устройства завершено.", s.Messages.Single())
            Assert.Contains("Обновление прошивки на ""Прошивка 505.23, образ 1""", s.Journal)
            Assert.DoesNotContain("миграционную", s.Journal)
            Assert.Contains("_VT505"" buildid=""23""", s.Device("id=GET_SYS_INFO_ID"))
        End Using
    End Sub

    <Fact>
    Sub WrongPinShowsTheErrorAndReturnsToThePrompt()
        Using s As New Session("cpu=A")
            s.Run(s.Update("0000"))
            Assert.Equal("Ошибка авторизации: Ошибка авторизации на устройстве:" & vbCrLf & """Ошибка устройства 4""", s.Messages.Single())
            Assert.StartsWith("Подключено устройство", s.Form.TextBox2.Text)
            Assert.True(s.Form.ComboBox1.Enabled AndAlso s.Form.TextBox1.Enabled AndAlso s.Form.Button1.Enabled)
            Assert.Equal(Cursors.Default, s.Form.Cursor)
            Assert.Contains("_VT503BU"" buildid=""12""", s.Device("id=GET_SYS_INFO_ID"))
        End Using
    End Sub

    <Fact>
    Sub RefusesAnUnknownPlatformAndFirmwareBelow398()
        Using s As New Session("cpu=X")
            s.Run(s.Update(PIN))
            Assert.Equal("Ок: Обновление данного устройства невозможно", s.Messages.Single())
        End Using
        Using s As New Session("cpu=T", "version=397")
            s.Run(s.Update(PIN))
            Assert.Equal("Ок: Перед обновлением данного устройства до версии 505 необходимо обновить его как минимум до версии 407.", s.Messages.Single())
            Assert.Contains("_VT397BU"" buildid=""12""", s.Device("id=GET_SYS_INFO_ID"))
        End Using
    End Sub

    <Fact>
    Sub EnterInThePinFieldStartsTheUpdate()
        Using s As New Session("cpu=X")
            ' Passing True makes the step send WM_CHAR 13 to TextBox1's WndProc instead of
            ' clicking Button1.
            s.Run(s.Update(PIN, True))
            Assert.Equal("Ок: Обновление данного устройства невозможно", s.Messages.Single())
        End Using
    End Sub
End Class
