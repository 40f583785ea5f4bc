Imports TortaTro

' The start path reads the server address from the config file that ConfigHelper points at.
Public Class ConfigTests

    <Fact>
    Public Sub ReadTakesTheServerAddressFromTheConfigFile()
        ' The real config file is overwritten for the test, so its earlier content is kept here
        ' and put back in Finally, or the file is deleted if there was none before.
        Dim path As String = ConfigHelper.GetPath()
        Dim existed As Boolean = File.Exists(path)
        Dim backup As String = If(existed, File.ReadAllText(path), Nothing)
        Try
            File.WriteAllText(path, "<ConfigOpt><Linkserver>127.0.0.1:14200;127.0.0.1</Linkserver><Username>amy</Username></ConfigOpt>")
            ' Read is given an empty address, so the address comes from the file's Linkserver
            ' text. The part before the semicolon splits into host and port, LinkserverIPs keeps
            ' the whole text, and the password comes from the argument.
            Dim opt As ConfigOpt = ConfigHelper.Read("", "secret", "")
            Assert.Equal("127.0.0.1", opt.LinkserverIP)
            Assert.Equal(CShort(14200), opt.LinkserverPort)
            Assert.Equal("127.0.0.1:14200;127.0.0.1", opt.LinkserverIPs)
            Assert.Equal("amy", opt.UserName)
            Assert.Equal("secret", opt.Password)
        Finally
            If existed Then File.WriteAllText(path, backup) Else File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ReadGivesTheBracketedIPv6PortAndKeepsTheDefaultPortForABareHost()
        ' A typed address takes the place of the file. With a bracketed IPv6 host the port follows
        ' the closing bracket, and a host with no port gets 14121.
        Dim opt As ConfigOpt = ConfigHelper.Read("", "", "[::1]:14117")
        Assert.Equal("[::1]", opt.LinkserverIP)
        Assert.Equal(CShort(14117), opt.LinkserverPort)
        opt = ConfigHelper.Read("", "", "localhost")
        Assert.Equal("localhost", opt.LinkserverIP)
        Assert.Equal(CShort(14121), opt.LinkserverPort)
        ' A port above the 16-bit range is read as it is.
        opt = ConfigHelper.Read("", "", "localhost:40000")
        Assert.Equal(40000, opt.LinkserverPort)
    End Sub
End Class
