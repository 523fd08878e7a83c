''' <summary>The licences in force of each product, summed up: the seats, servers and usage limits
''' that the licences grant, and what a run has used of them.</summary>
Partial Public Class MELRADEXLicense
    ''' <summary>What the licences in force grant one product, and its use so far.</summary>
    Public Class MELRADEX_LicenseSummary
        Public Servers As Integer
        Public Workstations As Integer
        Public UsedServers As Integer
        Public UsedWrksta As Integer
        ''' <summary>Usage limits: 1 the bytes copied, 2 the files copied, 3 a third measure; each for one
        ''' file (Each) and in all (Total), with the total used so far (TotalCurrent). 0 is no limit.</summary>
        Public Limit1Each As Decimal
        Public Limit1Total As Decimal
        Public Limit1TotalCurrent As Decimal
        Public Limit2Each As Decimal
        Public Limit2Total As Decimal
        Public Limit2TotalCurrent As Decimal
        Public Limit3Each As Decimal
        Public Limit3Total As Decimal
        ''' <summary>True when usage has changed since the licences were last saved.</summary>
        Public UpdatePending As Boolean
    End Class

    Private ReadOnly m_Summaries As New Dictionary(Of Integer, MELRADEX_LicenseSummary)

    ''' <summary>The summary of ProductId; a product without a licence in force grants nothing.</summary>
    Public Function LicenseSummary(ProductId As Integer) As MELRADEX_LicenseSummary
        SyncLock m_Summaries
            If Not m_Summaries.ContainsKey(ProductId) Then m_Summaries(ProductId) = New MELRADEX_LicenseSummary
            Return m_Summaries(ProductId)
        End SyncLock
    End Function
End Class
