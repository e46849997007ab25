Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

''' <summary>
''' Leaves the internal _guid member out of serialized records.
''' </summary>
Public Class IgnoreGuidsResolver
    Inherits DefaultContractResolver

    Protected Overrides Function CreateProperties(type As Type, memberSerialization As MemberSerialization) As IList(Of JsonProperty)
        Return MyBase.CreateProperties(type, memberSerialization).Where(Function(p) p.PropertyName <> "_guid").ToList()
    End Function
End Class
