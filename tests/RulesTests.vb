' The text rules the jobs read pages with; no browser needed.
Public Class RulesTests

    <Fact>
    Sub Cutoff_takes_the_text_between_markers_and_reports_where_it_ended()
        ' cutoff sets top and last through ByRef; last is the position to continue from.
        Dim top, last As Integer
        ' Takes the text between the first start marker at or after the given position and the
        ' next end marker; feeding last back in gives the second value, "c".
        Assert.Equal("b", cutoff("<a>b</a><a>c</a>", "<a>", "</a>", 1, top, last))
        Assert.Equal("c", cutoff("<a>b</a><a>c</a>", "<a>", "</a>", last, top, last))
        ' With the start marker absent the result is empty and last is set to 0.
        Assert.Equal("", cutoff("<a>b</a>", "<x>", "</a>", 1, top, last))
        Assert.Equal(0, last)
    End Sub

    <Fact>
    Sub GetTableCells_reads_texts_and_link_targets_with_spans()
        Dim table As String = ConvHTML("\u003Ctable>\u003Ctr>\u003Cth colspan=\""2\"">名称\u003C/th>\u003Ctd rowspan=\""2\"">状況\u003C/td>\u003C/tr>" &
                                       "\u003Ctr>\u003Ctd>1234&nbsp;テスト\u003C/td>\u003Ctd>\u003Ca href=\""../trade/In.asp?c=1\"" class=\""x\"">申込\u003C/a>\u003C/td>\u003C/tr>\u003C/table>")
        ' Cells are read 1-based, row then column.
        Dim texts(10, 10), links(10, 10) As String
        Dim rows As Integer
        GetTableCells(table, texts, links, rows)
        Assert.Equal(2, rows)
        Assert.Equal("名称", texts(1, 1))
        ' The th's colspan 2 fills columns 1 and 2, so 状況 lands in column 3; its rowspan 2 also
        ' fills row 2 column 3, and row 2's own cells take columns 1 and 2.
        Assert.Equal("状況", texts(1, 3))
        ' Entities are kept as written, not decoded.
        Assert.Equal("1234&nbsp;テスト", texts(2, 1))
        Assert.Equal("申込", texts(2, 2))
        Assert.Equal("状況", texts(2, 3))
        ' links holds the href value as written, relative path and query included.
        Assert.Equal("../trade/In.asp?c=1", links(2, 2))
    End Sub

    <Fact>
    Sub CompareHTML_matches_markup_as_the_browser_returns_it()
        Dim json As String = """\u003Cinput name=\""approval\"">\n\u003Cdiv>ログアウト\u003C/div>"""
        ' Matching ignores quotes and case: "name=approval" matches name=\"approval\", and "<DIV>"
        ' matches the lower-case div.
        Assert.True(CompareHTML(json, "name=approval"))
        Assert.True(CompareHTML(json, "<DIV>ログアウト"))
        Assert.False(CompareHTML(json, "login"))
        ' ConvHTML drops the \n and the attribute quotes but keeps the outer JSON quotes.
        Assert.Equal("""<input name=approval><div>ログアウト</div>""", ConvHTML(json))
    End Sub

    <Fact>
    Sub Trim_helpers_clean_cell_texts()
        ' trimx removes spaces, tabs, line breaks and quotes and lower-cases the rest;
        ' trimx_noLcase removes spaces but keeps case.
        Assert.Equal("abc", trimx(" A" & vbTab & "b" & vbCrLf & """C"""))
        Assert.Equal("AbC", trimx_noLcase(" A b C "))
        ' Trimt strips literal \n and \t, tabs and the full-width space from both ends, keeping
        ' the inner space.
        Assert.Equal("抽選申込済 2件", Trimt("\n\t 抽選申込済 2件" & vbTab & "　"))
    End Sub

    <Fact>
    Sub Tick_price_steps_down_into_the_band_below()
        ' One step down from 3000 gives 2999, the step of the band below 3000.
        Assert.Equal(2999L, TALBEVO_TICKPRICE(3000, -1))
    End Sub

    <Fact>
    Sub PreMatching_pairs_by_the_short_key_and_gives_False_for_tables_it_cannot_read()
        Dim mess As String = ""
        ' A column-12 "2" row that matches the later column-12 "1" row only by the short key: both are used
        ' up, so no position row comes first.
        Dim meisai(10, 17) As String
        ' Row 1 has column 12 "2" plus columns 2 and 5; row 2 has column 12 "1" and agrees with
        ' row 1 only in columns 1, 3 and 9.
        meisai(1, 1) = "1234" : meisai(1, 2) = "東証" : meisai(1, 3) = "t" : meisai(1, 5) = "x" : meisai(1, 9) = "100" : meisai(1, 12) = "2"
        meisai(2, 1) = "1234" : meisai(2, 3) = "t" : meisai(2, 9) = "100" : meisai(2, 12) = "1"
        Assert.True(PreMatching(meisai, mess))
        ' Row 1 keeps its column 5 value after the pairing.
        Assert.Equal("x", meisai(1, 5))
        ' No empty column-3 row before the table ends.
        Dim full(2, 17) As String
        ' Every row has column 3 filled, so PreMatching finds no empty row to end the table and
        ' returns False.
        full(1, 3) = "t" : full(2, 3) = "t"
        Assert.False(PreMatching(full, mess))
        ' 1001 open positions, one more than the position table holds.
        Dim many(1002, 17) As String
        ' Rows 1 to 1001 are filled in columns 1, 3 and 9; row 1002 stays empty, so the table does
        ' end.
        For m As Integer = 1 To 1001
            many(m, 1) = m.ToString() : many(m, 3) = "t" : many(m, 9) = "1"
        Next
        Assert.False(PreMatching(many, mess))
    End Sub
End Class
