' Defines serializable records of per-file status, plus a package that bundles file, volume and
' alert items under one request id, each with a text dump and a rough byte-size estimate.
' MoveStatus on the package splits its contents into pieces that fit a byte budget. Each call
' returns a shallow clone carrying a prefix of the items and removes those items from the
' original's lists. Repeated calls therefore drain the original until a returned piece carries
' EndOfReply. The package's ClassSize, built from each item's ClassSize, decides how much goes
' into each piece.
Imports System.Runtime.Serialization
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs

''' <summary>
''' Only properties marked DataMember are serialized, in ascending Order; ClassSize and the private
''' fields are not part of the contract.
''' </summary>
<DataContract>
Public Class MFTFileStatus
    Private _VolumeId As Int64
    Private _ParentFolderId As Int64
    Private _FileId As Int64
    Private _FileInstanceId As Int64
    Private _FileSize As Int64
    Private _FileName As String
    Private _ModificationDate As Date
    Private _FileCreationDate As Date
    Private _LastUpdated As Date
    Private _Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes
    Private _ArchiveNumber As Int32
    Private _ActionCode As Byte
    Private _Priority As Byte
    Private _IsBusy As Boolean
    Private _IsSource As Boolean
    Private _ActionReqTime As Date
    Private _Flags As MFTFileStatus_Flags

    ''' <summary>
    ''' Declares only None, so the Flags property carries no named bits yet still serializes at
    ''' Order 18.
    ''' </summary>
    <Flags>
    Public Enum MFTFileStatus_Flags
        None = 0
    End Enum

    <DataMember(Order:=1)>
    Public Property VolumeId As Int64
        Get
            Return _VolumeId
        End Get
        Set(value As Int64)
            _VolumeId = value
        End Set
    End Property

    <DataMember(Order:=2)>
    Public Property ParentFolderId As Int64
        Get
            Return _ParentFolderId
        End Get
        Set(value As Int64)
            _ParentFolderId = value
        End Set
    End Property

    <DataMember(Order:=3)>
    Public Property FileId As Int64
        Get
            Return _FileId
        End Get
        Set(value As Int64)
            _FileId = value
        End Set
    End Property

    <DataMember(Order:=4)>
    Public Property FileInstanceId As Int64
        Get
            Return _FileInstanceId
        End Get
        Set(value As Int64)
            _FileInstanceId = value
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property FileSize As Int64
        Get
            Return _FileSize
        End Get
        Set(value As Int64)
            _FileSize = value
        End Set
    End Property

    <DataMember(Order:=6)>
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    <DataMember(Order:=7)>
    Public Property ModificationDate As Date
        Get
            Return _ModificationDate
        End Get
        Set(value As Date)
            _ModificationDate = value
        End Set
    End Property

    <DataMember(Order:=8)>
    Public Property FileCreationDate As Date
        Get
            Return _FileCreationDate
        End Get
        Set(value As Date)
            _FileCreationDate = value
        End Set
    End Property

    <DataMember(Order:=9)>
    Public Property LastUpdated As Date
        Get
            Return _LastUpdated
        End Get
        Set(value As Date)
            _LastUpdated = value
        End Set
    End Property

    <DataMember(Order:=10)>
    Public Property Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes
        Get
            Return _Attributes
        End Get
        Set(value As MELRADEXEnumLib.WinAPIs.FileAttributes)
            _Attributes = value
        End Set
    End Property

    <DataMember(Order:=12)>
    Public Property ArchiveNumber As Integer
        Get
            Return _ArchiveNumber
        End Get
        Set(value As Integer)
            _ArchiveNumber = value
        End Set
    End Property

    <DataMember(Order:=13)>
    Public Property ActionCode As Byte
        Get
            Return _ActionCode
        End Get
        Set(value As Byte)
            _ActionCode = value
        End Set
    End Property

    <DataMember(Order:=14)>
    Public Property Priority As Byte
        Get
            Return _Priority
        End Get
        Set(value As Byte)
            _Priority = value
        End Set
    End Property

    <DataMember(Order:=15)>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
        End Set
    End Property

    <DataMember(Order:=16)>
    Public Property IsSource As Boolean
        Get
            Return _IsSource
        End Get
        Set(value As Boolean)
            _IsSource = value
        End Set
    End Property

    <DataMember(Order:=17)>
    Public Property ActionReqTime As Date
        Get
            Return _ActionReqTime
        End Get
        Set(value As Date)
            _ActionReqTime = value
        End Set
    End Property

    <DataMember(Order:=18)>
    Public Property Flags As MFTFileStatus_Flags
        Get
            Return _Flags
        End Get
        Set(value As MFTFileStatus_Flags)
            _Flags = value
        End Set
    End Property

    ''' <summary>
    ''' Produces five CRLF-separated lines; the n0 format inserts the current culture's group
    ''' separators, so 1234567 prints as 1,234,567 under an English culture. VolumeId goes through
    ''' DisplayKeyWithHubId rather than plain formatting.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim TextX As New System.Text.StringBuilder(2048)
        TextX.AppendFormat("MFTFileStatus VolumeId={0}", DisplayKeyWithHubId(VolumeId))
        TextX.AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)
        TextX.AppendFormat(", FileId={0:n0}", FileId)
        TextX.AppendFormat(", FileInstanceId={0:n0}", FileInstanceId)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("FileName={0}", FileName)
        TextX.AppendFormat(", FileSize={0:n0}", FileSize)
        TextX.AppendFormat(", ModificationDate={0}", ModificationDate)
        TextX.AppendFormat(", FileCreationDate={0}", FileCreationDate)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("LastUpdated={0}", LastUpdated)
        TextX.AppendFormat(", Attributes={0}", Attributes)
        TextX.AppendFormat(", ArchiveNumber={0:n0}", ArchiveNumber)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("ActionCode={0}", ActionCode)
        TextX.AppendFormat(", Priority={0}", Priority)
        TextX.AppendFormat(", IsBusy={0}", IsBusy)
        TextX.AppendFormat(", IsSource={0}", IsSource)
        TextX.Append(vbCrLf)
        TextX.AppendFormat("ActionReqTime={0}", ActionReqTime)
        TextX.AppendFormat(", Flags={0}", Flags)
        Return TextX.ToString
    End Function

    ''' <summary>
    ''' Estimates the record's serialized size for MFTFileStatusPkg.MoveStatus. The fixed parts sum
    ''' to 124 bytes, and only the name length varies.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim RetVal As Integer = 24  ' Int64 * 3 + 1
            RetVal += 12    ' Int32 + 8 bytes
            RetVal += 40    ' Date * 5 + 8 bytes
            RetVal += 16    ' Enumeration 2 byte dim
            RetVal += 32    ' 2 Int32s * 4 bytes + 2 bytes + 22 bytes of custom stuff
            ' Two bytes per character plus one extra character. Example: a 10-character name adds
            ' (10 + 1) << 1 = 22, giving 146. Len returns 0 for a Nothing name, giving 126.
            RetVal += ((Len(FileName) + 1) << 1)  ' String
            Return RetVal
        End Get
    End Property

End Class

''' <summary>
''' One reply unit for a request. Several packages with the same RequestId can result from
''' MoveStatus splitting a large one.
''' </summary>
<DataContract>
Public Class MFTFileStatusPkg
    Private _RequestId As Guid
    Private _Flags As MFTFileStatusPkg_Flags
    ''' <summary>
    ''' MoveStatus removes sent items from the front of these lists in place, so they shrink across
    ''' calls.
    ''' </summary>
    Private _FileItems As List(Of MFTFileStatus)
    Private _VolumeItems As List(Of MFTVolStats)
    Private _Alerts As List(Of StatusAlert)

    ''' <summary>
    ''' MoveStatus clears StartOfReply on the original after cloning, so only the first piece keeps
    ''' it. It sets EndOfReply only on the piece that empties the original. Other bits ride along on
    ''' each clone.
    ''' </summary>
    <Flags>
    Public Enum MFTFileStatusPkg_Flags
        None = 0
        StartOfReply = 1
        EndOfReply = 2
        SubscribedStatus = 4
    End Enum

    <DataMember(Order:=1)>
    Public Property RequestId As Guid
        Get
            Return _RequestId
        End Get
        Set(value As Guid)
            _RequestId = value
        End Set
    End Property

    <DataMember(Order:=2)>
    Public Property Flags As MFTFileStatusPkg_Flags
        Get
            Return _Flags
        End Get
        Set(value As MFTFileStatusPkg_Flags)
            _Flags = value
        End Set
    End Property

    <DataMember(Order:=3)>
    Public Property FileItems As List(Of MFTFileStatus)
        Get
            Return _FileItems
        End Get
        Set(value As List(Of MFTFileStatus))
            _FileItems = value
        End Set
    End Property

    <DataMember(Order:=4)>
    Public Property VolumeItems As List(Of MFTVolStats)
        Get
            Return _VolumeItems
        End Get
        Set(value As List(Of MFTVolStats))
            _VolumeItems = value
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property Alerts As List(Of StatusAlert)
        Get
            Return _Alerts
        End Get
        Set(value As List(Of StatusAlert))
            _Alerts = value
        End Set
    End Property

    ''' <summary>
    ''' Lists volumes, then files, then alerts, each group after a blank line; a Nothing list is
    ''' skipped rather than failing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim TextX As New System.Text.StringBuilder(2048)
        TextX.AppendFormat("MFTFileStatusPkg RequestId={0}", RequestId)
        TextX.AppendFormat(", Flags={0}", Flags.ToString)
        If VolumeItems IsNot Nothing Then
            TextX.Append(vbCrLf)
            For Each Item As MFTVolStats In VolumeItems
                TextX.Append(vbCrLf)
                TextX.Append(Item.ToString)
            Next
        End If
        If FileItems IsNot Nothing Then
            TextX.Append(vbCrLf)
            For Each Item As MFTFileStatus In FileItems
                TextX.Append(vbCrLf)
                TextX.Append(Item.ToString)
            Next
        End If
        If Alerts IsNot Nothing Then
            TextX.Append(vbCrLf)
            For Each Item As StatusAlert In Alerts
                TextX.Append(vbCrLf)
                TextX.Append(Item.ToString)
            Next
        End If
        Return TextX.ToString
    End Function

    ''' <summary>
    ''' The fixed header counts 36 bytes. A Nothing list adds nothing, so a package with all lists
    ''' cleared measures exactly 36, which MoveStatus charges as the cost of each piece.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim RetVal As Integer = 4    ' Enumeration 2 bytes + 1 byte for each array count
            RetVal += 16    ' 2 guids
            RetVal += 16    ' 2 guids
            If FileItems IsNot Nothing Then
                For Each Item As MFTFileStatus In FileItems
                    RetVal += Item.ClassSize
                Next
            End If
            If VolumeItems IsNot Nothing Then
                For Each Item As MFTVolStats In VolumeItems
                    RetVal += Item.ClassSize
                Next
            End If
            If Alerts IsNot Nothing Then
                For Each Item As StatusAlert In Alerts
                    RetVal += Item.ClassSize
                Next
            End If
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Returns the next piece to send and shrinks this package by the items placed in it.
    ''' BytesAvail is the budget for the whole piece, header included.
    ''' </summary>
    Public Function MoveStatus(BytesAvail As Integer) As MFTFileStatusPkg
        ' MemberwiseClone is shallow: the clone starts out sharing these very list objects, until
        ' its fields are replaced below.
        Dim RetVal As MFTFileStatusPkg = MemberwiseClone()
        ' Clearing the bit on the original after cloning leaves it on the returned piece, so later
        ' pieces never repeat it.
        Flags = Flags And Not MFTFileStatusPkg_Flags.StartOfReply ' unset
        ' Inside this block, names with a leading dot refer to the clone being returned, and bare
        ' names refer to this original package.
        With RetVal
            ' Everything fits. The clone keeps the shared lists, and the original drops its
            ' references and resets its flags, so a further call yields only an empty, end-flagged
            ' piece.
            If ClassSize <= BytesAvail Then
                Alerts = Nothing
                FileItems = Nothing
                VolumeItems = Nothing
                Flags = MFTFileStatusPkg_Flags.None
                .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply    ' flag it
            Else
                ' Detach the clone from the shared lists, so its ClassSize below counts only the
                ' 36-byte header and the items added afterwards go into new lists.
                .Alerts = Nothing ' don't send any more alerts, as we are sending what we have
                .FileItems = Nothing
                .VolumeItems = Nothing
                ' Example: a budget of 200 minus the 36-byte header leaves 164 for items.
                BytesAvail -= .ClassSize
                ' Shared by all three loops, so the forced first item applies only once per piece.
                ' A zero or negative budget thus still moves exactly one item per call and the
                ' package drains.
                Dim TookAny As Boolean = False
                ' deal with the starting part of each
                ' add as many items to array as we can
                ' remove those we have done from the array
                If VolumeItems IsNot Nothing AndAlso VolumeItems.Count > 0 Then
                    .VolumeItems = New List(Of MFTVolStats)
                    Dim LastAdded As Integer = -1
                    For A As Integer = 0 To VolumeItems.Count - 1
                        Dim Item As MFTVolStats = VolumeItems(A)
                        Dim SizeNeeds As Integer = Item.ClassSize
                        ' The test is strict, so an item exactly equal to the remaining budget
                        ' waits. Example: with 164 left and files of 146 each, one file is taken
                        ' and 18 bytes remain. If the piece is still empty, its first item is taken
                        ' even when it alone needs the whole budget, so every piece carries something.
                        If SizeNeeds < BytesAvail OrElse Not TookAny Then
                            TookAny = True
                            .VolumeItems.Add(Item)
                            LastAdded = A
                            BytesAvail -= SizeNeeds
                        Else
                            Exit For
                        End If
                    Next
                    ' LastAdded stays -1 when an earlier list already filled the piece and this
                    ' list's first item does not fit. The clone then holds an empty list, not
                    ' Nothing, and nothing is removed.
                    If LastAdded >= 0 Then
                        VolumeItems.RemoveRange(0, LastAdded + 1)
                    End If
                End If
                ' Files use whatever budget the volumes left. A list that follows one which
                ' stopped early may still take its own items if they are small enough.
                If FileItems IsNot Nothing AndAlso FileItems.Count > 0 Then
                    .FileItems = New List(Of MFTFileStatus)
                    Dim LastAdded As Integer = -1
                    For A As Integer = 0 To FileItems.Count - 1
                        Dim Item As MFTFileStatus = FileItems(A)
                        Dim SizeNeeds As Integer = Item.ClassSize
                        ' TookAny may already be True from the volume loop, in which case the
                        ' first file must fit on its own.
                        If SizeNeeds < BytesAvail OrElse Not TookAny Then
                            TookAny = True
                            .FileItems.Add(Item)
                            LastAdded = A
                            BytesAvail -= SizeNeeds
                        Else
                            Exit For
                        End If
                    Next
                    If LastAdded >= 0 Then
                        FileItems.RemoveRange(0, LastAdded + 1)
                    End If
                End If
                ' Alerts come last and get only the leftover budget; any that do not fit stay in
                ' the original for the next call.
                If Alerts IsNot Nothing AndAlso Alerts.Count > 0 Then
                    .Alerts = New List(Of StatusAlert)
                    Dim LastAdded As Integer = -1
                    For A As Integer = 0 To Alerts.Count - 1
                        Dim Item As StatusAlert = Alerts(A)
                        Dim SizeNeeds As Integer = Item.ClassSize
                        If SizeNeeds < BytesAvail OrElse Not TookAny Then
                            TookAny = True
                            .Alerts.Add(Item)
                            LastAdded = A
                            BytesAvail -= SizeNeeds
                        Else
                            Exit For
                        End If
                    Next
                    If LastAdded >= 0 Then
                        Alerts.RemoveRange(0, LastAdded + 1)
                    End If
                End If
                ' The piece is final only when all three lists of the original are empty or
                ' Nothing. In that case the original's flags are reset, so no bit, including
                ' SubscribedStatus, lingers on the drained package.
                If (VolumeItems Is Nothing OrElse VolumeItems.Count = 0) Then
                    If (FileItems Is Nothing OrElse FileItems.Count = 0) Then
                        If (Alerts Is Nothing OrElse Alerts.Count = 0) Then
                            .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply    ' flag it
                            Flags = MFTFileStatusPkg_Flags.None
                        End If
                    End If
                End If
            End If
        End With
        ' The returned piece holds references to the same item objects that were removed from the
        ' original, not copies.
        Return RetVal
    End Function
End Class
