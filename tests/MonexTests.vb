' ClassMonexE's jobs as the workbook runs them, against the stand-in Monex site. Each test has its own
' account (monexuserN, monexpassN, PIN NNNN); monexuser5 holds the passkey.
Public Class MonexTests

    ''' <summary>
    ''' Account n: ID and password end in n, and StrDup makes the PIN n repeated four times unless
    ''' pin is given, so Monex(3, "9999") carries a wrong PIN.
    ''' </summary>
    Private Shared Function Monex(n As Integer, Optional pin As String = Nothing) As ClassMonexE
        Return New ClassMonexE With {.m_userid = "monexuser" & n, .m_pass = "monexpass" & n, .m_pin = If(pin, StrDup(4, CStr(n)))}
    End Function

    ''' <summary>The site's applications of this account, as "code:shares:price,...".</summary>
    Private Shared Function Applied(m As ClassMonexE) As String
        ' Reads by the object's own user ID, so the helper follows whatever account the object
        ' holds.
        Dim apps As JToken = Host.SiteState("mst.monex.co.jp")("applications")(m.m_userid)
        ' A missing list is read as an empty JArray and gives ""; each entry becomes
        ' code:shares:price, e.g. "2501:100:0".
        Return String.Join(",", If(apps, New JArray).Select(Function(a) a("Code").ToString() & ":" & a("Shares").ToString() & ":" & a("Price").ToString()))
    End Function

    <Fact>
    Sub LoginT_fails_for_a_wrong_password_logs_in_and_logoutT_ends_the_session()
        Dim m As ClassMonexE = Monex(2)
        m.m_pass = "wrong"
        Host.Run(Function() m.LoginT())
        Assert.Equal(-1, m.ReturnCd)
        Assert.Equal("失敗(Login認証エラー)", m.mess)
        ' A refused login leaves no session behind for the account.
        Assert.DoesNotContain(m.m_userid, Host.Sessions("mst.monex.co.jp"))
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        ' Comparing arrays checks the return code and the message in one assertion.
        Assert.Equal({"-1", "失敗(ログインエラー)"}, {CStr(m.ReturnCd), m.errmess})

        m = Monex(2)
        Host.Run(Function() m.LoginT())
        Assert.Equal(1, m.ReturnCd)
        ' A successful login also leaves the order page address in m_Genbutsu_Url.
        Assert.EndsWith("/pc/ipo/orders", m.m_Genbutsu_Url)
        Assert.Contains(m.m_userid, Host.Sessions("mst.monex.co.jp"))

        Host.Run(Function() m.logoutT())
        ' FinishSWL 1 marks the logout job as finished.
        Assert.Equal(1, m.FinishSWL)
        Assert.DoesNotContain(m.m_userid, Host.Sessions("mst.monex.co.jp"))
    End Sub

    <Fact>
    Sub LoginT_by_passkey_logs_in_its_holder()
        Dim m As New ClassMonexE With {.m_userid = "PASSKEY", .m_pass = "PASSKEY"}
        Host.Run(Function() m.LoginT())
        Assert.Equal(1, m.ReturnCd)
        Assert.Contains("monexuser5", Host.Sessions("mst.monex.co.jp"))
        Host.Run(Function() m.logoutT())
    End Sub

    <Fact>
    Sub OrderIPOPOT_applies_GetIPOPOSubscribeStatusT_lists_and_OrderAllCancelIPOPOT_cancels()
        Dim m As ClassMonexE = Monex(1)
        m.m_option_Testmode = True
        ' This OrderIPOPOT takes six arguments, passed here as strings; the last is empty.
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", "100", "0", "0", ""))
        ' Test mode reports success with its own text yet stores nothing, so the same order can be
        ' placed for real next.
        Assert.Equal({"1", "テスト成功", ""}, {CStr(m.result), m.mess, Applied(m)})

        m.m_option_Testmode = False
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", "100", "0", "0", ""))
        Assert.Equal({"1", "成功", ""}, {CStr(m.result), m.mess, m.errmess})
        Host.Run(Function() m.Check_ErrorDisplay())
        Assert.Equal("", m.errmess)
        Host.Run(Function() m.OrderIPOPOT("IPO", "2502", "200", "1200", "0", ""))
        Assert.Equal(1, m.result)
        ' Shares and price are stored as given: 100 at 0 for 2501, 200 at 1200 for 2502.
        Assert.Equal("2501:100:0,2502:200:1200", Applied(m))
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("2501,当選" & vbCrLf & "2502,落選" & vbCrLf, m.Plist)

        ' Cancels all applications of the kind in one call, leaving errmess empty and the stored
        ' list empty.
        Host.Run(Function() m.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal({"", ""}, {m.errmess, Applied(m)})
        Host.Run(Function() m.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("", m.Plist)
    End Sub

    <Fact>
    Sub OrderIPOPOT_fails_for_a_wrong_PIN_and_for_codes_not_offered()
        Dim m As ClassMonexE = Monex(3, "9999")
        Host.Run(Function() m.OrderIPOPOT("IPO", "2501", "100", "1000", "0", ""))
        ' Check_ErrorDisplay then turns result to 0 but keeps the same text in errmess.
        Assert.Equal({"-1", "失敗(取引パスワードエラー)"}, {CStr(m.result), m.errmess})
        Host.Run(Function() m.Check_ErrorDisplay())
        Assert.Equal({"0", "失敗(取引パスワードエラー)"}, {CStr(m.result), m.errmess})

        Host.Run(Function() m.OrderIPOPOT("IPO", "2503", "100", "0", "0", ""))
        ' 2503 is listed but not taking applications while 9999 is not found at all; both give -1
        ' and differ only by the text.
        Assert.Equal({"-1", "失敗(指定銘柄の需要申告を受け付けていません)"}, {CStr(m.result), m.errmess})
        Host.Run(Function() m.OrderIPOPOT("IPO", "9999", "100", "0", "0", ""))
        Assert.Equal({"-1", "失敗(銘柄コードが見つかりません)"}, {CStr(m.result), m.errmess})
        ' None of the refused orders stored an application.
        Assert.Equal("", Applied(m))
    End Sub

    <Fact>
    Sub GetIPOPOInfoT_reports_every_offering()
        Dim m As ClassMonexE = Monex(4)
        Host.Run(Function() m.GetIPOPOInfoT("IPO"))
        ' The info text opens with the marker line, then label,value lines per offering; each
        ' later marker follows a CRLF and the text ends without one.
        Assert.StartsWith("■■■" & vbCrLf & "銘柄コード,2501" & vbCrLf & "銘柄名,テスト工業" & vbCrLf, m.mess)
        Assert.Contains(vbCrLf & "■■■" & vbCrLf & "銘柄コード,2502" & vbCrLf, m.mess)
        Assert.Contains(vbCrLf & "■■■" & vbCrLf & "銘柄コード,2503" & vbCrLf, m.mess)
        Assert.EndsWith(vbCrLf & "上場日,2027/01/22", m.mess)
    End Sub
End Class
