Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Runtime.Serialization
''' <summary>
''' Class represents a StatusAlert query. 
''' </summary>
''' <remarks></remarks>
<DataContract> _
Public Class StatusAlertQuery
  ''' <summary>
  ''' Initializers run only when the object is constructed. DataContractSerializer skips
  ''' constructors, so a deserialized query holds whatever the sender supplied.
  ''' </summary>
  <DataMember(Order:=1)> Public Property LowEventTime As DateTime = #1/1/1900#
  <DataMember(Order:=2)> Public Property HighEventTime As DateTime = #12/31/2078#
  ''' <summary>
  ''' Zero sets no filter, so both resolved and unresolved alerts are returned.
  ''' </summary>
  <DataMember(Order:=3)> Public Property Flags As StatusAlertQuery_Flags

  ''' <summary>
  ''' Returns formatted string containing the property values for this class.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function ToString() As String
    Dim sb = New StringBuilder(2048)
    sb.AppendFormat("StatusAlertQuery LowEventTime={0}", LowEventTime)
    sb.AppendFormat(", HighEventTime={0}", HighEventTime)
    sb.AppendFormat(", Flags={0}", Flags)
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Each value is a single bit, so values can be combined with Or and tested with And. ToString
  ''' lists every set name.
  ''' </summary>
  <Flags()> Public Enum StatusAlertQuery_Flags As Int32
    ReturnResolved = 1           'Default = both resolved and unresolved are returned
    ReturnUnresolved = 2         'Otherwise, pick one or the other return flag, but not both. If neither is set, both are returned.
    FilterOnNodeId = 4
    FilterOnFileName = 8
    FilterOnRelationId = 16
    OnlyLastExecution = 32       'Each entry will appear only once, with the most recent value.
  End Enum
End Class
