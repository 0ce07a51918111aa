Imports org.talrora.util

Public Class UriTest
    <Fact>
    Public Sub LinkGivesServerApplicationAndParameters()
        ' The talrora scheme becomes http in serverUri. The app value becomes applicationName, and
        ' the remaining parameters are kept in order with percent-encoding decoded, so "a%20b"
        ' becomes "a b".
        Dim u As New TALRORAUri("talrora://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx?app=testapp1/bin/testapp1:testapp1.TemplateApp&p1=v1&p2=a%20b")
        Assert.Equal("http://localhost:8080/talrora/srv/xupws/TALRORASrv.asmx", u.serverUri)
        Assert.Equal("testapp1/bin/testapp1:testapp1.TemplateApp", u.applicationName)
        Assert.Equal(2, u.applicationParams.Length)
        Assert.Equal("p1", u.applicationParams(0).name)
        Assert.Equal("v1", u.applicationParams(0).value)
        Assert.Equal("a b", u.applicationParams(1).value)
        ' The xups scheme is accepted too. With no parameters beyond app, applicationParams is
        ' Nothing rather than an empty array.
        Assert.Null(New TALRORAUri("xups://host/srv.asmx?app=a").applicationParams)
    End Sub

    <Fact>
    Public Sub OtherSchemeOrNoApplicationIsRefused()
        ' The error text names the expected scheme; a link without app= gets a message naming app=
        ' instead.
        Assert.Contains("talrora:", Assert.Throws(Of UriFormatException)(Function() New TALRORAUri("http://host/srv.asmx?app=a")).Message)
        Assert.Contains("app=", Assert.Throws(Of UriFormatException)(Function() New TALRORAUri("talrora://host/srv.asmx?p1=v1")).Message)
    End Sub
End Class
