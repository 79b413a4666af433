''' <summary>
''' Checks clsConsultation's settings and lookup queries against the database. Rows are keyed by ids
''' from NewId, so each test only sees its own data; where the class has no write method, the test
''' inserts rows with Exec and then reads them through the class.
''' </summary>
Public Class SettingsTests

    Private ReadOnly c As New clsConsultation("en", 0)
    Private ReadOnly db As New clsDB
    Private ReadOnly staff As String = NewId("S")

    <Fact>
    Public Sub CommonWordsAreListedAndUpdated()
        ' An empty id with "INSERT" adds a new word for the staff member.
        Assert.True(c.UpdateCommonWord("INSERT", staff, "", "A", "頭痛", db))
        Assert.True(c.UpdateCommonWord("INSERT", staff, "", "A", "頭暈", db))
        Dim ids As String() = Column(c.RefreshCommonWord(staff).DataTable, "cmpWord_id")
        ' "COUNT" adds one to the use count of the second word.
        Assert.True(c.UpdateCommonWord("COUNT", staff, ids(1), "", "", db))
        Assert.True(c.UpdateCommonWord("UPDATE", staff, ids(0), "A", "頭痛欲裂", db))
        Dim grid As New DataGridView
        c.addCommonWordsColumn(grid)
        Dim dt As DataTable = c.RefreshCommonWord(staff).DataTable
        Assert.All(grid.Columns.Cast(Of DataGridViewColumn), Sub(col) Assert.True(dt.Columns.Contains(col.DataPropertyName)))
        ' The word counted once is now listed first, so the list is expected to be ordered by
        ' count, highest first.
        Assert.Equal({"頭暈", "頭痛欲裂"}, Column(dt, "cmpWord_content"))
        Assert.Equal({"1", "0"}, Column(dt, "cmpWord_count"))
        Assert.True(c.UpdateCommonWord("DELETE", staff, ids(1), "", "", db))
        Assert.Equal({ids(0)}, Column(c.RefreshCommonWord(staff).DataTable, "cmpWord_id"))
    End Sub

    <Fact>
    Public Sub DelimitersAreRead()
        ' Each word is the prefix plus seven hex characters, eight characters in all.
        Dim words As String() = {NewId("~").Substring(0, 8), NewId("|").Substring(0, 8)}
        Exec("INSERT INTO delimiter (delimiter_word) VALUES (@a), (@b)", "@a", words(0), "@b", words(1))
        Try
            ' Subset allows other delimiters to exist; the Finally block removes the test's rows
            ' even when the assertion fails.
            Assert.Subset(New HashSet(Of String)(c.RefreshDelimiter()), New HashSet(Of String)(words))
        Finally
            Exec("DELETE FROM delimiter WHERE delimiter_word IN (@a, @b)", "@a", words(0), "@b", words(1))
        End Try
    End Sub

    <Fact>
    Public Sub PaymentIdAndItsCreateUpdate()
        Dim payNo As String = c.generatePaymentID()
        Assert.True(payNo.StartsWith("P") AndAlso payNo.Length <= 20)
        Exec("INSERT INTO payment (pay_id, create_by, create_dt) VALUES (@p, 'Cashier', '2026-12-01 09:00:00')", "@p", payNo)
        ' isPayIDExist returns the id itself when the payment exists and something else when it
        ' does not.
        Assert.Equal(payNo, c.isPayIDExist(payNo))
        Assert.NotEqual("P-missing", c.isPayIDExist("P-missing"))
        Dim by As String = ""
        Dim dt As Date
        ' by and dt are filled in by reference from the payment's creator and creation time.
        c.getPayCreateUpdate(payNo, "Me", by, dt)
        Assert.Equal({"Cashier", #2026-12-01 09:00#}, {by, dt})
        ' With no payment id, the given user name and the current time are returned instead.
        c.getPayCreateUpdate("", "Me", by, dt)
        Assert.Equal("Me", by)
        Assert.InRange(dt, Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub PaymentDisplaySettingComparesTheStoredValue()
        Dim stored As Integer = New clsDB().sExReader("SELECT genSet_val FROM general_setting WHERE genSet_name = 'pay_disp'", "genSet_val")
        Assert.True(c.GetPayDispSetting(stored))
        ' 1 − stored gives the other value when the stored flag is 0 or 1.
        Assert.False(c.GetPayDispSetting(1 - stored))
    End Sub

    <Fact>
    Public Sub BrandByLanguage()
        Dim brand As String = NewId("B")
        ' Columns are filled by position: id, then the tc, sc and en names.
        Exec("INSERT INTO herb_brand VALUES (@id, @tc, @sc, @en)", "@id", brand, "@tc", brand & "仁", "@sc", brand & "仁s", "@en", brand & " Ren")
        Assert.Equal(brand & " Ren", c.sFetchBrandByLang(brand & "仁", "en"))
        Assert.Equal(brand & "仁s", c.sFetchBrandByLang(brand & " Ren", "sc"))
        ' For an unknown brand, the instance's language picks the word ("All" for en, "全部" for
        ' tc), not the language argument.
        Assert.Equal("All", c.sFetchBrandByLang(brand & "?", "tc"))
        Assert.Equal("全部", New clsConsultation("tc", 0).sFetchBrandByLang(brand & "?", "tc"))
    End Sub

    <Fact>
    Public Sub PractitionerInfo()
        Exec("INSERT INTO staff VALUES (@s, '陳醫師', '陈医师', 'Dr Chan', 'CMP9')", "@s", staff)
        Dim r As DataRowView = c.fetchCMPInfo(staff)(0)
        Assert.Equal({"陳醫師", "陈医师", "Dr Chan", "CMP9"}, {r("cmp_name_tc"), r("cmp_name_sc"), r("cmp_name_en"), r("cmp_code")})
    End Sub

    <Fact>
    Public Sub ConsultationFieldSettingIsSplit()
        ' The stored setting is split into ten values, the last being "3".
        Assert.Equal({"A", "B", "C", "D", "E", "F", "G", "H", "I", "3"}, c.getConsultSetting())
    End Sub

    <Fact>
    Public Sub PersonalSetting()
        Exec("INSERT INTO personal_setting VALUES (@s, 'font', '12'), (@s, 'lang', 'en')", "@s", staff)
        ' Both rows for the staff member are expected, font before lang.
        Assert.Equal({"12", "en"}, Column(c.GetPersonalSetting(staff).DataTable, "perSet_val"))
    End Sub

End Class
