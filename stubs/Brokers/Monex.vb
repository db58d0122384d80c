' Part of the brokers stand-in (see Program.vb): the pages of Monex that the jobs walk through.
' The login and the logged-in pages are on mst.monex.co.jp (the session cookie is kept per host); the
' IPO description list and its detail pages, which need no login here, are on mxp3.monex.co.jp.
Public Class Monex
    Inherits Broker

    Private Const LoginUrl As String = "https://mst.monex.co.jp/pc/ITS/login/LoginIDPassword.jsp"

    Public Sub New(data As JsonNode)
        MyBase.New(data, "mst.monex.co.jp", "mxp3.monex.co.jp")
    End Sub

    Public Overrides Async Function Serve(ctx As HttpContext) As Task
        Dim f As Dictionary(Of String, String) = Await Fields(ctx)
        Dim posted As Boolean = ctx.Request.Method = "POST"
        Dim o As JsonNode = Offering(f.GetValueOrDefault("code"))
        Select Case ctx.Request.Path.Value
            Case "/pc/ITS/login/LoginIDPassword.jsp"
                Dim a As JsonNode = Account(f.GetValueOrDefault("loginid"))
                If posted AndAlso a IsNot Nothing AndAlso CStr(a("password")) = f.GetValueOrDefault("passwd") Then
                    StartSession(ctx, CStr(a("user")))
                    Await Redirect(ctx, "/pc/mypage")
                Else
                    Await Page(ctx, "ログイン／マネックス証券", If(posted, "<p>ログインID または パスワードがご登録と異なります</p>", "") &
                               "<form method=""post""><input name=""loginid""><input name=""passwd"" type=""password""><button>ログイン</button></form>" &
                               PasskeyButton("passkeys", "/pc/ITS/login/Passkey.jsp"))
                End If
                Return
            Case "/pc/ITS/login/Passkey.jsp"
                ' Any request to this path, of any method, starts a session for the account
                ' PasskeyHolder gives, with no passkey assertion sent or verified, unlike a
                ' WebAuthn passkey login, which signs in only after the server checks a signed
                ' assertion.
                StartSession(ctx, PasskeyHolder())
                Await Redirect(ctx, "/pc/mypage")
                Return
            Case "/pc/servlet/ITS/stock/IpoDescList"
                Await Page(ctx, "新規公開株式 銘柄一覧", "<h1>新規公開株式 銘柄一覧</h1>" & String.Concat(Offerings().Select(Function(x) _
                    $"<p>{Esc(x("name"))}（{x("code")}）<a href=""IpoDesc?code={x("code")}"">詳細情報</a></p>")))
                Return
            Case "/pc/servlet/ITS/stock/IpoDesc"
                If o Is Nothing Then Await NotFound(ctx) : Return
                Await Page(ctx, "銘柄詳細情報", $"<h1>銘柄詳細情報</h1><table><tr><th>銘柄コード</th><td>{o("code")}</td></tr>" &
                           $"<tr><th>銘柄名</th><td>{Esc(o("name"))}</td></tr><tr><th>市場</th><td>{o("market")}</td></tr>" &
                           $"<tr><th>仮条件</th><td>{o("priceLow")}～{o("priceHigh")}円</td></tr>" &
                           $"<tr><th>需要申告期間</th><td>{o("bbStart")}～{o("bbEnd")}</td></tr><tr><th>上場日</th><td>{o("listingDate")}</td></tr></table>")
                Return
        End Select

        Dim user As String = CurrentUser(ctx)
        If user Is Nothing Then Await Redirect(ctx, LoginUrl) : Return
        Dim pin As Boolean = f.GetValueOrDefault("pinNo") = CStr(Account(user)("pin"))
        Select Case ctx.Request.Path.Value
            Case "/pc/mypage"
                Await Shell(ctx, "<p>最終ログイン " & DateTime.Now.ToString("yyyy/MM/dd HH:mm") & "</p>")
            Case "/pc/stock"
                Await Shell(ctx, "<p>銘柄を探す</p><div id=""gn_service-""><div class=""l-main""><div class=""maininfo""><div><div><div class=""col-xs-3"">" &
                            "<div class=""local-navi-block type-separate-line""><ul><li><a href=""/pc/ipo"">IPO・PO</a></li></ul></div></div></div></div></div></div></div>")
            Case "/pc/ipo"
                Await Shell(ctx, "<div id=""gn_service-lm_ipo""><div class=""l-main""><div></div><div><div><div class=""col-xs-3""><div><div>" &
                            "<div class=""local-navi-block border-bottom type-dashed""><ul><li class=""lm_ipodesc""><a href=""/pc/ipo/list"">IPO仮条件一覧</a></li>" &
                            "<li class=""lm_ipoorder""><a href=""/pc/ipo/orders"">需要申告一覧</a></li></ul></div></div></div></div></div></div></div></div>")
            Case "/pc/ipo/list"
                ' Four header rows, then four rows an offering: name and code, the application link, price range, period.
                Await Shell(ctx, "<table class=""table-block type-bg-02 type-border-01""><thead><tr><th>市場</th><th>銘柄</th></tr><tr><th colspan=""2"">需要申告</th></tr>" &
                            "<tr><th colspan=""2"">仮条件</th></tr><tr><th colspan=""2"">需要申告期間</th></tr></thead><tbody>" &
                            String.Concat(Offerings().Select(Function(x) $"<tr><td>{x("market")}</td><td>{Esc(x("name"))} {x("code")}</td></tr><tr><td colspan=""2"">" &
                                If(CBool(x("open")), $"<a href=""/pc/ipo/apply?code={x("code")}"">需要申告</a>", "受付終了") &
                                $"</td></tr><tr><td colspan=""2"">{x("priceLow")}～{x("priceHigh")}円</td></tr><tr><td colspan=""2"">{x("bbStart")}～{x("bbEnd")}</td></tr>")) &
                            "</tbody></table>")
            Case "/pc/ipo/apply"
                If o Is Nothing OrElse Not CBool(o("open")) Then Await NotFound(ctx) : Return
                Await Shell(ctx, $"<form method=""post"" action=""/pc/ipo/confirm""><input type=""hidden"" name=""code"" value=""{o("code")}""><p>{Esc(o("name"))} {o("code")}</p>" &
                            "<label><input type=""radio"" name=""taxAccKbn"" value=""1"">特定口座</label><label><input type=""checkbox"" name=""priority"" checked>優先</label>" &
                            "<p>株数<input name=""orderNominal""></p><p><label><input type=""radio"" name=""orderNari"" value=""0"">指値</label><input name=""orderPrc"">円" &
                            "<label><input type=""radio"" name=""orderNari"" value=""1"">成行</label></p><input type=""submit"" class=""text-button-or"" value=""確認画面へ""></form>")
            Case "/pc/ipo/confirm", "/pc/ipo/execute"
                If o Is Nothing OrElse Not CBool(o("open")) Then Await NotFound(ctx) : Return
                Dim shares, price As Integer
                Integer.TryParse(f.GetValueOrDefault("orderNominal"), shares)
                If f.GetValueOrDefault("orderNari") <> "1" Then Integer.TryParse(f.GetValueOrDefault("orderPrc"), price)
                Dim err As String = ""
                If Application(user, CStr(o("code"))) IsNot Nothing Then
                    err = "お客様は、この銘柄について既に申告済です"
                ElseIf shares <= 0 OrElse shares Mod CInt(o("unit")) <> 0 Then
                    err = "注文数量をご確認ください"
                ElseIf f.GetValueOrDefault("orderNari") <> "1" AndAlso (price < CInt(o("priceLow")) OrElse price > CInt(o("priceHigh"))) Then
                    err = "仮条件の範囲内でお申込ください"
                ElseIf price Mod CInt(o("tick")) <> 0 Then
                    err = "正しい刻み値でお申込ください"
                ElseIf posted AndAlso ctx.Request.Path.Value = "/pc/ipo/execute" AndAlso Not pin Then
                    err = "取引パスワードエラー"
                End If
                If err <> "" Then
                    Await Shell(ctx, "", err)
                ElseIf ctx.Request.Path.Value = "/pc/ipo/execute" Then
                    Applications(user).Add(New Application With {.Code = CStr(o("code")), .Shares = shares, .Price = price})
                    Await Shell(ctx, "<p>需要申告を受け付けました</p>")
                Else
                    Await Shell(ctx, $"<form method=""post"" action=""/pc/ipo/execute""><input type=""hidden"" name=""code"" value=""{o("code")}"">" &
                                $"<input type=""hidden"" name=""orderNominal"" value=""{shares}""><input type=""hidden"" name=""orderNari"" value=""{f.GetValueOrDefault("orderNari")}"">" &
                                $"<input type=""hidden"" name=""orderPrc"" value=""{price}""><p>{Esc(o("name"))} {o("code")} {shares}株 {If(price = 0, "成行", price & "円")}</p>" &
                                PinPad() & "<input type=""submit"" class=""text-button-or ml-90"" value=""実行する""></form>")
                End If
            Case "/pc/ipo/orders"
                Dim apps As List(Of Application) = Applications(user)
                ' Two header rows, then two rows an application: its cells (status in column 7) and its cancel link.
                Await Shell(ctx, "<table class=""table-block type-bg-02 type-border-01 s-mb-10"">" & If(apps.Count = 0, "<tr><td>需要申告、購入申込はありません。</td></tr>",
                            "<tr><th>銘柄</th><th>株数</th><th>価格</th><th>仮条件</th><th>需要申告期間</th><th>上場日</th><th>状況</th></tr><tr><th colspan=""7"">取消</th></tr>" &
                            String.Concat(apps.Select(Function(a) OrderRows(user, a)))) & "</table>")
            Case "/pc/ipo/cancel"
                Dim app As Application = If(o Is Nothing, Nothing, Application(user, CStr(o("code"))))
                If app Is Nothing Then
                    Await NotFound(ctx)
                ElseIf Not posted Then
                    Await Shell(ctx, $"<h1>新規公開 需要申告取消 内容確認</h1><p>{o("code")}&nbsp;{Esc(o("name"))} {app.Shares}株</p><form method=""post"">" &
                                PinPad() & "<input type=""submit"" class=""text-button-or ml-40"" value=""取消する""></form>")
                ElseIf Not pin Then
                    Await Shell(ctx, "", "取引パスワードエラー")
                Else
                    Applications(user).Remove(app)
                    Await Shell(ctx, "<div id=""gn_stock-sm_ipoorder""><div class=""main""><div><div class=""complete""><div><form><div>" &
                                "<p>需要申告の取消を受け付けました。</p><p><a href=""/pc/ipo/orders"">需要申告一覧へ</a></p></div></form></div></div></div></div></div>")
                End If
            Case "/pc/logout"
                EndSession(ctx)
                Await Redirect(ctx, LoginUrl)
            Case Else
                Await NotFound(ctx)
        End Select
    End Function

    ''' <summary>A logged-in page: the links every page has, the error text (#error_display), the body, the footer.</summary>
    Private Shared Function Shell(ctx As HttpContext, body As String, Optional err As String = "") As Task
        Return Page(ctx, "マネックス証券", "<a href=""/pc/mypage"">MY PAGE</a> <a href=""/pc/stock"">株式取引</a> <a href=""/pc/ipo/orders"">注文約定一覧</a> " &
                    "<a class=""btn_logout"" href=""/pc/logout"">ログアウト</a><div id=""error_display"">" & Esc(err) & "</div>" & body & "<div id=""footer_common""></div>")
    End Function

    ''' <summary>The trading PIN field and its keyboard, whose keys type into it.</summary>
    Private Shared Function PinPad() As String
        Return "<p>取引パスワード<input type=""password"" name=""pinNo""><a href=""#"">セキュリティキーボードで入力</a></p><p>" &
               String.Concat("1234567890".Select(Function(c) $"<button type=""button"" class=""key_all"" onclick=""pinNo.value+=innerText"">{c}</button>")) & "</p>"
    End Function

    Private Function OrderRows(user As String, a As Application) As String
        Dim o As JsonNode = Offering(a.Code)
        Dim status As String = Lottery(user, a.Code)
        Return $"<tr><td>{a.Code}&nbsp;{Esc(o("name"))}</td><td>{a.Shares}</td><td>{If(a.Price = 0, "成行", a.Price & "円")}</td><td>{o("priceLow")}～{o("priceHigh")}円</td>" &
               $"<td>{o("bbStart")}～{o("bbEnd")}</td><td>{o("listingDate")}</td><td>{If(status = "", "申告済", status)}</td></tr>" &
               $"<tr><td colspan=""7""><a class=""text-button type-ssama3"" href=""/pc/ipo/cancel?code={a.Code}"">取消</a></td></tr>"
    End Function
End Class
