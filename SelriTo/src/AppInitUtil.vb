Imports System.Text
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib

''' <summary>The start of the endpoint program: its command line, its service set and this computer's service configuration.</summary>
Public NotInheritable Class AppInitUtil
    ''' <summary>This computer's service configuration, which GetConfiguredComServiceSet reads.</summary>
    Public Shared ReadOnly Property LocalServiceConfig As ServiceConfig

    ''' <summary>
    ''' Takes the program's switches: /T (trace; /TW into the wrap trace), /P (the trace folder) and
    ''' /Admin (the elevated copy). Words without a slash are left to the framework. False, with the
    ''' reasons in the trace, when a switch is not valid.
    ''' </summary>
    Public Shared Function ProcessCommandLine(clsMELRADEX As MELRADEXCommon) As Boolean
        Dim StackLevel As Integer
        Dim ErrorMessage As New StringBuilder(512)
        Try
            StackLevel = clsMELRADEX.MELRADEX_RoutinePush("AppInitUtil.ProcessCommandLine", -2)
            Dim CmdOperands As String = Command()
            Do While Len(CmdOperands) <> 0
                Dim CurOperand As String = Trim(clsMELRADEX.MELRADEX_ParseDelimitedString(CmdOperands, " "))
                If Not CurOperand.StartsWith("/") OrElse UCase(CurOperand) = "/ADMIN" Then Continue Do

                ' Example: "/P/tmp/traces" gives type "/P" and value "/tmp/traces".
                Dim OperandType As String = UCase(Left(CurOperand, 2))
                Dim OperandValue As String = Mid(CurOperand, 3)
                Select Case OperandType
                    Case "/T"
                        If Len(OperandValue) = 0 Then
                            clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                        ElseIf UCase(OperandValue) = "W" Then
                            clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        Else
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2825), OperandType, OperandValue)).Append(vbNewLine)   '   Command option /Txxx not valid
                        End If
                    Case "/P"
                        clsMELRADEX.cMELRADEXLog.LogFolder = OperandValue
                    Case Else
                        ErrorMessage.Append(String.Format(MELRADEX_Msg(2825), OperandType, OperandValue)).Append(vbNewLine)
                End Select
            Loop
            If ErrorMessage.Length > 0 Then clsMELRADEX.cMELRADEXLog.InsertMsg(ErrorMessage.ToString, True)
            Return ErrorMessage.Length = 0
        Finally
            clsMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try
    End Function

    ''' <summary>The service set of the agent configuration, with this computer's service configuration in LocalServiceConfig.</summary>
    Public Shared Function GetConfiguredComServiceSet(clsMELRADEX As MELRADEXCommon) As ComServiceSet
        Dim ServiceSet As New ComServiceSet(clsMELRADEX)
        _LocalServiceConfig = New ServiceConfig(clsMELRADEX, clsMELRADEX.MELRADEX_ProgramName)
        _LocalServiceConfig.LoadConfiguration()
        Return ServiceSet
    End Function
End Class
