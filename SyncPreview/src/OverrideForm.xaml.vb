' Runs a modal WPF dialog where the user picks a source root path and the destination roots that
' an override action applies to, for one relation's root paths. The caller calls Initialize with
' the relation and action, then WaitForUser to show the dialog. The OK handler writes the choices
' to cSyncPreview.OverrideSourcePathIndex and OverrideDestRootIndexes, and Cancel resets them. The
' source and destination lists are built from the same filtered, RootNumber-sorted view of
' RootPaths, so a RootPathIndex of k names the same row in both. Destination entry 0 is a
' synthetic all-destinations item, and the checkbox handler keeps it exclusive of the others.
Option Explicit On
Option Infer Off


Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports MELRADEXMsgManager4
Imports GlobalsPreview
Imports SyncDBLib.DBTables
Imports MELRADEXWPFLib.WPFScreen


''' <summary>
''' Each text property setter raises PropertyChanged, so anything bound to these texts refreshes
''' when Initialize changes them.
''' </summary>
Public Class OverrideForm : Implements INotifyPropertyChanged


   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
   ''' <summary>
   ''' Source combo items. The list is created only when Initialize runs for Copy, Move, Compare or
   ''' ArchiveVersion, and btnOK_Click uses Nothing here to skip source validation.
   ''' </summary>
   Private m_OverrideSourcePaths As List(Of RootPathItem)
   ''' <summary>
   ''' Destination checklist items. Position 0 is the all-destinations entry added by Initialize,
   ''' and later entries carry RootPathIndex 1, 2, ... in RootNumber order.
   ''' </summary>
   Private m_OverrideDestinationPaths As List(Of RootPathItem)

   Const ModuleName As String = "OverrideForm"

   ''' <summary>
   ''' The name passed must match the property name exactly, or bound targets will not refresh.
   ''' </summary>
   Private Sub FormPropertyChanged(ByVal propName As String)

      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

   End Sub

   Private m_OverrideAction As OverrideMethods
   Private m_FormTitle As String = ""
   Private m_UserDirections As String = ""
   Private m_SourceListBoxLabel As String = ""
   Private m_DestListBoxLabel As String = ""

   Property FormTitle As String
      Get
         Return m_FormTitle
      End Get
      Set(ByVal value As String)
         m_FormTitle = value
         FormPropertyChanged("FormTitle")
      End Set
   End Property

   Property UserDirections As String
      Get
         Return m_UserDirections
      End Get
      Set(ByVal value As String)
         m_UserDirections = value
         FormPropertyChanged("UserDirections")
      End Set
   End Property

   Property SourceListBoxLabel As String
      Get
         Return m_SourceListBoxLabel
      End Get
      Set(ByVal value As String)
         m_SourceListBoxLabel = value
         FormPropertyChanged("SourceListBoxLabel")
      End Set
   End Property

   Property DestListBoxLabel As String
      Get
         Return m_DestListBoxLabel
      End Get
      Set(ByVal value As String)
         m_DestListBoxLabel = value
         FormPropertyChanged("DestListBoxLabel")
      End Set
   End Property

   Private Sub DestCheckBox_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
      Const ProcName As String = "DestCheckBox_Checked"
      Dim routineId As Integer
      Dim index As Integer

      Try
         ' Each routine pushes its name on entry and pops it in Finally, so pushes and pops stay
         ' paired even when an exception is caught.
         routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName, -2)

         ' A checkbox whose Tag converts to 0 is the all-destinations entry. Checking it unchecks
         ' every other entry (the loop starts at 1), while checking any other entry unchecks entry
         ' 0, so both choices never stay checked together.
         If CInt(TryCast(e.OriginalSource, CheckBox).Tag) = 0 Then
            For index = 1 To m_OverrideDestinationPaths.Count - 1
               m_OverrideDestinationPaths(index).CheckedState = False
            Next index
         Else
            m_OverrideDestinationPaths(0).CheckedState = False
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cMELRADEX.MELRADEX_RoutinePop(routineId)
      End Try


   End Sub

   Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
      Const ProcName As String = "btnCancel_Click"
      Dim routineId As Integer

      Try
         routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName, -2)

         ' The outputs are cleared so a caller reading cSyncPreview after a cancel sees no source
         ' (-1) and no destinations. Setting DialogResult to False closes the dialog.
         cSyncPreview.cStatusBarMsg.StatusMsg = MELRADEX_Msg(356)
         cSyncPreview.OverrideSourcePathIndex = -1
         cSyncPreview.OverrideDestRootIndexes.Clear()
         Me.DialogResult = False

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cMELRADEX.MELRADEX_RoutinePop(routineId)
      End Try
   End Sub

   Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
      Const ProcName As String = "btnOK_Click"
      Dim routineId As Integer
      Dim index As Integer
      Dim destRootSelected As Boolean = False
      Try
         routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName, -2)

         ' Resetting first means that Delete and Skip, which have no source list, report -1, and
         ' the all-destinations filter below then excludes nothing.
         cSyncPreview.OverrideSourcePathIndex = -1

         If m_OverrideSourcePaths IsNot Nothing Then

            ' When a source list exists a choice is required. Returning without setting
            ' DialogResult leaves the dialog open after the alert.
            If comboSourcePath.SelectedIndex = -1 Then
               g_WPFThemes.DisplayAlert(MELRADEX_Msg(1834), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
               Return
            Else
               cSyncPreview.OverrideSourcePathIndex = CType(comboSourcePath.SelectedItem, RootPathItem).RootPathIndex
            End If
         End If

         cSyncPreview.OverrideDestRootIndexes.Clear()

         ' In the all-destinations case every real root except the chosen source is taken, and
         ' RootNumber > 0 drops the synthetic entry (RootNumber -1). Example: roots with indexes
         ' 1, 2 and 3 and source 2 give OverrideDestRootIndexes {1, 3}.
         If m_OverrideDestinationPaths(0).CheckedState Then
            'All destinations was selected - set all to true
            For index = 0 To m_OverrideDestinationPaths.Count - 1
               If m_OverrideDestinationPaths(index).RootNumber > 0 Then
                  If m_OverrideDestinationPaths(index).RootPathIndex <> cSyncPreview.OverrideSourcePathIndex Then
                     cSyncPreview.OverrideDestRootIndexes.Add(m_OverrideDestinationPaths(index).RootPathIndex)
                     destRootSelected = True
                  End If
               End If
            Next index
         Else
            'Load all checked state destinations to the list
            For index = 0 To m_OverrideDestinationPaths.Count - 1
               ' Only checked entries are added. Entry 0 is unchecked on this branch, so it
               ' contributes nothing.
               If m_OverrideDestinationPaths(index).CheckedState Then
                  cSyncPreview.OverrideDestRootIndexes.Add(m_OverrideDestinationPaths(index).RootPathIndex)
                  destRootSelected = True
               End If
            Next index
         End If

         ' With no destination, for example all selected while the only root is the source, an
         ' alert is shown and the dialog stays open.
         If Not destRootSelected Then
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(1835), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Return
         End If

         ' Setting DialogResult to True closes the modal dialog and makes ShowDialog in
         ' WaitForUser return True.
         Me.DialogResult = True

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cMELRADEX.MELRADEX_RoutinePop(routineId)
      End Try
   End Sub

   ''' <summary>
   ''' Sets the texts and visible controls for the action, then fills both lists from the RootPaths
   ''' rows of RelationId. Returns True on success, or False if any step throws, in which case the
   ''' error is reported with no owner window.
   ''' </summary>
   Friend Function Initialize(ByVal FileId As Integer, ByVal RelationId As Integer, ByVal Action As GlobalsPreview.OverrideMethods) As Boolean
      Const ProcName As String = "Initialize"
      Dim routineId As Integer
      Dim success As Boolean = False
      Dim loadSourceRootPathsCombo As Boolean = False
      Dim rootPathIndex As Integer
      Dim RootPathRow As RootPathsRow
      Dim RootRowView As DataView
      Dim AgentRow As ServersRow
      Dim newItem As RootPathItem
      Dim destPath As String
      Dim selectedSourceIndex As Integer

      Try
         routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName, -2)

         m_OverrideAction = Action
         FormTitle = MELRADEX_Msg(5456)
         SourceListBoxLabel = MELRADEX_Msg(2722)
         DestListBoxLabel = MELRADEX_Msg(5457)
         UserDirections = MELRADEX_Msg(5458)

         ' Copy, Move, Compare and ArchiveVersion show the source picker and may replace the
         ' default title and directions. Delete and Skip hide the picker and use their own
         ' destination label.
         Select Case m_OverrideAction
            Case OverrideMethods.Copy, OverrideMethods.Move, OverrideMethods.Compare, OverrideMethods.ArchiveVersion
               Directions.Visibility = Visibility.Visible
               SourceLabel.Visibility = Visibility.Visible
               comboSourcePath.Visibility = Visibility.Visible
               loadSourceRootPathsCombo = True
               If m_OverrideAction = OverrideMethods.Move Then
                  FormTitle = MELRADEX_Msg(1836)
                  UserDirections = MELRADEX_Msg(1837)
               ElseIf m_OverrideAction = OverrideMethods.ArchiveVersion Then
                  FormTitle = MELRADEX_Msg(3567)
               ElseIf Action = OverrideMethods.Compare Then
                  FormTitle = MELRADEX_Msg(2280)
                  UserDirections = MELRADEX_Msg(2282)
               End If
            Case OverrideMethods.Delete
               FormTitle = MELRADEX_Msg(1838)
               Directions.Visibility = Visibility.Hidden
               SourceLabel.Visibility = Visibility.Hidden
               comboSourcePath.Visibility = Visibility.Hidden
               loadSourceRootPathsCombo = False

               DestListBoxLabel = MELRADEX_Msg(1839)
            Case OverrideMethods.Skip
               FormTitle = MELRADEX_Msg(1840)
               Directions.Visibility = Visibility.Hidden
               SourceLabel.Visibility = Visibility.Hidden
               comboSourcePath.Visibility = Visibility.Hidden
               loadSourceRootPathsCombo = False
               DestListBoxLabel = MELRADEX_Msg(1841)
         End Select

         rootPathIndex = 0
         RootPathRow = Nothing
         RootRowView = Nothing
         AgentRow = Nothing
         newItem = Nothing
         destPath = ""

         RootRowView = New DataView(cSyncDBAccess.Tables.RootPaths)

         'get list of source paths for the RelationId
         RootRowView.RowFilter = "RelationId = '" & RelationId.ToString & "'"
         ' Sorting by RootNumber fixes the order in which both loops below assign RootPathIndex,
         ' which keeps source and destination indexes matched.
         RootRowView.Sort = "RootNumber"

         If loadSourceRootPathsCombo Then
            If m_OverrideSourcePaths Is Nothing Then
               m_OverrideSourcePaths = New List(Of RootPathItem)
            End If

            ' Deselecting before clearing means no stale item stays selected when the list is
            ' refilled by a repeated Initialize.
            comboSourcePath.SelectedIndex = -1
            m_OverrideSourcePaths.Clear()
            comboSourcePath.ItemsSource = m_OverrideSourcePaths
            rootPathIndex = 0
            selectedSourceIndex = -1

            For Each Record As DataRowView In RootRowView
               ' The index counts from 1 for each row in view order, so it equals the row's
               ' position in the sorted view.
               rootPathIndex += 1
               destPath = Nothing
               RootPathRow = Record.Row

               ' A remote root is shown as the server name in brackets before the path, as in
               ' [name]path, and a missing server row gives []path.
               If RootPathRow.AgentId <> 0 Then
                  'add ServerName in brackets at start of path
                  AgentRow = cSyncDBAccess.Tables.Servers.FindByServerId(RootPathRow.AgentId)
                  If AgentRow Is Nothing Then
                     destPath = ""
                  Else
                     destPath = AgentRow.ServerName
                  End If
                  destPath = "[" & destPath & "]" & RootPathRow.RootPath

               Else
                  destPath = RootPathRow.RootPath
               End If

               newItem = New RootPathItem
               newItem.RootPath = destPath
               newItem.CheckedState = False
               newItem.RootNumber = RootPathRow.RootNumber
               newItem.RootPathIndex = rootPathIndex
               m_OverrideSourcePaths.Add(newItem)

            Next

            ' A single source is preselected by its RootPathIndex, which is 1, so the user need
            ' not pick it.
            If m_OverrideSourcePaths.Count = 1 Then
               selectedSourceIndex = m_OverrideSourcePaths(0).RootPathIndex
            End If

            If selectedSourceIndex >= 0 Then
               comboSourcePath.SelectedValue = selectedSourceIndex
            End If
         End If

         If m_OverrideDestinationPaths Is Nothing Then
            m_OverrideDestinationPaths = New List(Of RootPathItem)
         End If

         m_OverrideDestinationPaths.Clear()

         lbDestPaths.ItemsSource = m_OverrideDestinationPaths
         rootPathIndex = 0

         ' Entry 0 is the all-destinations item. RootNumber -1 marks it for btnOK_Click, it starts
         ' checked, and its text depends on whether the action has a source.
         newItem = New RootPathItem
         newItem.RootNumber = -1
         newItem.CheckedState = True
         newItem.RootPathIndex = rootPathIndex
         Select Case m_OverrideAction

            Case OverrideMethods.Copy, OverrideMethods.Move, OverrideMethods.Compare, OverrideMethods.ArchiveVersion
               newItem.RootPath = MELRADEX_Msg(1842)
            Case Else
               newItem.RootPath = MELRADEX_Msg(1843)
         End Select

         m_OverrideDestinationPaths.Add(newItem)

         For Each Record As DataRowView In RootRowView
            destPath = Nothing
            RootPathRow = Record.Row
            ' The index is incremented before the archive check, so a skipped row still uses up
            ' its index. With rows A, B (archive) and C, the ArchiveVersion list holds indexes 1
            ' and 3, matching the source combo.
            rootPathIndex = rootPathIndex + 1

            If (Action = OverrideMethods.ArchiveVersion) Then
               If (RootPathRow.Flags And 512) <> 0 Then
                  'You cant archive to an archive
                  Continue For
               End If
            End If

            If RootPathRow.AgentId <> 0 Then
               'add ServerName in brackets at start of path
               AgentRow = cSyncDBAccess.Tables.Servers.FindByServerId(RootPathRow.AgentId)
               If AgentRow Is Nothing Then
                  destPath = ""
               Else
                  destPath = AgentRow.ServerName
               End If
               destPath = "[" & destPath & "]" & RootPathRow.RootPath

            Else
               destPath = RootPathRow.RootPath
            End If

            newItem = New RootPathItem
            newItem.RootPath = destPath
            newItem.CheckedState = False
            newItem.RootNumber = RootPathRow.RootNumber
            newItem.RootPathIndex = rootPathIndex
            m_OverrideDestinationPaths.Add(newItem)

         Next

         ' success is set only after both lists are built.
         success = True

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
         cMELRADEX.MELRADEX_RoutinePop(routineId)
      End Try

      Return success
   End Function

   ''' <summary>
   ''' Shows the dialog modally and returns True only when ShowDialog gives True, which only
   ''' btnOK_Click sets after a valid choice. Cancel, closing the window or an exception all return
   ''' False.
   ''' </summary>
   Friend Function WaitForUser() As Boolean
      Const ProcName As String = "WaitForUser"
      Dim routineId As Integer
      Dim cancelled As Boolean = False

      Try
         routineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & ProcName, -2)

         ' The window is made visible before ShowDialog blocks until DialogResult is set or the
         ' window closes.
         Visibility = Visibility.Visible

         If ShowDialog() <> True Then

         Else
            cancelled = True
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cMELRADEX.MELRADEX_RoutinePop(routineId)
      End Try

      Return cancelled
   End Function

   Private Sub OverrideForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      Const ProcName As String = "OverrideForm_Loaded"

      ' The theme is applied on Loaded, once the XAML controls such as panelPage exist.
      g_WPFThemes.SetWindowToTheme(Me)
      g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)

   End Sub

   Private Sub OverrideForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
      Const ProcName As String = "OverrideForm_SizeChanged"

      ' Each resize is passed to FitOntoScreen together with its event args.
      FitOntoScreen(Me, e)

   End Sub
End Class
