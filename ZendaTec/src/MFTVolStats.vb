' Describes one volume as a WCF data contract and nests an MFTRootStats entry for each root path
' under it. ToString and ClassSize both walk VolumeRootPaths and delegate to each root's own
' ToString and ClassSize. As a result, a volume's text and size estimate include every nested root
' along with its scans and alerts.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports MELRADEXCommonLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.Text
Imports System.ServiceModel.Channels

'''<summary>Data class that represents the MFTVolStats messages.</summary>
<DataContract()> _
Public Class MFTVolStats
  'Default ctor used in de-serialization only!
  Public Sub New()
  End Sub

#Region "Public Declarations"

  <Flags()> _
  Public Enum MFTVolStats_Flags As Integer
    None = 0
    Online = 1
  End Enum

#End Region

#Region "Public Properties"

  <DataMember(Order:=1)> _
  Public Property VolumeId As Int64

  <DataMember(Order:=2)> _
  Public Property AgentName As String

  <DataMember(Order:=3)> _
  Public Property ServerName As String

  <DataMember(Order:=4)> _
  Public Property VolumePath As String

  <DataMember(Order:=5)> _
  Public Property PrimaryHubId As Short

  <DataMember(Order:=6)> _
  Public Property VolumeFlags As Integer

  <DataMember(Order:=7)> _
  Public Property Flags As MFTVolStats_Flags

  ''' <summary>
  ''' May be Nothing; both helpers then skip their loop.
  ''' </summary>
  <DataMember(Order:=8)> _
  Public Property VolumeRootPaths As List(Of MFTRootStats)

#End Region

#Region "Public Methods"

  Public Overrides Function ToString() As String
    Dim strBldr = New StringBuilder(2048)
    strBldr.AppendFormat("MFTVolStats ServerName={0}", ServerName)
    strBldr.AppendFormat(", VolumePath={0}", VolumePath)
    strBldr.AppendFormat(", AgentName={0}", AgentName)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("VolumeId={0}", DisplayKeyWithHubId(VolumeId))
    strBldr.AppendFormat(", PrimaryHubId={0:n0}", PrimaryHubId)
    ' VolumeFlags is printed as lowercase hex, e.g. 255 as 0xff, while Flags prints enum names.
    strBldr.AppendFormat(", VolumeFlags=0x{0:x}", VolumeFlags)
    strBldr.AppendFormat(", Flags={0}", Flags)

    If (Me.VolumeRootPaths IsNot Nothing) Then
      ' Each entry expands to the multi-line MFTRootStats text, so one volume's output spans many
      ' lines.
      For Each rootPath In Me.VolumeRootPaths
        strBldr.Append(vbNewLine)
        strBldr.AppendFormat("VolumeRootPath={0}", rootPath)
      Next
    End If

    Return strBldr.ToString
  End Function

#End Region

#Region "Utility Properties"
  Public ReadOnly Property ClassSize As Integer
    Get
      Dim nSize As Integer = 8 + 4
      nSize += 32

      ' Same string rule as MFTRootStats, (length+1)*2, so a Nothing name still adds 2.
      nSize += (Len(AgentName) + 1) * 2
      nSize += (Len(ServerName) + 1) * 2
      nSize += (Len(VolumePath) + 1) * 2

      If (Me.VolumeRootPaths IsNot Nothing) Then
        For Each rootPath In Me.VolumeRootPaths
          nSize += rootPath.ClassSize
        Next
      End If

      Return nSize
    End Get
  End Property

#End Region

End Class
