' Part of the brokers stand-in (see Program.vb): the pages of Nomura that the jobs walk through.
' Login by user name, by branch and account number or by passkey, the extra authentication that the
' account marked "extraAuth" goes through, a landing page, the top page, the IPO/PO list
' (offerings with their apply / cancel links, then the applications with their lottery outcomes), the
' application pages (the notice and prospectus pages until read, input, confirm with the trading
' password, done), the cancel pages and logout. Every page carries #error_display, empty without an error.
Public Class Nomura
    Inherits Broker

    Private Const Web As String = "/web/"
    Private Const List As String = Web & "rmfTrdStkIpoLstAction.do"
    ' "user" once the notice document is read, "user/code" once that prospectus is read.
    Private ReadOnly read As New HashSet(Of String)
    Private ReadOnly loginTime As New Dictionary(Of String, DateTime)
    ' The ログイン追加認証 pages shown: token → the user whose login it completes.
    Private ReadOnly authPending As New Dictionary(Of String, String)

    Public Sub New(data As JsonNode)
        MyBase.New(data, "hometrade.nomura.co.jp")
    End Sub

    Public Overrides Async Function Serve(ctx As HttpContext) As Task
        Dim f As Dictionary(Of String, String) = Await Fields(ctx)
        Dim path As String = ctx.Request.Path.Value
        If path = Web & "rmfIndexWebAction.do" Then
            Await Login(ctx, f)
            Return
        End If
        If path = Web & "rmfCmnCauSysFidoLgiAction.do" Then
            Await LoggedIn(ctx, PasskeyHolder())
            Return
        End If
        If path = Web & "rmfCmnCauSysLgiAddAuthAction.do" Then
            Dim waiting As String = Nothing
            SyncLock authPending
                authPending.Remove(f.GetValueOrDefault("token", ""), waiting)
            End SyncLock
            Await If(waiting Is Nothing, Redirect(ctx, Web & "rmfIndexWebAction.do?loginType=1"), LoggedIn(ctx, waiting))
            Return
        End If
        Dim user As String = CurrentUser(ctx)
        If user Is Nothing Then
            Await Redirect(ctx, Web & "rmfIndexWebAction.do?loginType=1")
            Return
        End If
        Dim code As String = f.GetValueOrDefault("migrCd")
        Dim o As JsonNode = Offering(code)
        Dim issue As String = If(o Is Nothing, "", code & " " & CStr(o("name")))
        Dim pinOk As Boolean = f.GetValueOrDefault("trhkPswd") = CStr(Account(user)("pin"))
        Const WrongPin As String = "取引パスワードに誤りがあります。"
        Const PinField As String = "<p>取引パスワード <input type='password' name='trhkPswd'></p>"
        Select Case path.Replace(Web, "")
            Case "rmfCmnCauSysLgaEtdDocAgreemAction.do"
                Await Screen(ctx, "電子交付書面 | 野村證券", "<h1>電子交付書面のご確認</h1><p>交付書面は電子交付でお届けしています。</p>")
            Case "rmfCmnMnuTopAction.do"
                Await Screen(ctx, "トップ | 野村證券", "<p>ログイン日時 " & loginTime(user).ToString("yyyy/MM/dd HH:mm") & "</p><h2>お預り資産状況</h2>")
            Case "rmfTrdStkIpoLstAction.do"
                Await Screen(ctx, "IPO/PO | 野村證券", ListPage(user))
            Case "rmfTrdStkIpoDofAction.do"
                If Not read.Contains(user) Then
                    Await Screen(ctx, "取引注意事項・契約締結前書面 | 野村證券", Dto("rmfTrdStkIpoDofNoticeWebDto", "rmfTrdStkIpoDofNoticeAction.do", code,
                        "<p><a href='#notice' onclick='document.getElementById(""agree"").disabled=false'>新規公開株式のお取引について（契約締結前交付書面）</a>［状況：未閲覧］</p>" &
                        "<p><input type='checkbox' id='agree' name='agree' disabled>書面の内容を確認しました</p>", "<button type='submit'>次へ</button>"))
                ElseIf Not read.Contains(user & "/" & code) Then
                    Await Prospectus(ctx, code, issue)
                Else
                    Await Screen(ctx, "IPO/PO抽選申込 | 野村證券", Dto("rmfTrdStkIpoDofWebDto", "rmfTrdStkIpoDofCfmAction.do", code,
                        "<p>" & Esc(issue) & " " & CInt(o("unit")) & "株 ストライクプライス</p>", "<button type='submit'>確認画面へ</button>"))
                End If
            Case "rmfTrdStkIpoDofNoticeAction.do"
                If f.GetValueOrDefault("agree") = "on" Then read.Add(user)
                Await Redirect(ctx, Web & "rmfTrdStkIpoDofAction.do?migrCd=" & code)
            Case "rmfTrdStkIpoPspAction.do"
                Await Prospectus(ctx, code, issue)
            Case "rmfTrdStkIpoPspAgreemAction.do"
                read.Add(user & "/" & code)
                Await Redirect(ctx, Web & "rmfTrdStkIpoDofAction.do?migrCd=" & code)
            Case "rmfTrdStkIpoDofCfmAction.do", "rmfTrdStkIpoDofCmpAction.do"
                If path.EndsWith("CmpAction.do") AndAlso pinOk Then
                    Applications(user).Add(New Application With {.Code = code, .Shares = CInt(o("unit"))})
                    Await Done(ctx, "抽選申込を受け付けました。")
                Else
                    Await Screen(ctx, "IPO/PO抽選申込確認 | 野村證券", Dto("rmfTrdStkIpoDofWebDto", "rmfTrdStkIpoDofCmpAction.do", code,
                        "<p>" & Esc(issue) & " " & CInt(o("unit")) & "株 ストライクプライス</p>" & PinField, "<button type='submit'>申込</button>"),
                        If(path.EndsWith("CmpAction.do"), WrongPin, ""))
                End If
            Case "rmfTrdStkIpoDocAction.do", "rmfTrdStkIpoDocCmpAction.do"
                If path.EndsWith("CmpAction.do") AndAlso pinOk Then
                    Applications(user).Remove(Application(user, code))
                    Await Done(ctx, "抽選申込を取り消しました。")
                Else
                    Await Screen(ctx, "IPO/PO抽選申込取消 | 野村證券", Dto("rmfTrdStkIpoDocWebDto", "rmfTrdStkIpoDocCmpAction.do", code,
                        "<p>" & Esc(issue) & "</p>" & PinField, "<button type='submit'>取消</button>"), If(path.EndsWith("CmpAction.do"), WrongPin, ""))
                End If
            Case "rmfCmnCauSysLgoAction.do"
                EndSession(ctx)
                Await Page(ctx, "ログアウト | 野村證券", ErrorDisplay("") & "<p>ログアウトしました。</p>")
            Case Else
                Await NotFound(ctx)
        End Select
    End Function

    ''' <summary>loginType=0 by branch (btnCd) and account number (kuzNo), 1 by user name (user_id); posts to itself.</summary>
    Private Function Login(ctx As HttpContext, f As Dictionary(Of String, String)) As Task
        Dim byAccount As Boolean = f.GetValueOrDefault("loginType") = "0"
        Dim err As String = ""
        If ctx.Request.Method = "POST" Then
            Dim a As JsonNode = Data("accounts").AsArray().FirstOrDefault(
                Function(x) If(byAccount, CStr(x("branch")) = f("btnCd") AndAlso CStr(x("accountNo")) = f("kuzNo"), CStr(x("user")) = f("user_id")) AndAlso
                            CStr(x("password")) = f("gnziLoginPswd"))
            If a IsNot Nothing AndAlso a("extraAuth") IsNot Nothing Then
                ' The person enters the code that the site mailed: the page moves on by itself after a moment.
                Dim token As String = Guid.NewGuid().ToString("N")
                SyncLock authPending
                    authPending(token) = CStr(a("user"))
                End SyncLock
                Return Page(ctx, "ログイン追加認証 | 野村證券", "<h1>ログイン追加認証</h1><p>ご登録のメールアドレスにお送りした認証コードを入力してください。</p>" &
                            $"<form method='post' action='{Web}rmfCmnCauSysLgiAddAuthAction.do'><input type='hidden' name='token' value='{token}'></form>" &
                            "<script>setTimeout(() => document.forms[0].submit(), 2000)</script>")
            ElseIf a IsNot Nothing Then
                Return LoggedIn(ctx, CStr(a("user")))
            End If
            err = "ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試しください。"
        End If
        Return Page(ctx, "ログイン | 野村證券", ErrorDisplay(err) & "<form method='post'>" &
                    If(byAccount, "<p>部店 <input name='btnCd'> 口座番号 <input name='kuzNo'></p>", "<p>ユーザーネーム <input name='user_id'></p>") &
                    "<p>パスワード <input type='password' id='passwd1' name='gnziLoginPswd'></p><button type='submit' class='btn-proceed apl-js-buttondisable-tmx'>ログイン</button></form>" &
                    PasskeyButton("fidoAuthDisplay", Web & "rmfCmnCauSysFidoLgiAction.do"))
    End Function

    ''' <summary>Starts the user's session and goes on to the page that a login lands on.</summary>
    Private Function LoggedIn(ctx As HttpContext, user As String) As Task
        StartSession(ctx, user)
        loginTime(user) = DateTime.Now
        Return Redirect(ctx, Web & "rmfCmnCauSysLgaEtdDocAgreemAction.do")
    End Function

    ''' <summary>The offerings, each in a div IPO_code, and the applications, two rows each, in the 5th child of #tiles.RmfTrdStkIpoLst.</summary>
    Private Function ListPage(user As String) As String
        Dim offered As String = "", applied As String = ""
        For Each o As JsonNode In Offerings()
            Dim code As String = CStr(o("code"))
            Dim action As String = If(Not CBool(o("open")), $"rmfTrdStkIpoPspAction.do?migrCd={code}'>目論見書",
                                   If(Application(user, code) Is Nothing, $"rmfTrdStkIpoDofAction.do?migrCd={code}'>抽選申込", $"rmfTrdStkIpoDocAction.do?migrCd={code}'>抽選申込取消"))
            offered &= $"<div id='IPO_{code}'><p><span class='name'><span>IPO</span><span class='txt-code'>{code}</span>{Esc(CStr(o("name")))}</span> <span class='market'>{Esc(CStr(o("market")))}</span></p><table>" &
                           $"<tr><th>仮条件</th><td>{CInt(o("priceLow")):#,0}～{CInt(o("priceHigh")):#,0}円</td></tr><tr><th>ブックビルディング期間</th><td>{CStr(o("bbStart"))}～{CStr(o("bbEnd"))}</td></tr>" &
                           $"<tr><th>上場予定日</th><td>{CStr(o("listingDate"))}</td></tr><tr><th>売買単位</th><td>{CInt(o("unit"))}株</td></tr>" &
                           $"<tr><th>お手続き</th><td class='action multiple'><a href='{Web}{action}</a></td></tr></table></div>"
        Next
        For Each a As Application In Applications(user)
            Dim lot As String = Lottery(user, a.Code)
            applied &= $"<tr><td>{a.Shares}株</td><td><span class='txt-code'>{a.Code}</span>{Esc(CStr(Offering(a.Code)("name")))}</td></tr>" &
                           $"<tr><td>{If(lot = "当選", "購入<br>未申込", "--")}</td><td>{lot}</td><td>{If(lot = "", "抽選申込受付中", "抽選済")}</td></tr>"
        Next
        Return "<div id='tiles.RmfTrdStkIpoLst'><h1>IPO/PO銘柄一覧</h1><h2>IPO（新規公開株式）銘柄</h2><div>" & offered &
               "</div><p>お客様のお申込み状況（抽選申込済銘柄）の一覧表です。</p><div><div><table><tbody>" & applied & "</tbody></table></div></div></div>"
    End Function

    Private Function Prospectus(ctx As HttpContext, code As String, issue As String) As Task
        Return Screen(ctx, "IPO/PO目論見書 | 野村證券", Dto("rmfTrdStkIpoPspAgreemWebDto", "rmfTrdStkIpoPspAgreemAction.do", code,
                      "<table><tr><th>閲覧書類</th><td><a href='#prospectus' onclick='document.getElementById(""proceed"").disabled=false'>目論見書（" & Esc(issue) & "）</a></td></tr></table>",
                      "<button type='submit' id='proceed' disabled>目論見書を確認しました</button>"))
    End Function

    Private Function Done(ctx As HttpContext, text As String) As Task
        Return Screen(ctx, "IPO/PO | 野村證券", "<p>" & text & "</p><p><a href='" & List & "'>IPO/PO銘柄一覧へ</a></p>")
    End Function

    ''' <summary>A form of the IPO pages, posting migrCd and its fields, with its button where the jobs click it.</summary>
    Private Shared Function Dto(id As String, action As String, code As String, fields As String, button As String) As String
        Return $"<form id='{id}' method='post' action='{Web}{action}'><input type='hidden' name='migrCd' value='{Esc(code)}'>{fields}" &
               $"<div class='row row-reverse'><div class='col-12 align-l align-sd-c'>{button}</div></div></form>"
    End Function

    ''' <summary>A page of the logged-in site: the header with its links, then #error_display and the body.</summary>
    ' The header links sit three elements deep, so that OrderIPOPOT, clicking every link whose third
    ' ancestor shows 閲覧書類 on the prospectus page, leaves them alone.
    Private Shared Function Screen(ctx As HttpContext, title As String, body As String, Optional err As String = "") As Task
        Return Page(ctx, title, $"<header><nav><p><a href='{Web}rmfCmnMnuTopAction.do'>トップ</a> <a href='{List}'>IPO/PO</a> " &
                    $"<a class='btn-hd-logout' href='{Web}rmfCmnCauSysLgoAction.do'>ログアウト</a></p></nav></header>" & ErrorDisplay(err) & body)
    End Function

    Private Shared Function ErrorDisplay(err As String) As String
        Return If(err = "", "<div id='error_display'></div>", "<div id='error_display' class='box-error'>" & err & "</div>")
    End Function
End Class
