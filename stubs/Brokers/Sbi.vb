' Part of the brokers stand-in (see Program.vb): the pages of Sbi that the jobs walk through.
' All of them are on login.sbisec.co.jp (the session cookie is kept per host): the login form with its
' passkey button, the logged-in pages under one navigation bar, the IPO・PO list (/oeliw011) with its
' application pages and cancel pages (/oeacw021), and the older trade and account pages that lead to the
' buying power.
Public Class Sbi
    Inherits Broker

    Public Sub New(data As JsonNode)
        MyBase.New(data, "login.sbisec.co.jp", "*.sbisec.co.jp")
    End Sub

    Public Overrides Async Function Serve(ctx As HttpContext) As Task
        Dim f As Dictionary(Of String, String) = Await Fields(ctx)
        Dim posted As Boolean = ctx.Request.Method = "POST"
        If ctx.Request.Path.Value = "/login/entry" Then
            Dim a As JsonNode = Account(f.GetValueOrDefault("username"))
            If posted AndAlso a IsNot Nothing AndAlso CStr(a("password")) = f.GetValueOrDefault("password") Then
                EndSession(ctx)
                StartSession(ctx, CStr(a("user")))
                Await Redirect(ctx, "/home")
            Else
                ' As on a slow day, the page's script draws the form 1.5 s after the page has loaded; until
                ' then the word "username", which LoginT waits for, is nowhere in the page.
                Dim form As String = System.Text.Json.JsonSerializer.Serialize("<form method=""post""><input name=""username""><input name=""password"" type=""password""><button id=""pw-btn"">ログイン</button></form>")
                Await Page(ctx, "ログイン｜SBI証券", "<h1>お客様サイトへログイン</h1>" & If(posted, Message("ユーザーネーム又はパスワードが正しくありません"), "") &
                           "<div id=""pw-form""></div><script>setTimeout(() => document.getElementById('pw-form').innerHTML = " & form.Replace("username", "user\u006Eame") & ", 1500)</script>" &
                           PasskeyButton("pk-btn", "/login/passkey"))
            End If
            Return
        End If
        ' Any POST here signs in the account PasskeyHolder gives and checks no passkey assertion,
        ' unlike a WebAuthn passkey login, which signs in only after the server verifies a signed
        ' assertion.
        If ctx.Request.Path.Value = "/login/passkey" AndAlso posted Then
            EndSession(ctx)
            StartSession(ctx, PasskeyHolder())
            Await Redirect(ctx, "/home")
            Return
        End If

        Dim user As String = CurrentUser(ctx)
        If user Is Nothing Then Await Redirect(ctx, "/login/entry") : Return
        Dim acc As JsonNode = Account(user)
        Dim pin As Boolean = f.GetValueOrDefault("tr_pass") = CStr(acc("pin"))
        Dim o As JsonNode = Offering(f.GetValueOrDefault("p_cd"))
        Dim app As Application = If(o Is Nothing, Nothing, Application(user, CStr(o("code"))))
        Select Case ctx.Request.Path.Value
            Case "/home"
                Await Shell(ctx, "ホーム", "")
            Case "/domestic"
                Await Shell(ctx, "国内株式", "<a class=""slc-nav-link"" href=""/oeliw011"">IPO・PO</a>")
            Case "/oeliw011"
                ' A card an offering: its code and name, its table, and the apply or cancel link.
                Await Shell(ctx, "IPO・PO", "<h1>IPO・PO</h1>" & String.Concat(Offerings().Select(Function(x) Card(user, x))))
            Case "/apply"
                If o Is Nothing OrElse Not CBool(o("open")) OrElse app IsNot Nothing Then Await NotFound(ctx) : Return
                Dim shares, price, points As Integer
                Integer.TryParse(f.GetValueOrDefault("suryo"), shares)
                Integer.TryParse(f.GetValueOrDefault("kakaku"), price)
                Integer.TryParse(f.GetValueOrDefault("point"), points)
                If Not posted OrElse Not pin Then
                    Await Shell(ctx, "IPO申込", If(posted, Message("取引パスワードが間違っています"), "") & $"<h2>{o("code")} {Esc(o("name"))}</h2><p>売買単位/{o("unit")}株</p>" &
                                $"<form method=""post""><input type=""hidden"" name=""p_cd"" value=""{o("code")}""><p>株数<input id=""suryo""><input type=""hidden"" id=""suryo_amount"" name=""suryo""></p>" &
                                "<p>価格<select id=""kakaku"" name=""kakaku""><option value=""0"">ストライクプライス</option>" &
                                String.Concat(Enumerable.Range(0, (CInt(o("priceHigh")) - CInt(o("priceLow"))) \ CInt(o("tick")) + 1).Select(Function(i) CInt(o("priceLow")) + i * CInt(o("tick"))).
                                              Select(Function(p) $"<option value=""{p}"">{p:N0}円</option>")) & "</select></p>" &
                                $"<div id=""pointSection"">IPOチャレンジポイント 現在 {acc("points")}pt<label><input type=""radio"" name=""useKbn"" checked>使用しない</label>" &
                                "<label><input type=""radio"" name=""useKbn"">使用する</label><input id=""ipoText""><input type=""hidden"" id=""point_amount"" name=""point""></div>" &
                                "<p>取引パスワード<input type=""password"" id=""inpPass"" name=""tr_pass""></p><button id=""confirmButton"">確認画面へ</button></form>")
                Else
                    Await Shell(ctx, "IPO申込確認", $"<h2>IPO申込確認</h2><table><tr><th>銘柄</th><td>{o("code")} {Esc(o("name"))}</td></tr><tr><th>申込株数</th><td>{shares}株</td></tr>" &
                                $"<tr><th>申込価格</th><td>{PriceText(price)}</td></tr><tr><th>IPOチャレンジポイント</th><td>{If(points = 0, "使用しない", $"使用する {points}pt")}</td></tr></table>" &
                                $"<form method=""post"" action=""/apply/done""><input type=""hidden"" name=""p_cd"" value=""{o("code")}""><input type=""hidden"" name=""suryo"" value=""{shares}"">" &
                                $"<input type=""hidden"" name=""kakaku"" value=""{price}""><input type=""hidden"" name=""point"" value=""{points}""><button>申込</button></form>")
                End If
            Case "/apply/done"
                If Not posted OrElse o Is Nothing OrElse Not CBool(o("open")) OrElse app IsNot Nothing Then Await NotFound(ctx) : Return
                Applications(user).Add(New Application With {.Code = CStr(o("code")), .Shares = CInt(f("suryo")), .Price = CInt(f("kakaku")), .Points = CInt(f("point"))})
                Await Shell(ctx, "IPO申込完了", "<h2>IPO申込完了</h2><p>申込を受け付けました。</p>")
            Case "/oeacw021"
                If app Is Nothing Then Await NotFound(ctx) : Return
                If Not posted Then
                    Await Shell(ctx, "IPO申込取消", $"<h2>{o("code")} {Esc(o("name"))} {Summary(app)}</h2><form method=""post""><p>取引パスワード<input type=""password"" id=""inpPass"" name=""tr_pass""></p>" &
                                "<button name=""cancel_btn"">取消</button></form>")
                    Return
                End If
                If pin Then Applications(user).Remove(app)
                Await Shell(ctx, "IPO申込取消", If(pin, "<p>ブックビルディングの申込取消を受付いたしました。</p>", Message("取引パスワードが間違っています")) &
                            "<a href=""/oeliw011"">前の画面に戻る</a>")
            Case "/trade"
                Await Shell(ctx, "取引", "<h2>注文入力</h2><div id=""FOOTER02""></div>")
            Case "/account"
                Await Shell(ctx, "口座管理", "<map name=""menu""><area alt=""買付余力"" href=""/buyingpower""></map>")
            Case "/buyingpower"
                ' The job reads the ninth cell after 必要精算額: the last day's buying power. An account
                ' without "buyingPower" in brokers.json gets a page without that table.
                If acc("buyingPower") Is Nothing Then Await Shell(ctx, "買付余力", "<table><tr><td>ただいま買付余力を表示できません</td></tr></table>") : Return
                Dim amount As String = CLng(acc("buyingPower")).ToString("N0")
                Await Shell(ctx, "買付余力", "<table><tr><th></th><th>当日</th><th>翌営業日</th><th>2営業日後</th><th>3営業日後</th></tr>" &
                            "<tr><td>必要精算額</td><td>0</td><td>0</td><td>0</td><td>0</td></tr>" &
                            $"<tr><td>買付余力</td><td>{amount}</td><td>{amount}</td><td>{amount}</td><td>{amount}</td></tr></table>")
            Case "/logout"
                EndSession(ctx)
                Await Page(ctx, "ログアウト｜SBI証券", "<p>SBI証券をご利用いただきありがとうございました。</p>")
            Case Else
                Await NotFound(ctx)
        End Select
    End Function

    ''' <summary>A logged-in page: the navigation bar (home, domestic stocks, the older site's image links, logout), then the body.</summary>
    Private Shared Function Shell(ctx As HttpContext, title As String, body As String) As Task
        Return Page(ctx, title & "｜SBI証券", "<nav><a id=""home-global-nav"" href=""/home"">ホーム</a> <a id=""domestic-global-nav"" href=""/domestic"">国内株式</a> " &
                    "<a href=""/trade""><img alt=""取引""></a> <a href=""/account""><img alt=""口座管理""></a> " &
                    "<a class=""slc-nav-link"" href=""/logout?ActionID=logout""><i class=""slc-i-logout""></i>ログアウト</a></nav>" & body)
    End Function

    ''' <summary>The error text, in the red bold class of the older site.</summary>
    Private Shared Function Message(text As String) As String
        Return "<p class=""error fl01 fRed01 bold"">" & Esc(text) & "</p>"
    End Function

    Private Shared Function PriceText(price As Integer) As String
        Return If(price = 0, "ストライクプライス", $"{price:N0}円")
    End Function

    Private Shared Function Summary(a As Application) As String
        Return $"{a.Shares}株 {PriceText(a.Price)}"
    End Function

    Private Function Card(user As String, o As JsonNode) As String
        Dim code As String = CStr(o("code"))
        Dim a As Application = Application(user, code)
        Return $"<div><div class=""stock-title-item""><span class=""text-sub"">{code} {Esc(o("name"))}</span></div><table class=""switchTable"">" &
               $"<tr><th>ブックビル申込内容</th><td>{If(a Is Nothing, "-", Summary(a))}</td></tr><tr><th>抽選結果</th><td>{If(a Is Nothing, "-", Lottery(user, code))}</td></tr></table>" &
               If(a IsNot Nothing, $"<a href=""/oeacw021?p_cd={code}"">取消</a>", If(CBool(o("open")), $"<a href=""/apply?p_cd={code}"">申込</a>", "")) & "</div>"
    End Function
End Class
