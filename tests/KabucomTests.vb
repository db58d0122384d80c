' The jobs of ClassKabucomE2 against the stand-in kabu.co.jp site, as the host runs them. Each test has its
' own account (kabucomuser1 draws lots on 2501 and 2502), and leaves it as it would find it again.
Public Class KabucomTests

    ''' <summary>
    ''' The passwords follow the pattern kabucompassN; the tests set m_pass to "wrong" to make the
    ''' site refuse.
    ''' </summary>
    Private Shared Function Kabucom(user As Integer) As ClassKabucomE2
        Return New ClassKabucomE2 With {.m_userid = "kabucomuser" & user, .m_pass = "kabucompass" & user}
    End Function

    ''' <summary>The codes this account has applied for on the site.</summary>
    Private Shared Function Applied(k As ClassKabucomE2) As String()
        ' The site keys applications by user id; a user with no key gives an empty array, not
        ' Nothing.
        Dim list As JToken = Host.SiteState("s10.kabu.co.jp")("applications")(k.m_userid)
        Return If(list Is Nothing, New String() {}, list.Select(Function(a) CStr(a("Code"))).ToArray())
    End Function

    Private Shared Sub Order(k As ClassKabucomE2, code As String, Optional price As Integer = 0)
        ' Every order is for 100 shares. A price of 0 is the default; 2502 takes 1200, which is
        ' inside its price range, while 1500 is outside it.
        Host.Run(Function() k.OrderIPOPOT("IPO", code, 100, price))
    End Sub

    <Fact>
    Sub LoginT_refuses_a_wrong_password_logs_in_and_logoutT_ends_the_session()
        Dim k As ClassKabucomE2 = Kabucom(4)
        k.m_pass = "wrong"
        ' A refused login gives ReturnCd 9 and opens no session on the site.
        Host.Run(Function() k.LoginT())
        Assert.Equal(9, k.ReturnCd)
        Assert.Equal("失敗(Login認証エラー)", k.mess)
        Assert.DoesNotContain("kabucomuser4", Host.Sessions("s10.kabu.co.jp"))
        ' The job that reads LoginT's failure ends with it.
        Host.Run(Function() k.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("失敗(Login認証エラー)", k.errmess)
        Assert.Equal("", k.Plist)

        k.m_pass = "kabucompass4"
        Host.Run(Function() k.LoginT())
        Assert.Equal(1, k.ReturnCd)
        ' After a successful login, ReturnCd and FinishSWL are both 1.
        Assert.Equal(1, k.FinishSWL)
        Assert.Contains("kabucomuser4", Host.Sessions("s10.kabu.co.jp"))

        Host.Run(Function() k.logoutT())
        Assert.DoesNotContain("kabucomuser4", Host.Sessions("s10.kabu.co.jp"))
    End Sub

    <Fact>
    Sub OrderIPOPOT_applies_once_for_an_offering()
        Dim k As ClassKabucomE2 = Kabucom(2)
        ' Cancelling first means the order below cannot be refused as a second application for
        ' 2501.
        Host.Run(Function() k.OrderAllCancelIPOPOT("IPO"))
        Order(k, "2501")
        Assert.Equal(1, k.result)
        Assert.Equal("成功", k.mess)
        Assert.Equal({"2501"}, Applied(k))
        Host.Run(Function() k.GetIPOPOSubscribeStatusT("IPO"))
        Assert.StartsWith("2501,申込済" & vbCrLf, k.Plist)

        ' A second order for the same code is refused with result -2, and the site still lists a
        ' single application.
        Order(k, "2501")
        Assert.Equal(-2, k.result)
        Assert.Equal("失敗(１銘柄につき２件以上の需要申告はできません)", k.mess)
        Assert.Equal({"2501"}, Applied(k))
    End Sub

    <Fact>
    Sub OrderIPOPOT_refuses_what_cannot_be_applied_for()
        Dim k As ClassKabucomE2 = Kabucom(3)
        ' 9999 is not offered, 2503 is past its book-building period (GetIPOPOInfoT shows it as
        ' 受付終了), and 1500 lies outside 2502's price range.
        Order(k, "9999")
        Assert.Equal("失敗(失敗(指定銘柄の需要申告がありません。))", k.mess)
        Order(k, "2503")
        Assert.Equal("失敗(Iブックビル受付期間外)", k.mess)
        Order(k, "2502", 1500)
        Assert.Equal("失敗(価格が仮条件の範囲外です)", k.mess)
        Assert.Equal(-2, k.result)

        ' In test mode the job reports success with result 1, yet the Assert.Empty below shows
        ' that nothing reached the site.
        k.m_option_Testmode = True
        Order(k, "2502", 1200)
        Assert.Equal("テスト成功", k.mess)
        Assert.Equal(1, k.result)
        k.m_option_Testmode = False
        k.m_pass = "wrong"
        Order(k, "2502", 1200)
        Assert.Equal("失敗(パスワードエラー)", k.mess)
        Assert.Equal(-2, k.result)
        Assert.Empty(Applied(k))
    End Sub

    <Fact>
    Sub OrderAllCancelIPOPOT_cancels_every_application_with_the_password()
        Dim k As ClassKabucomE2 = Kabucom(2)
        Order(k, "2501")
        Order(k, "2502", 1200)
        k.m_pass = "wrong"
        Host.Run(Function() k.OrderAllCancelIPOPOT("IPO"))
        ' A wrong password cancels nothing: both applications stay.
        Assert.Equal(-2, k.result)
        Assert.Equal(2, Applied(k).Length)

        k.m_pass = "kabucompass2"
        Host.Run(Function() k.OrderAllCancelIPOPOT("IPO"))
        Assert.Equal("", k.errmess)
        Assert.Empty(Applied(k))
        Host.Run(Function() k.GetIPOPOSubscribeStatusT("IPO"))
        ' The status list puts the newest application first: 2502 before 2501.
        Assert.StartsWith("2502,取消済" & vbCrLf & "2501,取消済" & vbCrLf, k.Plist)
        ' The category is accepted in lower case, and cancelling with nothing left to cancel is
        ' not an error; "PO" is refused with 区分コードエラー.
        Host.Run(Function() k.OrderAllCancelIPOPOT("ipo"))
        Assert.Equal("", k.errmess)

        Host.Run(Function() k.OrderAllCancelIPOPOT("PO"))
        Assert.Equal("区分コードエラー", k.errmess)
    End Sub

    <Fact>
    Sub GetIPOPOInfoT_reports_every_offering()
        Dim k As ClassKabucomE2 = Kabucom(1)
        Host.Run(Function() k.GetIPOPOInfoT("IPO"))
        Assert.Equal("", k.errmess)
        ' Each offering's block is separated by ■■■, so three parts mean three offerings.
        Assert.Equal(3, k.Plist.Split({"■■■"}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' The price range is quoted because "1,200～1,400円" holds a comma.
        Assert.Contains(vbCrLf & "名称(コード/市場) ,見本ホールディングス（2503/東証グロース）" & vbCrLf & "公開予定日 ,2027/01/22" & vbCrLf &
                        "ブックビルディング期間,2026/12/01～2026/12/09" & vbCrLf & "仮条件価格,""1,200～1,400円""" & vbCrLf & "受付状況 ,受付終了" & vbCrLf &
                        "取扱状況,ブックビル受付終了", k.Plist)
        Assert.Contains("取扱状況,ブックビル受付中" & vbCrLf & "当社購入申込期間,－" & vbCrLf & "募集・売出価格,""－""" & vbCrLf & "申込受付 ,申込", k.Plist)
    End Sub

    <Fact>
    Sub GetIPOPOSubscribeStatusT_lists_applications_with_lottery_results()
        Dim k As ClassKabucomE2 = Kabucom(1)
        ' On this account the site draws 2501 as won and 2502 as lost, and lists 2502 first, as
        ' the newest.
        Order(k, "2501")
        Order(k, "2502", 1200)
        Host.Run(Function() k.GetIPOPOSubscribeStatusT("IPO"))
        ' A second run gives the same list, not the first one's lines again.
        Host.Run(Function() k.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("", k.errmess)
        Assert.Equal("2502,落選" & vbCrLf & "2501,当選/購入済" & vbCrLf, k.Plist)

        ' Account 3 ends its own test with no applications, so the site has none to list.
        Dim none As ClassKabucomE2 = Kabucom(3)
        Host.Run(Function() none.GetIPOPOSubscribeStatusT("IPO"))
        Assert.Equal("失敗(IPO申込情報なし)", none.errmess)
        Assert.Equal("", none.Plist)
    End Sub
End Class
