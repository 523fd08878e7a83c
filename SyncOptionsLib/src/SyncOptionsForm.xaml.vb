' A WPF dialog hosts a themed tab control of option pages, and it builds each page's options
' object and control only the first time that tab is selected, keeping the objects in the
' WithEvents fields. Every options object raises a change event, and all of those events run one
' handler that enables Apply and OK while some page has changes and every created page is valid.
' Saving asks each changed page to save itself and collects the ChangedValues text of pages that
' failed. SaveDBTables then writes three data tables in one transaction. The constructor must run
' first, because it sets the cSyncCommon, cSyncDBAccess and cADONet references that saving uses.
Imports Telerik.Windows.Controls
Imports MELRADEXWPFThemeLib
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports MELRADEXDBLib4
Imports System.ComponentModel

'*************************************************************************************************
'* SyncOptionsForm
'*   Sets options for MigratePro.
'*************************************************************************************************
Public Class SyncOptionsForm
  Private Const ModuleName As String = "SyncOptionsForm"

  ''' <summary>
  ''' Each options field stays Nothing until its tab is first selected; HasChanges, IsValid and
  ''' SaveChanges treat a Nothing page as unchanged and valid, so tabs the user never opened are
  ''' never saved or checked.
  ''' </summary>
  Dim WithEvents m_GeneralOptions As GeneralOptions = Nothing

  Dim WithEvents m_LoggingOptions As LoggingOptions = Nothing

  Dim WithEvents m_SchedulerOptions As SchedulerOptions = Nothing

  Dim WithEvents m_PriorityOptions As PriorityOptions = Nothing

  Dim WithEvents m_FtpOptions As FtpOptions = Nothing  ' added 2010/06/24

  Dim WithEvents m_AlertOptions As AlertOptions = Nothing

  ''' <summary>
  ''' "55" is the same topic id the general tab sets when it is selected.
  ''' </summary>
  Dim m_HelpTopicId As String = "55" ' Initialized to General options

  ''' <summary>
  ''' Set when the last SaveDBTables call did not write the tables.
  ''' </summary>
  Private m_DBSaveFailed As Boolean = False

  ''' <summary>
  ''' The theme object is assigned before InitializeComponent and used right after it to style the
  ''' tab control; the database references are then taken from clsSyncCommon.
  ''' </summary>
  Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon, ByVal clsSyncCommon As SyncCommonLib.SyncCommon, ByVal WPFThemeClass As WPFTheme)
    MELRADEXMsgManager4.cMELRADEX = clsMELRADEX
    g_WPFThemes = WPFThemeClass
    InitializeComponent()

    Call g_WPFThemes.SetRadTabTheme(TabControl)

    cSyncCommon = clsSyncCommon
    cSyncDBAccess = cSyncCommon.cSyncDBAccess
    cADONet = cSyncDBAccess.cADONet
  End Sub
  '//end New
  Public ReadOnly Property HasChanges As Boolean
    Get
      ' Returns True at the first created page that reports changes; the page order does not
      ' affect the result.
      Dim tmpBool As Boolean

      tmpBool = False

      If m_GeneralOptions IsNot Nothing AndAlso m_GeneralOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      If m_LoggingOptions IsNot Nothing AndAlso m_LoggingOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      If m_SchedulerOptions IsNot Nothing AndAlso m_SchedulerOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      If m_PriorityOptions IsNot Nothing AndAlso m_PriorityOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      If m_FtpOptions IsNot Nothing AndAlso m_FtpOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      If m_AlertOptions IsNot Nothing AndAlso m_AlertOptions.HasChanges Then
        tmpBool = True
        Return tmpBool
      End If

      Return tmpBool
    End Get
  End Property

  ''' <summary>
  ''' Stops at the first created page whose IsValid is False; a page that was never shown cannot
  ''' make the form invalid.
  ''' </summary>
  Public ReadOnly Property IsValid As Boolean
    Get
      Dim tmpValid As Boolean
      tmpValid = True

      If m_GeneralOptions IsNot Nothing AndAlso m_GeneralOptions.IsValid = False Then
        tmpValid = False
        Return tmpValid
      End If

      ' Call the routine to allow bad data to be corrected
      If m_LoggingOptions IsNot Nothing AndAlso m_LoggingOptions.IsValid = False Then
        tmpValid = False
        Return tmpValid
      End If

      If m_SchedulerOptions IsNot Nothing AndAlso m_SchedulerOptions.IsValid = False Then
        tmpValid = False
        Return tmpValid
      End If

      If m_PriorityOptions IsNot Nothing AndAlso m_PriorityOptions.IsValid = False Then
        tmpValid = False
        Return tmpValid
      End If

      If m_FtpOptions IsNot Nothing AndAlso m_FtpOptions.IsValid = False Then  ' added 2010/06/24
        tmpValid = False
        Return tmpValid
      End If

      If m_AlertOptions IsNot Nothing AndAlso m_AlertOptions.IsValid = False Then
        tmpValid = False
        Return tmpValid
      End If

      Return tmpValid
    End Get
  End Property
  ''' <summary>
  ''' Modal: returns only after the window closes, with DialogResult set by OK, Cancel or the
  ''' closing prompt.
  ''' </summary>
  Public Sub OpenOptions()
    Me.ShowDialog()
  End Sub
  Private Sub cloaded(sender As Object, e As RoutedEventArgs)
    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(5407), e.Source.ToString),Me)
  End Sub

  ''' <summary>
  ''' RemovedItems holds the tab being left. Setting Handled cancels the switch, so a user leaving
  ''' the priorities or logging tab with changes that fail IsValid stays on that tab; for example,
  ''' loggingtab with HasChanges True and IsValid False gives Handled True. Other tabs can always be
  ''' left.
  ''' </summary>
  Private Sub TabControl_PreviewSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControl.PreviewSelectionChanged
    Const RoutineName = ModuleName & ".TabControl_PreviewSelectionChanged"
    Dim RoutineFrame As Integer
    Dim SelectedTab As String

    Try
      RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

      ' An empty RemovedItems, as on the first selection, returns at once; the Finally block still
      ' pops the routine frame.
      If e.RemovedItems.Count = 0 Then Return
      SelectedTab = DirectCast(e.RemovedItems(0), RadTabItem).Uid
      If SelectedTab = "prioritiestab" AndAlso m_PriorityOptions IsNot Nothing AndAlso m_PriorityOptions.HasChanges Then
        e.Handled = m_PriorityOptions.IsValid = False
      ElseIf SelectedTab = "loggingtab" AndAlso m_LoggingOptions IsNot Nothing AndAlso m_LoggingOptions.HasChanges Then
        e.Handled = m_LoggingOptions.IsValid = False
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, msgboxstyle:= MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
    End Try
  End Sub

  Public Sub TabControl_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles TabControl.SelectionChanged
    Dim SelectedTab As RadTabItem

    ' Assumes AddedItems holds at least one tab.
    SelectedTab = DirectCast(DirectCast(e, RadSelectionChangedEventArgs).AddedItems(0), RadTabItem)
    ' A tab's page object and control are built only the first time it is shown. The help
    ' topic is updated on every selection.
    If SelectedTab.Content Is Nothing Then
      If SelectedTab.Uid = "generaltab" Then
        If m_GeneralOptions Is Nothing Then
          ' The general and alert pages get the form itself and pass their options object to their
          ' controls; the other controls are built without arguments and reach their options only
          ' through the tab's DataContext.
          m_GeneralOptions = New GeneralOptions(Me)
          SelectedTab.DataContext = m_GeneralOptions
        End If
        SelectedTab.Content = New GeneralOptionsControl(m_GeneralOptions)
      ElseIf SelectedTab.Uid = "loggingtab" Then
        If m_LoggingOptions Is Nothing Then
          m_LoggingOptions = New LoggingOptions
          SelectedTab.DataContext = m_LoggingOptions
        End If
        SelectedTab.Content = New LoggingOptionsControl()

      ElseIf SelectedTab.Uid = "schedulertab" Then
        If m_SchedulerOptions Is Nothing Then
          m_SchedulerOptions = New SchedulerOptions()
          SelectedTab.DataContext = m_SchedulerOptions
        End If
        SelectedTab.Content = New SchedulerOptionsControl()

      ElseIf SelectedTab.Uid = "prioritiestab" Then
        If m_PriorityOptions Is Nothing Then
          m_PriorityOptions = New PriorityOptions()
          SelectedTab.DataContext = m_PriorityOptions
        End If
        Dim priorityOptionsControl = New PriorityOptionsControl
        ' The priorities combo box is bound straight to the options object's definition list.
        priorityOptionsControl.rcbPriorities.ItemsSource = m_PriorityOptions.PriorityDefintions
        SelectedTab.Content = priorityOptionsControl

      ElseIf SelectedTab.Uid = "ftptab" Then   ' added 2010/06/24
        If m_FtpOptions Is Nothing Then
          m_FtpOptions = New FtpOptions()
          SelectedTab.DataContext = m_FtpOptions
        End If
        SelectedTab.Content = New FtpOptionsControl()

      ElseIf SelectedTab.Uid = "alertstab" Then
        If m_AlertOptions Is Nothing Then
          m_AlertOptions = New AlertOptions(Me)
          SelectedTab.DataContext = m_AlertOptions
        End If
        SelectedTab.Content = New AlertOptionsControl(m_AlertOptions)
      End If
    End If
    ' Runs on every selection, including repeats. A Uid not listed keeps the previous topic id,
    ' which Help_Click passes on unchanged.
    Select Case SelectedTab.Uid
      Case "generaltab" : m_HelpTopicId = "55"
      Case "loggingtab" : m_HelpTopicId = "56"
      Case "schedulertab" : m_HelpTopicId = "58"
      Case "prioritiestab" : m_HelpTopicId = "57"
      Case "ftptab" : m_HelpTopicId = "54"
      Case "alertstab" : m_HelpTopicId = "53"
    End Select
  End Sub

  Private Sub SyncOptionsForm_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    Const RoutineName As String = ModuleName & ".SyncOptionsForm_Closed"
    Dim RoutineFrame As Integer

    Try
      RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

      ' Only the FTP options object is disposed here; setting the field to Nothing also detaches
      ' its WithEvents handler.
      If m_FtpOptions IsNot Nothing Then
        m_ftpoptions.Dispose()
        m_ftpoptions = Nothing
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, msgboxstyle:= MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
    End Try

  End Sub

  ''' <summary>
  ''' The prompt appears only when some page has changes and optConfirmCancel is set. Yes saves and
  ''' keeps the window open if the save fails; No lets it close and drops the changes; Cancel keeps
  ''' it open. With optConfirmCancel off, the window closes without asking and unsaved changes are
  ''' lost.
  ''' </summary>
  Private Sub SyncOptionsForm_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    If HasChanges Then
      If cSyncCommon.optConfirmCancel Then
        Dim response  = cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(807) & MELRADEX_Msg(808), MsgBoxStyle.YesNoCancel,,MsgBoxResult.Cancel)
        If response = MsgBoxResult.Yes Then
          If SaveChanges() = False Then
            e.Cancel = true
          Else
            DialogResult = True
          End If
        ElseIf response = MsgBoxResult.Cancel Then
          e.Cancel = true
        End if
      End If
    End If
  End Sub
  Private Sub SyncOptionsForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' The theme is applied first, so each tab header can copy the tab control's resulting
    ' foreground.
    g_WPFThemes.SetControlToTheme(Me,,,TabControl.BorderBrush)
    generaltab.Foreground = TabControl.Foreground
    loggingtab.Foreground = TabControl.Foreground
    alertstab.Foreground  = TabControl.Foreground
    schedulertab.Foreground = TabControl.Foreground
    prioritiestab.Foreground = TabControl.Foreground
    ftptab.Foreground = TabControl.Foreground

    ' The window icon is chosen by product id and loaded as a pack resource from this assembly.
    If cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MigratePro Then
      Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncOptionsLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
    Else
      Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncOptionsLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
    End If
    ' Binds the window's own elements to this form's properties.
    Me.DataContext  = Me
  End Sub
  ''' <summary>
  ''' One handler serves all six page change events. OK always follows Apply, so both are disabled
  ''' when nothing changed or when a changed page fails IsValid.
  ''' </summary>
  Private Sub m_GeneralOptions_GeneralOptionsHasChanges(sender As Object) Handles m_GeneralOptions.GeneralOptionsHasChanges,
                                                                                    m_ftpoptions.FtpOptionsHasChanges,
                                                                                    m_SchedulerOptions.SchedulerHasChanges,
                                                                                    m_LoggingOptions.LoggingHasChanges,
                                                                                    m_PriorityOptions.PrioritiesHasChanges,
                                                                                    m_AlertOptions.AlertOptionsHasChanges
    cmdApply.isEnabled = HasChanges AndAlso isValid
    cmdOK.isEnabled = cmdApply.IsEnabled
  End Sub

  Private Sub Apply_Click(sender As Object, e As RoutedEventArgs)
    Const RoutineName As String = ModuleName & ".Apply_Click"
    Dim RoutineFrame As Integer

    Try
      RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

      ' The result is ignored here. The buttons are recomputed afterward, so they turn off once
      ' every page reports no changes.
      SaveChanges()
      cmdApply.isEnabled = HasChanges AndAlso isValid
      cmdOK.isEnabled = cmdApply.IsEnabled

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, msgboxstyle:= MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
    End Try

  End Sub
  Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
    ' Setting DialogResult closes the dialog, which raises Closing, where unsaved changes may
    ' still prompt.
    DialogResult = False
  End Sub

  ''' <summary>
  ''' Each created page with changes saves in turn: general, logging, scheduler, alerts, priorities,
  ''' FTP. The ChangedValues text of every page whose save failed is appended to one string. The
  ''' data tables are saved even when pages failed. Returns True only when no page failed and the
  ''' table save did not set m_DBSaveFailed; an exception leaves it False.
  ''' </summary>
  Public Function SaveChanges() As Boolean
    Const RoutineName As String = ModuleName & ".SaveChanges"
    Dim ChangedValues As String
    Dim RoutineFrame As Integer

    ChangedValues = ""
    ' Assigning the function name sets the return value; it stays False unless the no-failure
    ' branch is reached.
    SaveChanges = False

    Try
      RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

      If m_GeneralOptions IsNot Nothing AndAlso m_GeneralOptions.HasChanges Then
        If m_GeneralOptions.SaveChanges() = False Then
          ChangedValues = m_GeneralOptions.ChangedValues
        End If
      End If

      If m_LoggingOptions IsNot Nothing AndAlso m_LoggingOptions.HasChanges Then
        If m_LoggingOptions.SaveChanges() = False Then
          If String.IsNullOrEmpty(ChangedValues) Then
            ChangedValues = m_LoggingOptions.ChangedValues
          Else
            ChangedValues = ChangedValues & m_LoggingOptions.ChangedValues
          End If
        End If
      End If

      If m_SchedulerOptions IsNot Nothing AndAlso m_SchedulerOptions.HasChanges Then
        If m_SchedulerOptions.SaveChanges() = False Then
          If String.IsNullOrEmpty(ChangedValues) Then
            ChangedValues = m_SchedulerOptions.ChangedValues
          Else
            ChangedValues = ChangedValues & m_SchedulerOptions.ChangedValues
          End If
        End If
      End If

      If m_alertoptions IsNot Nothing AndAlso m_alertoptions.HasChanges Then
        If m_alertoptions.SaveChanges = False Then
          If String.IsNullOrEmpty(ChangedValues) Then
            ChangedValues = m_alertoptions.ChangedValues
          Else
            ChangedValues = ChangedValues & m_alertoptions.ChangedValues
          End If
        End If
      End If

      If m_PriorityOptions IsNot Nothing AndAlso m_PriorityOptions.HasChanges Then
        If m_PriorityOptions.SaveChanges() = False Then
          If String.IsNullOrEmpty(ChangedValues) Then
            ChangedValues = m_PriorityOptions.ChangedValues
          Else
            ChangedValues = ChangedValues & m_PriorityOptions.ChangedValues
          End If
        End If
      End If
      
      If m_ftpoptions IsNot Nothing AndAlso m_ftpoptions.HasChanges Then
        If m_ftpoptions.SaveChanges = False Then
          If String.IsNullOrEmpty(ChangedValues) Then
            ChangedValues = m_ftpoptions.ChangedValues
          Else
            ChangedValues = ChangedValues & m_ftpoptions.ChangedValues
          End If
        End If
      End If

      ' Runs whatever the page results were, so changes that the successful pages made to the
      ' shared tables still reach the database.
      SaveDBTables()

      If Len(ChangedValues) > 0 Then
        ' Mid starts at the third character, dropping the first two characters of the combined
        ' text; a 10-character string shows characters 3 through 10.
        g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(5408), Mid(ChangedValues,3)) & MELRADEX_Msg(1151),Me)
      Else
        SaveChanges = Not m_DBSaveFailed
      End If

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, msgboxstyle:= MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
    End Try

  End Function


  ''' <summary>
  ''' Clears m_DBSaveFailed, then, only when the dataset holds changes, opens the database, updates
  ''' priority definitions, FTP profiles and the control table inside one transaction, and commits.
  ''' A concurrency conflict is logged, the conflicting row's changes are rejected, the user is
  ''' warned, and the transaction is committed and closed without setting m_DBSaveFailed. Any other
  ''' exception sets the flag, collects row errors, rolls back and reports.
  ''' </summary>
  Public Sub SaveDBTables()
    Const RoutineName As String = ModuleName & ".SaveDBTables"
    Dim DetailTable As DataTable
    Dim RowError() As DataRow
    Dim i As Integer
    Dim ErrorString As System.Text.StringBuilder
    Dim RoutineFrame As Integer

    Try
      RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

      m_DBSaveFailed = False

      If cSyncDBAccess.Tables.HasErrors Then
      End If

      If cSyncDBAccess.Tables.HasChanges() Then
        ' ThrowOnError makes a failed open go to the general handler, so it counts as a failed
        ' save.
        cADONet.OpenDatabase(,, ThrowOnError:=True)

        cADONet.BeginTransaction()

        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FtpProfiles)
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MELRADEX_Control)

        cADONet.CommitTransaction()
        cADONet.CloseDB()
      End If

    Catch DBConcurrencyException As DBConcurrencyException
      cMELRADEX.cMELRADEXLog.InsertMsg(DBConcurrencyException.ToString(), True, True)

      DBConcurrencyException.Row.RejectChanges()

      MsgBox(MELRADEX_Msg(2845) & MELRADEX_Msg(2846)) ' (2845) = WARNING: Concurrency issue detected.| (2846) = The change can not be saved.
      cADONet.CommitTransaction()
      cADONet.CloseDB()

    Catch ex as Exception
      m_DBSaveFailed = True
      ErrorString = New System.Text.StringBuilder()

      If cSyncDBAccess.Tables.HasErrors Then
        ' Gathers row error text from every table that has errors, to show with the exception.
        For Each DetailTable In cSyncDBAccess.Tables.Tables
          If DetailTable.HasErrors Then
            RowError = DetailTable.GetErrors()
            For i = 0 To RowError.GetLength(0) - 1
              ' Indices 0 to 3 pass, so each table adds at most four messages; a table with 10
              ' error rows adds 4.
              If i > 3 Then Exit For
              ErrorString.Append(RowError(i).RowError)
              ErrorString.Append(vbCrLf)
            Next
          End If
        Next
      End If
      cADONet.RollbackTransaction()
      cADONet.CloseDB()
      MELRADEX_AssertNotify(ex, ErrorString.ToString,,msgboxstyle:= MsgBoxStyle.Critical)
    End Try

    ' Placed after the Try block and not in a Finally; it runs after either handler because
    ' neither rethrows.
    cMELRADEX.MELRADEX_RoutinePop(routineFrame)
  End Sub

  Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
    ' DialogResult is set only after a successful save, which closes the window; a failed save
    ' leaves the dialog open.
    If SaveChanges = True Then
      DialogResult = True
    End If
  End Sub

  Private Sub Help_Click(sender As Object, e As RoutedEventArgs)
    Try
      ' Opens the help topic of the last selected tab, or the general topic if no tab change has
      ' happened yet.
      Forms.Help.ShowHelp(Nothing, cSyncCommon.HelpNamespace , Forms.HelpNavigator.TopicId, m_HelpTopicId)
    Catch ex As Exception
      MELRADEX_AssertNotify(ex,,, msgboxstyle:= MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub SyncOptionsForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    ' Runs on every resize to keep the window within the screen.
    WPFScreen.FitOntoScreen(Me,e)
  End Sub
End Class
