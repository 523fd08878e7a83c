' Declares module-level state for the SyncFiles partial module: a constant name string and two
' private Boolean flags, which both start out False until assigned.
Imports MELRADEXEnumLib
Imports SyncLicenseLib
Imports DorleTra
Imports System.DirectoryServices
Imports SyncObjSecurityLib
Imports ZendaTec
Imports SyncDBLib
Imports System.Transactions
Imports SyncCommonLib
Imports SyncUtilLib
Imports MELRADEXDBLib4
Imports System.Security
Imports System.Security.AccessControl

Partial Module SyncFiles

    Private Const ModuleName As String = "SyncFiles"
    Private m_SourceSecurityError As Boolean

    Private m_GeneratedRename As Boolean
End Module
