Imports MySqlConnector

''' <summary>The SQL of clsAccessRight's calls, on the tables of db/tcma.sql; every value is a parameter.
''' Login name, password, question and answer are stored as TO_BASE64(AES_ENCRYPT(text, key)).</summary>
Public Class clsSQL
#Region "Group"
    ''' <summary>
    ''' Only rows with staffGrp_status = 1 come back, and the insert and update commands below write
    ''' 1 only for a group in use, so a group saved with pbNoUse = True drops out of this list.
    ''' GroupMaintenance relies on this: after HQ-002 is updated as not in use, this query returns
    ''' just one row.
    ''' </summary>
    Public Function GetUserGroup() As MySqlCommand
        Return cmd("SELECT * FROM staffGroup WHERE staffGrp_status = 1 ORDER BY staffGrp_id")
    End Function

    ''' <summary>
    ''' Builds the same command as fetchStaffGroup: every group, whatever its status, in id order.
    ''' </summary>
    Public Function GetGroup() As MySqlCommand
        Return fetchStaffGroup()
    End Function

    Public Function fetchStaffGroup() As MySqlCommand
        Return cmd("SELECT * FROM staffGroup ORDER BY staffGrp_id")
    End Function

    ''' <summary>
    ''' Returns only the four audit columns of one group. The tests read staffGrp_create_date from
    ''' it and hand the value back to UpdateGroup, which rewrites the create columns.
    ''' </summary>
    Public Function GetGrpCU(ByVal psGrpID As String) As MySqlCommand
        Return cmd("SELECT staffGrp_create_by, staffGrp_create_date, staffGrp_update_by, staffGrp_update_date FROM staffGroup WHERE staffGrp_id = @grp", "@grp", psGrpID)
    End Function

    Public Function GetGroupAuth(ByVal psGrpID As String) As MySqlCommand
        Return cmd("SELECT * FROM staffGroup WHERE staffGrp_id = @grp", "@grp", psGrpID)
    End Function

    Public Function GetMaxGrpID() As MySqlCommand
        Return fetchMaxGrpID()
    End Function

    ''' <summary>
    ''' MAX compares the text ids across every location, so it is the largest id overall and not per
    ''' location. With 'HQ-002' and 'KL-001' in the table it gives 'KL-001'. On an empty table it
    ''' still returns one row, with max_id NULL.
    ''' </summary>
    Public Function fetchMaxGrpID() As MySqlCommand
        Return cmd("SELECT MAX(staffGrp_id) AS max_id FROM staffGroup")
    End Function

    Public Function InsertGroup(ByVal psGrpID As String, ByVal psName_tc As String, ByVal psName_sc As String, ByVal psName_en As String, ByVal pbCMP As Boolean, _
                                ByVal psAuth As String, ByVal psStaff As String, ByVal pbNoUse As Boolean) As MySqlCommand
        Return cmd("INSERT INTO staffGroup (staffGrp_id, staffGrp_name_tc, staffGrp_name_sc, staffGrp_name_en, staffGrp_cmp, staffGrp_auth, staffGrp_status, staffGrp_create_by, staffGrp_create_date) " & _
                   "VALUES (@grp, @tc, @sc, @en, @cmp, @auth, @status, @by, NOW())", _
                   "@grp", psGrpID, "@tc", psName_tc, "@sc", psName_sc, "@en", psName_en, "@cmp", iFlag(pbCMP), "@auth", psAuth, "@status", iFlag(Not pbNoUse), "@by", psStaff)
    End Function

    ''' <summary>
    ''' Unlike updateStaffGroup, this rewrites staffGrp_auth and both create columns from the
    ''' caller's values. CDate parses psCreateDate with the current culture while the command is
    ''' being built, so text it cannot read throws InvalidCastException here, before anything
    ''' reaches the database.
    ''' </summary>
    Public Function UpdateGroup(ByVal psGrpID As String, ByVal psName_tc As String, ByVal psName_sc As String, ByVal psName_en As String, ByVal pbCMP As Boolean, _
                                ByVal psAuth As String, ByVal psStaff As String, ByVal pbNoUse As Boolean, ByVal psCreateBy As String, ByVal psCreateDate As String) As MySqlCommand
        Return cmd("UPDATE staffGroup SET staffGrp_name_tc = @tc, staffGrp_name_sc = @sc, staffGrp_name_en = @en, staffGrp_cmp = @cmp, staffGrp_auth = @auth, staffGrp_status = @status, " & _
                   "staffGrp_create_by = @cby, staffGrp_create_date = @cdate, staffGrp_update_by = @by, staffGrp_update_date = NOW() WHERE staffGrp_id = @grp", _
                   "@grp", psGrpID, "@tc", psName_tc, "@sc", psName_sc, "@en", psName_en, "@cmp", iFlag(pbCMP), "@auth", psAuth, "@status", iFlag(Not pbNoUse), _
                   "@by", psStaff, "@cby", psCreateBy, "@cdate", CDate(psCreateDate))
    End Function

    Public Function insertStaffGroup(ByVal psGrpID As String, ByVal psName_tc As String, ByVal psName_sc As String, ByVal psName_en As String, _
                                     ByVal pbCMP As Boolean, ByVal pbStatus As Boolean, ByVal psStaff As String) As MySqlCommand
        Return InsertGroup(psGrpID, psName_tc, psName_sc, psName_en, pbCMP, Nothing, psStaff, Not pbStatus)
    End Function

    ''' <summary>
    ''' Leaves staffGrp_auth and the create columns as they are, and writes pbStatus directly, True
    ''' as 1.
    ''' </summary>
    Public Function updateStaffGroup(ByVal psGrpID As String, ByVal psName_tc As String, ByVal psName_sc As String, ByVal psName_en As String, _
                                     ByVal pbCMP As Boolean, ByVal pbStatus As Boolean, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE staffGroup SET staffGrp_name_tc = @tc, staffGrp_name_sc = @sc, staffGrp_name_en = @en, staffGrp_cmp = @cmp, staffGrp_status = @status, " & _
                   "staffGrp_update_by = @by, staffGrp_update_date = NOW() WHERE staffGrp_id = @grp", _
                   "@grp", psGrpID, "@tc", psName_tc, "@sc", psName_sc, "@en", psName_en, "@cmp", iFlag(pbCMP), "@status", iFlag(pbStatus), "@by", psStaff)
    End Function

    ''' <summary>
    ''' Touches only staffGroup. The group's accessRight rows are removed by DeleteGroupDetail.
    ''' </summary>
    Public Function DeleteGroup(ByVal psGrpID As String) As MySqlCommand
        Return cmd("DELETE FROM staffGroup WHERE staffGrp_id = @grp", "@grp", psGrpID)
    End Function
#End Region

#Region "Access right"
    ''' <summary>
    ''' Holds every group's rights in one result, ordered by group and then item, so the rows of one
    ''' group sit together in ascending item order.
    ''' </summary>
    Public Function fetchAccessRight() As MySqlCommand
        Return cmd("SELECT staffGrp_id, accessRight_item_id, accessRight_status FROM accessRight ORDER BY staffGrp_id, accessRight_item_id")
    End Function

    ''' <summary>
    ''' The group id comes from psGrpID and not from the row, so blank rows or another group's rows
    ''' can be stored under a new id. The row must have accessRight_item_id and accessRight_status
    ''' columns, or the DataRow indexer throws ArgumentException.
    ''' </summary>
    Public Function insertAccessRight(ByVal pdr As DataRow, ByVal psGrpID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("INSERT INTO accessRight (staffGrp_id, accessRight_item_id, accessRight_status, accessRight_create_by, accessRight_create_date) VALUES (@grp, @item, @status, @by, NOW())", _
                   "@grp", psGrpID, "@item", pdr("accessRight_item_id"), "@status", pdr("accessRight_status"), "@by", psStaff)
    End Function

    ''' <summary>
    ''' Matches on the row's own staffGrp_id and item id and changes only the status and update
    ''' columns. If no row matches, nothing is affected and no error is raised.
    ''' </summary>
    Public Function updateAccessRight(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE accessRight SET accessRight_status = @status, accessRight_update_by = @by, accessRight_update_date = NOW() WHERE staffGrp_id = @grp AND accessRight_item_id = @item", _
                   "@grp", pdr("staffGrp_id"), "@item", pdr("accessRight_item_id"), "@status", pdr("accessRight_status"), "@by", psStaff)
    End Function

    Public Function DeleteGroupDetail(ByVal psGrpID As String) As MySqlCommand
        Return cmd("DELETE FROM accessRight WHERE staffGrp_id = @grp", "@grp", psGrpID)
    End Function
#End Region

#Region "Staff"
    ''' <summary>
    ''' SELECT * returns the login name, password, question and answer as stored, that is, as Base64
    ''' ciphertext. fetchStaff is the query that decrypts them in SQL.
    ''' </summary>
    Public Function GetStaff(ByVal psGrpID As String) As MySqlCommand
        Return cmd("SELECT * FROM staff WHERE staffGrp_id = @grp ORDER BY staff_id", "@grp", psGrpID)
    End Function

    Public Function GetStaffCU(ByVal psStaffID As String) As MySqlCommand
        Return cmd("SELECT staff_create_by, staff_create_date, staff_update_by, staff_update_date FROM staff WHERE staff_id = @id", "@id", psStaffID)
    End Function

    ''' <summary>
    ''' Both the id and the group must match, so a staff member filed under another group yields no
    ''' rows.
    ''' </summary>
    Public Function GetUserDetail(ByVal psStaffID As String, ByVal psGrpID As String) As MySqlCommand
        Return cmd("SELECT * FROM staff WHERE staff_id = @id AND staffGrp_id = @grp", "@id", psStaffID, "@grp", psGrpID)
    End Function

    Public Function ChkStaff() As MySqlCommand
        Return cmd("SELECT * FROM staff ORDER BY staff_id")
    End Function

    Public Function GetMaxStaffID() As MySqlCommand
        Return fetchMaxStaffID()
    End Function

    ''' <summary>
    ''' This is the same text MAX as fetchMaxGrpID. FirstStaffIdOfALocation empties staff, so this
    ''' query returns NULL, and a first id of KL-001 is expected from it.
    ''' </summary>
    Public Function fetchMaxStaffID() As MySqlCommand
        Return cmd("SELECT MAX(staff_id) AS max_id FROM staff")
    End Function

    ''' <summary>All staff ordered by group, login fields decrypted with the key.</summary>
    Public Function fetchStaff(ByVal psKey As String) As MySqlCommand
        ' Each sDecrypt expands to CAST(AES_DECRYPT(FROM_BASE64(col), @key) AS CHAR) AS col, so
        ' the four login columns keep their names but hold plaintext. All four share the one @key
        ' parameter. Rows are ordered by group first.
        Return cmd("SELECT staff_id, staffGrp_id, " & sDecrypt("staff_login_name") & ", " & sDecrypt("staff_login_pw") & ", staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code, " & _
                   sDecrypt("staff_quest") & ", " & sDecrypt("staff_answer") & ", staff_status FROM staff ORDER BY staffGrp_id, staff_id", "@key", psKey)
    End Function

    ''' <summary>Values already encrypted by the caller; the one name goes into all three languages.</summary>
    Public Function InsertStaff(ByVal psStaffID As String, ByVal psGrpID As String, ByVal psLoginName As String, ByVal psLoginPW As String, ByVal psStaffName As String, _
                                ByVal psCMPCode As String, ByVal psQuestion As String, ByVal psAnswer As String, ByVal pbNoUse As Boolean, ByVal psCreateBy As String) As MySqlCommand
        ' @name appears three times in the SQL but is added only once, so the same value fills the
        ' tc, sc and en name columns. The stored status is the inverse of pbNoUse.
        Return cmd("INSERT INTO staff (staff_id, staffGrp_id, staff_login_name, staff_login_pw, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code, staff_quest, staff_answer, staff_status, staff_create_by, staff_create_date) " & _
                   "VALUES (@id, @grp, @login, @pw, @name, @name, @name, @cmp, @quest, @answer, @status, @by, NOW())", _
                   "@id", psStaffID, "@grp", psGrpID, "@login", psLoginName, "@pw", psLoginPW, "@name", psStaffName, "@cmp", psCMPCode, _
                   "@quest", psQuestion, "@answer", psAnswer, "@status", iFlag(Not pbNoUse), "@by", psCreateBy)
    End Function

    Public Function InsertStaff(ByVal pdr As DataRow, ByVal psStaffID As String, ByVal psStaff As String, ByVal psKey As String) As MySqlCommand
        ' The row holds plaintext. sEncrypt wraps the four login parameters so the server encrypts
        ' them with @key, in the same form clsOther produces.
        Dim c As MySqlCommand = staffCmd("INSERT INTO staff (staff_id, staffGrp_id, staff_login_name, staff_login_pw, staff_name_tc, staff_name_sc, staff_name_en, staff_cmp_code, staff_quest, staff_answer, staff_status, staff_create_by, staff_create_date) " & _
                   "VALUES (@id, @grp, " & sEncrypt("@login") & ", " & sEncrypt("@pw") & ", @tc, @sc, @en, @cmp, " & sEncrypt("@quest") & ", " & sEncrypt("@answer") & ", @status, @by, NOW())", pdr, psStaff, psKey)
        ' Overrides the @id that staffCmd took from the row, so a new row needs no staff_id of its
        ' own. SaveUsers adds a row without one.
        c.Parameters("@id").Value = psStaffID
        Return c
    End Function

    ''' <summary>Values already encrypted by the caller; the one name goes into all three languages.</summary>
    Public Function UpdateStaff(ByVal psStaffID As String, ByVal psGrpID As String, ByVal psLoginName As String, ByVal psLoginPW As String, ByVal psStaffName As String, _
                                ByVal psCMPCode As String, ByVal psQuestion As String, ByVal psAnswer As String, ByVal pbNoUse As Boolean, _
                                ByVal psCreateBy As String, ByVal pdtCreateDate As Date, ByVal psUpdateBy As String) As MySqlCommand
        ' Rewrites every column, the create ones included. pdtCreateDate is already a Date, so no
        ' parsing happens here.
        Return cmd("UPDATE staff SET staffGrp_id = @grp, staff_login_name = @login, staff_login_pw = @pw, staff_name_tc = @name, staff_name_sc = @name, staff_name_en = @name, " & _
                   "staff_cmp_code = @cmp, staff_quest = @quest, staff_answer = @answer, staff_status = @status, staff_create_by = @cby, staff_create_date = @cdate, " & _
                   "staff_update_by = @by, staff_update_date = NOW() WHERE staff_id = @id", _
                   "@id", psStaffID, "@grp", psGrpID, "@login", psLoginName, "@pw", psLoginPW, "@name", psStaffName, "@cmp", psCMPCode, "@quest", psQuestion, _
                   "@answer", psAnswer, "@status", iFlag(Not pbNoUse), "@cby", psCreateBy, "@cdate", pdtCreateDate, "@by", psUpdateBy)
    End Function

    ''' <summary>Everything but the password, which updatePSW writes.</summary>
    Public Function UpdateStaff(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psKey As String) As MySqlCommand
        ' Login name, question and answer are encrypted again from the row on every call. The row
        ' must therefore hold decrypted text, as fetchStaff returns it, or the stored value would
        ' be ciphertext of ciphertext. The @pw parameter is added by staffCmd but not used here.
        Return staffCmd("UPDATE staff SET staffGrp_id = @grp, staff_login_name = " & sEncrypt("@login") & ", staff_name_tc = @tc, staff_name_sc = @sc, staff_name_en = @en, " & _
                        "staff_cmp_code = @cmp, staff_quest = " & sEncrypt("@quest") & ", staff_answer = " & sEncrypt("@answer") & ", staff_status = @status, " & _
                        "staff_update_by = @by, staff_update_date = NOW() WHERE staff_id = @id", pdr, psStaff, psKey)
    End Function

    Public Function updatePSW(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psKey As String) As MySqlCommand
        ' Writes only the password, again encrypted in SQL from the row's plaintext, plus the
        ' update columns. The row is matched by its staff_id.
        Return staffCmd("UPDATE staff SET staff_login_pw = " & sEncrypt("@pw") & ", staff_update_by = @by, staff_update_date = NOW() WHERE staff_id = @id", pdr, psStaff, psKey)
    End Function

    Public Function DeleteStaff(ByVal psStaffID As String) As MySqlCommand
        ' Removes only the staff row. Its cmp_order, cmp_personal and cmp_schedule rows are left
        ' to other commands.
        Return cmd("DELETE FROM staff WHERE staff_id = @id", "@id", psStaffID)
    End Function
#End Region

#Region "CMP"
    ''' <summary>
    ''' One row per staff member and location. The order number is whatever the caller passes.
    ''' </summary>
    Public Function insertCmpOrder(ByVal psStaffID As String, ByVal piOrder As Integer, ByVal psLocationID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("INSERT INTO cmp_order (staff_id, location_id, order_no, create_by, create_date) VALUES (@id, @loc, @order, @by, NOW())", _
                   "@id", psStaffID, "@loc", psLocationID, "@order", piOrder, "@by", psStaff)
    End Function

    ''' <summary>
    ''' Matches on both staff_id and location_id. If no row exists for that pair, nothing is
    ''' affected.
    ''' </summary>
    Public Function updateCmpOrder(ByVal psStaffID As String, ByVal piOrder As Integer, ByVal psLocationID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE cmp_order SET order_no = @order, update_by = @by, update_date = NOW() WHERE staff_id = @id AND location_id = @loc", _
                   "@id", psStaffID, "@loc", psLocationID, "@order", piOrder, "@by", psStaff)
    End Function

    Public Function insertCMPSchedule(ByVal psStaffID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("INSERT INTO cmp_schedule (staff_id, create_by, create_date) VALUES (@id, @by, NOW())", "@id", psStaffID, "@by", psStaff)
    End Function

    ''' <summary>
    ''' Inserts one setting per call. poValue goes to AddWithValue as an Object, so its runtime type
    ''' sets the parameter type.
    ''' </summary>
    Public Function InsertCMPPersonal(ByVal psStaffID As String, ByVal psName As String, ByVal psCreateBy As String, ByVal psLocationID As String, ByVal poValue As Object) As MySqlCommand
        Return cmd("INSERT INTO cmp_personal (staff_id, location_id, setting_name, setting_value, create_by, create_date) VALUES (@id, @loc, @name, @value, @by, NOW())", _
                   "@id", psStaffID, "@loc", psLocationID, "@name", psName, "@value", poValue, "@by", psCreateBy)
    End Function

    Public Function fetchRoom() As MySqlCommand
        Return cmd("SELECT room_id, room_name FROM room ORDER BY room_id")
    End Function
#End Region

#Region "function"
    ''' <summary>A command of psSQL with the parameters given as name, value, name, value...</summary>
    Private Function cmd(ByVal psSQL As String, ByVal ParamArray poArgs() As Object) As MySqlCommand
        Dim c As New MySqlCommand(psSQL)
        ' Arguments are taken as name and value pairs. With four arguments i runs 0 and 2, giving
        ' two parameters. With five, i still runs 0 and 2, and the unpaired last name is dropped.
        ' With none, the loop from 0 to -2 never runs.
        For i As Integer = 0 To poArgs.Length - 2 Step 2
            c.Parameters.AddWithValue(poArgs(i), poArgs(i + 1))
        Next
        Return c
    End Function

    ''' <summary>A command of psSQL with a staff row's values as parameters, @by and @key.</summary>
    Private Function staffCmd(ByVal psSQL As String, ByVal pdr As DataRow, ByVal psStaff As String, ByVal psKey As String) As MySqlCommand
        ' Reads eleven staff columns plus @by and @key, whether or not the statement uses them
        ' all. The row must contain every one of these columns, staff_login_pw included, or the
        ' indexer throws ArgumentException.
        Return cmd(psSQL, "@id", pdr("staff_id"), "@grp", pdr("staffGrp_id"), "@login", pdr("staff_login_name"), "@pw", pdr("staff_login_pw"), _
                   "@tc", pdr("staff_name_tc"), "@sc", pdr("staff_name_sc"), "@en", pdr("staff_name_en"), "@cmp", pdr("staff_cmp_code"), _
                   "@quest", pdr("staff_quest"), "@answer", pdr("staff_answer"), "@status", pdr("staff_status"), "@by", psStaff, "@key", psKey)
    End Function

    Private Function sEncrypt(ByVal psParam As String) As String
        ' Returns SQL text, not an encrypted value: sEncrypt("@pw") gives
        ' TO_BASE64(AES_ENCRYPT(@pw, @key)). psParam is pasted into the statement, so only the
        ' literal parameter names above are passed in.
        Return "TO_BASE64(AES_ENCRYPT(" & psParam & ", @key))"
    End Function

    Private Function sDecrypt(ByVal psCol As String) As String
        ' psCol is used twice, as the source and as the alias, so the decrypted value keeps the
        ' column's name. The CAST to CHAR turns AES_DECRYPT's binary result into text.
        Return "CAST(AES_DECRYPT(FROM_BASE64(" & psCol & "), @key) AS CHAR) AS " & psCol
    End Function

    ''' <summary>
    ''' Turns a flag into the 1 or 0 stored in the status and cmp columns.
    ''' </summary>
    Private Function iFlag(ByVal pb As Boolean) As Integer
        Return If(pb, 1, 0)
    End Function
#End Region
End Class
