' Stand-in for the ERP's client assemblies (Epicor.Mfg.Core). There is no application server: the
' session reads the ERP's tables from Vantage.xml in the working directory, and every change is
' written back to that file at once.

Namespace Epicor.Mfg.Core

    Public Class Session
        Implements IDisposable

        Public Property CompanyID As String
        Public ReadOnly Property ConnectionPool As ConnectionPool

        ''' <summary>A missing Vantage.xml throws, as an unreachable server would.</summary>
        Public Sub New(ByVal userID As String, ByVal password As String, ByVal uri As String)
            ConnectionPool = New ConnectionPool(Path.Combine(Environment.CurrentDirectory, "Vantage.xml"))
        End Sub

        Public Sub OnSessionClosing()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The ERP's tables as loaded from Vantage.xml, handed to the business objects.
    ''' </summary>
    Public Class ConnectionPool
        ' Each table, then its columns; a column without a type is text.
        Private Shared ReadOnly Schema As String() = {
            "Company Company ShortChar01 ShortChar02 ShortChar03 ShortChar04 ShortChar05 ShortChar06 ShortChar07 ShortChar08 ShortChar09",
            "Customer CustNum:Int32 CustID TermsCode ShipViaCode",
            "CustXPrt CustNum:Int32 XPartNum PartNum",
            "Terms TermsCode",
            "FOB FOB",
            "ShipVia ShipVia",
            "OrderHed OrderNum:Int32 CustNum:Int32 CustomerCustID PONum OrderDate:DateTime TermsCode ShipViaCode FOB CurrencyCode Number01:Decimal ShortChar01 Character01 EDIReady:Boolean",
            "OrderDtl OrderNum:Int32 OrderLine:Int32 PartNum XPartNum LineDesc SellingQuantity:Decimal DocUnitPrice:Decimal Number01:Decimal CheckBox01:Boolean ShortChar01 ShortChar02 ShortChar03 Character01 RequestDate:DateTime NeedByDate:DateTime",
            "UD39 Key1 Key2 ShortChar01",
            "ShipHead PackNum:Int32 CustNum:Int32 ShipDate:DateTime ReadyToInvoice:Boolean CheckBox01:Boolean",
            "ShipDtl PackNum:Int32 PackLine:Int32 OrderNum:Int32 OrderLine:Int32 XPartNum OurInventoryShipQty:Decimal OurJobShipQty:Decimal",
            "InvcHead InvoiceNum:Int32 CustNum:Int32 Posted:Boolean CheckBox01:Boolean CreditMemo:Boolean InvoiceDate:DateTime DueDate:DateTime",
            "InvcDtl InvoiceNum:Int32 InvoiceLine:Int32 OrderNum:Int32 OrderLine:Int32 XPartNum OurShipQty:Decimal DocUnitPrice:Decimal",
            "InvcTax InvoiceNum:Int32 InvoiceLine:Int32 Percent:Decimal DocTaxAmt:Decimal"}

        Friend ReadOnly Data As New DataSet("Vantage")
        Private ReadOnly FileName As String

        Friend Sub New(ByVal fileName As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("The ERP's data file is missing.", fileName)
            Me.FileName = fileName
            AddTables(Data, Schema.Select(Function(spec) spec.Split(" "c)(0)).ToArray())
            Data.ReadXml(fileName, XmlReadMode.IgnoreSchema)
            ' A field that a row leaves out takes its column's default, as a new row does.
            For Each table As DataTable In Data.Tables
                For Each row As DataRow In table.Rows
                    For Each column As DataColumn In table.Columns
                        If row.IsNull(column) Then row(column) = column.DefaultValue
                    Next
                Next
            Next
        End Sub

        Friend Shared Sub AddTables(ByVal ds As DataSet, ByVal ParamArray tableNames As String())
            For Each name In tableNames
                ds.Tables.Add(AddColumns(New DataTable(name)))
            Next
        End Sub

        ''' <summary>Gives the table its columns from the schema: "" for text, 0, False, and no date.</summary>
        Friend Shared Function AddColumns(ByVal table As DataTable) As DataTable
            For Each field In Array.Find(Schema, Function(spec) spec.StartsWith(table.TableName & " ")).Split(" "c).Skip(1)
                Dim parts = (field & ":String").Split(":"c)
                Dim column = table.Columns.Add(parts(0), Type.GetType("System." & parts(1)))
                If column.DataType Is GetType(DateTime) Then
                    column.DateTimeMode = DataSetDateTime.Unspecified
                ElseIf column.DataType Is GetType(String) Then
                    column.DefaultValue = ""
                Else
                    column.DefaultValue = Activator.CreateInstance(column.DataType)
                End If
            Next
            Return table
        End Function

        ''' <summary>The stored rows whose first columns hold the keys, ordered by their first two columns.</summary>
        Friend Function Rows(ByVal tableName As String, ByVal ParamArray keys As Object()) As DataRow()
            Dim table = Data.Tables(tableName)
            Dim filter = String.Join(" And ", keys.Select(Function(key, i) table.Columns(i).ColumnName & " = '" & key.ToString.Replace("'", "''") & "'"))
            Return table.Select(filter, table.Columns(0).ColumnName & ", " & table.Columns(1).ColumnName)
        End Function

        Friend Sub Save()
            Data.WriteXml(FileName)
        End Sub
    End Class

End Namespace
