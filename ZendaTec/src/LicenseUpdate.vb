Imports System.Runtime.Serialization
''' <summary>The licences of a product (ProductIntId) that an agent's status service and a scheduler exchange: what is free and the active machines.</summary>
<DataContract>
Public Class LicenseUpdate
    <DataMember(Order:=1)> Public Property ProductIntId As DorleTra.MELRADEXCommon.ProductIds
    <DataMember(Order:=2)> Public Property Flags As LicenseUpdate_Flags
    <DataMember(Order:=3)> Public Property ServersAvailable As Int32
    <DataMember(Order:=4)> Public Property WorkstationsAvailable As Int32
    <DataMember(Order:=5)> Public Property Activations As List(Of MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_ActiveMachine)

    <Flags()> Public Enum LicenseUpdate_Flags As Int32
        None = 0
    End Enum
End Class
