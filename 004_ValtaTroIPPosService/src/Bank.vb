' Bank holds one bank's ECR settings for editing in a property grid: which bank, which POS device,
' and the serial port with its line settings, which default to 19200 baud, 8 data bits and no
' parity. BankConverter makes the expandable row show the bank's Name as its text.
' PortNameConverter fills the Port field's drop-down.
Imports System.ComponentModel

<TypeConverter(GetType(BankConverter))> _
Public Class Bank
    <Category("ECR")> _
    <DisplayName("Name")> _
    <Description("Банкны төрөл")> _
    Public Property Name As BankType

    <Category("ECR")> _
    <DisplayName("Device")> _
    <Description("ПОС төхөөрөмжийн төрөл")> _
    Public Property Device As Device

    <TypeConverter(GetType(PortNameConverter))> _
    <Category("ECR")> _
    <DisplayName("Port")> _
    <Description("Пос төхөөрөмжтэй холбогдох порт")> _
    Public Property Port As String

    <Category("ECR")> _
    <DisplayName("Baud")> _
    <Description("Baud")> _
    Public Property Baud As Integer = 19200

    <Category("ECR")> _
    <DisplayName("Data")> _
    <Description("Data")> _
    Public Property Data As Integer = 8

    <Category("ECR")> _
    <DisplayName("Parity")> _
    <Description("Parity")> _
    Public Property Parity As IO.Ports.Parity = IO.Ports.Parity.None

    ''' <summary>
    ''' Device starts as None, while Name takes the enum's zero value, Dormenex, so a new bank is never
    ''' blank.
    ''' </summary>
    Public Sub New()
        Device = Device.None
    End Sub

    Public Overrides Function ToString() As String
        Return Name.ToString()
    End Function
End Class

Public Class BankConverter
    Inherits ExpandableObjectConverter

    Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destType As Type) As Object
        If (TypeOf value Is Bank) Then
            Dim bank As Bank = CType(value, Bank)
            If (bank Is Nothing) Then
                Return String.Empty
            End If
            Return bank.ToString()
        End If
        ' Any value that is not a Bank falls through to the base expandable-object conversion.
        Return MyBase.ConvertTo(context, culture, value, destType)
    End Function
End Class

''' <summary>
''' Offers the machine's serial port names in the grid; another name can still be typed.
''' </summary>
Public Class PortNameConverter
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        ' Without True the grid would offer no drop-down list for Port at all.
        Return True
    End Function

    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
        ' The port list is read fresh on each call, so a port plugged in after startup shows up
        ' the next time the list is built.
        Return New StandardValuesCollection(IO.Ports.SerialPort.GetPortNames())
    End Function
End Class
