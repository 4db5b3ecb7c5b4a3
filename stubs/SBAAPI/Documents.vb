' Stand-in for the accounting host's vendor bills and sales invoices (part of the SBAAPI.DLL
' stand-in): a document and its lines are kept in the company file once it is saved.
Imports System.Collections.Generic
Imports System.Data

Namespace Microsoft.BusinessSolutions.SmallBusinessAccounting

    Friend Class Document
        Implements IVendorBill, ISalesInvoice

        Private mSba As SmallBusinessInstance
        Private mRow As DataRow
        Private mAccount As ICustomerVendorAccount
        Private mLines As New List(Of DocumentLine)

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal kind As String)
            mSba = sba
            mRow = sba.Table("Document").NewRow()
            mRow("Kind") = kind
            mRow("FinancialDateTime") = Today
        End Sub

        Public Property VendorAccount() As IVendorAccount Implements IVendorBill.VendorAccount
            Get
                Return CType(mAccount, IVendorAccount)
            End Get
            Set(ByVal Value As IVendorAccount)
                SetAccount(Value)
            End Set
        End Property

        Public Property CustomerAccount() As ICustomerAccount Implements ISalesInvoice.CustomerAccount
            Get
                Return CType(mAccount, ICustomerAccount)
            End Get
            Set(ByVal Value As ICustomerAccount)
                SetAccount(Value)
            End Set
        End Property

        Private Sub SetAccount(ByVal account As ICustomerVendorAccount)
            mAccount = account
            mRow("Account") = account.Name
        End Sub

        Public Property AllowNegativeInventory() As Boolean Implements IDocument.AllowNegativeInventory
            Get
                Return CBool(mRow("AllowNegativeInventory"))
            End Get
            Set(ByVal Value As Boolean)
                mRow("AllowNegativeInventory") = Value
            End Set
        End Property

        Public Property AllowMoreThanUpStreamQuantity() As Boolean Implements IDocument.AllowMoreThanUpStreamQuantity
            Get
                Return CBool(mRow("AllowMoreThanUpStreamQuantity"))
            End Get
            Set(ByVal Value As Boolean)
                mRow("AllowMoreThanUpStreamQuantity") = Value
            End Set
        End Property

        Public Property AllowLessThanQuantityInvoiced() As Boolean Implements IDocument.AllowLessThanQuantityInvoiced
            Get
                Return CBool(mRow("AllowLessThanQuantityInvoiced"))
            End Get
            Set(ByVal Value As Boolean)
                mRow("AllowLessThanQuantityInvoiced") = Value
            End Set
        End Property

        Public Property FriendlyDocumentName() As String Implements IDocument.FriendlyDocumentName
            Get
                Return CStr(mRow("FriendlyDocumentName"))
            End Get
            Set(ByVal Value As String)
                mRow("FriendlyDocumentName") = Value
            End Set
        End Property

        Public Property ReferenceNumber() As String Implements IDocument.ReferenceNumber
            Get
                Return CStr(mRow("ReferenceNumber"))
            End Get
            Set(ByVal Value As String)
                mRow("ReferenceNumber") = Value
            End Set
        End Property

        Public Property DocumentDisplayNumber() As String Implements IDocument.DocumentDisplayNumber
            Get
                Return CStr(mRow("DocumentDisplayNumber"))
            End Get
            Set(ByVal Value As String)
                mRow("DocumentDisplayNumber") = Value
            End Set
        End Property

        Public Property FinancialDateTime() As Date Implements IDocument.FinancialDateTime
            Get
                Return CDate(mRow("FinancialDateTime"))
            End Get
            Set(ByVal Value As Date)
                mRow("FinancialDateTime") = Value
            End Set
        End Property

        Private Function NewLine(ByVal lineType As DocumentLineType) As IDocumentLine
            Dim line As New DocumentLine(mSba.Table("DocumentLine").NewRow(), lineType)
            mLines.Add(line)
            Return line
        End Function

        Public Function CreateVendorBillLine(ByVal lineType As DocumentLineType) As IDocumentLine Implements IVendorBill.CreateVendorBillLine
            Return NewLine(lineType)
        End Function

        Public Function CreateSalesInvoiceLine(ByVal lineType As DocumentLineType) As IDocumentLine Implements ISalesInvoice.CreateSalesInvoiceLine
            Return NewLine(lineType)
        End Function

        ' Keeps the header and every line in the company file.
        Public Sub Save() Implements IDocument.Save
            If mRow.RowState = DataRowState.Detached Then
                mRow("ID") = mSba.NextID("Document")
                mRow.Table.Rows.Add(mRow)
            End If
            For Each line As DocumentLine In mLines
                If line.Row.RowState = DataRowState.Detached Then
                    line.Row("DocumentID") = mRow("ID")
                    line.Row.Table.Rows.Add(line.Row)
                End If
            Next
            mSba.WriteCompany()
        End Sub

        ' A saved document is taken out of the company file; an unsaved one is dropped.
        Public Sub Delete() Implements IDocument.Delete
            If mRow.RowState = DataRowState.Detached Then Exit Sub
            For Each line As DocumentLine In mLines
                If line.Row.RowState <> DataRowState.Detached Then line.Row.Table.Rows.Remove(line.Row)
            Next
            mRow.Table.Rows.Remove(mRow)
            mSba.WriteCompany()
        End Sub
    End Class

    ' A line of any kind: item, kit, general-ledger, tax or description.
    Friend Class DocumentLine
        Implements IKitLine, ITaxLine, IDescriptionLine

        Friend Row As DataRow
        Private mItem As IItemAccount
        Private mAccount As IFinancialAccount

        Friend Sub New(ByVal row As DataRow, ByVal lineType As DocumentLineType)
            Me.Row = row
            row("LineType") = lineType.ToString
        End Sub

        Public Property Description() As String Implements IDocumentLine.Description
            Get
                Return CStr(Row("Description"))
            End Get
            Set(ByVal Value As String)
                Row("Description") = Value
            End Set
        End Property

        Public Property LineItem() As IItemAccount Implements IItemLine.LineItem
            Get
                Return mItem
            End Get
            Set(ByVal Value As IItemAccount)
                mItem = Value
                Row("Item") = Value.Name
            End Set
        End Property

        Public Property FinancialAccount() As IFinancialAccount Implements IExpenseLine.FinancialAccount
            Get
                Return mAccount
            End Get
            Set(ByVal Value As IFinancialAccount)
                mAccount = Value
                Row("FinancialAccount") = Value.Name
            End Set
        End Property

        Public Property Quantity() As Decimal Implements IItemLine.Quantity, IExpenseLine.Quantity
            Get
                Return CDec(Row("Quantity"))
            End Get
            Set(ByVal Value As Decimal)
                Row("Quantity") = Value
            End Set
        End Property

        Public Property UnitPrice() As Decimal Implements IItemLine.UnitPrice, IExpenseLine.UnitPrice
            Get
                Return CDec(Row("UnitPrice"))
            End Get
            Set(ByVal Value As Decimal)
                Row("UnitPrice") = Value
            End Set
        End Property
    End Class

End Namespace
