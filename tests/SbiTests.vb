' The jobs of ClassSBIPCE against the stand-in SBI site, as the workbook runs them. The site keeps each
' account's applications and sessions between tests, so each test has its own accounts.
Public Class SbiTests
    Private Const Site As String = "login.sbisec.co.jp"

    ''' <summary>The object the host makes for sbiuser&lt;n&gt;, with its password and PIN unless others are given.</summary>
    Private Shared Function Sbi(n As Integer, Optional pass As String = Nothing, Optional pin As String = Nothing) As ClassSBIPCE
        Return New ClassSBIPCE With {.m_userid = "sbiuser" & n, .m_pass = If(pass, "sbipass" & n), .m_pin = If(pin, New String(CStr(n)(0), 4))}
    End Function

    ''' <summary>The account's applications on the site, each as "code shares price points".</summary>
    Private Shared Function Applied(n As Integer) As String()
        Dim apps As JToken = Host.SiteState(Site)("applications")("sbiuser" & n)
        Return If(apps Is Nothing, {}, apps.Select(Function(a) $"{a("Code")} {a("Shares")} {a("Price")} {a("Points")}").ToArray())
    End Function

    <Fact>
    Sub LoginT_fails_on_a_wrong_password_and_logoutT_ends_the_session()
        ' The stand-in draws the login form later than the sleep option: LoginT waits for it up to the timeout.
        Dim wrong As ClassSBIPCE = Sbi(4, pass:="wrong")
        Host.Run(Function() wrong.LoginT())
        Assert.Equal(-1, wrong.ReturnCd)
        Assert.Equal("失敗(Login認証エラー)", wrong.mess)
        Assert.DoesNotContain("sbiuser4", Host.Sessions(Site))

        Dim sbi4 As ClassSBIPCE = Sbi(4)
        Host.Run(Function() sbi4.LoginT())
        Assert.Equal(1, sbi4.ReturnCd)
        Assert.Equal(1, sbi4.FinishSWL)
        Assert.Contains("sbiuser4", Host.Sessions(Site))
        Host.Run(Function() sbi4.logoutT())
        Assert.Equal(1, sbi4.FinishSWL)
        Assert.DoesNotContain("sbiuser4", Host.Sessions(Site))
    End Sub

    <Fact>
    Sub LoginT_by_passkey_logs_in_its_holder()
        Dim sbi As New ClassSBIPCE With {.m_userid = "PASSKEY", .m_pass = "PASSKEY"}
        Host.Run(Function() sbi.LoginT())
        Assert.Equal(1, sbi.ReturnCd)
        Assert.Contains("sbiuser5", Host.Sessions(Site))
        Host.Run(Function() sbi.logoutT())
    End Sub

    <Fact>
    Sub LoginT_of_another_account_first_logs_the_last_one_out()
        Dim sbi4 As ClassSBIPCE = Sbi(4), sbi3 As ClassSBIPCE = Sbi(3)
        Host.Run(Function() sbi4.LoginT())
        Assert.Contains("sbiuser4", Host.Sessions(Site))
        Host.Run(Function() sbi3.LoginT())
        Assert.Equal(1, sbi3.ReturnCd)
        Assert.Contains("sbiuser3", Host.Sessions(Site))
        Assert.DoesNotContain("sbiuser4", Host.Sessions(Site))
        Host.Run(Function() sbi3.logoutT())
    End Sub

    <Fact>
    Sub OrderIPOPOT_applies_the_status_list_shows_it_and_OrderAllCancelIPOPOT_removes_it()
        Dim sbi1 As ClassSBIPCE = Sbi(1)
        ' 2503 is closed for book-building: the list has no 申込 link for it.
        Host.Run(Function() sbi1.OrderIPOPOT("IPO", "2503", 100, 0, 0, 0, ""))
        Assert.Equal(-1, sbi1.result)
        Assert.Equal("失敗(該当銘柄の申込リンク見つからず)", sbi1.errmess)
        ' 100 shares at the strike price without points; then 300,000 yen at 1,300 yen with all points.
        Host.Run(Function() sbi1.OrderIPOPOT("IPO", "2501", 100, 0, 0, 0, "総合口座"))
        Assert.Equal(1, sbi1.result)
        Assert.Equal("成功", sbi1.mess)
        Assert.Equal("", sbi1.errmess)
        Host.Run(Function() sbi1.OrderIPOPOT("IPO", "2502", 0, 1300, -1, 300000, "総合口座"))
        Assert.Equal(1, sbi1.result)
        Assert.Equal({"2501 100 0 0", "2502 200 1300 100"}, Applied(1))
        Host.Run(Function() sbi1.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("2501,当選" & vbCrLf & "2502,落選", sbi1.Plist)

        sbi1.m_pin = "0000"
        Host.Run(Function() sbi1.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal("失敗(取引パスワード不正)", sbi1.errmess)
        Assert.Equal(2, Applied(1).Length)
        ' Back on the list, which shows no error.
        Host.Run(Function() sbi1.Check_ErrorDisplay())
        Assert.Equal("", sbi1.errmess)
        sbi1.m_pin = "1111"
        Host.Run(Function() sbi1.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal(1, sbi1.FinishSW)
        Assert.Equal("", sbi1.errmess)
        Assert.Empty(Applied(1))
        Host.Run(Function() sbi1.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("", sbi1.Plist)
    End Sub

    <Fact>
    Sub OrderIPOPOT_in_test_mode_stops_at_the_confirmation()
        Dim sbi3 As ClassSBIPCE = Sbi(3)
        sbi3.m_option_Testmode = True
        Host.Run(Function() sbi3.OrderIPOPOT("IPO", "2501", 100, 1200, 50, 0, ""))
        Assert.Equal(1, sbi3.result)
        Assert.Equal("テスト成功（確認画面まで・最終申込なし）", sbi3.mess)
        Assert.Empty(Applied(3))
        ' A timeout option of 0 waits the default time for the confirmation page.
        Host.WithTimeout(0, Sub() Host.Run(Function() sbi3.OrderIPOPOT("IPO", "2501", 100, 1200, 50, 0, "")))
        Assert.Equal(1, sbi3.result)
    End Sub

    <Fact>
    Sub OrderIPOPOT_fails_on_a_wrong_PIN_which_Check_ErrorDisplay_shows()
        Dim sbi2 As ClassSBIPCE = Sbi(2, pin:="0000")
        ' The job waits the whole timeout for the confirmation page before it reads the error.
        Host.WithTimeout(5000, Sub() Host.Run(Function() sbi2.OrderIPOPOT("IPO", "2501", 100, 0, 0, 0, "")))
        Assert.Equal(-1, sbi2.result)
        Assert.Equal("失敗(取引パスワード不正)", sbi2.errmess)
        Assert.Empty(Applied(2))
        Host.Run(Function() sbi2.Check_ErrorDisplay())
        Assert.Equal("失敗(取引パスワードが間違っています)", sbi2.errmess)
    End Sub

    <Fact>
    Sub GetBuyingPowerT_gives_the_amount_the_site_shows()
        Dim sbi3 As ClassSBIPCE = Sbi(3)
        Host.Run(Function() sbi3.GetBuyingPowerT())
        Assert.Equal(1, sbi3.FinishSW)
        Assert.Equal("3,000,000", sbi3.mess)
        ' A refused login is a login error; a page without the 必要精算額 row gives no amount.
        Dim wrong As ClassSBIPCE = Sbi(6, pass:="wrong")
        Host.Run(Function() wrong.GetBuyingPowerT())
        Assert.Equal("失敗(ログインエラー)", wrong.errmess)
        Dim sbi6 As ClassSBIPCE = Sbi(6)
        Host.Run(Function() sbi6.GetBuyingPowerT())
        Assert.Equal("", sbi6.mess)
    End Sub
End Class
