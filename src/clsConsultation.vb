Imports System.Drawing
Imports DLL_Connection
Imports DLL_SQL
Imports DLL_Others
Imports DLL_Error_Log
Imports System.Windows.Forms

Public Class clsConsultation

    Protected EL As New clsErrorLog
    Protected GV As New clsOther

    Dim clsSQL As New clsSQL
    ''' <summary>
    ''' Shared clsDB that most Refresh/Get methods replace with a new query result and then return.
    ''' GetRemark, UpdateRemark, getConsultSetting and GetPaymentCU run on whatever instance the
    ''' field holds at that moment. GetCU returns it unchanged when given an unknown table name.
    ''' </summary>
    Dim db As New clsDB
    ''' <summary>
    ''' Passed into the query builders that read or write consultation and patient data, and inlined
    ''' into the AES_ENCRYPT expressions built by UpdateRemark. Reads and writes of the same columns
    ''' therefore depend on this one value.
    ''' </summary>
    Public encryptKey As String = "YOUR_ENCRYPT_KEY"

    Dim cSelectForeColor As Color = Color.LightSalmon
    ''' <summary>
    ''' Label lookup table with one row per consultation section. BuildReltxt fills it once, and
    ''' GetdReltxt queries it.
    ''' </summary>
    Private dtRelTxt As New DataTable
    ''' <summary>
    ''' Language code that drives every Select Case in the class: "tc", "sc" or "en". Any other
    ''' value falls to a Case Else, which usually repeats the "tc" branch. addPatBodyStatusColumn
    ''' and GetdReltxt's non-tooltip branch are exceptions.
    ''' </summary>
    Dim msLang As String = "tc"
    Dim miGuard As Integer = 0

    ''' <summary>
    ''' Stores the language before building the label table, so later lookups see it. The
    ''' constructor builds the table exactly once per instance.
    ''' </summary>
    Public Sub New(ByVal msLang As String, ByVal piGuard As Integer)

        Me.msLang = msLang
        Me.miGuard = piGuard

        BuildReltxt()

    End Sub

    ''' <summary>
    ''' Adds the six columns and fourteen rows of dtRelTxt. It must run only once per instance. A
    ''' second call would add columns whose names already exist, and DataTable rejects that with an
    ''' exception.
    ''' </summary>
    Public Sub BuildReltxt()

        ' The first three columns hold the full section names in each language and are the only
        ' ones GetdReltxt matches on. The last three hold the short display forms returned when no
        ' tooltip is wanted.
        dtRelTxt.Columns.Add("Rel_chi_txt")
        dtRelTxt.Columns.Add("Rel_sc_txt")
        dtRelTxt.Columns.Add("Rel_eng_txt")
        dtRelTxt.Columns.Add("Rel_show_txt")
        dtRelTxt.Columns.Add("Rel_show_txt_tc")
        dtRelTxt.Columns.Add("Rel_show_txt_sc")

        'Data Input 
        dtRelTxt.Rows.Add("藥物", "药物", "Item", "", "", "")
        dtRelTxt.Rows.Add("針灸", "针灸", "Acupuncture", "", "", "")
        dtRelTxt.Rows.Add("常用處方", "常用处方", "Frequency Prescription", "", "", "")
        ' From this row on, each section carries a code in Rel_show_txt and a one-character short
        ' form for each Chinese script. The three rows above leave all short forms empty. A
        ' non-tooltip lookup of those returns an empty string, not the input.
        dtRelTxt.Rows.Add("現病史", "现病史", "Complaint", "A", "現", "现")
        dtRelTxt.Rows.Add("脈診", "脉诊", "Pulse", "B", "脈", "脉")
        dtRelTxt.Rows.Add("舌診", "舌诊", "Tongue", "C", "舌", "舌")
        dtRelTxt.Rows.Add("病名", "病名", "Diagnosis", "D", "病", "病")
        dtRelTxt.Rows.Add("證型", "证型", "Syndrome", "E", "證", "证")
        dtRelTxt.Rows.Add("治則治法", "治则治法", "Treatment", "F", "治", "治")
        dtRelTxt.Rows.Add("用法", "用法", "Usage", "G", "用", "用")
        dtRelTxt.Rows.Add("禁忌", "禁忌", "Caution", "H", "禁", "禁")
        dtRelTxt.Rows.Add("推拿", "推拿", "Massage", "3", "推", "推")
        dtRelTxt.Rows.Add("備註", "备注", "Remark", "I", "備", "备")
        dtRelTxt.Rows.Add("任何", "任何", "Any", "0", "任", "任")

    End Sub
     
    ''' <summary>
    ''' Matches psReltxt against all three full-name columns, so a name in any of the three
    ''' languages finds the same row. It then reads one column of the first match, chosen by msLang
    ''' and toolTipText. Input matching no row comes back unchanged. Example: with msLang "en", "脈診"
    ''' gives "Pulse" as a tooltip and "B" otherwise.
    ''' </summary>
    Public Function GetdReltxt(ByVal psReltxt As String, Optional toolTipText As Boolean = False) As String

        ' Tooltip branch: returns the full name in the current language. An unrecognised language
        ' gets the traditional-Chinese name.
        If toolTipText Then
            Select Case msLang
                Case "tc"
                    ' The same filter expression runs twice, first to test for a match and then to
                    ' read it. If several rows ever matched, the row added earliest in BuildReltxt
                    ' would win.
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_chi_txt")
                    Else
                        Return psReltxt
                    End If

                Case "sc"
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_sc_txt")
                    Else
                        Return psReltxt
                    End If

                Case "en"
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_eng_txt")
                    Else
                        Return psReltxt
                    End If

                Case Else
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_chi_txt")
                    Else
                        Return psReltxt
                    End If
            End Select
        Else
            ' Non-tooltip branch: "tc" and "sc" return the one-character short form, e.g. "證型"
            ' gives "證" or "证". "en" and any other language return the code instead, e.g.
            ' "Syndrome" gives "E".
            Select Case msLang
                Case "tc"
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_show_txt_tc")
                    Else
                        Return psReltxt
                    End If

                Case "sc"
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_show_txt_sc")
                    Else
                        Return psReltxt
                    End If

                Case "en"
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_show_txt")
                    Else
                        Return psReltxt
                    End If

                Case Else
                    If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                        Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "' " & " OR Rel_eng_txt = '" & psReltxt & "'")(0)("Rel_show_txt")
                    Else
                        Return psReltxt
                    End If
            End Select
        End If

    End Function

    ''' <summary>
    ''' Adds three columns bound to cmpWord_type, cmpWord_content and cmpWord_count, with the same
    ''' arguments in every language. Only the header text changes, and an unrecognised language gets
    ''' the traditional-Chinese headers.
    ''' </summary>
    Public Sub addCommonWordsColumn(pgrdCommonWords As DataGridView)
        Select Case msLang
            Case "tc"
                Call GV.addColumn(pgrdCommonWords, "類型", "cmpWord_type", 0, 0, False)
                Call GV.addColumn(pgrdCommonWords, "內容", "cmpWord_content", 100, 0, False)
                Call GV.addColumn(pgrdCommonWords, "次數", "cmpWord_count", 0, 0, False)
            Case "sc"
                Call GV.addColumn(pgrdCommonWords, "类型", "cmpWord_type", 0, 0, False)
                Call GV.addColumn(pgrdCommonWords, "内容", "cmpWord_content", 100, 0, False)
                Call GV.addColumn(pgrdCommonWords, "次数", "cmpWord_count", 0, 0, False)
            Case "en"
                Call GV.addColumn(pgrdCommonWords, "Type", "cmpWord_type", 0, 0, False)
                Call GV.addColumn(pgrdCommonWords, "Content", "cmpWord_content", 100, 0, False)
                Call GV.addColumn(pgrdCommonWords, "Count", "cmpWord_count", 0, 0, False)
            Case Else
                Call GV.addColumn(pgrdCommonWords, "類型", "cmpWord_type", 0, 0, False)
                Call GV.addColumn(pgrdCommonWords, "內容", "cmpWord_content", 100, 0, False)
                Call GV.addColumn(pgrdCommonWords, "次數", "cmpWord_count", 0, 0, False)
        End Select
    End Sub

    ''' <summary>
    ''' The bound field names and the other arguments are identical across languages; only the
    ''' header text differs. Measurement headers put their unit on a second line through vbCrLf.
    ''' Unlike addCommonWordsColumn, an unrecognised language reaches an empty Case Else and adds no
    ''' columns at all.
    ''' </summary>
    Public Sub addPatBodyStatusColumn(pgrdPatBodyStatus As DataGridView)
        Select Case msLang
            Case "tc"
                Call GV.addColumn(pgrdPatBodyStatus, "病體ID", "patStat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "病人編號", "pat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "紀錄日期", "patStat_create_dt", 150, 0, True, True, 1, "yyyy/MM/dd HH:mm")
                Call GV.addColumn(pgrdPatBodyStatus, "身高" & vbCrLf & "(cm)", "patStat_tall", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "體重" & vbCrLf & "(kg)", "patStat_weight", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "血壓上壓" & vbCrLf & "(mmHg)", "patStat_upper_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "血壓下壓" & vbCrLf & "(mmHg)", "patStat_lower_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "呼吸" & vbCrLf & "(次/分)", "patStat_breath", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "脈搏" & vbCrLf & "(次/分)", "patStat_pulsation", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)

                ' The audit fields are added with the same argument pattern as the two ID columns
                ' at the top of this branch.
                Call GV.addColumn(pgrdPatBodyStatus, "create_by", "create_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "create_dt", "create_dt", 0, 0, False)

                Call GV.addColumn(pgrdPatBodyStatus, "update_by", "update_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "update_dt", "update_dt", 0, 0, False)
            Case "sc"
                Call GV.addColumn(pgrdPatBodyStatus, "病体ID", "patStat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "病人编号", "pat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "纪录日期", "patStat_create_dt", 150, 0, True, True, 1, "yyyy/MM/dd HH:mm")

                Call GV.addColumn(pgrdPatBodyStatus, "身高" & vbCrLf & "(cm)", "patStat_tall", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "体重" & vbCrLf & "(kg)", "patStat_weight", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "血压上压" & vbCrLf & "(mmHg)", "patStat_upper_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "血压下压" & vbCrLf & "(mmHg)", "patStat_lower_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "呼吸" & vbCrLf & "(次/分)", "patStat_breath", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "脉搏" & vbCrLf & "(次/分)", "patStat_pulsation", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)

                Call GV.addColumn(pgrdPatBodyStatus, "create_by", "create_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "create_dt", "create_dt", 0, 0, False)

                Call GV.addColumn(pgrdPatBodyStatus, "update_by", "update_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "update_dt", "update_dt", 0, 0, False)

            Case "en"
                Call GV.addColumn(pgrdPatBodyStatus, "Patient Stat ID", "patStat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "Patient ID", "pat_id", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "Date", "patStat_create_dt", 150, 0, True, True, 1, "yyyy/MM/dd HH:mm")

                Call GV.addColumn(pgrdPatBodyStatus, "Height" & vbCrLf & "(cm)", "patStat_tall", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "Weight" & vbCrLf & "(kg)", "patStat_weight", 65, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "BP Upper" & vbCrLf & "(mmHg)", "patStat_upper_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "BP Lower" & vbCrLf & "(mmHg)", "patStat_lower_blood_pressure", 80, 0, True, True, 1, "####0.0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "Respiration" & vbCrLf & "(time(s)/min)", "patStat_breath", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)
                Call GV.addColumn(pgrdPatBodyStatus, "Pulse" & vbCrLf & "(time(s)/min)", "patStat_pulsation", 80, 0, True, True, 1, "####0", DataGridViewContentAlignment.MiddleRight)

                Call GV.addColumn(pgrdPatBodyStatus, "create_by", "create_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "create_dt", "create_dt", 0, 0, False)

                Call GV.addColumn(pgrdPatBodyStatus, "update_by", "update_by", 0, 0, False)
                Call GV.addColumn(pgrdPatBodyStatus, "update_dt", "update_dt", 0, 0, False)

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Replaces the shared db field with this staff member's common words and returns it. The
    ''' caller keeps that instance even after the next Refresh/Get call replaces the field.
    ''' </summary>
    Public Function RefreshCommonWord(psStaffNo As String) As clsDB
        db = New clsDB(clsSQL.RefreshCommonWord(psStaffNo))
        Return db
    End Function

    ''' <summary>
    ''' Copies delimiter_word from each result row into a string array, in query order. With zero
    ''' rows the array is declared with an upper bound of -1, which gives an empty array rather than
    ''' an error.
    ''' </summary>
    Public Function RefreshDelimiter() As String()
        db = New clsDB(clsSQL.RefreshDelimiter())
        Dim delimiter(db.DataView.Count - 1) As String

        For i As Integer = 0 To db.DataView.Count - 1
            delimiter(i) = db.DataView(i)("delimiter_word")
        Next

        Return delimiter
    End Function

    ''' <summary>
    ''' Passes every argument, including piCase (4 when omitted), straight to the SQL builder and
    ''' runs the statement on the caller's pdbSave. False comes back when the statement reports
    ''' failure or when an exception is caught and passed to EL.errLog. Several other write methods
    ''' below use this same shape.
    ''' </summary>
    Public Function UpdateCommonWord(psAction As String, psStaffNo As String, psID As String, psType As String, psContent As String, pdbSave As clsDB, Optional ByVal piCase As Integer = 4) As Boolean
        Try
            If pdbSave.bExNonQuery(clsSQL.UpdateCommonWords(psAction, psStaffNo, psID, psType, psContent, piCase)) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the shared db field with the patient lookup, passing encryptKey to the builder
    ''' along with the patient number.
    ''' </summary>
    Public Function RefreshPatInfo(sPatNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_RefreshPatInfo(sPatNo, encryptKey))
        Return db
    End Function

    ''' <summary>
    ''' Same pattern as RefreshPatInfo, without encryptKey.
    ''' </summary>
    Public Function RefreshPatPreg(sPatNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetPregnantInfo(sPatNo))
        Return db
    End Function

    Public Function RefreshPatAllergy(sPatNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetPatallergy(sPatNo))
        Return db
    End Function

    ''' <summary>
    ''' Consultation lookup; like RefreshPatInfo, it hands encryptKey to the builder.
    ''' </summary>
    Public Function RefreshConsultInfo(sConsultNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetConsultInfo(sConsultNo, encryptKey))
        Return db
    End Function

    ''' <summary>
    ''' Counts days between two dates, where each TT flag adjusts the count by half a day. For a
    ''' Monday-to-Wednesday span (difference 2): StartTT 1 with EndTT 0 gives 2; StartTT 0 with
    ''' EndTT 1 gives 3; equal flags give 2.5. On the same date, 0 then 1 gives 1, equal flags give
    ''' 0.5, and 1 then 0 matches no branch, so it gives 0. An end date before the start matches
    ''' nothing and also yields 0. The catch has no Return, so an exception yields the Double
    ''' default of 0.
    ''' </summary>
    Public Function ValidateSLDate(StartDate As Date, StartTT As Integer, EndDate As Date, EndTT As Integer) As Double
        Try
            Dim TT As Double = 0
            If DateDiff(DateInterval.Day, StartDate, EndDate) > 0 And StartTT = 1 And EndTT = 0 Then
                TT = DateDiff(DateInterval.Day, StartDate, EndDate) 'half-full
            ElseIf DateDiff(DateInterval.Day, StartDate, EndDate) > 0 And StartTT = 0 And EndTT = 1 Then
                TT = DateDiff(DateInterval.Day, StartDate, EndDate) + 1 'full-full
            ElseIf DateDiff(DateInterval.Day, StartDate, EndDate) > 0 And StartTT = EndTT Then
                TT = DateDiff(DateInterval.Day, StartDate, EndDate) + 0.5 'same-time
            ElseIf DateDiff(DateInterval.Day, StartDate, EndDate) = 0 And StartTT = 0 And EndTT = 1 Then
                TT = 1 ''full-full day
            ElseIf DateDiff(DateInterval.Day, StartDate, EndDate) = 0 And StartTT = EndTT Then
                TT = 0.5
            End If
            ' Clamps any negative result to zero before returning.
            If TT < 0 Then
                TT = 0
            End If
            Return TT
        Catch ex As Exception
        End Try
    End Function
     
    ''' <summary>
    ''' Sends the patient flags, history text and optional blood value (empty when omitted) to the
    ''' builder as one statement on dbSave.
    ''' </summary>
    Public Function UpdatePatient(bReEdit As Boolean, bG6PD As Boolean, bPregnant As Boolean, _
                                  sPregCount As String, sPatHistory As String, sPatNo As String, _
                                  sStaffName As String, dbSave As clsDB, Optional psPatBlood As String = "") As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdatePatient(bReEdit, bG6PD, bPregnant, sPregCount, sPatHistory, sPatNo, sStaffName, psPatBlood)) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the shared db field with the patient's latest pregnancy query.
    ''' </summary>
    Public Function GetCountPreg(sPatNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetLastPregnant(sPatNo))
        Return db
    End Function

    ''' <summary>
    ''' Inserts one pregnancy record for the patient through dbSave, returning False on failure or a
    ''' logged exception.
    ''' </summary>
    Public Function InsertPregnant(sPatNo As String, sPatPeriod As String, sStaffName As String, dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertPregnant(sPatNo, sPatPeriod, sStaffName)) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    Public Function UpdatePatPregnant(sPatNo As String, dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdatePregnant(sPatNo)) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the shared db field with the highest pregnancy ID query for the patient.
    ''' </summary>
    Public Function GetMaxPreg(sPatNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetMaxPregnantID(sPatNo))
        Return db
    End Function

    ''' <summary>
    ''' Only "END" and "PERIOD" run the update. Both branches make the same call, so the builder
    ''' receives sEndPeriod to tell them apart. Any other value executes nothing and still returns
    ''' True.
    ''' </summary>
    Public Function UpdatePregnantDate(sStaffName As String, sPregnantID As String, sPatPeriod As String, sEndPeriod As String, dbSave As clsDB) As Boolean
        Try
            If sEndPeriod = "END" Then
                If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdatePregnantDate(sStaffName, sPregnantID, sPatPeriod, sEndPeriod)) = False Then
                    Return False
                End If
            ElseIf sEndPeriod = "PERIOD" Then
                If dbSave.bExNonQuery(clsSQL.frmConsultation_UpdatePregnantDate(sStaffName, sPregnantID, sPatPeriod, sEndPeriod)) = False Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the RowFilter on the caller's view first, so every allergy row is inserted, not just
    ''' the visible ones; the filter stays cleared afterwards. The loop issues one insert per row
    ''' and stops at the first failure. Inserts before the failure have already run on dbSave, and
    ''' the method only inserts.
    ''' </summary>
    Public Function UpdatePatAllergy(sPatNo As String, sStaffName As String, dvPatAllergyItem As DataView, dbSave As clsDB) As Boolean
        Try
            dvPatAllergyItem.RowFilter = ""
            For i As Integer = 0 To dvPatAllergyItem.Count - 1
                If dbSave.bExNonQuery(clsSQL.frmConsultation_InsertAllergyItem(sPatNo, dvPatAllergyItem.Item(i)("patAllergy_herb").ToString, sStaffName)) = False Then
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' One statement keyed on the patient number, run on dbSave.
    ''' </summary>
    Public Function DeletePatAllergy(sPatNo As String, dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteAllergyItem(sPatNo)) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the view's RowFilter so the builder sees every consultation row, then runs the single
    ''' command it returns. True comes back only on success. A reported failure reaches no Return,
    ''' so the function yields the Boolean default, False.
    ''' </summary>
    Public Function SaveCentralize(psConsultNo As String, psPatNo As String, psRegNo As String, psStaffNo As String, psStaffName As String, psCMPCode As String,
                                   pdvConsult As DataView, pdtConsultDt As Date, psCreateBy As String, pdtCreateDt As Date, ByRef dbSave As clsDB,
                                   Optional psRedispenseStaff As String = "", Optional psReDispStaffNo As String = "", Optional psAppliedPresNo As String = "") As Boolean
        Try
            ' The command comes back from the builder already prepared, so this method only
            ' chooses when to execute it.
            Dim cmd As MySqlCommand

            pdvConsult.RowFilter = ""

            cmd = clsSQL.frmConsultation_InsertCentralize(psConsultNo, psPatNo, psRegNo, psStaffNo, psStaffName, psCMPCode, pdvConsult, pdtConsultDt, psCreateBy, pdtCreateDt, encryptKey, psRedispenseStaff, psReDispStaffNo)
            If dbSave.bExNonQuery(cmd) Then
                Return True
            End If


        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same shape as SaveCentralize, with a different builder. The filter is cleared, one command
    ''' runs, and both failure and a logged exception end in False.
    ''' </summary>
    Public Function SaveDiagnosis(psConsultNo As String, psPatNo As String, psRegNo As String, psStaffNo As String, psStaffName As String, psCMPCode As String,
                                  pdvConsult As DataView, pdtConsultDt As Date, psCreateBy As String, pdtCreateDt As Date, ByRef dbSave As clsDB,
                                  Optional psRedispenseStaff As String = "", Optional psReDispStaffNo As String = "", Optional psAppliedPresNo As String = "") As Boolean
        Try
            Dim cmd As MySqlCommand
            pdvConsult.RowFilter = ""

            cmd = clsSQL.frmConsultation_InsertDiagnosis(psConsultNo, psPatNo, psRegNo, psStaffNo, psStaffName, psCMPCode, pdvConsult, pdtConsultDt, psCreateBy, pdtCreateDt, encryptKey, psRedispenseStaff, psReDispStaffNo)
            If dbSave.bExNonQuery(cmd) Then
                Return True
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Passes the therapist name in all three languages and the massage rows to the builder. The
    ''' caller's RowFilter is not touched here.
    ''' </summary>
    Public Function SaveMassage(psConsultNo As String, psRegNo As String,
                                psStaffName_tc As String, psStaffName_sc As String, psStaffName_en As String,
                                pdvMassage As DataView, psCreateBy As String, pdtCreateDt As Date, ByRef dbSave As clsDB) As Boolean
        Try
            Dim cmd As MySqlCommand

            cmd = clsSQL.InsertMassage(psConsultNo, psRegNo, psStaffName_tc, psStaffName_sc, psStaffName_en, pdvMassage, psCreateBy, pdtCreateDt)
            If dbSave.bExNonQuery(cmd) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True only when the delete reports success; otherwise execution falls through to the default
    ''' False.
    ''' </summary>
    Public Function DeleteDiagnosis(sConsultNo As String, dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.frmConsultation_DeleteDiagnosis(sConsultNo)) Then
                Return True
            End If


        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same fall-through pattern as DeleteDiagnosis, for massage rows of the consultation.
    ''' </summary>
    Public Function DeleteMassage(sConsultNo As String, dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.DeleteMassage(sConsultNo)) Then
                Return True
            End If


        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the shared db field with this staff member's personal settings.
    ''' </summary>
    Public Function GetPersonalSetting(sStaffNo As String) As clsDB
        db = New clsDB(clsSQL.frmConsultation_GetPersonalSetting(sStaffNo))
        Return db
    End Function

    ''' <summary>
    ''' Uses a local clsDB, so the shared field stays untouched. If count_id is 0, it returns False
    ''' and leaves psConsultNo as the caller passed it. Otherwise a second query fills psConsultNo
    ''' with the existing consult_id and returns True.
    ''' </summary>
    Public Function bChkEdit(sRegNo As String, ByRef psConsultNo As String) As Boolean
        Try
            Dim db As clsDB = New clsDB

            If db.sExReader(clsSQL.frmConsultation_CheckPK(sRegNo), "count_id") = 0 Then
                Return False
            End If

            psConsultNo = db.sExReader(clsSQL.frmConsultation_GetReEditPK(sRegNo), "consult_id")
            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles four table names. Any other value assigns nothing and returns whatever the shared db
    ''' field held from its last use, which getCreateUpdate then reads.
    ''' </summary>
    Public Function GetCU(sTable As String, psConsultno As String) As clsDB
        Select Case sTable
            Case "consult"
                db = New clsDB(clsSQL.frmConsultation_GetConsultCU(psConsultno))
            Case "pres"
                db = New clsDB(clsSQL.frmConsultation_GetPresCU(psConsultno))
            Case "acup"
                db = New clsDB(clsSQL.frmConsultation_GetAcupCU(psConsultno))
            Case "image"
                db = New clsDB(clsSQL.frmConsultation_GetImageCU(psConsultno))
        End Select
        Return db
    End Function

    ''' <summary>
    ''' Report numbers 1 to 3 pick the column: arrival, sick-leave or pregnancy remark. That name is
    ''' passed both to the builder and as the field to read back. Any other number returns an empty
    ''' string without a query.
    ''' </summary>
    Public Function GetRemark(pRegNo As String, piRepotNo As Integer) As String
        Dim sRemark As String = ""
        Select Case piRepotNo
            Case 1
                sRemark = db.sExReader(clsSQL.frmConsultation_GetRemark(pRegNo, "consult_arrival_remark", encryptKey), "consult_arrival_remark")
            Case 2
                sRemark = db.sExReader(clsSQL.frmConsultation_GetRemark(pRegNo, "consult_sick_leave_remark", encryptKey), "consult_sick_leave_remark")
            Case 3
                sRemark = db.sExReader(clsSQL.frmConsultation_GetRemark(pRegNo, "consult_preg_remark", encryptKey), "consult_preg_remark")
        End Select

        Return sRemark
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes so the remark stays inside its quoted MySQL literal,
    ''' e.g. O'Brien becomes O''Brien. The text is then wrapped in AES_ENCRYPT with encryptKey. It
    ''' runs on the shared db field, not on a caller's dbSave. An unknown report number returns True
    ''' without running anything.
    ''' </summary>
    Public Function UpdateRemark(pRegNo As String, piRepotNo As Integer, psRemark As String) As Boolean

        Dim sRemark As String = Replace(Replace(psRemark, "\", "\\"), "'", "''")

        Select Case piRepotNo
            Case 1
                If Not db.bExNonQuery(clsSQL.frmConsultation_UpdateRemark(pRegNo, "consult_arrival_remark = AES_ENCRYPT('" & sRemark & "', '" & encryptKey & "')")) Then
                    Return False
                End If
            Case 2
                If Not db.bExNonQuery(clsSQL.frmConsultation_UpdateRemark(pRegNo, "consult_sick_leave_remark = AES_ENCRYPT('" & sRemark & "', '" & encryptKey & "')")) Then
                    Return False
                End If
            Case 3
                If Not db.bExNonQuery(clsSQL.frmConsultation_UpdateRemark(pRegNo, "consult_preg_remark = AES_ENCRYPT('" & sRemark & "', '" & encryptKey & "')")) Then
                    Return False
                End If
        End Select

        Return True
    End Function
    ''' <summary>
    ''' Overwrites the shared db field with the patient's body-status history.
    ''' </summary>
    Public Function RefreshPatBodyStatus(psPatNo As String) As clsDB
        db = New clsDB(clsSQL.RefreshPatBodyStatus(psPatNo))
        Return db
    End Function

    ''' <summary>
    ''' Hands the whole table of new readings to the builder, which produces one statement run
    ''' through dbSave.
    ''' </summary>
    Public Function UpdatePatBodyStatus(pdtNewPatBodyStat As DataTable, ByRef dbSave As clsDB) As Boolean
        Try
            If dbSave.bExNonQuery(clsSQL.UpdatePatBodyStatus(pdtNewPatBodyStat)) = False Then
                Return False
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The query runs even for an empty ID; the rows are then cleared, so the caller gets the
    ''' result's columns with no rows. On an exception the error is logged and a new DataTable with
    ''' no columns is returned.
    ''' </summary>
    Public Function dtAppointment(ByVal psRegID As String) As DataTable
        Try
            Dim db As clsDB = New clsDB(clsSQL.fetchRegistration(psRegID))
            If psRegID = "" Then
                db.DataTable.Rows.Clear()
            End If
            Return db.DataTable
        Catch ex As Exception
            EL.errLog(ex)
            Return New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of pdt, so an empty table throws and gives False. A new reg_id
    ''' comes from generateAppRegID, and an empty ID stops the method before any write. The
    ''' registration is inserted, then linked to the consultation with its start time; True only
    ''' when both succeed. Exceptions give False without reaching EL.errLog.
    ''' </summary>
    Public Function bInsertAppointment(ByVal psConsultID As String, ByVal psStaff As String, ByVal psStaffSc As String, ByVal psStaffEn As String, ByVal pdt As DataTable, ByRef dbSave As clsDB) As Boolean
        Dim dr As DataRow
        Dim strRegId As String = ""

        Try
            dr = pdt.Rows(0)
            strRegId = generateAppRegID()
            If strRegId = "" Then
                Return False
            End If

            ' Start and end times are reformatted as "yyyy/MM/dd HH:mm:ss". The link statement
            ' runs only after the insert succeeds, so a failed link leaves the insert already
            ' executed through dbSave.
            If dbSave.bExNonQuery(clsSQL.insertReg(strRegId, dr("pat_id").ToString.Trim, dr("staff_id").ToString.Trim, dr("reg_cmp_name_tc").ToString.Trim, dr("reg_cmp_name_sc").ToString.Trim, dr("reg_cmp_name_en").ToString.Trim, dr("reg_cmp_code").ToString.Trim, psStaff, psStaffSc, psStaffEn, CDate(dr("reg_start_time")).ToString("yyyy/MM/dd HH:mm:ss"), CDate(dr("reg_end_time")).ToString("yyyy/MM/dd HH:mm:ss"), dr("reg_location_id").ToString.Trim, dr("room_id").ToString.Trim)) Then
                If dbSave.bExNonQuery(clsSQL.updateAppointment(psConsultID, strRegId, CDate(dr("reg_start_time")).ToString("yyyy/MM/dd HH:mm:ss"))) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reuses the row's existing reg_id instead of generating one. It passes the literals "1" and
    ''' "1" where bDeleteAppointment passes "10" and "0", then refreshes the consultation link with
    ''' the new start time.
    ''' </summary>
    Public Function bUpdateAppointment(ByVal psConsultID As String, ByVal psStaff As String, ByVal pdt As DataTable, ByRef dbSave As clsDB) As Boolean
        Dim dr As DataRow

        Try
            dr = pdt.Rows(0)


            If dbSave.bExNonQuery(clsSQL.updateReg(dr("reg_id").ToString.Trim, dr("staff_id").ToString.Trim,
                                                   dr("reg_cmp_name_tc").ToString.Trim, dr("reg_cmp_name_sc").ToString.Trim, dr("reg_cmp_name_en").ToString.Trim, dr("reg_cmp_code").ToString.Trim, psStaff,
                                                   CDate(dr("reg_start_time")).ToString("yyyy/MM/dd HH:mm:ss"),
                                                   CDate(dr("reg_end_time")).ToString("yyyy/MM/dd HH:mm:ss"),
                                                   "1", "1",
                                                   dr("reg_location_id").ToString.Trim, dr("room_id").ToString.Trim)) Then
                If dbSave.bExNonQuery(clsSQL.updateAppointment(psConsultID, dr("reg_id").ToString.Trim, CDate(dr("reg_start_time")).ToString("yyyy/MM/dd HH:mm:ss"))) Then
                    Return True
                End If

            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Blanks every registration detail except the staff name and passes "10" and "0". It then
    ''' clears the consultation's link by sending an empty registration ID and time; both statements
    ''' must succeed for True.
    ''' </summary>
    Public Function bDeleteAppointment(ByVal psConsultID As String, ByVal psRegID As String, ByVal psStaff As String, ByRef dbSave As clsDB) As Boolean

        Try
            If dbSave.bExNonQuery(clsSQL.updateReg(psRegID, "", "", "", "", "", psStaff, "", "", "10", "0", "", "")) Then
                If dbSave.bExNonQuery(clsSQL.updateAppointment(psConsultID, "", "")) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks for a candidate key and retries while it already exists in registration.reg_id, at most
    ''' 50 more times. After that limit the last candidate is returned whether or not it is taken.
    ''' Any exception gives an empty string, which bInsertAppointment treats as a stop.
    ''' </summary>
    Private Function generateAppRegID() As String
        Dim db As clsDB = New clsDB()
        Dim strId As String = ""
        Dim count As Integer = 0

        Try
            strId = db.sGetPrimaryKey("reg_id")

            While db.bHasPrimaryKey("registration", "reg_id", strId) And count < 50
                strId = db.sGetPrimaryKey("reg_id")
                count = count + 1
            End While

            Return strId

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns consult_id from the first result row. With no rows the index access throws, the
    ''' error is logged, and an empty string is returned.
    ''' </summary>
    Public Function getConsultID(ByVal psRegID As String) As String
        Try
            Dim db As clsDB = New clsDB(clsSQL.frmConsultation_GetConsultID(psRegID))

            Return db.DataView(0)("consult_id").ToString
        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Runs one void statement with staff and reason on the caller's pdb; failure or a logged
    ''' exception gives False.
    ''' </summary>
    Public Function voidConsult(pdb As clsDB, psRegID As String, psStaff As String, psReason As String) As Boolean
        Try
            If Not pdb.bExNonQuery(clsSQL.frmConsultation_void(psRegID, psStaff, psReason)) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Builds a local clsDB, so the shared field is not replaced.
    ''' </summary>
    Public Function GetMassageRemark(psConsult As String) As DataView
        Dim db As New clsDB(clsSQL.GetMassageRemark(psConsult))
        Return db.DataView
    End Function
    ''' <summary>
    ''' Same retry scheme as generateAppRegID, against consultation.consult_id, but exceptions are
    ''' passed to EL.errLog before the empty string is returned.
    ''' </summary>
    Public Function generateConsultID() As String
        Dim db As clsDB = New clsDB()
        Dim strId As String = ""
        Dim count As Integer = 0

        Try
            strId = db.sGetPrimaryKey("consult_id")

            While db.bHasPrimaryKey("consultation", "consult_id", strId) And count < 50
                strId = db.sGetPrimaryKey("consult_id")
                count = count + 1
            End While

            Return strId

        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same retry scheme against payment.pay_id.
    ''' </summary>
    Public Function generatePaymentID() As String
        Dim db As clsDB = New clsDB()
        Dim strId As String = ""
        Dim count As Integer = 0

        Try
            strId = db.sGetPrimaryKey("pay_id")

            While db.bHasPrimaryKey("payment", "pay_id", strId) And count < 50
                strId = db.sGetPrimaryKey("pay_id")
                count = count + 1
            End While

            Return strId

        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the given ID when a consultation row with it exists, and a newly generated ID
    ''' otherwise. The value is escaped the same way as in UpdateRemark before being placed in the
    ''' query.
    ''' </summary>
    Public Function isConsultIDExist(ByVal psConsultID As String) As String
        Dim dt As DataTable = New clsDB("SELECT * FROM consultation where consult_id = '" & Replace(Replace(psConsultID, "\", "\\"), "'", "''") & "'").DataTable
        If dt.Rows.Count > 0 Then
            Return psConsultID
        Else
            Return generateConsultID()
        End If

    End Function
    ''' <summary>
    ''' Payment counterpart of isConsultIDExist: an existing pay_id is returned as is, anything else
    ''' gets a new ID.
    ''' </summary>
    Public Function isPayIDExist(ByVal psPayID As String) As String
        Dim dt As DataTable = New clsDB("SELECT * FROM payment where pay_id = '" & Replace(Replace(psPayID, "\", "\\"), "'", "''") & "'").DataTable
        If dt.Rows.Count > 0 Then
            Return psPayID
        Else
            Return generatePaymentID()
        End If

    End Function

    ''' <summary>
    ''' Refreshes each prescription detail row from the current item list and edits pdvPresDtl's
    ''' underlying table in place. A matched herb has its combo, ratio, weight, costs, dispense type
    ''' and stock thresholds overwritten. An unmatched herb is added to a warning list and its row
    ''' deleted. Exceptions are logged and the table's view is returned as far as it got.
    ''' </summary>
    Public Function UpdatePresSetting(pdtItemList As DataTable, pdvPresList As DataView, pdvPresDtl As DataView) As DataView
        Dim presDtl As DataTable = pdvPresDtl.Table
        Dim sWarning As String = ""
        Try
            ' Select() returns an array of rows, so deleting rows inside the loop does not disturb
            ' the iteration.
            For Each dr As DataRow In presDtl.Select()
                If pdtItemList.Select("herb_id = '" & dr("herb_id") & "'").Length > 0 Then
                    Dim drItem As DataRow = pdtItemList.Select("herb_id = '" & dr("herb_id") & "'")(0)
                    dr("presDtl_combo") = drItem("herb_combo")
                    dr("presDtl_ratio") = drItem("herb_ratio")
                    dr("presDtl_weight") = drItem("herb_weight")
                    dr("presDtl_disp_cost") = drItem("herb_disp_cost")
                    dr("presDtl_exp_day_cost") = drItem("herb_exp_day_cost").ToString
                    dr("presDtl_exp_max_unit") = drItem("herb_exp_max_unit").ToString
                    dr("presDtl_exp_unit_cost") = drItem("herb_exp_unit_cost").ToString
                    ' Stock is converted from the item's prescription unit into the unit on this
                    ' detail row for the current language.
                    dr("currentStk_herb_stk") = dConvCurrStk(drItem("herb_id"), dr("presDtl_unit_" & msLang), drItem("currentStk_herb_stk"), pdtItemList)
                    dr("presDtl_dispense") = drItem("herb_type")
                    dr("minstk") = drItem("herb_min_stk")
                    dr("safestk") = drItem("herb_safe_val")
                Else
                    sWarning += dr("herb_id") & " (" & dr("presDtl_name_" & msLang) & ")" & vbCrLf
                    ' Delete removes a newly added row outright and marks any other row as
                    ' deleted. The DefaultView's default row-state filter hides both, so the
                    ' returned view omits them.
                    dr.Delete()
                End If
            Next
            ' The message appears only for "tc", "sc" and "en"; with any other language, missing
            ' items are dropped without a message.
            If sWarning.Length > 0 Then
                Select Case msLang
                    Case "tc"
                        Call MsgBox("以下藥物已被停用或在庫中不存在: " & vbCrLf & sWarning, MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        Call MsgBox("以下药物已被停用或在库中不存在: " & vbCrLf & sWarning, MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        Call MsgBox("The following items were missing: " & vbCrLf & sWarning, MsgBoxStyle.Exclamation, "提示")
                End Select
            End If

            ' Returns the table's DefaultView rather than pdvPresDtl, so any filter or sort set on
            ' the passed view is not carried over.
            Return presDtl.DefaultView

        Catch ex As Exception
            EL.errLog(ex)
            Return presDtl.DefaultView
        End Try

    End Function

    ''' <summary>
    ''' Looks up the herb in the item list; an unknown herb returns 0. If the item's prescription
    ''' unit for the current language equals psCurrUnit, the stock comes back unchanged. Otherwise
    ''' it is converted from that unit to psCurrUnit using herb_ratio. Example: item unit "克",
    ''' detail unit "錢", stock 30 gives 10.
    ''' </summary>
    Public Function dConvCurrStk(psHerbID As String, psCurrUnit As String, pdCurrStk As Double, pdtItemList As DataTable) As Double
        If pdtItemList.Select("herb_id = '" & psHerbID & "'").Length > 0 Then
            If Not Object.Equals(psCurrUnit, pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_pres_unit_" & msLang)) Then
                Return UnitConversion(pdCurrStk, CDbl(pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_ratio")), pdtItemList.Select("herb_id = '" & psHerbID & "'")(0)("herb_pres_unit_" & msLang), psCurrUnit)
            Else
                Return pdCurrStk
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Declares no return type, so Visual Basic treats the result as Object. Grams and qian differ
    ''' by a factor of 3; grams and concentrated grams differ by pdRatio. An unknown source unit
    ''' returns pdQTY directly. A known source with an unknown or identical target unit also returns
    ''' pdQTY. A pdRatio of 0 in a division gives an infinite Double, not an exception.
    ''' </summary>
    Public Function UnitConversion(pdQTY As Double, pdRatio As Double, psFrom As String, psTo As String)
        Dim dResult As Double = 0
        Dim gr As String
        Dim ggr As String
        Dim qc As String
        ' The three unit names must match the stored unit strings for this language exactly;
        ' otherwise the Case Else paths return the quantity unconverted.
        Select Case msLang
            Case "tc"
                gr = "克"
                ggr = "克(濃)"
                qc = "錢"
            Case "sc"
                gr = "克"
                ggr = "克(浓)"
                qc = "钱"
            Case "en"
                gr = "g"
                ggr = "g(Conc.)"
                qc = "qian"
            Case Else
                gr = "克"
                ggr = "克(濃)"
                qc = "錢"

        End Select
        Select Case psFrom
            Case gr
                Select Case psTo
                    Case ggr
                        ' Example: 30 grams with ratio 5 gives 6 concentrated grams.
                        dResult = pdQTY / pdRatio
                    Case qc
                        dResult = pdQTY / 3
                    Case Else
                        dResult = pdQTY
                End Select
            Case ggr
                Select Case psTo
                    Case gr
                        dResult = pdQTY * pdRatio
                    Case qc
                        ' Example: 6 concentrated grams with ratio 5 gives 6 / 3 * 5 = 10 qian.
                        dResult = pdQTY / 3 * pdRatio
                    Case Else
                        dResult = pdQTY
                End Select
            Case qc
                Select Case psTo
                    Case ggr
                        ' Inverse of the case above: 10 qian with ratio 5 gives 10 * 3 / 5 = 6
                        ' concentrated grams.
                        dResult = pdQTY * 3 / pdRatio
                    Case gr
                        dResult = pdQTY * 3
                    Case Else
                        dResult = pdQTY
                End Select
            Case Else
                Return pdQTY
        End Select

        Return dResult

    End Function

    ''' <summary>
    ''' True when the stored genSet_val equals piCurrSetting, and also when no setting row exists.
    ''' False only when a row exists with a different value. The table is copied out of the
    ''' temporary clsDB before it is read.
    ''' </summary>
    Public Function GetPayDispSetting(piCurrSetting As Integer) As Boolean
        Dim dtPaySetting As DataTable
        dtPaySetting = New clsDB(clsSQL.getPayDispSetting).DataTable.Copy

        If dtPaySetting.Rows.Count > 0 Then
            If dtPaySetting.Rows(0)("genSet_val") <> piCurrSetting Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Both parameters are untyped and therefore Object. The query uses psLang, but the fallback
    ''' text follows msLang. An empty result gives "全部" or "All"; otherwise the first row's
    ''' herb_brand is returned. The shared db field is overwritten.
    ''' </summary>
    Public Function sFetchBrandByLang(psBrand, psLang) As String
        db = New clsDB(clsSQL.FetchBrandByLang(psBrand, psLang))
        If db.DataTable.Rows.Count = 0 Then
            Select Case msLang
                Case "tc"
                    Return "全部"
                Case "sc"
                    Return "全部"
                Case "en"
                    Return "All"
                Case Else
                    Return "全部"
            End Select
        Else
            Return db.DataTable.Rows(0)("herb_brand").ToString
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing on an exception without logging, so callers must check for Nothing before
    ''' using the view.
    ''' </summary>
    Public Function fetchCMPInfo(psStaffID As String) As DataView
        Try
            Return New clsDB(clsSQL.fetchCMPInfo(psStaffID)).DataView
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Splits the trimmed genSet_val on semicolons. For example, "a;b;;c" gives four entries
    ''' including an empty one, and an empty value gives one empty string. Exceptions are logged and
    ''' return Nothing. The query runs on the shared db field.
    ''' </summary>
    Public Function getConsultSetting() As String()
        Try
            Return db.sExReader(clsSQL.GetSetting("consult_field"), "genSet_val").Trim.Split(";"c)
        Catch ex As Exception
            EL.errLog(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An existing record keeps its original creator and creation time, falling back to psStaffName
    ''' and Now when a column is DBNull. Only the "consult" table also fills pdtConsultDT, with Now
    ''' as its fallback. When GetCU finds no row, the record is treated as new: creator psStaffName,
    ''' time Now, and pdtConsultDT left unchanged.
    ''' </summary>
    Public Sub getCreateUpdate(psTable As String, psSaveConsultNo As String, psStaffName As String, ByRef psCreateBy As String, ByRef pdtCreateDt As Date, Optional ByRef pdtConsultDT As Date = Nothing)

        Dim dt As DataTable = GetCU(psTable, psSaveConsultNo).DataTable

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Select Case psTable
                Case "consult"
                    ' IIf evaluates both arguments before choosing, so Now and the column value
                    ' are both read whichever branch applies.
                    pdtConsultDT = IIf(dt.Rows(0)("consult_dt").Equals(System.DBNull.Value), Now, dt.Rows(0)("consult_dt"))
                    psCreateBy = IIf(dt.Rows(0)("create_by").Equals(System.DBNull.Value), psStaffName, dt.Rows(0)("create_by"))
                    pdtCreateDt = IIf(dt.Rows(0)("create_dt").Equals(System.DBNull.Value), Now, dt.Rows(0)("create_dt"))
                Case Else
                    psCreateBy = IIf(dt.Rows(0)("create_by").Equals(System.DBNull.Value), psStaffName, dt.Rows(0)("create_by"))
                    pdtCreateDt = IIf(dt.Rows(0)("create_dt").Equals(System.DBNull.Value), Now, dt.Rows(0)("create_dt"))
            End Select

        Else 'create save records
            psCreateBy = psStaffName
            pdtCreateDt = Now
        End If

    End Sub
    ''' <summary>
    ''' An empty or null pay number is treated as a new record even if the query returned rows. The
    ''' creator and time fall back to psStaffName and Now in the same way as getCreateUpdate.
    ''' </summary>
    Public Sub getPayCreateUpdate(psSavePayNo As String, psStaffName As String, ByRef psCreateBy As String, ByRef pdtCreateDt As Date)
        Dim dt As DataTable = GetPaymentCU(psSavePayNo).DataTable
        If Not dt Is Nothing AndAlso Not String.IsNullOrEmpty(psSavePayNo) AndAlso dt.Rows.Count > 0 Then
            psCreateBy = IIf(dt.Rows(0)("create_by").Equals(System.DBNull.Value), psStaffName, dt.Rows(0)("create_by"))
            pdtCreateDt = IIf(dt.Rows(0)("create_dt").Equals(System.DBNull.Value), Now, dt.Rows(0)("create_dt"))
        Else 'create save records
            psCreateBy = psStaffName
            pdtCreateDt = Now
        End If
    End Sub
    ''' <summary>
    ''' Reloads the shared db field through setClsDB on its own connection instead of creating a new
    ''' instance. Any result previously held in db is replaced.
    ''' </summary>
    Private Function GetPaymentCU(sSavePayNo As String) As clsDB
        db.setClsDB(clsSQL.GetPaymentCU(sSavePayNo), db.Connection)
        Return db
    End Function
End Class
