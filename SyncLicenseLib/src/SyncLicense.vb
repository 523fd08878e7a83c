''' <summary>
''' The product's licences as a program meets them: the licences stored in the database's Licenses
''' table are in force only once they are verified. No verifier of the product's licences is part of
''' this build, so no stored licence is verified: each one is refused, and none is in force.
''' </summary>
Public Class SyncLicense
    Implements IDisposable

    Private ReadOnly m_Common As MELRADEXCommon
    Private ReadOnly m_SyncCommon As SyncCommonLib.SyncCommon

    ''' <param name="Owner">The window the licences are shown over; Nothing for none.</param>
    Public Sub New(cMELRADEX As MELRADEXCommon, cSyncCommon As SyncCommonLib.SyncCommon, ServiceSet As MELRADEXComServiceSetLib.ComServiceSet,
                   ServerSet As QuaroTo.MELRADEXServerSet, Owner As Object)
        m_Common = cMELRADEX
        m_SyncCommon = cSyncCommon
    End Sub

    ''' <summary>Shows the licences in force, and each stored licence that is refused.</summary>
    Public Sub DisplayActive()
        Dim Proc As Integer
        Try
            Proc = m_Common.MELRADEX_RoutinePush("SyncLicense.DisplayActive", -2)
            With m_SyncCommon.cSyncDBAccess
                .DataAdapterInit(.Tables.Licenses, False)
                .DataAdapterFill(.Tables.Licenses)
                Dim Text As New Text.StringBuilder(String.Format("{0}: 0 licenses in force.", m_Common.ProductName))
                For Each Row As DataRow In .Tables.Licenses.Rows
                    Text.AppendLine().AppendFormat("License {0} refused: it can't be verified.", Row("LicenseId"))
                Next
                .DataAdapterFree(.Tables.Licenses)
                m_Common.MELRADEXMsgBox(Text.ToString)
            End With
        Finally
            m_Common.MELRADEX_RoutinePop(Proc)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
