' Holds the general sync options for an options page and tracks which of them differ from the
' values first loaded. The constructor reads each value from the shared sync settings and the
' current theme into m_OriginalHash. Every property setter then goes through OnPropertyChanged,
' which keeps m_ChangedHash holding only the keys that differ. SaveChanges writes the values back,
' reverts any that fail to save, resets the snapshot and clears the change set.
' Globals.cSyncCommon must be assigned before an instance is created.
Imports System.ComponentModel
Imports System.Windows
Imports MELRADEXWPFThemeLib
Public Class GeneralOptions
    Implements INotifyPropertyChanged
    Private Const ModuleName As String = "GeneralOptions"
    Private m_OneHourDifferentialEqual As Boolean = True
    Private m_ConfirmDeletes As Boolean = True
    Private m_PreviewPrompt As Boolean = False
    Private m_TrialRunFolder As String = ""
    Private m_ThemeName As String
    ''' <summary>
    ''' Values as loaded or last saved, keyed by property name. Every property routed through
    ''' OnPropertyChanged needs an entry here, or the Equals call there fails on a missing key.
    ''' </summary>
    Private m_OriginalHash As New Hashtable
    ''' <summary>
    ''' Maps property name to current value for each property that now differs from its snapshot;
    ''' when it is empty there is nothing to save.
    ''' </summary>
    Private m_ChangedHash As New Hashtable
    Private m_ParentWindow As Window
    Public Event GeneralOptionsHasChanges(sender As Object)
    Sub New(Parent As Window)
        m_ParentWindow = Parent
        Globals.cSyncCommon.SyncOptionsGet()

        m_OneHourDifferentialEqual = Globals.cSyncCommon.SyncControlValueGet("1HrDifferential", True, #1/1/1900#)
        m_OriginalHash.Add("OneHourDifferentialEqual", m_OneHourDifferentialEqual)

        m_TrialRunFolder = Globals.cSyncCommon.SyncControlValueGet("TrialRunFolder", "", #1/1/1900#)
        m_OriginalHash.Add("TrialRunFolder", m_TrialRunFolder)

        m_ConfirmDeletes = Globals.cSyncCommon.optConfirmDelete
        m_OriginalHash.Add("ConfirmDeletes", m_ConfirmDeletes)
        m_PreviewPrompt = Globals.cSyncCommon.optPreviewPrompt
        m_OriginalHash.Add("PreviewPrompt", m_PreviewPrompt)

        ' The default theme is stored as an empty name, which SaveChanges treats as a request to
        ' return to the default.
        m_ThemeName = WPFTheme.ThemeName
        If WPFTheme.IsDefaultTheme Then
            m_ThemeName = ""
        End If
        m_OriginalHash.Add("ThemeName", m_ThemeName)
    End Sub
    Private _Themes As SortedDictionary(Of String, String)
    Public ReadOnly Property Themes As SortedDictionary(Of String, String)
        Get

            ' Built once from a copy of the theme list with two entries removed, so later changes
            ' to WPFTheme.Themes are not picked up.
            If Me._Themes Is Nothing Then
                Me._Themes = New SortedDictionary(Of String, String)(WPFTheme.Themes)
                Me._Themes.Remove("modern")
                Me._Themes.Remove("windows8touch")
            End If

            Return Me._Themes
        End Get

    End Property

    Public Property OneHourDifferentialEqual() As Boolean
        Get
            Return m_OneHourDifferentialEqual
        End Get
        Set(value As Boolean)
            m_OneHourDifferentialEqual = value
            OnPropertyChanged("OneHourDifferentialEqual")
        End Set
    End Property
    Public Property ConfirmDeletes() As Boolean
        Get
            Return m_ConfirmDeletes
        End Get
        Set(value As Boolean)
            m_ConfirmDeletes = value
            OnPropertyChanged("ConfirmDeletes")
        End Set
    End Property
    Public Property PreviewPrompt() As Boolean
        Get
            Return m_PreviewPrompt
        End Get
        Set(value As Boolean)
            m_PreviewPrompt = value
            OnPropertyChanged("PreviewPrompt")
        End Set
    End Property
    Public Property TrialRunFolder() As String
        Get
            Return m_TrialRunFolder
        End Get
        Set(value As String)
            ' The value is trimmed before change tracking, so only adding spaces around the
            ' original path does not count as a change.
            m_TrialRunFolder = Trim(value)
            OnPropertyChanged("TrialRunFolder")
        End Set
    End Property
    Public Property ThemeName() As String
        Get
            Return m_ThemeName
        End Get
        Set(value As String)
            m_ThemeName = value
            OnPropertyChanged("ThemeName")
        End Set
    End Property

    Public ReadOnly Property HasChanges() As Boolean
        Get
            Return (m_ChangedHash.Count <> 0)
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Text naming the settings that failed to save in the last SaveChanges; it is empty when all
    ''' writes succeeded.
    ''' </summary>
    Public Property ChangedValues As String
    ''' <summary>
    ''' Returns True only when every write succeeded. An exception is reported and rethrown rather
    ''' than turned into False.
    ''' </summary>
    Public Function SaveChanges() As Boolean
        Const RoutineName As String = "GeneralOptions.SaveChanges"
        Dim blRetval As Boolean = False
        Dim intMsgLev As Integer
        Dim strKey As String
        Dim objValue As Object
        Try
            intMsgLev = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

            ChangedValues = ""
            ' Only these two keys are written one by one, with the original value passed along.
            ' The other properties are persisted through the option fields and the theme check
            ' below.
            For Each strKey In m_ChangedHash.Keys
                If strKey = "OneHourDifferentialEqual" Then
                    objValue = m_OriginalHash.Item(strKey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("1HrDifferential", OneHourDifferentialEqual, objValue, "") Then
                        m_OriginalHash.Item(strKey) = OneHourDifferentialEqual
                    Else
                        ChangedValues &= MELRADEX_Msg(1698)
                        m_OneHourDifferentialEqual = CBool(objValue)
                        ' Raised directly rather than through the setter, because
                        ' OnPropertyChanged would modify m_ChangedHash while its keys are being
                        ' enumerated, which throws.
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("OneHourDifferentialEqual"))
                        m_OriginalHash.Item(strKey) = OneHourDifferentialEqual
                    End If


                ElseIf strKey = "TrialRunFolder" Then
                    ' -- make sure backslash at end of path
                    m_TrialRunFolder = cMELRADEX.MELRADEX_BackslashAtEnd(Trim(TrialRunFolder), "\")
                    ' A blank folder comes back as a lone backslash, so it is stored as empty and
                    ' a blank entry stays blank.
                    If TrialRunFolder = "\" Then
                        m_TrialRunFolder = ""
                    End If
                    objValue = m_OriginalHash.Item(strKey)
                    If Globals.cSyncCommon.SyncControlValueSetObj("TrialRunFolder", m_TrialRunFolder, objValue, "") Then
                        m_OriginalHash.Item(strKey) = m_TrialRunFolder
                    Else
                        ChangedValues &= ", Trial Run Output Folder"
                        m_TrialRunFolder = CStr(objValue)
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TrialRunFolder"))
                        m_OriginalHash.Item(strKey) = m_TrialRunFolder

                    End If

                End If
            Next strKey
            ' The remaining tracked values are accepted without a per-key write, and the change
            ' set is cleared so HasChanges becomes False.
            m_OriginalHash.Item("ConfirmDeletes") = m_ConfirmDeletes
            m_OriginalHash.Item("PreviewPrompt") = m_PreviewPrompt
            m_OriginalHash.Item("ThemeName") = m_ThemeName
            m_ChangedHash.Clear()

            ' UNC path support is switched on at every save, whatever the other settings are.
            Globals.cSyncCommon.optUNCPaths = True
            Globals.cSyncCommon.optConfirmDelete = Me.ConfirmDeletes
            Globals.cSyncCommon.optPreviewPrompt = Me.PreviewPrompt
            Globals.cSyncCommon.SyncOptionsSet()

            ' -- now check if theme needs to be changed
            If ((Len(m_ThemeName) > 0 AndAlso m_ThemeName <> WPFTheme.ThemeName) OrElse (Len(m_ThemeName) = 0 AndAlso WPFTheme.IsDefaultTheme = False)) Then
                Globals.g_WPFThemes.SaveThemeChange(m_ThemeName)
                Globals.g_WPFThemes.DisplayAlert(MELRADEX_Msg(5400) & MELRADEX_Msg(5401), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If

            ' Raised after every save, even when nothing changed.
            RaiseEvent GeneralOptionsHasChanges(Me)

            If String.IsNullOrEmpty(ChangedValues) Then
                blRetval = True
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intMsgLev)
        End Try

        Return blRetval
    End Function
    ''' <summary>
    ''' Reads the current value by reflection, so propname must match a public property name
    ''' exactly, then compares it with the snapshot using Equals. A first difference adds the key, a
    ''' return to the original removes it, and another new value updates it. For example, if
    ''' ConfirmDeletes was loaded as True, setting it to False adds the key and HasChanges becomes
    ''' True; setting it back to True removes the key.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propname As String)
        ' -- create a hash entry of the property that changed, along with the new value
        ' -- so we can monitor whether any of the properties value changes have been
        Dim objValue As Object
        objValue = Me.GetType.GetProperty(propname).GetValue(Me, Nothing)
        If Not m_ChangedHash.ContainsKey(propname) Then
            If Not m_OriginalHash.Item(propname).Equals(objValue) Then
                m_ChangedHash.Add(propname, objValue)
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HasChanges"))
                RaiseEvent GeneralOptionsHasChanges(Me)
            End If
        Else
            If m_OriginalHash.Item(propname).Equals(objValue) Then
                ' -- this property has been changed back to its original value, remove from changed hash
                m_ChangedHash.Remove(propname)
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("HasChanges"))
                RaiseEvent GeneralOptionsHasChanges(Me)
            Else
                ' -- new value for a changed property
                m_ChangedHash.Item(propname) = objValue
                RaiseEvent GeneralOptionsHasChanges(Me)
            End If

        End If
        ' The property's own notification is raised last, after the change set and HasChanges are
        ' up to date.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
