''' <summary>
''' The client side of the agents' services: one ComServiceItem per computer, found by its name in
''' upper case. The item of this computer is made with the set. The agents' listen ports come from
''' the agent configuration, which the set reads when it is made.
''' </summary>
Partial Public Class ComServiceSet
    Implements IDisposable

    Private ReadOnly m_Items As New Dictionary(Of String, ComServiceItem)
    Friend ReadOnly m_Common As MELRADEXCommon
    Friend ReadOnly m_Config As ValriRiaLib.ValriRia

    Public Sub New(cMELRADEX As MELRADEXCommon)
        Me.m_Common = cMELRADEX
        Me.m_Config = New ValriRiaLib.ValriRia(cMELRADEX)
        Me.LocalServiceItem = FindOrCreateServiceItem(MachineName.LocalMachineName, "", MFTEnums.AgentConfig_Flags.None)
    End Sub

    Public ReadOnly Property LocalServiceItem As ComServiceItem

    ''' <summary>The agent configuration the set reads.</summary>
    Public ReadOnly Property clsValriRia As ValriRiaLib.ValriRia
        Get
            Return m_Config
        End Get
    End Property

    ''' <summary>How the agents' status services that this program reaches are to trace.</summary>
    Public Property TraceStatusServices As RequestTrace.RequestTypes

    ''' <summary>What the program's trace records besides its lines.</summary>
    Public Property LogDetailLevel As MELRADEXEnums.LogDetailLevels

    ''' <param name="AccessName">The name or address the computer is reached by; empty for its name.</param>
    Public Function FindOrCreateServiceItem(ComputerName As String, Optional AccessName As String = "", Optional Flags As MFTEnums.AgentConfig_Flags = 0) As ComServiceItem
        SyncLock m_Items
            Dim Item As ComServiceItem = Nothing
            If Not m_Items.TryGetValue(ComputerName.ToUpperInvariant, Item) Then
                Item = New ComServiceItem(Me, ComputerName, AccessName, Flags)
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

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock m_Items
            m_Items.Clear()
        End SyncLock
    End Sub
End Class
