''' <summary>
''' Reads and writes one patient's info, allergies, pregnancies and body status through
''' clsConsultation, checking each write by reading it back. xUnit builds a new instance for each
''' test, so the constructor inserts a fresh patient, with a unique id, its name encrypted, and
''' blood group 'A', that only that test uses.
''' </summary>
Public Class PatientTests

    Private ReadOnly c As New clsConsultation("tc", 0)
    Private ReadOnly db As New clsDB
    Private ReadOnly pat As String = NewId("P")

    Public Sub New()
        ' The name is stored with AES_ENCRYPT under c.encryptKey, so reading it back as plain text
        ' shows RefreshPatInfo decrypts with the same key.
        Exec("INSERT INTO patient (pat_id, pat_name, pat_blood) VALUES (@pat, AES_ENCRYPT(@name, @key), 'A')", "@pat", pat, "@name", "陳大文", "@key", c.encryptKey)
    End Sub

    <Fact>
    Public Sub PatientInfoIsReadDecryptedAndUpdated()
        Assert.True(c.UpdatePatient(False, True, True, "2", "asthma", pat, "Dr. A", db, "O"))
        Dim r As DataRow = c.RefreshPatInfo(pat).DataTable.Rows(0)
        Assert.Equal({"陳大文", True, True, 2, "asthma", "O"}, {r("pat_name"), r("pat_g6pd"), r("pat_pregnant"), r("pat_preg_count"), r("pat_history"), r("pat_blood")})
    End Sub

    <Fact>
    Public Sub AnEmptyBloodGroupKeepsTheStoredOne()
        ' The blood group argument is omitted here, and the value inserted by the constructor must
        ' survive.
        Assert.True(c.UpdatePatient(False, False, False, "0", "", pat, "Dr. A", db))
        Assert.Equal("A", c.RefreshPatInfo(pat).DataTable.Rows(0)("pat_blood"))
    End Sub

    <Fact>
    Public Sub AFailedStatementReturnsFalseAndIsLogged()
        Dim log As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        Dim before As Long = If(IO.File.Exists(log), New IO.FileInfo(log).Length, 0)
        ' The count text cannot be used as a number, so the statement fails; success is judged
        ' only by the return value and by the log file growing.
        Assert.False(c.UpdatePatient(False, False, False, "not a number", "", pat, "Dr. A", db))
        Assert.True(New IO.FileInfo(log).Length > before)
    End Sub

    <Fact>
    Public Sub PregnancyRecords()
        Assert.True(c.InsertPregnant(pat, "2026/01/10", "Dr. A", db))
        Assert.True(c.InsertPregnant(pat, "2026/05/20", "Dr. A", db))
        ' UpdatePatPregnant recounts the pregnancy rows, so the count becomes 2.
        Assert.True(c.UpdatePatPregnant(pat, db))
        Assert.Equal(2, c.RefreshPatInfo(pat).DataTable.Rows(0)("pat_preg_count"))
        ' GetMaxPreg and GetCountPreg are both expected to return the newest pregnancy's id.
        Dim lastId As Object = c.GetMaxPreg(pat).DataTable.Rows(0)("preg_id")
        Assert.Equal(lastId, c.GetCountPreg(pat).DataTable.Rows(0)("preg_id"))
        ' "PERIOD" sets the last-period date and "END" the end date, on the newest record only;
        ' the first record keeps its period and no end date.
        Assert.True(c.UpdatePregnantDate("Dr. B", lastId, "2026/06/01", "PERIOD", db))
        Assert.True(c.UpdatePregnantDate("Dr. B", lastId, "2027/02/01", "END", db))
        Dim rows As DataRowCollection = c.RefreshPatPreg(pat).DataTable.Rows
        Assert.Equal({#2026-01-10#, DBNull.Value, #2026-06-01#, #2027-02-01#}, {rows(0)("preg_last_period"), rows(0)("preg_end_dt"), rows(1)("preg_last_period"), rows(1)("preg_end_dt")})
    End Sub

    <Fact>
    Public Sub AllergiesAreStoredReadAndDeleted()
        Dim dt As New DataTable
        dt.Columns.Add("patAllergy_herb")
        dt.Rows.Add("麻黃")
        dt.Rows.Add("附子")
        ' The filter hides 附子, yet both herbs are expected to be stored, so UpdatePatAllergy must
        ' read rows past the view's filter.
        dt.DefaultView.RowFilter = "patAllergy_herb = '麻黃'"
        Assert.True(c.UpdatePatAllergy(pat, "Dr. A", dt.DefaultView, db))
        Assert.Equal({"麻黃", "附子"}, Column(c.RefreshPatAllergy(pat).DataTable, "patAllergy_herb"))
        Assert.True(c.DeletePatAllergy(pat, db))
        Assert.Equal(0, c.RefreshPatAllergy(pat).DataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub BodyStatusInsertsUpdatesAndDeletesRows()
        Dim dt As DataTable = c.RefreshPatBodyStatus(pat).DataTable
        ' The id is left empty for the database to assign; the values follow the refreshed table's
        ' column order.
        dt.Rows.Add(Nothing, pat, #2026-12-01 09:00#, 170.5, 65, 120, 80, 16, 72, "Dr. A")
        dt.Rows.Add(Nothing, pat, #2026-12-02 09:00#, 170.5, 66, 125, 85, 18, 70, "Dr. A")
        Assert.True(c.UpdatePatBodyStatus(dt, db))
        Dim grid As New DataGridView
        c.addPatBodyStatusColumn(grid)
        dt = c.RefreshPatBodyStatus(pat).DataTable
        Assert.All(grid.Columns.Cast(Of DataGridViewColumn), Sub(col) Assert.True(dt.Columns.Contains(col.DataPropertyName)))
        ' Weights come back with one decimal place, newest record first.
        Assert.Equal({"66.0", "65.0"}, Column(dt, "patStat_weight"))
        dt.Rows(0)("patStat_weight") = 64.5
        ' Delete only marks the row, so UpdatePatBodyStatus can see it and remove it from the
        ' database.
        dt.Rows(1).Delete()
        Assert.True(c.UpdatePatBodyStatus(dt, db))
        Assert.Equal({"64.5"}, Column(c.RefreshPatBodyStatus(pat).DataTable, "patStat_weight"))
    End Sub

End Class
