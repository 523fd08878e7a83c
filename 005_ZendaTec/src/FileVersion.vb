Imports System.Runtime.Serialization
''' <summary>A version of a file kept by a job, as a command's reply lists them (CommandRequest.FileVerisons).</summary>
<DataContract>
Public Class FileVersion
End Class
