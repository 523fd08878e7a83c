Imports System.Runtime.Serialization
''' <summary>
''' A file reference number of the change journal: the 128-bit id of a file on its volume, in two
''' halves. Zero in both halves means none.
''' </summary>
<DataContract>
Public Structure FRN
    <DataMember(Order:=1)> Public Property FRN1 As Long
    <DataMember(Order:=2)> Public Property FRN2 As Long

    Public Overrides Function ToString() As String
        Return FRN2.ToString("X16") & FRN1.ToString("X16")
    End Function
End Structure
