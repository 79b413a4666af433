Public Class clsDB

    'The one connection setting; a calling program may set it before it makes a clsDB.
    Public Shared sConnectionString As String = "Server=localhost;Database=clinic;User ID=clinic;Password=clinic;CharSet=utf8mb4"

    Public DataTable As New DataTable
    Public DataView As DataView = DataTable.DefaultView
    Public Connection As New MySqlConnection(sConnectionString)

    Private Shared rnd As New Random

    Public Sub New()
    End Sub

    Public Sub New(pSql As Object)
        setClsDB(pSql, Connection)
    End Sub

    'pSql is a MySqlCommand of clsSQL or a plain SQL string; it runs on this object's connection.
    Private Function Command(pSql As Object) As MySqlCommand
        Dim cmd As MySqlCommand = If(TypeOf pSql Is MySqlCommand, pSql, New MySqlCommand(pSql))
        cmd.Connection = Connection
        Return cmd
    End Function

    Public Sub setClsDB(pSql As Object, pConnection As MySqlConnection)
        Connection = pConnection
        DataTable = New DataTable
        Using da As New MySqlDataAdapter(Command(pSql))
            da.Fill(DataTable)
        End Using
        DataView = DataTable.DefaultView
    End Sub

    'Runs one statement or several separated by ";"; a command with no text has nothing to run.
    Public Function bExNonQuery(pSql As Object) As Boolean
        Try
            Dim cmd As MySqlCommand = Command(pSql)
            If cmd.CommandText = "" Then Return True
            Connection.Open()
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Call New clsErrorLog().errLog(ex)
            Return False
        Finally
            Connection.Close()
        End Try
    End Function

    Public Function sExReader(pSql As Object, psColumn As String) As String
        Dim reader As New clsDB
        reader.setClsDB(pSql, Connection)
        If reader.DataTable.Rows.Count = 0 Then Return ""
        Return reader.DataTable.Rows(0)(psColumn).ToString
    End Function

    'A new candidate id: the key's first letter and the time, with three random digits for retries.
    Public Function sGetPrimaryKey(psKeyName As String) As String
        Return psKeyName.Substring(0, 1).ToUpper & Now.ToString("yyMMddHHmmssfff") & rnd.Next(1000).ToString("000")
    End Function

    Public Function bHasPrimaryKey(psTable As String, psColumn As String, psValue As String) As Boolean
        Dim cmd As New MySqlCommand("SELECT COUNT(*) AS n FROM " & psTable & " WHERE " & psColumn & " = @value")
        cmd.Parameters.AddWithValue("@value", psValue)
        Return sExReader(cmd, "n") > 0
    End Function

End Class
