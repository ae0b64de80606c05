Imports System.IO
Imports DLL_Access_Right
Imports DLL_Connection

<Collection("db")>
Public Class UserTests
    Inherits DbTest

    ''' <summary>Group HQ-002, a CMP group, with Lee (HQ-002, active, order 0) and Wong (HQ-003, inactive, order -1).</summary>
    Private Sub AddPractitioners()
        ' staffGrp_cmp = 1 makes HQ-002 a CMP group, which bUserCMP reports at 671.
        Exec("INSERT INTO staffGroup (staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, staffGrp_cmp) VALUES ('HQ-002', '中醫師', '中医师', 'Practitioner', 1)")
        Exec("INSERT INTO staff (staff_id, staffGrp_id, staff_login_name, staff_login_pw, staff_name_en, staff_status) VALUES ('HQ-002', 'HQ-002', '', '', 'Lee', 1), ('HQ-003', 'HQ-002', '', '', 'Wong', 0)")
        Exec("INSERT INTO cmp_order (staff_id, location_id, order_no) VALUES ('HQ-002', 'HQ', 0), ('HQ-003', 'HQ', -1)")
    End Sub

    <Fact>
    Public Sub UserScreen()
        AddPractitioners()
        Dim ar As New clsAccessRight("en", 0)
        Assert.Equal("Practitioner", ar.sGroupName("HQ-002"))
        Dim lsb As ListBox = OnForm(New ListBox)
        ar.refreshUserList(lsb, Key)
        ' Each group's users are expected after a "=====name=====" header line for that group.
        Assert.Equal({"=====Administrator=====", "Administrator", "=====Practitioner=====", "Lee", "Wong"}, Texts(lsb))
        Dim cmb As ComboBox = OnForm(New ComboBox)
        ar.refreshGroupComboBox(cmb)
        Assert.Equal(2, cmb.Items.Count)
        Assert.True(ar.bUserCMP("HQ-002"))
        Assert.False(ar.bUserCMP("HQ-001"))

        ar.refreshUser(Key)
        ' Three users in all: the administrator from the reset data plus Lee and Wong.
        Assert.Equal(3, ar.dtUser.Rows.Count)
        Assert.False(ar.bUserHasChange())
        ar.drUser("HQ-003")(0)("staff_name_en") = "Wong Tai"
        Assert.True(ar.bUserHasChange())
    End Sub

    <Fact>
    Public Sub SaveUsers()
        AddPractitioners()
        Dim ar As New clsAccessRight("en", 0)
        ar.sGroupName("HQ-002")
        ar.refreshUser(Key)
        ar.InsertMode = True
        ' The new row has no staff_id. Since HQ-003 is the highest id, the save is expected to
        ' store it as HQ-004.
        Dim dr As DataRow = ar.dtUser.NewRow()
        dr("staffGrp_id") = "HQ-002" : dr("staff_login_name") = "chan" : dr("staff_login_pw") = "pw1"
        dr("staff_name_en") = "Chan" : dr("staff_quest") = "pet?" : dr("staff_answer") = "cat" : dr("staff_status") = 1
        ar.dtUser.Rows.Add(dr)
        Assert.True(ar.bSaveUser(ar.bUserCMP("HQ-002"), "tester", "HQ", Key, ""))

        ' The stored login name differs from "chan" because it is encrypted. Reading it back with
        ' Key at 696 returns the plaintext.
        Assert.NotEqual("chan", Scalar("SELECT staff_login_name FROM staff WHERE staff_id = 'HQ-004'"))
        Dim drChan As DataRow = ar.GetUserDetail("HQ-004", "HQ-002", Key).DataTable.Rows(0)
        Assert.Equal({"chan", "pw1", "pet?", "cat"}, {drChan("staff_login_name"), drChan("staff_login_pw"), drChan("staff_quest"), drChan("staff_answer")})
        ' The new active CMP user is expected to get order 0, 25 personal settings and one
        ' schedule row.
        Assert.Equal(0, Scalar("SELECT order_no FROM cmp_order WHERE staff_id = 'HQ-004' AND location_id = 'HQ'"))
        Assert.Equal(25L, Scalar("SELECT COUNT(*) FROM cmp_personal WHERE staff_id = 'HQ-004'"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM cmp_schedule WHERE staff_id = 'HQ-004'"))

        ar.InsertMode = False
        ar.refreshUser(Key)
        ' The password change is saved with the old password "pw1" passed as the last argument.
        ar.drUser("HQ-004")(0)("staff_login_pw") = "pw2"
        Assert.True(ar.bSaveUser(True, "tester", "HQ", Key, "pw1"))
        Assert.Equal("pw2", ar.GetStaff("HQ-002", Key).DataTable.Select("staff_id = 'HQ-004'")(0)("staff_login_pw"))
    End Sub

    <Fact>
    Public Sub StatusChangeMovesCmpOrderOfEachChangedUser()
        AddPractitioners()
        Dim ar As New clsAccessRight("en", 0)
        ar.refreshUser(Key)
        ' Lee becomes inactive and Wong active, so by staff_id the orders are expected to swap to
        ' "-1,0".
        ar.drUser("HQ-002")(0)("staff_status") = 0
        ar.drUser("HQ-003")(0)("staff_status") = 1
        Assert.True(ar.bSaveUser(True, "tester", "HQ", Key, ""))
        Assert.Equal("-1,0", Scalar("SELECT GROUP_CONCAT(order_no ORDER BY staff_id) FROM cmp_order"))
    End Sub

    <Fact>
    Public Sub FailedUserSaveLeavesNothingAndIsLogged()
        AddPractitioners()
        Dim ar As New clsAccessRight("en", 0)
        ar.refreshUser(Key)
        ar.drUser("HQ-002")(0)("staff_name_en") = "Lee Siu"
        ' A 101-character name is too long for the column, so the whole save fails and Lee's valid
        ' change at 724 is not kept either.
        ar.drUser("HQ-003")(0)("staff_name_en") = New String("x"c, 101)
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        ' The log is deleted first so that the check at 730 reads only this save's entry.
        File.Delete(sLog)
        Assert.False(ar.bSaveUser(False, "tester", "HQ", Key, ""))
        Assert.Equal("Lee", Scalar("SELECT staff_name_en FROM staff WHERE staff_id = 'HQ-002'"))
        Assert.Contains("Data too long", File.ReadAllText(sLog))
    End Sub

    <Fact>
    Public Sub StaffMaintenance()
        Dim ar As New clsAccessRight("en", 0)
        Dim db As New clsDB
        ' No transaction is begun on db here. The id from sMaxStaffID is HQ-002, after the
        ' administrator's HQ-001.
        Assert.True(ar.InsertStaff(ar.sMaxStaffID("HQ"), "HQ-001", "chan", "pw1", "Chan", "C01", "pet?", "cat", "tester", False, db, Key))
        Assert.Equal("HQ-002", ar.GetMaxStaffID("max_id"))
        ar.refreshUser(Key)
        Assert.Equal("chan", ar.drUser("HQ-002")(0)("staff_login_name"))
        Assert.Equal({"", "chan"}, ar.GetStaff("HQ-001", Key).DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("staff_login_name")))
        ' ChkStaff lists every staff member: the administrator with an empty password, then Chan
        ' with "pw1".
        Assert.Equal({"", "pw1"}, ar.ChkStaff(Key).DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("staff_login_pw")))
        Dim drCU As DataRow = ar.GetStaffCU("HQ-002").DataTable.Rows(0)
        Assert.Equal("tester", drCU("staff_create_by"))

        ' The login, password, name and answer all change, and the create date read at 743 is
        ' passed back unchanged.
        Assert.True(ar.UpdateStaff("HQ-002", "HQ-001", "chan2", "pw2", "Chan Tai", "C01", "pet?", "dog", "tester", drCU("staff_create_date"), "editor", False, db, Key))
        Dim drChan As DataRow = ar.GetUserDetail("HQ-002", "HQ-001", Key).DataTable.Rows(0)
        Assert.Equal({"chan2", "pw2", "Chan Tai", "dog"}, {drChan("staff_login_name"), drChan("staff_login_pw"), drChan("staff_name_en"), drChan("staff_answer")})

        Assert.True(ar.InsertCMPPersonal("HQ-002", "tester", "HQ", db))
        Assert.Equal(25L, Scalar("SELECT COUNT(*) FROM cmp_personal WHERE staff_id = 'HQ-002'"))
        Assert.True(ar.DeleteStaff("HQ-002", db))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM staff WHERE staff_id = 'HQ-002'"))
    End Sub

    <Fact>
    Public Sub FirstStaffIdOfALocation()
        Exec("DELETE FROM staff")
        ' With no staff at all, the first id for KL is expected to be KL-001.
        Assert.Equal("KL-001", New clsAccessRight("en", 0).sMaxStaffID("KL"))
    End Sub
End Class
