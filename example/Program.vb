'Does the consultation screen's part: saves a consultation for a patient of its own, reads it back
'and prints each entry with its labels. Run: mono example/bin/Debug/net48/Example.exe [tc|sc|en]
Module Program

    Sub Main(args As String())
        Dim consult As New clsConsultation(If(args.Length > 0, args(0), "en"), 0)
        ' Each row holds a code, a label key and the content. Only the code and the content go
        ' into the table; the label key stays here for printing.
        Dim fields As String(,) = {{"A", "Complaint", "Headache for three days"}, {"B", "Pulse", "Wiry"}, {"D", "Diagnosis", "Migraine"}}
        Dim entries As New DataTable
        entries.Columns.Add("diag_type")
        entries.Columns.Add("diag_content")
        For i As Integer = 0 To fields.GetLength(0) - 1
            entries.Rows.Add(fields(i, 0), fields(i, 2))
        Next

        Dim sConsultNo As String = consult.generateConsultID()
        Dim sCreateBy As String = ""
        Dim dtCreate As Date
        Dim dtConsult As Date = Now
        consult.getCreateUpdate("consult", sConsultNo, "Dr. Example", sCreateBy, dtCreate, dtConsult)
        Dim dbSave As New clsDB
        ' AndAlso skips saving the entries if the consultation row fails. Both calls use the same
        ' clsDB, and either failure ends the program with exit code 1.
        If Not (consult.SaveCentralize(sConsultNo, "PAT-EXAMPLE", "REG-EXAMPLE", "S001", "Dr. Example", "CMP001", entries.DefaultView, dtConsult, sCreateBy, dtCreate, dbSave) AndAlso
                consult.SaveDiagnosis(sConsultNo, "PAT-EXAMPLE", "REG-EXAMPLE", "S001", "Dr. Example", "CMP001", entries.DefaultView, dtConsult, sCreateBy, dtCreate, dbSave)) Then
            Console.WriteLine("Saving failed; see ErrorLog.txt beside the program.")
            Environment.Exit(1)
        End If

        Console.WriteLine("Consultation " & sConsultNo & " saved by " & sCreateBy)
        For Each row As DataRowView In consult.RefreshConsultInfo(sConsultNo).DataView
            For i As Integer = 0 To fields.GetLength(0) - 1
                ' Only the code is stored, so it links each row read back to its label key; a row
                ' of type B prints under the Pulse label.
                If fields(i, 0) = row("diag_type") Then
                    Console.WriteLine(consult.GetdReltxt(fields(i, 1), True) & " [" & consult.GetdReltxt(fields(i, 1)) & "]: " & row("diag_content"))
                End If
            Next
        Next
    End Sub

End Module
