''' <summary>
''' Makes the IEcr that drives a bank's terminal, by the bank's Device.
''' </summary>
Public Class ECRFactory
    ''' <summary>
    ''' Only Device.P400 yields a terminal. Any other Device, including a Bank whose Device was
    ''' never set (as the factory test shows), throws CE0002 with status 500.
    ''' </summary>
    Public Shared Function Create(ByVal bank As Bank) As IEcr
        Select Case bank.Device
            Case Device.P400
                Return New P400Ecr(bank)
            Case Else
                Throw New ServiceException("CE0002", "Пос төхөөрөмжийн төрөл сонгогдоогүй байна", 500)
        End Select
    End Function
End Class

''' <summary>
''' IEcr over the P400DORMENEX library on the bank's Port, Baud, Data and Parity. A port that will
''' not open, or a terminal that gives no reply, raises a ServiceException.
''' </summary>
Public Class P400Ecr
    Implements IEcr

    Private ReadOnly bank As Bank
    ''' <summary>
    ''' Each P400Ecr owns its own library instance. No port is opened until Connect is called.
    ''' </summary>
    Private ReadOnly terminal As New P400DORMENEX.ECRLib()

    Public Sub New(ByVal bank As Bank)
        Me.bank = bank
    End Sub

    Public Sub Connect() Implements IEcr.Connect
        ' The library reports failure by returning False rather than throwing. That False is
        ' turned into CE0003 with status 503, and the message names the port that would not open.
        If Not terminal.Connect(bank.Port, bank.Baud, bank.Data, bank.Parity) Then
            Throw New ServiceException("CE0003", String.Format("Пос төхөөрөмжийн {0} портыг нээж чадсангүй", bank.Port), 503)
        End If
    End Sub

    Public Sub Disconnect() Implements IEcr.Disconnect
        terminal.Disconnect()
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IEcr.IsConnected
        Get
            ' Asks the library each time instead of keeping a flag, so after a failed Connect the
            ' value is False, as the factory test checks.
            Return terminal.isConnected()
        End Get
    End Property

    ''' <summary>
    ''' The reply's fields as text keyed by field name; binary values as hex.
    ''' </summary>
    Private Shared Function Reply(ByVal fields As Dictionary(Of P400DORMENEX.ECRField, Object)) As Dictionary(Of String, String)
        If fields Is Nothing Then Throw New ServiceException("CE0004", "Пос төхөөрөмж хариу өгсөнгүй", 504)

        Dim result As New Dictionary(Of String, String)
        ' Keys are the ECRField names, such as RespCode or TransAmount. Since they come from a
        ' dictionary's distinct keys, no entry overwrites another.
        For Each field In fields
            If TypeOf field.Value Is Byte() Then
                result(field.Key.ToString()) = P400DORMENEX.ECRHelper.bytesToHex(field.Value)
            Else
                ' Invariant culture keeps the decimal point as a period, so an amount such as
                ' 12.34 reads the same whatever the machine's culture.
                result(field.Key.ToString()) = Convert.ToString(field.Value, Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return result
    End Function

    Public Function Sale(amount As Decimal, refNo As String) As Dictionary(Of String, String) Implements IEcr.Sale
        ' Sale is the only operation that returns the converted reply. The amount is turned from
        ' Decimal to Double for the library.
        Return Reply(terminal.Sale(CDbl(amount), refNo))
    End Function

    Public Sub Cash(amount As Decimal, refNo As String) Implements IEcr.Cash
        ' This and the other Subs run Reply only for its no-answer check; the converted fields are
        ' dropped.
        Reply(terminal.CashAdv(CDbl(amount), refNo))
    End Sub

    Public Sub Balance() Implements IEcr.Balance
        Reply(terminal.BalanceInquiry())
    End Sub

    Public Sub Refund(amount As Decimal, refNo As String) Implements IEcr.Refund
        Reply(terminal.Refund(CDbl(amount), refNo))
    End Sub

    Public Sub Cashback(amount As Decimal, cashBackAmount As Decimal, refNo As String) Implements IEcr.Cashback
        Reply(terminal.CashBack(CDbl(amount), CDbl(cashBackAmount), refNo))
    End Sub

    Public Sub PreAuthorization(amount As Decimal, refNo As String) Implements IEcr.PreAuthorization
        Reply(terminal.PreAuthorization(CDbl(amount), refNo))
    End Sub

    Public Sub Settlement(hostIndex As String, refNo As String) Implements IEcr.Settlement
        Reply(terminal.Settlement(hostIndex, refNo))
    End Sub

    Public Sub Completion(amount As Decimal, refNo As String, ecrRefNo As String) Implements IEcr.Completion
        Reply(terminal.Completion(CDbl(amount), refNo, ecrRefNo))
    End Sub

    Public Sub [Void](traceNumber As String, password As String, refNo As String) Implements IEcr.Void
        Reply(terminal.Void(traceNumber, password, refNo))
    End Sub

    Public Sub Deposit(amount As Decimal, refNo As String) Implements IEcr.Deposit
        Reply(terminal.Deposit(CDbl(amount), refNo))
    End Sub

    Public Sub Logon(amount As Decimal, refNo As String) Implements IEcr.Logon
        Reply(terminal.Logon(Nothing, refNo))
    End Sub

    Public Sub Payment(amount As Decimal, invoice As String, account As String, refNo As String) Implements IEcr.Payment
        Reply(terminal.Payment(CDbl(amount), invoice, account, refNo))
    End Sub

    Public Sub BatchTotal(refNo As String) Implements IEcr.BatchTotal
        Reply(terminal.BatchTotal(Nothing))
    End Sub

    Public Sub IDCard(refNo As String) Implements IEcr.IDCard
        Reply(terminal.IDCard(refNo))
    End Sub
End Class
