' Part of the stand-in for QuickBooks and its SDK (see QBFC10.vb): the interfaces the program
' reads, each holding only the members the modules call. QBObject serves them all by member name.
Namespace Interop.QBFC10

    Public Enum ENResponseType
        rtAccountQueryRs = 1082
        rtBillPaymentCheckQueryRs = 2000
        rtBillPaymentCreditCardQueryRs = 1122
        rtBillQueryRs = 2001
        rtCheckQueryRs = 2002
        rtClassQueryRs = 2003
        rtCreditMemoQueryRs = 1037
        rtCustomerMsgQueryRs = 1085
        rtCustomerQueryRs = 2004
        rtCustomerTypeQueryRs = 2005
        rtDepositQueryRs = 2006
        rtEmployeeQueryRs = 1002
        rtEntityQueryRs = 2007
        rtEstimateQueryRs = 2008
        rtInvoiceQueryRs = 2009
        rtItemDiscountQueryRs = 1039
        rtItemFixedAssetQueryRs = 1169
        rtItemGroupQueryRs = 2010
        rtItemInventoryAssemblyQueryRs = 1124
        rtItemInventoryQueryRs = 2011
        rtItemNonInventoryQueryRs = 1102
        rtItemOtherChargeQueryRs = 2012
        rtItemPaymentQueryRs = 1080
        rtItemQueryRs = 1023
        rtItemReceiptQueryRs = 1179
        rtItemSalesTaxGroupQueryRs = 2013
        rtItemSalesTaxQueryRs = 2014
        rtItemServiceQueryRs = 2015
        rtItemSubtotalQueryRs = 1092
        rtJobTypeQueryRs = 2016
        rtJournalEntryQueryRs = 2017
        rtOtherNameQueryRs = 1010
        rtPaymentMethodQueryRs = 2018
        rtPurchaseOrderQueryRs = 1041
        rtReceivePaymentQueryRs = 2019
        rtSalesOrderQueryRs = 2020
        rtSalesReceiptQueryRs = 1044
        rtSalesRepQueryRs = 2021
        rtSalesTaxCodeQueryRs = 2022
        rtShipMethodQueryRs = 1036
        rtTermsQueryRs = 2023
        rtTimeTrackingQueryRs = 2024
        rtToDoQueryRs = 2025
        rtTransactionQueryRs = 2026
        rtVendorQueryRs = 1110
        rtVendorTypeQueryRs = 2027
    End Enum

    Partial Public Interface IMsgSetRequest
        Function AppendAccountQueryRq() As IAccountQuery
        Function AppendBillPaymentCheckQueryRq() As IBillPaymentCheckQuery
        Function AppendBillPaymentCreditCardQueryRq() As IBillPaymentCreditCardQuery
        Function AppendBillQueryRq() As IBillQuery
        Function AppendCheckQueryRq() As ICheckQuery
        Function AppendClassQueryRq() As IClassQuery
        Function AppendCreditMemoQueryRq() As ICreditMemoQuery
        Function AppendCustomerMsgQueryRq() As ICustomerMsgQuery
        Function AppendCustomerQueryRq() As ICustomerQuery
        Function AppendCustomerTypeQueryRq() As ICustomerTypeQuery
        Function AppendDepositQueryRq() As IDepositQuery
        Function AppendEmployeeQueryRq() As IEmployeeQuery
        Function AppendEntityQueryRq() As IEntityQuery
        Function AppendEstimateQueryRq() As IEstimateQuery
        Function AppendInvoiceQueryRq() As IInvoiceQuery
        Function AppendItemDiscountQueryRq() As IItemDiscountQuery
        Function AppendItemFixedAssetQueryRq() As IItemFixedAssetQuery
        Function AppendItemGroupQueryRq() As IItemGroupQuery
        Function AppendItemInventoryAssemblyQueryRq() As IItemInventoryAssemblyQuery
        Function AppendItemInventoryQueryRq() As IItemInventoryQuery
        Function AppendItemNonInventoryQueryRq() As IItemNonInventoryQuery
        Function AppendItemOtherChargeQueryRq() As IItemOtherChargeQuery
        Function AppendItemPaymentQueryRq() As IItemPaymentQuery
        Function AppendItemQueryRq() As IItemQuery
        Function AppendItemReceiptQueryRq() As IItemReceiptQuery
        Function AppendItemSalesTaxGroupQueryRq() As IItemSalesTaxGroupQuery
        Function AppendItemSalesTaxQueryRq() As IItemSalesTaxQuery
        Function AppendItemServiceQueryRq() As IItemServiceQuery
        Function AppendItemSubtotalQueryRq() As IItemSubtotalQuery
        Function AppendJobTypeQueryRq() As IJobTypeQuery
        Function AppendJournalEntryQueryRq() As IJournalEntryQuery
        Function AppendOtherNameQueryRq() As IOtherNameQuery
        Function AppendPaymentMethodQueryRq() As IPaymentMethodQuery
        Function AppendPurchaseOrderQueryRq() As IPurchaseOrderQuery
        Function AppendReceivePaymentQueryRq() As IReceivePaymentQuery
        Function AppendSalesOrderQueryRq() As ISalesOrderQuery
        Function AppendSalesReceiptQueryRq() As ISalesReceiptQuery
        Function AppendSalesRepQueryRq() As ISalesRepQuery
        Function AppendSalesTaxCodeQueryRq() As ISalesTaxCodeQuery
        Function AppendShipMethodQueryRq() As IShipMethodQuery
        Function AppendTermsQueryRq() As ITermsQuery
        Function AppendTimeTrackingQueryRq() As ITimeTrackingQuery
        Function AppendToDoQueryRq() As IToDoQuery
        Function AppendTransactionQueryRq() As ITransactionQuery
        Function AppendVendorQueryRq() As IVendorQuery
        Function AppendVendorTypeQueryRq() As IVendorTypeQuery
    End Interface

    Public Interface IAccountListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface IAccountQuery
        ReadOnly Property ORAccountListQuery As IORAccountListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IAccountRet
        ReadOnly Property AccountNumber As IQBValue(Of String)
        ReadOnly Property AccountType As IQBValue(Of String)
        ReadOnly Property Balance As IQBValue(Of Double)
        ReadOnly Property CashFlowClassification As IQBValue(Of String)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property SpecialAccountType As IQBValue(Of String)
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TaxLineInfoRet As ITaxLineInfoRet
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalBalance As IQBValue(Of Double)
    End Interface
    Public Interface IAccountRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IAccountRet
    End Interface
    Public Interface IAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IAppliedToTxnRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property BalanceRemaining As IQBValue(Of Double)
        ReadOnly Property DiscountAccountRef As IQBBaseRef
        ReadOnly Property DiscountAmount As IQBValue(Of Double)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnType As IQBValue(Of String)
    End Interface
    Public Interface IAppliedToTxnRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IAppliedToTxnRet
    End Interface
    Public Interface IBillAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IBillFilter
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface IBillPaymentCheckQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IBillPaymentCheckRet
        ReadOnly Property APAccountRef As IQBBaseRef
        ReadOnly Property Address As IAddress
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property AppliedToTxnRetList As IAppliedToTxnRetList
        ReadOnly Property BankAccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property PayeeEntityRef As IQBBaseRef
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IBillPaymentCheckRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IBillPaymentCheckRet
    End Interface
    Public Interface IBillPaymentCreditCardQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IBillPaymentCreditCardRet
        ReadOnly Property APAccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property AppliedToTxnRetList As IAppliedToTxnRetList
        ReadOnly Property CreditCardAccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property PayeeEntityRef As IQBBaseRef
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IBillPaymentCreditCardRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IBillPaymentCreditCardRet
    End Interface
    Public Interface IBillQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORBillQuery As IORBillQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IBillRet
        ReadOnly Property APAccountRef As IQBBaseRef
        ReadOnly Property AmountDue As IQBValue(Of Double)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property ExpenseLineRetList As IExpenseLineRetList
        ReadOnly Property IsPaid As IQBValue(Of Boolean)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORItemLineRetList As IORItemLineRetList
        ReadOnly Property OpenAmount As IQBValue(Of Double)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
        ReadOnly Property VendorRef As IQBBaseRef
    End Interface
    Public Interface IBillRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IBillRet
    End Interface
    Public Interface ICashBackInfoRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property TxnLineID As IQBValue(Of String)
    End Interface
    Public Interface ICheckQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface ICheckRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Address As IAddress
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property ExpenseLineRetList As IExpenseLineRetList
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORItemLineRetList As IORItemLineRetList
        ReadOnly Property PayeeEntityRef As IQBBaseRef
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface ICheckRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ICheckRet
    End Interface
    Public Interface IClassQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface IClassRet
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IClassRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IClassRet
    End Interface
    Public Interface ICreditMemoLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ICreditMemoLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ORRate As IORRate
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property ServiceDate As IQBValue(Of Date)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ICreditMemoQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface ICreditMemoRet
        ReadOnly Property ARAccountRef As IQBBaseRef
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CreditRemaining As IQBValue(Of Double)
        ReadOnly Property CustomerMsgRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property CustomerSalesTaxCodeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsPending As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORCreditMemoLineRetList As IORCreditMemoLineRetList
        ReadOnly Property Other As IQBValue(Of String)
        ReadOnly Property PONumber As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxPercentage As IQBValue(Of Double)
        ReadOnly Property SalesTaxTotal As IQBValue(Of Double)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property ShipDate As IQBValue(Of Date)
        ReadOnly Property ShipMethodRef As IQBBaseRef
        ReadOnly Property Subtotal As IQBValue(Of Double)
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface ICreditMemoRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ICreditMemoRet
    End Interface
    Public Interface ICustomerListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface ICustomerMsgQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface ICustomerMsgRet
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface ICustomerMsgRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ICustomerMsgRet
    End Interface
    Public Interface ICustomerQuery
        ReadOnly Property ORCustomerListQuery As IORCustomerListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface ICustomerRet
        ReadOnly Property AccountNumber As IQBValue(Of String)
        ReadOnly Property AltContact As IQBValue(Of String)
        ReadOnly Property AltPhone As IQBValue(Of String)
        ReadOnly Property Balance As IQBValue(Of Double)
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property CompanyName As IQBValue(Of String)
        ReadOnly Property Contact As IQBValue(Of String)
        ReadOnly Property CreditLimit As IQBValue(Of Double)
        ReadOnly Property CustomerTypeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Email As IQBValue(Of String)
        ReadOnly Property Fax As IQBValue(Of String)
        ReadOnly Property FirstName As IQBValue(Of String)
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property JobDesc As IQBValue(Of String)
        ReadOnly Property JobEndDate As IQBValue(Of Date)
        ReadOnly Property JobProjectedEndDate As IQBValue(Of Date)
        ReadOnly Property JobStartDate As IQBValue(Of Date)
        ReadOnly Property JobStatus As IQBValue(Of String)
        ReadOnly Property JobTypeRef As IQBBaseRef
        ReadOnly Property LastName As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property MiddleName As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property Phone As IQBValue(Of String)
        ReadOnly Property PreferredPaymentMethodRef As IQBBaseRef
        ReadOnly Property PriceLevelRef As IQBBaseRef
        ReadOnly Property ResaleNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Salutation As IQBValue(Of String)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalBalance As IQBValue(Of Double)
    End Interface
    Public Interface ICustomerRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ICustomerRet
    End Interface
    Public Interface ICustomerTypeQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface ICustomerTypeRet
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface ICustomerTypeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ICustomerTypeRet
    End Interface
    Public Interface IDataExtRet
        ReadOnly Property DataExtName As IQBValue(Of String)
        ReadOnly Property DataExtValue As IQBValue(Of String)
    End Interface
    Public Interface IDataExtRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IDataExtRet
    End Interface
    Public Interface IDateDrivenTermsRet
        ReadOnly Property DayOfMonthDue As IQBValue(Of Integer)
        ReadOnly Property DiscountDayOfMonth As IQBValue(Of Integer)
        ReadOnly Property DiscountPct As IQBValue(Of Double)
        ReadOnly Property DueNextMonthDays As IQBValue(Of Integer)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IDepositFilter
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface IDepositLineRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property CheckNumber As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property EntityRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property PaymentMethodRef As IQBBaseRef
        ReadOnly Property PaymentTxnLineID As IQBValue(Of String)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnLineID As IQBValue(Of String)
    End Interface
    Public Interface IDepositLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IDepositLineRet
    End Interface
    Public Interface IDepositQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORDepositQuery As IORDepositQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IDepositRet
        ReadOnly Property CashBackInfoRet As ICashBackInfoRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DepositLineRetList As IDepositLineRetList
        ReadOnly Property DepositToAccountRef As IQBBaseRef
        ReadOnly Property DepositTotal As IQBValue(Of Double)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IDepositRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IDepositRet
    End Interface
    Public Interface IEmployeeAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IEmployeeQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IEmployeeRet
        ReadOnly Property AccountNumber As IQBValue(Of String)
        ReadOnly Property AltPhone As IQBValue(Of String)
        ReadOnly Property BirthDate As IQBValue(Of Date)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Email As IQBValue(Of String)
        ReadOnly Property EmployeeAddress As IEmployeeAddress
        ReadOnly Property EmployeeType As IQBValue(Of String)
        ReadOnly Property Fax As IQBValue(Of String)
        ReadOnly Property FirstName As IQBValue(Of String)
        ReadOnly Property Gender As IQBValue(Of String)
        ReadOnly Property HiredDate As IQBValue(Of Date)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property LastName As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property MiddleName As IQBValue(Of String)
        ReadOnly Property Mobile As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property Pager As IQBValue(Of String)
        ReadOnly Property PagerPIN As IQBValue(Of String)
        ReadOnly Property Phone As IQBValue(Of String)
        ReadOnly Property PrintAs As IQBValue(Of String)
        ReadOnly Property ReleasedDate As IQBValue(Of Date)
        ReadOnly Property Salutation As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IEmployeeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IEmployeeRet
    End Interface
    ''' <summary>
    ''' This request interface has no members in this stub, so no filter or limit can be put on an
    ''' entity query here; the SDK's entity query request does take list filters.
    ''' </summary>
    Public Interface IEntityQuery
    End Interface
    Public Interface IEstimateLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IEstimateLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ORMarkupRate As IORMarkupRate
        ReadOnly Property ORRate As IORRate
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IEstimateQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IEstimateRet
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerMsgRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property CustomerSalesTaxCodeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property OREstimateLineRetList As IOREstimateLineRetList
        ReadOnly Property Other As IQBValue(Of String)
        ReadOnly Property PONumber As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxPercentage As IQBValue(Of Double)
        ReadOnly Property SalesTaxTotal As IQBValue(Of Double)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property Subtotal As IQBValue(Of Double)
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IEstimateRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IEstimateRet
    End Interface
    Public Interface IExpenseLineRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property BillableStatus As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property TxnLineID As IQBValue(Of String)
    End Interface
    Public Interface IExpenseLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IExpenseLineRet
    End Interface
    Public Interface IFixedAssetSalesInfo
        ReadOnly Property SalesDate As IQBValue(Of Date)
        ReadOnly Property SalesDesc As IQBValue(Of String)
        ReadOnly Property SalesExpense As IQBValue(Of Double)
        ReadOnly Property SalesPrice As IQBValue(Of Double)
    End Interface
    Public Interface IInvoiceFilter
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface IInvoiceLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IInvoiceLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ORRate As IORRate
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IInvoiceQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORInvoiceQuery As IORInvoiceQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IInvoiceRet
        ReadOnly Property ARAccountRef As IQBBaseRef
        ReadOnly Property AppliedAmount As IQBValue(Of Double)
        ReadOnly Property BalanceRemaining As IQBValue(Of Double)
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerMsgRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property CustomerSalesTaxCodeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsFinanceCharge As IQBValue(Of Boolean)
        ReadOnly Property IsPaid As IQBValue(Of Boolean)
        ReadOnly Property IsPending As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORInvoiceLineRetList As IORInvoiceLineRetList
        ReadOnly Property Other As IQBValue(Of String)
        ReadOnly Property PONumber As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxPercentage As IQBValue(Of Double)
        ReadOnly Property SalesTaxTotal As IQBValue(Of Double)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property ShipDate As IQBValue(Of Date)
        ReadOnly Property ShipMethodRef As IQBBaseRef
        ReadOnly Property Subtotal As IQBValue(Of Double)
        ReadOnly Property SuggestedDiscountAmount As IQBValue(Of Double)
        ReadOnly Property SuggestedDiscountDate As IQBValue(Of Date)
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IInvoiceRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IInvoiceRet
    End Interface
    Public Interface IItemDiscountQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemDiscountRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ORDiscountRate As IORDiscountRate
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemDiscountRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemDiscountRet
    End Interface
    Public Interface IItemFixedAssetQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemFixedAssetRet
        ReadOnly Property AcquiredAs As IQBValue(Of String)
        ReadOnly Property AssetAccountRef As IQBBaseRef
        ReadOnly Property AssetDesc As IQBValue(Of String)
        ReadOnly Property AssetNumber As IQBValue(Of String)
        ReadOnly Property CostBasis As IQBValue(Of Double)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FixedAssetSalesInfo As IFixedAssetSalesInfo
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Location As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property PONumber As IQBValue(Of String)
        ReadOnly Property PurchaseCost As IQBValue(Of Double)
        ReadOnly Property PurchaseDate As IQBValue(Of Date)
        ReadOnly Property PurchaseDesc As IQBValue(Of String)
        ReadOnly Property SerialNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property VendorOrPayeeName As IQBValue(Of String)
        ReadOnly Property WarrantyExpDate As IQBValue(Of Date)
        ReadOnly Property YearEndAccumulatedDepreciation As IQBValue(Of Double)
        ReadOnly Property YearEndBookValue As IQBValue(Of Double)
    End Interface
    Public Interface IItemFixedAssetRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemFixedAssetRet
    End Interface
    Public Interface IItemGroupLine
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IItemGroupLineList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemGroupLine
    End Interface
    Public Interface IItemGroupLineRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IItemGroupQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemGroupRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property IsPrintItemsInGroup As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ItemGroupLineList As IItemGroupLineList
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property SpecialItemType As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property UnitOfMeasureSetRef As IQBBaseRef
    End Interface
    Public Interface IItemGroupRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemGroupRet
    End Interface
    Public Interface IItemInventoryAssemblyLine
        ReadOnly Property ItemInventoryRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
    End Interface
    Public Interface IItemInventoryAssemblyLineList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemInventoryAssemblyLine
    End Interface
    Public Interface IItemInventoryAssemblyQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemInventoryAssemblyRet
        ReadOnly Property AssetAccountRef As IQBBaseRef
        ReadOnly Property AverageCost As IQBValue(Of Double)
        ReadOnly Property BuildPoint As IQBValue(Of Double)
        ReadOnly Property COGSAccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IncomeAccountRef As IQBBaseRef
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemInventoryAssemblyLineList As IItemInventoryAssemblyLineList
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property PrefVendorRef As IQBBaseRef
        ReadOnly Property PurchaseCost As IQBValue(Of Double)
        ReadOnly Property PurchaseDesc As IQBValue(Of String)
        ReadOnly Property QuantityOnHand As IQBValue(Of Double)
        ReadOnly Property QuantityOnOrder As IQBValue(Of Double)
        ReadOnly Property QuantityOnSalesOrder As IQBValue(Of Double)
        ReadOnly Property SalesDesc As IQBValue(Of String)
        ReadOnly Property SalesPrice As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property UnitOfMeasureSetRef As IQBBaseRef
    End Interface
    Public Interface IItemInventoryAssemblyRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemInventoryAssemblyRet
    End Interface
    Public Interface IItemInventoryQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemInventoryRet
        ReadOnly Property AssetAccountRef As IQBBaseRef
        ReadOnly Property AverageCost As IQBValue(Of Double)
        ReadOnly Property COGSAccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IncomeAccountRef As IQBBaseRef
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property ManufacturerPartNumber As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property PrefVendorRef As IQBBaseRef
        ReadOnly Property PurchaseCost As IQBValue(Of Double)
        ReadOnly Property PurchaseDesc As IQBValue(Of String)
        ReadOnly Property QuantityOnHand As IQBValue(Of Double)
        ReadOnly Property QuantityOnOrder As IQBValue(Of Double)
        ReadOnly Property QuantityOnSalesOrder As IQBValue(Of Double)
        ReadOnly Property ReorderPoint As IQBValue(Of Double)
        ReadOnly Property SalesDesc As IQBValue(Of String)
        ReadOnly Property SalesPrice As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property UnitOfMeasureSetRef As IQBBaseRef
    End Interface
    Public Interface IItemInventoryRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemInventoryRet
    End Interface
    Public Interface IItemLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property BillableStatus As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Cost As IQBValue(Of Double)
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IItemNonInventoryQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemNonInventoryRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property ManufacturerPartNumber As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ORSalesPurchase As IORSalesPurchase
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property UnitOfMeasureSetRef As IQBBaseRef
    End Interface
    Public Interface IItemNonInventoryRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemNonInventoryRet
    End Interface
    Public Interface IItemOtherChargeQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemOtherChargeRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ORSalesPurchase As IORSalesPurchase
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property SpecialItemType As IQBValue(Of String)
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemOtherChargeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemOtherChargeRet
    End Interface
    Public Interface IItemPaymentQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemPaymentRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DepositToAccountRef As IQBBaseRef
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property PaymentMethodRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemPaymentRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemPaymentRet
    End Interface
    ''' <summary>
    ''' Like the entity query above, this item query has no members in this stub, so item requests
    ''' go out with no filter; the SDK's item query request accepts list filters.
    ''' </summary>
    Public Interface IItemQuery
    End Interface
    Public Interface IItemReceiptQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemReceiptRet
        ReadOnly Property APAccountRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property ExpenseLineRetList As IExpenseLineRetList
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORItemLineRetList As IORItemLineRetList
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
        ReadOnly Property VendorRef As IQBBaseRef
    End Interface
    Public Interface IItemReceiptRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemReceiptRet
    End Interface
    Public Interface IItemSalesTaxGroupQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemSalesTaxGroupRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ItemSalesTaxRefList As IItemSalesTaxRefList
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemSalesTaxGroupRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemSalesTaxGroupRet
    End Interface
    Public Interface IItemSalesTaxQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemSalesTaxRefList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IQBBaseRef
    End Interface
    Public Interface IItemSalesTaxRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TaxRate As IQBValue(Of Double)
        ReadOnly Property TaxVendorRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemSalesTaxRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemSalesTaxRet
    End Interface
    Public Interface IItemServiceQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemServiceRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ORSalesPurchase As IORSalesPurchase
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property UnitOfMeasureSetRef As IQBBaseRef
    End Interface
    Public Interface IItemServiceRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemServiceRet
    End Interface
    Public Interface IItemSubtotalQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IItemSubtotalRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ItemDesc As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property SpecialItemType As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IItemSubtotalRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IItemSubtotalRet
    End Interface
    Public Interface IJobTypeQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface IJobTypeRet
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IJobTypeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IJobTypeRet
    End Interface
    Public Interface IJournalCreditLine
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property BillableStatus As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property EntityRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property TxnLineID As IQBValue(Of String)
    End Interface
    Public Interface IJournalDebitLine
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property BillableStatus As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property EntityRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property TxnLineID As IQBValue(Of String)
    End Interface
    Public Interface IJournalEntryQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IJournalEntryRet
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property IsAdjustment As IQBValue(Of Boolean)
        ReadOnly Property ORJournalLineList As IORJournalLineList
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface IJournalEntryRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IJournalEntryRet
    End Interface
    Public Interface IListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface IORAccountListQuery
        ReadOnly Property AccountListFilter As IAccountListFilter
    End Interface
    Public Interface IORBillQuery
        ReadOnly Property BillFilter As IBillFilter
    End Interface
    Public Interface IORCreditMemoLineRet
        ReadOnly Property CreditMemoLineGroupRet As ICreditMemoLineGroupRet
        ReadOnly Property CreditMemoLineRet As ICreditMemoLineRet
    End Interface
    Public Interface IORCreditMemoLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORCreditMemoLineRet
    End Interface
    Public Interface IORCustomerListQuery
        ReadOnly Property CustomerListFilter As ICustomerListFilter
    End Interface
    Public Interface IORDateRangeFilter
        ReadOnly Property TxnDateRangeFilter As ITxnDateRangeFilter
    End Interface
    Public Interface IORDepositQuery
        ReadOnly Property DepositFilter As IDepositFilter
    End Interface
    Public Interface IORDiscountRate
        ReadOnly Property DiscountRate As IQBValue(Of Double)
        ReadOnly Property DiscountRatePercent As IQBValue(Of Double)
    End Interface
    Public Interface IOREntityRet
        ReadOnly Property CustomerRet As ICustomerRet
        ReadOnly Property EmployeeRet As IEmployeeRet
        ReadOnly Property OtherNameRet As IOtherNameRet
        ReadOnly Property VendorRet As IVendorRet
    End Interface
    Public Interface IOREntityRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IOREntityRet
    End Interface
    Public Interface IOREstimateLineRet
        ReadOnly Property EstimateLineGroupRet As IEstimateLineGroupRet
        ReadOnly Property EstimateLineRet As IEstimateLineRet
    End Interface
    Public Interface IOREstimateLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IOREstimateLineRet
    End Interface
    Public Interface IORInvoiceLineRet
        ReadOnly Property InvoiceLineGroupRet As IInvoiceLineGroupRet
        ReadOnly Property InvoiceLineRet As IInvoiceLineRet
    End Interface
    Public Interface IORInvoiceLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORInvoiceLineRet
    End Interface
    Public Interface IORInvoiceQuery
        ReadOnly Property InvoiceFilter As IInvoiceFilter
    End Interface
    Public Interface IORItemLineRet
        ReadOnly Property ItemGroupLineRet As IItemGroupLineRet
        ReadOnly Property ItemLineRet As IItemLineRet
    End Interface
    Public Interface IORItemLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORItemLineRet
    End Interface
    Public Interface IORItemRet
        ReadOnly Property ItemDiscountRet As IItemDiscountRet
        ReadOnly Property ItemFixedAssetRet As IItemFixedAssetRet
        ReadOnly Property ItemGroupRet As IItemGroupRet
        ReadOnly Property ItemInventoryAssemblyRet As IItemInventoryAssemblyRet
        ReadOnly Property ItemInventoryRet As IItemInventoryRet
        ReadOnly Property ItemNonInventoryRet As IItemNonInventoryRet
        ReadOnly Property ItemOtherChargeRet As IItemOtherChargeRet
        ReadOnly Property ItemPaymentRet As IItemPaymentRet
        ReadOnly Property ItemSalesTaxGroupRet As IItemSalesTaxGroupRet
        ReadOnly Property ItemSalesTaxRet As IItemSalesTaxRet
        ReadOnly Property ItemServiceRet As IItemServiceRet
        ReadOnly Property ItemSubtotalRet As IItemSubtotalRet
    End Interface
    Public Interface IORItemRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORItemRet
    End Interface
    Public Interface IORJournalLine
        ReadOnly Property JournalCreditLine As IJournalCreditLine
        ReadOnly Property JournalDebitLine As IJournalDebitLine
    End Interface
    Public Interface IORJournalLineList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORJournalLine
    End Interface
    Public Interface IORListQuery
        ReadOnly Property ListFilter As IListFilter
    End Interface
    Public Interface IORMarkupRate
        ReadOnly Property MarkupRate As IQBValue(Of Double)
        ReadOnly Property MarkupRatePercent As IQBValue(Of Double)
    End Interface
    Public Interface IORPaymentMethodListQuery
        ReadOnly Property PaymentMethodListFilter As IPaymentMethodListFilter
    End Interface
    Public Interface IORPrice
        ReadOnly Property Price As IQBValue(Of Double)
        ReadOnly Property PricePercent As IQBValue(Of Double)
    End Interface
    Public Interface IORPurchaseOrderLineRet
        ReadOnly Property PurchaseOrderLineGroupRet As IPurchaseOrderLineGroupRet
        ReadOnly Property PurchaseOrderLineRet As IPurchaseOrderLineRet
    End Interface
    Public Interface IORPurchaseOrderLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORPurchaseOrderLineRet
    End Interface
    Public Interface IORRate
        ReadOnly Property Rate As IQBValue(Of Double)
        ReadOnly Property RatePercent As IQBValue(Of Double)
    End Interface
    Public Interface IORSalesOrderLineRet
        ReadOnly Property SalesOrderLineGroupRet As ISalesOrderLineGroupRet
        ReadOnly Property SalesOrderLineRet As ISalesOrderLineRet
    End Interface
    Public Interface IORSalesOrderLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORSalesOrderLineRet
    End Interface
    Public Interface IORSalesPurchase
        ReadOnly Property SalesAndPurchase As ISalesAndPurchase
        ReadOnly Property SalesOrPurchase As ISalesOrPurchase
    End Interface
    Public Interface IORSalesReceiptLineRet
        ReadOnly Property SalesReceiptLineGroupRet As ISalesReceiptLineGroupRet
        ReadOnly Property SalesReceiptLineRet As ISalesReceiptLineRet
    End Interface
    Public Interface IORSalesReceiptLineRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORSalesReceiptLineRet
    End Interface
    Public Interface IORTermsRet
        ReadOnly Property DateDrivenTermsRet As IDateDrivenTermsRet
        ReadOnly Property StandardTermsRet As IStandardTermsRet
    End Interface
    Public Interface IORTermsRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IORTermsRet
    End Interface
    Public Interface IORTimeTrackingTxnQuery
        ReadOnly Property TimeTrackingTxnFilter As ITimeTrackingTxnFilter
    End Interface
    Public Interface IORToDoListQuery
        ReadOnly Property ToDoListFilter As IToDoListFilter
    End Interface
    Public Interface IORTransactionDateRangeFilter
        ReadOnly Property TxnDateRange As ITxnDateRange
    End Interface
    Public Interface IORTransactionQuery
        ReadOnly Property TransactionFilter As ITransactionFilter
    End Interface
    Public Interface IORTxnDateRangeFilter
        ReadOnly Property TxnDateFilter As ITxnDateFilter
    End Interface
    Public Interface IORTxnNoAccountQuery
        ReadOnly Property TxnFilterNoAccount As ITxnFilterNoAccount
    End Interface
    Public Interface IORTxnQuery
        ReadOnly Property TxnFilter As ITxnFilter
    End Interface
    Public Interface IORVendorListQuery
        ReadOnly Property VendorListFilter As IVendorListFilter
    End Interface
    Public Interface IOtherNameAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IOtherNameQuery
        ReadOnly Property ORListQuery As IORListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IOtherNameRet
        ReadOnly Property AccountNumber As IQBValue(Of String)
        ReadOnly Property AltContact As IQBValue(Of String)
        ReadOnly Property AltPhone As IQBValue(Of String)
        ReadOnly Property CompanyName As IQBValue(Of String)
        ReadOnly Property Contact As IQBValue(Of String)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Email As IQBValue(Of String)
        ReadOnly Property Fax As IQBValue(Of String)
        ReadOnly Property FirstName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property LastName As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property MiddleName As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property OtherNameAddress As IOtherNameAddress
        ReadOnly Property Phone As IQBValue(Of String)
        ReadOnly Property Salutation As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IOtherNameRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IOtherNameRet
    End Interface
    Public Interface IPaymentMethodListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface IPaymentMethodQuery
        ReadOnly Property ORPaymentMethodListQuery As IORPaymentMethodListQuery
    End Interface
    Public Interface IPaymentMethodRet
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IPaymentMethodRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IPaymentMethodRet
    End Interface
    Public Interface IPurchaseOrderLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property ServiceDate As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IPurchaseOrderLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property IsManuallyClosed As IQBValue(Of Boolean)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ManufacturerPartNumber As IQBValue(Of String)
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property Rate As IQBValue(Of Double)
        ReadOnly Property ReceivedQuantity As IQBValue(Of Double)
        ReadOnly Property ServiceDate As IQBValue(Of Date)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface IPurchaseOrderQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IPurchaseOrderRet
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property ExpectedDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsFullyReceived As IQBValue(Of Boolean)
        ReadOnly Property IsManuallyClosed As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORPurchaseOrderLineRetList As IORPurchaseOrderLineRetList
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property ShipMethodRef As IQBBaseRef
        ReadOnly Property ShipToEntityRef As IQBBaseRef
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
        ReadOnly Property VendorAddress As IVendorAddress
        ReadOnly Property VendorMsg As IQBValue(Of String)
        ReadOnly Property VendorRef As IQBBaseRef
    End Interface
    Public Interface IPurchaseOrderRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IPurchaseOrderRet
    End Interface
    ''' <summary>
    ''' References in this stub expose only FullName; the SDK's reference objects also carry the
    ''' ListID of the record they point to.
    ''' </summary>
    Public Interface IQBBaseRef
        ReadOnly Property FullName As IQBValue(Of String)
    End Interface
    Public Interface IReceivePaymentQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IReceivePaymentRet
        ReadOnly Property ARAccountRef As IQBBaseRef
        ReadOnly Property AppliedToTxnRetList As IAppliedToTxnRetList
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DepositToAccountRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property PaymentMethodRef As IQBBaseRef
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
        ReadOnly Property UnusedCredits As IQBValue(Of Double)
        ReadOnly Property UnusedPayment As IQBValue(Of Double)
    End Interface
    Public Interface IReceivePaymentRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IReceivePaymentRet
    End Interface
    Public Interface ISalesAndPurchase
        ReadOnly Property ExpenseAccountRef As IQBBaseRef
        ReadOnly Property IncomeAccountRef As IQBBaseRef
        ReadOnly Property PrefVendorRef As IQBBaseRef
        ReadOnly Property PurchaseCost As IQBValue(Of Double)
        ReadOnly Property PurchaseDesc As IQBValue(Of String)
        ReadOnly Property SalesDesc As IQBValue(Of String)
        ReadOnly Property SalesPrice As IQBValue(Of Double)
    End Interface
    Public Interface ISalesOrPurchase
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ORPrice As IORPrice
    End Interface
    Public Interface ISalesOrderLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ISalesOrderLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property Invoiced As IQBValue(Of Double)
        ReadOnly Property IsManuallyClosed As IQBValue(Of Boolean)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ORRate As IORRate
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ISalesOrderQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property IncludeLinkedTxns As IQBValue(Of Boolean)
        ReadOnly Property ORTxnNoAccountQuery As IORTxnNoAccountQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface ISalesOrderRet
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerMsgRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property CustomerSalesTaxCodeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsFullyInvoiced As IQBValue(Of Boolean)
        ReadOnly Property IsManuallyClosed As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORSalesOrderLineRetList As IORSalesOrderLineRetList
        ReadOnly Property Other As IQBValue(Of String)
        ReadOnly Property PONumber As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxPercentage As IQBValue(Of Double)
        ReadOnly Property SalesTaxTotal As IQBValue(Of Double)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property ShipDate As IQBValue(Of Date)
        ReadOnly Property ShipMethodRef As IQBBaseRef
        ReadOnly Property Subtotal As IQBValue(Of Double)
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface ISalesOrderRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ISalesOrderRet
    End Interface
    Public Interface ISalesReceiptLineGroupRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemGroupRef As IQBBaseRef
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ISalesReceiptLineRet
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property ItemRef As IQBBaseRef
        ReadOnly Property ORRate As IORRate
        ReadOnly Property Other1 As IQBValue(Of String)
        ReadOnly Property Other2 As IQBValue(Of String)
        ReadOnly Property Quantity As IQBValue(Of Double)
        ReadOnly Property SalesTaxCodeRef As IQBBaseRef
        ReadOnly Property ServiceDate As IQBValue(Of Date)
        ReadOnly Property TxnLineID As IQBValue(Of String)
        ReadOnly Property UnitOfMeasure As IQBValue(Of String)
    End Interface
    Public Interface ISalesReceiptQuery
        ReadOnly Property IncludeLineItems As IQBValue(Of Boolean)
        ReadOnly Property ORTxnQuery As IORTxnQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface ISalesReceiptRet
        ReadOnly Property BillAddress As IBillAddress
        ReadOnly Property CheckNumber As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerMsgRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property CustomerSalesTaxCodeRef As IQBBaseRef
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property DepositToAccountRef As IQBBaseRef
        ReadOnly Property DueDate As IQBValue(Of Date)
        ReadOnly Property FOB As IQBValue(Of String)
        ReadOnly Property IsPending As IQBValue(Of Boolean)
        ReadOnly Property IsToBeEmailed As IQBValue(Of Boolean)
        ReadOnly Property IsToBePrinted As IQBValue(Of Boolean)
        ReadOnly Property ItemSalesTaxRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property ORSalesReceiptLineRetList As IORSalesReceiptLineRetList
        ReadOnly Property Other As IQBValue(Of String)
        ReadOnly Property PaymentMethodRef As IQBBaseRef
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property SalesRepRef As IQBBaseRef
        ReadOnly Property SalesTaxPercentage As IQBValue(Of Double)
        ReadOnly Property SalesTaxTotal As IQBValue(Of Double)
        ReadOnly Property ShipAddress As IShipAddress
        ReadOnly Property ShipDate As IQBValue(Of Date)
        ReadOnly Property ShipMethodRef As IQBBaseRef
        ReadOnly Property Subtotal As IQBValue(Of Double)
        ReadOnly Property TemplateRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TotalAmount As IQBValue(Of Double)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface ISalesReceiptRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ISalesReceiptRet
    End Interface
    Public Interface ISalesRepQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface ISalesRepRet
        ReadOnly Property Initial As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property SalesRepEntityRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface ISalesRepRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ISalesRepRet
    End Interface
    Public Interface ISalesTaxCodeQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface ISalesTaxCodeRet
        ReadOnly Property Desc As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property IsTaxable As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface ISalesTaxCodeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ISalesTaxCodeRet
    End Interface
    Public Interface IShipAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IShipMethodQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface IShipMethodRet
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IShipMethodRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IShipMethodRet
    End Interface
    Public Interface IStandardTermsRet
        ReadOnly Property DiscountPct As IQBValue(Of Double)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property StdDiscountDays As IQBValue(Of Integer)
        ReadOnly Property StdDueDays As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface ITaxLineInfoRet
        ReadOnly Property TaxLineName As IQBValue(Of String)
    End Interface
    Public Interface ITaxLineRetList
    End Interface
    Public Interface ITermsQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface ITimeTrackingQuery
        ReadOnly Property ORTimeTrackingTxnQuery As IORTimeTrackingTxnQuery
    End Interface
    Public Interface ITimeTrackingRet
        ReadOnly Property BillableStatus As IQBValue(Of String)
        ReadOnly Property ClassRef As IQBBaseRef
        ReadOnly Property CustomerRef As IQBBaseRef
        ReadOnly Property Duration As IQBDuration
        ReadOnly Property EntityRef As IQBBaseRef
        ReadOnly Property IsBillable As IQBValue(Of Boolean)
        ReadOnly Property IsBilled As IQBValue(Of Boolean)
        ReadOnly Property ItemServiceRef As IQBBaseRef
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property PayrollItemWageRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnNumber As IQBValue(Of Integer)
    End Interface
    Public Interface ITimeTrackingRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ITimeTrackingRet
    End Interface
    Public Interface ITimeTrackingTxnFilter
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface IToDoListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface IToDoQuery
        ReadOnly Property ORToDoListQuery As IORToDoListQuery
    End Interface
    Public Interface IToDoRet
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property IsDone As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property ReminderDate As IQBValue(Of Date)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IToDoRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IToDoRet
    End Interface
    Public Interface ITransactionDateRangeFilter
        ReadOnly Property ORTransactionDateRangeFilter As IORTransactionDateRangeFilter
    End Interface
    Public Interface ITransactionFilter
        ReadOnly Property TransactionDateRangeFilter As ITransactionDateRangeFilter
    End Interface
    Public Interface ITransactionQuery
        ReadOnly Property ORTransactionQuery As IORTransactionQuery
    End Interface
    Public Interface ITransactionRet
        ReadOnly Property AccountRef As IQBBaseRef
        ReadOnly Property Amount As IQBValue(Of Double)
        ReadOnly Property EntityRef As IQBBaseRef
        ReadOnly Property Memo As IQBValue(Of String)
        ReadOnly Property RefNumber As IQBValue(Of String)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property TxnDate As IQBValue(Of Date)
        ReadOnly Property TxnID As IQBValue(Of String)
        ReadOnly Property TxnType As IQBValue(Of String)
    End Interface
    Public Interface ITransactionRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As ITransactionRet
    End Interface
    Public Interface ITxnDateFilter
        ReadOnly Property FromTxnDate As IQBValue(Of Date)
        ReadOnly Property ToTxnDate As IQBValue(Of Date)
    End Interface
    Public Interface ITxnDateRange
        ReadOnly Property FromTxnDate As IQBValue(Of Date)
        ReadOnly Property ToTxnDate As IQBValue(Of Date)
    End Interface
    Public Interface ITxnDateRangeFilter
        ReadOnly Property ORTxnDateRangeFilter As IORTxnDateRangeFilter
    End Interface
    Public Interface ITxnFilter
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface ITxnFilterNoAccount
        ReadOnly Property ORDateRangeFilter As IORDateRangeFilter
    End Interface
    Public Interface IVendorAddress
        ReadOnly Property Addr1 As IQBValue(Of String)
        ReadOnly Property Addr2 As IQBValue(Of String)
        ReadOnly Property Addr3 As IQBValue(Of String)
        ReadOnly Property City As IQBValue(Of String)
        ReadOnly Property Country As IQBValue(Of String)
        ReadOnly Property PostalCode As IQBValue(Of String)
        ReadOnly Property State As IQBValue(Of String)
    End Interface
    Public Interface IVendorListFilter
        ReadOnly Property ActiveStatus As IQBValue(Of ENActiveStatus)
    End Interface
    Public Interface IVendorQuery
        ReadOnly Property ORVendorListQuery As IORVendorListQuery
        ReadOnly Property OwnerIDList As IQBStringList
    End Interface
    Public Interface IVendorRet
        ReadOnly Property AccountNumber As IQBValue(Of String)
        ReadOnly Property AltContact As IQBValue(Of String)
        ReadOnly Property AltPhone As IQBValue(Of String)
        ReadOnly Property Balance As IQBValue(Of Double)
        ReadOnly Property BillingRateRef As IQBBaseRef
        ReadOnly Property CompanyName As IQBValue(Of String)
        ReadOnly Property Contact As IQBValue(Of String)
        ReadOnly Property CreditLimit As IQBValue(Of Double)
        ReadOnly Property DataExtRetList As IDataExtRetList
        ReadOnly Property Email As IQBValue(Of String)
        ReadOnly Property Fax As IQBValue(Of String)
        ReadOnly Property FirstName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property IsVendorEligibleFor1099 As IQBValue(Of Boolean)
        ReadOnly Property LastName As IQBValue(Of String)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property MiddleName As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property NameOnCheck As IQBValue(Of String)
        ReadOnly Property Notes As IQBValue(Of String)
        ReadOnly Property Phone As IQBValue(Of String)
        ReadOnly Property Salutation As IQBValue(Of String)
        ReadOnly Property TermsRef As IQBBaseRef
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
        ReadOnly Property VendorAddress As IVendorAddress
        ReadOnly Property VendorTaxIdent As IQBValue(Of String)
        ReadOnly Property VendorTypeRef As IQBBaseRef
    End Interface
    Public Interface IVendorRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IVendorRet
    End Interface
    Public Interface IVendorTypeQuery
        ReadOnly Property ORListQuery As IORListQuery
    End Interface
    Public Interface IVendorTypeRet
        ReadOnly Property FullName As IQBValue(Of String)
        ReadOnly Property IsActive As IQBValue(Of Boolean)
        ReadOnly Property ListID As IQBValue(Of String)
        ReadOnly Property Name As IQBValue(Of String)
        ReadOnly Property ParentRef As IQBBaseRef
        ReadOnly Property Sublevel As IQBValue(Of Integer)
        ReadOnly Property TimeCreated As IQBValue(Of Date)
        ReadOnly Property TimeModified As IQBValue(Of Date)
    End Interface
    Public Interface IVendorTypeRetList
        ReadOnly Property Count As Integer
        Function GetAt(index As Integer) As IVendorTypeRet
    End Interface

End Namespace
