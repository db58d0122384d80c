Option Compare Text
Option Strict Off
Option Explicit On
Partial Module ModuleUnion

    ''' <summary>
    ''' Makes sure a login ID and a password are available for the given broker before login, and
    ''' prompts for whichever is missing. Returns False when the user cancels or leaves a prompt
    ''' blank. Returns True otherwise, including for a broker name that matches no case.
    ''' </summary>
    Public Function CheckLogininfo(ByVal company As String, ByVal meigi As String, ByVal OfficialName As String) As Boolean
        ' Every prompt below appends this same text. It is built once, before the Select, so all
        ' cases share one copy whichever branch runs.
        Dim InfoMessage As String
        ' Both prompts end with this block so the user can tell which broker and account holder is
        ' meant. For OfficialName "A" and meigi "B" it adds two line feeds, then "証券会社名：A", a line
        ' feed, and "口座名義：B".
        InfoMessage = vbLf & vbLf & "証券会社名：" & OfficialName & vbLf & "口座名義：" & meigi
        ' Set before any prompt so that a broker whose values are already known, or a name that
        ' matches no case, reports success.
        CheckLogininfo = True
        ' Option Compare Text makes these string matches ignore case, so mixed-case labels such as
        ' "Iwai", "Tokai" or "Tachibana" still match the lowered name.
        Select Case LCase(company)
            ' Select Case Is compares the lowered name for equality. Any capitalization of this
            ' label reaches this case. A company value with leading or trailing spaces matches no
            ' label and falls through with True.
            Case Is = "gmo"
                ' A username counts as known if either the saved value or the temporary one
                ' entered earlier is non-empty, and the user is asked only when both are empty.
                ' Nothing compares equal to "" here, so a variable that was never set also leads
                ' to the prompt.
                If (IsNothing(g_gmo_username) Or String.IsNullOrEmpty(g_gmo_username) Or g_gmo_username = "") AndAlso (IsNothing(g_gmo_tmp_username) Or String.IsNullOrEmpty(g_gmo_tmp_username) Or g_gmo_tmp_username = "") Then
                    ' The answer goes only into the temporary variable and the saved username is
                    ' left as it is. Once it is filled, later calls for the same broker skip this
                    ' prompt.
                    g_gmo_tmp_username = InputBox("ユーザーID(ログイン名)を入力して下さい" & InfoMessage, "ログイン ユーザー名入力 ")
                    ' InputBox returns an empty string both on Cancel and on OK with no text, so
                    ' both are treated as a cancel.
                    If g_gmo_tmp_username = "" Then
                        ' The cancel notice is sent through DebugMsgBox here, while several later
                        ' cases call MsgBox directly. Either way, the result is set to False only
                        ' after this call returns.
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        ' False is the only signal the caller gets. The temporary username is left
                        ' empty, so the next call for this broker asks for it again.
                        CheckLogininfo = False
                        ' Stops before the password prompt, so a cancelled username never leads to
                        ' a second dialog.
                        Exit Function
                    End If
                End If
                ' Checked even when the username was already known, so a missing password alone
                ' still prompts.
                If (IsNothing(g_gmo_password) Or String.IsNullOrEmpty(g_gmo_password) Or g_gmo_password = "") AndAlso (IsNothing(g_gmo_tmp_password) Or String.IsNullOrEmpty(g_gmo_tmp_password) Or g_gmo_tmp_password = "") Then
                    ' Example: the saved username is set, both passwords are empty, and the user
                    ' types "abc" and presses OK. g_gmo_tmp_password becomes "abc", the test below
                    ' fails, and the function returns True.
                    g_gmo_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    ' If this prompt is cancelled, the username typed just before stays in its
                    ' temporary variable, so the next call asks only for the password.
                    If g_gmo_tmp_password = "" Then
                        ' To reach this line, the username test above was either already satisfied
                        ' or just answered, so only the password is missing.
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        ' No Exit Function is needed here because the case ends right after, and
                        ' the function returns False.
                        CheckLogininfo = False
                    End If
                End If
            ' Both names read and fill the same SBI variables, so values entered once cover both.
            Case Is = "sbi", "sbipc"
                ' This runs the same two-step check as the first case, on the SBI variable pair.
                ' Input in any case with the pc suffix lowers to the second label and lands here
                ' too.
                If (IsNothing(g_sbi_username) Or String.IsNullOrEmpty(g_sbi_username) Or g_sbi_username = "") AndAlso (IsNothing(g_sbi_tmp_username) Or String.IsNullOrEmpty(g_sbi_tmp_username) Or g_sbi_tmp_username = "") Then
                    ' The wording of this prompt differs from the ID prompt in the first case. The
                    ' answer still goes only into the temporary variable, and the saved one is
                    ' untouched.
                    g_sbi_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    ' An answer of only spaces is not empty, so it passes this test and is kept as
                    ' the temporary username.
                    If g_sbi_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        ' Returning here skips the password check for this broker, so its password
                        ' variables are not read or changed on this call.
                        Exit Function
                    End If
                End If
                ' Each group joins its three tests with Or, which evaluates all of them. For a
                ' String variable, each test is true for both Nothing and "", so they agree on the
                ' outcome.
                If (IsNothing(g_sbi_password) Or String.IsNullOrEmpty(g_sbi_password) Or g_sbi_password = "") AndAlso (IsNothing(g_sbi_tmp_password) Or String.IsNullOrEmpty(g_sbi_tmp_password) Or g_sbi_tmp_password = "") Then
                    g_sbi_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    ' A blank or cancelled password leaves g_sbi_tmp_password as "", so the test
                    ' above is true again on the next call.
                    If g_sbi_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The pc and pcn variants read and fill the same livestar variables as the plain name.
            Case Is = "livestar", "livestarpc", "livestarpcn"
                ' The three labels share one block. Input in any case ending in pc or pcn lowers
                ' to one of them, and all of them check and fill the same livestar pair.
                If (IsNothing(g_livestar_username) Or String.IsNullOrEmpty(g_livestar_username) Or g_livestar_username = "") AndAlso (IsNothing(g_livestar_tmp_username) Or String.IsNullOrEmpty(g_livestar_tmp_username) Or g_livestar_tmp_username = "") Then
                    g_livestar_tmp_username = InputBox("ログインIDを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    ' A cancel here returns before the password prompt, so someone entering
                    ' details for the first time sees at most one dialog after cancelling.
                    If g_livestar_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                ' This check runs after the username block even when that block just prompted, so
                ' a first-time user sees the two dialogs one after the other.
                If (IsNothing(g_livestar_password) Or String.IsNullOrEmpty(g_livestar_password) Or g_livestar_password = "") AndAlso (IsNothing(g_livestar_tmp_password) Or String.IsNullOrEmpty(g_livestar_tmp_password) Or g_livestar_tmp_password = "") Then
                    g_livestar_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_livestar_tmp_password = "" Then
                        ' Only the return value records this cancel. The temporary username
                        ' entered a moment earlier is kept.
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' Only this label reaches the kabucom pair. It follows the same order: username first,
            ' then password, with an early return only on a cancelled username.
            Case Is = "kabucom"
                If (IsNothing(g_kabucom_username) Or String.IsNullOrEmpty(g_kabucom_username) Or g_kabucom_username = "") AndAlso (IsNothing(g_kabucom_tmp_username) Or String.IsNullOrEmpty(g_kabucom_tmp_username) Or g_kabucom_tmp_username = "") Then
                    g_kabucom_tmp_username = InputBox("ログインIDを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_kabucom_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        ' Leaving before the password block means a cancelled username never
                        ' changes g_kabucom_tmp_password.
                        Exit Function
                    End If
                End If
                ' This stays true while both the saved password and the temporary password are
                ' empty or Nothing. Either one being set skips the prompt.
                If (IsNothing(g_kabucom_password) Or String.IsNullOrEmpty(g_kabucom_password) Or g_kabucom_password = "") AndAlso (IsNothing(g_kabucom_tmp_password) Or String.IsNullOrEmpty(g_kabucom_tmp_password) Or g_kabucom_tmp_password = "") Then
                    g_kabucom_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_kabucom_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' This case uses its own okasan pair and the same login ID wording as the kabucom
            ' case.
            Case Is = "okasan"
                If (IsNothing(g_okasan_username) Or String.IsNullOrEmpty(g_okasan_username) Or g_okasan_username = "") AndAlso (IsNothing(g_okasan_tmp_username) Or String.IsNullOrEmpty(g_okasan_tmp_username) Or g_okasan_tmp_username = "") Then
                    g_okasan_tmp_username = InputBox("ログインIDを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_okasan_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        ' This return exits the whole function, not only the Select, so no code
                        ' after End Select runs on this path.
                        Exit Function
                    End If
                End If
                If (IsNothing(g_okasan_password) Or String.IsNullOrEmpty(g_okasan_password) Or g_okasan_password = "") AndAlso (IsNothing(g_okasan_tmp_password) Or String.IsNullOrEmpty(g_okasan_tmp_password) Or g_okasan_tmp_password = "") Then
                    g_okasan_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_okasan_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The monex pair is checked in the same username-then-password order. A value entered
            ' for another broker never satisfies these tests.
            Case Is = "monex"
                If (IsNothing(g_monex_username) Or String.IsNullOrEmpty(g_monex_username) Or g_monex_username = "") AndAlso (IsNothing(g_monex_tmp_username) Or String.IsNullOrEmpty(g_monex_tmp_username) Or g_monex_tmp_username = "") Then
                    g_monex_tmp_username = InputBox("ログインIDを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_monex_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                ' If a temporary password was entered on an earlier call, it satisfies this test,
                ' so the prompt appears at most once until that variable is cleared elsewhere.
                If (IsNothing(g_monex_password) Or String.IsNullOrEmpty(g_monex_password) Or g_monex_password = "") AndAlso (IsNothing(g_monex_tmp_password) Or String.IsNullOrEmpty(g_monex_tmp_password) Or g_monex_tmp_password = "") Then
                    g_monex_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_monex_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The rakuten pair works like the others. This broker's prompts use the login ID
            ' wording rather than the user name wording.
            Case Is = "rakuten"
                If (IsNothing(g_rakuten_username) Or String.IsNullOrEmpty(g_rakuten_username) Or g_rakuten_username = "") AndAlso (IsNothing(g_rakuten_tmp_username) Or String.IsNullOrEmpty(g_rakuten_tmp_username) Or g_rakuten_tmp_username = "") Then
                    g_rakuten_tmp_username = InputBox("ログインIDを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_rakuten_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                ' As in every case, a non-empty g_rakuten_password on its own is enough to skip
                ' this prompt, whatever the temporary password holds.
                If (IsNothing(g_rakuten_password) Or String.IsNullOrEmpty(g_rakuten_password) Or g_rakuten_password = "") AndAlso (IsNothing(g_rakuten_tmp_password) Or String.IsNullOrEmpty(g_rakuten_tmp_password) Or g_rakuten_tmp_password = "") Then
                    g_rakuten_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_rakuten_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' Option Compare Text makes the mixed-case third label equal its lowered form. All
            ' three spellings reach this block and share one matsui pair.
            Case Is = "matsui", "matsuipc", "Matsuipconeday"
                If (IsNothing(g_matsui_username) Or String.IsNullOrEmpty(g_matsui_username) Or g_matsui_username = "") AndAlso (IsNothing(g_matsui_tmp_username) Or String.IsNullOrEmpty(g_matsui_tmp_username) Or g_matsui_tmp_username = "") Then
                    g_matsui_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    ' A cancelled username leaves g_matsui_tmp_username as "", which keeps the
                    ' test above true for the next call.
                    If g_matsui_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                ' The password is checked even right after a username was entered, so one call can
                ' fill both temporary variables.
                If (IsNothing(g_matsui_password) Or String.IsNullOrEmpty(g_matsui_password) Or g_matsui_password = "") AndAlso (IsNothing(g_matsui_tmp_password) Or String.IsNullOrEmpty(g_matsui_tmp_password) Or g_matsui_tmp_password = "") Then
                    g_matsui_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_matsui_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The smbc case is a single label with its own pair, following the same prompt wording
            ' and cancel handling as the matsui case.
            Case Is = "smbc"
                If (IsNothing(g_smbc_username) Or String.IsNullOrEmpty(g_smbc_username) Or g_smbc_username = "") AndAlso (IsNothing(g_smbc_tmp_username) Or String.IsNullOrEmpty(g_smbc_tmp_username) Or g_smbc_tmp_username = "") Then
                    g_smbc_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_smbc_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_smbc_password) Or String.IsNullOrEmpty(g_smbc_password) Or g_smbc_password = "") AndAlso (IsNothing(g_smbc_tmp_password) Or String.IsNullOrEmpty(g_smbc_tmp_password) Or g_smbc_tmp_password = "") Then
                    g_smbc_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_smbc_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The Daiwa variables are written with a capital letter, but Visual Basic names ignore
            ' case, so only the label text decides which case runs.
            Case Is = "daiwa"
                If (IsNothing(g_Daiwa_username) Or String.IsNullOrEmpty(g_Daiwa_username) Or g_Daiwa_username = "") AndAlso (IsNothing(g_Daiwa_tmp_username) Or String.IsNullOrEmpty(g_Daiwa_tmp_username) Or g_Daiwa_tmp_username = "") Then
                    g_Daiwa_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Daiwa_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Daiwa_password) Or String.IsNullOrEmpty(g_Daiwa_password) Or g_Daiwa_password = "") AndAlso (IsNothing(g_Daiwa_tmp_password) Or String.IsNullOrEmpty(g_Daiwa_tmp_password) Or g_Daiwa_tmp_password = "") Then
                    g_Daiwa_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Daiwa_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The mizuho label selects the Mizuho pair. The cancel notices in this case go through
            ' DebugMsgBox, as in the earlier cases.
            Case Is = "mizuho"
                If (IsNothing(g_Mizuho_username) Or String.IsNullOrEmpty(g_Mizuho_username) Or g_Mizuho_username = "") AndAlso (IsNothing(g_Mizuho_tmp_username) Or String.IsNullOrEmpty(g_Mizuho_tmp_username) Or g_Mizuho_tmp_username = "") Then
                    g_Mizuho_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Mizuho_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Mizuho_password) Or String.IsNullOrEmpty(g_Mizuho_password) Or g_Mizuho_password = "") AndAlso (IsNothing(g_Mizuho_tmp_password) Or String.IsNullOrEmpty(g_Mizuho_tmp_password) Or g_Mizuho_tmp_password = "") Then
                    g_Mizuho_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Mizuho_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The ando label selects the Ando pair and repeats the same two checks. An early
            ' return happens only when the username prompt is cancelled.
            Case Is = "ando"
                If (IsNothing(g_Ando_username) Or String.IsNullOrEmpty(g_Ando_username) Or g_Ando_username = "") AndAlso (IsNothing(g_Ando_tmp_username) Or String.IsNullOrEmpty(g_Ando_tmp_username) Or g_Ando_tmp_username = "") Then
                    g_Ando_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Ando_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Ando_password) Or String.IsNullOrEmpty(g_Ando_password) Or g_Ando_password = "") AndAlso (IsNothing(g_Ando_tmp_password) Or String.IsNullOrEmpty(g_Ando_tmp_password) Or g_Ando_tmp_password = "") Then
                    g_Ando_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Ando_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' The dmm label selects the dmm pair. This case's cancel notices differ from the cases
            ' above it.
            Case Is = "dmm"
                If (IsNothing(g_dmm_username) Or String.IsNullOrEmpty(g_dmm_username) Or g_dmm_username = "") AndAlso (IsNothing(g_dmm_tmp_username) Or String.IsNullOrEmpty(g_dmm_tmp_username) Or g_dmm_tmp_username = "") Then
                    g_dmm_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_dmm_tmp_username = "" Then
                        ' Here the cancel notice calls MsgBox directly, with the Critical style
                        ' Or-ed with one more style bit, instead of going through DebugMsgBox.
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                ' Visual Basic names ignore case, so g_DMM_password is the same variable as
                ' g_dmm_password.
                If (IsNothing(g_DMM_password) Or String.IsNullOrEmpty(g_DMM_password) Or g_DMM_password = "") AndAlso (IsNothing(g_dmm_tmp_password) Or String.IsNullOrEmpty(g_dmm_tmp_password) Or g_dmm_tmp_password = "") Then
                    ' The answer goes into g_dmm_tmp_password. Because names ignore case, the test
                    ' above reads the same saved password variable that a later call would read.
                    g_dmm_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_dmm_tmp_password = "" Then
                        ' The same MsgBox style as the username cancel is used, so both notices in
                        ' this case look alike.
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        CheckLogininfo = False
                    End If
                End If
            ' The nomura case returns to the DebugMsgBox notice for both prompts, like the cases
            ' before dmm.
            Case Is = "nomura"
                If (IsNothing(g_Nomura_username) Or String.IsNullOrEmpty(g_Nomura_username) Or g_Nomura_username = "") AndAlso (IsNothing(g_Nomura_tmp_username) Or String.IsNullOrEmpty(g_Nomura_tmp_username) Or g_Nomura_tmp_username = "") Then
                    g_Nomura_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Nomura_tmp_username = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Nomura_password) Or String.IsNullOrEmpty(g_Nomura_password) Or g_Nomura_password = "") AndAlso (IsNothing(g_Nomura_tmp_password) Or String.IsNullOrEmpty(g_Nomura_tmp_password) Or g_Nomura_tmp_password = "") Then
                    g_Nomura_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Nomura_tmp_password = "" Then
                        DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                        CheckLogininfo = False
                    End If
                End If
            ' This case has a mixed-case label that still matches the lowered name under Option
            ' Compare Text, and it uses the Iwai pair.
            Case Is = "Iwai"
                If (IsNothing(g_Iwai_username) Or String.IsNullOrEmpty(g_Iwai_username) Or g_Iwai_username = "") AndAlso (IsNothing(g_Iwai_tmp_username) Or String.IsNullOrEmpty(g_Iwai_tmp_username) Or g_Iwai_tmp_username = "") Then
                    g_Iwai_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Iwai_tmp_username = "" Then
                        ' MsgBox with no style shows a plain OK box. The password cancel below
                        ' uses the Critical style, so the two notices in this case look different.
                        MsgBox("キャンセルされました")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Iwai_password) Or String.IsNullOrEmpty(g_Iwai_password) Or g_Iwai_password = "") AndAlso (IsNothing(g_Iwai_tmp_password) Or String.IsNullOrEmpty(g_Iwai_tmp_password) Or g_Iwai_tmp_password = "") Then
                    g_Iwai_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Iwai_tmp_password = "" Then
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        CheckLogininfo = False
                    End If
                End If
            ' This case mirrors the Iwai case on the Tokai pair: a plain notice for a cancelled
            ' username and a Critical one for a cancelled password.
            Case Is = "Tokai"
                If (IsNothing(g_Tokai_username) Or String.IsNullOrEmpty(g_Tokai_username) Or g_Tokai_username = "") AndAlso (IsNothing(g_Tokai_tmp_username) Or String.IsNullOrEmpty(g_Tokai_tmp_username) Or g_Tokai_tmp_username = "") Then
                    g_Tokai_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Tokai_tmp_username = "" Then
                        MsgBox("キャンセルされました")
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Tokai_password) Or String.IsNullOrEmpty(g_Tokai_password) Or g_Tokai_password = "") AndAlso (IsNothing(g_Tokai_tmp_password) Or String.IsNullOrEmpty(g_Tokai_tmp_password) Or g_Tokai_tmp_password = "") Then
                    g_Tokai_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Tokai_tmp_password = "" Then
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        CheckLogininfo = False
                    End If
                End If
            ' This case uses the Tachibana pair. Both of its cancel notices use the Critical style
            ' with the extra style bit.
            Case Is = "Tachibana"
                If (IsNothing(g_Tachibana_username) Or String.IsNullOrEmpty(g_Tachibana_username) Or g_Tachibana_username = "") AndAlso (IsNothing(g_Tachibana_tmp_username) Or String.IsNullOrEmpty(g_Tachibana_tmp_username) Or g_Tachibana_tmp_username = "") Then
                    g_Tachibana_tmp_username = InputBox("ユーザーネームを入力して下さい" & InfoMessage, "ログイン ユーザー名入力")
                    If g_Tachibana_tmp_username = "" Then
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        CheckLogininfo = False
                        Exit Function
                    End If
                End If
                If (IsNothing(g_Tachibana_password) Or String.IsNullOrEmpty(g_Tachibana_password) Or g_Tachibana_password = "") AndAlso (IsNothing(g_Tachibana_tmp_password) Or String.IsNullOrEmpty(g_Tachibana_tmp_password) Or g_Tachibana_tmp_password = "") Then
                    g_Tachibana_tmp_password = InputBox("ログインパスワードを入力して下さい" & InfoMessage, "ログイン パスワード入力")
                    If g_Tachibana_tmp_password = "" Then
                        MsgBox("キャンセルされました", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle))
                        ' This is the last place the result is changed. After End Select nothing
                        ' else runs, so False set here is what the caller receives.
                        CheckLogininfo = False
                    End If
                End If
        End Select
    End Function

End Module
