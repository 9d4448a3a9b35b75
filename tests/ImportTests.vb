''' <summary>Order files from the inbound FTP folder become sales orders.</summary>
Public Class ImportTests

    <Fact>
    Public Sub OrderFileCreatesThenUpdatesTheOrder()
        Using run As New ProgramRun()
            run.PutOrder("PO1001.TXT", ProgramRun.OrderFile("PO1001"))
            run.Run()

            ' The first file creates order 1 with Number01 set to 1 and ShortChar01 holding the
            ' source file name. EDIReady is still false.
            Dim header = run.Rows("OrderHed").Single()
            Assert.Equal("1|1|PO1001|2026-12-01T00:00:00|45D|TRUK|EX|EUR|1|PO1001.TXT|false",
                         ProgramRun.Fields(header, "OrderNum", "CustNum", "PONum", "OrderDate", "TermsCode", "FOB", "ShipViaCode", "CurrencyCode", "Number01", "ShortChar01", "EDIReady"))
            Assert.StartsWith("'BGM+105+PO1001+9'DTM+4:20261201:102'RFF+CR:CR-77'", header.Element("Character01").Value)
            Assert.EndsWith("PRI+INF:2.00:EA'UNS+S'CNT+2:2'UNT+23+1'UNZ+1+1001'", header.Element("Character01").Value)
            Dim lineFields = {"OrderNum", "OrderLine", "PartNum", "XPartNum", "LineDesc", "SellingQuantity", "DocUnitPrice", "Number01", "CheckBox01", "ShortChar01", "ShortChar02", "ShortChar03", "Character01", "RequestDate", "NeedByDate"}
            ' Each line takes its own RequestDate and NeedByDate from the file, not the header's
            ' OrderDate. OrderLine runs 1 and 2, while Number01 keeps the file's line numbers 10
            ' and 20.
            Assert.Equal({"1|1|P-100|C-100|Bolt M6|100|12.50|10|true|IN|PCE|EA|Bolt M6|2027-01-15T00:00:00|2027-01-15T00:00:00",
                          "1|2|P-200|C-200|Nut M6|50|2.00|20|true|IN|PCE|EA|Nut M6|2027-01-20T00:00:00|2027-01-20T00:00:00"},
                         run.Rows("OrderDtl").Select(Function(line) ProgramRun.Fields(line, lineFields)))
            ' Once imported, the file leaves inbound and is found under inbound/Backup.
            Assert.Empty(Directory.GetFiles(run.FtpPath("inbound")))
            Assert.True(File.Exists(run.FtpPath("inbound/Backup/PO1001.TXT")))

            ' A second file for the same PO, with quantity 120, must update order 1 rather than
            ' create another order.
            run.PutOrder("PO1001-2.TXT", ProgramRun.OrderFile("PO1001", qty:="120"))
            run.Run()

            ' Number01 rises from 1 to 2, and ShortChar01 now names the newer file.
            Assert.Equal("1|2|PO1001-2.TXT", ProgramRun.Fields(run.Rows("OrderHed").Single(), "OrderNum", "Number01", "ShortChar01"))
            ' Only the first line's quantity changes, from 100 to 120. The second line keeps 50.
            Assert.Equal({"10|120", "20|50"}, run.Rows("OrderDtl").Select(Function(line) ProgramRun.Fields(line, "Number01", "SellingQuantity")))
            Assert.True(File.Exists(run.FtpPath("inbound/Backup/PO1001-2.TXT")))
        End Using
    End Sub

    <Fact>
    Public Sub FilesWithErrorsMakeNoOrder()
        Using run As New ProgramRun()
            ' Each of these files carries one fault: unknown payment terms, an unknown customer
            ' part, or a quantity that is not a number.
            run.PutOrder("TERMS.TXT", ProgramRun.OrderFile("PO1", terms:="30 DAYS NET"))
            run.PutOrder("PART.TXT", ProgramRun.OrderFile("PO2", secondPart:="C-999"))
            run.PutOrder("QTY.TXT", ProgramRun.OrderFile("PO3", qty:="ten"))
            run.Run()

            Assert.Empty(run.Rows("OrderHed"))
            ' A header or part error moves the file to ErrorBackup, with its .err file.
            Assert.True(File.Exists(run.FtpPath("inbound/ErrorBackup/TERMS.TXT")))
            Assert.Contains("Error: Invalid payment terms.30 DAYS NET", File.ReadAllText(run.FtpPath("inbound/ErrorBackup/TERMS.TXT.err")))
            Assert.True(File.Exists(run.FtpPath("inbound/ErrorBackup/PART.TXT")))
            Assert.Contains("Error: Not found our part number. Customer Part: C-999", File.ReadAllText(run.FtpPath("inbound/ErrorBackup/PART.TXT.err")))
            ' A line error leaves the file where it is.
            Assert.Equal({"QTY.TXT"}, Directory.GetFiles(run.FtpPath("inbound")).Select(Function(entry) Path.GetFileName(entry)))
            ' No file was imported, so no Backup folder was ever created.
            Assert.False(Directory.Exists(run.FtpPath("inbound/Backup")))
        End Using
    End Sub

End Class
