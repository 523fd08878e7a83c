Imports Microsoft.VisualBasic
Imports System.Text
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib
Imports System.Runtime.Serialization
''' <summary>
''' Class representing a StatusAlert
''' </summary>
<DataContract> _
Public Class StatusAlert
  ''' <summary>
  ''' The Order values fix the element order on the wire. Renumbering or inserting members changes
  ''' the contract that existing clients see.
  ''' </summary>
  <DataMember(Order:=1)> Public Property AlertId As Int32
  <DataMember(Order:=2)> Public Property ScheduleId As Int32
  <DataMember(Order:=3)> Public Property RelationId As Int32
  <DataMember(Order:=4)> Public Property DestRootId As Int32
  <DataMember(Order:=5)> Public Property DestNodeId As Int32
  <DataMember(Order:=6)> Public Property DisplayPath As String
  <DataMember(Order:=7)> Public Property FileName As String
  <DataMember(Order:=8)> Public Property Flags As MFTEnums.Alert_Flags
  <DataMember(Order:=9)> Public Property IsResolved As Boolean
  <DataMember(Order:=10)> Public Property EventTime As DateTime
  <DataMember(Order:=11)> Public Property ResolvedByUser As String
  <DataMember(Order:=12)> Public Property EventSeverity As EventSeverity
  <DataMember(Order:=13)> Public Property EventCategory As EventCategory
  <DataMember(Order:=14)> Public Property AlertType As MFTEnums.AlertFilter_FilterTypes
  <DataMember(Order:=15)> Public Property ReportTime As DateTime
  <DataMember(Order:=16)> Public Property Message As String

  ''' <summary>
  ''' Returns formatted string containing the property values for this class.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function ToString() As String
    Dim sb = New StringBuilder(2048)
    sb.AppendFormat("StatusAlert AlertId={0}", AlertId)
    sb.AppendFormat(", ScheduleId={0}", ScheduleId)
    sb.AppendFormat(", RelationId={0}", RelationId)
    sb.AppendFormat(", DestRootId={0}", DestRootId)

    sb.Append(vbCrLf)
    sb.AppendFormat("DestNodeId={0}", DestNodeId)
    sb.AppendFormat(", FileName={0}", FileName)
    sb.AppendFormat(", DisplayPath={0}", DisplayPath)

    sb.Append(vbCrLf)
    sb.AppendFormat("IsResolved={0}", IsResolved)
    sb.AppendFormat(", Flags={0}", Flags)
    ' Only EventTime is converted to local time; ReportTime is printed as stored.
    sb.AppendFormat(", EventTime.ToLocalTime={0}", EventTime.ToLocalTime())
    sb.AppendFormat(", ResolvedByUser={0}", ResolvedByUser)

    sb.Append(vbCrLf)
    sb.AppendFormat("EventSeverity={0}", EventSeverity)
    sb.AppendFormat(", EventCategory={0}", EventCategory)
    sb.AppendFormat(", AlertType={0}", AlertType)
    sb.AppendFormat(", ReportTime={0}", ReportTime)

    sb.Append(vbCrLf)
    sb.AppendFormat("Message={0}", Message)

    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Creates a shallow copy of this class.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Clone() As StatusAlert
    ' Every member is a value type, an enum or an immutable String, so the shallow copy shares
    ' nothing either object can change. A mutable reference member added later would be shared.
    Return DirectCast(Me.MemberwiseClone(), StatusAlert)
  End Function

  ''' <summary>
  ''' Computes and returns the size in bytes of this class. Class overhead is estimated as follows, or is computed as character length * 2, whichever is more accurate:<br/>
  ''' Reference Size: Total number of references * 4 bytes each (or HostMod.PointerSize if set).<br/>
  ''' Class Overhead: 16 bytes.<br/>
  ''' String fields have an additional 8 bytes maximum.<br/>
  ''' Most integer types are counted by size, i.e. Int32=4 bytes.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property ClassSize As Integer
    Get
      ' The fixed part comes to 48 + 4 + 16 + 8 = 76 bytes before the string lengths are added.
      Dim sz As Integer = 0

      'Total number of references
      sz += 12 * 4
      '4 bytes per array object
      sz += 4
      'Class Overhead
      sz += 16
      'Most integer types are counted by size
      'Byte & Boolean = 1; Int16=2; Int32=4;Int64, Date & Double = 8; Decimal = 16
      sz += 2 * 4   '?Ints
      sz += 0       '?Bytes
      'String fields have an additional 8 bytes maximum     
      sz += (Len(ResolvedByUser) + 1) << 1
      sz += (Len(DisplayPath) + 1) << 1
      sz += (Len(FileName) + 1) << 1
      sz += (Len(Message) + 1) << 1

      Return sz
    End Get
  End Property

End Class
