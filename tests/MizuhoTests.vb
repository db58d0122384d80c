' ClassMizuhoE's jobs as the workbook runs them, against the stand-in Mizuho site. Each test has its
' own account (mizuhouser1..4, 5 the passkey's holder), except that the login and logout tests share one and
' both end logged out, and the cancel after a refused login uses the orders' account.
Public Class MizuhoTests
    ''' <summary>
    ''' Key under which Host keeps this site's stored state and its set of logged-in user IDs;
    ''' Applied and the session assertions both read by it.
    ''' </summary>
    Private Const Site As String = "mnc.mizuho-sc.com"

    ''' <summary>
    ''' Builds the object for account number user: ID and password end in that number, and the PIN
    ''' is its first digit repeated four times, so account 3 gets "3333"; a pass argument replaces
    ''' only the password.
    ''' </summary>
    Private Shared Function Mizuho(user As Integer, Optional pass As String = Nothing) As ClassMizuhoE
        Return New ClassMizuhoE With {.m_userid = "mizuhouser" & user, .m_pass = If(pass, "mizuhopass" & user), .m_pin = New String(CStr(user)(0), 4)}
    End Function

    ''' <summary>The codes this account has applied for on the site, joined by commas.</summary>
    Private Shared Function Applied(user As Integer) As String
        ' Looks up the application list the site stores for that account; the indexers give
        ' Nothing when the account has none yet.
        Dim list As JToken = Host.SiteState(Site)("applications")("mizuhouser" & user)
        ' No list gives an empty string; otherwise each entry becomes code@price in stored order,
        ' e.g. "2501@1200,2502@0", so an order test can compare all applications as one string.
        Return If(list Is Nothing, "", String.Join(",", list.Select(Function(a) CStr(a("Code")) & "@" & CStr(a("Price")))))
    End Function

    <Fact>
    Sub LoginT_logs_in_or_gives_the_failure_text()
        ' Same account with a wrong password, so every job on this object meets a refused login.
        Dim wrong As ClassMizuhoE = Mizuho(3, "wrong")
        Host.Run(Function() wrong.LoginT())
        ' LoginT reports the refusal through ReturnCd -1 and a fixed text in mess, while
        ' Check_ErrorDisplay afterwards puts the site's own message into errmess.
        Assert.Equal(-1, wrong.ReturnCd)
        Assert.Equal("失敗(Login認証エラー)", wrong.mess)
        Host.Run(Function() wrong.Check_ErrorDisplay())
        Assert.Equal("失敗(ユーザーネーム又はパスワードが正しくありません)", wrong.errmess)
        ' With the login refused, the info and status jobs stop with the same login-error text
        ' instead of reading any page.
        Host.Run(Function() wrong.GetIPOPOInfoT("IPO"))
        Assert.Equal("失敗(ログインエラー)", wrong.errmess)
        Host.Run(Function() wrong.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("失敗(ログインエラー)", wrong.errmess)

        Dim m As ClassMizuhoE = Mizuho(3)
        Host.Run(Function() m.LoginT())
        Assert.Equal(1, m.ReturnCd)
        ' Host.Sessions lists the user IDs the site holds live sessions for; membership there is
        ' how these tests see a login or logout take effect.
        Assert.Contains("mizuhouser3", Host.Sessions(Site))
        Host.Run(Function() m.Check_ErrorDisplay())
        Assert.Equal("", m.errmess)
        ' Off the site, a new object's login finds the live session by the page the site shows.
        Host.Run(Function()
                     ' Runs through Host.Run like the jobs, so the browser call happens in the
                     ' same context; the next login then starts from a blank page.
                     view2.CoreWebView2.Navigate("about:blank")
                     Return Task.CompletedTask
                 End Function)
        Dim again As ClassMizuhoE = Mizuho(3)
        ' A fresh object with no state of its own still gets ReturnCd 1 and an empty mess, because
        ' the site already holds a live session for the account.
        Host.Run(Function() again.LoginT())
        Assert.Equal(1, again.ReturnCd)
        Assert.Equal("", again.mess)
        ' Ends logged out, which the logout test sharing this account relies on.
        Host.Run(Function() again.logoutT())
    End Sub

    <Fact>
    Sub LoginT_by_passkey_logs_in_its_holder()
        ' PASSKEY in both fields selects passkey login, and the site logs in account 5, seen by
        ' its ID among the sessions.
        Dim m As New ClassMizuhoE With {.m_userid = "PASSKEY", .m_pass = "PASSKEY"}
        Host.Run(Function() m.LoginT())
        Assert.Equal(1, m.ReturnCd)
        Assert.Contains("mizuhouser5", Host.Sessions(Site))
        Host.Run(Function() m.logoutT())
    End Sub

    <Fact>
    Sub logoutT_ends_the_sites_session()
        Dim m As ClassMizuhoE = Mizuho(3)
        Host.Run(Function() m.LoginT())
        Assert.Contains("mizuhouser3", Host.Sessions(Site))
        Host.Run(Function() m.logoutT())
        Assert.DoesNotContain("mizuhouser3", Host.Sessions(Site))
    End Sub

    <Fact>
    Sub OrderIPOPOT_applies_and_OrderAllCancelIPOPOT_cancels_every_application()
        Dim m As ClassMizuhoE = Mizuho(2)
        ' The arguments are kind, code, shares, price and a last value; a price of 0 is stored as
        ' 0, as Applied later shows for 2502.
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 1200, 0))
        Assert.Equal(1, m.result)
        Assert.Equal("成功", m.mess)
        Host.Run(Function() m.OrderIPOPOT("IPO", "2502", 100, 0, 0))
        Assert.Equal(1, m.result)
        Assert.Equal("2501@1200,2502@0", Applied(2))
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        ' Plist holds one "code,status" line per application, each ended by CRLF, in application
        ' order.
        Assert.Equal("2501,申込済" & vbCrLf & "2502,申込済" & vbCrLf, m.Plist)

        ' One call cancels every application of the kind; afterwards the site stores none, the
        ' status list is empty and errmess stays blank.
        Host.Run(Function() m.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal("", Applied(2))
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("", m.Plist)
        Assert.Equal("", m.errmess)
    End Sub

    <Fact>
    Sub OrderAllCancelIPOPOT_ends_after_a_refused_login()
        Dim m As ClassMizuhoE = Mizuho(2)
        ' One application made with the right password, so the refused cancel below has something
        ' it must leave alone.
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 0, 0))
        Dim wrong As ClassMizuhoE = Mizuho(2, "wrong")
        ' Logging out first ensures no live session remains, so the cancel has to log in with the
        ' wrong password and is refused.
        Host.Run(Function() wrong.logoutT())
        Host.Run(Function() wrong.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal("失敗(ログインエラー)", wrong.errmess)
        ' FinishSW 1 with the login-error text shows the job ended without cancelling; 2501 is
        ' still stored until the last line cancels it with the right password.
        Assert.Equal(1, wrong.FinishSW)
        Assert.Equal("2501@0", Applied(2))
        Host.Run(Function() m.OrderAllCancelIPOPOT("IPO"))
    End Sub

    <Fact>
    Sub GetIPOPOSubscribeStatusT_gives_the_lottery_outcomes()
        ' Drawn applications cannot be cancelled: on a site that ran this before, the orders find them already there.
        Dim m As ClassMizuhoE = Mizuho(1)
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 0, 0))
        Host.Run(Function() m.OrderIPOPOT("IPO", "2502", 100, 0, 0))
        ' Applied lists both codes in the order they were placed.
        Assert.Equal("2501@0,2502@0", Applied(1))
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        ' The status differs per code on this account: 2501 drawn, 2502 not.
        Assert.Equal("2501,当選" & vbCrLf & "2502,落選" & vbCrLf, m.Plist)
    End Sub

    <Fact>
    Sub OrderIPOPOT_reports_a_wrong_PIN_a_price_out_of_range_and_a_code_not_offered()
        Dim m As ClassMizuhoE = Mizuho(4)
        ' "0000" does not match this account's "4444", so the order is refused at the
        ' trading-password step with result -2, apart from the 0 that the other refusals give.
        m.m_pin = "0000"
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 0, 0))
        Assert.Equal(-2, m.result)
        Assert.Equal("失敗(パスワードNG)", m.errmess)
        Host.Run(Function() m.Check_ErrorDisplay())
        Assert.Equal("失敗(取引パスワードに誤りがあります)", m.errmess)
        ' The PIN is still wrong here, yet the price-range error comes back: 900 lies below the
        ' 1,000 lower bound that the info page shows for 2501.
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 900, 0))
        Assert.Equal(0, m.result)
        Assert.Equal("失敗(申込価格が範囲外)", m.errmess)
        ' 9999 is not offered, and this refusal likewise comes back with result 0 and its own
        ' text, not the PIN error.
        Host.Run(Function() m.OrderIPOPOT("IPO", "9999", 100, 0, 0))
        Assert.Equal(0, m.result)
        Assert.Equal("失敗(注文申込NG。既に申し込み中の可能性があります(CODE_NOT_FOUND)", m.errmess)
        ' Test mode stops at the confirmation.
        m.m_option_Testmode = True
        ' Still with the wrong PIN, test mode reports success with its own text and stores no
        ' application.
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", 100, 0, 0))
        Assert.Equal(1, m.result)
        Assert.Equal("テスト成功", m.mess)
        Assert.Equal("", Applied(4))
    End Sub

    <Fact>
    Sub GetIPOPOInfoT_reports_every_offering_with_its_own_data()
        Dim m As ClassMizuhoE = Mizuho(4)
        Host.Run(Function() m.GetIPOPOInfoT("IPO"))
        Assert.Equal("", m.errmess)
        ' Splitting on the marker line with empty entries removed leaves one block per offering.
        Dim blocks As String() = m.mess.Split({"■■■" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, blocks.Length)
        ' Each block is "label,value" lines ended by CRLF; a value that contains a comma, like the
        ' price range, is wrapped in double quotes.
        Assert.Equal("銘柄,テスト工業（2501）" & vbCrLf & "市場,東証グロース" & vbCrLf & "上場予定日,2027/01/20" & vbCrLf & "仮条件,""1,000～1,200円""" & vbCrLf &
                     "ブックビルディング期間,""2026/12/10～2026/12/18""" & vbCrLf & "売買単位,100株" & vbCrLf, blocks(0))
        Assert.StartsWith("銘柄,サンプル技研（2502）" & vbCrLf & "市場,東証スタンダード", blocks(1))
        Assert.StartsWith("銘柄,見本ホールディングス（2503）", blocks(2))
    End Sub
End Class
