' The page helpers of ModuleUnion, in the browser control, each on a page where its element is and on
' one where it is not.
Public Class HelperTests
    ''' <summary>
    ''' Each clickable element calls log with its own tag name, so the joined clicks tell which
    ''' element a helper hit. The last div's text, "ready", is the keyword EdgeComplete waits for.
    ''' </summary>
    Private Const WithAll As String =
        "<div onclick=""log('div')"">総合口座</div><button onclick=""log('button')"">Go</button>" &
        "<a id=""x"" href=""#anchor"" onclick=""log('a')"">Orders</a>" &
        "<table><tr><td>A</td><td>抽選結果</td></tr></table>" &
        "<input type=""button"" name=""go"" onclick=""log('input')""><div onclick=""log('last')"">ready</div>"
    ''' <summary>
    ''' This page has neither the targets the helpers look for nor the keyword: its last div says
    ''' "last", not "ready".
    ''' </summary>
    Private Const WithNone As String = "<a href=""#other"" onclick=""log('other')"">Other</a><div onclick=""log('last')"">last</div>"
    ''' <summary>
    ''' AssignForm gives True only when it makes a new window (see the AssignForm test).
    ''' InitializeAsync therefore runs only for the first page in this window, and later calls reuse
    ''' its browser.
    ''' </summary>
    Private Shared ReadOnly owner As New ClassBase
    ''' <summary>
    ''' Each call numbers its page. Navigate returns before the new page loads, so the wait loop
    ''' checks shown to tell the new page from the one still showing. For example, the third call
    ''' writes shown=3 and waits until the page answers true to "shown==3".
    ''' </summary>
    Private Shared shown As Integer

    ''' <summary>Shows the markup in the test window and runs the helper on it; returns what was clicked.</summary>
    Private Shared Function Clicked(markup As String, helper As Func(Of Task)) As String
        shown += 1
        Return Host.Run(Async Function()
                            If owner.AssignForm("test", "helpers", "", "", owner) Then Await InitializeAsync()
                            ' The script comes before the markup, so log and clicks exist before
                            ' any element can be clicked.
                            view2.CoreWebView2.Navigate("data:text/html;charset=utf-8," & Uri.EscapeDataString("<script>var shown=" & shown & ",clicks=[];function log(s){clicks.push(s)}</script>" & markup))
                            ' Navigate does not wait for the new page, as in WebView2.
                            Do Until Await view2.ExecuteScriptAsync("shown==" & shown & " && document.readyState=='complete'") = "true"
                                ' Polls every 50 ms with no limit of its own; only Host.Run's
                                ' three-minute wait ends a page that never loads.
                                Await Task.Delay(50)
                            Loop
                            Await helper()
                            ' ExecuteScriptAsync gives JSON, so a result of button comes back as
                            ' "button" with its quotes. The Trim after Run strips them, and an
                            ' empty list comes back as "".
                            Return Await view2.ExecuteScriptAsync("clicks.join(',')")
                        End Function).Trim(""""c)
    End Function

    <Fact>
    Sub EdgeComplete_waits_for_the_keyword_or_times_out()
        ' WithAll holds "ready", so the wait succeeds with ReturnCd 1. WithNone never shows it, so
        ' with the timeout cut to 2000 ms the helper gives up with ReturnCd 8.
        Clicked(WithAll, Function() EdgeComplete("ready", 0, 0))
        Assert.Equal(1, ReturnCd)
        Host.WithTimeout(2000, Sub() Clicked(WithNone, Function() EdgeComplete("ready", 0, 0)))
        Assert.Equal(8, ReturnCd)
    End Sub

    <Fact>
    Sub DispatchByText_clicks_the_element_with_that_text()
        ' stat is 1 when the helper found its element and 0 when it did not.
        Assert.Equal("button", Clicked(WithAll, Function() DispatchByText("button", "Go")))
        Assert.Equal(1, stat)
        Assert.Equal("", Clicked(WithNone, Function() DispatchByText("button", "Go")))
        Assert.Equal(0, stat)
        ' Text with an apostrophe checks that the helper still finds the element when the text
        ' holds a quote.
        Assert.Equal("button", Clicked("<button onclick=""log('button')"">It's</button>", Function() DispatchByText("button", "It's")))
    End Sub

    <Fact>
    Sub DispatchByTextA_clicks_the_link_with_that_text()
        ' The page has one anchor, so the link with that text is the only one that can log "a".
        Assert.Equal("a", Clicked(WithAll, Function() DispatchByText("a", "Orders")))
        Assert.Equal(1, stat)
        Assert.Equal("", Clicked(WithNone, Function() DispatchByTextA("Orders")))
        Assert.Equal(0, stat)
        Assert.Equal("a", Clicked("<a href=""#q"" onclick=""log('a')"">It's</a>", Function() DispatchByTextA("It's")))
    End Sub

    <Fact>
    Sub DispatchByHTML_clicks_the_element_whose_markup_fits()
        ' Only the anchor with id x fits the pattern; WithNone's anchor has no id.
        Assert.Equal("a", Clicked(WithAll, Function() DispatchByHTML("a", "*id=x*")))
        Assert.Equal(1, stat)
        Assert.Equal("", Clicked(WithNone, Function() DispatchByHTML("a", "*id=x*")))
        Assert.Equal(0, stat)
    End Sub

    <Fact>
    Sub GetHrefByText_gives_the_link_target_or_nothing()
        ' PUrl is checked only by its ending, since the browser may give the link as a full
        ' address; it is "" when no link has the text.
        Clicked(WithAll, Function() GetHrefByText("a", "Orders"))
        Assert.EndsWith("#anchor", PUrl)
        Clicked(WithNone, Function() GetHrefByText("a", "Orders"))
        Assert.Equal("", PUrl)
        Clicked("<a href=""#q"">It's</a>", Function() GetHrefByText("a", "It's"))
        Assert.EndsWith("#q", PUrl)
    End Sub

    <Fact>
    Sub FindTagByText_gives_the_index_of_the_cell()
        ' TagNo counts among the td elements from 0: "A" is 0 and 抽選結果 is 1. WithNone has no td
        ' and gives 0.
        Clicked(WithAll, Function() FindTagByText("td", "抽選結果"))
        Assert.Equal(1, TagNo)
        Clicked(WithNone, Function() FindTagByText("td", "抽選結果"))
        Assert.Equal(0, TagNo)
        Clicked("<p>A</p><p>It's</p>", Function() FindTagByText("p", "It's"))
        Assert.Equal(1, TagNo)
        ' The script of GetTagNoByText gives the same index, and -1 when nothing matches.
        Dim found As String = ""
        Clicked(WithAll, Async Function()
                             ' The two results, "1" and "-1", join into "1-1".
                             found = Await view2.ExecuteScriptAsync(GetTagNoByText("td", "抽選結果")) & Await view2.ExecuteScriptAsync(GetTagNoByText("td", "なし"))
                         End Function)
        Assert.Equal("1-1", found)
    End Sub

    <Fact>
    Sub ClickByText_clicks_the_element_once_and_nothing_else()
        ' WithAll has a second div that logs "last"; a result of only "div" shows that just one
        ' element was clicked, and only once.
        Assert.Equal("div", Clicked(WithAll, Function() ClickByText("div", "総合口座")))
        Assert.Equal("", Clicked(WithNone, Function() ClickByText("div", "総合口座")))
    End Sub

    <Fact>
    Sub Input_click_byName_clicks_the_named_input()
        Assert.Equal("input", Clicked(WithAll, Function() Input_click_byName("go")))
        Assert.Equal("", Clicked(WithNone, Function() Input_click_byName("go")))
    End Sub
    <Fact>
    Sub AssignForm_keeps_one_window_per_account_while_it_lives()
        ' first and again share the account "one", and other uses "two". Form and view2 always
        ' refer to the window of the latest AssignForm.
        Dim first As New ClassBase, again As New ClassBase, other As New ClassBase
        Host.Run(Async Function()
                     Assert.True(first.AssignForm("test", "one", "", "", first))
                     Await InitializeAsync()
                     Dim window As Form = Form
                     Assert.False(again.AssignForm("test", "one", "", "", again))
                     Assert.Same(window, Form)
                     Assert.True(Form.Visible)
                     ' A different account gets its own window, and Form moves to it.
                     Assert.True(other.AssignForm("test", "two", "", "", other))
                     Assert.NotSame(window, Form)
                     ' Close hides the window and leaves its browser working; the next AssignForm shows it again.
                     Assert.False(first.AssignForm("test", "one", "", "", first))
                     ' Close hides the window without ending its browser, as the script result in
                     ' the next lines shows.
                     first.Close()
                     Assert.False(Form.Visible)
                     Assert.Equal("2", Await view2.ExecuteScriptAsync("1+1"))
                     Assert.False(first.AssignForm("test", "one", "", "", first))
                     Assert.True(Form.Visible)
                     ' A window closed, or a slot that logoutT blanked, gets a new window.
                     Form.Close()
                     Assert.True(first.AssignForm("test", "one", "", "", first))
                     ' This blanks the account's slot in ClassBase.Accounts, as logoutT does.
                     ClassBase.Accounts(ClassBase.Accounts.IndexOf(first.account)) = ""
                     Assert.True(first.AssignForm("test", "one", "", "", first))
                 End Function)
    End Sub
End Class
