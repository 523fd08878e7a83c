Imports System.Runtime.Serialization
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.MELRADEXCommon

''' <summary>
''' A status request sent by clients. DataMember Order gives the serialized sequence, and both ends
''' must share the member names and numbers.
''' </summary>
<DataContract>
Public Class MFTFileStatusRequest
    ''' <summary>
    ''' Backing fields hold values exactly as the setters receive them. No property validates or
    ''' converts its input, so Nothing strings and unset Guids pass unchanged to serialization and
    ''' to ToString.
    ''' </summary>
    Private _RequestId As Guid
    Private _RootPathId As Guid
    Private _RuleSetId As Guid
    ''' <summary>
    ''' VolumeId, ParentFolderId and InstanceId are Int64, the same type as VolumeId, ParentFolderId
    ''' and FileInstanceId in MFTFileStatus.
    ''' </summary>
    Private _VolumeId As Int64
    Private _ParentFolderId As Int64
    Private _InstanceId As Int64
    Private _SubfolderPath As String    ' Nothing = Entire Volume
    ''' <summary>
    ''' Left unset, Flags is None (0), so no bit is set until callers Or one in.
    ''' </summary>
    Private _Flags As MFTFileStatusRequest_Flags
    Private _RequestorProgramType As MELRADEXProgramIds
    Private _RequestorJobId As Guid
    Private _RequestorUserId As String
    Private _RequestorMachine As String
    Private _RequestorGroups As String
    Private _ComServiceId As Guid
    Private _AlertId As Guid
    Private _AlertResolvedBy As String

    ''' <summary>
    ''' Each value is a distinct bit, so one request can combine several actions. A new member needs
    ''' the next unused bit, 2048, so that existing combinations keep their meaning.
    ''' </summary>
    <Flags>
    Public Enum MFTFileStatusRequest_Flags
        None = 0
        ReturnRootStatistics = 1
        ''' <summary>
        ''' Example: ReturnFiles Or ReturnFolders Or ReturnInstances gives 2 + 4 + 8 = 14. A test
        ''' such as (Flags And ReturnFolders) &lt;&gt; 0 then picks one action out of that
        ''' combination.
        ''' </summary>
        ReturnFiles = 2
        ReturnFolders = 4
        ReturnInstances = 8
        ContinuePriorRequest = 16
        ReturnUnresolvedAlerts = 32
        ReturnResolvedAlerts = 64
        SubscribeToSummaryUpdates = 128
        ReturnVolumeStatus = 256
        ResolveAlert = 512
        RetryAlert = 1024
    End Enum

    ''' <summary>
    ''' Orders here run from 1 through 16 with no gap, unlike MFTFileStatus, which skips 11. A new
    ''' member can follow 16 without disturbing the existing numbers.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property RequestId As Guid
        Get
            Return _RequestId
        End Get
        Set(value As Guid)
            _RequestId = value
        End Set
    End Property

    <DataMember(Order:=2)>
    Public Property RootPathId As Guid
        Get
            Return _RootPathId
        End Get
        Set(value As Guid)
            _RootPathId = value
        End Set
    End Property

    <DataMember(Order:=3)>
    Public Property RuleSetId As Guid
        Get
            Return _RuleSetId
        End Get
        Set(value As Guid)
            _RuleSetId = value
        End Set
    End Property

    <DataMember(Order:=4)>
    Public Property VolumeId As Int64
        Get
            Return _VolumeId
        End Get
        Set(value As Int64)
            _VolumeId = value
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property ParentFolderId As Int64
        Get
            Return _ParentFolderId
        End Get
        Set(value As Int64)
            _ParentFolderId = value
        End Set
    End Property

    <DataMember(Order:=6)>
    Public Property InstanceId As Int64
        Get
            Return _InstanceId
        End Get
        Set(value As Int64)
            _InstanceId = value
        End Set
    End Property

    <DataMember(Order:=7)>
    Public Property SubfolderPath As String
        Get
            Return _SubfolderPath
        End Get
        Set(value As String)
            ' The setter does no trimming or normalizing, so Nothing and an empty string stay
            ' distinct values here.
            _SubfolderPath = value
        End Set
    End Property

    <DataMember(Order:=8)>
    Public Property Flags As MFTFileStatusRequest_Flags
        Get
            Return _Flags
        End Get
        Set(value As MFTFileStatusRequest_Flags)
            ' Any Int32 bit pattern is accepted, including bits above 1024 that no member names.
            ' Such a value prints as a bare number in ToString.
            _Flags = value
        End Set
    End Property

    ''' <summary>
    ''' ToString prints this value under the label ProgramType, not under the property name.
    ''' </summary>
    <DataMember(Order:=9)>
    Public Property RequestorProgramType As MELRADEXProgramIds
        Get
            Return _RequestorProgramType
        End Get
        Set(value As MELRADEXProgramIds)
            _RequestorProgramType = value
        End Set
    End Property

    <DataMember(Order:=10)>
    Public Property RequestorJobId As Guid
        Get
            Return _RequestorJobId
        End Get
        Set(value As Guid)
            _RequestorJobId = value
        End Set
    End Property

    <DataMember(Order:=11)>
    Public Property RequestorUserId As String
        Get
            Return _RequestorUserId
        End Get
        Set(value As String)
            _RequestorUserId = value
        End Set
    End Property

    <DataMember(Order:=12)>
    Public Property RequestorMachine As String
        Get
            Return _RequestorMachine
        End Get
        Set(value As String)
            _RequestorMachine = value
        End Set
    End Property

    <DataMember(Order:=13)>
    Public Property RequestorGroups As String
        Get
            Return _RequestorGroups
        End Get
        Set(value As String)
            _RequestorGroups = value
        End Set
    End Property

    <DataMember(Order:=14)>
    Public Property ComServiceId As Guid
        Get
            Return _ComServiceId
        End Get
        Set(value As Guid)
            _ComServiceId = value
        End Set
    End Property

    <DataMember(Order:=15)>
    Public Property AlertId As Guid
        Get
            Return _AlertId
        End Get
        Set(value As Guid)
            _AlertId = value
        End Set
    End Property

    <DataMember(Order:=16)>
    Public Property AlertResolvedBy As String
        Get
            Return _AlertResolvedBy
        End Get
        Set(value As String)
            _AlertResolvedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Log text spread over four lines. String members that are Nothing print as empty. Only
    ''' VolumeId goes through DisplayKeyWithHubId. ParentFolderId and InstanceId print without the
    ''' digit grouping that MFTFileStatus uses, and AlertResolvedBy appears as ResolvedBy.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity. The builder grows if long strings such as
        ' RequestorGroups or SubfolderPath push past it.
        Dim TextX As New System.Text.StringBuilder(2048)
        TextX.Append("MFTFileStatusRequest ")
        ' Guids print in the default 32-digit hyphenated form.
        TextX.AppendFormat("RequestId={0}", RequestId)
        TextX.AppendFormat(", RootPathId={0}", RootPathId)
        TextX.AppendFormat(", VolumeId={0}", DisplayKeyWithHubId(VolumeId))
        ' Example: a ParentFolderId of 1234567 prints as 1234567 here. The {0:n0} format in
        ' MFTFileStatus would group it, for instance as 1,234,567 under a culture that uses
        ' commas.
        TextX.AppendFormat(", ParentFolderId={0}", ParentFolderId)
        TextX.AppendFormat(", InstanceId={0}", InstanceId)
        TextX.AppendFormat(", RuleSetId={0}", RuleSetId)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("SubfolderPath={0}", SubfolderPath)
        ' Because the enum has the Flags attribute, ToString lists set members by name. So 6
        ' prints as ReturnFiles, ReturnFolders, and 0 prints as None.
        TextX.AppendFormat(", Flags={0}", Flags)
        TextX.AppendFormat(", ProgramType={0}", RequestorProgramType)
        TextX.AppendFormat(", ComServiceId={0}", ComServiceId)
        ' vbCrLf separates the four lines and none follows the last one, so any text a caller
        ' appends lands on the AlertId line.
        TextX.Append(vbCrLf)
        TextX.AppendFormat("RequestorUserId={0}", RequestorUserId)
        TextX.AppendFormat(", RequestorMachine={0}", RequestorMachine)
        TextX.AppendFormat(", RequestorJobId={0}", RequestorJobId)
        TextX.AppendFormat(", RequestorGroups={0}", RequestorGroups)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("AlertId={0}", AlertId)
        TextX.AppendFormat(", ResolvedBy={0}", AlertResolvedBy)
        Return TextX.ToString
    End Function

End Class
