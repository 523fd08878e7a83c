' Holds the alert settings (alert recipient name, alert threshold and alert-on-missed flag) as
' bindable properties for a WPF options page, and tracks which of them differ from what was
' loaded. The constructor reads the stored values into the fields and snapshots them in
' m_OriginalHash, then fills the two combobox sources. Each setter funnels through
' OnPropertyChanged, which keeps m_ChangedHash in step with the snapshot. SaveChanges writes only
' the keys in m_ChangedHash and then clears it. RunMELRADEXAlert launches an external utility and
' reloads the recipient list afterwards.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports SyncDBLib.DBTables

Public Class AlertOptions
  Implements INotifyPropertyChanged

  Private Const ModuleName As String = "AlertOptions"

  Dim m_AlertName As String = ""
  Dim m_AlertLevel As Integer = 50
  Dim m_AlertOnMissed As Boolean = False

  ''' <summary>
  ''' Snapshot of the last loaded or saved value per property, keyed by the same names as the public
  ''' properties so OnPropertyChanged and SaveChanges can look them up by propname.
  ''' </summary>
  Dim m_OriginalHash As New Hashtable()
  ''' <summary>
  ''' Contains a key only while that property differs from its snapshot, which makes its Count the
  ''' whole basis of HasChanges.
  ''' </summary>
  Dim m_ChangedHash As New Hashtable()

  Dim m_ParentWindow As Window
  Dim m_AlertLevelsCollection As New Dictionary(Of Integer, String)      'MELRADEX Alert level, string
  Dim m_AlertNamesColleciton As New SortedDictionary(Of String, String)  'MELRADEX user to be alerted

  Public Event AlertOptionsHasChanges(ByVal sender As Object)

  Public Sub New(ByVal Parent As Window)

    m_ParentWindow = Parent

    ' Options are loaded before the reads below, and each field's initial value is passed as the
    ' second argument to its lookup.
    cSyncCommon.SyncOptionsGet()

    Me.m_AlertName = cSyncCommon.SyncControlValueGet("AlertName", m_AlertName)
    m_OriginalHash.Add("AlertName", m_AlertName)
    Me.m_AlertLevel = cSyncCommon.SyncControlValueGet("AlertThreshold", m_AlertLevel)
    m_OriginalHash.Add("AlertLevel", m_AlertLevel)
    Me.m_AlertOnMissed = cSyncCommon.SyncControlValueGet("AlertOnMissed", m_AlertOnMissed)
    m_OriginalHash.Add("AlertOnMissed", m_AlertOnMissed)

    ' Keyed by threshold value so a combobox can bind SelectedValue straight to AlertLevel; Add
    ' throws if a key repeats.
    m_AlertLevelsCollection.Add(90, MELRADEXMsgManager4.MELRADEX_Msg(852))
    m_AlertLevelsCollection.Add(70, MELRADEXMsgManager4.MELRADEX_Msg(853))
    m_AlertLevelsCollection.Add(50, MELRADEXMsgManager4.MELRADEX_Msg(854))
    m_AlertLevelsCollection.Add(30, MELRADEXMsgManager4.MELRADEX_Msg(856))
    m_AlertLevelsCollection.Add(10, MELRADEXMsgManager4.MELRADEX_Msg(1627))

    cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertData)
    cSyncDBAccess.Tables.AlertData.Clear()
    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AlertData, False)
    ' "(None)" is seeded first as the display form of an empty name; a stored row with that same
    ' name or a duplicate name would make Add throw.
    m_AlertNamesColleciton.Add("(None)", "(None)")
    For Each row As AlertDataRow In cSyncDBAccess.Tables.AlertData.Rows.Cast(Of AlertDataRow)()
      m_AlertNamesColleciton.Add(row.AlertName, row.AlertName)
    Next row
  End Sub

  '------------------------
  ' Combobox data binding '
  '------------------------
  Public ReadOnly Property AlertLevelsCollection() As Dictionary(Of Integer, String)
    Get
      Return (m_AlertLevelsCollection)
    End Get
  End Property

  Public ReadOnly Property AlertNames() As SortedDictionary(Of String, String)
    Get
      Return (m_AlertNamesColleciton)
    End Get
  End Property

  '------------------------------------
  ' Property wrappers for each option '
  '------------------------------------
  Public Property AlertName() As String
    Get
      ' An empty stored name is shown as "(None)", matching the seeded combobox entry.
      If String.IsNullOrEmpty(m_AlertName) Then
        Return "(None)"
      Else
        Return m_AlertName
      End If
    End Get

    Set(ByVal value As String)
      Dim testValue As String = value
      ' The reverse mapping, so picking "(None)" stores an empty string and the snapshot
      ' comparison in OnPropertyChanged stays consistent.
      If testValue = "(None)" Then
        testValue = ""
      End If
      If m_AlertName <> testValue Then
        m_AlertName = testValue
        OnPropertyChanged("AlertName")
      End If
    End Set

  End Property

  Public Property AlertLevel() As Integer
    Get
      Return m_AlertLevel
    End Get
    Set(ByVal value As Integer)
      If m_AlertLevel <> value Then
        m_AlertLevel = value
        OnPropertyChanged("AlertLevel")
      End If
    End Set
  End Property

  Public Property AlertOnMissed() As Boolean
    Get
      Return m_AlertOnMissed
    End Get
    Set(ByVal value As Boolean)
      If m_AlertOnMissed <> value Then
        m_AlertOnMissed = value
        OnPropertyChanged("AlertOnMissed")
      End If
    End Set
  End Property

  Public ReadOnly Property HasChanges() As Boolean
    Get
      Return (m_ChangedHash.Count <> 0)
    End Get
  End Property

  Public ReadOnly Property IsValid() As Boolean
    Get
      Return (True)
    End Get
  End Property

  ''' <summary>
  ''' Filled by SaveChanges with text for each setting whose write failed; empty means every write
  ''' succeeded.
  ''' </summary>
  Public Property ChangedValues() As String

  Public Function SaveChanges() As Boolean

    SaveChanges = False
    Dim MSG As Integer
    Try
      MSG = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AlertOptions.SaveChanges")
      Dim tmpValue As Object
      ChangedValues = ""
      ' Reverts below assign fields directly and raise PropertyChanged themselves rather than
      ' going through the setters, because a setter would call OnPropertyChanged and alter
      ' m_ChangedHash while it is being enumerated.
      For Each key As String In m_ChangedHash.Keys
        Select Case key
          Case "AlertName"
            tmpValue = m_OriginalHash(key)
            ' Given the new and original values; on failure the field is rolled back to the
            ' original and the UI is told to re-read it.
            If cSyncCommon.SyncControlValueSetObj("AlertName", m_AlertName, tmpValue) Then
              m_OriginalHash(key) = m_AlertName
            Else
              ChangedValues &= MELRADEXMsgManager4.MELRADEX_Msg(5399)
              m_AlertName = CStr(tmpValue)
              RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlertName"))
              m_OriginalHash(key) = m_AlertName
            End If

          Case "AlertLevel"
            tmpValue = m_OriginalHash(key)
            If cSyncCommon.SyncControlValueSetObj("AlertThreshold", m_AlertLevel, tmpValue) Then
              m_OriginalHash(key) = Me.AlertLevel
            Else
              ChangedValues &= ", Alert Threshold"
              m_AlertLevel = CInt(tmpValue)
              RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlertLevel"))
              m_OriginalHash(key) = m_AlertLevel
            End If

          Case "AlertOnMissed"
            tmpValue = m_OriginalHash(key)
            If cSyncCommon.SyncControlValueSetObj("AlertOnMissed", m_AlertOnMissed, tmpValue) Then
              m_OriginalHash(key) = m_AlertOnMissed
            Else
              ChangedValues &= ", Alert on missed Schedule"
              m_AlertOnMissed = CBool(tmpValue)
              RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlertOnMissed"))
              m_OriginalHash(key) = m_AlertOnMissed
            End If

        End Select
      Next key
      ' After the loop every key is either saved or reverted, so both hashes now agree and
      ' HasChanges becomes False.
      m_ChangedHash.Clear()

      cSyncCommon.SyncOptionsSet()
      RaiseEvent AlertOptionsHasChanges(Me)
      ' Returns True only when no write failed; a caught exception is reported and rethrown, so
      ' callers see it.
      If String.IsNullOrEmpty(Me.ChangedValues) Then
        SaveChanges = True
      End If

    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "")
      Throw
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MSG)
    End Try

  End Function

  Public Sub RunMELRADEXAlert()
    Dim MSG As Integer
    Try
      MSG = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AlertOptions.RunMELRADEXAlert")
      Dim CmdLineConfig As String = " "
      ' Options are appended as " /P" with the quoted log folder, then " /TW" or " /T" when
      ' user-interface tracing is on, wrap choosing between them.
      Dim ExeFilePath As String = MELRADEXMsgManager4.AppPath + "MELRADEXAlert.Exe"

      If Len(MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder) > 0 Then
        CmdLineConfig &= " /P""" & MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder & """"
      End If

      Dim lvTraceWrap As Boolean
      lvTraceWrap = cSyncCommon.SyncControlValueGet("TraceWrap", lvTraceWrap)
      If cSyncCommon.OptTraceUserInterface Then
        If lvTraceWrap Then
          CmdLineConfig &= " /TW"
        Else
          CmdLineConfig &= " /T"
        End If
      End If

      Try
        ' Wait is True with timeout -1, so this blocks until the utility exits; launch failures
        ' are reported and swallowed so the reload still runs.
        Interaction.Shell(ExeFilePath & CmdLineConfig, AppWinStyle.NormalFocus, True, -1)
      Catch ex As Exception
        MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "")

      End Try

      'get the new data loaded
      cSyncDBAccess.Tables.AlertData.Clear()
      ' The list is rebuilt from scratch because the utility may have added or removed recipients.
      m_AlertNamesColleciton.Clear()
      m_AlertNamesColleciton.Add("(None)", "(None)")
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AlertData, False)
      For Each row As AlertDataRow In cSyncDBAccess.Tables.AlertData.Rows.Cast(Of AlertDataRow)()
        m_AlertNamesColleciton.Add(row.AlertName, row.AlertName)
      Next row
      ' SortedDictionary raises no change notifications, so the bound view must be refreshed by
      ' hand.
      CollectionViewSource.GetDefaultView(m_AlertNamesColleciton).Refresh()

    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "")
    Finally
      MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(MSG)
    End Try

  End Sub

  Private Sub OnPropertyChanged(ByVal propname As String)
    ' Reads the property through reflection, so propname must exactly match a public property
    ' name; for AlertName this yields "(None)" when empty.
    Dim newPropValue As Object = Me.GetType.GetProperty(propname).GetValue(Me, Nothing)
    Dim originalValue As Object = m_OriginalHash(propname)
    ' Puts the snapshot in the getter's form, so an empty original compares equal to "(None)".
    If propname = "AlertName" AndAlso String.IsNullOrEmpty(CStr(originalValue)) Then
      originalValue = "(None)"
    End If
    ' Example: AlertLevel loaded as 50, set to 70 adds the key and raises HasChanges; set back to
    ' 50 removes it and HasChanges goes False; set to 30 instead only updates the stored value.
    If Not m_ChangedHash.ContainsKey(propname) Then
      m_ChangedHash.Add(propname, newPropValue)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
      RaiseEvent AlertOptionsHasChanges(Me)
    Else
      'This property value is already in our changed list
      'so let's see if the user changes the value back to the original value
      'and remove it from the list, so we don't try to update it unnecessarily.
      If originalValue.Equals(newPropValue) Then
        m_ChangedHash.Remove(propname)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
        RaiseEvent AlertOptionsHasChanges(Me)
      Else
        m_ChangedHash(propname) = newPropValue
        RaiseEvent AlertOptionsHasChanges(Me)
      End If
    End If
    ' Raised last so listeners see the updated change state when reading the property.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
  End Sub

  Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
