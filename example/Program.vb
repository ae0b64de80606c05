Imports DLL_Access_Right

''' <summary>Plays the host program: lists the groups and users of tcma and the password rule.</summary>
Module Program
    Sub Main()
        Dim ar As New clsAccessRight("en", 0)
        ' As with OnForm in the tests, the list boxes are placed on a Form so that the lists bound
        ' to them fill.
        Dim frm As New Form
        Dim lsbGroup As New ListBox, lsbUser As New ListBox
        frm.Controls.Add(lsbGroup)
        frm.Controls.Add(lsbUser)

        ar.refreshGroupList(lsbGroup)
        ar.refreshUserList(lsbUser, "example-key")

        Console.WriteLine("Groups:")
        For Each o As Object In lsbGroup.Items
            Console.WriteLine("  " & lsbGroup.GetItemText(o))
        Next
        Console.WriteLine("Users:")
        For Each o As Object In lsbUser.Items
            Console.WriteLine("  " & lsbUser.GetItemText(o))
        Next
        ' Each rule comes back preceded by a line break, as SettingTests expects, so every rule
        ' prints on its own line under the heading.
        Console.WriteLine("Password rule:" & ar.sGetRegExpRule())
    End Sub
End Module
