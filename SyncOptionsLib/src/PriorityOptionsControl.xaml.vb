' Fills a thread-priority picker with five fixed levels and edits a list of priority definitions
' taken from the control's DataContext. On first load it builds the level list, selects the
' default definition when the DataContext is a PriorityOptions, binds the details panel to that
' selection and applies the theme. The definitions combo box feeds the details panel, and its
' items are DataRowView rows that the check box, remove and add handlers read, delete or create.
' The numeric box rnupDefaultPriorityId holds the default PriorityId, and unchecking the default
' row sets it to 0.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports SyncDBLib.DBTables


Imports DorleTra
Imports MELRADEXDBLib4


Public Class PriorityOptionsControl

	Const ModuleName As String = "PriorityOptionsControl"

	''' <summary>
	''' Guard that stops repeated Loaded events from appending the five levels again.
	''' </summary>
	Dim m_ControlLoaded As Boolean = False
	''' <summary>
	''' Combo box item that pairs a label with a System.Threading.ThreadPriority value stored as its
	''' integer.
	''' </summary>
	Public Class PriorityItem
        Public Property DisplayName As String
		Public Property ThreadPriority As Integer
	End Class
	''' <summary>
	''' Built once in the Loaded handler and used as the ItemsSource of rcbThreadPriority.
	''' </summary>
	Protected m_PriorityCollection As New ObservableCollection(Of PriorityItem)()
	Private Sub PriorityOptionsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
		If (m_ControlLoaded = False) Then

			' Levels are added from highest to lowest, so the picker lists them in that order, and
			' each label comes from MELRADEX_Msg.
			Dim li As New PriorityItem
			li.ThreadPriority = System.Threading.ThreadPriority.Highest
            li.DisplayName = MELRADEX_Msg(1649)
			m_PriorityCollection.Add(li)

			li = New PriorityItem
			li.ThreadPriority = System.Threading.ThreadPriority.AboveNormal
            li.DisplayName = MELRADEX_Msg(5402)
			m_PriorityCollection.Add(li)

			li = New PriorityItem
			li.ThreadPriority = System.Threading.ThreadPriority.Normal
            li.DisplayName = MELRADEX_Msg(1651)
			m_PriorityCollection.Add(li)

			li = New PriorityItem
			li.ThreadPriority = System.Threading.ThreadPriority.BelowNormal
            li.DisplayName = MELRADEX_Msg(5403)
			m_PriorityCollection.Add(li)

			li = New PriorityItem
			li.ThreadPriority = System.Threading.ThreadPriority.Lowest
            li.DisplayName = MELRADEX_Msg(1653)
			m_PriorityCollection.Add(li)

			rcbThreadPriority.ItemsSource = m_PriorityCollection

			Dim optionsBinding As Object = DataContext
			' If we are part of the options dialog then get the default priority id
			If (TypeOf (optionsBinding) Is PriorityOptions) Then
				Dim filterOptions As PriorityOptions = CType(optionsBinding, PriorityOptions)

				' Selects the definition whose value matches the default id. If none matches,
				' SelectedItem stays Nothing and the details panel is cleared below.
				rcbPriorities.SelectedValue = filterOptions.DefaultPriorityId
			End If


			If rcbPriorities.SelectedItem Is Nothing Then
				PriorityDetails.DataContext = Nothing
			Else
				' Force the group panel to be refreshed with the current
				PriorityDetails.DataContext = Nothing
				' Clearing first makes this assignment a real change even when the same item was
				' already the context.
				PriorityDetails.DataContext = rcbPriorities.SelectedItem
			End If
            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Nothing, True)
            g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(panelDetails, Nothing, Nothing, Nothing, True, True, False)

			m_ControlLoaded = True
		End If

	End Sub


	Private Sub Priorities_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		' When the selection is cleared this passes Nothing, which empties the details panel.
		PriorityDetails.DataContext = rcbPriorities.SelectedItem
	End Sub

	''' <summary>
	''' Keeps rnupDefaultPriorityId in step with a definition's check box. Checking makes that row's
	''' PriorityId the default, while unchecking resets it to 0 only if that row was the default, so
	''' unchecking another row leaves the default alone.
	''' </summary>
	Private Sub DefaultPriority_CheckStateChanged(sender As Object, e As RoutedEventArgs)
		Try
			Dim cb As CheckBox = CType(sender, CheckBox)
			If cb.DataContext Is Nothing Then
				Return
			End If

			Dim theRow As DataRowView = CType(cb.DataContext, DataRowView)

			If cb.IsChecked Then
				' Comparing first avoids writing the same value back into the box.
				If Not CInt(theRow("PriorityId")) = CInt(rnupDefaultPriorityId.Value) Then
					rnupDefaultPriorityId.Value = CType(theRow("PriorityId"), Double)
				End If

			Else
				If CInt(theRow("PriorityId")) = CInt(rnupDefaultPriorityId.Value) Then
					rnupDefaultPriorityId.Value = 0
				End If
			End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try

	End Sub

	''' <summary>
	''' Does nothing without a selection; otherwise it deletes the selected definition row through
	''' its DataRowView and reports errors as critical.
	''' </summary>
	Private Sub RemoveDefinition_Click(sender As Object, e As RoutedEventArgs)
		Try
			If rcbPriorities.SelectedItem Is Nothing Then
				Return
			Else
				Dim rv As DataRowView = CType(rcbPriorities.SelectedItem, DataRowView)
				rv.Delete()

			End If
		Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Acts only when the DataContext is a PriorityOptions, and then selects the new row from
	''' CreateDefaultPriortyDef by its PriorityId. Errors here go to DebugNotify rather than the
	''' critical notice the other handlers use.
	''' </summary>
	Private Sub AddDefinition_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim optionsBinding As Object = DataContext
			If (TypeOf (optionsBinding) Is PriorityOptions) Then
				Dim prioritiyOptions As PriorityOptions = CType(optionsBinding, PriorityOptions)

				Dim prioritiyDefinition As PriorityDefinitionsRow = prioritiyOptions.CreateDefaultPriortyDef()
				rcbPriorities.SelectedValue = prioritiyDefinition.PriorityId

			End If
		Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
		End Try
	End Sub

End Class
