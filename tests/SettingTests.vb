Imports DLL_Access_Right

<Collection("db")>
Public Class SettingTests
    Inherits DbTest

    <Fact>
    Public Sub PasswordPolicy()
        ' Every setting is switched on except set_len_val, which keeps the reset value. The
        ' expected "At least 8 characters" shows that value is 8.
        Exec("UPDATE general_setting SET genSet_val = '1' WHERE genSet_name <> 'set_len_val'")
        Dim ar As New clsAccessRight("en", 0)
        Dim sRules As String = vbCrLf & "At least 8 characters" & vbCrLf & "Lowercase letter" & vbCrLf & "Number" & vbCrLf & "Symbol (~!@#$%^&*()_+=-`?<>,.{}|)" & vbCrLf & "Uppercase letter"
        Assert.Equal(sRules, ar.sGetRegExpRule())
        Dim sWarning As String = ""
        ' An empty password breaks every rule, and the warning is expected to list all of them,
        ' each after a line break.
        Assert.False(ar.sGetRegExp("", sWarning))
        Assert.Equal(sRules, sWarning)
        sWarning = ""
        ' "Abcdef1!" has 8 characters, an upper and a lower case letter, a digit and a symbol, so
        ' no warning is expected.
        Assert.True(ar.sGetRegExp("Abcdef1!", sWarning))
        Assert.Equal("", sWarning)
    End Sub

    <Theory>
    <InlineData("tc", "大寫字母", "至少6個字元")>
    <InlineData("sc", "大写字母", "至少6个字符")>
    Public Sub PasswordRulesInEachLanguage(ByVal psLang As String, ByVal psUpper As String, ByVal psLength As String)
        ' Only the upper case and length rules are on, with length 6. The length line is expected
        ' before the upper case line in both languages.
        Exec("UPDATE general_setting SET genSet_val = '1' WHERE genSet_name IN ('set_upper', 'set_len')")
        Exec("UPDATE general_setting SET genSet_val = '6' WHERE genSet_name = 'set_len_val'")
        Dim ar As New clsAccessRight(psLang, 0)
        Assert.Equal(vbCrLf & psLength & vbCrLf & psUpper, ar.sGetRegExpRule())
        Dim sWarning As String = ""
        ' "abcde" has five characters and no capital, so it breaks both rules.
        Assert.False(ar.sGetRegExp("abcde", sWarning))
        Assert.Equal(vbCrLf & psLength & vbCrLf & psUpper, sWarning)
    End Sub

    <Fact>
    Public Sub NoRuleWhileSwitchedOffEvenWithALength()
        Dim ar As New clsAccessRight("en", 0)
        ' With the reset settings every rule is off, so even a one-character password passes.
        Assert.Equal("", ar.sGetRegExpRule())
        Assert.True(ar.sGetRegExp("a", ""))
    End Sub

    <Fact>
    Public Sub RoomsAndBranches()
        ' Rooms and branches are expected back in id order.
        Exec("INSERT INTO room (room_id, room_name) VALUES ('R1', 'Consult 1'), ('R2', 'Acupuncture')")
        Exec("INSERT INTO Branch_info (id, name) VALUES (1, 'Central'), (2, 'Kowloon')")
        Dim ar As New clsAccessRight("en", 0)
        ar.RefreshRoomList()
        Assert.Equal({"R1 Consult 1", "R2 Acupuncture"}, ar.Rooms.Select(Function(r) r.Room_id & " " & r.Room_name))
        ar.RefreshBranchList()
        Assert.Equal({"1 Central", "2 Kowloon"}, ar.Branchs.Select(Function(b) b.Branch_id & " " & b.Branch_name))
    End Sub
End Class
