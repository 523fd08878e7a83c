' Carries per-root scan and copy counters as a WCF data contract, with two helpers that read the
' same fields. ToString renders them as newline-separated lines for logs, and ClassSize estimates
' the instance's footprint from fixed amounts plus string and list lengths. ActiveScans and Alerts
' are the only collections; Clone clears both on its copy, so a clone's ToString and ClassSize
' cover only the scalar and string fields.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports MELRADEXCommonLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.Text
Imports System.ServiceModel.Channels

'''<summary>Data class that represents the MFTRootStats messages.</summary>
<DataContract()> _
Public Class MFTRootStats
  'Default ctor used in de-serialization only!
  Public Sub New()
  End Sub

#Region "Public Declarations"

  ''' <summary>
  ''' Bit values are powers of two so they combine; a value of 6 prints as "IsActive, OnSchedule" in
  ''' ToString, and 0 prints as None.
  ''' </summary>
  <Flags()> _
  Public Enum MFTRootStats_Flags As Integer
    None = 0
    IsDisabled = 1
    IsActive = 2
    OnSchedule = 4
  End Enum

#End Region

#Region "Public Properties"

  ''' <summary>
  ''' Order values fix the element sequence the data contract serializer writes and reads, so
  ''' renumbering a member changes that sequence.
  ''' </summary>
  <DataMember(Order:=1)> _
  Public Property VolumeId As Int64

  <DataMember(Order:=2)> _
  Public Property RootPathId As Guid

  <DataMember(Order:=3)> _
  Public Property RuleSetId As Guid

  <DataMember(Order:=5)> _
  Public Property FileId As Int64

  <DataMember(Order:=6)> _
  Public Property ItemsScanned As Int64

  <DataMember(Order:=7)> _
  Public Property ItemsAdded As Int64

  <DataMember(Order:=8)> _
  Public Property ItemsReplaced As Int64

  <DataMember(Order:=9)> _
  Public Property ItemsDeleted As Int64

  <DataMember(Order:=10)> _
  Public Property ItemsAltered As Int64

  <DataMember(Order:=11)> _
  Public Property SourceBytesQueued As Int64

  <DataMember(Order:=12)> _
  Public Property DestBytesQueued As Int64

  <DataMember(Order:=13)> _
  Public Property NumActiveActions As Int32

  <DataMember(Order:=14)> _
  Public Property NumSourceFileCopies As Int32

  <DataMember(Order:=15)> _
  Public Property NumDestFileCopies As Int32

  <DataMember(Order:=16)> _
  Public Property NumQueuedActions As Int32

  <DataMember(Order:=17)> _
  Public Property NumQueuedSourceCopies As Int32

  <DataMember(Order:=18)> _
  Public Property NumQueuedDestCopies As Int32

  ''' <summary>
  ''' May be Nothing, as after Clone; ToString and ClassSize then skip it.
  ''' </summary>
  <DataMember(Order:=19)> _
  Public Property ActiveScans As List(Of String)

  <DataMember(Order:=20)> _
  Public Property RootPath As String

  <DataMember(Order:=21)> _
  Public Property RuleSetName As String

  <DataMember(Order:=22)> _
  Public Property SourceCompletedCopyBytes As Int64

  <DataMember(Order:=23)> _
  Public Property DestCompletedCopyBytes As Int64

  ''' <summary>
  ''' Each StatusAlert contributes its own ToString text and ClassSize; Nothing is allowed and
  ''' skipped.
  ''' </summary>
  <DataMember(Order:=24)> _
  Public Property Alerts As List(Of StatusAlert)

  <DataMember(Order:=25)> _
  Public Property Flags As MFTRootStats_Flags

  <DataMember(Order:=26)> _
  Public Property NextScheduleTime As DateTime

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' MemberwiseClone makes a shallow copy, and both lists are then set to Nothing on the copy only,
  ''' so the copy never shares them and the original keeps its lists.
  ''' </summary>
  Public Function Clone() As MFTRootStats
    Dim stats1 = CType(Me.MemberwiseClone, MFTRootStats)
    stats1.ActiveScans = Nothing
    stats1.Alerts = Nothing
    Return stats1
  End Function

  Public Overrides Function ToString() As String
    ' {0:n0} formats counts with the current culture's group separators, e.g. 1234567 as 1,234,567
    ' under en-US.
    Dim strBldr = New StringBuilder(2048)
    strBldr.AppendFormat("MFTRootStats RootPath={0}", RootPath)
    strBldr.AppendFormat(", FileId={0:n0}", FileId)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("VolumeId={0}", MELRADEXEnumLib.MELRADEXEnums.DisplayKeyWithHubId(VolumeId))
    strBldr.AppendFormat(", RootPathId={0}", RootPathId)
    strBldr.AppendFormat(", RuleSetName={0}", RuleSetName)
    strBldr.AppendFormat(", RuleSetId={0}", RuleSetId)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("ItemsScanned={0:n0}", ItemsScanned)
    strBldr.AppendFormat(", ItemsAdded={0:n0}", ItemsAdded)
    strBldr.AppendFormat(", ItemsReplaced={0:n0}", ItemsReplaced)
    strBldr.AppendFormat(", ItemsDeleted={0:n0}", ItemsDeleted)
    strBldr.AppendFormat(", ItemsAltered={0:n0}", ItemsAltered)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("NumActiveActions={0:n0}", NumActiveActions)
    strBldr.AppendFormat(", NumQueuedActions={0:n0}", NumQueuedActions)
    strBldr.AppendFormat(", Flags={0}", Flags)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("SourceBytesQueued={0:n0}", SourceBytesQueued)
    strBldr.AppendFormat(", SourceCompletedCopyBytes={0:n0}", SourceCompletedCopyBytes)
    strBldr.AppendFormat(", NumQueuedSourceCopies={0:n0}", NumQueuedSourceCopies)
    strBldr.AppendFormat(", NumSourceFileCopies={0:n0}", NumSourceFileCopies)
    strBldr.Append(vbNewLine)
    strBldr.AppendFormat("DestBytesQueued={0:n0}", DestBytesQueued)
    strBldr.AppendFormat(", DestCompletedCopyBytes={0:n0}", DestCompletedCopyBytes)
    strBldr.AppendFormat(", NumQueuedDestCopies={0:n0}", NumQueuedDestCopies)
    strBldr.AppendFormat(", NumDestFileCopies={0:n0}", NumDestFileCopies)
    strBldr.AppendFormat(", NextScheduleTime={0:g}", NextScheduleTime)

    ' The newline before the loop leaves a blank line between the counters and the scan names, and
    ' each name goes on its own line.
    If ActiveScans IsNot Nothing Then
      strBldr.Append(vbNewLine)
      For Each scanName In ActiveScans
        strBldr.Append(vbNewLine)
        strBldr.AppendFormat("ActiveScan={0}", scanName)
      Next
    End If

    ' Same blank-line layout for alerts, each one rendered by its own ToString.
    If Alerts IsNot Nothing Then
      strBldr.Append(vbNewLine)
      For Each alert In Alerts
        strBldr.Append(vbNewLine)
        strBldr.Append(alert.ToString())
      Next
    End If

    Return strBldr.ToString
  End Function

#End Region

#Region "Utility Properties"
  Public ReadOnly Property ClassSize As Integer
    Get
      Dim nSize As Integer = 28
      nSize += 80
      nSize += 40
      nSize += 32

      ' Each string costs two bytes per character plus one terminator slot; Len returns 0 for
      ' Nothing, so a null RootPath still adds 2, and a 10-character path adds (10+1)*2 = 22.
      nSize += (Len(RootPath) + 1) * 2
      nSize += (Len(RuleSetName) + 1) * 2

      If ActiveScans IsNot Nothing Then        ' ActiveScans
        For Each scanName In ActiveScans
          ' A 5-character scan name adds 8 + (5+1)*2 = 20.
          nSize += 8
          'Each uses 64-bits
          nSize += (Len(scanName) + 1) * 2
        Next
      End If

      If Alerts IsNot Nothing Then
        For Each alert In Alerts
          ' Uses each alert's own estimate, so the total grows with the list length.
          nSize += alert.ClassSize
        Next
      End If

      Return nSize
    End Get
  End Property

#End Region

End Class
