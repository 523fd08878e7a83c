' Records, as a tab-separated log, the action planned for each file or folder on each root of the
' current sync job. The constructor takes the log folder from a control value, falling back to the
' main log's folder, creates it if needed, starts the log and writes an 18-column header row. Each
' call to LogTrialRunAction then adds one row per root, read from shared job state such as
' CurJobItem, Hist, DirFound, ActnFileName and ActnMethod, which must already describe the item
' being logged. Dispose stops and releases the log. A failure in construction or logging cancels
' the job with an error status.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports DorleTra
Imports MELRADEXDBLib4
Imports MELRADEXEnumLib
Imports ZendaTec
Imports System.Text
Imports SyncCommonLib.SyncCommon

''' <summary>
''' Owns m_TrialLog from construction until Dispose, so callers should dispose an instance to make
''' LogStop run.
''' </summary>
Public Class TrialRun
    Implements IDisposable

    '--------------------------------------------------------------------------------------------
    '-- Trial Run Log in conjunction with synthesys design log for simple mode. It shows the user
    '-- what is going to happen to the files in the sync process.
    '--------------------------------------------------------------------------------------------
    Private Const ModuleName As String = "TrialRun"

    ''' <summary>
    ''' Trial Run Log object.
    ''' </summary>
    ''' <remarks></remarks>
	Private m_TrialLog As MELRADEXLog

    '--------------------------------------------------------------------------
    Public Sub New()
        '--------------------------------------------------------------------------

        Const RoutineName As String = "New"
        Dim Pop As Integer
        Dim LogFolder As String = ""

        Try

            ' The value returned by the push is handed back to RoutinePop in the Finally block, so
            ' the pop runs even when a later step throws.
            Pop = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)

            LogFolder = cSyncDBAccess.ControlValueGet("TrialRunFolder", cMELRADEX.cMELRADEXLog.LogFolder)
            ' Len returns 0 for both Nothing and an empty string, so either result falls back to
            ' the main log folder.
            If Len(LogFolder) = 0 Then

                LogFolder = cMELRADEX.cMELRADEXLog.LogFolder
            End If

            If Not Directory.Exists(LogFolder) Then

                ' CreateDirectory also creates any missing parent folders, so a nested configured
                ' path works on its first use.
                Directory.CreateDirectory(LogFolder)
            End If

            ' The log is tied to cProgress.JobName with the ".SPI_Preview" suffix, so cProgress
            ' must already hold the job when this object is built.
            m_TrialLog = New MELRADEXLog(cMELRADEX, LogFolder, cProgress.JobName, ".SPI_Preview", False)

            m_TrialLog.LogStart(False, 0)

            ' Eighteen column names, each followed by a tab, in the same order that
            ' LogTrialRunAction appends its fields; adding or moving a column means changing both
            ' places.
            m_TrialLog.InsertMsg("RelationName" & Chr(9) & _
                                "Agent" & Chr(9) & _
                                "RootPath" & Chr(9) & _
                                "Folder" & Chr(9) & _
                                "FileName" & Chr(9) & _
                                "Action" & Chr(9) & _
                                "Rule" & Chr(9) & _
                                "FileSize" & Chr(9) & _
                                "LocalModDate" & Chr(9) & _
                                "LocalCreateDate" & Chr(9) & _
                                "UTCModDate" & Chr(9) & _
                                "UTCCreateDate" & Chr(9) & _
                                "Attributes" & Chr(9) & _
                                "RelId" & Chr(9) & _
                                "PathNum" & Chr(9) & _
                                "Bytes" & Chr(9) & _
                                "ActionCode" & Chr(9) & _
                                "IsFolder" & Chr(9), True, True)

        Catch ex As Exception

            AssertDebugNotify(ex, _
                String.Format(MELRADEX_Msg(AltSyncErrors.ExceptionOpeningFolder), LogFolder), "", "", True, MsgBoxStyle.OkOnly)
            ' The constructor does not rethrow, so the caller still gets an object after the job
            ' is cancelled.
            cSyncWatch.CancelJob(SyncStsTypes.SyncStsType_Error)

        Finally

            cMELRADEX.MELRADEX_RoutinePop(Pop)
        End Try

    End Sub

    ''' <summary>
    ''' Logs the actions that where going to be done.
    ''' </summary>
    ''' <param name="TriggerRequest"></param>
    ''' <remarks></remarks>
    Friend Sub LogTrialRunAction(ByVal TriggerRequest As FileTaskRequest)

        '--------------------------------------------------------------------------
        '-- Log the action taken.
        '--------------------------------------------------------------------------

		Const RoutineName As String = "LogTrialRunAction"
        Dim Pop As Integer

        Try

			Pop = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)

			Dim logLineStringBuilder As New System.Text.StringBuilder(512)

            ' Roots is walked from 1 to Count, giving one row per root, with Hist read at the same
            ' index. For example, a job with three roots logs three rows for one file, with
            ' PathNum 1, 2 and 3. A job with no roots logs nothing.
            For RootIdx As Integer = 1 To CurJobItem.Roots.Count

				' The builder is cleared at the start of each pass and reused, so its
				' 512-character buffer serves every root.
				With logLineStringBuilder
					'*** Relationship Name
					.Length = 0
					.Append(CurJobItem.Name)
					.Append(ControlChars.Tab)

					'*** Agent Name
					.Append(CurJobItem.Roots(RootIdx).AgentServer.ServerName)
					.Append(ControlChars.Tab)

					'*** Root Path
					.Append(CurJobItem.Roots(RootIdx).Path)
                    .Append(ControlChars.Tab)

                    '*** Folder
                    .Append(CurJobItem.CurrentNodeItem.FullSubFolder)
                    .Append(ControlChars.Tab)

                    '*** File Name
                    .Append(ActnFileName)
                    .Append(ControlChars.Tab)

                    '*** Action
                    If DirFound Then
                        ' Folders take their action from DirAction and files from FileAction.
                        ' NoChange and eSkip both show as a single space, and Update is shown as
                        ' "Alter" instead of its enum name.
                        Select Case Hist(RootIdx).DirAction
                            Case SyncActions.SyncAction_NoChange, SyncActions.eSkip
                                .Append(" ")
                            Case SyncActions.SyncAction_Update
                                .Append("Alter")
                            Case Else
                                ' The action's name, without a "SyncAction_" prefix: a member
                                ' named SyncAction_Copy, for example, is logged as "Copy".
                                .Append(Hist(RootIdx).DirAction.ToString.Replace("SyncAction_", ""))
                        End Select
                        .Append(ControlChars.Tab)
                    Else
                        Select Case Hist(RootIdx).FileAction
                            Case SyncActions.SyncAction_NoChange, SyncActions.eSkip
                                .Append(" ")
                            Case SyncActions.SyncAction_Update
                                .Append("Alter")
                            Case Else
                                .Append(Hist(RootIdx).FileAction.ToString.Replace("SyncAction_", ""))
                        End Select
                        .Append(ControlChars.Tab)
                    End If

                    '*** Rule
                    .Append(cSyncCommon.MethodName(ActnMethod, CurJobItem.HasArchiveRoots))
                    .Append(ControlChars.Tab)

                    '*** File Size
                    If DirFound OrElse Hist(RootIdx).AlterDate = 0 Then
                        .Append(" ")
                    Else
                        .Append(cMELRADEX.MELRADEX_FormatByteCount(Hist(RootIdx).FileSize, False, False, False))
                    End If
                    .Append(ControlChars.Tab)

                    '*** Local Time Dates
                    If Hist(RootIdx).AlterDate = 0 Then
                        .Append(" ")
                        .Append(ControlChars.Tab)
                        .Append(" ")
                        .Append(ControlChars.Tab)
                        .Append(" ")
                        .Append(ControlChars.Tab)
                        .Append(" ")
                        .Append(ControlChars.Tab)
                    Else
                        ' AlterDate and CreateDate are Windows file times. FromFileTime converts
                        ' them to local time and FromFileTimeUtc does not, so the local and UTC
                        ' columns differ by the machine's offset at that date. "G" gives the
                        ' current culture's short date with long time.
                        .Append(DateTime.FromFileTime(Hist(RootIdx).AlterDate).ToString("G"))
                        .Append(ControlChars.Tab)
                        .Append(DateTime.FromFileTime(Hist(RootIdx).CreateDate).ToString("G"))
                        .Append(ControlChars.Tab)

                        '*** UTC Dates
                        .Append(DateTime.FromFileTimeUtc(Hist(RootIdx).AlterDate).ToString("G"))
                        .Append(ControlChars.Tab)
                        .Append(DateTime.FromFileTimeUtc(Hist(RootIdx).CreateDate).ToString("G"))
                        .Append(ControlChars.Tab)
                    End If

                    '*** Attributes
                    .Append(WinAPIs.MELRADEX_FormatFileAttr(Hist(RootIdx).Attr))
                    .Append(ControlChars.Tab)

                    '*** Relationship ID
                    .Append(CurJobItem.Id.ToString)
                    .Append(ControlChars.Tab)

                    '*** Path Number
                    .Append(RootIdx.ToString)
                    .Append(ControlChars.Tab)

                    '*** Data Transfered
                    .Append(Hist(RootIdx).FileSize.ToString)
                    .Append(ControlChars.Tab)

                    '*** Action Code
                    If DirFound Then
                        .Append(CInt(Hist(RootIdx).DirAction).ToString)
                        .Append(ControlChars.Tab)

                        '*** IsFolder
                        .Append(DirFound.ToString)
                        .Append(ControlChars.Tab)

                    Else
                        .Append(CInt(Hist(RootIdx).FileAction).ToString)
                        .Append(ControlChars.Tab)

                        '*** IsFolder
                        .Append(" ")
                        .Append(ControlChars.Tab)
                    End If

                End With

				' Each row is written with the same two flags as the header row.
				m_TrialLog.InsertMsg(logLineStringBuilder.ToString, True, True)

			Next RootIdx

		Catch ex As Exception

            ' A failure on any root notifies the user and cancels the job, and the roots after it
            ' are not logged.
            AssertDebugNotify(ex, _
                String.Format(MELRADEX_Msg(AltSyncErrors.ExceptionOpeningFolder), m_TrialLog.LogFolder), "", "", True, MsgBoxStyle.OkOnly)
            cSyncWatch.CancelJob(SyncStsTypes.SyncStsType_Error)

		Finally

			cMELRADEX.MELRADEX_RoutinePop(Pop)
		End Try

    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue turns repeat calls into no-ops. The log is stopped before it is disposed,
        ' and the field is cleared so it cannot be used again.
        If Not Me.disposedValue Then
            If disposing Then

                If m_TrialLog IsNot Nothing Then

                    m_TrialLog.LogStop()
                    m_TrialLog.Dispose()
                    m_TrialLog = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' GC.SuppressFinalize(Me) tells the garbage collector not to run a finalizer for this
        ' object once Dispose has released the log.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
