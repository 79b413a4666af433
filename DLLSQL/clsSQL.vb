'The SQL of the consultation screen. Each function returns a MySqlCommand with its values as
'parameters and no connection; clsDB runs it. Only names that the code chooses go into the text.
Public Class clsSQL

    Private Function Cmd(psSql As String, ParamArray pNameValues() As Object) As MySqlCommand
        Dim c As New MySqlCommand(psSql)
        ' Stepping by two up to Length - 2 reads whole pairs only, so an unpaired trailing name is
        ' ignored and an empty list adds no parameters.
        For i As Integer = 0 To pNameValues.Length - 2 Step 2
            c.Parameters.AddWithValue(pNameValues(i), pNameValues(i + 1))
        Next
        Return c
    End Function

    ''' <summary>
    ''' Nothing or "" becomes DBNull, so the column is stored as NULL rather than as empty text; any
    ''' other value passes through unchanged.
    ''' </summary>
    Private Function EmptyToNull(psValue As String) As Object
        Return If(String.IsNullOrEmpty(psValue), DBNull.Value, psValue)
    End Function

    'Common words, delimiters and settings

    Public Function RefreshCommonWord(psStaffNo As String) As MySqlCommand
        ' Grouped by type, most-used words first within each type, with the id breaking ties so
        ' the order stays the same between refreshes.
        Return Cmd("SELECT cmpWord_id, cmpWord_type, cmpWord_content, cmpWord_count FROM cmp_common_words " &
                   "WHERE staff_id = @staff ORDER BY cmpWord_type, cmpWord_count DESC, cmpWord_id", "@staff", psStaffNo)
    End Function

    ''' <summary>
    ''' psAction picks the statement. All four parameters are bound on every call, and each
    ''' statement uses only the ones it names.
    ''' </summary>
    Public Function UpdateCommonWords(psAction As String, psStaffNo As String, psID As String, psType As String, psContent As String, piCase As Integer) As MySqlCommand
        Dim sSql As String = ""
        Select Case psAction
            Case "INSERT"
                ' A new word starts with a usage count of zero, which the COUNT action raises.
                sSql = "INSERT INTO cmp_common_words (staff_id, cmpWord_type, cmpWord_content, cmpWord_count) VALUES (@staff, @type, @content, 0)"
            Case "UPDATE"
                sSql = "UPDATE cmp_common_words SET cmpWord_type = @type, cmpWord_content = @content WHERE cmpWord_id = @id"
            Case "DELETE"
                sSql = "DELETE FROM cmp_common_words WHERE cmpWord_id = @id"
            Case "COUNT"
                ' The increment happens in the database, so RefreshCommonWord moves a word up as
                ' it is used more.
                sSql = "UPDATE cmp_common_words SET cmpWord_count = cmpWord_count + 1 WHERE cmpWord_id = @id"
        End Select
        ' An unknown action leaves the text empty, and bExNonQuery returns True for an empty
        ' command without opening the connection.
        Return Cmd(sSql, "@staff", psStaffNo, "@id", psID, "@type", psType, "@content", psContent)
    End Function

    Public Function RefreshDelimiter() As MySqlCommand
        Return Cmd("SELECT delimiter_word FROM delimiter")
    End Function

    Public Function GetSetting(psName As String) As MySqlCommand
        ' Reads the row of general_setting with this name; the value comes back in column
        ' genSet_val, or no row comes back if the name is absent.
        Return Cmd("SELECT genSet_val FROM general_setting WHERE genSet_name = @name", "@name", psName)
    End Function

    Public Function getPayDispSetting() As MySqlCommand
        ' GetSetting with the pay_disp name.
        Return GetSetting("pay_disp")
    End Function

    Public Function frmConsultation_GetPersonalSetting(psStaffNo As String) As MySqlCommand
        ' Every column of the staff member's personal_setting rows.
        Return Cmd("SELECT * FROM personal_setting WHERE staff_id = @staff", "@staff", psStaffNo)
    End Function

    Public Function FetchBrandByLang(psBrand As String, psLang As String) As MySqlCommand
        ' Finds the brand whose tc, sc or en name equals psBrand and returns its name in the
        ' psLang column, aliased herb_brand. psLang becomes part of a column name, so it must be
        ' one of the suffixes the table has.
        Return Cmd("SELECT brand_name_" & psLang & " AS herb_brand FROM herb_brand " &
                   "WHERE @brand IN (brand_name_tc, brand_name_sc, brand_name_en)", "@brand", psBrand)
    End Function

    Public Function fetchCMPInfo(psStaffID As String) As MySqlCommand
        ' All three name forms and the code of one staff member.
        Return Cmd("SELECT staff_id, cmp_name_tc, cmp_name_sc, cmp_name_en, cmp_code FROM staff WHERE staff_id = @staff", "@staff", psStaffID)
    End Function

    'Patient, pregnancy, allergy and body status

    Public Function frmConsultation_RefreshPatInfo(psPatNo As String, psKey As String) As MySqlCommand
        ' The name is stored encrypted: AES_DECRYPT with psKey returns bytes, and CAST to CHAR
        ' turns them back into text.
        Return Cmd("SELECT pat_id, CAST(AES_DECRYPT(pat_name, @key) AS CHAR) AS pat_name, pat_g6pd, pat_pregnant, " &
                   "pat_preg_count, pat_history, pat_blood FROM patient WHERE pat_id = @pat", "@pat", psPatNo, "@key", psKey)
    End Function

    'An empty blood group leaves the stored one.
    Public Function frmConsultation_UpdatePatient(pbReEdit As Boolean, pbG6PD As Boolean, pbPregnant As Boolean, psPregCount As String,
                                                  psPatHistory As String, psPatNo As String, psStaffName As String, psPatBlood As String) As MySqlCommand
        ' NULLIF turns an empty @blood into NULL and COALESCE then falls back to the current
        ' pat_blood, so "" keeps the stored group while "A" replaces it. The other patient fields
        ' are overwritten on every call.
        Return Cmd("UPDATE patient SET pat_g6pd = @g6pd, pat_pregnant = @pregnant, pat_preg_count = @count, pat_history = @history, " &
                   "pat_blood = COALESCE(NULLIF(@blood, ''), pat_blood), update_by = @by, update_dt = NOW() WHERE pat_id = @pat",
                   "@g6pd", pbG6PD, "@pregnant", pbPregnant, "@count", psPregCount, "@history", psPatHistory,
                   "@blood", psPatBlood, "@by", psStaffName, "@pat", psPatNo)
    End Function

    Public Function frmConsultation_GetPregnantInfo(psPatNo As String) As MySqlCommand
        ' All pregnancies of the patient, in preg_id order.
        Return Cmd("SELECT * FROM pregnant WHERE pat_id = @pat ORDER BY preg_id", "@pat", psPatNo)
    End Function

    Public Function frmConsultation_GetLastPregnant(psPatNo As String) As MySqlCommand
        ' The same rows in reverse, limited to one: the latest pregnancy, or no row.
        Return Cmd("SELECT * FROM pregnant WHERE pat_id = @pat ORDER BY preg_id DESC LIMIT 1", "@pat", psPatNo)
    End Function

    Public Function frmConsultation_GetMaxPregnantID(psPatNo As String) As MySqlCommand
        ' MAX over no rows still yields one row, with preg_id NULL, rather than an empty result.
        Return Cmd("SELECT MAX(preg_id) AS preg_id FROM pregnant WHERE pat_id = @pat", "@pat", psPatNo)
    End Function

    Public Function frmConsultation_InsertPregnant(psPatNo As String, psPatPeriod As String, psStaffName As String) As MySqlCommand
        ' An empty last-period date is stored as NULL.
        Return Cmd("INSERT INTO pregnant (pat_id, preg_last_period, create_by, create_dt) VALUES (@pat, @period, @by, NOW())",
                   "@pat", psPatNo, "@period", EmptyToNull(psPatPeriod), "@by", psStaffName)
    End Function

    Public Function frmConsultation_UpdatePregnant(psPatNo As String) As MySqlCommand
        ' Recounts the patient's pregnancy rows into pat_preg_count, so it must run after
        ' InsertPregnant for the count to include the new row.
        Return Cmd("UPDATE patient SET pat_preg_count = (SELECT COUNT(*) FROM pregnant WHERE pat_id = @pat) WHERE pat_id = @pat", "@pat", psPatNo)
    End Function

    'psEndPeriod "END" sets the end date, "PERIOD" the last period.
    Public Function frmConsultation_UpdatePregnantDate(psStaffName As String, psPregnantID As String, psDate As String, psEndPeriod As String) As MySqlCommand
        ' The comparison is exact: "PERIOD", "" or "end" all update preg_last_period. An empty
        ' date sets the chosen column to NULL.
        Return Cmd("UPDATE pregnant SET " & If(psEndPeriod = "END", "preg_end_dt", "preg_last_period") &
                   " = @date, update_by = @by, update_dt = NOW() WHERE preg_id = @id",
                   "@date", EmptyToNull(psDate), "@by", psStaffName, "@id", psPregnantID)
    End Function

    Public Function frmConsultation_GetPatallergy(psPatNo As String) As MySqlCommand
        ' All allergy rows of the patient, in id order.
        Return Cmd("SELECT * FROM patAllergy WHERE pat_id = @pat ORDER BY patAllergy_id", "@pat", psPatNo)
    End Function

    Public Function frmConsultation_InsertAllergyItem(psPatNo As String, psHerb As String, psStaffName As String) As MySqlCommand
        ' One row per herb; the same herb can be added again, since nothing here checks for it.
        Return Cmd("INSERT INTO patAllergy (pat_id, patAllergy_herb, create_by, create_dt) VALUES (@pat, @herb, @by, NOW())",
                   "@pat", psPatNo, "@herb", psHerb, "@by", psStaffName)
    End Function

    Public Function frmConsultation_DeleteAllergyItem(psPatNo As String) As MySqlCommand
        ' Removes every allergy row of the patient at once, not a single herb.
        Return Cmd("DELETE FROM patAllergy WHERE pat_id = @pat", "@pat", psPatNo)
    End Function

    Public Function RefreshPatBodyStatus(psPatNo As String) As MySqlCommand
        ' Newest record first; records with the same creation time put the higher id first.
        Return Cmd("SELECT * FROM patient_status WHERE pat_id = @pat ORDER BY patStat_create_dt DESC, patStat_id DESC", "@pat", psPatNo)
    End Function

    'Inserts the Added rows, updates the Modified ones and deletes the Deleted ones, in one command.
    Public Function UpdatePatBodyStatus(pdt As DataTable) As MySqlCommand
        ' Columns written for Added and Modified rows. patStat_id is not among them, so an insert
        ' leaves it to the database and an update never changes it.
        Dim cols() As String = {"pat_id", "patStat_create_dt", "patStat_tall", "patStat_weight", "patStat_upper_blood_pressure",
                                "patStat_lower_blood_pressure", "patStat_breath", "patStat_pulsation", "create_by", "create_dt", "update_by", "update_dt"}
        ' The text starts empty; each changed row appends one statement ending in ";", so the
        ' whole batch runs in a single ExecuteNonQuery.
        Dim c As MySqlCommand = Cmd("")
        ' r suffixes every parameter name, so the first row uses @pat_id0 and @id0, the second
        ' @pat_id1 and @id1, and names never clash within the batch.
        Dim r As Integer = 0
        ' Unchanged rows add no statement, but r still advances for them, so the numbering can
        ' skip values.
        For Each dr As DataRow In pdt.Rows
            Dim names As New List(Of String)
            For Each col As String In cols
                names.Add("@" & col & r)
                ' Values are bound only for Added and Modified rows, because the current values of
                ' a Deleted row cannot be read.
                If dr.RowState = DataRowState.Added OrElse dr.RowState = DataRowState.Modified Then c.Parameters.AddWithValue(names.Last, dr(col))
            Next
            Select Case dr.RowState
                Case DataRowState.Added
                    c.CommandText &= "INSERT INTO patient_status (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", names) & ");"
                Case DataRowState.Modified
                    ' Pairs each column with its parameter by position; for the third row this
                    ' gives "pat_id = @pat_id2, patStat_create_dt = @patStat_create_dt2, ...".
                    c.CommandText &= "UPDATE patient_status SET " & String.Join(", ", cols.Select(Function(col, i) col & " = " & names(i))) &
                                     " WHERE patStat_id = @id" & r & ";"
                Case DataRowState.Deleted
                    c.CommandText &= "DELETE FROM patient_status WHERE patStat_id = @id" & r & ";"
            End Select
            If dr.RowState = DataRowState.Modified OrElse dr.RowState = DataRowState.Deleted Then
                ' The Original version is used because a Deleted row has no current values, and it
                ' still matches the stored row when the id cell was edited.
                c.Parameters.AddWithValue("@id" & r, dr("patStat_id", DataRowVersion.Original))
            End If
            r += 1
        Next
        ' With no Added, Modified or Deleted rows the text stays empty, which bExNonQuery treats
        ' as nothing to run.
        Return c
    End Function

    'Consultation

    Public Function frmConsultation_CheckPK(psRegNo As String) As MySqlCommand
        ' Counts only consultations that are not voided, so after a void the registration no
        ' longer counts as consulted.
        Return Cmd("SELECT COUNT(*) AS count_id FROM consultation WHERE reg_id = @reg AND consult_void = 0", "@reg", psRegNo)
    End Function

    Public Function frmConsultation_GetReEditPK(psRegNo As String) As MySqlCommand
        ' The registration's consultation that is not voided, or no row.
        Return Cmd("SELECT consult_id FROM consultation WHERE reg_id = @reg AND consult_void = 0", "@reg", psRegNo)
    End Function

    Public Function frmConsultation_GetConsultID(psRegNo As String) As MySqlCommand
        ' Runs the same query as frmConsultation_GetReEditPK.
        Return frmConsultation_GetReEditPK(psRegNo)
    End Function

    'Inserts the consultation row, or updates it when the id is there (re-edit), keeping its creator.
    Public Function frmConsultation_InsertCentralize(psConsultNo As String, psPatNo As String, psRegNo As String, psStaffNo As String, psStaffName As String,
                                                     psCMPCode As String, pdvConsult As DataView, pdtConsultDt As Date, psCreateBy As String,
                                                     pdtCreateDt As Date, psKey As String, psRedispenseStaff As String, psReDispStaffNo As String) As MySqlCommand
        ' consult_id decides the path. A new id inserts with the given creator and creation time;
        ' an existing id takes the ON DUPLICATE KEY UPDATE branch, which rewrites the other fields
        ' and sets update_by to psStaffName but leaves create_by and create_dt alone. Saved by Dr.
        ' A and re-edited by Dr. B, the row ends with create_by Dr. A and staff_name and update_by
        ' Dr. B.
        Return Cmd("INSERT INTO consultation (consult_id, reg_id, pat_id, staff_id, staff_name, cmp_code, consult_dt, consult_redispense_staff, " &
                   "consult_redispense_staff_id, create_by, create_dt) VALUES (@consult, @reg, @pat, @staff, @name, @code, @dt, @redisp, @redispNo, @by, @createDt) " &
                   "ON DUPLICATE KEY UPDATE reg_id = @reg, pat_id = @pat, staff_id = @staff, staff_name = @name, cmp_code = @code, consult_dt = @dt, " &
                   "consult_redispense_staff = @redisp, consult_redispense_staff_id = @redispNo, update_by = @name, update_dt = NOW()",
                   "@consult", psConsultNo, "@reg", psRegNo, "@pat", psPatNo, "@staff", psStaffNo, "@name", psStaffName, "@code", psCMPCode,
                   "@dt", pdtConsultDt, "@redisp", psRedispenseStaff, "@redispNo", psReDispStaffNo, "@by", psCreateBy, "@createDt", pdtCreateDt)
    End Function

    'Inserts each entry of the DataView (diag_type, diag_content), the content encrypted with psKey.
    Public Function frmConsultation_InsertDiagnosis(psConsultNo As String, psPatNo As String, psRegNo As String, psStaffNo As String, psStaffName As String,
                                                    psCMPCode As String, pdvConsult As DataView, pdtConsultDt As Date, psCreateBy As String,
                                                    pdtCreateDt As Date, psKey As String, psRedispenseStaff As String, psReDispStaffNo As String) As MySqlCommand
        ' The values shared by all entries are bound once; each entry then adds its own @typeN and
        ' @contentN, where N is its position in the view.
        Dim c As MySqlCommand = Cmd("", "@consult", psConsultNo, "@key", psKey, "@by", psCreateBy, "@dt", pdtCreateDt)
        ' This only inserts, so a re-edit needs frmConsultation_DeleteDiagnosis first or the old
        ' entries stay beside the new ones. An empty view leaves the text empty and nothing runs.
        For i As Integer = 0 To pdvConsult.Count - 1
            c.CommandText &= "INSERT INTO diagnosis (consult_id, diag_type, diag_content, create_by, create_dt) " &
                             "VALUES (@consult, @type" & i & ", AES_ENCRYPT(@content" & i & ", @key), @by, @dt);"
            ' The view is read by position, so its sort and filter decide which rows are saved and
            ' in what order.
            c.Parameters.AddWithValue("@type" & i, pdvConsult(i)("diag_type"))
            c.Parameters.AddWithValue("@content" & i, pdvConsult(i)("diag_content"))
        Next
        Return c
    End Function

    Public Function frmConsultation_DeleteDiagnosis(psConsultNo As String) As MySqlCommand
        ' Removes every entry of the consultation.
        Return Cmd("DELETE FROM diagnosis WHERE consult_id = @consult", "@consult", psConsultNo)
    End Function

    'The consultation with its decrypted entries, one row an entry.
    Public Function frmConsultation_GetConsultInfo(psConsultNo As String, psKey As String) As MySqlCommand
        ' The LEFT JOIN keeps a consultation with no entries as one row with NULL entry columns.
        ' With entries, the consultation fields repeat on every row, ordered by diag_id.
        Return Cmd("SELECT c.*, d.diag_type, CAST(AES_DECRYPT(d.diag_content, @key) AS CHAR) AS diag_content FROM consultation c " &
                   "LEFT JOIN diagnosis d ON d.consult_id = c.consult_id WHERE c.consult_id = @consult ORDER BY d.diag_id",
                   "@consult", psConsultNo, "@key", psKey)
    End Function

    Private Function GetCU(psTable As String, psKeyColumn As String, psID As String, Optional psMore As String = "") As MySqlCommand
        ' psMore goes straight before create_by, so it must end with ", ": GetConsultCU's
        ' "consult_dt, " gives "SELECT consult_dt, create_by, create_dt FROM consultation ...".
        Return Cmd("SELECT " & psMore & "create_by, create_dt FROM " & psTable & " WHERE " & psKeyColumn & " = @id", "@id", psID)
    End Function

    Public Function frmConsultation_GetConsultCU(psConsultNo As String) As MySqlCommand
        ' The only caller that also reads an extra column, consult_dt.
        Return GetCU("consultation", "consult_id", psConsultNo, "consult_dt, ")
    End Function

    Public Function frmConsultation_GetPresCU(psConsultNo As String) As MySqlCommand
        ' Creator and creation time of the consultation's prescription rows.
        Return GetCU("prescription", "consult_id", psConsultNo)
    End Function

    Public Function frmConsultation_GetAcupCU(psConsultNo As String) As MySqlCommand
        ' The same for its acupuncture rows.
        Return GetCU("acupuncture", "consult_id", psConsultNo)
    End Function

    Public Function frmConsultation_GetImageCU(psConsultNo As String) As MySqlCommand
        ' The same for its consult_image rows.
        Return GetCU("consult_image", "consult_id", psConsultNo)
    End Function

    Public Function GetPaymentCU(psPayNo As String) As MySqlCommand
        ' Keyed by pay_id instead of consult_id.
        Return GetCU("payment", "pay_id", psPayNo)
    End Function

    Public Function frmConsultation_GetRemark(psRegNo As String, psColumn As String, psKey As String) As MySqlCommand
        ' psColumn names both the encrypted column and the alias, so the result column has the
        ' stored column's name.
        Return Cmd("SELECT CAST(AES_DECRYPT(" & psColumn & ", @key) AS CHAR) AS " & psColumn & " FROM consultation " &
                   "WHERE reg_id = @reg AND consult_void = 0", "@reg", psRegNo, "@key", psKey)
    End Function

    'psSet comes ready from clsConsultation.
    Public Function frmConsultation_UpdateRemark(psRegNo As String, psSet As String) As MySqlCommand
        ' psSet goes into the text as given and changes only the registration's consultation that
        ' is not voided.
        Return Cmd("UPDATE consultation SET " & psSet & " WHERE reg_id = @reg AND consult_void = 0", "@reg", psRegNo)
    End Function

    Public Function frmConsultation_void(psRegNo As String, psStaff As String, psReason As String) As MySqlCommand
        ' Because only a consultation that is not voided matches, voiding a registration a second
        ' time changes nothing and the first voider and reason are kept.
        Return Cmd("UPDATE consultation SET consult_void = 1, consult_void_by = @by, consult_void_reason = @reason, consult_void_dt = NOW() " &
                   "WHERE reg_id = @reg AND consult_void = 0", "@reg", psRegNo, "@by", psStaff, "@reason", psReason)
    End Function

    'Massage

    'Inserts each row of the DataView (massage_content, massage_remark).
    Public Function InsertMassage(psConsultNo As String, psRegNo As String, psStaffTc As String, psStaffSc As String, psStaffEn As String,
                                  pdvMassage As DataView, psCreateBy As String, pdtCreateDt As Date) As MySqlCommand
        ' The staff names, ids and creator are bound once; each row adds only its own @contentN
        ' and @remarkN.
        Dim c As MySqlCommand = Cmd("", "@consult", psConsultNo, "@reg", psRegNo, "@tc", psStaffTc, "@sc", psStaffSc, "@en", psStaffEn,
                                    "@by", psCreateBy, "@dt", pdtCreateDt)
        ' An empty view gives empty text, which bExNonQuery treats as nothing to run.
        For i As Integer = 0 To pdvMassage.Count - 1
            c.CommandText &= "INSERT INTO massage (consult_id, reg_id, massage_staff_tc, massage_staff_sc, massage_staff_en, massage_content, " &
                             "massage_remark, create_by, create_dt) VALUES (@consult, @reg, @tc, @sc, @en, @content" & i & ", @remark" & i & ", @by, @dt);"
            c.Parameters.AddWithValue("@content" & i, pdvMassage(i)("massage_content"))
            c.Parameters.AddWithValue("@remark" & i, pdvMassage(i)("massage_remark"))
        Next
        Return c
    End Function

    Public Function DeleteMassage(psConsultNo As String) As MySqlCommand
        ' Removes every massage row of the consultation.
        Return Cmd("DELETE FROM massage WHERE consult_id = @consult", "@consult", psConsultNo)
    End Function

    Public Function GetMassageRemark(psConsultNo As String) As MySqlCommand
        ' All massage rows of the consultation, in massage_id order.
        Return Cmd("SELECT * FROM massage WHERE consult_id = @consult ORDER BY massage_id", "@consult", psConsultNo)
    End Function

    'Registration and follow-up appointment

    Public Function fetchRegistration(psRegID As String) As MySqlCommand
        ' Every column of one registration, or no row for an unknown id.
        Return Cmd("SELECT * FROM registration WHERE reg_id = @reg", "@reg", psRegID)
    End Function

    Public Function insertReg(psRegID As String, psPatID As String, psStaffID As String, psCmpTc As String, psCmpSc As String, psCmpEn As String,
                              psCmpCode As String, psCreateBy As String, psCreateBySc As String, psCreateByEn As String,
                              psStart As String, psEnd As String, psLocation As String, psRoom As String) As MySqlCommand
        ' A new registration is stored with reg_status and reg_active both '1', and its creation
        ' time comes from the database clock.
        Return Cmd("INSERT INTO registration (reg_id, pat_id, staff_id, reg_cmp_name_tc, reg_cmp_name_sc, reg_cmp_name_en, reg_cmp_code, " &
                   "reg_start_time, reg_end_time, reg_status, reg_active, reg_location_id, room_id, create_by, create_by_sc, create_by_en, create_dt) " &
                   "VALUES (@reg, @pat, @staff, @tc, @sc, @en, @code, @start, @end, '1', '1', @location, @room, @by, @bySc, @byEn, NOW())",
                   "@reg", psRegID, "@pat", psPatID, "@staff", psStaffID, "@tc", psCmpTc, "@sc", psCmpSc, "@en", psCmpEn, "@code", psCmpCode,
                   "@start", psStart, "@end", psEnd, "@location", psLocation, "@room", psRoom, "@by", psCreateBy, "@bySc", psCreateBySc, "@byEn", psCreateByEn)
    End Function

    'An empty value leaves that column as it is.
    Public Function updateReg(psRegID As String, psStaffID As String, psCmpTc As String, psCmpSc As String, psCmpEn As String, psCmpCode As String,
                              psUpdateBy As String, psStart As String, psEnd As String, psStatus As String, psActive As String,
                              psLocation As String, psRoom As String) As MySqlCommand
        ' cols and vals are parallel: vals(i) is the value for cols(i), so both must keep the same
        ' order and length.
        Dim cols() As String = {"staff_id", "reg_cmp_name_tc", "reg_cmp_name_sc", "reg_cmp_name_en", "reg_cmp_code", "reg_start_time",
                                "reg_end_time", "reg_status", "reg_active", "reg_location_id", "room_id"}
        Dim vals() As String = {psStaffID, psCmpTc, psCmpSc, psCmpEn, psCmpCode, psStart, psEnd, psStatus, psActive, psLocation, psRoom}
        ' Starts with the audit columns and binds @reg now, though only the WHERE clause added
        ' after the loop uses it.
        Dim c As MySqlCommand = Cmd("UPDATE registration SET update_by = @by, update_dt = NOW()", "@reg", psRegID, "@by", psUpdateBy)
        For i As Integer = 0 To cols.Length - 1
            ' For i = 7 this appends ", reg_status = COALESCE(NULLIF(@v7, ''), reg_status)": a
            ' value of "10" sets the status, while "" keeps the stored one.
            c.CommandText &= ", " & cols(i) & " = COALESCE(NULLIF(@v" & i & ", ''), " & cols(i) & ")"
            c.Parameters.AddWithValue("@v" & i, vals(i))
        Next
        c.CommandText &= " WHERE reg_id = @reg"
        Return c
    End Function

    'The consultation's follow-up appointment; an empty reg id clears it.
    Public Function updateAppointment(psConsultID As String, psRegID As String, psStart As String) As MySqlCommand
        ' Both values pass through EmptyToNull, so "" for each clears the link and its time to
        ' NULL.
        Return Cmd("UPDATE consultation SET consult_app_reg_id = @reg, consult_app_dt = @start WHERE consult_id = @consult",
                   "@consult", psConsultID, "@reg", EmptyToNull(psRegID), "@start", EmptyToNull(psStart))
    End Function

End Class
