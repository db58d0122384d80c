' Part of the brokers stand-in (see Program.vb): the pages of Mizuho that the jobs walk through.
Public Class Mizuho
    Inherits Broker

    Private Const Site As String = " | みずほ証券ネット倶楽部"
    Private Const LoginUrl As String = "/web/rmfIndexWebAction.do"
    Private Const Ipo As String = "IPO/PO 申込・取消・抽選結果照会 "

    Public Sub New(data As JsonNode)
        MyBase.New(data, "mnc.mizuho-sc.com")
    End Sub

    Public Overrides Async Function Serve(ctx As HttpContext) As Task
        Dim f As Dictionary(Of String, String) = Await Fields(ctx)
        Dim user As String = CurrentUser(ctx)
        Dim path As String = ctx.Request.Path.Value
        Dim post As Boolean = ctx.Request.Method = "POST"
        Dim o As JsonNode = Offering(f.GetValueOrDefault("code"))
        If path = LoginUrl Then
            Dim acc As JsonNode = Account(f.GetValueOrDefault("userId"))
            Dim ok As Boolean = post AndAlso acc IsNot Nothing AndAlso CStr(acc("password")) = f.GetValueOrDefault("password")
            If ok Then StartSession(ctx, CStr(acc("user")))
            ' A live session goes on to the home page, as after a login.
            If ok Or (user IsNot Nothing And Not post) Then
                Await Redirect(ctx, "/web/home")
                Return
            End If
            Await Show(ctx, "ログイン｜みずほ証券ネット倶楽部",
                       "<form method=""post""><input id=""passwd2"" name=""userId""><input id=""passwd1"" name=""password"" type=""password"">" &
                       "<button type=""submit"" value=""buttonLogin"">ログイン</button></form>" & PasskeyButton("fidoAuthDisplay", "/web/passkey"),
                       If(post, "ユーザーネーム又はパスワードが正しくありません", ""))
            Return
        End If
        ' Any POST here logs in the account that brokers.json marks as the passkey holder, whoever
        ' sent it. A real passkey login needs a WebAuthn challenge and a signed assertion from the
        ' authenticator, which the server checks before it starts a session.
        If path = "/web/passkey" And post Then
            StartSession(ctx, PasskeyHolder())
            Await Redirect(ctx, "/web/home")
            Return
        End If
        If user Is Nothing Then
            Await Redirect(ctx, LoginUrl)
            Return
        End If
        Dim pin As String = f.GetValueOrDefault("pin")
        Dim pinError As String = If(pin = "", "取引パスワードを入力してください", If(pin <> CStr(Account(user)("pin")), "取引パスワードに誤りがあります", ""))
        Select Case path
            Case "/web/rmfCmnCauSysLgoAction.do"
                EndSession(ctx)
                Await Redirect(ctx, LoginUrl)
            Case "/web/home"
                Await Show(ctx, "ホーム" & Site, "<p>前回ログイン日時</p><h2>口座残高状況</h2><a href=""/web/offerings"">IPO/PO(募集・売出し銘柄)</a>")
            Case "/web/ipo"
                ' Each applied offering is a pair of rows: the stock, then the cancel link (until drawn) and the status.
                Dim open As String = "", applied As String = ""
                For Each offer In Offerings().Where(Function(x) CBool(x("open")))
                    open &= "<tr><td class=""col-stock""><span class=""txt-code"">" & CStr(offer("code")) & "</span></td><td>" &
                            If(Application(user, CStr(offer("code"))) Is Nothing, "<a class=""btn-secondary"" href=""/web/ipo/apply?code=" & CStr(offer("code")) & """>抽選申込</a>", "") & "</td></tr>"
                Next
                For Each a In Applications(user)
                    Dim drawn As String = Lottery(user, a.Code)
                    applied &= "<tr><td class=""col-stock"" colspan=""2""><span class=""txt-code"">" & a.Code & "</span></td></tr><tr><td>" &
                               If(drawn = "", "<a href=""/web/ipo/cancel?code=" & a.Code & """>抽選申込取消</a>", "") & "</td><td><p>" & If(drawn = "", "申込済", drawn) & "</p></td></tr>"
                Next
                Await Show(ctx, Ipo.Trim() & Site,
                           "<div><h2 class=""ttl-lvl-2"">抽選申込可能銘柄一覧</h2><table><tbody class=""list"">" & open & "</tbody></table></div>" &
                           "<div><h2 class=""ttl-lvl-2"">抽選申込済銘柄一覧</h2><table><caption>抽選申込済銘柄</caption><tbody class=""list"">" & applied & "</tbody></table></div>")
            Case "/web/ipo/apply", "/web/ipo/confirm"
                Dim price As Integer = 0
                Dim err As String = ""
                If f.GetValueOrDefault("priceType") = "limit" AndAlso (Not Integer.TryParse(f.GetValueOrDefault("price"), price) OrElse price < CInt(o("priceLow")) OrElse price > CInt(o("priceHigh"))) Then err = "申込価格は、仮条件の範囲外です"
                If f.GetValueOrDefault("priceType") = "" Then err = "申込価格を選択してください"
                If f.GetValueOrDefault("agree") = "" Then err = "目論見書の内容をご確認ください"
                If Not post Or err <> "" Then
                    Await Show(ctx, Ipo & "IPO/PO抽選申込" & Site,
                               "<form method=""post"" action=""/web/ipo/confirm""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """>" &
                               "<input type=""radio"" id=""radio01-01"" name=""priceType"" value=""limit""><input id=""number02"" name=""price"">" &
                               "<input type=""radio"" id=""radio01-02"" name=""priceType"" value=""strike"">" &
                               "<input type=""checkbox"" id=""checkbox-1"" name=""agree"" value=""1"">" &
                               "<button type=""submit"" class=""btn-proceed"">確認画面へ</button></form>", If(post, err, ""))
                Else
                    Await Confirm(ctx, o, price, "")
                End If
            Case "/web/ipo/done"
                If pinError <> "" Then
                    Await Confirm(ctx, o, CInt(f("price")), pinError)
                Else
                    Applications(user).Add(New Application With {.Code = CStr(o("code")), .Shares = CInt(o("unit")), .Price = CInt(f("price"))})
                    Await Show(ctx, Ipo & "IPO/PO抽選申込 -完了-" & Site, "<p>以下の抽選申込を受け付けました</p>")
                End If
            Case "/web/ipo/cancel"
                ' The PIN is checked on the first step; the second confirms.
                If post And pinError = "" Then
                    Await Show(ctx, Ipo & "IPO/PO抽選申込取消 -確認-" & Site,
                               "<form method=""post"" action=""/web/ipo/cancelDone""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """>" &
                               "<button type=""submit"" class=""btn-proceed"">取消</button></form>")
                Else
                    Await Show(ctx, Ipo & "IPO/PO抽選申込取消" & Site,
                               "<form method=""post""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """><input type=""password"" id=""passwd"" name=""pin"">" &
                               "<button type=""submit"" class=""btn-proceed"">確認画面へ</button></form>", If(post, pinError, ""))
                End If
            Case "/web/ipo/cancelDone"
                Applications(user).RemoveAll(Function(a) a.Code = CStr(o("code")))
                Await Redirect(ctx, "/web/ipo")
            Case "/web/offerings"
                Dim rows As String = ""
                For Each offer In Offerings()
                    rows &= "<tr><td>" & CStr(offer("code")) & "</td><td><a href=""/web/offerings/detail?code=" & CStr(offer("code")) & """>" & Esc(CStr(offer("name"))) & "</a></td></tr>"
                Next
                Await Show(ctx, "IPO/PO(募集・売出し銘柄)" & Site,
                           "<h1>新規/既公開株式等の募集・売出し</h1><table class=""tblMod02 mgt10t""><thead><tr><th>コード</th><th>銘柄名</th></tr></thead><tbody>" & rows & "</tbody></table>")
            Case "/web/offerings/detail"
                Await Show(ctx, "銘柄情報" & Site,
                           "<h1>新規公開株式等－銘柄情報</h1><h2 class=""headMod04"">" & Esc(CStr(o("name"))) & "（" & CStr(o("code")) & "）</h2><table class=""tblMod01 mgt10t"">" &
                           "<tr><th>市場</th><td>" & Esc(CStr(o("market"))) & "</td></tr><tr><th>上場予定日</th><td>" & CStr(o("listingDate")) & "</td></tr>" &
                           "<tr><th>仮条件</th><td>" & CInt(o("priceLow")).ToString("N0") & "～" & CInt(o("priceHigh")).ToString("N0") & "円</td></tr>" &
                           "<tr><th>ブックビルディング期間</th><td>" & CStr(o("bbStart")) & "～" & CStr(o("bbEnd")) & "</td></tr><tr><th>売買単位</th><td>" & CInt(o("unit")) & "株</td></tr></table>" &
                           "<form action=""/web/offerings""><input type=""submit"" value=""戻る""></form>")
            Case Else
                Await NotFound(ctx)
        End Select
    End Function

    ''' <summary>The confirmation of an application, with the trading PIN to enter.</summary>
    Private Function Confirm(ctx As HttpContext, o As JsonNode, price As Integer, err As String) As Task
        Return Show(ctx, Ipo & "IPO/PO抽選申込 -確認-" & Site,
                    "<form method=""post"" action=""/web/ipo/done""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """><input type=""hidden"" name=""price"" value=""" & price & """>" &
                    "<input type=""password"" id=""passwd"" name=""pin""><button type=""submit"" class=""btn-proceed"">申込</button></form>", err)
    End Function

    ''' <summary>A page with the header of a logged-in page (its third item the logout), the error display and the footer.</summary>
    Private Function Show(ctx As HttpContext, title As String, body As String, Optional err As String = "") As Task
        Return Page(ctx, title,
                    If(CurrentUser(ctx) Is Nothing, "", "<div class=""head-nav""><ul class=""navlink visible-lm""><li><a href=""/web/home"">ホーム</a></li>" &
                       "<li><a href=""/web/ipo"">申込・取消・抽選結果照会</a></li><li><a href=""/web/rmfCmnCauSysLgoAction.do"">ログアウト</a></li></ul></div>") &
                    "<div id=""error_display"">" & If(err = "", "", "<ul class=""error01List01""><li><span>" & Esc(err) & "</span></li></ul>") & "</div>" &
                    body & "<footer role=""contentinfo""></footer>")
    End Function
End Class
