''' <summary>How much the agent compresses the data blocks of a copy (FileTaskRequest.AgentCompressLevel).</summary>
Public Enum CompressLevel
    None = 0
End Enum
