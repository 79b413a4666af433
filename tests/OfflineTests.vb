''' <summary>
''' Checks clsConsultation's label lookup, grid column setup, sick-leave day counting and
''' prescription-row refreshing, each test working on tables, grids and dates it builds itself.
''' Every test creates its own clsConsultation, so no state passes between tests. The prescription
''' test runs the call under a timer that closes open forms, so a warning window shown during the
''' call cannot block the test.
''' </summary>
Public Class OfflineTests

    <Theory>
    <InlineData("tc", "脈", "脈診")>
    <InlineData("sc", "脉", "脉诊")>
    <InlineData("en", "B", "Pulse")>
    Public Sub FieldLabelsByLanguage(psLang As String, psShort As String, psToolTip As String)
        Dim c As New clsConsultation(psLang, 0)
        Assert.Equal(psShort, c.GetdReltxt("Pulse"))
        Assert.Equal(psToolTip, c.GetdReltxt("脈診", True))
        Assert.Equal("Unknown", c.GetdReltxt("Unknown", True))
    End Sub

    <Fact>
    Public Sub CommonWordsGridColumns()
        Dim grid As New DataGridView
        ' Call lets a method on a newly constructed object run as a statement of its own.
        Call New clsConsultation("en", 0).addCommonWordsColumn(grid)
        ' Order is checked as well as names, so the columns must be added in this sequence.
        Assert.Equal({"cmpWord_type", "cmpWord_content", "cmpWord_count"}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(col) col.DataPropertyName))
        Assert.Equal({"Type", "Content", "Count"}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(col) col.HeaderText))
        Assert.Equal(100, grid.Columns("cmpWord_content").Width)
    End Sub

    <Fact>
    Public Sub BodyStatusGridColumns()
        Dim grid As New DataGridView
        Call New clsConsultation("sc", 0).addPatBodyStatusColumn(grid)
        Assert.Equal(13, grid.Columns.Count)
        Dim tall As DataGridViewColumn = grid.Columns("patStat_tall")
        ' The format "####0.0" keeps one decimal place, so 170.5 shows as "170.5" and 65 as
        ' "65.0".
        Assert.Equal({"身高" & vbCrLf & "(cm)", "patStat_tall", "####0.0"}, {tall.HeaderText, tall.DataPropertyName, tall.DefaultCellStyle.Format})
        Assert.Equal(DataGridViewContentAlignment.MiddleRight, tall.DefaultCellStyle.Alignment)
        Assert.True(tall.Visible AndAlso tall.ReadOnly AndAlso tall.Width = 65)
        Assert.False(grid.Columns("patStat_id").Visible)
        Assert.Equal("yyyy/MM/dd HH:mm", grid.Columns("patStat_create_dt").DefaultCellStyle.Format)
    End Sub

    ''' <summary>
    ''' The rows fit an inclusive day count, less half a day when the start flag is 1 and half when
    ''' the end flag is 0, floored at zero: (1,0,3) gives 4−0.5−0.5 = 3.0, (0,0,0) gives 1−0.5 =
    ''' 0.5, and (0,1,−2) gives −1, floored to 0.0.
    ''' </summary>
    <Theory>
    <InlineData(1, 0, 3, 3.0)>
    <InlineData(0, 1, 3, 4.0)>
    <InlineData(1, 1, 3, 3.5)>
    <InlineData(0, 1, 0, 1.0)>
    <InlineData(0, 0, 0, 0.5)>
    <InlineData(0, 1, -2, 0.0)>
    Public Sub SickLeaveDays(piStartTT As Integer, piEndTT As Integer, piDays As Integer, pdExpected As Double)
        Dim start As Date = #2026-12-01#
        Assert.Equal(pdExpected, New clsConsultation("tc", 0).ValidateSLDate(start, piStartTT, start.AddDays(piDays), piEndTT))
    End Sub

    ''' <summary>
    ''' Columns are added without a type, so they are String columns and every value is stored as
    ''' text, which is why the later assertions compare strings.
    ''' </summary>
    Private Function Table(psColumns As String, ParamArray pRows()() As Object) As DataTable
        Dim dt As New DataTable
        For Each name As String In psColumns.Split(","c)
            dt.Columns.Add(name)
        Next
        For Each r As Object() In pRows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub PrescriptionSettingsRefreshConvertsStockToThePrescriptionUnit()
        ' The expected stock is read in the prescription unit: H1's 30 in 克 becomes 10 in 錢, H2's
        ' 4 in 克(濃) with ratio 5 becomes 20 in 克, and H3's 7 stays 7 because both units are 克.
        Dim items As DataTable = Table("herb_id,herb_combo,herb_ratio,herb_weight,herb_disp_cost,herb_exp_day_cost,herb_exp_max_unit,herb_exp_unit_cost," &
                                       "currentStk_herb_stk,herb_type,herb_min_stk,herb_safe_val,herb_pres_unit_tc",
                                       New Object() {"H1", "N", 5, 1, 2, 3, 4, 6, 30, "P", 10, 20, "克"},
                                       New Object() {"H2", "Y", 5, 1, 2, 3, 4, 6, 4, "G", 10, 20, "克(濃)"},
                                       New Object() {"H3", "N", 5, 1, 2, 3, 4, 6, 7, "P", 10, 20, "克"})
        Dim pres As DataTable = Table("herb_id,presDtl_combo,presDtl_ratio,presDtl_weight,presDtl_disp_cost,presDtl_exp_day_cost,presDtl_exp_max_unit," &
                                      "presDtl_exp_unit_cost,currentStk_herb_stk,presDtl_dispense,minstk,safestk,presDtl_unit_tc,presDtl_name_tc",
                                      New Object() {"H1", "", 0, 0, 0, 0, 0, 0, 0, "", 0, 0, "錢", "甘草"},
                                      New Object() {"H2", "", 0, 0, 0, 0, 0, 0, 0, "", 0, 0, "克", "黃芪"},
                                      New Object() {"H9", "", 0, 0, 0, 0, 0, 0, 0, "", 0, 0, "克", "停用藥"},
                                      New Object() {"H3", "", 0, 0, 0, 0, 0, 0, 0, "", 0, 0, "克", "當歸"})
        'H9 is not in the item list: it is dropped, the rows after it still refresh, and the warning box is closed.
        Dim closeBox As New Timer With {.Interval = 500}
        ' The timer ticks on the UI thread every 500 ms and closes every open form, which
        ' dismisses the modal warning so UpdatePresSetting can return.
        AddHandler closeBox.Tick, Sub() Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Close())
        closeBox.Start()
        Dim dv As DataView = New clsConsultation("tc", 0).UpdatePresSetting(items, Nothing, pres.DefaultView)
        ' Stopping the timer keeps it from closing forms once this test is over.
        closeBox.Stop()
        Assert.Equal({"10", "20", "7"}, Column(dv.Table, "currentStk_herb_stk"))
        ' Combo and dispense values are copied from the matching item row's herb_combo and
        ' herb_type.
        Assert.Equal({"N", "Y", "N"}, Column(dv.Table, "presDtl_combo"))
        Assert.Equal({"P", "G", "P"}, Column(dv.Table, "presDtl_dispense"))
    End Sub

End Class
