'Test helpers: unique ids and direct SQL for a test's own rows.
'The classes run one at a time: several write ErrorLog.txt, and two writers at once collide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Db

    Function NewId(psPrefix As String) As String
        Return psPrefix & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    Function Command(psSql As String, pNameValues() As Object) As MySqlConnector.MySqlCommand
        Dim cmd As New MySqlConnector.MySqlCommand(psSql)
        For i As Integer = 0 To pNameValues.Length - 2 Step 2
            cmd.Parameters.AddWithValue(pNameValues(i), pNameValues(i + 1))
        Next
        Return cmd
    End Function

    Sub Exec(psSql As String, ParamArray pNameValues() As Object)
        Assert.True(New clsDB().bExNonQuery(Command(psSql, pNameValues)))
    End Sub

    Function Query(psSql As String, ParamArray pNameValues() As Object) As DataTable
        Return New clsDB(Command(psSql, pNameValues)).DataTable
    End Function

    Function Column(pdt As DataTable, psName As String) As String()
        Return pdt.Rows.Cast(Of DataRow).Select(Function(r) r(psName).ToString).ToArray
    End Function

End Module
