''' <summary>
''' The product's licences as a program meets them: the licences stored in the database's Licenses
''' table are in force only once they are verified. No verifier of the product's licences is part of
''' this build, so no stored licence is verified: each one is refused, and none is in force.
''' </summary>
Public Class SyncLicense
    Implements IDisposable

    Private ReadOnly m_Common As MELRADEXCommon
    Private ReadOnly m_SyncCommon As SyncCommonLib.SyncCommon

    ''' <summary>The seats, servers and usage limits the licences in force grant each product.</summary>
    Public ReadOnly Property cMELRADEXLicense As New MELRADEXLicenseLib4.MELRADEXLicense
    ''' <summary>Raised when the licences are checked against a remote computer's details.</summary>
    Public Event GettingServerInfo(ServerName As String)

    ''' <param name="Owner">The window the licences are shown over; Nothing for none.</param>
    Public Sub New(cMELRADEX As MELRADEXCommon, cSyncCommon As SyncCommonLib.SyncCommon, ServiceSet As MELRADEXComServiceSetLib.ComServiceSet,
                   ServerSet As QuaroTo.MELRADEXServerSet, Owner As Object)
        m_Common = cMELRADEX
        m_SyncCommon = cSyncCommon
    End Sub

    ''' <summary>Shows the licences in force, and each stored licence that is refused.</summary>
    Public Sub DisplayActive()
        m_Common.MELRADEXMsgBox(DisplayLicenses())
    End Sub

    ''' <summary>The licences in force, and each stored licence that is refused, as text.</summary>
    Public Function DisplayLicenses() As String
        Dim Proc As Integer
        Try
            Proc = m_Common.MELRADEX_RoutinePush("SyncLicense.DisplayLicenses", -2)
            With m_SyncCommon.cSyncDBAccess
                .DataAdapterInit(.Tables.Licenses, False)
                .DataAdapterFill(.Tables.Licenses)
                Dim Text As New Text.StringBuilder(String.Format("{0}: 0 licenses in force.", m_Common.ProductName))
                For Each Row As DataRow In .Tables.Licenses.Rows
                    Text.AppendLine().AppendFormat("License {0} refused: it can't be verified.", Row("LicenseId"))
                Next
                .DataAdapterFree(.Tables.Licenses)
                Return Text.ToString
            End With
        Finally
            m_Common.MELRADEX_RoutinePop(Proc)
        End Try
    End Function

    ''' <summary>Reads the stored licences of the database the arguments name (the open one here) and
    ''' puts in force those that are verified; each one is refused, so every product's summary grants nothing.</summary>
    Public Sub LoadLicenses(JetPath As String, SQLServer As String, SQLFailoverPartner As String, SQLDBName As String, Register1 As String, Register2 As String)
        Dim Proc As Integer
        Try
            Proc = m_Common.MELRADEX_RoutinePush("SyncLicense.LoadLicenses", -2)
            With m_SyncCommon.cSyncDBAccess
                .DataAdapterInit(.Tables.Licenses, False)
                .DataAdapterFill(.Tables.Licenses)
                For Each Row As DataRow In .Tables.Licenses.Rows
                    m_Common.cMELRADEXLog.InsertMsg(String.Format("License {0} refused: it can't be verified.", Row("LicenseId")), True, True)
                Next
                .DataAdapterFree(.Tables.Licenses)
            End With
        Finally
            m_Common.MELRADEX_RoutinePop(Proc)
        End Try
    End Sub

    ''' <summary>Reads the licences again (LoadLicenses) from the database the names give, the open one
    ''' when they are empty. With no licence in force none can fail, so ErrorNumber and ErrorText are left as they are.</summary>
    Public Sub GetLicenses(Prompt As Boolean, Force As Boolean, JetPath As String, SQLServer As String, SQLFailoverPartner As String, SQLDBName As String,
                           Register1 As String, Register2 As String, ByRef ErrorNumber As Integer, ShowErrors As Boolean, Owner As Object,
                           ProductName As String, ByRef ErrorText As String)
        LoadLicenses(JetPath, SQLServer, SQLFailoverPartner, SQLDBName, Register1, Register2)
    End Sub

    ''' <summary>Checks the stored licences again after the servers changed; True when one is verified,
    ''' which none is.</summary>
    Public Function VerifyLicense(ByRef ChangesMade As Boolean, JetPath As String, SQLServer As String, SQLFailoverPartner As String, SQLDBName As String,
                                  Register1 As String, Register2 As String, SaveChanges As Boolean) As Boolean
        LoadLicenses(JetPath, SQLServer, SQLFailoverPartner, SQLDBName, Register1, Register2)
        Return False
    End Function

    ''' <summary>Writes the usage counted against the licences in force to their rows; with none in
    ''' force there is nothing to write.</summary>
    Public Sub SaveLicenseChanges(ByRef Index1 As Integer, ByRef Index2 As Integer, bForce As Boolean, ReleaseAll As Boolean)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
