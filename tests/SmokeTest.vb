Public Class SmokeTest
    <Fact>
    Public Sub FormShowsUnderXvfb()
        Using f As New System.Windows.Forms.Form()
            f.Show()
            Assert.True(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ClientTypeIsReachable()
        Dim u As New org.talrora.util.TALRORAUri("talrora://localhost:8080/x.asmx?app=a")
        Assert.Equal("http://localhost:8080/x.asmx", u.serverUri)
    End Sub
End Class
