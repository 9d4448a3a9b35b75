''' <summary>An order set EDIReady in the ERP goes back as ORDRSP, once.</summary>
Public Class OrderResponseTests

    <Fact>
    Public Sub ReadyOrderIsConfirmedOnce()
        Using run As New ProgramRun()
            run.ImportOrder("PO1001")
            ' Marks the imported order ready and sets the first detail line's selling quantity to
            ' 90, so the response must carry the ERP value rather than the ordered 100.
            run.Edit(Sub(vantage)
                         vantage.Element("OrderHed").SetElementValue("EDIReady", "true")
                         vantage.Element("OrderDtl").SetElementValue("SellingQuantity", "90")
                     End Sub)
            ' While the outbound folder is unusable the response is held back and no UD39 mark is
            ' written.
            run.AssertNothingMarkedWithoutOutboundFolder()
            ' This second run sends the held response; PO1002 is not EDIReady, so it adds no file.
            run.ImportOrder("PO1002")

            Assert.Equal({"Ordrsp_1.txt"}, Directory.GetFiles(run.FtpPath("outbound")).Select(Function(entry) Path.GetFileName(entry)))
            Dim sent = run.Sent("Ordrsp_1.txt")
            Assert.Equal("UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++ORDRSP001+++UN'UNH+1+ORDRSP:1:911:UN:++:" &
                         "'BGM+231+1++'DTM+137:" & Today.ToString("yyyyMMdd") & ":102'RFF+CR:CR-77'RFF+CO:PO1001" &
                         "'NAD+BY+1111::9'NAD+IV+2222::9'NAD+SE+3333::9'NAD+DP+4444::9'CUX+5:EUR'UNS+D" &
                         "'LIN+1++C-100:IN'IMD+F+8+-::92:Bolt M6'QTY+113:90:PCE'PRI+AAA:12.50:EA'DTM+69:20270115:102'RFF+LI:10" &
                         "'LIN+2++C-200:IN'IMD+F+8+-::92:Nut M6'QTY+113:50:PCE'PRI+AAA:2.00:EA'DTM+69:20270120:102'RFF+LI:20" &
                         "'UNS+S'UNT+25+1'UNZ+1+12345667890'", sent)
            Assert.Equal({"ORDER|1"}, run.Rows("UD39").Select(Function(row) ProgramRun.Fields(row, "Key1", "Key2")))

            run.AssertNothingSentAgain()
        End Using
    End Sub

End Class
