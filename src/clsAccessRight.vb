Imports DLL_Connection
Imports DLL_SQL ' clsSQL
Imports DLL_Error_Log ' EL
Imports DLL_Others 'clsOther
Imports System.Windows.Forms

''' <summary>
''' Wraps staff-group, staff and access-right maintenance. Query helpers rebuild the shared db
''' field. The Access Right and User regions load clsDB tables into fields, bind them to list
''' controls and write their pending row changes back inside a transaction. Password-policy helpers
''' read general_setting rows and turn them into localized text or validation results.
''' </summary>
Public Class clsAccessRight
    ''' <summary>
    ''' Shared by the Get* query helpers, which each replace it. GetGroupAuth, GetMaxGrpID,
    ''' GetMaxStaffID, sMaxStaffID and sMaxGrpID run sExReader on whichever instance was assigned
    ''' last.
    ''' </summary>
    Dim db As New clsDB
    Dim EL As New clsErrorLog
    Dim clsOther As New clsOther
    Dim clsSQL As New clsSQL

    ''' <summary>
    ''' Language code appended to column names such as staffGrp_name_ and staff_name_. It also picks
    ''' the message language in the password-rule methods, where only "tc", "sc" and "en" produce
    ''' text.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

    ''' <summary>
    ''' These fields stay Nothing until the matching refresh method loads them. Any member that
    ''' reads one before that throws, and most of those members catch and log the error.
    ''' </summary>
    Private dbGrp As clsDB
    Private dbAR As clsDB
    Private dbUser As clsDB
    Private dbRoom As clsDB
    Private dbBranch As clsDB
    ''' <summary>
    ''' Highest access-right item id that drEmptyAccessRight creates. The loop there is inclusive,
    ''' so the default of 141 yields 142 rows, ids 0 to 141.
    ''' </summary>
    Private iTotalAR As Integer = 141
    ''' <summary>
    ''' Read by bSaveAccessRight and bSaveUser to choose between insert and update paths. Callers
    ''' set it through InsertMode before saving.
    ''' </summary>
    Private bInsertMode As Boolean = False
    Sub New(ByVal msLang As String, ByVal piGuard As Integer)
        Me.msLang = msLang
        Me.miGuard = piGuard
    End Sub

    Public Function GetUserGroup() As clsDB
        db = New clsDB(clsSQL.GetUserGroup())
        Return db
    End Function

    ''' <summary>
    ''' The caller receives the same clsDB that now sits in the db field. A later Get* call replaces
    ''' the field but not the caller's reference.
    ''' </summary>
    Public Function GetStaff(ByVal iGrpID As String, ByVal sEncrypt As String) As clsDB
        db = New clsDB(clsSQL.GetStaff(iGrpID))
        ' Login name and password are decrypted in place in the DataView with sEncrypt, so the
        ' returned rows carry plain text rather than the stored values.
        For i As Integer = 0 To db.DataView.Count - 1
            db.DataView(i).Item("staff_login_name") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_name"), sEncrypt)
            db.DataView(i).Item("staff_login_pw") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_pw"), sEncrypt)
        Next
        Return db
    End Function

    Public Function GetGroup() As clsDB
        db = New clsDB(clsSQL.GetGroup())
        Return db
    End Function

    Public Function GetGrpCU(ByVal iGrpID As String) As clsDB
        db = New clsDB(clsSQL.GetGrpCU(iGrpID))
        Return db
    End Function

    Public Function GetStaffCU(ByVal iStaffID As String) As clsDB
        db = New clsDB(clsSQL.GetStaffCU(iStaffID))
        Return db
    End Function

    Public Function GetGroupAuth(ByVal iGrpID As String, ByVal sCol As String) As String
        ' Runs on the current db field rather than a new clsDB, so the result does not depend on
        ' which query last filled that field's table.
        GetGroupAuth = db.sExReader(clsSQL.GetGroupAuth(iGrpID), sCol)
    End Function

    Public Function GetMaxGrpID(ByVal sCol As String) As String
        GetMaxGrpID = db.sExReader(clsSQL.GetMaxGrpID, sCol)
    End Function

    Public Function GetMaxStaffID(ByVal sCol As String) As String
        GetMaxStaffID = db.sExReader(clsSQL.GetMaxStaffID, sCol)
    End Function

    Public Function InsertGroup(ByVal iMaxGrpID As String, ByVal iGroupName_tc As String, ByVal iGroupName_sc As String, ByVal iGroupName_en As String, ByVal chkCMP As Boolean, ByVal sAcuth As String, ByVal sStaffName As String, _
         ByVal bNoUse As Boolean, ByRef dbSaveGroup As clsDB) As Boolean
        Try
            ' Returns False when bExNonQuery reports failure. Exceptions are logged and also turn
            ' into False, so callers see one failure signal.
            If Not dbSaveGroup.bExNonQuery(clsSQL.InsertGroup(iMaxGrpID, iGroupName_tc, iGroupName_sc, iGroupName_en, chkCMP, sAcuth, sStaffName, bNoUse), True, , "tcma") Then Return False
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    Public Function UpdateGroup(ByVal iGrpID As String, ByVal iGroupName_tc As String, ByVal iGroupName_sc As String, ByVal iGroupName_en As String, ByVal chkCMP As Boolean, ByVal sAcuth As String, ByVal sStaffName As String, _
         ByVal bNoUse As Boolean, ByVal sCreateBy As String, ByVal dtCreate As String, ByRef dbSaveGroup As clsDB) As Boolean
        Try
            If Not dbSaveGroup.bExNonQuery(clsSQL.UpdateGroup(iGrpID, iGroupName_tc, iGroupName_sc, iGroupName_en, chkCMP, sAcuth, sStaffName, bNoUse, sCreateBy, dtCreate), True, , "tcma") Then Return False
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    ''' <summary>
    ''' Seeds 25 per-staff personal settings, each a separate insert tagged with iStaffID and
    ''' psLocationID. The sequence stops at the first failed insert, leaving the earlier inserts
    ''' issued on dbSaveUser. bSaveUser calls this in insert mode inside its open transaction.
    ''' </summary>
    Public Function InsertCMPPersonal(ByVal iStaffID As String, ByVal psCreatBy As String, ByVal psLocationID As String, ByVal dbSaveUser As clsDB) As Boolean
        Try
            ' Mixed integer and string defaults are passed straight to clsSQL.InsertCMPPersonal.
            ' For example, pres_day starts at 3, pres_time at 2, and most display flags at "0".
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "pres_day", psCreatBy, psLocationID, 3), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "pres_time", psCreatBy, psLocationID, 2), True, , "tcma") Then Return False

            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "herb_order", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False

            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "pres_unit", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "print_unit", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "print_combo", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "stock_level", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "print_size", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "print_lang", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "pres_brand", psCreatBy, psLocationID, "草藥"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "pres_default_brand", psCreatBy, psLocationID, "草藥"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "print_remark", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "common_word_case", psCreatBy, psLocationID, "0"), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "check_safe_stock", psCreatBy, psLocationID, 1), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "default_redispense_value", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "default_dict_set", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "separate_prescription", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "show_combo_name", psCreatBy, psLocationID, 1), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "apply_consult", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "apply_pres", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "apply_acup", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "apply_massage", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "apply_image", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "default_redispense", psCreatBy, psLocationID, 0), True, , "tcma") Then Return False
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertCMPPersonal(iStaffID, "item_eng_name", psCreatBy, psLocationID, "lt"), True, , "tcma") Then Return False

            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    Public Function GetUserDetail(ByVal sStaffNum As String, ByVal iGroupNum As String, ByVal sEncrypt As String) As clsDB
        db = New clsDB(clsSQL.GetUserDetail(sStaffNum, iGroupNum))
        For i As Integer = 0 To db.DataView.Count - 1
            db.DataView(i).Item("staff_login_name") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_name"), sEncrypt)
            db.DataView(i).Item("staff_login_pw") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_pw"), sEncrypt)
            ' Question and answer go through ToString before decrypting, so a DBNull becomes an
            ' empty string. Login name and password are passed as stored.
            db.DataView(i).Item("staff_quest") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_quest").ToString(), sEncrypt)
            db.DataView(i).Item("staff_answer") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_answer").ToString(), sEncrypt)
        Next
        Return db
    End Function

    ''' <summary>
    ''' Builds the next staff id from the highest max_id. The suffix after the last hyphen is
    ''' incremented and padded to three digits under the given location prefix. For example, max_id
    ''' "HK-009" with psLocationID "HK" gives "HK-010". An empty result gives "HK-001".
    ''' </summary>
    Public Function sMaxStaffID(ByVal psLocationID As String) As String
        Try
            Dim sMaxID As String = db.sExReader(clsSQL.fetchMaxStaffID, "max_id").ToString.Trim
            If sMaxID = "" Then
                sMaxID = psLocationID & "-" & "001"
            Else
                ' The location prefix always comes from psLocationID, not from the fetched id. A
                ' suffix of 999 becomes "1000", because PadLeft never shortens. A non-numeric
                ' suffix makes CInt throw, and the Catch returns "".
                sMaxID = psLocationID & "-" & Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + 1).PadLeft(3, "0")
            End If


            sMaxStaffID = sMaxID
        Catch ex As Exception : EL.errLog(ex) : Return "" : End Try
    End Function

    ''' <summary>
    ''' Same rule as sMaxStaffID, applied to the group id fetched by fetchMaxGrpID. For example,
    ''' "HK-041" becomes "HK-042".
    ''' </summary>
    Public Function sMaxGrpID(ByVal psLocationID As String) As String
        Try
            Dim sMaxID As String = db.sExReader(clsSQL.fetchMaxGrpID, "max_id").ToString.Trim
            If sMaxID = "" Then
                sMaxID = psLocationID & "-" & "001"
            Else
                sMaxID = psLocationID & "-" & Convert.ToString(CInt(sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)) + 1).PadLeft(3, "0")
            End If

            sMaxGrpID = sMaxID
        Catch ex As Exception : EL.errLog(ex) : Return "" : End Try
    End Function

    ''' <summary>從view控制
    ''' </summary>
    ''' <remarks> </remarks>
    Public Function InsertStaff(ByVal psMaxID As String, _
                                    ByVal iGrpID As String, _
                                    ByVal sLoginName As String, _
                                    ByVal sLoginPW As String, _
                                    ByVal sStaffName As String, _
                                    ByVal sCMPCode As String, _
                                    ByVal sQuestion As String, _
                                    ByVal sAnswer As String, _
                                    ByVal sCreateBy As String, _
                                    ByVal bNoUse As Boolean, _
                                    ByRef dbSaveUser As clsDB, _
                                    ByVal sEncrypt As String) As Boolean
        Try
            ' Login name, password, security question and answer are AES-encrypted with sEncrypt
            ' before the SQL is built. Staff name and CMP code are stored as given. GetUserDetail
            ' reverses this with the same key.
            If Not dbSaveUser.bExNonQuery(clsSQL.InsertStaff(psMaxID, _
                                                            iGrpID, _
                                                             clsOther.AES_Encrypt(sLoginName, sEncrypt), _
                                                             clsOther.AES_Encrypt(sLoginPW, sEncrypt), _
                                                            sStaffName, _
                                                            sCMPCode, _
                                                            clsOther.AES_Encrypt(sQuestion, sEncrypt), _
                                                            clsOther.AES_Encrypt(sAnswer, sEncrypt), _
                                                             bNoUse, _
                                                            sCreateBy), True, , "tcma") Then : Return False
            Else : Return True : End If
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    ''' <summary>從view控制
    ''' </summary>
    ''' <remarks> </remarks>
    Public Function UpdateStaff(ByVal sStaffID As String, _
                                ByVal iGrpID As String, _
                                ByVal sLoginName As String, _
                                   ByVal sLoginPW As String, _
                                   ByVal sStaffName As String, _
                                   ByVal sCMPCode As String, _
                                   ByVal sQuestion As String, _
                                   ByVal sAnswer As String, _
                                   ByVal sCreateBy As String, _
                                      ByVal dtCreateDate As Date, _
                                   ByVal sUpdateBy As String, _
                                   ByVal bNoUse As Boolean, _
                                   ByRef dbSaveUser As clsDB, _
                                   ByVal sEncrypt As String) As Boolean
        Try
            ' Encrypts the same four fields as InsertStaff, so a row read and decrypted by
            ' GetUserDetail can be written back unchanged with the same key.
            If Not dbSaveUser.bExNonQuery(clsSQL.UpdateStaff(sStaffID, _
                                                            iGrpID, _
                                                                clsOther.AES_Encrypt(sLoginName, sEncrypt), _
                                                                clsOther.AES_Encrypt(sLoginPW, sEncrypt), _
                                                            sStaffName, _
                                                            sCMPCode, _
                                                            clsOther.AES_Encrypt(sQuestion, sEncrypt), _
                                                            clsOther.AES_Encrypt(sAnswer, sEncrypt), _
                                                                 bNoUse, _
                                                        sCreateBy, dtCreateDate, sUpdateBy), True, , "tcma") Then : Return False
            Else : Return True : End If
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    Public Function DeleteStaff(ByVal sGrpID As String, ByRef dbDelStaff As clsDB) As Boolean
        Try
            If Not dbDelStaff.bExNonQuery(clsSQL.DeleteStaff(sGrpID), True, , "tcma") Then Return False
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    Public Function DeleteGroup(ByVal sGrpID As String, ByRef dbDelGroup As clsDB) As Boolean
        Try
            ' The group row is deleted before its detail rows. If the second statement fails the
            ' method returns False, but the first statement has already been sent through
            ' dbDelGroup.
            If Not dbDelGroup.bExNonQuery(clsSQL.DeleteGroup(sGrpID), True, , "tcma") Then Return False
            If Not dbDelGroup.bExNonQuery(clsSQL.DeleteGroupDetail(sGrpID), True, , "tcma") Then Return False
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function
    ''' <summary>"for update and delete check staff ie.test"
    ''' </summary>
    Public Function ChkStaff(ByVal sEncrypt As String) As clsDB
        ' Same in-place decryption of login name and password as GetStaff, applied to the ChkStaff
        ' result set.
        db = New clsDB(clsSQL.ChkStaff)
        For i As Integer = 0 To db.DataView.Count - 1
            db.DataView(i).Item("staff_login_name") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_name"), sEncrypt)
            db.DataView(i).Item("staff_login_pw") = clsOther.AES_Decrypt(db.DataView(i).Item("staff_login_pw"), sEncrypt)
        Next
        Return db
    End Function

#Region "Property"
    Public Property TotalAR() As Integer
        Get
            Return iTotalAR
        End Get
        Set(ByVal value As Integer)
            iTotalAR = value
        End Set
    End Property

    ''' <summary>
    ''' Built fresh from dbRoom on every read, so RefreshRoomList must run first. The setter
    ''' discards the assigned list.
    ''' </summary>
    Public Property Rooms() As List(Of Room)
        Get
            Dim room As Room
            Dim roomList As New List(Of Room)
            For Each row As DataRow In dbRoom.DataTable.Rows
                room = New Room(row("room_id").ToString(), row("room_name").ToString())
                roomList.Add(room)
            Next
            Return roomList
        End Get
        Set(ByVal value As List(Of Room))

        End Set
    End Property

    ''' <summary>
    ''' Converts id with Convert.ToInt32, so a non-numeric id throws on read. RefreshBranchList must
    ''' have loaded dbBranch, and the setter discards its value.
    ''' </summary>
    Public Property Branchs() As List(Of Branch)
        Get
            Dim branch As Branch
            Dim branchList As New List(Of Branch)
            For Each row As DataRow In dbBranch.DataTable.Rows
                branch = New Branch(Convert.ToInt32(row("id")), row("name").ToString())
                branchList.Add(branch)
            Next
            Return branchList
        End Get
        Set(ByVal value As List(Of Branch))

        End Set
    End Property

    Public Property InsertMode() As Boolean
        Get
            Return bInsertMode
        End Get
        Set(ByVal value As Boolean)
            bInsertMode = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the table that drRefreshAccessRight reads from and bSaveAccessRight scans for
    ''' changes. Replacing it changes what the next save writes.
    ''' </summary>
    Property dtAR() As DataTable
        Get
            Return dbAR.DataTable
        End Get
        Set(ByVal value As DataTable)
            dbAR.DataTable = value
        End Set
    End Property

    Property dtUser() As DataTable
        Get
            Return dbUser.DataTable
        End Get
        Set(ByVal value As DataTable)
            dbUser.DataTable = value
        End Set
    End Property

#End Region

#Region "Access Right"
    ''' <summary>
    ''' Loads groups and access rights together, so dbGrp and dbAR always come from the same
    ''' refresh. Both must exist before bSaveAccessRight, bGroupHasChange or fillGroupInfo run.
    ''' </summary>
    Public Sub refreshGroupList(ByVal plsb As ListBox)
        Try

            dbGrp = New clsDB(clsSQL.fetchStaffGroup())
            dbAR = New clsDB(clsSQL.fetchAccessRight())


            ' Clearing DataSource before changing the members means the list binds once, with both
            ' DisplayMember and ValueMember already naming columns of the new view.
            plsb.DataSource = Nothing
            plsb.DisplayMember = "staffGrp_name_" & msLang
            plsb.ValueMember = "staffGrp_id"
            plsb.DataSource = dbGrp.DataView
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    Public Function bIsGrpNameValid(ByVal psLang As String, ByVal psStaffGrpName As String, ByVal psStaffGrpId As String) As Boolean
        Try
            ' Doubling single quotes keeps names such as O'Neil valid in the Select expression:
            ' 'O''Neil'. The group being edited is excluded by id, so saving a group under its own
            ' name is allowed.
            If dbGrp.DataTable.Select("staffGrp_name_" & psLang & " = '" & psStaffGrpName.Replace("'", "''") & "' AND staffGrp_id <> '" & psStaffGrpId & "'").Length > 0 Then Return False
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    Public Function bGroupHasChange() As Boolean
        ' Uses Or, so both HasChanges calls run. Both dbGrp and dbAR must be loaded.
        bGroupHasChange = dbGrp.DataSet.HasChanges() Or dbAR.DataSet.HasChanges()
    End Function

    Public Function drRefreshAccessRight(ByVal psStaffGrpID As String) As DataRow()
        Try
            ' Returns live rows of dbAR. Edits made to them mark the rows Modified, and
            ' bSaveAccessRight later picks them up through GetChanges.
            Return dbAR.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")
        Catch ex As Exception : EL.errLog(ex) : Return Nothing : End Try
    End Function

    Public Function drEmptyAccessRight() As DataRow()
        Try
            Dim dt As DataTable
            Dim dr As DataRow

            ' The rows go into a clone, so they are not part of dbAR and record no pending changes
            ' there. Each row gets an item id and status 0, and all other columns stay empty.
            dt = dbAR.DataTable.Clone
            For i As Integer = 0 To iTotalAR
                dr = dt.NewRow
                dr.Item("accessRight_item_id") = i
                dr.Item("accessRight_status") = 0
                dt.Rows.Add(dr)
            Next
            Return dt.Select
        Catch ex As Exception : EL.errLog(ex) : Return Nothing : End Try
    End Function

    ''' <summary>
    ''' Fills the editor from the cached dbGrp rows without querying again. An unknown id leaves the
    ''' controls unchanged.
    ''' </summary>
    Public Sub fillGroupInfo(ByVal psStaffGrpID As String, ByVal ptxt As TextBox, ByVal ptxteng As TextBox, ByVal pchk As CheckBox)
        Try
            If dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'").Length > 0 Then
                ' Any language other than "sc" shows the traditional-Chinese name, including "en",
                ' because the English name goes to ptxteng.
                ptxt.Text = dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")(0)("staffGrp_name_" & IIf(msLang = "sc", "sc", "tc")).ToString.Trim
                ptxteng.Text = dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")(0)("staffGrp_name_en").ToString.Trim
                ' The checkbox is inverted: staffGrp_status 0 checks it and any non-zero status
                ' clears it.
                pchk.Checked = IIf(Convert.ToBoolean(CInt(dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")(0)("staffGrp_status"))), False, True)
            End If
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    ''' <summary>
    ''' Writes the group row and then every pending access-right change on dbGrp's transaction. Only
    ''' a successful bCommitTransaction yields True. The Finally disposes dbGrp on every path, so
    ''' refreshGroupList must run before the group cache is used again.
    ''' </summary>
    Public Function bSaveAccessRight(ByVal psStaffGrpID As String, _
                                     ByVal psStaffGrp_tc As String, _
                                     ByVal psStaffGrp_sc As String, _
                                     ByVal psStaffGrp_en As String, _
                                     ByVal pbStaffGrpCMP As Boolean, _
        ByVal pbStaffGrpStatus As Boolean, _
        ByVal psStaff As String, _
        ByVal psLocationID As String) As Boolean

        Try
            dbGrp.beginTransaction(True)

            If bInsertMode Then
                ' In insert mode the new id is derived from ids already cached in dbGrp for this
                ' location. An empty id means generation failed, and the method returns before any
                ' SQL runs.
                psStaffGrpID = sGenerateID("staffGrp_id", dbGrp.DataTable, psLocationID)
                If psStaffGrpID = "" Then Return False

                If Not dbGrp.bExNonQuery(clsSQL.insertStaffGroup(psStaffGrpID, _
                                                           psStaffGrp_tc, _
                                                              psStaffGrp_sc, _
                                                           psStaffGrp_en, _
                                                           pbStaffGrpCMP, _
                                                           pbStaffGrpStatus, _
                                                           psStaff), True, , "tcma") Then Return False

            Else
                If Not dbGrp.bExNonQuery(clsSQL.updateStaffGroup(psStaffGrpID, _
                                                                 psStaffGrp_tc, _
                                                                 psStaffGrp_sc, _
                                                                 psStaffGrp_en, _
                                                                 pbStaffGrpCMP, _
                                                                 pbStaffGrpStatus, _
                                                                 psStaff), True, , "tcma") Then Return False
            End If

            ' IIf evaluates both branches, so GetChanges runs twice. An empty DataTable stands in
            ' when nothing changed, which lets the loop below run zero times.
            Dim dtChanged As DataTable = IIf(dbAR.DataTable.GetChanges() Is Nothing, New DataTable, dbAR.DataTable.GetChanges())

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                ' Added rows are inserted under psStaffGrpID, which for a new group is the id
                ' generated above. Modified rows are updated by their own data. Deleted and
                ' unchanged rows produce no SQL.
                If dtChanged.Rows(i).RowState = DataRowState.Added Then
                    If Not dbGrp.bExNonQuery(clsSQL.insertAccessRight(dtChanged.Rows(i), psStaffGrpID, psStaff), True, , "tcma") Then Return False

                Else
                    If dtChanged.Rows(i).RowState = DataRowState.Modified Then
                        If Not dbGrp.bExNonQuery(clsSQL.updateAccessRight(dtChanged.Rows(i), psStaff), True, , "tcma") Then Return False
                    End If
                End If
            Next
            dtChanged = Nothing

            ' The commit result becomes the return value. Early Return False paths skip the commit
            ' and leave the transaction to dbGrp.Dispose in the Finally.
            bSaveAccessRight = dbGrp.bCommitTransaction(True)
        Catch ex As Exception : EL.errLog(ex) : Return False
        Finally
            dbGrp.Dispose()
        End Try
    End Function

#End Region

#Region "User"
    ''' <summary>
    ''' Shows staff grouped under header rows taken from dbGrp, so the group list must be loaded
    ''' first. The list binds to a copy, and edits to staff data go through dtUser and drUser.
    ''' </summary>
    Public Sub refreshUserList(ByVal plsb As ListBox, ByVal psEncryptKey As String)
        Dim dr As DataRow
        Dim drGroup() As DataRow
        Dim sGroupID As String = ""

        Try
            dbUser = New clsDB(clsSQL.fetchStaff(psEncryptKey))

            Dim dt As DataTable = dbUser.DataTable.Clone

            With dbUser.DataTable
                For i As Integer = 0 To .Rows.Count - 1
                    ' A header is added whenever staffGrp_id differs from the previous row's. With
                    ' rows ordered G1, G1, G2 this gives the header for G1, the two staff, then
                    ' the header for G2. A group whose rows are not adjacent gets a header for
                    ' each run.
                    If .Rows(i).Item("staffGrp_id").ToString.Trim <> sGroupID Then
                        sGroupID = .Rows(i).Item("staffGrp_id").ToString.Trim
                        drGroup = dbGrp.DataTable.Select("staffGrp_id = '" & .Rows(i).Item("staffGrp_id").ToString.Trim & "'")
                        If drGroup.Length > 0 Then
                            dr = dt.NewRow
                            dr.Item("staff_name_tc") = "=====" & drGroup(0)("staffGrp_name_tc").ToString.Trim & "====="
                            dr.Item("staff_name_sc") = "=====" & drGroup(0)("staffGrp_name_sc").ToString.Trim & "====="
                            dr.Item("staff_name_en") = "=====" & drGroup(0)("staffGrp_name_en").ToString.Trim & "====="
                            ' Header rows use staff_id "0", so callers can tell a selected header
                            ' from a real staff member by its value.
                            dr.Item("staff_id") = "0"
                            dt.Rows.Add(dr)
                        End If
                    End If

                    ' Adding the ItemArray copies the values into dt. Nothing done in the list
                    ' touches dbUser.
                    dt.Rows.Add(.Rows(i).ItemArray)
                Next
            End With

            plsb.DataSource = Nothing
            plsb.DisplayMember = "staff_name_" & msLang
            plsb.ValueMember = "staff_id"
            plsb.DataSource = dt.DefaultView

        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    Public Sub refreshUser(ByVal psEncryptKey As String)
        Try
            dbUser = New clsDB(clsSQL.fetchStaff(psEncryptKey))
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    Public Sub RefreshRoomList()
        Try
            dbRoom = New clsDB(clsSQL.fetchRoom)
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub
    Public Sub RefreshBranchList()
        Try
            ' Unlike the other loaders, this passes literal SQL instead of a clsSQL builder.
            dbBranch = New clsDB("Select * From Branch_info")
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    Public Sub refreshGroupComboBox(ByVal pcmb As ComboBox)
        Try
            pcmb.DataSource = Nothing
            pcmb.DisplayMember = "staffGrp_name_" & msLang
            pcmb.ValueMember = "staffGrp_id"
            pcmb.DataSource = dbGrp.DataView
        Catch ex As Exception : EL.errLog(ex) : End Try
    End Sub

    ''' <summary>
    ''' Reloads dbGrp from the database on every call, replacing the cached groups and discarding
    ''' any unsaved edits in them. It returns "" when the id is not found or loading fails.
    ''' </summary>
    Public Function sGroupName(ByVal psStaffGrpID As String) As String
        Try
            dbGrp = New clsDB(clsSQL.fetchStaffGroup)
            If dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'").Length > 0 Then Return dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")(0)("staffGrp_name_" & msLang).ToString.Trim

            Return ""
        Catch ex As Exception : EL.errLog(ex) : Return "" : End Try
    End Function

    Public Function bUserHasChange() As Boolean
        bUserHasChange = dbUser.DataSet.HasChanges()
    End Function

    Public Function drUser(ByVal psStaffID As String) As DataRow()
        Try
            Return dbUser.DataTable.Select("staff_id = '" & psStaffID & "'")
        Catch ex As Exception : EL.errLog(ex) : Return Nothing : End Try
    End Function

    Public Function bUserCMP(ByVal psStaffGrpID As String) As Boolean
        Try
            ' staffGrp_cmp goes through CInt before Convert.ToBoolean, so any non-zero value
            ' counts as True.
            If dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'").Length > 0 Then Return Convert.ToBoolean(CInt(dbGrp.DataTable.Select("staffGrp_id = '" & psStaffGrpID & "'")(0)("staffGrp_cmp")))
            Return False
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    ''' <summary>
    ''' Walks the changed rows of dbUser inside one transaction: added rows get new ids and are
    ''' inserted, and modified rows are updated. CMP order, password and personal-setting statements
    ''' follow from pbCMP, staff_status and InsertMode. Dispose in the Finally runs on every path,
    ''' so refreshUser must reload dbUser before the next use.
    ''' </summary>
    Public Function bSaveUser(ByVal pbCMP As Boolean, _
                            ByVal psStaff As String, _
                            ByVal psLocationID As String, _
                            ByVal psEncryptKey As String, _
                            ByVal psCurrPW As String) As Boolean
        Dim sStaffID As String = ""
        Try
            dbUser.beginTransaction(True)

            Dim dtChanged As DataTable = IIf(dbUser.DataTable.GetChanges() Is Nothing, New DataTable, dbUser.DataTable.GetChanges())

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                If dtChanged.Rows(i).RowState = DataRowState.Added Then
                    ' Each added row gets an id computed from dbUser.DataTable for this location.
                    ' sStaffID keeps the id of the last row processed, which the insert-mode block
                    ' after the loop uses.
                    sStaffID = sGenerateID("staff_id", dbUser.DataTable, psLocationID)
                    If sStaffID = "" Then Return False
                    If Not dbUser.bExNonQuery(clsSQL.InsertStaff(dtChanged.Rows(i), sStaffID, psStaff, psEncryptKey), True, , "tcma") Then Return False

                    ' When pbCMP is set, the CMP order insert is tried once more if the first
                    ' attempt returns False. The save aborts only if both attempts fail.
                    If pbCMP Then If Not dbUser.bExNonQuery(clsSQL.insertCmpOrder(sStaffID, 0, psLocationID, psStaff), True, , "tcma") Then If Not dbUser.bExNonQuery(clsSQL.insertCmpOrder(sStaffID, 0, psLocationID, psStaff), True, , "tcma") Then Return False
                Else
                    If dtChanged.Rows(i).RowState = DataRowState.Modified Then
                        sStaffID = dtChanged.Rows(i).Item("staff_id").ToString.Trim
                        If Not dbUser.bExNonQuery(clsSQL.UpdateStaff(dtChanged.Rows(i), psStaff, psEncryptKey), True, , "tcma") Then Return False

                        If pbCMP Then
                            Dim iStatus As Integer = 0
                            With dtChanged.DefaultView
                                .RowStateFilter = DataViewRowState.OriginalRows
                                If dtChanged.Rows.Count > 0 Then
                                    ' Reads staff_status as it was when loaded, through
                                    ' DataRowVersion.Original, so it can be compared with the
                                    ' edited value below.
                                    iStatus = dtChanged.Rows(i).Item("staff_status", DataRowVersion.Original)
                                Else
                                    Return False
                                End If
                            End With
                            ' Only real status changes touch the CMP order. For example, original
                            ' 1 and current 0 sends updateCmpOrder with -1, while original 0 and
                            ' current 1 sends it with 0. An unchanged status sends nothing.
                            If iStatus = 1 Then
                                If dtChanged.Rows(i).Item("staff_status") = 0 Then If Not dbUser.bExNonQuery(clsSQL.updateCmpOrder(sStaffID, -1, psLocationID, psStaff), True, , "tcma") Then Return False

                            ElseIf iStatus = 0 Then
                                If dtChanged.Rows(i).Item("staff_status") = 1 Then If Not dbUser.bExNonQuery(clsSQL.updateCmpOrder(sStaffID, 0, psLocationID, psStaff), True, , "tcma") Then Return False
                            End If

                        Else
                            ' For a non-CMP save, every modified staff row has its CMP order set
                            ' to -1, whatever its status.
                            If Not dbUser.bExNonQuery(clsSQL.updateCmpOrder(sStaffID, -1, psLocationID, psStaff), True, , "tcma") Then Return False
                        End If

                        ' The password statement runs only when the row's staff_login_pw differs
                        ' from psCurrPW. If both are "abc" no updatePSW is sent; changing the row
                        ' to "abd" sends one.
                        If Not psCurrPW.Equals(dtChanged.Rows(i).Item("staff_login_pw").ToString) Then
                            If Not dbUser.bExNonQuery(clsSQL.updatePSW(dtChanged.Rows(i), psStaff, psEncryptKey), True, , "tcma") Then Return False
                        End If
                    End If
                End If
            Next
            dtChanged = Nothing

            ' In insert mode, personal settings are seeded, plus a CMP schedule when pbCMP is set.
            ' Both use sStaffID, the id generated for the last added row, and run on dbUser's open
            ' transaction before the commit.
            If bInsertMode Then
                If Not InsertCMPPersonal(sStaffID, psStaff, psLocationID, dbUser) Then Return False
                If pbCMP Then If Not dbUser.bExNonQuery(clsSQL.insertCMPSchedule(sStaffID, psStaff), True, , "tcma") Then Return False
            End If

            Return dbUser.bCommitTransaction(True)
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        Finally
            dbUser.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists the enabled password rules as localized lines, each preceded by vbCrLf, so a non-empty
    ''' result starts with a line break. The query runs before the Try, so a failure there reaches
    ''' the caller rather than the error log.
    ''' </summary>
    Public Function sGetRegExpRule() As String
        sGetRegExpRule = ""
        Dim dt As DataTable = New clsDB("select * from tcma.general_setting where genSet_name in ('set_upper', 'set_lower', 'set_num', 'set_special', 'set_len', 'set_len_val')").DataTable
        Try
            For Each row As DataRow In dt.Rows

                ' A value of "0" disables that rule. The set_len row itself has no case below and
                ' only gates set_len_val.
                If row("genSet_val").ToString = "0" Then Continue For

                Select Case row("genSet_name").ToString
                    Case "set_upper"
                        Select Case msLang
                            Case "tc"
                                sGetRegExpRule += vbCrLf + "大寫字母"
                            Case "sc"
                                sGetRegExpRule += vbCrLf + "大写字母"
                            Case "en"
                                sGetRegExpRule += vbCrLf + "Uppercase letter"
                        End Select

                    Case "set_lower"
                        Select Case msLang
                            Case "tc"
                                sGetRegExpRule += vbCrLf + "小寫字母"
                            Case "sc"
                                sGetRegExpRule += vbCrLf + "小写字母"
                            Case "en"
                                sGetRegExpRule += vbCrLf + "Lowercase letter"
                        End Select

                    Case "set_num"
                        Select Case msLang
                            Case "tc"
                                sGetRegExpRule += vbCrLf + "數字"
                            Case "sc"
                                sGetRegExpRule += vbCrLf + "数字"
                            Case "en"
                                sGetRegExpRule += vbCrLf + "Number"
                        End Select

                    Case "set_special"
                        Select Case msLang
                            Case "tc"
                                sGetRegExpRule += vbCrLf + "符號 (~!@#$%^&*()_+=-`?<>,.{}|)"
                            Case "sc"
                                sGetRegExpRule += vbCrLf + "符号 (~!@#$%^&*()_+=-`?<>,.{}|)"
                            Case "en"
                                sGetRegExpRule += vbCrLf + "Symbol (~!@#$%^&*()_+=-`?<>,.{}|)"
                        End Select

                    Case "set_len_val"
                        ' The length line appears only when the set_len row holds "1". For
                        ' example, set_len 1 with set_len_val 8 adds "At least 8 characters" in
                        ' English. A missing set_len row makes the index throw, and the Catch
                        ' returns the lines built so far.
                        If dt.Select("genSet_name = 'set_len'")(0)("genSet_val").ToString.Equals("1") Then
                            Select Case msLang
                                Case "tc"
                                    sGetRegExpRule += vbCrLf & "至少" & row("genSet_val").ToString & "個字元"
                                Case "sc"
                                    sGetRegExpRule += vbCrLf & "至少" & row("genSet_val").ToString & "个字符"
                                Case "en"
                                    sGetRegExpRule += vbCrLf & "At least " & row("genSet_val").ToString & " characters"
                            End Select
                        End If
                End Select

            Next

            Return sGetRegExpRule
        Catch ex As Exception : EL.errLog(ex) : Return sGetRegExpRule : End Try
    End Function


    ''' <summary>
    ''' Checks pw against each enabled rule from general_setting and appends a localized line to
    ''' warning for each rule that fails. It returns True only when warning is empty at the end, so
    ''' callers should pass an empty string. Any text already there forces False.
    ''' </summary>
    Public Function sGetRegExp(ByVal pw As String, ByRef warning As String) As Boolean
        Dim dt As DataTable = New clsDB("select * from tcma.general_setting where genSet_name in ('set_upper', 'set_lower', 'set_num', 'set_special', 'set_len', 'set_len_val')").DataTable
        Dim sRegExp As String = ""
        Try
            For Each row As DataRow In dt.Rows

                If row("genSet_val").ToString = "0" Then Continue For

                Select Case row("genSet_name").ToString
                    Case "set_upper"
                        ' The lookahead pattern matches when at least one uppercase letter appears
                        ' anywhere. pw is trimmed first, so surrounding spaces never count toward
                        ' any rule.
                        sRegExp = "^.*(?=.*[A-Z]).*$"
                        If Not System.Text.RegularExpressions.Regex.IsMatch(pw.Trim(), sRegExp) Then
                            Select Case msLang
                                Case "tc"
                                    warning += vbCrLf + "大寫字母"
                                Case "sc"
                                    warning += vbCrLf + "大写字母"
                                Case "en"
                                    warning += vbCrLf + "Uppercase letter"
                            End Select
                        End If
                    Case "set_lower"
                        sRegExp = "^.*(?=.*[a-z]).*$"
                        If Not System.Text.RegularExpressions.Regex.IsMatch(pw.Trim(), sRegExp) Then
                            Select Case msLang
                                Case "tc"
                                    warning += vbCrLf + "小寫字母"
                                Case "sc"
                                    warning += vbCrLf + "小写字母"
                                Case "en"
                                    warning += vbCrLf + "Lowercase letter"
                            End Select
                        End If

                    Case "set_num"
                        sRegExp = "^.*(?=.*\d).*$"
                        If Not System.Text.RegularExpressions.Regex.IsMatch(pw.Trim(), sRegExp) Then
                            Select Case msLang
                                Case "tc"
                                    warning += vbCrLf + "數字"
                                Case "sc"
                                    warning += vbCrLf + "数字"
                                Case "en"
                                    warning += vbCrLf + "Number"
                            End Select
                        End If

                    Case "set_special"
                        ' The hyphen is escaped inside the class so it is matched literally and
                        ' not read as a range. This keeps the accepted symbols identical to those
                        ' listed in the message.
                        sRegExp = "^.*(?=.*[~!@#$%^&*()_+=\-`?<>,.{}|]).*$"
                        If Not System.Text.RegularExpressions.Regex.IsMatch(pw.Trim(), sRegExp) Then
                            Select Case msLang
                                Case "tc"
                                    warning += vbCrLf + "符號 (~!@#$%^&*()_+=-`?<>,.{}|)"
                                Case "sc"
                                    warning += vbCrLf + "符号 (~!@#$%^&*()_+=-`?<>,.{}|)"
                                Case "en"
                                    warning += vbCrLf + "Symbol (~!@#$%^&*()_+=-`?<>,.{}|)"
                            End Select
                        End If
                    ' Matched only so the set_len row falls through without any check. The length
                    ' test is driven by set_len_val.
                    Case "set_len"

                    Case "set_len_val"
                        If dt.Select("genSet_name = 'set_len'")(0)("genSet_val").ToString.Equals("1") Then
                            ' set_len_val is inserted into a quantifier. A value of 8 builds
                            ' "^.*(?=.{8,}).*$", so "abc12345" passes and "abc1234" adds the
                            ' length warning. A non-numeric value makes the pattern invalid, and
                            ' the Catch returns False.
                            sRegExp = "^.*(?=.{" & row("genSet_val").ToString & ",}).*$"
                            If Not System.Text.RegularExpressions.Regex.IsMatch(pw.Trim(), sRegExp) Then
                                Select Case msLang
                                    Case "tc"
                                        warning += vbCrLf & "至少" & row("genSet_val").ToString & "個字元"
                                    Case "sc"
                                        warning += vbCrLf & "至少" & row("genSet_val").ToString & "个字符"
                                    Case "en"
                                        warning += vbCrLf & "At least " & row("genSet_val").ToString & " characters"
                                End Select
                            End If
                        End If
                End Select

            Next

            If warning.Length > 0 Then Return False

            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try

    End Function

#Region "function"
    ''' <summary>
    ''' Returns the next id for psLocationID from ids already cached in pdt. With no matching rows
    ''' it returns "HK-001" for location "HK"; otherwise the highest id is incremented, for example
    ''' "HK-007" to "HK-008". An exception is logged and returns "".
    ''' </summary>
    Private Function sGenerateID(ByVal psColName As String, ByVal pdt As DataTable, ByVal psLocationID As String) As String
        Dim sMaxID As String = ""
        Try
            With pdt.DefaultView

                ' Only staff_id and staffGrp_id get a location filter. Any other column name is
                ' searched across all rows.
                If psColName = "staff_id" Then .RowFilter = "staff_id LIKE '" & psLocationID & "-%'"
                If psColName = "staffGrp_id" Then .RowFilter = "staffGrp_id LIKE '" & psLocationID & "-%'"
                If (.Count = 0) Then Return psLocationID & "-001"


                ' The sort is by string, so picking the highest id relies on suffixes having the
                ' same padded width. After the pick, the row filter is cleared but the sort stays
                ' on pdt's DefaultView.
                .Sort = psColName & " DESC"
                sMaxID = .Item(0).Item(psColName).ToString.Trim
                .RowFilter = ""
            End With

            Dim numString As String = sMaxID.Substring(sMaxID.LastIndexOf("-") + 1)
            Dim num As Integer
            If Int32.TryParse(numString, num) Then
                Return psLocationID & "-" & Convert.ToString(num + 1).PadLeft(3, "0")
            Else
                ' A non-numeric suffix is kept and a new counter is appended. For example, highest
                ' id "HK-A" gives "HK-A-001".
                Return psLocationID & "-" & numString & "-" & Convert.ToString(1).PadLeft(3, "0")
            End If
        Catch ex As Exception : EL.errLog(ex) : Return "" : End Try
    End Function
#End Region

End Class
