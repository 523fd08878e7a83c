' Builds a comma-separated list of the calling Windows user's security groups from the WCF
' security context, for the status service. The caller's identity must be present and must be
' authenticated, and it must not be anonymous, guest or system. Only then are its groups read.
' Each group reference is translated to an account name and a SID, then written in domain/name
' form, with extra SID entries for groups whose SID is not an account SID. Failures come back as a
' MELRADEXExceptionData instead of being thrown. A timing routine is pushed on entry and popped in
' Finally, so every exit balances it.
Imports DorleTra.MELRADEXCommon

Imports AltaNix
Imports ValriRiaLib.DBAgentConfig

Imports MELRADEXDBLib4
Imports MELRADEXDBLib4.DBCommon
Imports MELRADEXDBLib4.DBQuery

Imports DorleTra

Imports ZendaTec
Imports System.ServiceModel
Imports System.Security.Principal
Imports System.Runtime.CompilerServices

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase
    Implements IMELRADEXStatus

#Region "Service Start Section - Deprecated Code"
    'this is the remnant of the moved service code


#End Region

#Region "Security Group Section"

    ''' <summary>
    ''' Use RequestersIdentityName to get a list of unique security groups that this user has been granted directly or indirectly to access the secured resource. 
    ''' </summary>
    ''' <param name="Groups">CSV list of windows security group names</param>
    ''' <returns>Sets state of m_OverviewState.GroupsList</returns>
    ''' <remarks></remarks>
    Public Function GetCurrentUserSecurityGroups(ByRef Groups As String) As MELRADEXExceptionData Implements IMELRADEXStatus.GetCurrentUserSecurityGroups

        ' Holds the value RoutinePush returns, which RoutinePop needs in Finally; it stays 0 if
        ' the push itself throws.
        Dim TimerStack As Integer

        Dim RequestersIdentityName As String = ""
        Dim exceptResult As MELRADEXExceptionData = Nothing

        ' Cleared first so that every early exit hands back an empty string through the ByRef
        ' parameter.
        Groups = ""

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            TimerStack = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetCurrentUserSecurityGroups", -2)

            If ServiceSecurityContext.Current Is Nothing Then
                exceptResult = New MELRADEXExceptionData(0, "Unable to obtain a list of security groups. ServiceSecurityContext is nothing. ", EventSeverity.Error, EventCategory.Validation)
                ' Exit Try still runs Finally, so the pop and the closing log entry happen and the
                ' error result is returned with Groups empty.
                Exit Try
            End If

            Dim WinIdentity As System.Security.Principal.WindowsIdentity = ServiceSecurityContext.Current.WindowsIdentity

            If WinIdentity Is Nothing Then
                exceptResult = New MELRADEXExceptionData(0, "Unable to obtain a list of security groups. There is no current WindowsIdentity. ", EventSeverity.Error, EventCategory.Validation)
                Exit Try
            End If

            RequestersIdentityName = WinIdentity.Name

            Dim NetDomain As String = ""
            If RequestersIdentityName.Contains("\") Then
                Dim parts() As String = RequestersIdentityName.Split("\"c)
                NetDomain = parts(0)
            End If
            ' A name without a backslash uses the local computer name as the domain.
            If Len(NetDomain) = 0 Then
                NetDomain = MachineName.LocalMachine.ComputerName
            End If

            ' A rejected identity returns an error with Groups still empty.
            If WinIdentity.IsAnonymous OrElse WinIdentity.IsGuest OrElse WinIdentity.IsSystem OrElse Not WinIdentity.IsAuthenticated Then
                exceptResult = New MELRADEXExceptionData(0, "The Windows credential is not valid. ", EventSeverity.Error, EventCategory.Validation)
                Exit Try
            End If

            Dim sb As New System.Text.StringBuilder(512)
            Dim translated As String
            Dim sid As SecurityIdentifier
            Dim slash As Integer

            For Each grp As IdentityReference In WinIdentity.Groups
                ' A group whose translation throws is logged and skipped, and the remaining groups
                ' are still processed. Both translations run before anything is appended, so a
                ' failed group adds no text.
                Try
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"Attempting group lookup for {grp.Value}", True, True)
                    End If

                    translated = grp.Translate(GetType(System.Security.Principal.NTAccount)).Value
                    sid = CType(grp.Translate(GetType(System.Security.Principal.SecurityIdentifier)), SecurityIdentifier)

                    ' Each entry is preceded by a comma, so a non-empty result begins with a
                    ' leading comma, as in ",DOM/Users".
                    sb.Append(",")
                    slash = translated.IndexOf("\")
                    If slash = -1 Then slash = translated.IndexOf("/")

                    ' The group's own domain prefix is discarded and replaced with the requester's
                    ' NetDomain.
                    If slash <> -1 Then
                        sb.Append(NetDomain)
                        sb.Append("/")
                        If sid.IsAccountSid() Then
                            sb.Append(translated.Substring(slash + 1))
                        Else
                            ' A group whose SID is not an account SID yields up to three entries.
                            ' For "BUILTIN\Users" with NetDomain "DOM" on a machine named "HOST1",
                            ' the text added is ",DOM/{sid},DOM/Users,HOST1/{sid}".
                            sb.Append("{" & sid.Value & "}")
                            sb.Append(",")
                            sb.Append(NetDomain)
                            sb.Append("/")
                            sb.Append(translated.Substring(slash + 1))
                            ' Upper-casing NetDomain makes this a case-insensitive match against
                            ' the local computer name, so the machine entry is skipped when the
                            ' domain is the machine itself.
                            If (NetDomain.ToUpperInvariant <> MachineName.LocalMachine.ComputerNameUpper) Then
                                sb.Append(",")
                                sb.Append(MachineName.LocalMachine.ComputerNameUpper)
                                sb.Append("/")
                                sb.Append("{" & sid.Value & "}")
                            End If
                        End If
                    Else
                        sb.Append(translated)
                    End If
                Catch ex As Exception

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
                    End If
                End Try

            Next

            ' Assigned only after the loop completes, so an exception caught by the outer Catch
            ' leaves Groups empty.
            Groups = sb.ToString

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            exceptResult = New MELRADEXExceptionData(ex)
            Exit Try
        Finally
            ' Runs on every exit and records the caller and whatever Groups holds at that point.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"RequestersIdentityName={RequestersIdentityName}, Groups={Groups}", True, True)
            End If

            cMELRADEX.MELRADEX_RoutinePop(TimerStack)
        End Try

        ' A result of Nothing signals success.
        Return exceptResult

    End Function

#End Region

End Class
