' Stand-in for the JRO COM library (Jet and Replication Objects), which can't be had here: the
' interface of its JetEngine, which the endpoint program makes by its class id to compact a Jet
' file. There is no Jet engine here, so no class implements it and making one fails, as it does
' on a computer without JRO.

''' <summary>The Jet engine: CompactDatabase copies the database of SourceConnection, compacted, to that of Destconnection.</summary>
Public Interface JetEngine
    Sub CompactDatabase(SourceConnection As String, Destconnection As String)
End Interface
