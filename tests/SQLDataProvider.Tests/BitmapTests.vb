Imports Xunit

' ReadBitmap connects to dbserver.example\PAYROLL with integrated security (hosts entry, SQL Server
' Browser and Kerberos ticket from stubs/services.sh) and writes into D:/CydariaFiles/ below the
' working directory, which must exist. Seed: seed/tran_Cydaria_Jan2022_Dec2022.
Public Class BitmapTests
    <Fact>
    Public Sub ReadBitmapListsEveryNameAndWritesOnlyNewFilesInsideTheFolder()
        Dim folder = IO.Path.GetFullPath("D:/CydariaFiles/"), outside = IO.Path.GetFullPath("D:/outside.txt")
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        IO.Directory.CreateDirectory(folder)
        IO.File.Delete(outside)
        IO.File.WriteAllText(folder & "contract-2022.txt", "kept")

        Dim names = Services.Provider.ReadBitmap()

        Assert.Equal({"payslip-2022-01.txt", "contract-2022.txt", "scan-missing.pdf", "../outside.txt"}, names)
        Assert.Equal("January payslip", IO.File.ReadAllText(folder & "payslip-2022-01.txt"))
        Assert.Equal("kept", IO.File.ReadAllText(folder & "contract-2022.txt"))
        Assert.False(IO.File.Exists(folder & "scan-missing.pdf"))
        Assert.False(IO.File.Exists(outside))
        ' Each call hands its connection back: more calls open no more connections.
        Dim port = CInt(Services.Server.Split(","c)(1))
        Dim open = Function() Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().
            Count(Function(c) c.State = Net.NetworkInformation.TcpState.Established AndAlso c.RemoteEndPoint.Port = port)
        Dim before = open()
        Services.Provider.ReadBitmap()
        Services.Provider.ReadBitmap()
        Assert.Equal(before, open())
    End Sub
End Class
