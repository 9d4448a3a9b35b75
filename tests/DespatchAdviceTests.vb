''' <summary>A pack ready to invoice goes out as DESADV, once.</summary>
Public Class DespatchAdviceTests

    <Fact>
    Public Sub ReadyPackIsSentOnceAndAPackWithoutEdiOrderIsSkipped()
        Using run As New ProgramRun()
            run.ImportOrder("PO1001")
            ' Pack 7 ships both lines of the order that ImportOrder made, which is order 1. Pack 8
            ' ships order 50. These rows add order 50 directly, with PONum BY PHONE and a line
            ' that has no XPartNum, so it has no imported order file behind it.
            run.AddRows("<ShipHead><PackNum>7</PackNum><CustNum>1</CustNum><ShipDate>2027-01-10T00:00:00</ShipDate><ReadyToInvoice>true</ReadyToInvoice><CheckBox01>true</CheckBox01></ShipHead>" &
                        "<ShipDtl><PackNum>7</PackNum><PackLine>1</PackLine><OrderNum>1</OrderNum><OrderLine>1</OrderLine><XPartNum>C-100</XPartNum><OurInventoryShipQty>30</OurInventoryShipQty><OurJobShipQty>20</OurJobShipQty></ShipDtl>" &
                        "<ShipDtl><PackNum>7</PackNum><PackLine>2</PackLine><OrderNum>1</OrderNum><OrderLine>2</OrderLine><XPartNum>C-200</XPartNum><OurInventoryShipQty>45</OurInventoryShipQty></ShipDtl>" &
                        "<OrderHed><OrderNum>50</OrderNum><CustNum>1</CustNum><PONum>BY PHONE</PONum></OrderHed>" &
                        "<OrderDtl><OrderNum>50</OrderNum><OrderLine>1</OrderLine><PartNum>P-100</PartNum></OrderDtl>" &
                        "<ShipHead><PackNum>8</PackNum><CustNum>1</CustNum><ShipDate>2027-01-10T00:00:00</ShipDate><ReadyToInvoice>true</ReadyToInvoice><CheckBox01>true</CheckBox01></ShipHead>" &
                        "<ShipDtl><PackNum>8</PackNum><PackLine>1</PackLine><OrderNum>50</OrderNum><OrderLine>1</OrderLine><OurInventoryShipQty>5</OurInventoryShipQty></ShipDtl>")
            run.AssertNothingMarkedWithoutOutboundFolder()
            run.Run()

            ' Only pack 7 produces a file, named Desadv_ plus its PackNum. Pack 8 produces none,
            ' even though it is also ReadyToInvoice with CheckBox01 set.
            Assert.Equal({"Desadv_7.des"}, Directory.GetFiles(run.FtpPath("outbound")).Select(Function(entry) Path.GetFileName(entry)))
            Dim sent = run.Sent("Desadv_7.des")
            Assert.Equal("UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++DESADV001+++UN'UNH+1+DESADV:D:00A:UN:++:" &
                         "'BGM+351+7++'DTM+137:" & Today.ToString("yyyyMMdd") & ":102'DTM+11:20270110:102'DTM+132:20270110:102" &
                         "'RFF+CR:CR-77'RFF+CO:PO1001'RFF+VN:1'RFF+AEL:7'NAD+BY+1111::9'NAD+IV+2222::9'NAD+SE+3333::9'NAD+DP+4444::9" &
                         "'TOD+6++BY TRUCK'TDT+20++5:EX WORKS'LOC+8+:::Soltelio Stock'CPS+1++1'PAC+2++PC:::Parcel'PCI++223344-1:223344-2" &
                         "'LIN+1++C-100:IN'IMD+F+8+-::92:Bolt M6'QTY+21:50:PCE'QTY+12:50:PCE'RFF+LI:10" &
                         "'LIN+2++C-200:IN'IMD+F+8+-::92:Nut M6'QTY+21:45:PCE'QTY+12:45:PCE'RFF+LI:20" &
                         "'UNS+S'UNT+31+1'UNZ+1+12345667890'", sent)
            ' The sent pack is recorded in UD39 with Key1 SHIP and Key2 the PackNum. Pack 8 gets
            ' no row.
            Assert.Equal({"SHIP|7"}, run.Rows("UD39").Select(Function(row) ProgramRun.Fields(row, "Key1", "Key2")))

            run.AssertNothingSentAgain()
        End Using
    End Sub

End Class
