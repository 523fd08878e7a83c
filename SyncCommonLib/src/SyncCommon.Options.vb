Imports SyncDBLib.DBTables

Partial Public Class SyncCommon
    ''' <summary>Ask before deleting.</summary>
    Public Property optConfirmDelete As Boolean = True
    ''' <summary>Offer the file preview before a run.</summary>
    Public Property optPreviewPrompt As Boolean
    ''' <summary>Show paths as UNC paths.</summary>
    Public Property optUNCPaths As Boolean = True
    ''' <summary>Ask before closing a dialog whose changes are not saved.</summary>
    Public Property optConfirmCancel As Boolean = True
    ''' <summary>Default start time of a new schedule, in seconds after midnight.</summary>
    Public Property optDefaultTime As Double
    ''' <summary>Trace the user interface programs.</summary>
    Public Property OptTraceUserInterface As Boolean
    ''' <summary>Folder of the user interface programs' traces; "" for the default.</summary>
    Public Property OptUITraceFolder As String = ""

    ''' <summary>The user's key of the options in the registry.</summary>
    Private ReadOnly Property OptionsKey As String
        Get
            Return cMELRADEX.ProductRegBaseKeyWithVer & "\Options"
        End Get
    End Property

    ''' <summary>Reads the user's options (the opt* properties) from the registry and loads the control
    ''' values (table MELRADEX_Control) for SyncControlValueGet and SyncControlValueSetObj.</summary>
    Public Sub SyncOptionsGet()
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(OptionsKey)
            If Key IsNot Nothing Then
                optConfirmDelete = CInt(Key.GetValue("ConfirmDelete", If(optConfirmDelete, 1, 0))) <> 0
                optPreviewPrompt = CInt(Key.GetValue("PreviewPrompt", If(optPreviewPrompt, 1, 0))) <> 0
                optUNCPaths = CInt(Key.GetValue("UNCPaths", If(optUNCPaths, 1, 0))) <> 0
                optConfirmCancel = CInt(Key.GetValue("ConfirmCancel", If(optConfirmCancel, 1, 0))) <> 0
                optDefaultTime = Double.Parse(CStr(Key.GetValue("DefaultTime", optDefaultTime.ToString(Globalization.CultureInfo.InvariantCulture))), Globalization.CultureInfo.InvariantCulture)
                OptTraceUserInterface = CInt(Key.GetValue("TraceUserInterface", If(OptTraceUserInterface, 1, 0))) <> 0
                OptUITraceFolder = CStr(Key.GetValue("UITraceFolder", OptUITraceFolder))
            End If
        End Using
        With cSyncDBAccess
            .DataAdapterInit(.Tables.MELRADEX_Control)
            .DataAdapterFill(.Tables.MELRADEX_Control)
        End With
    End Sub

    ''' <summary>Writes the user's options (the opt* properties) to the registry.</summary>
    Public Sub SyncOptionsSet()
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(OptionsKey)
            Key.SetValue("ConfirmDelete", If(optConfirmDelete, 1, 0))
            Key.SetValue("PreviewPrompt", If(optPreviewPrompt, 1, 0))
            Key.SetValue("UNCPaths", If(optUNCPaths, 1, 0))
            Key.SetValue("ConfirmCancel", If(optConfirmCancel, 1, 0))
            Key.SetValue("DefaultTime", optDefaultTime.ToString(Globalization.CultureInfo.InvariantCulture))
            Key.SetValue("TraceUserInterface", If(OptTraceUserInterface, 1, 0))
            Key.SetValue("UITraceFolder", OptUITraceFolder)
        End Using
    End Sub

    ''' <summary>The control value ItemName as loaded by SyncOptionsGet (IntegerValue, 0 for False), or
    ''' DefaultValue when there is none; AlterDate gets the time it was last changed.</summary>
    Public Function SyncControlValueGet(ItemName As String, DefaultValue As Boolean, Optional ByRef AlterDate As Date = #1/1/1900#) As Boolean
        Return CBool(ControlValue(ItemName, DefaultValue, AlterDate))
    End Function

    ''' <summary>The control value ItemName (IntegerValue), or DefaultValue when there is none.</summary>
    Public Function SyncControlValueGet(ItemName As String, DefaultValue As Integer, Optional ByRef AlterDate As Date = #1/1/1900#) As Integer
        Return CInt(ControlValue(ItemName, DefaultValue, AlterDate))
    End Function

    ''' <summary>The control value ItemName (StringValue), or DefaultValue when there is none.</summary>
    Public Function SyncControlValueGet(ItemName As String, DefaultValue As String, Optional ByRef AlterDate As Date = #1/1/1900#) As String
        Return CStr(ControlValue(ItemName, DefaultValue, AlterDate))
    End Function

    Private Function ControlValue(ItemName As String, DefaultValue As Object, ByRef AlterDate As Date) As Object
        Dim Row As MELRADEX_ControlRow = cSyncDBAccess.Tables.MELRADEX_Control.FindByItemName(ItemName)
        If Row Is Nothing Then Return DefaultValue
        AlterDate = If(Row.IsNull("AlterDate"), AlterDate, Row.AlterDate)
        Dim Value As Object = Row(ValueColumn(DefaultValue))
        Return If(IsDBNull(Value), DefaultValue, Value)
    End Function

    ''' <summary>The column of MELRADEX_Control that holds a value of the type of Value.</summary>
    Private Shared Function ValueColumn(Value As Object) As String
        If TypeOf Value Is String Then Return "StringValue"
        If TypeOf Value Is Date Then Return "DateValue"
        If TypeOf Value Is Double Then Return "FloatValue"
        If TypeOf Value Is Decimal Then Return "CurrencyValue"
        Return "IntegerValue"
    End Function

    ''' <summary>
    ''' Sets the control value ItemName to NewValue in the loaded table MELRADEX_Control (adding its row when
    ''' missing), for the caller to write with the table. When OriginalValue is given and the value loaded
    ''' is no longer it, nothing is set: OriginalValue gets the loaded value and the result is False.
    ''' </summary>
    Public Function SyncControlValueSetObj(ItemName As String, NewValue As Object, Optional ByRef OriginalValue As Object = Nothing, Optional NetUserId As String = "") As Boolean
        Dim Tbl As MELRADEX_ControlDataTable = cSyncDBAccess.Tables.MELRADEX_Control
        Dim Column As String = ValueColumn(NewValue)
        If TypeOf NewValue Is Boolean Then NewValue = If(CBool(NewValue), 1, 0)
        Dim Row As MELRADEX_ControlRow = Tbl.FindByItemName(ItemName)
        If Row IsNot Nothing AndAlso OriginalValue IsNot Nothing Then
            Dim Loaded As Object = Row(Column)
            Dim Expected As Object = If(TypeOf OriginalValue Is Boolean, If(CBool(OriginalValue), 1, 0), OriginalValue)
            If Not IsDBNull(Loaded) AndAlso Not Loaded.Equals(Convert.ChangeType(Expected, Loaded.GetType)) Then
                OriginalValue = If(TypeOf OriginalValue Is Boolean, CObj(CInt(Loaded) <> 0), Loaded)
                Return False
            End If
        End If
        If Row Is Nothing Then
            Row = Tbl.AddMELRADEX_ControlRow(ItemName, 0D, #1/1/1900#, 0.0R, 0, 0, "", "", Date.UtcNow, "")
        End If
        Row(Column) = NewValue
        Row.AlterDate = Date.UtcNow
        Row.AlterUser = If(Len(NetUserId) > 0, NetUserId, cMELRADEX.MELRADEX_GetLogonId())
        Return True
    End Function
End Class
