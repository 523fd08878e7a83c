' Edits FTP profile rows on a WPF options page. A profiles combo box supplies DataRowView items,
' and the selected row becomes the DataContext of the details panel. On first load, four
' ObservableCollections are filled from enums and message strings and set as item sources for the
' connection, security, cipher-suite and proxy combo boxes. The TlsProtocols and Flags bit masks
' are split into check boxes when a profile is selected and rebuilt bit by bit as the boxes
' change, and the proxy password is decrypted into the PasswordBox and encrypted back on change.
' The type selection handlers show or enable dependent controls and, on a modified row whose
' stored type equals the selection, copy related columns back from the row's Original version.
Imports ZendaTec.MELRADEXFtpProperties
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports MELRADEXLicenseLib4

''' <summary>
''' FtpOptionsControl (User Control) 
''' </summary>
''' <remarks></remarks>
Public Class FtpOptionsControl
    Inherits UserControl
    ''' <summary>
    ''' Guards the Loaded handler, since WPF raises Loaded each time the control enters a visual
    ''' tree again; without this flag the combo box collections would be filled a second time with
    ''' duplicate entries.
    ''' </summary>
    Private m_ControlLoaded As Boolean = False
    ''' <summary>
    ''' Item source of rcbFtpConnectionType, with one entry per ConnectionType member, filled once
    ''' in the Loaded handler.
    ''' </summary>
    Private m_ConnectionTypesCollection As New ObservableCollection(Of FtpConnectionType)
    ''' <summary>
    ''' Item source of rcbSecurityType, holding every Rebex SslMode member except the one whose name
    ''' lowercases to "secure".
    ''' </summary>
    Private m_SecurityTypesCollection As New ObservableCollection(Of FtpSecurityType)
    ''' <summary>
    ''' Item source of rcbAllowedSuites, holding exactly two entries whose TlsCipherSuite names and
    ''' display texts come from message numbers 4204 to 4207.
    ''' </summary>
    Private m_CipherSuitesCollection As New ObservableCollection(Of CipherSuiteItem)
    ''' <summary>
    ''' Item source of rcbProxyType, with one entry per Rebex FtpProxyType member.
    ''' </summary>
    Private m_FtpProxyTypeCollection As New ObservableCollection(Of ProxyTypeItem)

    ''' <summary>
    ''' Combo box item that pairs an enum member's underlying integer (Type) with its member name
    ''' (TypeName); the three item classes below have the same shape.
    ''' </summary>
    Public Class FtpConnectionType
        Public Property Type As Integer
        Public Property TypeName As String
    End Class

    ''' <summary>
    ''' Type is the value that SecurityType_SelectionChanged compares with 0 and with the row's
    ''' FtpSecurity column.
    ''' </summary>
    Public Class FtpSecurityType
        Public Property Type As Integer
        Public Property TypeName As String
    End Class

    ''' <summary>
    ''' Unlike the other item classes, TypeName here is a display text looked up by message number
    ''' rather than the enum member name.
    ''' </summary>
    Public Class CipherSuiteItem
        Public Property Type As Integer
        Public Property TypeName As String
    End Class

    ''' <summary>
    ''' Type is compared with FtpProxyType.None and with the row's ProxyType column in
    ''' ProxyType_SelectionChanged.
    ''' </summary>
    Public Class ProxyTypeItem
        Public Property Type As Integer
        Public Property TypeName As String
    End Class

    ''' <summary>
    ''' InitializeComponent builds the XAML-defined controls that every handler below reads, so it
    ''' must run before Loaded fires.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Process for the FtpOptionsLibrary.
    ''' (For initial process.)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FtpOptionsControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_ControlLoaded Then
            '--********************************************************
            '-- Initialize FTP connection type
            '--
            For Each type As String In [Enum].GetNames(GetType(ConnectionType))
                ' Enum.GetNames followed by Enum.Parse on each name yields that member's value,
                ' and CInt stores it as the integer the selection handlers later compare with row
                ' columns and enum members.
                Dim FtpType As New FtpConnectionType
                FtpType.TypeName = type
                FtpType.Type = CInt([Enum].Parse(GetType(ConnectionType), type))
                m_ConnectionTypesCollection.Add(FtpType)
            Next
            '--********************************************************
            '-- Initialize Security Type 
            '--
            For Each type As String In [Enum].GetNames(GetType(Rebex.Net.SslMode))
                ' ToLower makes the skip match regardless of case, so only the member spelled
                ' "Secure" is excluded and every other SslMode stays selectable.
                If Not type.ToLower = "secure" Then
                    'Ignore the "Secure" one
                    Dim FtpSecurityType As New FtpSecurityType
                    FtpSecurityType.TypeName = type
                    FtpSecurityType.Type = CInt([Enum].Parse(GetType(Rebex.Net.SslMode), type))
                    m_SecurityTypesCollection.Add(FtpSecurityType)
                End If
            Next
            '--********************************************************
            '-- Allowed Cipher Suites
            '--
            Dim CipherSuiteItem As New CipherSuiteItem
            ' Enum.Parse throws if the message text is not a TlsCipherSuite member name, and this
            ' handler has no Try block, so such an error leaves the Loaded event unhandled here.
            CipherSuiteItem.Type = CInt([Enum].Parse(GetType(Rebex.Net.TlsCipherSuite), MELRADEX_Msg(4204)))
            CipherSuiteItem.TypeName = MELRADEX_Msg(4205)
            m_CipherSuitesCollection.Add(CipherSuiteItem)

            ' A fresh instance is needed for the second entry, because reusing the first object
            ' would add the same reference to the collection twice.
            CipherSuiteItem = New CipherSuiteItem
            CipherSuiteItem.Type = CInt([Enum].Parse(GetType(Rebex.Net.TlsCipherSuite), MELRADEX_Msg(4206)))
            CipherSuiteItem.TypeName = MELRADEX_Msg(4207)
            m_CipherSuitesCollection.Add(CipherSuiteItem)

            '--********************************************************
            '-- Proxy Type
            '--
            For Each type As String In [Enum].GetNames(GetType(Rebex.Net.FtpProxyType))
                Dim ProxyType As New ProxyTypeItem
                ProxyType.TypeName = type
                ProxyType.Type = CInt([Enum].Parse(GetType(Rebex.Net.FtpProxyType), type))
                m_FtpProxyTypeCollection.Add(ProxyType)
            Next
            '--********************************************************
            '-- Initialize the item source for ComboBoxes
            '--
            rcbAllowedSuites.ItemsSource = m_CipherSuitesCollection
            rcbFtpConnectionType.ItemsSource = m_ConnectionTypesCollection
            rcbSecurityType.ItemsSource = m_SecurityTypesCollection
            rcbProxyType.ItemsSource = m_FtpProxyTypeCollection

            ' DisplayFTPProfile only applies SFTP or FTP visibility when a connection type is
            ' selected; otherwise the details panel is unbound so no profile fields show.
            If rcbFtpConnectionType.SelectedItem IsNot Nothing Then
                DisplayFTPProfile()
            Else
                'The detail should be empty until user selected one item in FTP profiles
                FtpProfileDetails.DataContext = Nothing
            End If

            ' Theming runs inside the load guard, so the control and its three panels are themed
            ' once per control lifetime.
            g_WPFThemes.SetControlToTheme(Me)
            g_WPFThemes.SetPanelToTheme(panelPage)
            g_WPFThemes.SetPanelToTheme(panelFTPProfile)
            g_WPFThemes.SetPanelToTheme(panelProxy)
            m_ControlLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Trigger event for clicking the Remove FTP Profile Button.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RemoveDefinition_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            'Remove profile from DB
            If rcbFtpProfiles.SelectedItem Is Nothing Then Exit Sub
            ' DirectCast assumes the profile list items are DataRowView objects, as they are when
            ' ItemsSource is a DataView, which AddDefinition_Click also assumes.
            Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
            ' DataRowView.Delete removes a row in the Added state outright and marks any other row
            ' Deleted; a Deleted row stays in the table until its changes are accepted.
            drv.Delete()
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Process when clicking "Add Profile Button" 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AddDefinition_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        'Add a new profile and add to collection
        Dim dt As DataTable = DirectCast(rcbFtpProfiles.ItemsSource, DataView).Table
        ' NewRow builds a Detached row from the table schema with column defaults, including any
        ' auto-increment value, and its FtpProfileID then becomes the combo box's SelectedValue,
        ' matched through the combo box's value path.
        Dim newdr As DataRow = dt.NewRow
        rcbFtpProfiles.SelectedValue = newdr("FtpProfileID")
    End Sub

    ''' <summary>
    ''' Trigger event for FTP Profile Selection Changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FtpProfiles_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' The details panel is rebound first, even to Nothing, so clearing the profile
            ' selection also empties the details before the early exit.
            FtpProfileDetails.DataContext = rcbFtpProfiles.SelectedItem
            If rcbFtpProfiles.SelectedItem Is Nothing Then Exit Sub
            '--********************************************************
            '-- Initialize the Security Options (Checkboxes)
            '--
            Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
            ' TlsProtocols is a TlsVersion bit mask, and each box is checked when its bit is set:
            ' a mask of Tls10 Or Ssl30 checks both boxes, while a mask holding only other versions
            ' leaves both cleared.
            ckTLS10.IsChecked = (CInt(drv("TlsProtocols")) And Rebex.Net.TlsVersion.Tls10) = Rebex.Net.TlsVersion.Tls10
            ckSSL30.IsChecked = (CInt(drv("TlsProtocols")) And Rebex.Net.TlsVersion.Ssl30) = Rebex.Net.TlsVersion.Ssl30

            '--********************************************************
            '-- Flags (currently, only ignore certificate errors)
            '--
            ckIgnoreCertErrors.IsChecked = (CInt(drv("Flags")) And MELRADEXFtpFlags.IgnoreCertificateErrors) = MELRADEXFtpFlags.IgnoreCertificateErrors

            '--********************************************************
            '-- Proxy Password
            '--
            txtProxyPassword.Password = MELRADEXCrypto.Symmetric.TranslateFrom(CType(drv("ProxyPassword"), String), 2)

        Catch ex As Exception
            ' Failures are reported through MELRADEX_AssertNotify as critical instead of
            ' propagating out of the event handler, as in the other handlers here.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validator for the "TLS 1.0" - Flag
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TLS10_CheckStateChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Without a selected profile, the check box change is not stored anywhere.
        If rcbFtpProfiles.SelectedItem IsNot Nothing Then
            Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
            Dim vTlsProtocols As Rebex.Net.TlsVersion = CType(drv("TlsProtocols"), Rebex.Net.TlsVersion)
            If ckTLS10.IsChecked Then
                ' The row is written only when the bit differs from the box, so a check state that
                ' already matches the mask, such as one set in FtpProfiles_SelectionChanged,
                ' causes no write.
                If (vTlsProtocols And Rebex.Net.TlsVersion.Tls10) = 0 Then
                    vTlsProtocols = vTlsProtocols Or Rebex.Net.TlsVersion.Tls10
                    drv("TlsProtocols") = vTlsProtocols
                End If
            Else
                If (vTlsProtocols And Rebex.Net.TlsVersion.Tls10) <> 0 Then
                    ' And Not clears only the Tls10 bit: a mask of Tls10 Or Ssl30 becomes Ssl30,
                    ' so other enabled versions are kept.
                    vTlsProtocols = vTlsProtocols And (Not Rebex.Net.TlsVersion.Tls10)
                    drv("TlsProtocols") = vTlsProtocols
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validator for the "SSL 3.0" - Flag
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SSL30_CheckStateChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        'Same as the TLS-10 method
        If rcbFtpProfiles.SelectedItem IsNot Nothing Then
            Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
            Dim vTlsProtocols As Rebex.Net.TlsVersion = CType(drv("TlsProtocols"), Rebex.Net.TlsVersion)
            If ckSSL30.IsChecked Then
                If (vTlsProtocols And Rebex.Net.TlsVersion.Ssl30) = 0 Then
                    ' Or adds the Ssl30 bit while keeping every other version already in the mask,
                    ' and the write happens only if the bit was missing.
                    vTlsProtocols = vTlsProtocols Or Rebex.Net.TlsVersion.Ssl30
                    drv("TlsProtocols") = vTlsProtocols
                End If
            Else
                If (vTlsProtocols And Rebex.Net.TlsVersion.Ssl30) <> 0 Then
                    vTlsProtocols = vTlsProtocols And (Not Rebex.Net.TlsVersion.Ssl30)
                    drv("TlsProtocols") = vTlsProtocols
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trigger event for the Proxy Password changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Password_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If rcbFtpProfiles.SelectedItem Is Nothing Then Exit Sub
            '--********************************************************
            '-- Store the encrypted proxy password
            '--
            Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
            ' Each change re-encrypts the whole PasswordBox text with TranslateTo and overwrites
            ' the column, using argument 2 to match TranslateFrom in FtpProfiles_SelectionChanged.
            drv("ProxyPassword") = MELRADEXCrypto.Symmetric.TranslateTo(txtProxyPassword.Password, 2)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validator for "FTP Security Type" Selection
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SecurityType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        Try
            If rcbSecurityType.SelectedItem Is Nothing Then Exit Sub
            ' Type holds the SslMode member's integer from the Loaded handler; the member whose
            ' value is 0 disables the suite, TLS version, clear-channel and certificate controls,
            ' and any other value enables them.
            Dim vSecurityType As Integer = DirectCast(rcbSecurityType.SelectedItem, FtpSecurityType).Type
            If vSecurityType = 0 Then
                lblAllowedSuites.IsEnabled = False
                rcbAllowedSuites.IsEnabled = False
                lblCkTLS10.IsEnabled = False
                spTLSState.IsEnabled = False
                ckUseClearChannel.IsEnabled = False
                spCerts.IsEnabled = False
            Else
                lblAllowedSuites.IsEnabled = True
                rcbAllowedSuites.IsEnabled = True
                lblCkTLS10.IsEnabled = True
                spTLSState.IsEnabled = True
                ckUseClearChannel.IsEnabled = True
                spCerts.IsEnabled = True
            End If


            '-- Try restoring the original security options
            Dim vRowView As DataRowView = CType(FtpProfileDetails.DataContext, DataRowView)
            Dim vRow = DirectCast(vRowView.Row, SyncDBLib.DBTables.FtpProfilesRow)

            ' The restore runs only when the chosen security type equals the row's current
            ' FtpSecurity value.
            If vSecurityType = vRow.FtpSecurity Then
                ' Unchanged rows have nothing to restore, Added rows have no Original version and
                ' Deleted rows have no Current version, so all three exit before the Original
                ' reads below.
                If vRow.RowState = DataRowState.Unchanged OrElse vRow.RowState = DataRowState.Deleted OrElse _
                    vRow.RowState = DataRowState.Added Then Exit Sub

                'One exception : the following data should not be lost.
                vRow.TlsCipherSuites = vRow("TlsCipherSuites", DataRowVersion.Original)
                vRow.TlsProtocols = vRow("TlsProtocols", DataRowVersion.Original)
                vRow.UseClearCommandChannel = vRow("UseClearCommandChannel", DataRowVersion.Original)
                'Only these 3 items are treated as security options
                ckTLS10.IsChecked = (CInt(vRow("TlsProtocols")) And Rebex.Net.TlsVersion.Tls10) = Rebex.Net.TlsVersion.Tls10
                ckSSL30.IsChecked = (CInt(vRow("TlsProtocols")) And Rebex.Net.TlsVersion.Ssl30) = Rebex.Net.TlsVersion.Ssl30
                ckIgnoreCertErrors.IsChecked = (CInt(vRow("Flags")) And MELRADEXFtpFlags.IgnoreCertificateErrors) = MELRADEXFtpFlags.IgnoreCertificateErrors
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validator for "FTP Connection Type" Selection.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ConnectionType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        Try
            If rcbFtpConnectionType.SelectedItem Is Nothing Then Exit Sub

            '--********************************************************
            '-- Fill default Port number if selecting different type
            '-- of connection.
            '--
            If DirectCast(rcbFtpConnectionType.SelectedItem, FtpConnectionType).TypeName = "SFTP" Then
                rnupPort.Value = 22
            Else
                rnupPort.Value = 21
            End If

            '--********************************************************
            '-- If connection type == SFTP
            '-- Hide some of the controls
            '--
            DisplayFTPProfile()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows or collapses the TLS-related controls for the selected connection type. When that type
    ''' equals the row's stored ConnectionType on a modified row, it also puts Port, FtpSecurity and
    ''' Passive back to their Original values. It is called from the Loaded handler and from
    ''' ConnectionType_SelectionChanged.
    ''' </summary>
    Private Sub DisplayFTPProfile()
        Try
            If rcbFtpConnectionType.SelectedItem Is Nothing Then Exit Sub

            Dim ntConnType As Integer = DirectCast(rcbFtpConnectionType.SelectedItem, FtpConnectionType).Type

            ' The integer Type is compared with the ConnectionType.Sftp member; SFTP collapses the
            ' security type, cipher suites, TLS version controls and spCkOthers, and any other
            ' type shows them.
            If ntConnType = ConnectionType.Sftp Then
                lblSecurityType.Visibility = Windows.Visibility.Collapsed
                rcbSecurityType.Visibility = Windows.Visibility.Collapsed
                lblAllowedSuites.Visibility = Windows.Visibility.Collapsed
                rcbAllowedSuites.Visibility = Windows.Visibility.Collapsed
                lblCkTLS10.Visibility = Windows.Visibility.Collapsed
                spTLSState.Visibility = Windows.Visibility.Collapsed
                spCkOthers.Visibility = Windows.Visibility.Collapsed
            Else
                lblSecurityType.Visibility = Windows.Visibility.Visible
                rcbSecurityType.Visibility = Windows.Visibility.Visible
                lblAllowedSuites.Visibility = Windows.Visibility.Visible
                rcbAllowedSuites.Visibility = Windows.Visibility.Visible
                lblCkTLS10.Visibility = Windows.Visibility.Visible
                spTLSState.Visibility = Windows.Visibility.Visible
                spCkOthers.Visibility = Windows.Visibility.Visible
            End If
            '-- Try restoring the original options
            Dim vRowView As DataRowView = CType(FtpProfileDetails.DataContext, DataRowView)
            Dim vRow = DirectCast(vRowView.Row, SyncDBLib.DBTables.FtpProfilesRow)
            ' The same row-state rules as in SecurityType_SelectionChanged apply, so only a
            ' modified row reaches the restore.
            If ntConnType = vRow.ConnectionType Then
                If vRow.RowState = DataRowState.Unchanged OrElse vRow.RowState = DataRowState.Deleted OrElse _
                    vRow.RowState = DataRowState.Added Then Exit Sub
                'One exception : the following data may not be reset.
                vRow.Port = vRow("Port", DataRowVersion.Original)
                vRow.FtpSecurity = vRow("FtpSecurity", DataRowVersion.Original)
                vRow.Passive = vRow("Passive", DataRowVersion.Original)
            End If

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Trigger event for  FTP Proxy Type Selection Changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ProxyType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            If rcbProxyType.SelectedItem Is Nothing Then Exit Sub
            Dim nProxyType As Integer = DirectCast(rcbProxyType.SelectedItem, ProxyTypeItem).Type
            ' FtpProxyType.None collapses the proxy options panel and disables the host, port,
            ' login, password and bypass inputs; any other proxy type shows and enables them.
            If nProxyType = Rebex.Net.FtpProxyType.None Then
                panelProxyOptions.Visibility = Windows.Visibility.Collapsed
                lblProxyHost.IsEnabled = False
                txtProxyHost.IsEnabled = False
                lblProxyPort.IsEnabled = False
                rnupProxyPort.IsEnabled = False
                lblLoginName.IsEnabled = False
                txtLoginName.IsEnabled = False
                lblProxyPassword.IsEnabled = False
                txtProxyPassword.IsEnabled = False
                lblBypass.IsEnabled = False
                txtBypass.IsEnabled = False
            Else
                panelProxyOptions.Visibility = Windows.Visibility.Visible
                lblProxyHost.IsEnabled = True
                txtProxyHost.IsEnabled = True
                lblProxyPort.IsEnabled = True
                rnupProxyPort.IsEnabled = True
                lblLoginName.IsEnabled = True
                txtLoginName.IsEnabled = True
                lblProxyPassword.IsEnabled = True
                txtProxyPassword.IsEnabled = True
                lblBypass.IsEnabled = True
                txtBypass.IsEnabled = True
            End If
            '-- Try restoring the original proxy settings
            Dim vRowView As DataRowView = CType(ProxySettings.DataContext, DataRowView)
            Dim vRow = DirectCast(vRowView.Row, SyncDBLib.DBTables.FtpProfilesRow)
            ' When the selected proxy type equals the row's ProxyType, the five proxy columns are
            ' copied back from the Original version under the same row-state rules; ProxyPassword
            ' comes back as its stored encrypted text.
            If nProxyType = vRow.ProxyType Then
                If vRow.RowState = DataRowState.Unchanged OrElse vRow.RowState = DataRowState.Deleted OrElse _
                    vRow.RowState = DataRowState.Added Then Exit Sub
                vRow.ProxyBypass = vRow("ProxyBypass", DataRowVersion.Original)
                vRow.ProxyName = vRow("ProxyName", DataRowVersion.Original)
                vRow.ProxyPassword = vRow("ProxyPassword", DataRowVersion.Original)
                vRow.ProxyPort = vRow("ProxyPort", DataRowVersion.Original)
                vRow.ProxyUserName = vRow("ProxyUserName", DataRowVersion.Original)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validator for the "Ignore Certificate Errors" Flag
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub IgnoreCertErrors_CheckStateChanged(sender As Object, e As System.Windows.RoutedEventArgs)
        Try

            '--********************************************************
            '-- Initialize the data for the checked Security Options.
            '--
            If rcbFtpProfiles.SelectedItem IsNot Nothing Then
                Dim drv As DataRowView = DirectCast(rcbFtpProfiles.SelectedItem, DataRowView)
                ' Flags is an integer bit mask shared with other MELRADEXFtpFlags values.
                Dim vFlags As Integer = CInt(drv("Flags"))
                If ckIgnoreCertErrors.IsChecked Then
                    ' Uses the same set-or-clear pattern as the TLS handlers: checking the box ORs
                    ' the bit into a Flags value that lacks it, unchecking clears it with And Not,
                    ' and a box that already matches Flags writes nothing.
                    If (vFlags And MELRADEXFtpFlags.IgnoreCertificateErrors) = 0 Then
                        vFlags = vFlags Or MELRADEXFtpFlags.IgnoreCertificateErrors
                        drv("Flags") = vFlags
                    End If
                Else
                    If (vFlags And MELRADEXFtpFlags.IgnoreCertificateErrors) <> 0 Then
                        vFlags = vFlags And (Not MELRADEXFtpFlags.IgnoreCertificateErrors)
                        drv("Flags") = vFlags
                    End If

                End If
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
