' Stand-in for the accounting host's SBAAPI.DLL, a whole program that can't be had here. It keeps a
' company in one XML data file, <server folder>/<company database>.xml, and gives ERP.exe the
' records and documents that it reads and writes there.
Imports System.Collections
Imports System.Data
Imports System.IO

Namespace Microsoft.BusinessSolutions.SmallBusinessAccounting

    Public Class SmallBusinessInstance
        Implements ISmallBusinessInstance

        ' The company's tables and their columns; a column without a type holds text.
        Private Shared ReadOnly Layout As String() = { _
            "FinancialAccount:Name,Active:Boolean,ModifiedDateTime:DateTime,DisplayNumber,FinancialAccountType,Comments", _
            "Item:Name,Active:Boolean,ModifiedDateTime:DateTime,AccountType,SalesDescription,PurchaseDescription,SalesPrice:Decimal,PurchasePrice:Decimal,SalesStandardCost:Decimal,Cost:Decimal,ReorderPoint:Decimal,SalesFinancialAccount,PurchaseFinancialAccount,CogsFinancialAccount", _
            "Customer:ID:Int32,Name,Active:Boolean,ModifiedDateTime:DateTime,PrimaryContact", _
            "Vendor:ID:Int32,Name,Active:Boolean,ModifiedDateTime:DateTime,PrimaryContact", _
            "Address:AccountID:Int32,Type,Address1,Address2,City,State,ZipCode,Country", _
            "Phone:AccountID:Int32,Type,Value", _
            "Fax:AccountID:Int32,Type,Value", _
            "Email:AccountID:Int32,Type,Value", _
            "ItemTaxGroup:Name,Active:Boolean,ModifiedDateTime:DateTime,AutoIncludeAllTaxCodes:Boolean", _
            "TaxCode:Name,Active:Boolean,ModifiedDateTime:DateTime,Description", _
            "TaxRate:TaxCode,EffectiveDate:DateTime,Percentage:Decimal", _
            "SalesTaxGroup:Name,Active:Boolean,ModifiedDateTime:DateTime", _
            "SalesTaxGroupDetail:SalesTaxGroup,TaxCode", _
            "PaymentTerm:Name,Active:Boolean,ModifiedDateTime:DateTime", _
            "Document:ID:Int32,Kind,Account,FriendlyDocumentName,ReferenceNumber,DocumentDisplayNumber,FinancialDateTime:DateTime,AllowNegativeInventory:Boolean,AllowMoreThanUpStreamQuantity:Boolean,AllowLessThanQuantityInvoiced:Boolean", _
            "DocumentLine:DocumentID:Int32,LineType,Item,FinancialAccount,Quantity:Decimal,UnitPrice:Decimal,Description"}

        Private mFile As String
        Private mData As DataSet
        Private mViews As New Hashtable

        ''' <summary>
        ''' Opens the company file named after the database in the folder that the server name
        ''' names. An unknown company throws.
        ''' </summary>
        Public Sub LogOn(ByVal databaseName As String, ByVal serverName As String) Implements ISmallBusinessInstance.LogOn
            Dim file As String = Path.Combine(serverName, databaseName & ".xml")
            If Not IO.File.Exists(file) Then
                Throw New ArgumentException("No company database """ & databaseName & """ on server """ & serverName & """.")
            End If
            Dim data As New DataSet("Company")
            For Each table As String In Layout
                Dim parts As String() = table.Split(":"c)
                Dim dt As DataTable = data.Tables.Add(parts(0))
                For Each column As String In String.Join(":", parts, 1, parts.Length - 1).Split(","c)
                    Dim nameAndType As String() = column.Split(":"c)
                    Dim dc As DataColumn
                    If nameAndType.Length = 1 Then
                        dc = dt.Columns.Add(column, GetType(String))
                    Else
                        dc = dt.Columns.Add(nameAndType(0), Type.GetType("System." & nameAndType(1)))
                    End If
                    If dc.ColumnName = "Active" Then dc.DefaultValue = True
                Next
            Next
            data.ReadXml(file, XmlReadMode.IgnoreSchema)
            ' ReadXml leaves a column empty where a record omits it: a record that says nothing of
            ' Active is active.
            For Each dt As DataTable In data.Tables
                If dt.Columns.Contains("Active") Then
                    For Each row As DataRow In dt.Rows
                        If IsDBNull(row("Active")) Then row("Active") = True
                    Next
                End If
            Next
            mData = data
            mFile = file
            mViews.Clear()
        End Sub

        Public Sub LogOff() Implements ISmallBusinessInstance.LogOff
            mData = Nothing
            mFile = Nothing
            mViews.Clear()
        End Sub

        Public ReadOnly Property IsConnected() As Boolean Implements ISmallBusinessInstance.IsConnected
            Get
                Return mData IsNot Nothing
            End Get
        End Property

        Friend Function Table(ByVal name As String) As DataTable
            If mData Is Nothing Then Throw New InvalidOperationException("Not logged on to a company.")
            Return mData.Tables(name)
        End Function

        ' The first row whose column holds this value, or Nothing.
        Friend Function FindRow(ByVal tableName As String, ByVal column As String, ByVal value As Object) As DataRow
            For Each row As DataRow In Table(tableName).Rows
                If row(column).Equals(value) Then Return row
            Next
            Return Nothing
        End Function

        Friend Function NextID(ByVal tableName As String) As Integer
            Dim max As Object = Table(tableName).Compute("Max(ID)", "")
            If IsDBNull(max) Then Return 1
            Return CInt(max) + 1
        End Function

        Friend Sub WriteCompany()
            mData.WriteXml(mFile)
        End Sub

        ' The record behind a row of any table that a view shows, typed by its table.
        Friend Function Record(ByVal row As DataRow) As Object
            If row Is Nothing Then Return Nothing
            Select Case row.Table.TableName
                Case "FinancialAccount"
                    Return New FinancialAccount(Me, row)
                Case "Item"
                    Return New ItemAccount(Me, row)
                Case "Customer", "Vendor"
                    Return New CustomerVendorAccount(Me, row)
                Case "ItemTaxGroup"
                    Return New ItemTaxGroup(Me, row)
                Case "TaxCode"
                    Return New TaxCode(Me, row)
                Case "SalesTaxGroup"
                    Return New SalesTaxGroup(Me, row)
                Case Else
                    Return New PaymentTerm(Me, row)
            End Select
        End Function

        ' Each view is made once a logon, so every call gives the same DataView.
        Private Function View(ByVal tableName As String) As MasterView
            If Not mViews.ContainsKey(tableName) Then mViews(tableName) = New MasterView(Me, Table(tableName))
            Return CType(mViews(tableName), MasterView)
        End Function

        Public ReadOnly Property ItemAccounts() As IItemView Implements ISmallBusinessInstance.ItemAccounts
            Get
                Return View("Item")
            End Get
        End Property

        Public ReadOnly Property CustomerAccounts() As ICustomerAccountView Implements ISmallBusinessInstance.CustomerAccounts
            Get
                Return View("Customer")
            End Get
        End Property

        Public ReadOnly Property VendorAccounts() As IVendorAccountView Implements ISmallBusinessInstance.VendorAccounts
            Get
                Return View("Vendor")
            End Get
        End Property

        Public ReadOnly Property FinancialAccounts() As IFinancialAccountView Implements ISmallBusinessInstance.FinancialAccounts
            Get
                Return View("FinancialAccount")
            End Get
        End Property

        Public ReadOnly Property ItemTaxGroups() As IItemTaxGroupView Implements ISmallBusinessInstance.ItemTaxGroups
            Get
                Return View("ItemTaxGroup")
            End Get
        End Property

        Public ReadOnly Property TaxCodes() As ITaxCodeView Implements ISmallBusinessInstance.TaxCodes
            Get
                Return View("TaxCode")
            End Get
        End Property

        Public ReadOnly Property SalesTaxGroups() As ISalesTaxGroupView Implements ISmallBusinessInstance.SalesTaxGroups
            Get
                Return View("SalesTaxGroup")
            End Get
        End Property

        Public ReadOnly Property PaymentTerms() As IPaymentTermView Implements ISmallBusinessInstance.PaymentTerms
            Get
                Return View("PaymentTerm")
            End Get
        End Property

        Private Function NewItem(ByVal kind As String) As ItemAccount
            Dim row As DataRow = Table("Item").NewRow()
            row("AccountType") = kind
            Return New ItemAccount(Me, row)
        End Function

        Public Function CreateKitItemAccount() As IKitItemAccount Implements ISmallBusinessInstance.CreateKitItemAccount
            Return NewItem("KitItem")
        End Function

        Public Function CreateInventoryItemAccount() As IInventoryItemAccount Implements ISmallBusinessInstance.CreateInventoryItemAccount
            Return NewItem("InventoryItem")
        End Function

        Public Function CreateNonInventoryItemAccount() As INonInventoryItemAccount Implements ISmallBusinessInstance.CreateNonInventoryItemAccount
            Return NewItem("NonInventoryItem")
        End Function

        Public Function CreateServiceItemAccount() As IServiceItemAccount Implements ISmallBusinessInstance.CreateServiceItemAccount
            Return NewItem("ServiceItem")
        End Function

        Public Function CreateVendorBill(ByVal isRecurring As Boolean, ByVal isCredit As Boolean) As IVendorBill Implements ISmallBusinessInstance.CreateVendorBill
            ' This stub ignores isRecurring and isCredit: every call passes the kind "VendorBill",
            ' whereas the library's flags ask for a recurring bill or a vendor credit.
            Return New Document(Me, "VendorBill")
        End Function

        Public Function CreateSalesInvoice(ByVal isRecurring As Boolean) As ISalesInvoice Implements ISmallBusinessInstance.CreateSalesInvoice
            ' isRecurring is ignored here as well, so every call passes the kind "SalesInvoice",
            ' whereas the library's flag asks for a recurring invoice.
            Return New Document(Me, "SalesInvoice")
        End Function

    End Class

    ' One view a table: the same DataView every time, and the record behind each of its rows.
    Friend Class MasterView
        Implements IItemView, ICustomerAccountView, IVendorAccountView, IFinancialAccountView, IItemTaxGroupView, ITaxCodeView, ISalesTaxGroupView, IPaymentTermView

        Private mSba As SmallBusinessInstance
        Private mView As DataView

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal table As DataTable)
            mSba = sba
            mView = New DataView(table)
        End Sub

        Public ReadOnly Property DataView() As DataView Implements IBaseMasterView.DataView
            Get
                Return mView
            End Get
        End Property

        Public Function GetByDataRow(ByVal row As DataRow) As Object Implements IBaseMasterView.GetByDataRow
            Return mSba.Record(row)
        End Function
    End Class

End Namespace
