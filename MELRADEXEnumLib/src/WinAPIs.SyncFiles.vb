Partial Public NotInheritable Class WinAPIs
    Public Shared Function GetCurrentProcessId() As Integer
        Return Diagnostics.Process.GetCurrentProcess.Id
    End Function

    ''' <summary>File attributes as letters: R read-only, H hidden, S system, D directory, A archive,
    ''' T temporary, P sparse, L reparse point, C compressed, O offline, N not indexed, E encrypted.</summary>
    Public Shared Function MELRADEX_FormatFileAttr(Attr As FileAttributes) As String
        Dim Letters As New Text.StringBuilder
        For Each Pair In {({&H1, "R"}), ({&H2, "H"}), ({&H4, "S"}), ({&H10, "D"}), ({&H20, "A"}), ({&H100, "T"}), ({&H200, "P"}), ({&H400, "L"}),
                          ({&H800, "C"}), ({&H1000, "O"}), ({&H2000, "N"}), ({&H4000, "E"})}
            If (CInt(Attr) And CInt(Pair(0))) <> 0 Then Letters.Append(Pair(1))
        Next
        Return Letters.ToString
    End Function
End Class
