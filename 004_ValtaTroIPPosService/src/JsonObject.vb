' Base class for JSON payloads whose ToString returns their Newtonsoft serialization, plus a
' resolver that suppresses properties by their JSON name. ToString builds new settings on every
' call, so every derived type drops any "Id" property and writes dates as yyyy/MM/dd.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports System.Reflection

Public Class JsonIgnoreResolver
    Inherits DefaultContractResolver

    Private ReadOnly ignoreProps As HashSet(Of String)

    Public Sub New(ByVal ignorePropNames As IEnumerable(Of String))
        ignoreProps = New HashSet(Of String)(ignorePropNames)
    End Sub

    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)

        ' Matching uses the final JSON name, so a property renamed by JsonProperty is matched by
        ' its new name. The HashSet uses its default comparer, so matching is case-sensitive.
        If ignoreProps.Contains(prop.PropertyName) Then
            prop.ShouldSerialize = Function(x) False
        End If

        Return prop
    End Function
End Class
Public MustInherit Class JsonObject


    Public Overrides Function ToString() As String

        Dim settings As New JsonSerializerSettings() With {
            .DateFormatString = "yyyy/MM/dd",
            .ContractResolver = New JsonIgnoreResolver(New String() {"Id"})
        }

        Return JsonConvert.SerializeObject(Me, settings)
    End Function
End Class
