' The web-service jobs against the licence server stand-in, which refuses every request
Public Class LicenceTests
    Implements IDisposable

    ''' <summary>
    ''' Started in the constructor and closed in Dispose, which xUnit calls after each test, so
    ''' every test has its own server.
    ''' </summary>
    Private ReadOnly server As Net.HttpListener
    Private ReadOnly address As String
    Private ReadOnly control As New InteropWSDLBririlia

    Public Sub New()
        Dim port As Integer = FreePort()
        server = LicenceServer.Start(port)
        ' The address joins the free port with ServicePath, the path the server listens on.
        address = "http://127.0.0.1:" & port & LicenceServer.ServicePath
    End Sub

    <Fact>
    Public Sub RegisterIsRefused()
        ' The server's refusal comes back as the return value, naming the operation and the
        ' serial.
        Assert.Equal("SubcribeApplication refused for serial S-1: this licence server activates nothing", control.Register(address, "a@b.c", "S-1", "full", "salt", "hash"))
    End Sub

    <Fact>
    Public Sub CekVersionIsRefused()
        Assert.StartsWith("CheckVersion refused for serial S-2", control.CekVersion(address, "S-2", "act", "user", "co", "doc", "ws", "1.0", "7", "salt", "hash"))
    End Sub

    <Fact>
    Public Sub KlaimVoucherIsRefused()
        Assert.StartsWith("ClaimVoucher refused for serial S-3", control.KlaimVoucher(address, "V-9", "S-3", "20261216"))
    End Sub

    <Fact>
    Public Sub AnUnreachableServerGivesErrorCode508()
        ' A free port with nothing listening yields error code 508 rather than an exception.
        Assert.Equal("error code 508", control.Register("http://127.0.0.1:" & FreePort() & "/x.asmx", "a@b.c", "S-1", "full", "salt", "hash"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Close()
    End Sub

End Class
