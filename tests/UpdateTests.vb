Imports System.Net
Imports OverviewCheckPlus
Imports Xunit

Public Class UpdateServer
    Inherits StandIn

    Public Sub New()
        MyBase.New("UpdateServer.exe")
    End Sub
End Class

Public Class UpdateTests
    Implements IClassFixture(Of UpdateServer)

    Private ReadOnly m_Server As UpdateServer

    Public Sub New(Server As UpdateServer)
        m_Server = Server
    End Sub

    <Fact>
    Public Sub OnlyANewerListedVersionIsOffered()
        ' The program reaches the stand-in as a web proxy; 127.0.0.1 (HTTPJolie) stays direct.
        Dim OldProxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", m_Server.Port) With {.BypassProxyOnLocal = True}
        Try
            Assert.Equal(String.Empty, clsUpdate.CheckUpdate("OverviewCheckPlus", "1.1.0"))
            ' The parts compare one by one, as numbers: minor 10 is above 1.
            Assert.Equal(String.Empty, clsUpdate.CheckUpdate("OverviewCheckPlus", "1.10.0"))
            ' Two connections are allowed to a server: a check that left its connection open would
            ' leave this third one waiting for the timeout, and empty.
            Assert.Equal("1.1.0", clsUpdate.CheckUpdate("OverviewCheckPlus", "1.0.0"))
        Finally
            WebRequest.DefaultWebProxy = OldProxy
        End Try
    End Sub
End Class
