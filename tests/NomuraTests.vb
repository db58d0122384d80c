' The jobs of ClassNomuraE against the stand-in site, as the workbook runs them. Each test has its own
' account: nomurauser1 the lottery outcomes, 2 the orders, 3 the cancels, 4 login and logout (its
' sessions are the tests' own, so that logoutT can be seen ending them), 5 the passkey's holder,
' 6 the extra authentication.
Public Class NomuraTests
    ''' <summary>
    ''' Key for this site's stored state and its sessions.
    ''' </summary>
    Private Const Site As String = "hometrade.nomura.co.jp"

    Private Shared Function Account(n As Integer) As ClassNomuraE
        ' The PIN is the account number's first digit repeated four times, e.g. "3333" for account
        ' 3.
        Return New ClassNomuraE With {.m_userid = "nomurauser" & n, .m_pass = "nomurapass" & n, .m_pin = New String(CStr(n)(0), 4)}
    End Function

    Private Shared Function Applied(user As String) As String()
        Dim list As JToken = Host.SiteState(Site)("applications")(user)
        ' Only the codes, in stored order; an empty array when the account has no list.
        Return If(list Is Nothing, {}, list.Select(Function(a) CStr(a("Code"))).ToArray())
    End Function

    ''' <summary>Runs OrderIPOPOT for the code and gives result and errmess.</summary>
    Private Shared Function Order(nomura As ClassNomuraE, code As Object) As String
        ' The code goes through as Object, so a test can pass a number as a spreadsheet cell
        ' would; 100 shares at price 0.
        Host.Run(Function() nomura.OrderIPOPOT("IPO", code, 100, 0, 0))
        ' Joined with a space, so "1 " means success with an empty errmess.
        Return nomura.result & " " & nomura.errmess
    End Function

    <Fact>
    Sub LoginT_by_user_id_and_logoutT_ends_the_session()
        Dim nomura As ClassNomuraE = Account(4)
        Host.Run(Function() nomura.LoginT())
        Assert.Equal(1, nomura.ReturnCd)
        ' A successful login sets FinishSWL to 1 as well as ReturnCd.
        Assert.Equal(1, nomura.FinishSWL)
        Assert.Contains("nomurauser4", Host.Sessions(Site))
        Host.Run(Function() nomura.logoutT())
        Assert.DoesNotContain("nomurauser4", Host.Sessions(Site))
    End Sub

    <Fact>
    Sub LoginT_by_branch_and_account_number()
        ' m_isAccount True makes LoginT treat the user ID as branch and account number; the site
        ' maps this one to nomurauser4.
        Dim nomura As New ClassNomuraE With {.m_userid = "104-0000004", .m_pass = "nomurapass4", .m_isAccount = True}
        Host.Run(Function() nomura.LoginT())
        Assert.Equal(1, nomura.ReturnCd)
        Assert.Contains("nomurauser4", Host.Sessions(Site))
        Host.Run(Function() nomura.logoutT())
        Assert.DoesNotContain("nomurauser4", Host.Sessions(Site))
    End Sub

    <Fact>
    Sub LoginT_by_passkey_logs_in_its_holder()
        Dim nomura As New ClassNomuraE With {.m_userid = "PASSKEY", .m_pass = "PASSKEY"}
        Host.Run(Function() nomura.LoginT())
        Assert.Equal(1, nomura.ReturnCd)
        Assert.Contains("nomurauser5", Host.Sessions(Site))
        Host.Run(Function() nomura.logoutT())
    End Sub

    <Fact>
    Sub LoginT_goes_on_after_the_extra_authentication()
        Dim nomura As ClassNomuraE = Account(6)
        ' Account 6 meets an extra authentication step, and LoginT still ends with ReturnCd 1 and
        ' a live session.
        Host.Run(Function() nomura.LoginT())
        Assert.Equal(1, nomura.ReturnCd)
        Assert.Contains("nomurauser6", Host.Sessions(Site))
        Host.Run(Function() nomura.logoutT())
    End Sub

    <Fact>
    Sub LoginT_with_a_wrong_password_fails_and_Check_ErrorDisplay_gives_the_site_s_text()
        Dim nomura As ClassNomuraE = Account(4)
        nomura.m_pass = "wrong"
        Host.Run(Function() nomura.LoginT())
        Assert.Equal(-1, nomura.ReturnCd)
        Assert.Equal("失敗(Login認証エラー)", nomura.mess)
        Host.Run(Function() nomura.Check_ErrorDisplay())
        ' Here Check_ErrorDisplay sets result to -1 and gives the site's text as it stands, with
        ' no prefix added.
        Assert.Equal(-1, nomura.result)
        Assert.Equal("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試しください。", nomura.errmess)
        ' An order on the refused object returns -2 with the login-error text.
        Assert.Equal("-2 失敗(ログインエラー)", Order(nomura, "2501"))
        ' Restoring the password on the same object lets the next LoginT succeed, after which
        ' Check_ErrorDisplay finds no error.
        nomura.m_pass = "nomurapass4"
        Host.Run(Function() nomura.LoginT())
        Host.Run(Function() nomura.Check_ErrorDisplay())
        Assert.Equal("", nomura.errmess)
        Host.Run(Function() nomura.logoutT())
    End Sub

    <Fact>
    Sub OrderIPOPOT_applies_and_the_status_lists_the_application()
        Dim nomura As ClassNomuraE = Account(2)
        ' Cancels whatever an earlier run left on the account, so Applied starts empty.
        Host.Run(Function() nomura.OrderAllCancelIPOPOT("IPO"))
        nomura.m_option_Testmode = True
        Assert.Equal("1 ", Order(nomura, "2502"))
        Assert.Equal("テスト成功", nomura.mess)
        Assert.Empty(Applied("nomurauser2"))
        nomura.m_option_Testmode = False
        ' A number, as an Excel cell gives the code.
        Assert.Equal("1 ", Order(nomura, 2501))
        Assert.Equal("成功", nomura.mess)
        Assert.Equal({"2501"}, Applied("nomurauser2"))
        Host.Run(Function() nomura.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("2501,申込中" & vbCrLf, nomura.Plist)
        ' A second order for the same code is refused with -1 and the site's text.
        Assert.Equal("-1 失敗(指定銘柄は需抽選申込済です)", Order(nomura, "2501"))
    End Sub

    <Fact>
    Sub OrderIPOPOT_refuses_a_wrong_PIN_a_code_not_offered_and_a_closed_offering()
        Dim nomura As ClassNomuraE = Account(2)
        nomura.m_pin = "0000"
        ' A wrong PIN gives -2 and stores nothing, while the refusals below give -1.
        Assert.Equal("-2 失敗(取引パスワード不正)", Order(nomura, "2502"))
        Assert.DoesNotContain("2502", Applied("nomurauser2"))
        Assert.Equal("-1 失敗(該当銘柄が見つかりません)", Order(nomura, "9999"))
        Assert.Equal("-1 失敗(指定銘柄の需要申告を受け付けていません)", Order(nomura, "2503"))
    End Sub

    <Fact>
    Sub OrderAllCancelIPOPOT_cancels_every_application_but_not_with_a_wrong_PIN()
        Dim nomura As ClassNomuraE = Account(3)
        ' Clears earlier applications so the list holds just the two placed next.
        Host.Run(Function() nomura.OrderAllCancelIPOPOT("IPO"))
        Order(nomura, "2501")
        Order(nomura, "2502")
        Assert.Equal({"2501", "2502"}, Applied("nomurauser3"))
        nomura.m_pin = "0000"
        ' With a wrong PIN the cancel fails as a whole: both applications remain.
        Host.Run(Function() nomura.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal("失敗(取引パスワード不正)", nomura.errmess)
        Assert.Equal({"2501", "2502"}, Applied("nomurauser3"))
        ' "3333" is this account's PIN, so the next cancel succeeds.
        nomura.m_pin = "3333"
        Host.Run(Function() nomura.OrderAllCancelIPOPOT("IPO"))
        Assert.Empty(Applied("nomurauser3"))
        Host.Run(Function() nomura.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("", nomura.Plist)
    End Sub

    <Fact>
    Sub GetIPOPOSubscribeStatusT_gives_the_lottery_outcomes_and_finishes_on_a_wrong_kind()
        Dim nomura As ClassNomuraE = Account(1)
        Host.Run(Function() nomura.OrderAllCancelIPOPOT("IPO"))
        Order(nomura, "2501")
        Order(nomura, "2502")
        Host.Run(Function() nomura.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("2501,当選" & vbCrLf & "2502,落選" & vbCrLf, nomura.Plist)
        ' Reset first, so the assertion below shows that the job itself sets FinishSW.
        nomura.FinishSW = 0
        ' "PO" is a kind this job does not accept: errmess gets the code-error text and FinishSW
        ' becomes 1.
        Host.Run(Function() nomura.GetIPOPOSubscribeStatusT("PO"))
        Assert.Equal("区分コードエラー", nomura.errmess)
        Assert.Equal(1, nomura.FinishSW)
    End Sub

    <Fact>
    Sub GetIPOPOInfoT_reports_every_offering()
        Dim nomura As ClassNomuraE = Account(1)
        Host.Run(Function() nomura.GetIPOPOInfoT("IPO"))
        Assert.Equal("", nomura.errmess)
        ' Split pieces minus one counts the markers, one per offering, three here.
        Assert.Equal(3, nomura.mess.Split({"■■■"}, StringSplitOptions.None).Length - 1)
        ' This site's name row joins code, name and market with spaces; only the price range is
        ' quoted.
        Assert.Contains("銘柄,2501 テスト工業 東証グロース" & vbCrLf & "仮条件,""1,000～1,200円""" & vbCrLf & "ブックビルディング期間,2026/12/10～2026/12/18", nomura.mess)
        Assert.Contains("銘柄,2502 サンプル技研 東証スタンダード", nomura.mess)
        Assert.Contains("銘柄,2503 見本ホールディングス 東証グロース", nomura.mess)
    End Sub
End Class
