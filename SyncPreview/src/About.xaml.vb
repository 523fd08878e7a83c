Imports Microsoft.VisualBasic
Imports System.Windows
Imports MELRADEXWPFLib

Public Class About

	Public Sub DisplayAbout(ByRef ProdName As String, ByRef ProdDesc As String,
							ByRef CopyrightYears As String,
							ByRef Version As String,
							ByRef CustName As String, ByRef OrgId As String,
							ByRef Expiration As String)
		Try
			MainGroup.Header = ProdName
			' Start 1 and count -1 replace every occurrence of the token, and the binary compare
			' makes the match case-sensitive.
			txtVersion.Text = Replace(txtVersion.Text, "%Ver%", Version, 1, -1, CompareMethod.Binary)
			txtDescription.Text = ProdDesc
			txtCopyright.Text = Replace(txtCopyright.Text, "%Years%", CopyrightYears, 1, -1, CompareMethod.Binary)
			txtCustName.Text = CustName
			' An empty org id blanks the whole line instead of leaving the token visible.
			If Len(OrgId) > 0 Then
				txtOrgId.Text = Replace(txtOrgId.Text, "%OrgId%", OrgId, 1, -1, CompareMethod.Binary)
			Else
				txtOrgId.Text = String.Empty
			End If
			txtExpiration.Text = Expiration
			' The license group is hidden only when both the customer name and the expiration are
			' empty.
			If Len(txtCustName.Text) = 0 AndAlso Len(txtExpiration.Text) = 0 Then
				GroupLicense.Visibility = Visibility.Collapsed
			End If

			'url for support
			Dim url As String = "Support@vendor.example"
			' The designer inlines are cleared first so the link text is replaced rather than
			' appended.
			hlSupport.Inlines.Clear()
			hlSupport.Inlines.Add(url)
			If String.IsNullOrEmpty(url) = True Then
				txtSupport.Visibility = Visibility.Collapsed
			End If
			'url for Sales
			url = "Sales@vendor.example"
			hlSales.Inlines.Clear()
			hlSales.Inlines.Add(url)
			If String.IsNullOrEmpty(url) = True Then
				txtSales.Visibility = Visibility.Collapsed
			End If
			'url for website
			url = "www.vendor.example"
			hlWebsite.Inlines.Clear()
			hlWebsite.Inlines.Add(url)
			If String.IsNullOrEmpty(url) = True Then
				txtSales.Visibility = Visibility.Collapsed
			End If

			'phone number
			txtPhone.Text = "+1-555-555-0100"

			' The call blocks until the window closes. If any earlier step throws, the error is
			' reported in the handler below and the window is never shown.
			MyBase.ShowDialog()

		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex, "", "")
			cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
		End Try
	End Sub

	''' <summary>
	''' Handles hyperlink navigation by passing the URI text to Process.Start, which opens it with
	''' the system's default handler.
	''' </summary>
	Private Sub ContactNavigation_Requested(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
		If e.Uri IsNot Nothing Then
			System.Diagnostics.Process.Start(e.Uri.ToString())
		End If
	End Sub
	Sub New(clsspi As DorleTra.MELRADEXCommon)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.DataContext = Me

	End Sub
  Private Sub About_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    g_WPFThemes.SetWindowToTheme(Me)
    WPFScreen.FitOntoScreen(Me)
  End Sub
End Class
