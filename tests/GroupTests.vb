Imports DLL_Access_Right
Imports DLL_Connection

''' <summary>
''' Every test class in the "db" collection runs one test at a time. DbTest's constructor reloads
''' tcma.sql before each test, and DbFixture reloads it once more after the last test.
''' </summary>
<Collection("db")>
Public Class GroupTests
    Inherits DbTest

    <Fact>
    Public Sub AccessRightScreen()
        ' The status of 0 given to HQ-002 here is what makes the check box expected to be checked
        ' at 502.
        Exec("INSERT INTO staffGroup (staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, staffGrp_status) VALUES ('HQ-002', '護士', '护士', 'Nurse', 0)")
        ' There are three rights across two groups. At 506 dtAR is expected to hold all three,
        ' while drRefreshAccessRight returns only HQ-002's two, items 0 and 5.
        Exec("INSERT INTO accessRight (staffGrp_id, accessRight_item_id, accessRight_status) VALUES ('HQ-001', 0, 1), ('HQ-002', 0, 1), ('HQ-002', 5, 0)")
        Dim ar As New clsAccessRight("sc", 0)
        Dim lsb As ListBox = OnForm(New ListBox)
        ar.refreshGroupList(lsb)
        Assert.Equal({"系统管理员", "护士"}, Texts(lsb))

        Dim txt As New TextBox, txtEng As New TextBox, chk As New CheckBox
        ar.fillGroupInfo("HQ-002", txt, txtEng, chk)
        Assert.Equal({"护士", "Nurse"}, {txt.Text, txtEng.Text})
        Assert.True(chk.Checked)

        Dim drRights As DataRow() = ar.drRefreshAccessRight("HQ-002")
        Assert.Equal({0, 5}, drRights.Select(Function(r) CInt(r("accessRight_item_id"))))
        Assert.Equal(3, ar.dtAR.Rows.Count)
        ' With TotalAR = 9, ten blank rows are expected, each with status 0.
        ar.TotalAR = 9
        Dim drEmpty As DataRow() = ar.drEmptyAccessRight()
        Assert.Equal(10, drEmpty.Length)
        Assert.All(drEmpty, Sub(r) Assert.Equal(0, r("accessRight_status")))

        ' "Nurse" in English already belongs to HQ-002, so it is rejected for HQ-001 but accepted
        ' when HQ-002 is checked against itself.
        Assert.False(ar.bIsGrpNameValid("en", "Nurse", "HQ-001"))
        Assert.True(ar.bIsGrpNameValid("en", "Nurse", "HQ-002"))

        Assert.False(ar.bGroupHasChange())
        ' Changing one fetched right's status is expected to make bGroupHasChange report a change.
        drRights(1)("accessRight_status") = 1
        Assert.True(ar.bGroupHasChange())
    End Sub

    <Fact>
    Public Sub SaveGroupWithRights()
        Dim ar As New clsAccessRight("en", 0)
        ar.refreshGroupList(OnForm(New ListBox))
        ' TotalAR = 2 gives three blank rights. Setting the second one to 1 is why "0,1,0" is
        ' expected. The new group takes HQ-002, after HQ-001.
        ar.TotalAR = 2
        ar.InsertMode = True
        For Each r As DataRow In ar.drEmptyAccessRight()
            ar.dtAR.Rows.Add(r.ItemArray)
        Next
        ar.dtAR.Rows(1)("accessRight_status") = 1
        Assert.True(ar.bSaveAccessRight("", "藥劑師", "药剂师", "Dispenser", True, True, "tester", "HQ"))
        Assert.Equal("Dispenser", Scalar("SELECT staffGrp_name_en FROM staffGroup WHERE staffGrp_id = 'HQ-002'"))
        Assert.Equal("0,1,0", Scalar("SELECT GROUP_CONCAT(accessRight_status ORDER BY accessRight_item_id) FROM accessRight WHERE staffGrp_id = 'HQ-002'"))

        ar.InsertMode = False
        ar.refreshGroupList(OnForm(New ListBox))
        ' In edit mode, setting item 0 to 1 turns the stored statuses from "0,1,0" into "1,1,0".
        ar.drRefreshAccessRight("HQ-002")(0)("accessRight_status") = 1
        Assert.True(ar.bSaveAccessRight("HQ-002", "藥劑師", "药剂师", "Pharmacist", True, True, "tester", "HQ"))
        Assert.Equal("Pharmacist", Scalar("SELECT staffGrp_name_en FROM staffGroup WHERE staffGrp_id = 'HQ-002'"))
        Assert.Equal("1,1,0", Scalar("SELECT GROUP_CONCAT(accessRight_status ORDER BY accessRight_item_id) FROM accessRight WHERE staffGrp_id = 'HQ-002'"))
    End Sub

    <Fact>
    Public Sub GroupMaintenance()
        Dim ar As New clsAccessRight("en", 0)
        Dim db As New clsDB
        db.beginTransaction(True)
        ' Each change runs in db's transaction and is committed, with the connection closed,
        ' before the reads that follow.
        Assert.True(ar.InsertGroup(ar.sMaxGrpID("HQ"), "醫師", "医师", "Doctor", True, "1,2", "tester", False, db))
        Assert.True(db.bCommitTransaction(True))
        Assert.Equal("HQ-002", ar.GetMaxGrpID("max_id"))
        Assert.Equal("1,2", ar.GetGroupAuth("HQ-002", "staffGrp_auth"))
        Dim drCU As DataRow = ar.GetGrpCU("HQ-002").DataTable.Rows(0)
        Assert.Equal("tester", drCU("staffGrp_create_by"))

        db = New clsDB
        db.beginTransaction(True)
        Assert.True(ar.UpdateGroup("HQ-002", "醫師", "医师", "Physician", True, "1", "editor", True, "tester", drCU("staffGrp_create_date").ToString, db))
        Assert.True(db.bCommitTransaction(True))
        ' The group updated with pbNoUse = True still appears in GetGroup, but only one in-use
        ' group remains in GetUserGroup.
        Assert.Equal({"Administrator", "Physician"}, ar.GetGroup().DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("staffGrp_name_en")))
        Assert.Equal(1, ar.GetUserGroup().DataTable.Rows.Count)

        Exec("INSERT INTO accessRight (staffGrp_id, accessRight_item_id, accessRight_status) VALUES ('HQ-002', 0, 1)")
        db = New clsDB
        db.beginTransaction(True)
        Assert.True(ar.DeleteGroup("HQ-002", db))
        Assert.True(db.bCommitTransaction(True))
        ' The sum is 0 only if both the group and every accessRight row are gone, the right added
        ' at 561 included.
        Assert.Equal(0L, Scalar("SELECT (SELECT COUNT(*) FROM staffGroup WHERE staffGrp_id = 'HQ-002') + (SELECT COUNT(*) FROM accessRight)"))
    End Sub

    <Fact>
    Public Sub NewGroupIdStartsAtOnePerLocation()
        Dim ar As New clsAccessRight("en", 0)
        ar.refreshGroupList(OnForm(New ListBox))
        ar.InsertMode = True
        ' The first group saved for location KL is expected to be numbered KL-001.
        Assert.True(ar.bSaveAccessRight("", "九龍", "九龙", "Kowloon", False, True, "tester", "KL"))
        Assert.Equal("KL-001", Scalar("SELECT staffGrp_id FROM staffGroup WHERE staffGrp_name_en = 'Kowloon'"))
    End Sub

    <Fact>
    Public Sub FailedGroupSaveLeavesNothingAndFreesTheGroup()
        Dim ar As New clsAccessRight("en", 0)
        ar.refreshGroupList(OnForm(New ListBox))
        ar.InsertMode = True
        ' A row with no values in dtAR is expected to make the save return False with no group
        ' written.
        ar.dtAR.Rows.Add(ar.dtAR.NewRow())
        Assert.False(ar.bSaveAccessRight("", "甲", "甲", "Broken", False, True, "tester", "HQ"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM staffGroup WHERE staffGrp_id = 'HQ-002'"))

        ar.refreshGroupList(OnForm(New ListBox))
        ' The next save still gets HQ-002, so the failed attempt used up no id.
        Assert.True(ar.bSaveAccessRight("", "乙", "乙", "Fixed", False, True, "tester", "HQ"))
        Assert.Equal("Fixed", Scalar("SELECT staffGrp_name_en FROM staffGroup WHERE staffGrp_id = 'HQ-002'"))
    End Sub
End Class
