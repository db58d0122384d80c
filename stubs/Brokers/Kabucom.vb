' Part of the brokers stand-in (see Program.vb): the pages of Kabucom that the jobs walk through.
' Paths are matched without case (the jobs write both "Members" and "members").
Public Class Kabucom
    Inherits Broker

    ' When each application was made, and the applications each user cancelled: the 申込照会 list keeps
    ' those as ブックビル取消済.
    Private ReadOnly made As New Dictionary(Of Application, Date)
    Private ReadOnly cancelled As New Dictionary(Of String, List(Of Application))
    Private receipts As Integer = 1000

    Private Const Menu As String = "<a href=""/Members/MyPage.asp"">マイページ</a> <a href=""/members/trade/IPO/IPOMenu.asp"">新規公開株（IPO）</a> <a href=""/Members/LogOut.asp"">ログアウト</a>"

    Public Sub New(data As JsonNode)
        MyBase.New(data, "*.kabu.co.jp")
    End Sub

    Public Overrides Async Function Serve(ctx As HttpContext) As Task
        Dim path As String = ctx.Request.Path.Value.ToLowerInvariant()
        Dim f As Dictionary(Of String, String) = Await Fields(ctx)
        Dim post As Boolean = ctx.Request.Method = "POST"
        If path = "/members/login.asp" Then
            Dim login As JsonNode = Account(f.GetValueOrDefault("LoginId", ""))
            If Not post Then
                Await LoginPage(ctx, "")
            ElseIf login IsNot Nothing AndAlso CStr(login("password")) = f.GetValueOrDefault("LoginPassword", "") Then
                StartSession(ctx, f("LoginId"))
                Await Redirect(ctx, "/Members/MyPage.asp")
            Else
                Await LoginPage(ctx, "<p>ログインIDまたはパスワードが違います</p>")
            End If
            Return
        End If
        If path = "/members/logout.asp" Then
            EndSession(ctx)
            Await Redirect(ctx, "/Members/Login.asp")
            Return
        End If
        Dim user As String = CurrentUser(ctx)
        If user Is Nothing Then
            Await Redirect(ctx, "/Members/Login.asp")
            Return
        End If
        Dim o As JsonNode = Offering(f.GetValueOrDefault("code", ""))
        Dim a As Application = If(o Is Nothing, Nothing, Application(user, CStr(o("code"))))
        Select Case path
            Case "/members/mypage.asp"
                Await Member(ctx, "マイページ", "<input name=""SearchWord"">")
            Case "/members/trade/ipo/ipomenu.asp"
                Await Member(ctx, "新規公開株（IPO）メニュー", "<a href=""AIPOSelect.asp"">新規公開株銘柄選択</a> <a href=""../Status/OrderStatusIPO.asp"">新規公開株申込照会</a>")
            Case "/members/trade/ipo/aiposelect.asp"
                Await Member(ctx, "新規公開株（IPO）　ブックビルディング銘柄選択", SelectTable())
            Case "/members/trade/ipo/aipoinput.asp"
                Await Member(ctx, "新規公開株（IPO）　ブックビルディング申込", "<form method=""post"" action=""AIPOConfirm.asp""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """>" &
                             Name(o) & "<br>申告株数 <input name=""ShinkokuSuu""> 株<br><input type=""radio"" name=""KakakuShitei"" value=""0"">ストライクプライス " &
                             "<input type=""radio"" name=""KakakuShitei"" value=""1"">指値 <input name=""Kakaku""> 円<br><input type=""submit"" alt=""確認画面へ"" value=""確認画面へ""></form>")
            Case "/members/trade/ipo/aipoconfirm.asp"
                Dim shares As Integer = Val(f.GetValueOrDefault("ShinkokuSuu", ""))
                Dim price As Integer = If(f.GetValueOrDefault("KakakuShitei") = "1", Val(f.GetValueOrDefault("Kakaku", "")), 0)
                Dim problem As String = ""
                If a IsNot Nothing Then
                    problem = "１銘柄につき２件以上の需要申告はお取扱できません"
                ElseIf shares <= 0 OrElse shares Mod CInt(o("unit")) <> 0 Then
                    problem = "数量は申込株数単位の倍数で入力して下さい"
                ElseIf Not {"0", "1"}.Contains(f.GetValueOrDefault("KakakuShitei")) Then
                    problem = "以下の内容をご確認ください。"
                ElseIf price <> 0 AndAlso (price < CInt(o("priceLow")) OrElse price > CInt(o("priceHigh"))) Then
                    problem = "価格は、仮条件の範囲内で指定してください"
                ElseIf price Mod CInt(o("tick")) <> 0 Then
                    problem = "価格は刻み値の倍数で入力して下さい"
                End If
                If problem <> "" Then
                    Await Member(ctx, "新規公開株（IPO）　ブックビルディング申込", "<p>" & problem & "</p>")
                Else
                    Await Member(ctx, "新規公開株（IPO）　ブックビルディング申込確認", "<form method=""post"" action=""AIPOComplete.asp""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """>" &
                                 "<input type=""hidden"" name=""ShinkokuSuu"" value=""" & shares & """><input type=""hidden"" name=""Kakaku"" value=""" & price & """>" &
                                 Name(o) & "<br>申告株数 " & shares & " 株<br>価格 " & PriceText(price) & "<br>取引パスワード <input type=""password"" name=""Password""> <input type=""submit"" name=""B3"" value=""申込""></form>")
                End If
            Case "/members/trade/ipo/aipocomplete.asp"
                If f.GetValueOrDefault("Password") <> CStr(Account(user)("password")) Then
                    Await Member(ctx, "新規公開株（IPO）　ブックビルディング申込", "<p>パスワードが間違っています</p>")
                Else
                    a = New Application With {.Code = CStr(o("code")), .Shares = Val(f("ShinkokuSuu")), .Price = Val(f("Kakaku"))}
                    SyncLock made
                        Applications(user).Add(a)
                        made(a) = Now
                    End SyncLock
                    Await Member(ctx, "新規公開株（IPO）　ブックビルディング申込完了", "<p>ブックビルディングを受付しました</p>")
                End If
            Case "/members/trade/status/orderstatusipo.asp"
                Await Member(ctx, "新規公開株（らくらくＢＢ）　申込照会", StatusTable(user))
            Case "/members/trade/status/orderdetailipo.asp"
                Dim won As Integer = If(Lottery(user, CStr(o("code"))) = "当選", a.Shares, 0)
                Await Member(ctx, "新規公開株（らくらくＢＢ）　申込詳細", "<table><tr><td>銘柄</td><td>" & Name(o) & "</td></tr>" &
                             "<tr><td>抽選結果（当選数 / 購入申込数）</td><td>" & won & " 株 / " & won & " 株</td></tr></table>")
            Case "/members/trade/status/ordercancelipo.asp"
                If Not post Then
                    Await Member(ctx, "新規公開株（IPO）　ブックビル取消", "<form method=""post""><input type=""hidden"" name=""code"" value=""" & CStr(o("code")) & """>" & Name(o) & "<br>申告株数 " & a.Shares & " 株<br>" &
                                 "取引パスワード <input type=""password"" name=""Password""> <input type=""submit"" name=""update"" value=""取消""></form>")
                ElseIf f.GetValueOrDefault("Password") <> CStr(Account(user)("password")) Then
                    Await Member(ctx, "新規公開株（IPO）　ブックビル取消", "<p>パスワードが間違っています</p>")
                Else
                    SyncLock made
                        Applications(user).Remove(a)
                        If Not cancelled.ContainsKey(user) Then cancelled(user) = New List(Of Application)
                        cancelled(user).Add(a)
                        receipts += 1
                    End SyncLock
                    Await Member(ctx, "新規公開株（IPO）　ブックビル取消完了", "<p>ブックビルの取消を受け付けました。受付番号 " & receipts & "</p>")
                End If
            Case Else
                Await NotFound(ctx)
        End Select
    End Function

    Private Shared Function LoginPage(ctx As HttpContext, message As String) As Task
        Return Page(ctx, "お客様ログイン画面", "<h1>お客様ログイン画面</h1>" & message & "<form method=""post"" action=""/Members/Login.asp"">ログインID <input name=""LoginId""><br>" &
                    "パスワード <input type=""password"" name=""LoginPassword""><br><input type=""submit"" name=""LoginButton"" value=""ログイン""></form><div id=""footer""></div>")
    End Function

    ''' <summary>A member page: the global menu, the heading, the body and the footer.</summary>
    Private Shared Function Member(ctx As HttpContext, title As String, body As String) As Task
        Return Page(ctx, title, Menu & "<h1>" & Esc(title) & "</h1>" & body & "<div id=""footer""></div>")
    End Function

    Private Shared Function Name(o As JsonNode) As String
        Return Esc(CStr(o("name")) & "（" & CStr(o("code")) & "/" & CStr(o("market")) & "）")
    End Function

    Private Shared Function PriceText(price As Integer) As String
        Return If(price = 0, "ストライクプライス", price.ToString("#,0") & "円")
    End Function

    ''' <summary>The offerings, two rows each under two header rows (AIPOSelect.asp).</summary>
    Private Function SelectTable() As String
        Dim rows As New Text.StringBuilder("<table class=""table1""><tr><td>名称(コード/市場)</td><td>公開予定日</td><td>ブックビルディング期間</td><td>仮条件価格</td><td>受付状況</td></tr>" &
                                      "<tr><td>取扱状況</td><td></td><td>当社購入申込期間</td><td>募集・売出価格</td><td>申込受付</td></tr>")
        For Each o As JsonNode In Offerings()
            Dim open As Boolean = CBool(o("open"))
            rows.Append("<tr><td>" & Name(o) & "</td><td>" & CStr(o("listingDate")) & "</td><td>" & CStr(o("bbStart")) & "～" & CStr(o("bbEnd")) & "</td><td>" &
                        CInt(o("priceLow")).ToString("#,0") & "～" & CInt(o("priceHigh")).ToString("#,0") & "円</td><td>" & If(open, "受付中", "受付終了") & "</td></tr>")
            rows.Append("<tr><td>" & If(open, "ブックビル受付中", "ブックビル受付終了") & "</td><td></td><td>－</td><td>－</td><td>" &
                        If(open, "<a href=""AIPOInput.asp?code=" & CStr(o("code")) & """>申込</a>", "－") & "</td></tr>")
        Next
        Return rows.Append("</table>").ToString()
    End Function

    ''' <summary>The user's applications, newest first, with their status and cancel link, and the count (OrderStatusIPO.asp).</summary>
    Private Function StatusTable(user As String) As String
        SyncLock made
            Dim all As List(Of Application) = Applications(user).Concat(If(cancelled.ContainsKey(user), cancelled(user), New List(Of Application))).OrderByDescending(Function(x) made(x)).ToList()
            If all.Count = 0 Then Return "<p>該当するお取引情報はございません。</p>"
            Dim rows As New Text.StringBuilder("<table class=""table1""><tr><td>銘柄(コード/市場)</td><td>申告株数</td><td>価格</td><td>ブックビル期間</td><td>申込日時</td><td>状況</td><td>取消</td></tr>")
            For Each a As Application In all
                Dim o As JsonNode = Offering(a.Code)
                Dim live As Boolean = Applications(user).Contains(a)
                Dim drawn As Boolean = Lottery(user, a.Code) <> ""
                rows.Append("<tr><td>" & Name(o) & "</td><td>" & a.Shares & "株</td><td>" & PriceText(a.Price) & "</td><td>" & CStr(o("bbStart")) & "～" & CStr(o("bbEnd")) & "</td><td>" &
                            made(a).ToString("yyyy'/'MM'/'dd HH:mm") & "</td><td>" &
                            If(Not live, "ブックビル取消済", If(drawn, "<a href=""../Status/OrderDetailIPO.asp?code=" & a.Code & """>抽選結果</a>", "ブックビル申込済")) & "</td><td>" &
                            If(live And Not drawn, "<a href=""OrderCancelIPO.asp?code=" & a.Code & """>ブックビル取消</a>", "") & "</td></tr>")
            Next
            Return rows.Append("</table><table><tr><td>1-" & all.Count & "件／" & all.Count & "件</td></tr></table>").ToString()
        End SyncLock
    End Function
End Class
