' Defines a contract message that carries only a Flags value marking reply boundaries; ToString
' returns a fixed label and ClassSize a constant 4.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports MELRADEXCommonLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.Text
Imports System.ServiceModel.Channels

'''<summary>Data class that represents the Statistics messages.</summary>
<DataContract()> _
Public Class MFTStatistics
  'Default ctor used in de-serialization only!
  Public Sub New()
  End Sub

#Region "Public Declarations"

  ''' <summary>
  ''' StartOfReply and EndOfReply are separate bits, so a single message can carry both as the value
  ''' 3.
  ''' </summary>
  <Flags()> _
  Public Enum MFTStatistics_Flags As Integer
    None = 0
    StartOfReply = 1
    EndOfReply = 2
  End Enum

#End Region

#Region "Public Properties"

  <DataMember(Order:=1)> _
  Public Property Flags As MFTStatistics_Flags

#End Region

#Region "Public Methods"

  Public Overrides Function ToString() As String
    Dim strBldr = New StringBuilder(2048)
    strBldr.Append("MFTStatistics ")

    Return strBldr.ToString
  End Function

#End Region

#Region "Utility Properties"
  Public ReadOnly Property ClassSize As Integer
    Get
      Dim nSize As Integer = 4            ' flags
      Return nSize
    End Get
  End Property

#End Region

End Class
