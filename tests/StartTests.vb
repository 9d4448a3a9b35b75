''' <summary>Start, sign-in, FTP details and sign-out.</summary>
Public Class StartTests

    <Fact>
    Public Sub RunSignsInVisitsEachStepAndSignsOut()
        Using run As New ProgramRun()
            Dim log = run.Run()
            ' Each stage text must appear in the newest log, spelled as the program writes it; the
            ' order is not checked.
            For Each stage In {"Loging Vantage", "Get EDI FTP Server information", "Process Soltelio Orders.", "Process PO Comfirm File.", "Process Delivery Note File.", "Process AR Invoice File.", "Logout Vantage"}
                Assert.Contains(stage, log)
            Next
            ' A logged exception fails the test even when every stage appears.
            Assert.DoesNotContain("Exception", log)
        End Using
    End Sub

    <Fact>
    Public Sub IncompleteFtpDetailsLeaveEverythingUntouched()
        Using run As New ProgramRun()
            ' A blank ShortChar07 in the Company row makes the FTP details incomplete.
            run.Edit(Sub(vantage) vantage.Element("Company").SetElementValue("ShortChar07", ""))
            run.PutOrder("PO1.TXT", ProgramRun.OrderFile("PO1"))
            Dim log = run.Run()
            Assert.Contains("FTP information not set complete.", log)
            Assert.DoesNotContain("Process Soltelio Orders.", log)
            Assert.Contains("Logout Vantage", log)
            ' The order waits untouched in inbound, and the FTP root holds nothing else, so no
            ' folder was made there.
            Assert.Equal({"PO1.TXT"}, Directory.GetFileSystemEntries(run.FtpPath("inbound")).Select(Function(entry) Path.GetFileName(entry)))
            Assert.Equal({"inbound"}, Directory.GetFileSystemEntries(run.FtpPath("")).Select(Function(entry) Path.GetFileName(entry)))
            Assert.Empty(run.Rows("OrderHed"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedSignInIsLoggedAndTheRunEnds()
        Using run As New ProgramRun()
            ' With Vantage.xml gone the sign-in fails; the run must still log the sign-out but
            ' skip the FTP details.
            File.Delete(Path.Combine(run.Folder, "Vantage.xml"))
            Dim log = run.Run()
            Assert.Contains("Logout Vantage", log)
            Assert.DoesNotContain("Get EDI FTP Server information", log)
        End Using
    End Sub

    <Fact>
    Public Sub FtpErrorIsLoggedAndEndsTheRemainingSteps()
        Using run As New ProgramRun()
            ' Without the inbound folder an FTP request fails with a WebException, which must end
            ' the later steps.
            Directory.Delete(run.FtpPath("inbound"))
            Dim log = run.Run()
            Assert.Contains("System.Net.WebException", log)
            Assert.DoesNotContain("Process PO Comfirm File.", log)
            Assert.Contains("Logout Vantage", log)
        End Using
    End Sub

End Class
