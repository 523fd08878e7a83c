Imports System.Runtime.Serialization
''' <summary>The state of an agent's status service as its clients see it.</summary>
<DataContract>
Public Class StatusServiceStatus
    ''' <summary>Seconds a Sync Endpoint waits before it asks for its jobs; 0 lets it choose.</summary>
    <DataMember(Order:=1)> Public Property JobRequestDelay As Int32

    ''' <summary>Options of IMELRADEXStatus.MergeConfig.</summary>
    <Flags()> Public Enum MergeConfig_Options As Int32
        None = 0
        ''' <summary>ConnectionDB is a part of a configuration; more parts follow.</summary>
        PartialConfig = &H1
        ''' <summary>Forget the parts received so far.</summary>
        ClearPartialConfig = &H2
    End Enum
End Class
