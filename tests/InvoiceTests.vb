''' <summary>A posted invoice goes out as INVOIC, once; a credit memo as BGM+381.</summary>
Public Class InvoiceTests

    <Fact>
    Public Sub PostedInvoiceAndCreditMemoAreSentOnce()
        Using run As New ProgramRun()
            run.ImportOrder("PO1001")
            run.AddRows("<InvcHead><InvoiceNum>900</InvoiceNum><CustNum>1</CustNum><Posted>true</Posted><CheckBox01>true</CheckBox01><InvoiceDate>2027-01-11T00:00:00</InvoiceDate><DueDate>2027-02-25T00:00:00</DueDate></InvcHead>" &
                        "<InvcDtl><InvoiceNum>900</InvoiceNum><InvoiceLine>1</InvoiceLine><OrderNum>1</OrderNum><OrderLine>1</OrderLine><XPartNum>C-100</XPartNum><OurShipQty>50</OurShipQty><DocUnitPrice>12.50</DocUnitPrice></InvcDtl>" &
                        "<InvcDtl><InvoiceNum>900</InvoiceNum><InvoiceLine>2</InvoiceLine><OrderNum>1</OrderNum><OrderLine>2</OrderLine><XPartNum>C-200</XPartNum><OurShipQty>40</OurShipQty><DocUnitPrice>2.00</DocUnitPrice></InvcDtl>" &
                        "<InvcTax><InvoiceNum>900</InvoiceNum><InvoiceLine>0</InvoiceLine><Percent>20</Percent><DocTaxAmt>141</DocTaxAmt></InvcTax>" &
                        "<InvcTax><InvoiceNum>900</InvoiceNum><InvoiceLine>1</InvoiceLine><Percent>20</Percent><DocTaxAmt>125</DocTaxAmt></InvcTax>" &
                        "<InvcTax><InvoiceNum>900</InvoiceNum><InvoiceLine>2</InvoiceLine><Percent>20</Percent><DocTaxAmt>16</DocTaxAmt></InvcTax>" &
                        "<InvcHead><InvoiceNum>901</InvoiceNum><CustNum>1</CustNum><Posted>true</Posted><CheckBox01>true</CheckBox01><CreditMemo>true</CreditMemo><InvoiceDate>2027-01-12T00:00:00</InvoiceDate><DueDate>2027-01-12T00:00:00</DueDate></InvcHead>" &
                        "<InvcDtl><InvoiceNum>901</InvoiceNum><InvoiceLine>1</InvoiceLine><OrderNum>1</OrderNum><OrderLine>1</OrderLine><XPartNum>C-100</XPartNum><OurShipQty>-2</OurShipQty><DocUnitPrice>12.50</DocUnitPrice></InvcDtl>")
            run.AssertNothingMarkedWithoutOutboundFolder()
            run.Run()

            Dim sent = run.Sent("Invoic_900.las")
            Assert.Equal("UNA:+.? 'UNB+UNOZ:1+HITECHINDASIA:30+6430046780002:30+120314:1326+12345667890++INVOIC001+++UN'UNH+1+INVOIC:1:911:UN:++:" &
                         "'BGM+380+900++'DTM+3:20270111:102'RFF+CR:CR-77'RFF+CO:PO1001'NAD+BY+1111::9'NAD+IV+2222::9'NAD+SE+3333::9'NAD+DP+4444::9" &
                         "'CUX+5:EUR'PAT+1'DTM+13:20270225:102'UNS+D" &
                         "'LIN+1++C-100:IN'IMD+F+8+-::92:Bolt M6'QTY+47:50:PCE'MOA+79:625.00'PRI+INV:12.50:EA'RFF+LI:10'TAX+7+VAT+++:::20+O'MOA+150:125" &
                         "'LIN+2++C-200:IN'IMD+F+8+-::92:Nut M6'QTY+47:40:PCE'MOA+79:80.00'PRI+INV:2.00:EA'RFF+LI:20'TAX+7+VAT+++:::20+O'MOA+150:16" &
                         "'UNS+S'MOA+39:705'MOA+125:846'TAX+7+VAT+++:::20+O'MOA+125:846'MOA+150:141" &
                         "'UNT+36+1'UNZ+1+12345667890'", sent)
            ' The credit memo goes out with BGM+381 instead of 380, dated from its own
            ' InvoiceDate.
            Assert.Contains("'BGM+381+901++'DTM+3:20270112:102'", File.ReadAllText(run.FtpPath("outbound/Invoic_901.las")))
            ' Both invoices are recorded in UD39 under Key1 INVOICE. The keys are sorted before
            ' comparing, so the test does not depend on the order of the stored rows.
            Assert.Equal({"INVOICE|900", "INVOICE|901"}, run.Rows("UD39").Select(Function(row) ProgramRun.Fields(row, "Key1", "Key2")).OrderBy(Function(key) key))

            run.AssertNothingSentAgain()
        End Using
    End Sub

End Class
