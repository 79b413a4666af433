Public Class OfflineTests

    <Fact>
    Public Sub LabelsByLanguage()
        Assert.Equal("現", New clsConsultation("tc", 0).GetdReltxt("現病史"))
    End Sub

End Class
