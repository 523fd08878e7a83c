' Loads the FTP profile rows into the shared FtpProfiles table, exposes them as a view for
' binding, and tracks which row is selected. Edits are followed in two ways. Property-level edits
' are kept in a changed-values hash. Row edits, deletions and new rows come in through table
' events. Every path raises FtpOptionsHasChanges. New rows are filled with defaults as soon as the
' table creates them. The constructor must run before the view is read, and Dispose detaches the
' table events.
Imports System.ComponentModel
Imports MELRADEXDBLib4
Imports MELRADEXLicenseLib4
Imports MELRADEXWPFThemeLib
Imports SyncDBLib
Imports SyncDBLib.DBTables

Public Class FtpOptions
    Implements INotifyPropertyChanged, IDisposable

#Region " Private Declarations "
    Private Const ModuleName As String = "FtpOptions"
    Private m_OriginalHash As New Hashtable
    Private m_ChangedHash As New Hashtable
    Private WithEvents m_FtpProfilesTable As FtpProfilesDataTable = Nothing
    Private m_SelectedFtpProf As FtpProfilesRow = Nothing

#End Region

#Region " Public Declarations "
    Public Event FtpOptionsHasChanges(ByVal sender As Object)
#End Region

    ''' <summary>
    ''' Clearing the rows and rebuilding the adapter before Fill leaves the shared table holding
    ''' only freshly fetched rows, not rows or pending edits left over from earlier use.
    ''' </summary>
    Public Sub New()

        'Free the ftp profile data
        cSyncDBAccess.Tables.FtpProfiles.Clear()
        cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.FtpProfiles)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.FtpProfiles, True, False, "")
        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.FtpProfiles, False, 0)

        ' Assigning the WithEvents field is what attaches the three table handlers below, so the
        ' Fill above raises none of them.
        m_FtpProfilesTable = cSyncDBAccess.Tables.FtpProfiles
    End Sub

#Region "General Form Routines"
    ''' <summary>
    ''' DefaultView belongs to the shared table, so any sort or filter that a bound control sets on
    ''' it applies to every user of that table.
    ''' </summary>
    Public ReadOnly Property FtpProfileView() As DataView
        Get
            Return m_FtpProfilesTable.DefaultView
        End Get
    End Property

    ''' <summary>
    ''' Nothing clears the selection. DirectCast throws if the view's row is not an FtpProfilesRow.
    ''' </summary>
    Public WriteOnly Property SelectedFtpProf() As DataRowView
        Set(ByVal value As DataRowView)
            If value IsNot Nothing Then
                m_SelectedFtpProf = DirectCast(value.Row, FtpProfilesRow)
            Else
                m_SelectedFtpProf = Nothing
            End If
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Property-level edits are checked first, then pending changes anywhere in the shared tables,
    ''' not only FTP profiles. In the second case a selected row is re-verified before returning
    ''' True, so reading this property can alter row state.
    ''' </summary>
    Public ReadOnly Property HasChanges() As Boolean
        Get
            If m_ChangedHash.Count <> 0 Then
                Return True
            ElseIf cSyncDBAccess.Tables.HasChanges() Then
                If m_SelectedFtpProf IsNot Nothing Then
                    Call MELRADEXAdoNet.VerifyRowChanged(cMELRADEX, cSyncDBAccess.Tables.FtpProfiles, m_SelectedFtpProf)
                End If
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property ChangedValues() As String
    ''' <summary>
    ''' RoutinePop sits in Finally so the routine stack stays balanced even when an exception is
    ''' caught. The result is False only when an exception was reported.
    ''' </summary>
    Public Function SaveChanges() As Boolean
        Dim lRet As Boolean = False
        Dim lPop As Integer

        Try
            lPop = cMELRADEX.MELRADEX_RoutinePush("FtpOptions.SaveChanges", -2)
            ChangedValues = ""
            lRet = True
        Catch ex As Exception
            Call MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            Call cMELRADEX.MELRADEX_RoutinePop(lPop)
        End Try

        Return lRet
    End Function

#Region "Change Event stuff"
    ''' <summary>
    ''' Keeps only properties whose value differs from m_OriginalHash, reading the value by
    ''' reflection. For example, A to B adds an entry and notifies HasChanges. B to C updates the
    ''' entry without that notice. C back to A removes the entry and notifies again. propname must
    ''' name a public property of this class.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propname As String)
        'make sure the prop is in the hash table
        Dim newval As Object = Me.GetType().GetProperty(propname).GetValue(Me, Nothing)

        If Not m_ChangedHash.ContainsKey(propname) Then
            'Added to changed hash
            Me.m_ChangedHash.Add(propname, newval)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
            RaiseEvent FtpOptionsHasChanges(Me)
        Else
            If m_OriginalHash(propname).Equals(newval) Then
                'tag has been set back to the original value
                'remove it from the hash table
                m_ChangedHash.Remove(propname)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
                RaiseEvent FtpOptionsHasChanges(Me)
            Else
                'tag has been changed again, update the hash value with the new value
                m_ChangedHash(propname) = newval
                RaiseEvent FtpOptionsHasChanges(Me)
            End If
        End If

        ' The property's own notification is raised in every branch, after the HasChanges
        ' bookkeeping.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region


    Private Sub m_FtpProfilesTable_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles m_FtpProfilesTable.RowChanged
        'verify the changed row to see if anything really changed
        Call cAdoNet.VerifyRowChanged(cSyncDBAccess.Tables.FtpProfiles, e.Row)
        RaiseEvent FtpOptionsHasChanges(Me)
    End Sub
    Private Sub m_FtpProfilesTable_RowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles m_FtpProfilesTable.RowDeleted
        RaiseEvent FtpOptionsHasChanges(Me)
    End Sub

    ''' <summary>
    ''' TableNewRow fires when the table creates a row, so each new row gets its defaults before
    ''' anyone edits it.
    ''' </summary>
    Private Sub m_FtpProfilesTable_TableNewRow(ByVal sender As Object, ByVal e As System.Data.DataTableNewRowEventArgs) Handles m_FtpProfilesTable.TableNewRow
        Call InitFTPProfile(e.Row)
        RaiseEvent FtpOptionsHasChanges(Me)
    End Sub

    ''' <summary>
    ''' Each profile takes the next control number as its ID, and that ID is appended to its default
    ''' name, so default names stay distinct. ByRef lets a row that is created here, when Nothing is
    ''' passed, reach the caller.
    ''' </summary>
    Private Sub InitFTPProfile(ByRef FTPProfile As FtpProfilesRow)
        Try
            If FTPProfile Is Nothing Then
                FTPProfile = cSyncDBAccess.Tables.FtpProfiles.NewFtpProfilesRow
            End If
            With FTPProfile
                .FtpProfileID = cSyncDBAccess.ControlNumIncrement("FTPProfileId", 1, False, 0, 0)
                .ProfileName = MELRADEX_Msg(1684) & FTPProfile.FtpProfileID.ToString
                .ConnectionType = 1
                .HostName = "127.0.0.1"
                .Port = 21
                .CertificateHash = ""       'just create an ftp profile
                .CertificatePassword = ""
                .CertificatePath = ""
                .CertificateStoreLocation = 0
                .CertificateStoreName = 0
                .SSHFingerPrint = ""
                .Passive = False
                .Flags = 0
                .AlterUser = Environment.UserDomainName & "\" & Environment.UserName
                .AlterDate = Date.UtcNow
                .TlsProtocols = 3
                .TlsCipherSuites = 1071703616
                .FtpSecurity = 0
                .UseClearCommandChannel = False     '2.5.5.3 defect 1331 remove FXP
                .ProxyType = 0
                .ProxyName = "127.0.0.1"
                ' Proxy port copies the profile port, so it starts at 21.
                .ProxyPort = .Port
                ' Proxy credentials are stored as TranslateTo output, each call with its own
                ' second argument, rather than written directly.
                .ProxyUserName = MELRADEXCrypto.Symmetric.TranslateTo("", 1)
                .ProxyPassword = MELRADEXCrypto.Symmetric.TranslateTo("", 2)
                .ProxyBypass = MELRADEX_Msg(1705)
            End With
            ' Adding the row here means the caller does not add it. A failed add lands in the
            ' Catch below.
            m_FtpProfilesTable.Rows.Add(FTPProfile)
        Catch ex As Exception
            ' Exceptions are reported but not rethrown, so a row can be left partly initialised or
            ' not added, and the TableNewRow handler still raises FtpOptionsHasChanges.
            Call g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Setting the WithEvents field to Nothing detaches the table handlers. The shared
                ' table and its rows stay as they are.
                Me.m_FtpProfilesTable = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Cleanup has already run, so a finalizer pass is unnecessary.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
