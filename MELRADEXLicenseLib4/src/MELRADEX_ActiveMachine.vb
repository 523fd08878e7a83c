Imports System.Runtime.Serialization

Partial Public Class MELRADEXLicense
    ''' <summary>A computer that holds one of a product's licences (an activation), and until when.</summary>
    <DataContract>
    Public Class MELRADEX_ActiveMachine
        <DataMember(Order:=1)> Public Property ComputerName As String = ""
        <DataMember(Order:=2)> Public Property SID As String = ""
        <DataMember(Order:=3)> Public Property Key As String = ""
        ''' <summary>UTC end of the activation; 1/1/1900 for none.</summary>
        <DataMember(Order:=4)> Public Property Expiration As Date = #1/1/1900#
        <DataMember(Order:=5)> Public Property IsLicensed As Boolean
        <DataMember(Order:=6)> Public Property WorkstationCount As Integer
        <DataMember(Order:=7)> Public Property Flags As Activations_Flags
        <DataMember(Order:=8)> Public Property FromPrimaryLicense As Boolean
        <DataMember(Order:=9)> Public Property FromTempLicense As Boolean
    End Class
End Class
