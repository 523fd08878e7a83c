''' <summary>
''' The client side of the agents' services: one ComServiceItem per computer, found by its name in
''' upper case. The item of this computer is made with the set.
''' </summary>
Public Class ComServiceSet
    Private ReadOnly m_Items As New Dictionary(Of String, ComServiceItem)

    Public Sub New(cMELRADEX As MELRADEXCommon)
        Me.LocalServiceItem = FindOrCreateServiceItem(MachineName.LocalMachineName, "", MFTEnums.AgentConfig_Flags.None)
    End Sub

    Public ReadOnly Property LocalServiceItem As ComServiceItem

    Public Function FindOrCreateServiceItem(ComputerName As String, AccessName As String, Flags As MFTEnums.AgentConfig_Flags) As ComServiceItem
        SyncLock m_Items
            Dim Item As ComServiceItem = Nothing
            If Not m_Items.TryGetValue(ComputerName.ToUpperInvariant, Item) Then
                Item = New ComServiceItem(ComputerName)
                m_Items.Add(Item.ComServerNameUpper, Item)
            End If
            Return Item
        End SyncLock
    End Function

    Public Sub RemoveComServiceItem(Item As ComServiceItem)
        SyncLock m_Items
            m_Items.Remove(Item.ComServerNameUpper)
        End SyncLock
    End Sub
End Class
