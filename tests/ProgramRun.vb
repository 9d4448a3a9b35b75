<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program as a user does: a fresh working folder with the exe, EDISetting.xml and
''' a Vantage.xml made for the test, an FTP server (pyftpdlib) on a free loopback port, and the exe
''' started there under Mono. Dispose stops the server and removes the folder.
''' </summary>
Public NotInheritable Class ProgramRun
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "edi-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly FtpServer As Process

    Public Sub New()
        ' The exe and its assemblies come from the build; the settings and the sample data from the
        ' sources, as a run by hand in the build folder may have changed the copies there.
        Dim sources = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..")
        Dim built = Path.Combine(sources, "src", "bin", New DirectoryInfo(AppContext.BaseDirectory).Parent.Name, "net48")
        Directory.CreateDirectory(FtpPath("inbound"))
        For Each builtFile In Directory.GetFiles(built).Where(Function(name) Not name.EndsWith(".xml"))
            File.Copy(builtFile, Path.Combine(Folder, Path.GetFileName(builtFile)))
        Next
        File.Copy(Path.Combine(sources, "src", "EDISetting.xml"), Path.Combine(Folder, "EDISetting.xml"))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        File.WriteAllText(Path.Combine(Folder, "Vantage.xml"), File.ReadAllText(Path.Combine(sources, "stubs", "Epicor", "Vantage.xml")).Replace("127.0.0.1:2121", "127.0.0.1:" & port))
        FtpServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -d ""{FtpPath("")}"" -u edi -P edi") With {.RedirectStandardError = True})
        FtpServer.BeginErrorReadLine()
        For tries = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function FtpPath(ByVal relative As String) As String
        Return Path.Combine(Folder, "ftp", relative)
    End Function

    Public Sub PutOrder(ByVal name As String, ByVal text As String)
        File.WriteAllText(FtpPath("inbound/" & name), text)
    End Sub

    ''' <summary>Runs the program to its end and returns the log it wrote.</summary>
    Public Function Run() As String
        Dim info As New ProcessStartInfo("mono", "ConsoleApplication1.exe") With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        info.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(info)
            program.StandardOutput.ReadToEnd()
            program.WaitForExit()
        End Using
        Return File.ReadAllText(New DirectoryInfo(Path.Combine(Folder, "Log")).GetFiles("EDI*.txt").OrderBy(Function(log) log.LastWriteTimeUtc).Last().FullName)
    End Function

    Public Function Rows(ByVal table As String) As List(Of XElement)
        Return XDocument.Load(Path.Combine(Folder, "Vantage.xml")).Root.Elements(table).ToList()
    End Function

    ''' <summary>Changes Vantage.xml as the ERP's users would; the root element is handed to the change.</summary>
    Public Sub Edit(ByVal change As Action(Of XElement))
        Dim vantage = XDocument.Load(Path.Combine(Folder, "Vantage.xml"))
        change(vantage.Root)
        vantage.Save(Path.Combine(Folder, "Vantage.xml"))
    End Sub

    Public Sub AddRows(ByVal rowsXml As String)
        Edit(Sub(vantage) vantage.Add(XElement.Parse("<Rows>" & rowsXml & "</Rows>").Elements()))
    End Sub

    ''' <summary>The named fields of a Vantage.xml row, joined with "|".</summary>
    Public Shared Function Fields(ByVal row As XElement, ByVal ParamArray names As String()) As String
        Return String.Join("|", names.Select(Function(name) row.Element(name)?.Value))
    End Function

    ''' <summary>
    ''' An ORDERS file with one message and two LIN groups (customer lines 10 and 20).
    ''' </summary>
    Public Shared Function OrderFile(ByVal po As String, Optional ByVal qty As String = "100", Optional ByVal terms As String = "45 DAYS NET", Optional ByVal secondPart As String = "C-200") As String
        Return "UNA:+.? 'UNB+UNOC:3+SOLTELIO:14+SUPPLIER:14+261201:1000+1001'UNH+1+ORDERS:D:96A:UN'BGM+105+" & po & "+9'DTM+4:20261201:102" &
            "'RFF+CR:CR-77'NAD+BY+1111::9'NAD+IV+2222::9'NAD+SE+3333::9'NAD+DP+4444::9'RFF+VN:" & po & "'CUX+5:EUR'PAT+1+-:" & terms &
            "'TOD+6++BY TRUCK'TDT+20++5:EX WORKS'UNS+D" &
            "'LIN+10++C-100:IN'IMD+F+8+-::92:Bolt M6'QTY+21:" & qty & ":PCE'DTM+2:20270115:102'MOA+203:1250.00'PRI+INF:12.50:EA" &
            "'LIN+20++" & secondPart & ":IN'IMD+F+8+-::92:Nut M6'QTY+21:50:PCE'DTM+2:20270120:102'MOA+203:100.00'PRI+INF:2.00:EA" &
            "'UNS+S'CNT+2:2'UNT+23+1'UNZ+1+1001'"
    End Function

    ''' <summary>Puts an order file in the inbound folder and runs the program once to import it.</summary>
    Public Sub ImportOrder(ByVal po As String)
        PutOrder(po & ".TXT", OrderFile(po))
        Run()
    End Sub

    ''' <summary>A document in the outbound folder, checked to be the same as the copy in the log folder.</summary>
    Public Function Sent(ByVal name As String) As String
        Dim text = File.ReadAllText(FtpPath("outbound/" & name))
        Assert.Equal(File.ReadAllText(Path.Combine(Folder, "Log", name)), text)
        Return text
    End Function

    ''' <summary>
    ''' Runs with an outbound folder that can be neither entered nor created, and checks that
    ''' nothing is marked as sent, so the next run sends it.
    ''' </summary>
    Public Sub AssertNothingMarkedWithoutOutboundFolder()
        Edit(Sub(vantage) vantage.Element("Company").SetElementValue("ShortChar04", "missing/outbound"))
        Run()
        Assert.Empty(Rows("UD39"))
        Edit(Sub(vantage) vantage.Element("Company").SetElementValue("ShortChar04", "outbound"))
    End Sub

    ''' <summary>Empties the outbound folder, runs again and checks that nothing is sent or marked again.</summary>
    Public Sub AssertNothingSentAgain()
        Dim marks = Rows("UD39").Count
        Array.ForEach(Directory.GetFiles(FtpPath("outbound")), AddressOf File.Delete)
        Run()
        Assert.Empty(Directory.GetFiles(FtpPath("outbound")))
        Assert.Equal(marks, Rows("UD39").Count)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FtpServer.Kill()
        FtpServer.WaitForExit()
        FtpServer.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
