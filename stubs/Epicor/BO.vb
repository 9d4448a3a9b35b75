' Stand-in for the ERP's client assemblies (Epicor.Mfg.BO): the business objects and data sets
' that the program calls, working on the tables that the session loaded from Vantage.xml.
Imports Epicor.Mfg.Core

Namespace Epicor.Mfg.BO

    ''' <summary>
    ''' What every business object shares: GetList on its list table, and reading and storing a
    ''' record (a header and its child rows) by its key, the first column of each table.
    ''' </summary>
    Public MustInherit Class BusinessObject(Of TList As {DataSet, New})
        Protected ReadOnly Pool As ConnectionPool

        Protected Sub New(ByVal pool As ConnectionPool)
            Me.Pool = pool
        End Sub

        ''' <summary>The rows that match the where clause, all on one page.</summary>
        Public Function GetList(ByVal whereClause As String, ByVal pageSize As Integer, ByVal absolutePage As Integer, ByRef morePages As Boolean) As TList
            ' In this stub pageSize and absolutePage are ignored and morePages is always set to
            ' False, so every matching row comes back in one call. The ERP's own GetList returns
            ' one page of pageSize rows, chosen by absolutePage.
            Dim list As New TList()
            For Each row In Pool.Data.Tables(list.Tables(0).TableName).Select(whereClause)
                list.Tables(0).ImportRow(row)
            Next
            morePages = False
            Return list
        End Function

        Protected Function Fetch(Of TRecord As {DataSet, New})(ByVal key As Object) As TRecord
            Dim record As New TRecord()
            For Each table As DataTable In record.Tables
                For Each row In Pool.Rows(table.TableName, key)
                    table.ImportRow(row)
                Next
            Next
            If record.Tables(0).Rows.Count = 0 Then Throw New ArgumentException(record.Tables(0).TableName & " " & key.ToString & " not found.")
            Return record
        End Function

        ''' <summary>Puts the record's rows in place of those stored under the key, and writes the file.</summary>
        Protected Sub Store(ByVal record As DataSet, ByVal key As Object)
            For Each table As DataTable In record.Tables
                For Each row In Pool.Rows(table.TableName, key)
                    Pool.Data.Tables(table.TableName).Rows.Remove(row)
                Next
                For Each row As DataRow In table.Rows
                    Pool.Data.Tables(table.TableName).ImportRow(row)
                Next
            Next
            Pool.Save()
        End Sub

        ''' <summary>The highest number in the column plus one; 1 for an empty table.</summary>
        Protected Shared Function NextNumber(ByVal table As DataTable, ByVal column As String) As Integer
            Dim last = table.Compute("Max(" & column & ")", "")
            Return If(IsDBNull(last), 0, CInt(last)) + 1
        End Function
    End Class

    Public Class Company
        Inherits BusinessObject(Of CompanyDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub

        Public Function GetByID(ByVal company As String) As CompanyDataSet
            Return Fetch(Of CompanyDataSet)(company)
        End Function
    End Class

    Public Class Customer
        Inherits BusinessObject(Of CustomerListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub
    End Class

    Public Class CustXPrt
        Inherits BusinessObject(Of CustXPrtListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub
    End Class

    Public Class Terms
        Inherits BusinessObject(Of TermsListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub
    End Class

    Public Class Fob
        Inherits BusinessObject(Of FobListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub
    End Class

    Public Class ShipVia
        Inherits BusinessObject(Of ShipViaListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub
    End Class

    Public Class SalesOrder
        Inherits BusinessObject(Of OrderHedListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub

        Public Function GetByID(ByVal orderNum As Integer) As SalesOrderDataSet
            Return Fetch(Of SalesOrderDataSet)(orderNum)
        End Function

        Public Sub GetNewOrderHed(ByVal ds As SalesOrderDataSet)
            Dim header = ds.Tables("OrderHed").NewRow()
            header("OrderDate") = Today
            ds.Tables("OrderHed").Rows.Add(header)
        End Sub

        ''' <summary>Fills the customer's number, terms and ship via from the header's CustomerCustID.</summary>
        Public Sub ChangeSoldToID(ByVal ds As SalesOrderDataSet)
            Dim header = ds.Tables("OrderHed").Rows(0)
            Dim customers = Pool.Data.Tables("Customer").Select("CustID = '" & header("CustomerCustID").ToString.Replace("'", "''") & "'")
            If customers.Length = 0 Then Throw New ArgumentException("Customer " & header("CustomerCustID").ToString & " not found.")
            header("CustNum") = customers(0)("CustNum")
            header("TermsCode") = customers(0)("TermsCode")
            header("ShipViaCode") = customers(0)("ShipViaCode")
        End Sub

        ''' <summary>A new header (OrderNum 0) is numbered first; then the order is stored with its lines.</summary>
        Public Sub Update(ByVal ds As SalesOrderDataSet)
            Dim header = ds.Tables("OrderHed").Rows(0)
            If CInt(header("OrderNum")) = 0 Then header("OrderNum") = NextNumber(Pool.Data.Tables("OrderHed"), "OrderNum")
            Store(ds, header("OrderNum"))
        End Sub

        Public Sub GetNewOrderDtl(ByVal ds As SalesOrderDataSet, ByVal orderNum As Integer)
            Dim line = ds.OrderDtl.NewRow()
            line("OrderNum") = orderNum
            line("OrderLine") = NextNumber(ds.OrderDtl, "OrderLine")
            line("RequestDate") = ds.Tables("OrderHed").Rows(0)("OrderDate")
            line("NeedByDate") = ds.Tables("OrderHed").Rows(0)("OrderDate")
            ds.OrderDtl.Rows.Add(line)
        End Sub

        Public Sub DeleteByID(ByVal orderNum As Integer)
            Store(New SalesOrderDataSet(), orderNum)
        End Sub

        ' The ERP's recalculations of fields that the program never reads: they leave the data as it is.
        Public Sub ChangeCurrencyCode(ByVal ds As SalesOrderDataSet)
        End Sub

        Public Sub ChangePartNum(ByVal ds As SalesOrderDataSet, ByVal substitutePartExist As Boolean)
        End Sub

        Public Sub ChangeUnitPrice(ByVal ds As SalesOrderDataSet)
        End Sub

        Public Sub ChangeNeedByDate(ByVal ds As SalesOrderDataSet, ByVal tableName As String)
        End Sub
    End Class

    Public Class UD39
        Inherits BusinessObject(Of UD39ListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub

        Public Sub GetaNewUD39(ByVal ds As UD39DataSet)
            ds.Tables("UD39").Rows.Add(ds.Tables("UD39").NewRow())
        End Sub

        ''' <summary>Stores the data set's rows, each in place of a stored row with the same Key1 and Key2.</summary>
        Public Sub Update(ByVal ds As UD39DataSet)
            Dim stored = Pool.Data.Tables("UD39")
            For Each row As DataRow In ds.Tables("UD39").Rows
                For Each old In Pool.Rows("UD39", row("Key1"), row("Key2"))
                    stored.Rows.Remove(old)
                Next
                stored.ImportRow(row)
            Next
            Pool.Save()
        End Sub
    End Class

    Public Class CustShip
        Inherits BusinessObject(Of ShipHeadListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub

        Public Function GetByID(ByVal packNum As Integer) As CustShipDataSet
            Return Fetch(Of CustShipDataSet)(packNum)
        End Function
    End Class

    Public Class ARInvoice
        Inherits BusinessObject(Of InvcHeadListDataSet)
        Public Sub New(ByVal pool As ConnectionPool)
            MyBase.New(pool)
        End Sub

        Public Function GetByID(ByVal invoiceNum As Integer) As ARInvoiceDataSet
            Return Fetch(Of ARInvoiceDataSet)(invoiceNum)
        End Function
    End Class

    ''' <summary>The company record, typed as the program reads it.</summary>
    Public Class CompanyDataSet
        Inherits DataSet
        Public Sub New()
            Tables.Add(New CompanyDataTable())
        End Sub

        Public ReadOnly Property Company As CompanyDataTable
            Get
                Return CType(Tables("Company"), CompanyDataTable)
            End Get
        End Property

        Public Class CompanyDataTable
            Inherits DataTable
            Public Sub New()
                MyBase.New("Company")
                ConnectionPool.AddColumns(Me)
            End Sub

            Protected Overrides Function GetRowType() As Type
                Return GetType(CompanyRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
                Return New CompanyRow(builder)
            End Function
        End Class

        Public Class CompanyRow
            Inherits DataRow
            Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ShortChar01 As String
                Get
                    Return Me("ShortChar01").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar02 As String
                Get
                    Return Me("ShortChar02").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar03 As String
                Get
                    Return Me("ShortChar03").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar04 As String
                Get
                    Return Me("ShortChar04").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar05 As String
                Get
                    Return Me("ShortChar05").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar06 As String
                Get
                    Return Me("ShortChar06").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar07 As String
                Get
                    Return Me("ShortChar07").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar08 As String
                Get
                    Return Me("ShortChar08").ToString
                End Get
            End Property
            Public ReadOnly Property ShortChar09 As String
                Get
                    Return Me("ShortChar09").ToString
                End Get
            End Property
        End Class
    End Class

    Public Class SalesOrderDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "OrderHed", "OrderDtl")
        End Sub

        Public ReadOnly Property OrderDtl As DataTable
            Get
                Return Tables("OrderDtl")
            End Get
        End Property
    End Class

    Public Class CustShipDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "ShipHead", "ShipDtl")
        End Sub
    End Class

    Public Class ARInvoiceDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "InvcHead", "InvcDtl", "InvcTax")
        End Sub
    End Class

    Public Class UD39DataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "UD39")
        End Sub
    End Class

    Public Class UD39ListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "UD39")
        End Sub
    End Class

    Public Class CustomerListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "Customer")
        End Sub
    End Class

    Public Class CustXPrtListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "CustXPrt")
        End Sub
    End Class

    Public Class TermsListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "Terms")
        End Sub
    End Class

    Public Class FobListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "FOB")
        End Sub
    End Class

    Public Class ShipViaListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "ShipVia")
        End Sub
    End Class

    Public Class OrderHedListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "OrderHed")
        End Sub
    End Class

    Public Class ShipHeadListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "ShipHead")
        End Sub
    End Class

    Public Class InvcHeadListDataSet
        Inherits DataSet
        Public Sub New()
            ConnectionPool.AddTables(Me, "InvcHead")
        End Sub
    End Class

End Namespace
