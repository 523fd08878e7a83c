Imports System.Runtime.InteropServices

''' <summary>The kinds of record a security stream kept beside a file's data holds.</summary>
Public Enum MELRADEX_SimStreamTypes As Integer
    MELRADEX_SimStream_Security = 1
    ''' <summary>A NetWare file's rights.</summary>
    MELRADEX_SimStream_NWSecur = 2
End Enum

''' <summary>The header of a record of a security stream: its kind, the lengths of its data and name that follow, its flags.</summary>
<StructLayout(LayoutKind.Sequential, Pack:=4)>
Public Structure MELRADEX_SimStream
    Public Type As MELRADEX_SimStreamTypes
    Public DataLength As Integer
    Public Flags As Integer
    Public NameLength As Integer
End Structure
