' Drives SBI's IPO pages in the view2 web view by running injected JavaScript and reading each
' script's JSON result as a Boolean. One helper clicks the IPO nav link, another polls until the
' IPO list has rendered, and a third clicks a visible, enabled link or button whose text matches a
' pattern, optionally limited to one stock code. Shared fields record which account this process
' last logged in, so a different account can first log the previous one out through a temporary
' instance.
Imports Newtonsoft.Json

Partial Public Class ClassSBIPCE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' A matching action's code comes from its own href (p_cd or cd, which must be four digits or
    ''' three digits plus a capital letter). Failing that, the script climbs ancestors to the first
    ''' one holding exactly one switch table and reads that card's code. The climb stops at any
    ''' ancestor with several tables or another matching action, so a neighbouring card's code is
    ''' never used. Example: code "1234" and a button without an href, in a card subtitled "1234
    ''' Foo", gives "1234", so the button is clicked.
    ''' </summary>
    Private Async Function ClickSbiIpoActionT(aCode As String, aActionPattern As String) As Task(Of Boolean)
        ' Braces are doubled because this is an interpolated string. aCode becomes a quoted JS
        ' string literal, while aActionPattern is inserted as raw regex source. An empty code
        ' clicks the first matching action.
        Dim js = $"
        (function() {{
            const tableSelector = 'table.switchTable, [role=table][aria-label=switchTable]';
            const codeFormat = /^(?:\d{{4}}|\d{{3}}[A-Z])$/;
            const text = e => (e ? (e.innerText || e.textContent || '').trim().replace(/\s+/g, ' ') : '');
            const linkCode = e => {{
                if (!e.href) return '';
                const params = new URL(e.href, document.baseURI).searchParams;
                const code = params.get('p_cd') || params.get('cd') || '';
                return codeFormat.test(code) ? code : '';
            }};
            const cardCode = e => {{
                const stock = text(e.querySelector('.stock-title-item .text-sub')).split(' ')[0];
                if (codeFormat.test(stock)) return stock;
                const codes = new Set(Array.from(e.querySelectorAll('a[href]'), linkCode).filter(Boolean));
                if (codes.size) return codes.size === 1 ? codes.values().next().value : '';
                for (const h of e.querySelectorAll('h1,h2,h3,h4,h5,h6,[role=heading]')) {{
                    for (const m of text(h).matchAll(/(?:^|[^0-9A-Z])(\d{{4}}|\d{{3}}[A-Z])(?=$|[^0-9A-Z])/g)) codes.add(m[1]);
                }}
                return codes.size === 1 ? codes.values().next().value : '';
            }};
    
            const code = {JsonConvert.SerializeObject(aCode)};
            const pattern = /{aActionPattern}/;
            const visible = e => e && !!(e.offsetWidth || e.offsetHeight || e.getClientRects().length);
            const elements = Array.from(document.querySelectorAll('a,button')).filter(e => !/\/(?:popwin|help)\//i.test(e.getAttribute('href') || ''));
            const actions = elements.filter(e => visible(e) && !e.disabled && e.getAttribute('aria-disabled') !== 'true' &&
                pattern.test(text(e) || e.getAttribute('aria-label') || e.querySelector('img[alt]')?.alt || ''));
            for (const e of actions) {{
                let targetCode = linkCode(e);
                for (let p = e.parentElement; code && !targetCode && p && p !== document.body; p = p.parentElement) {{
                    const tables = p.querySelectorAll(tableSelector);
                    if (tables.length > 1 || actions.some(other => other !== e && p.contains(other))) break;
                    if (tables.length === 1) targetCode = cardCode(p);
                }}
                if (!code || code === targetCode) {{
                    e.click();
                    return true;
                }}
            }}
            return false;
        }})();
        "

        ' The script returns true or false, which arrives as JSON text, so any other result counts
        ' as False.
        Return (Await view2.ExecuteScriptAsync(js)).Trim().ToLowerInvariant().Contains("true")
    End Function

    Private Async Function WaitForSbiIpoListT() As Task(Of Boolean)
        ' The list counts as ready only once loading is complete and one of three layouts is
        ' present. Headings are compared with all whitespace removed.
        Const js = "document.readyState === 'complete' && (document.querySelector('table.switchTable, [role=table][aria-label=switchTable]') !== null || ((document.querySelector('h1')?.innerText || '').replace(/\s/g, '') === 'IPO・PO' && Array.from(document.querySelectorAll('h4')).some(e => (e.innerText || '').replace(/\s/g, '') === 'IPO取扱銘柄一覧')) || Array.from(document.querySelectorAll('a[name]')).some(a => /^\d{3}[\dA-Z]$/.test(a.getAttribute('name')) && a.nextElementSibling?.querySelector('table table')));"

        ' The loop makes 50 checks 100 ms apart, about five seconds plus script time, and then
        ' gives up.
        For vCount As Integer = 0 To 49
            Dim vReady = Await view2.CoreWebView2.ExecuteScriptAsync(js)
            If JsonConvert.DeserializeObject(Of Boolean)(vReady) Then Return True
            Await Task.Delay(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Three selectors are tried in order. True means a link was clicked, not that the page has
    ''' loaded, so callers still need to wait for the list.
    ''' </summary>
    Private Async Function NavigateSbiIpoTradeT() As Task(Of Boolean)
        Return (Await view2.ExecuteScriptAsync(
            "
        (function() {
            let e = document.querySelector('a.slc-nav-link[data-current-url=""domestic/trade/ipo""]');
            if (!e) e = document.querySelector('a.slc-nav-link[href*=""sw_page=Offer""]');
            if (!e) e = Array.from(document.querySelectorAll('a.slc-nav-link')).find(x => (x.textContent || '').trim() === 'IPO・PO');
            if (!e) return false;
            e.click();
            return true;
        })();
        ")).Trim().ToLowerInvariant().Contains("true")
    End Function

    ' The SBI account that this process last logged in: SBI takes one account per browser, so another
    ' account's LoginT first logs that one out.
    Public Shared m_lastSbiProcessLoginAccount As String = ""
    ''' <summary>
    ''' This is set together with the login account, and both are shared by every instance in the
    ''' process.
    ''' </summary>
    Public Shared m_lastSbiProcessFormAccount As String = ""

    Private Sub RememberCurrentSbiProcessAccount()
        m_lastSbiProcessLoginAccount = m_userid
        m_lastSbiProcessFormAccount = account
    End Sub

    ''' <summary>
    ''' An empty record means no earlier login, so the result is False. Example: last "A" with
    ''' current "B" gives True.
    ''' </summary>
    Private Function IsLastSbiProcessLoginAccountDifferent() As Boolean
        Return m_lastSbiProcessLoginAccount <> "" AndAlso m_lastSbiProcessLoginAccount <> m_userid
    End Function

    Private Async Function LogoutLastSbiProcessAccountIfDifferentT() As Task
        If Not IsLastSbiProcessLoginAccountDifferent() Then Return
        ' The temporary instance carries only the previous user id.
        Dim last As New ClassSBIPCE With {.m_userid = m_lastSbiProcessLoginAccount}
        ' InitializeAsync runs only when AssignForm succeeds, but the logout is attempted either
        ' way.
        If AssignForm("SBI", last.m_userid, "", "", last) Then
            Await InitializeAsync()
        End If
        Await last.LogoutSelectedSbiFormT()
    End Function
End Class
