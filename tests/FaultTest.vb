Imports System.Web.Services.Protocols
Imports org.talrora.excep

Public Class FaultTest
    ''' <summary>
    ''' A fault code is recognized only in this namespace; the same name in another namespace gives
    ''' Nothing.
    ''' </summary>
    Const NS As String = "http://www.bralano.org/2004/02/talrora"

    Private Shared Function fault(ByVal name As String, ByVal ns As String, ByVal detail As String) As SoapException
        Dim doc As New XmlDocument()
        ' The prefix t binds the detail's child elements to NS.
        doc.LoadXml("<detail xmlns:t='" & NS & "'>" & detail & "</detail>")
        ' The local name of the fault code selects the exception type, and the first argument
        ' becomes its Message.
        Return New SoapException("server says", New XmlQualifiedName(name, ns), Nothing, doc.DocumentElement)
    End Function

    <Fact>
    Public Sub FaultsBecomeTheirFrameworkExceptions()
        Dim sess As XFrameworkException = XFrameworkException.createInstance(fault("XUnknownSessionIDException", NS, ""))
        Assert.IsType(Of XUnknownSessionIDException)(sess)
        Assert.Equal("server says", sess.Message)

        ' The t:element child of the detail fills the element property.
        Dim elem As XElementErrorException = Assert.IsType(Of XElementErrorException)( _
          XFrameworkException.createInstance(fault("XElementErrorException", NS, "<t:element>greet</t:element>")))
        Assert.Equal("greet", elem.element)
    End Sub

    <Fact>
    Public Sub UIErrorCarriesItsDetailException()
        ' The nested element's name selects the inner exception type, its message attribute
        ' becomes Message, and its element, attr and value children fill the matching properties.
        Dim ui As XUIErrorException = Assert.IsType(Of XUIErrorException)(XFrameworkException.createInstance(fault("XUIErrorException", NS, _
          "<t:XIllegalUIValueException message='bad value'><t:element>box</t:element><t:attr>Width</t:attr><t:value>wide</t:value></t:XIllegalUIValueException>")))
        Dim illegal As XIllegalUIValueException = Assert.IsType(Of XIllegalUIValueException)(ui.detailException)
        Assert.Equal("bad value", illegal.Message)
        Assert.Equal("box", illegal.element)
        Assert.Equal("Width", illegal.attr.Name)
        Assert.Equal("wide", illegal.value)
    End Sub

    <Fact>
    Public Sub OtherFaultsGiveNothing()
        Assert.Null(XFrameworkException.createInstance(fault("XUnknownSessionIDException", "http://example.org/other", "")))
        Assert.Null(XFrameworkException.createInstance(fault("NoSuchException", NS, "")))
        ' A name in the right namespace that is not an exception type also gives Nothing.
        Assert.Null(XFrameworkException.createInstance(fault("XQName", NS, "")))
    End Sub

    <Fact>
    Public Sub MissingResourceIsAConfigError()
        ' A missing key throws instead of returning Nothing.
        Assert.Throws(Of XConfigErrorException)(Function() org.talrora.client.XClientResx.getString("no-such-label"))
    End Sub
End Class
