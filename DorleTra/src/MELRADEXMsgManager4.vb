Option Explicit On


Namespace Global.MELRADEXMsgManager4
    ''' <summary>Program-wide common object, message catalogue and assertion helpers.</summary>
    Public Module MELRADEXMsgManager4
        ''' <summary>The trace level of a routine traced only at full detail.</summary>
        Public Enum DebugLvls
            VerboseDebugging = 1
        End Enum

        ''' <summary>The common object of this program; set once at start-up.</summary>
        Public cMELRADEX As DorleTra.MELRADEXCommon

        ''' <summary>True once the program has created its common object.</summary>
        Public ReadOnly Property IsMELRADEXCommonInitialized As Boolean
            Get
                Return cMELRADEX IsNot Nothing
            End Get
        End Property

        ''' <summary>Folder of the running program, ending with a backslash.</summary>
        Public ReadOnly Property AppPath As String
            Get
                Return IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly()?.Location & "") & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        ''' <summary>Text of catalogue message MsgId. The catalogue is not part of the source: a message
        ''' is "Message n" followed by its arguments.</summary>
        Public Function MELRADEX_Msg(MsgId As Integer, ParamArray Args() As Object) As String
            Dim Text As New Text.StringBuilder("Message " & MsgId)
            If Args IsNot Nothing Then
                For Each Arg As Object In Args
                    Text.Append(" ").Append(Convert.ToString(Arg))
                Next
            End If
            Return Text.ToString
        End Function

        ''' <summary>Records an opaque message token in the trace.</summary>
        Public Sub MELRADEX_MsgToken(Token As Long, Optional Trace As Boolean = True)
            If Trace AndAlso IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MsgToken " & Token)
            End If
        End Sub

        ''' <summary>Product version of the entry program (major.minor.build).</summary>
        Public Function MELRADEX_ProductVersion() As String
            Dim Asm = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly())
            Return Asm.GetName.Version.ToString(3)
        End Function

        ''' <summary>File version of the entry program.</summary>
        Public Function MELRADEX_AssemblyFileVersion() As String
            Dim Asm = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetExecutingAssembly())
            Return FileVersionInfo.GetVersionInfo(Asm.Location).FileVersion
        End Function

        ''' <summary>Records an unexpected exception as the current error of the common object.</summary>
        Public Sub MELRADEX_AssertErrAttach(source As Exception, Optional Desc As String = "", Optional Suffix As String = "")
            If IsMELRADEXCommonInitialized Then
                cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.None, DorleTra.MELRADEXCommon.EventCategory.None, source, Suffix)
            End If
        End Sub

        ''' <summary>Records an unexpected exception and tells the user (or the trace, without a user interface).</summary>
        Public Sub MELRADEX_AssertNotify(ex As Exception, Optional Desc As String = "", Optional Suffix As String = "", Optional MsgBoxStyle As MsgBoxStyle = MsgBoxStyle.Critical)
            MELRADEX_AssertErrAttach(ex, Desc, Suffix)
            If IsMELRADEXCommonInitialized Then cMELRADEX.MELRADEX_DebugNotify(Desc, MsgBoxStyle, True)
        End Sub
    End Module
End Namespace
