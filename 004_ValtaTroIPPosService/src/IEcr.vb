''' <summary>
''' Contract for talking to a POS terminal. Connect and Disconnect open and close the link, and
''' IsConnected reports its state. The other members request card operations, most of them tagged
''' with a reference number. Only Sale returns anything: its result as string key/value pairs.
''' </summary>
Public Interface IEcr
    Sub Connect()
    Sub Disconnect()
    ReadOnly Property IsConnected As Boolean
    Function Sale(amount As Decimal, refNo As String) As Dictionary(Of String, String)
    Sub Cash(amount As Decimal, refNo As String)
    Sub Balance()
    Sub Refund(amount As Decimal, refNo As String)
    Sub Cashback(amount As Decimal, cashBackAmount As Decimal, refNo As String)
    Sub PreAuthorization(amount As Decimal, refNo As String)
    Sub Settlement(hostIndex As String, refNo As String)
    Sub Completion(amount As Decimal, refNo As String, ecrRefNo As String)
    Sub [Void](traceNumber As String, password As String, refNo As String)
    Sub Deposit(amount As Decimal, refNo As String)
    Sub Logon(amount As Decimal, refNo As String)
    Sub Payment(amount As Decimal, invoice As String, account As String, refNo As String)
    Sub BatchTotal(refNo As String)
    Sub IDCard(refNo As String)
End Interface
