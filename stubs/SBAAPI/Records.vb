' Stand-in for the accounting host's records (part of the SBAAPI.DLL stand-in): each wraps one row
' of the company file.
Imports System.Collections
Imports System.Data

Namespace Microsoft.BusinessSolutions.SmallBusinessAccounting

    Friend MustInherit Class Record
        Protected mSba As SmallBusinessInstance
        Protected mRow As DataRow

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            mSba = sba
            mRow = row
        End Sub

        Protected Function Text(ByVal column As String) As String
            If Not mRow.Table.Columns.Contains(column) OrElse IsDBNull(mRow(column)) Then Return ""
            Return CStr(mRow(column))
        End Function

        Protected Function Number(ByVal column As String) As Decimal
            If IsDBNull(mRow(column)) Then Return 0
            Return CDec(mRow(column))
        End Function

        ' A financial account that the row names, or Nothing.
        Protected Function FinancialAccountIn(ByVal column As String) As IFinancialAccount
            Return CType(mSba.Record(mSba.FindRow("FinancialAccount", "Name", Text(column))), IFinancialAccount)
        End Function

        Protected Sub SetFinancialAccountIn(ByVal column As String, ByVal account As IFinancialAccount)
            If account Is Nothing Then mRow(column) = DBNull.Value Else mRow(column) = account.Name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Text("Name")
            End Get
        End Property
    End Class

    Friend Class Account
        Inherits Record
        Implements IAccount

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public Property AccountName() As String Implements IAccount.Name
            Get
                Return Text("Name")
            End Get
            Set(ByVal Value As String)
                mRow("Name") = Value
            End Set
        End Property

        Public ReadOnly Property DisplayNumber() As String Implements IAccount.DisplayNumber
            Get
                Return Text("DisplayNumber")
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IAccount.Active
            Get
                Return CBool(mRow("Active"))
            End Get
        End Property
    End Class

    Friend Class FinancialAccount
        Inherits Account
        Implements IFinancialAccount

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property FinancialAccountType() As FinancialAccountType Implements IFinancialAccount.FinancialAccountType
            Get
                Return CType([Enum].Parse(GetType(FinancialAccountType), Text("FinancialAccountType")), FinancialAccountType)
            End Get
        End Property

        Public ReadOnly Property Comments() As String Implements IFinancialAccount.Comments
            Get
                Return Text("Comments")
            End Get
        End Property
    End Class

    ' Every kind of item; AccountType tells which it is.
    Friend Class ItemAccount
        Inherits Account
        Implements IKitItemAccount, IInventoryItemAccount, INonInventoryItemAccount, IServiceItemAccount

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property AccountType() As AccountType Implements IItemAccount.AccountType
            Get
                Return CType([Enum].Parse(GetType(AccountType), Text("AccountType")), AccountType)
            End Get
        End Property

        Public Property SalesDescription() As String Implements IItemAccount.SalesDescription
            Get
                Return Text("SalesDescription")
            End Get
            Set(ByVal Value As String)
                mRow("SalesDescription") = Value
            End Set
        End Property

        Public Property PurchaseDescription() As String Implements IPurchasedItemAccount.PurchaseDescription
            Get
                Return Text("PurchaseDescription")
            End Get
            Set(ByVal Value As String)
                mRow("PurchaseDescription") = Value
            End Set
        End Property

        Public Property SalesPrice() As Decimal Implements IItemAccount.SalesPrice
            Get
                Return Number("SalesPrice")
            End Get
            Set(ByVal Value As Decimal)
                mRow("SalesPrice") = Value
            End Set
        End Property

        Public Property PurchasePrice() As Decimal Implements IPurchasedItemAccount.PurchasePrice
            Get
                Return Number("PurchasePrice")
            End Get
            Set(ByVal Value As Decimal)
                mRow("PurchasePrice") = Value
            End Set
        End Property

        Public Property SalesStandardCost() As Decimal Implements IPurchasedItemAccount.SalesStandardCost
            Get
                Return Number("SalesStandardCost")
            End Get
            Set(ByVal Value As Decimal)
                mRow("SalesStandardCost") = Value
            End Set
        End Property

        Public ReadOnly Property Cost() As Decimal Implements IKitItemAccount.Cost
            Get
                Return Number("Cost")
            End Get
        End Property

        Public Property ReorderPoint() As SqlTypes.SqlDecimal Implements IInventoryItemAccount.ReorderPoint
            Get
                If IsDBNull(mRow("ReorderPoint")) Then Return SqlTypes.SqlDecimal.Null
                Return New SqlTypes.SqlDecimal(CDec(mRow("ReorderPoint")))
            End Get
            Set(ByVal Value As SqlTypes.SqlDecimal)
                If Value.IsNull Then mRow("ReorderPoint") = DBNull.Value Else mRow("ReorderPoint") = Value.Value
            End Set
        End Property

        Public Property SalesFinancialAccount() As IFinancialAccount Implements IPurchasedItemAccount.SalesFinancialAccount
            Get
                Return FinancialAccountIn("SalesFinancialAccount")
            End Get
            Set(ByVal Value As IFinancialAccount)
                SetFinancialAccountIn("SalesFinancialAccount", Value)
            End Set
        End Property

        Public Property PurchaseFinancialAccount() As IFinancialAccount Implements IPurchasedItemAccount.PurchaseFinancialAccount
            Get
                Return FinancialAccountIn("PurchaseFinancialAccount")
            End Get
            Set(ByVal Value As IFinancialAccount)
                SetFinancialAccountIn("PurchaseFinancialAccount", Value)
            End Set
        End Property

        Public Property CogsFinancialAccount() As IFinancialAccount Implements IInventoryItemAccount.CogsFinancialAccount
            Get
                Return FinancialAccountIn("CogsFinancialAccount")
            End Get
            Set(ByVal Value As IFinancialAccount)
                SetFinancialAccountIn("CogsFinancialAccount", Value)
            End Set
        End Property

        Public ReadOnly Property IsNew() As Boolean Implements IItemAccount.IsNew
            Get
                Return mRow.RowState = DataRowState.Detached
            End Get
        End Property

        ' Every field but the kind goes back to its default: no name, no accounts, active, zero.
        Public Sub SetAllPropertiesToDefaultValues() Implements IItemAccount.SetAllPropertiesToDefaultValues
            Dim kind As String = Text("AccountType")
            For Each column As DataColumn In mRow.Table.Columns
                mRow(column) = column.DefaultValue
            Next
            mRow("AccountType") = kind
        End Sub

        ' Adds a new item or keeps the changes to an existing one, and writes the company file.
        Public Sub Save() Implements IItemAccount.Save
            mRow("ModifiedDateTime") = Now
            If IsNew Then mRow.Table.Rows.Add(mRow)
            mSba.WriteCompany()
        End Sub

        Public Sub Delete() Implements IItemAccount.Delete
            If IsNew Then Exit Sub
            mRow.Table.Rows.Remove(mRow)
            mSba.WriteCompany()
        End Sub
    End Class

    ' A customer or a vendor, with its addresses, phones, faxes and e-mails.
    Friend Class CustomerVendorAccount
        Inherits Account
        Implements ICustomerAccount, IVendorTaxVendorAccount, ICustomerVendorAddresses, ICustomerVendorPhones, ICustomerVendorFaxes, ICustomerVendorEmails

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property CustomerVendorAddresses() As ICustomerVendorAddresses Implements ICustomerVendorAccount.CustomerVendorAddresses
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CustomerVendorPhones() As ICustomerVendorPhones Implements ICustomerVendorAccount.CustomerVendorPhones
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CustomerVendorFaxes() As ICustomerVendorFaxes Implements ICustomerVendorAccount.CustomerVendorFaxes
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CustomerVendorEmails() As ICustomerVendorEmails Implements ICustomerVendorAccount.CustomerVendorEmails
            Get
                Return Me
            End Get
        End Property

        Public Function GetPrimaryContact() As IContact Implements ICustomerVendorAccount.GetPrimaryContact
            If Text("PrimaryContact").Length = 0 Then Return Nothing
            Return New Named(Text("PrimaryContact"))
        End Function

        ' The one of this type that belongs to this account, or an empty one.
        Private Function OfType(ByVal tableName As String, ByVal type As String) As ContactDetail
            Dim table As DataTable = mSba.Table(tableName)
            For Each row As DataRow In table.Rows
                If row("AccountID").Equals(mRow("ID")) AndAlso CStr(row("Type")) = type Then Return New ContactDetail(mSba, row)
            Next
            Return New ContactDetail(mSba, table.NewRow())
        End Function

        Public Function AddressByType(ByVal type As CustomerVendorAddressType) As ICustomerVendorAddress Implements ICustomerVendorAddresses.GetByType
            Return OfType("Address", type.ToString)
        End Function

        Public Function PhoneByType(ByVal type As CustomerVendorPhoneType) As ICustomerVendorPhone Implements ICustomerVendorPhones.GetByType
            Return OfType("Phone", type.ToString)
        End Function

        Public Function FaxByType(ByVal type As CustomerVendorFaxType) As ICustomerVendorFax Implements ICustomerVendorFaxes.GetByType
            Return OfType("Fax", type.ToString)
        End Function

        Public Function EmailByType(ByVal type As CustomerVendorEmailType) As ICustomerVendorEmail Implements ICustomerVendorEmails.GetByType
            Return OfType("Email", type.ToString)
        End Function
    End Class

    ' An address, phone, fax or e-mail of a customer or vendor.
    Friend Class ContactDetail
        Inherits Record
        Implements ICustomerVendorAddress, ICustomerVendorPhone, ICustomerVendorFax, ICustomerVendorEmail

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property Address1() As String Implements ICustomerVendorAddress.Address1
            Get
                Return Text("Address1")
            End Get
        End Property

        Public ReadOnly Property Address2() As String Implements ICustomerVendorAddress.Address2
            Get
                Return Text("Address2")
            End Get
        End Property

        Public ReadOnly Property City() As String Implements ICustomerVendorAddress.City
            Get
                Return Text("City")
            End Get
        End Property

        Public ReadOnly Property State() As String Implements ICustomerVendorAddress.State
            Get
                Return Text("State")
            End Get
        End Property

        Public ReadOnly Property ZipCode() As String Implements ICustomerVendorAddress.ZipCode
            Get
                Return Text("ZipCode")
            End Get
        End Property

        Public ReadOnly Property Country() As ICountry Implements ICustomerVendorAddress.Country
            Get
                If Text("Country").Length = 0 Then Return Nothing
                Return New Named(Text("Country"))
            End Get
        End Property

        Public ReadOnly Property Value() As String Implements ICustomerVendorPhone.PhoneNumber, ICustomerVendorFax.FaxNumber, ICustomerVendorEmail.EmailAddress
            Get
                Return Text("Value")
            End Get
        End Property
    End Class

    ' A contact or a country: only its name is kept.
    Friend Class Named
        Implements IContact, ICountry

        Private mName As String

        Friend Sub New(ByVal name As String)
            mName = name
        End Sub

        Public ReadOnly Property Name() As String Implements IContact.Name, ICountry.Name
            Get
                Return mName
            End Get
        End Property
    End Class

    Friend Class ItemTaxGroup
        Inherits Record
        Implements IItemTaxGroup

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property GroupName() As String Implements IItemTaxGroup.Name
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property AutoIncludeAllTaxCodes() As Boolean Implements IItemTaxGroup.AutoIncludeAllTaxCodes
            Get
                Return Not IsDBNull(mRow("AutoIncludeAllTaxCodes")) AndAlso CBool(mRow("AutoIncludeAllTaxCodes"))
            End Get
        End Property
    End Class

    Friend Class TaxCode
        Inherits Record
        Implements ITaxCode

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property CodeName() As String Implements ITaxCode.Name
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ITaxCode.Description
            Get
                Return Text("Description")
            End Get
        End Property

        ' The rate that took effect last on or before the day; 0 where none had yet.
        Public Function TaxRateValueForDate(ByVal day As Date) As ITaxRateValue Implements ITaxCode.TaxRateValueForDate
            Dim latest As Date = Date.MinValue
            Dim rateValue As New TaxRateValue
            For Each rate As DataRow In mSba.Table("TaxRate").Rows
                If CStr(rate("TaxCode")) = Name AndAlso CDate(rate("EffectiveDate")) <= day AndAlso CDate(rate("EffectiveDate")) >= latest Then
                    latest = CDate(rate("EffectiveDate"))
                    rateValue.Value = CDec(rate("Percentage"))
                End If
            Next
            Return rateValue
        End Function
    End Class

    Friend Class TaxRateValue
        Implements ITaxRateValue

        Friend Value As Decimal

        Public ReadOnly Property Percentage() As Decimal Implements ITaxRateValue.Percentage
            Get
                Return Value
            End Get
        End Property
    End Class

    Friend Class SalesTaxGroup
        Inherits Record
        Implements ISalesTaxGroup, ISalesTaxGroupDetails

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property GroupName() As String Implements ISalesTaxGroup.Name
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property SalesTaxGroupDetails() As ISalesTaxGroupDetails Implements ISalesTaxGroup.SalesTaxGroupDetails
            Get
                Return Me
            End Get
        End Property

        ' One detail a member tax code.
        Public ReadOnly Property ChildList() As ArrayList Implements ISalesTaxGroupDetails.ChildList
            Get
                Dim details As New ArrayList
                For Each member As DataRow In mSba.Table("SalesTaxGroupDetail").Rows
                    If CStr(member("SalesTaxGroup")) = Name Then
                        details.Add(New SalesTaxGroupDetail(New TaxCode(mSba, mSba.FindRow("TaxCode", "Name", member("TaxCode")))))
                    End If
                Next
                Return details
            End Get
        End Property
    End Class

    Friend Class SalesTaxGroupDetail
        Implements ISalesTaxGroupDetail

        Private mTaxCode As ITaxCode

        Friend Sub New(ByVal code As ITaxCode)
            mTaxCode = code
        End Sub

        Public ReadOnly Property TaxCode() As ITaxCode Implements ISalesTaxGroupDetail.TaxCode
            Get
                Return mTaxCode
            End Get
        End Property
    End Class

    Friend Class PaymentTerm
        Inherits Record
        Implements IPaymentTerm

        Friend Sub New(ByVal sba As SmallBusinessInstance, ByVal row As DataRow)
            MyBase.New(sba, row)
        End Sub

        Public ReadOnly Property TermName() As String Implements IPaymentTerm.Name
            Get
                Return Name
            End Get
        End Property
    End Class

End Namespace
