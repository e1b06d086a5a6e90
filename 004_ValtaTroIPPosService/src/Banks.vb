' Banks is a list of Bank settings shown in a property grid as one expandable node whose children
' are the banks themselves, not the collection's own properties. GetProperties builds one
' BanksDescriptor per list position. Each descriptor fetches its bank through the indexer and
' labels the row with the bank's Name. The empty ToString, passed on by BanksConverter, leaves the
' node's own text blank. Descriptors hold a position, not a bank, so after an Add or Remove a
' descriptor built earlier can point at a different bank, or past the end, where the indexer gives
' Nothing.
Imports System.ComponentModel

#Region "Banks Implementation"
<TypeConverter(GetType(BanksConverter))>
Public Class Banks
    Inherits CollectionBase
    Implements ICustomTypeDescriptor

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Methods"
    Public Sub Add(item As Bank)
        List.Add(item)
    End Sub

    Public Sub Remove(item As Bank)
        ' List.Remove matches by reference, because Bank does not override Equals. A different
        ' Bank object with the same Name is not removed, unlike the Name match in Contains.
        List.Remove(item)
    End Sub

    Public Function Contains(bank As Bank) As Boolean
        For Each item As Bank In Me
            ' Two Bank objects count as the same here when their BankType matches, whatever their
            ' port or device settings.
            If item.Name = bank.Name Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive match on the enum name, so "dormenex" finds Dormenex; gives Nothing when no bank
    ''' matches.
    ''' </summary>
    Public Function GetBank(name As String) As Bank
        For Each item As Bank In Me
            ' The name argument must not be Nothing, since ToLower is called on it.
            If item.Name.ToString().ToLower().Equals(name.ToLower()) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Bank
        Get

            If List Is Nothing OrElse List.Count = 0 Then
                Return Nothing
            End If

            ' An out-of-range index gives Nothing instead of throwing; for example, index 2 on a
            ' two-item list gives Nothing.
            If index < 0 OrElse index >= List.Count Then
                Return Nothing
            End If

            Return CType(List(index), Bank)

        End Get
    End Property

    Public Overrides Function ToString() As String
        ' An empty string leaves the collapsed Banks node with no summary text next to its label.
        Return String.Empty
    End Function
#End Region

#Region "Custom Type Descriptor Implementation"
    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' These pass-through members call TypeDescriptor with noCustomTypeDesc True. That takes
        ' the default reflection answer and stops the call from coming back into this class.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' We don't use TypeDescriptor's default behavior
        Dim pdc As New PropertyDescriptorCollection(Nothing)

        ' Rows are named by position: "#0", "#1" and so on.
        For i As Integer = 0 To List.Count - 1
            Dim pd As New BanksDescriptor(Me, i)
            pdc.Add(pd)
        Next i

        Return pdc
    End Function

    Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' The attribute filter is ignored, so every bank is listed whatever filter the grid asks
        ' for.
        Return GetProperties()
    End Function
    Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
#End Region
End Class

Public Class BanksConverter
    Inherits ExpandableObjectConverter

    Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destType As Type) As Object
        If (TypeOf value Is Banks) Then
            Dim banks As Banks = CType(value, Banks)
            Return banks.ToString()
        End If
        Return MyBase.ConvertTo(context, culture, value, destType)
    End Function
End Class

''' <summary>
''' The grid row of the bank at index in banks, labelled with the bank's Name; the bank itself is
''' edited through its own properties.
''' </summary>
Public Class BanksDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly banks As Banks
    Private ReadOnly index As Integer

    Public Sub New(banks As Banks, index As Integer)
        ' The internal name "#" plus the index, such as "#2", keeps rows unique even when two
        ' banks share a Name.
        MyBase.New("#" & index.ToString(), Nothing)
        Me.banks = banks
        Me.index = index
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return banks(index).ToString()
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return GetType(Banks)
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return GetType(Bank)
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        ' The component argument is ignored; the value always comes from the Banks and index
        ' captured in the constructor.
        Return banks(index)
    End Function

    Public Overrides Sub ResetValue(component As Object)
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        ' True marks every bank row as holding a value worth persisting, never as a default.
        Return True
    End Function
End Class
#End Region
