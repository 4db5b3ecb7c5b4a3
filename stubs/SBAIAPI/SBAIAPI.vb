' Stand-in for the accounting host's SDK interface assembly SBAIAPI, which can't be had here: the
' types that ERP.exe calls, with only the members it calls. stubs/SBAAPI implements them.
Imports System.Collections
Imports System.Data

Namespace Microsoft.BusinessSolutions.SmallBusinessAccounting

    ' Both names of each item type stand for one value.
    Public Enum AccountType
        KitItem = 1
        InventoryItem = 2
        NonInventoryItem = 3
        ServiceItem = 4
        acctKitItem = KitItem
        acctInventoryItem = InventoryItem
        acctNonInventoryItem = NonInventoryItem
        acctServiceItem = ServiceItem
    End Enum

    Public Enum FinancialAccountType
        Bank = 1
        AccountsReceivable
        OtherCurrentAsset
        FixedAsset
        AccountsPayable
        OtherCurrentLiability
        LongTermLiability
        Equity
        Income
        CostOfGoodsSold
        Expense
    End Enum

    Public Enum DocumentLineType
        Item = 1
        GeneralLedgerAccount
        Comment
        SalesInvoiceItemLine
        SalesInvoiceKitLine
        SalesInvoiceTaxLine
        SalesInvoiceDescriptionLine
    End Enum

    Public Enum CustomerVendorAddressType
        Business = 1
        Main
    End Enum

    Public Enum CustomerVendorPhoneType
        Business = 1
        Work
    End Enum

    Public Enum CustomerVendorFaxType
        Business = 1
        Work
    End Enum

    Public Enum CustomerVendorEmailType
        Primary = 1
        Work
    End Enum

    Public Interface ISmallBusinessInstance
        Sub LogOn(ByVal databaseName As String, ByVal serverName As String)
        Sub LogOff()
        ReadOnly Property IsConnected() As Boolean
        ReadOnly Property ItemAccounts() As IItemView
        ReadOnly Property CustomerAccounts() As ICustomerAccountView
        ReadOnly Property VendorAccounts() As IVendorAccountView
        ReadOnly Property FinancialAccounts() As IFinancialAccountView
        ReadOnly Property ItemTaxGroups() As IItemTaxGroupView
        ReadOnly Property TaxCodes() As ITaxCodeView
        ReadOnly Property SalesTaxGroups() As ISalesTaxGroupView
        ReadOnly Property PaymentTerms() As IPaymentTermView
        Function CreateKitItemAccount() As IKitItemAccount
        Function CreateInventoryItemAccount() As IInventoryItemAccount
        Function CreateNonInventoryItemAccount() As INonInventoryItemAccount
        Function CreateServiceItemAccount() As IServiceItemAccount
        Function CreateVendorBill(ByVal isRecurring As Boolean, ByVal isCredit As Boolean) As IVendorBill
        Function CreateSalesInvoice(ByVal isRecurring As Boolean) As ISalesInvoice
    End Interface

    ' A view gives the rows of one kind of record and the record behind a row.
    Public Interface IBaseMasterView
        ReadOnly Property DataView() As DataView
        Function GetByDataRow(ByVal row As DataRow) As Object
    End Interface

    Public Interface IItemView
        Inherits IBaseMasterView
    End Interface

    Public Interface ICustomerAccountView
        Inherits IBaseMasterView
    End Interface

    Public Interface IVendorAccountView
        Inherits IBaseMasterView
    End Interface

    Public Interface IFinancialAccountView
        Inherits IBaseMasterView
    End Interface

    Public Interface IItemTaxGroupView
        Inherits IBaseMasterView
    End Interface

    Public Interface ITaxCodeView
        Inherits IBaseMasterView
    End Interface

    Public Interface ISalesTaxGroupView
        Inherits IBaseMasterView
    End Interface

    Public Interface IPaymentTermView
        Inherits IBaseMasterView
    End Interface

    Public Interface IAccount
        Property Name() As String
        ReadOnly Property DisplayNumber() As String
        ReadOnly Property Active() As Boolean
    End Interface

    Public Interface IFinancialAccount
        Inherits IAccount
        ReadOnly Property FinancialAccountType() As FinancialAccountType
        ReadOnly Property Comments() As String
    End Interface

    Public Interface IItemAccount
        Inherits IAccount
        ReadOnly Property AccountType() As AccountType
        Property SalesDescription() As String
        Property SalesPrice() As Decimal
        ReadOnly Property IsNew() As Boolean
        Sub SetAllPropertiesToDefaultValues()
        Sub Save()
        Sub Delete()
    End Interface

    Public Interface IKitItemAccount
        Inherits IItemAccount
        ReadOnly Property Cost() As Decimal
    End Interface

    ' What inventory, non-inventory and service items share.
    Public Interface IPurchasedItemAccount
        Inherits IItemAccount
        Property PurchaseDescription() As String
        Property SalesStandardCost() As Decimal
        Property PurchasePrice() As Decimal
        Property SalesFinancialAccount() As IFinancialAccount
        Property PurchaseFinancialAccount() As IFinancialAccount
    End Interface

    Public Interface IInventoryItemAccount
        Inherits IPurchasedItemAccount
        Property ReorderPoint() As SqlTypes.SqlDecimal
        Property CogsFinancialAccount() As IFinancialAccount
    End Interface

    Public Interface INonInventoryItemAccount
        Inherits IPurchasedItemAccount
    End Interface

    Public Interface IServiceItemAccount
        Inherits IPurchasedItemAccount
    End Interface

    Public Interface ICustomerVendorAccount
        Inherits IAccount
        ReadOnly Property CustomerVendorAddresses() As ICustomerVendorAddresses
        ReadOnly Property CustomerVendorPhones() As ICustomerVendorPhones
        ReadOnly Property CustomerVendorFaxes() As ICustomerVendorFaxes
        ReadOnly Property CustomerVendorEmails() As ICustomerVendorEmails
        Function GetPrimaryContact() As IContact
    End Interface

    Public Interface ICustomerAccount
        Inherits ICustomerVendorAccount
    End Interface

    Public Interface IVendorAccount
        Inherits ICustomerVendorAccount
    End Interface

    Public Interface IVendorTaxVendorAccount
        Inherits IVendorAccount
    End Interface

    Public Interface IContact
        ReadOnly Property Name() As String
    End Interface

    Public Interface ICountry
        ReadOnly Property Name() As String
    End Interface

    Public Interface ICustomerVendorAddress
        ReadOnly Property Address1() As String
        ReadOnly Property Address2() As String
        ReadOnly Property City() As String
        ReadOnly Property State() As String
        ReadOnly Property ZipCode() As String
        ReadOnly Property Country() As ICountry
    End Interface

    Public Interface ICustomerVendorPhone
        ReadOnly Property PhoneNumber() As String
    End Interface

    Public Interface ICustomerVendorFax
        ReadOnly Property FaxNumber() As String
    End Interface

    Public Interface ICustomerVendorEmail
        ReadOnly Property EmailAddress() As String
    End Interface

    ' Each GetByType gives the one of that type, or an empty one where there is none.
    Public Interface ICustomerVendorAddresses
        Function GetByType(ByVal type As CustomerVendorAddressType) As ICustomerVendorAddress
    End Interface

    Public Interface ICustomerVendorPhones
        Function GetByType(ByVal type As CustomerVendorPhoneType) As ICustomerVendorPhone
    End Interface

    Public Interface ICustomerVendorFaxes
        Function GetByType(ByVal type As CustomerVendorFaxType) As ICustomerVendorFax
    End Interface

    Public Interface ICustomerVendorEmails
        Function GetByType(ByVal type As CustomerVendorEmailType) As ICustomerVendorEmail
    End Interface

    Public Interface IItemTaxGroup
        ReadOnly Property Name() As String
        ReadOnly Property AutoIncludeAllTaxCodes() As Boolean
    End Interface

    Public Interface ITaxRateValue
        ReadOnly Property Percentage() As Decimal
    End Interface

    Public Interface ITaxCode
        ReadOnly Property Name() As String
        ReadOnly Property Description() As String
        Function TaxRateValueForDate(ByVal day As Date) As ITaxRateValue
    End Interface

    Public Interface ISalesTaxGroupDetail
        ReadOnly Property TaxCode() As ITaxCode
    End Interface

    Public Interface ISalesTaxGroupDetails
        ReadOnly Property ChildList() As ArrayList
    End Interface

    Public Interface ISalesTaxGroup
        ReadOnly Property Name() As String
        ReadOnly Property SalesTaxGroupDetails() As ISalesTaxGroupDetails
    End Interface

    Public Interface IPaymentTerm
        ReadOnly Property Name() As String
    End Interface

    ' The header that vendor bills and sales invoices share.
    Public Interface IDocument
        Property AllowNegativeInventory() As Boolean
        Property AllowMoreThanUpStreamQuantity() As Boolean
        Property AllowLessThanQuantityInvoiced() As Boolean
        Property FriendlyDocumentName() As String
        Property ReferenceNumber() As String
        Property DocumentDisplayNumber() As String
        Property FinancialDateTime() As Date
        Sub Save()
        Sub Delete()
    End Interface

    Public Interface IVendorBill
        Inherits IDocument
        Property VendorAccount() As IVendorAccount
        Function CreateVendorBillLine(ByVal lineType As DocumentLineType) As IDocumentLine
    End Interface

    Public Interface ISalesInvoice
        Inherits IDocument
        Property CustomerAccount() As ICustomerAccount
        Function CreateSalesInvoiceLine(ByVal lineType As DocumentLineType) As IDocumentLine
    End Interface

    Public Interface IDocumentLine
        Property Description() As String
    End Interface

    Public Interface IDescriptionLine
        Inherits IDocumentLine
    End Interface

    Public Interface IItemLine
        Inherits IDocumentLine
        Property LineItem() As IItemAccount
        Property Quantity() As Decimal
        Property UnitPrice() As Decimal
    End Interface

    Public Interface IKitLine
        Inherits IItemLine
    End Interface

    Public Interface IExpenseLine
        Inherits IDocumentLine
        Property FinancialAccount() As IFinancialAccount
        Property Quantity() As Decimal
        Property UnitPrice() As Decimal
    End Interface

    Public Interface ITaxLine
        Inherits IExpenseLine
    End Interface

End Namespace
