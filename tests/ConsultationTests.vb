''' <summary>
''' xUnit tests that run clsConsultation against a live database. Each test instance takes its own
''' registration id from NewId, saves consultations through the same calls the screen makes, and
''' checks the stored rows through clsConsultation's readers or direct queries. Save is the shared
''' setup: it reuses the registration's live consultation or makes a new id, clears that
''' consultation's entries, and then writes the consultation row before its entries. Book builds a
''' follow-up appointment for the tests that need one.
''' </summary>
Public Class ConsultationTests

    Private ReadOnly c As New clsConsultation("tc", 0)
    Private ReadOnly db As New clsDB
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own registration id.
    ''' </summary>
    Private ReadOnly reg As String = NewId("R")

    'Saves the reg's consultation as the screen does, new or re-edited, and returns its id.
    Private Function Save(psStaff As String, ParamArray pEntries() As String) As String
        Dim consultNo As String = ""
        ' When the registration already has a live consultation, bChkEdit puts its id in
        ' consultNo, so a second Save on the same registration re-edits the first.
        If Not c.bChkEdit(reg, consultNo) Then consultNo = c.generateConsultID()
        Dim createBy As String = ""
        Dim createDt As Date
        Dim consultDt As Date = Now
        c.getCreateUpdate("consult", consultNo, psStaff, createBy, createDt, consultDt)
        Dim dt As New DataTable
        dt.Columns.Add("diag_type")
        dt.Columns.Add("diag_content")
        For i As Integer = 0 To pEntries.Length - 1 Step 2
            dt.Rows.Add(pEntries(i), pEntries(i + 1))
        Next
        ' Deleting first makes a re-edit replace the entries instead of adding to them; for a new
        ' id there is nothing to delete, and the call must still return True.
        Assert.True(c.DeleteDiagnosis(consultNo, db))
        Assert.True(c.SaveCentralize(consultNo, "PAT1", reg, "S1", psStaff, "CMP1", dt.DefaultView, consultDt, createBy, createDt, db))
        Assert.True(c.SaveDiagnosis(consultNo, "PAT1", reg, "S1", psStaff, "CMP1", dt.DefaultView, consultDt, createBy, createDt, db))
        Return consultNo
    End Function

    <Fact>
    Public Sub SaveAConsultationAndReadItBack()
        Dim consultNo As String = Save("Dr. A", "A", "頭痛三日", "B", "脈弦", "D", "偏頭痛")
        Dim info As DataTable = c.RefreshConsultInfo(consultNo).DataTable
        Assert.Equal({"A", "B", "D"}, Column(info, "diag_type"))
        Assert.Equal({"頭痛三日", "脈弦", "偏頭痛"}, Column(info, "diag_content"))
        ' A stored id comes back unchanged, while an unknown id comes back as something else.
        Assert.Equal(consultNo, c.isConsultIDExist(consultNo))
        Assert.NotEqual("C-missing", c.isConsultIDExist("C-missing"))
        ' For the prescription, acupuncture and image kinds, a row inserted with a known creator
        ' and time must come back through getCreateUpdate under the kind's short name.
        For Each t As String() In {({"pres", "prescription"}), ({"acup", "acupuncture"}), ({"image", "consult_image"})}
            Exec("INSERT INTO " & t(1) & " (consult_id, create_by, create_dt) VALUES (@c, @by, '2026-11-30 08:00:00')", "@c", consultNo, "@by", t(1))
            Dim by As String = ""
            Dim dt As Date
            c.getCreateUpdate(t(0), consultNo, "Dr. A", by, dt)
            Assert.Equal({t(1), #2026-11-30 08:00#}, {by, dt})
        Next
    End Sub

    <Fact>
    Public Sub AReEditUpdatesTheConsultationAndKeepsItsCreator()
        Dim first As String = Save("Dr. A", "A", "old")
        ' Read now so the re-edit below can be checked to leave create_dt unchanged.
        Dim created As Object = Query("SELECT create_dt FROM consultation WHERE consult_id = @c", "@c", first).Rows(0)(0)
        ' Same registration, so Save finds the first consultation and returns its id instead of a
        ' new one.
        Assert.Equal(first, Save("Dr. B", "A", "new", "C", "舌紅"))
        Dim row As DataRow = c.RefreshConsultInfo(first).DataTable.Rows(0)
        ' The creator fields stay with Dr. A, while staff_name and update_by take the staff member
        ' who re-edited.
        Assert.Equal({"Dr. A", created, "Dr. B", "Dr. B"}, {row("create_by"), row("create_dt"), row("staff_name"), row("update_by")})
        ' Only the re-edit's entries remain, since Save deletes the old ones first.
        Assert.Equal({"new", "舌紅"}, Column(c.RefreshConsultInfo(first).DataTable, "diag_content"))
    End Sub

    <Fact>
    Public Sub ReEditCheckFindsTheRegsConsultation()
        Dim consultNo As String = ""
        Assert.False(c.bChkEdit(reg, consultNo))
        Dim saved As String = Save("Dr. A", "A", "x")
        Assert.True(c.bChkEdit(reg, consultNo))
        Assert.Equal({saved, saved}, {consultNo, c.getConsultID(reg)})
    End Sub

    <Fact>
    Public Sub MassageIsSavedReadAndDeleted()
        Dim consultNo As String = Save("Dr. A")
        Dim dt As New DataTable
        dt.Columns.Add("massage_content")
        dt.Columns.Add("massage_remark")
        dt.Rows.Add("背部推拿", "輕手法")
        dt.Rows.Add("頸部推拿", "")
        Assert.True(c.SaveMassage(consultNo, reg, "陳", "陈", "Chan", dt.DefaultView, "Dr. A", Now, db))
        Dim dv As DataView = c.GetMassageRemark(consultNo)
        Assert.Equal({"背部推拿", "頸部推拿"}, Column(dv.Table, "massage_content"))
        Assert.Equal({"輕手法", ""}, Column(dv.Table, "massage_remark"))
        Assert.True(c.DeleteMassage(consultNo, db))
        Assert.Equal(0, c.GetMassageRemark(consultNo).Count)
    End Sub

    <Fact>
    Public Sub ReportRemarksAreStoredEncryptedAndReadBack()
        ' With no consultation yet, the remark reads back as empty text.
        Assert.Equal("", c.GetRemark(reg, 1))
        Save("Dr. A")
        For r As Integer = 1 To 3
            Assert.True(c.UpdateRemark(reg, r, "report " & r & ": it's C:\path"))
        Next
        Assert.Equal({"report 1: it's C:\path", "report 2: it's C:\path", "report 3: it's C:\path"}, {c.GetRemark(reg, 1), c.GetRemark(reg, 2), c.GetRemark(reg, 3)})
        ' The stored value comes back as bytes, not as the text that was written.
        Assert.IsType(Of Byte())(Query("SELECT consult_arrival_remark FROM consultation WHERE reg_id = @r", "@r", reg).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VoidMarksTheRegsConsultation()
        Dim consultNo As String = Save("Dr. A", "A", "x")
        'The void runs on the caller's connection: one that can't reach the server voids nothing.
        Dim unreachable As New clsDB With {.Connection = New MySqlConnector.MySqlConnection("Server=localhost;Port=1")}
        ' A void that cannot run returns False and leaves the consultation live.
        Assert.False(c.voidConsult(unreachable, reg, "Dr. V", "wrong patient"))
        Assert.True(c.bChkEdit(reg, ""))
        Assert.True(c.voidConsult(db, reg, "Dr. V", "wrong patient"))
        ' Once voided, the consultation is no longer found for the registration.
        Assert.False(c.bChkEdit(reg, ""))
        Dim row As DataRow = c.RefreshConsultInfo(consultNo).DataTable.Rows(0)
        Assert.Equal({True, "Dr. V", "wrong patient"}, {row("consult_void"), row("consult_void_by"), row("consult_void_reason")})
    End Sub

    'Books a follow-up appointment from the consultation and returns its reg id.
    Private Function Book(psConsultNo As String) As String
        ' An empty registration id matches no row, but the table still has the registration's
        ' columns to fill in.
        Dim dt As DataTable = c.dtAppointment("")
        Assert.Equal(0, dt.Rows.Count)
        dt.Rows.Add(dt.NewRow())
        For Each kv As String() In {({"pat_id", "PAT1"}), ({"staff_id", "S1"}), ({"reg_cmp_name_tc", "陳"}), ({"reg_cmp_name_sc", "陈"}), ({"reg_cmp_name_en", "Chan"}),
                                    ({"reg_cmp_code", "CMP1"}), ({"reg_start_time", "2026-12-20 10:00"}), ({"reg_end_time", "2026-12-20 10:15"}),
                                    ({"reg_location_id", "L1"}), ({"room_id", "RM1"})}
            dt.Rows(0)(kv(0)) = kv(1)
        Next
        ' The consultation's consult_app_reg_id is read back afterwards to get the new
        ' registration's id.
        Assert.True(c.bInsertAppointment(psConsultNo, "Dr. A", "Dr. A sc", "Dr. A en", dt, db))
        Return Query("SELECT consult_app_reg_id FROM consultation WHERE consult_id = @c", "@c", psConsultNo).Rows(0)(0).ToString
    End Function

    <Fact>
    Public Sub FollowUpAppointmentIsBookedAndMoved()
        Dim consultNo As String = Save("Dr. A")
        Dim dt As DataTable = c.dtAppointment(Book(consultNo))
        ' A new booking comes back with status and active both "1", as insertReg stores them.
        Assert.Equal({"PAT1", "1", "1", #2026-12-20 10:00#}, {dt.Rows(0)("pat_id"), dt.Rows(0)("reg_status"), dt.Rows(0)("reg_active"), dt.Rows(0)("reg_start_time")})
        dt.Rows(0)("reg_start_time") = #2026-12-21 11:00#
        dt.Rows(0)("reg_end_time") = #2026-12-21 11:30#
        ' Moving the appointment must change both the registration and the consultation's
        ' consult_app_dt.
        Assert.True(c.bUpdateAppointment(consultNo, "Dr. B", dt, db))
        Assert.Equal(#2026-12-21 11:00#, c.dtAppointment(dt.Rows(0)("reg_id")).Rows(0)("reg_start_time"))
        Assert.Equal(#2026-12-21 11:00#, Query("SELECT consult_app_dt FROM consultation WHERE consult_id = @c", "@c", consultNo).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DeletingAnAppointmentCancelsItAndKeepsItsTimes()
        Dim consultNo As String = Save("Dr. A")
        Dim appReg As String = Book(consultNo)
        Assert.True(c.bDeleteAppointment(consultNo, appReg, "Dr. C", db))
        Dim r As DataRow = c.dtAppointment(appReg).Rows(0)
        ' Cancelling sets status 10 and active 0, while the times and the room stay as booked.
        Assert.Equal({"10", "0", #2026-12-20 10:00#, #2026-12-20 10:15#, "RM1"}, {r("reg_status"), r("reg_active"), r("reg_start_time"), r("reg_end_time"), r("room_id")})
        ' The consultation no longer points at the cancelled appointment.
        Assert.Equal(DBNull.Value, Query("SELECT consult_app_reg_id FROM consultation WHERE consult_id = @c", "@c", consultNo).Rows(0)(0))
    End Sub

End Class
