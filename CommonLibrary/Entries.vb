''' <summary>
''' One posting of a transaction: sub-transaction number, debit or credit (blank, never Nothing,
''' for credit), currency, account and amount.
''' </summary>
Public Class CAccountEntry
    Public Property SUBTXNO As String
    Public Property DORC As String = String.Empty
    Public Property CCYCD As String
    Public Property ACCTNO As String
    Public Property AMOUNT As Double
End Class

''' <summary>
''' One VAT voucher of a transaction (VOUCHERDATE as dd/MM/yyyy text).
''' </summary>
Public Class CVATVoucher
    Public Property VOUCHERNO As String
    Public Property VOUCHERTYPE As String
    Public Property SERIENO As String
    Public Property VOUCHERDATE As String
    Public Property CUSTID As String
    Public Property TAXCODE As String
    Public Property CUSTNAME As String
    Public Property ADDRESS As String
    Public Property CONTENTS As String
    Public Property DESCRIPTION As String
    Public Property QTTY As Double
    Public Property PRICE As Double
    Public Property VATRATE As Double
End Class

''' <summary>
''' One management-information entry of a posting: account, customer, task, department and MI code.
''' </summary>
Public Class CIEFMISEntry
    Public Property SUBTXNO As Double
    Public Property DORC As String
    Public Property ACCTNO As String
    Public Property CUSTID As String
    Public Property CUSTNAME As String
    Public Property TASKCD As String
    Public Property DEPTCD As String
    Public Property MICD As String
    Public Property DESCRIPTION As String
End Class
