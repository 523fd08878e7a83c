Option Explicit On

Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec

''' <summary>
''' Holds each distinct drive or share once. Volumes live at 1-based indexes 1 to m_NumVolumes, and
''' slot 0 is never filled.
''' </summary>
Friend Class VolumeSet
    Implements IDisposable

    Private Const ModuleName As String = "VolumeSet"

    Private m_Volumes() As VolumeInfo
    Private m_NumVolumes As Integer

    ' - Constructor 
    Public Sub New()

        ReDim m_Volumes(5)

    End Sub

    Protected Overrides Sub Finalize()

        Me.Dispose(True)

    End Sub

    Public ReadOnly Property HasRemovableDrive() As Boolean
        Get
            ' Static locals here belong to this instance, so the result is worked out on the first
            ' read, reused on later reads, and worked out again once more volumes have been added.
            Static bPreviouslyCalculated As Boolean
            Static bRet As Boolean
            Static lCalculatedCount As Integer
            Dim lIdx As Integer

            If (Not bPreviouslyCalculated) OrElse (lCalculatedCount <> m_NumVolumes) Then

                bPreviouslyCalculated = True
                lCalculatedCount = m_NumVolumes
                For lIdx = 1 To m_NumVolumes

                    If (m_Volumes(lIdx).DriveType = DriveTypes.REMOVABLE) Then

                        bRet = True

                    End If

                Next lIdx

            End If

            HasRemovableDrive = bRet

        End Get
    End Property

    Public Function Add(ByRef clsRootPath As RootPathItem) As VolumeInfo

        Dim mvRes As VolumeInfo = Nothing
        Dim lRoutineIdx As Integer
        Dim lIdx As Integer

        lRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("VolumeSet.Add")

        ' - Find an existing volume that contains this root path's drive  
        For lIdx = 1 To m_NumVolumes

            If m_Volumes(lIdx) IsNot Nothing Then

                ' Both sides are upper-cased, so drive or share names match regardless of case.
                If (m_Volumes(lIdx).DrivePath.ToUpperInvariant() = cMELRADEX.MELRADEX_BackslashAtEnd(clsRootPath.RootPathInfo.DriveOrShare.ToUpperInvariant)) Then

                    mvRes = m_Volumes(lIdx)
                    Exit For

                End If

            End If

        Next lIdx

        If (mvRes Is Nothing) Then

            ' - Volume doesn't exist, create it! 
            mvRes = New VolumeInfo
            mvRes.Attach(clsRootPath)

            ' - Add it to the Collection 
            m_NumVolumes = m_NumVolumes + 1
            ' The array grows only when full. For example, the 6th add gives a count of 6, which
            ' is above the upper bound of 5, so the array is resized to 11.
            If (m_NumVolumes > UBound(m_Volumes)) Then

                ReDim Preserve m_Volumes(m_NumVolumes + 5)

            End If
            m_Volumes(m_NumVolumes) = mvRes

        End If

        Add = mvRes

        cMELRADEX.MELRADEX_RoutinePop(lRoutineIdx)

    End Function

    ''' <summary>
    ''' Index is 1-based, matching the order of Add.
    ''' </summary>
    Public Function Item(Index As Integer) As VolumeInfo

        Item = m_Volumes(Index)

    End Function

    Public Function Count()

#Disable Warning BC42016 ' Conversion from 'Integer' to 'Object' is not supported in Option Strict On. Effectively uses late binding
        Count = m_NumVolumes
#Enable Warning BC42016 ' Conversion from 'Integer' to 'Object' is not supported in Option Strict On. Effectively uses late binding

    End Function

    Public Sub Destructor()

        Dim lIdx As Integer
        Dim lRoutineIdx As Integer

        lRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("VolumeSet.Destructor")

        For lIdx = 1 To m_NumVolumes

            If (Not m_Volumes(lIdx) Is Nothing) Then

                m_Volumes(lIdx).Dispose()
                m_Volumes(lIdx) = Nothing

            End If

        Next lIdx

        ' Once the volumes are released, the finalizer will not run and log.
        GC.SuppressFinalize(Me)
        cMELRADEX.MELRADEX_RoutinePop(lRoutineIdx)

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(False)
        GC.SuppressFinalize(Me)

    End Sub

    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)

        Try

            ' On the finalizer path, it only logs and never touches the volume objects, which may
            ' already be finalized.
            If (FromFinalize) Then

                cMELRADEX.cMELRADEXLog.InsertMsg("VolumeSet.Finalize called", True)

            Else

                Dim lRoutineIdx As Integer
                lRoutineIdx = cMELRADEX.MELRADEX_RoutinePush("VolumeSet.Dispose")

                Destructor()
                cMELRADEX.MELRADEX_RoutinePop(lRoutineIdx)

            End If

        Catch ex As Exception

            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify()

        End Try

    End Sub

End Class
