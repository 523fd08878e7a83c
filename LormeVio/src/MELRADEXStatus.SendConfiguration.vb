' Merges a configuration passed in as a string into the shared agent configuration file for this
' product version, and reports any failure as returned exception data instead of throwing. The
' incoming text is parsed and validated, and the existing shared file is loaded and validated. The
' first incoming source database replaces any previous row with the same GUID, and every incoming
' service and agent row is appended. The merged set is written to a temporary file that then
' replaces the shared file, all bracketed by a routine push and pop.
#Region "Imports"

Imports System.ServiceModel

Imports ZendaTec
Imports DorleTra
Imports MELRADEXDBLib4
Imports AltaNix.MELRADEXServiceBase
Imports ValriRiaLib

#End Region 'Imports

Partial Public Class MELRADEXStatus
	Inherits AltaNix.MELRADEXServiceBase
	Implements IMELRADEXStatus, IDisposable


#Region "Shared Interface"


#Region "Private Module Data"

#End Region 'Private Module Data

#Region "Public Methods"

	''' <summary>
	''' Returns Nothing on success; otherwise returns the caught exception wrapped in
	''' MELRADEXExceptionData.
	''' </summary>
	Public Function SendConfiguration(ByVal Config As String) As MELRADEXExceptionData Implements IMELRADEXStatus.SendConfiguration
		Dim ex As Exception = Nothing

		Dim iStack As Integer
		Try
			cMELRADEX.LogTaskId = m_ServiceLogTaskId

			iStack = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendConfiguration", -2)

			Dim SharedConfigFilename As String = cMELRADEX.SharedDataFolderForProductVersion & "MELRADEXComServiceAgent.config"
			' The folder must exist before the temporary file is written into it.
			If Not IO.Directory.Exists(cMELRADEX.SharedDataFolderForProductVersion) Then
				IO.Directory.CreateDirectory(cMELRADEX.SharedDataFolderForProductVersion)
			End If

			If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Merging configuration into " & SharedConfigFilename & Environment.NewLine & Config, True, True)

			Dim cSvcConfigUnMerge As DBAgentConfig = m_clsValriRia.ReadAndValidateDB(Config, False, "")
			cSvcConfigUnMerge.AcceptChanges()

			Dim cSvcConfigPrevious As New DBAgentConfig
			' Constraints are off while the file loads so that it can be read at all; turning them
			' back on raises an error if the loaded rows break them.
			cSvcConfigPrevious.EnforceConstraints = False
			' A missing shared file leaves the previous configuration empty. Every failure here is
			' caught and returned as exception data.
			If IO.File.Exists(SharedConfigFilename) Then cSvcConfigPrevious.ReadXml(SharedConfigFilename)
			cSvcConfigPrevious.EnforceConstraints = True

			' All previous rows become Unchanged here, so the Delete calls below only mark rows as
			' deleted and leave the collection intact while it is enumerated.
			cSvcConfigPrevious.AcceptChanges()

			m_clsValriRia.ValidateConfigDB(cSvcConfigPrevious)

			' Only the first incoming source database is used; an empty table makes this index
			' throw, which ends in the Catch.
			Dim UnmergedLocalDatabase As DBAgentConfig.SourceDatabasesRow = cSvcConfigUnMerge.SourceDatabases(0)

			For Each dbRow As DBAgentConfig.SourceDatabasesRow In cSvcConfigPrevious.SourceDatabases.Rows
				If dbRow.DBGUID = UnmergedLocalDatabase.DBGUID Then dbRow.Delete()
			Next dbRow
			' This drops the rows marked deleted, so a GUID match is replaced rather than
			' duplicated.
			cSvcConfigPrevious.AcceptChanges()

			'Update the source database row to ensure the DBDateZero is correct
			Dim newSourceConfirmationRow As DBAgentConfig.SourceDatabasesRow
			' The replacement row copies the incoming values but always sets DBDateZero to 1
			' January 1900.
			newSourceConfirmationRow = cSvcConfigPrevious.SourceDatabases.NewSourceDatabasesRow
			newSourceConfirmationRow.AlterDate = UnmergedLocalDatabase.AlterDate
			newSourceConfirmationRow.DBDateZero = New Date(1900, 1, 1)
			newSourceConfirmationRow.DBGUID = UnmergedLocalDatabase.DBGUID
			newSourceConfirmationRow.Description = UnmergedLocalDatabase.Description
			newSourceConfirmationRow.Flags = UnmergedLocalDatabase.Flags
			newSourceConfirmationRow.SchemaVersion = UnmergedLocalDatabase.SchemaVersion
			cSvcConfigPrevious.SourceDatabases.AddSourceDatabasesRow(newSourceConfirmationRow)

			' Incoming service rows are appended as new rows; previous service rows are not
			' matched or removed.
			For Each cSvcConfRowU As DBAgentConfig.ServiceConfigsRow In cSvcConfigUnMerge.ServiceConfigs.Rows
				Dim cSvcConfRowO As DBAgentConfig.ServiceConfigsRow = cSvcConfigPrevious.ServiceConfigs.NewServiceConfigsRow
				cSvcConfRowO.AlterDate = cSvcConfRowU.AlterDate
				cSvcConfRowO.AlterUser = cSvcConfRowU.AlterUser
				cSvcConfRowO.ComputerName = cSvcConfRowU.ComputerName
				cSvcConfRowO.DBGUID = cSvcConfRowU.DBGUID
				cSvcConfRowO.Flags = cSvcConfRowU.Flags
				cSvcConfRowO.MaxDiskBusy = cSvcConfRowU.MaxDiskBusy
				cSvcConfRowO.MaxFileCopies = cSvcConfRowU.MaxFileCopies
				cSvcConfRowO.SystemLimitBytesPerMS = cSvcConfRowU.SystemLimitBytesPerMS
				cSvcConfRowO.SystemLimitPercentOfNet = cSvcConfRowU.SystemLimitPercentOfNet

				cSvcConfRowO.ServerId = cSvcConfRowU.ServerId
				cSvcConfRowO.ServiceConfigId = cSvcConfRowU.ServiceConfigId
				cSvcConfRowO.SID = cSvcConfRowU.SID
				cSvcConfRowO.TracePath = cSvcConfRowU.TracePath

				cSvcConfigPrevious.ServiceConfigs.AddServiceConfigsRow(cSvcConfRowO)
			Next cSvcConfRowU

			' Agent rows are appended the same way, field by field.
			For Each cAgentConfRowU As DBAgentConfig.AgentConfigsRow In cSvcConfigUnMerge.AgentConfigs.Rows
				Dim cAgentConfRowO As DBAgentConfig.AgentConfigsRow = cSvcConfigPrevious.AgentConfigs.NewAgentConfigsRow
				cAgentConfRowO.ListenAccessName = cAgentConfRowU.ListenAccessName
				cAgentConfRowO.AgentConfigId = cAgentConfRowU.AgentConfigId
				cAgentConfRowO.AlterDate = cAgentConfRowU.AlterDate
				cAgentConfRowO.AlterUser = cAgentConfRowU.AlterUser
				cAgentConfRowO.BindingType = cAgentConfRowU.BindingType
				cAgentConfRowO.EncryptionType = cAgentConfRowU.EncryptionType
				cAgentConfRowO.Flags = cAgentConfRowU.Flags
				cAgentConfRowO.LimitBytesPerMS = cAgentConfRowU.LimitBytesPerMS
				cAgentConfRowO.LimitPercentOfNet = cAgentConfRowU.LimitPercentOfNet
				cAgentConfRowO.PortNumber = cAgentConfRowU.PortNumber
				cAgentConfRowO.ServiceConfigId = cAgentConfRowU.ServiceConfigId
				cAgentConfRowO.TimeoutSeconds = cAgentConfRowU.TimeoutSeconds
				cSvcConfigPrevious.AgentConfigs.AddAgentConfigsRow(cAgentConfRowO)
			Next cAgentConfRowU

			cSvcConfigPrevious.AcceptChanges()
			Dim NewXMLConfigTemp As String = SharedConfigFilename & ".tmp"
			' A temporary file left by an earlier failed run is cleared first.
			If IO.File.Exists(NewXMLConfigTemp) Then IO.File.Delete(NewXMLConfigTemp)
			MELRADEXAdoNet.ForceAllUTCTimes(cSvcConfigPrevious)
			' IgnoreSchema writes data only, so the file is read back against the typed
			' DBAgentConfig schema.
			cSvcConfigPrevious.WriteXml(NewXMLConfigTemp, Data.XmlWriteMode.IgnoreSchema)
			' The shared file is only replaced after the temporary write succeeds, so a failed
			' write leaves the old file in place.
			If IO.File.Exists(SharedConfigFilename) Then IO.File.Delete(SharedConfigFilename)
			IO.File.Move(NewXMLConfigTemp, SharedConfigFilename)

		Catch exT As Exception
			' The error is reported here and kept for the return value instead of being rethrown.
			MELRADEXMsgManager4.MELRADEX_AssertNotify(exT, "", "", MsgBoxStyle.Critical)

			ex = exT

		Finally
			' Runs on success and failure, balancing the earlier push.
			cMELRADEX.MELRADEX_RoutinePop(iStack)
		End Try

		Return If(ex Is Nothing, Nothing, New MELRADEXExceptionData(ex))
	End Function

#End Region 'Public Methods

#End Region 'Shared Interface

End Class 'MELRADEXStatus
