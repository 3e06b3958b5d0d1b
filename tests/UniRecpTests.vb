Public Class LoadCheckTests
    <Fact>
    Public Sub ShowmsgAndShowmsg2TellTheDllIsLoaded()
        Dim recp As New UniRecp()
        Assert.Equal("dll 註冊成功", recp.showmsg())
        Assert.Equal("測試訊息", recp.showmsg2())
    End Sub
End Class

' Starts the stand-in on a free loopback port and points FirstHostUrl at it, and SecondHostUrl
' at a port where nothing listens, before My.Settings is first read.
Public Class StandInFixture
    ''' <summary>
    ''' A port that was bound briefly and then released, so nothing listens there; the
    ''' unreachable-host test looks for it in the exception text.
    ''' </summary>
    Public ReadOnly DeadPort As Integer

    Public Sub New()
        Dim first As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Dim second As New Sockets.TcpListener(IPAddress.Loopback, 0)
        first.Start() : second.Start()
        Dim port As Integer = CType(first.LocalEndpoint, IPEndPoint).Port
        DeadPort = CType(second.LocalEndpoint, IPEndPoint).Port
        first.Stop() : second.Stop()
        ' The instance is not kept, but its background listener thread keeps serving for the rest
        ' of the test process.
        Call New EInvoiceService.InvoiceService().Start(port)
        ' The port is part of the name, so each run gets its own file.
        Dim config As String = IO.Path.Combine(IO.Path.GetTempPath(), "unirecp-tests-" & port & ".config")
        Dim settings As XElement =
            <configuration>
                <configSections>
                    <sectionGroup name="applicationSettings" type="System.Configuration.ApplicationSettingsGroup, System">
                        <section name="unirecp.My.MySettings" type="System.Configuration.ClientSettingsSection, System"/>
                    </sectionGroup>
                </configSections>
                <applicationSettings>
                    <unirecp.My.MySettings>
                        <setting name="FirstHostUrl" serializeAs="String">
                            <value><%= "http://127.0.0.1:" & port & "/GetInvoiceXML.ashx" %></value>
                        </setting>
                        <setting name="SecondHostUrl" serializeAs="String">
                            <value><%= "http://127.0.0.1:" & DeadPort & "/GetInvoiceXML.ashx" %></value>
                        </setting>
                    </unirecp.My.MySettings>
                </applicationSettings>
            </configuration>
        settings.Save(config)
        ' APP_CONFIG_FILE only redirects configuration that has not been loaded yet, so this must
        ' run before anything reads My.Settings.
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", config)
    End Sub
End Class

Public Class ServiceCallTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly standIn As StandInFixture
    Private ReadOnly recp As New UniRecp()

    Public Sub New(ByVal standIn As StandInFixture)
        Me.standIn = standIn
    End Sub

    ''' <summary>
    ''' Returns Nothing when the element is missing, and throws XmlException if the reply is not
    ''' XML, such as exception text.
    ''' </summary>
    Private Shared Function Field(ByVal reply As String, ByVal name As String) As String
        Return CStr(XDocument.Parse(reply).Root.Element(name))
    End Function

    <Fact>
    Public Sub GetSystemTimeSendsY01WithTheIdsEscaped()
        Dim reply As String = recp.GetSystemTime("0", "1234&<5678", "POS01", "SN0001")
        Assert.Equal("Y01", Field(reply, "FUNCTIONCODE"))
        Assert.Equal("1234&<5678", Field(reply, "SELLERID"))
        Assert.Equal("POS01", Field(reply, "POSID"))
        Assert.Equal("SN0001", Field(reply, "POSSN"))
        Assert.False(String.IsNullOrEmpty(Field(reply, "SYSTEMTIME")))
    End Sub

    <Fact>
    Public Sub GetRecpnoSendsA01()
        Dim reply As String = recp.GetRecpno("0", "22222222", "POS02", "SN0002")
        Assert.Equal("A01", Field(reply, "FUNCTIONCODE"))
        Assert.Equal("22222222", Field(reply, "SELLERID"))
        Assert.Equal("POS02", Field(reply, "POSID"))
    End Sub

    <Fact>
    Public Sub GetRecpnoNextSendsC01()
        ' C01 moves a new key to block 1: 1 × 50 gives STARTNO 00000050 and ENDNO 00000099.
        Dim reply As String = recp.GetRecpnoNext("0", "33333333", "POS03", "SN0003")
        Assert.Equal("C01", Field(reply, "FUNCTIONCODE"))
        Assert.Equal("33333333", Field(reply, "SELLERID"))
        Assert.Equal("POS03", Field(reply, "POSID"))
    End Sub

    <Fact>
    Public Sub UpRecpOrBadRecpPostsTheWholeXmlWithChineseText()
        Dim reply As String = recp.UpRecp_or_BadRecp("0", "<?xml version='1.0' encoding='utf-8'?><Invoice><FUNCTIONCODE>C0401</FUNCTIONCODE><BuyerName>測試股份有限公司</BuyerName></Invoice>")
        Assert.Equal("C0401", Field(reply, "FUNCTIONCODE"))
    End Sub

    <Fact>
    Public Sub UpDrecpOrBdrecpPostsTheCallersXml()
        Dim reply As String = recp.UpDrecp_or_Bdrecp("0", "<?xml version='1.0' encoding='utf-8'?><Allowance><FUNCTIONCODE>D0401</FUNCTIONCODE></Allowance>")
        Assert.Equal("D0401", Field(reply, "FUNCTIONCODE"))
    End Sub

    <Fact>
    Public Sub AnHttpErrorComesBackAsExceptionText()
        Dim reply As String = recp.UpDrecp_or_Bdrecp("0", "<Allowance><FUNCTIONCODE>D0401")
        Assert.StartsWith("System.Net.WebException", reply)
        Assert.Contains("(400)", reply)
    End Sub

    <Fact>
    Public Sub AnyOtherTmodeReachesTheSecondHostAndUnreachableComesBackAsExceptionText()
        Dim replies As String() = {
            recp.GetSystemTime("1", "44444444", "POS04", "SN0004"),
            recp.GetRecpno("1", "44444444", "POS04", "SN0004"),
            recp.GetRecpnoNext("1", "44444444", "POS04", "SN0004"),
            recp.UpRecp_or_BadRecp("1", "<Invoice><FUNCTIONCODE>C0401</FUNCTIONCODE></Invoice>"),
            recp.UpDrecp_or_Bdrecp("1", "<Allowance><FUNCTIONCODE>D0401</FUNCTIONCODE></Allowance>")}
        For Each reply As String In replies
            Assert.StartsWith("System.Net.WebException", reply)
            Assert.Contains("127.0.0.1:" & standIn.DeadPort, reply)
        Next
    End Sub
End Class
