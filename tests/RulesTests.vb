' The text rules the jobs read pages with; no browser needed.
Public Class RulesTests

    <Fact>
    Sub Cutoff_takes_the_text_between_markers_and_reports_where_it_ended()
        Dim top, last As Integer
        Assert.Equal("b", cutoff("<a>b</a><a>c</a>", "<a>", "</a>", 1, top, last))
        Assert.Equal("c", cutoff("<a>b</a><a>c</a>", "<a>", "</a>", last, top, last))
        Assert.Equal("", cutoff("<a>b</a>", "<x>", "</a>", 1, top, last))
        Assert.Equal(0, last)
    End Sub

    <Fact>
    Sub GetTableCells_reads_texts_and_link_targets_with_spans()
        Dim table As String = ConvHTML("\u003Ctable>\u003Ctr>\u003Cth colspan=\""2\"">名称\u003C/th>\u003Ctd rowspan=\""2\"">状況\u003C/td>\u003C/tr>" &
                                       "\u003Ctr>\u003Ctd>1234&nbsp;テスト\u003C/td>\u003Ctd>\u003Ca href=\""../trade/In.asp?c=1\"" class=\""x\"">申込\u003C/a>\u003C/td>\u003C/tr>\u003C/table>")
        Dim texts(10, 10), links(10, 10) As String
        Dim rows As Integer
        GetTableCells(table, texts, links, rows)
        Assert.Equal(2, rows)
        Assert.Equal("名称", texts(1, 1))
        Assert.Equal("状況", texts(1, 3))
        Assert.Equal("1234&nbsp;テスト", texts(2, 1))
        Assert.Equal("申込", texts(2, 2))
        Assert.Equal("状況", texts(2, 3))
        Assert.Equal("../trade/In.asp?c=1", links(2, 2))
    End Sub

    <Fact>
    Sub CompareHTML_matches_markup_as_the_browser_returns_it()
        Dim json As String = """\u003Cinput name=\""approval\"">\n\u003Cdiv>ログアウト\u003C/div>"""
        Assert.True(CompareHTML(json, "name=approval"))
        Assert.True(CompareHTML(json, "<DIV>ログアウト"))
        Assert.False(CompareHTML(json, "login"))
        Assert.Equal("""<input name=approval><div>ログアウト</div>""", ConvHTML(json))
    End Sub

    <Fact>
    Sub Trim_helpers_clean_cell_texts()
        Assert.Equal("abc", trimx(" A" & vbTab & "b" & vbCrLf & """C"""))
        Assert.Equal("AbC", trimx_noLcase(" A b C "))
        Assert.Equal("抽選申込済 2件", Trimt("\n\t 抽選申込済 2件" & vbTab & "　"))
    End Sub
End Class
