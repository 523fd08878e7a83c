Option Explicit On

''' <summary>Names of this machine as the trace and the agents show them.</summary>
Public Class MachineName
    Public ReadOnly Property ComputerName As String
    Public ReadOnly Property ComputerNameUpper As String
        Get
            Return ComputerName.ToUpperInvariant
        End Get
    End Property

    ''' <summary>The name the trace and the messages show.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return ComputerName
        End Get
    End Property

    Public Sub New(ComputerName As String)
        Me.ComputerName = ComputerName
    End Sub

    Public Shared ReadOnly Property LocalMachine As New MachineName(Environment.MachineName)

    Public Shared ReadOnly Property LocalMachineName As String
        Get
            Return LocalMachine.ComputerName
        End Get
    End Property

    ''' <summary>Name of the cluster this machine serves; with no cluster, the machine's own name.</summary>
    Public Shared ReadOnly Property LocalMachineClusterName As String
        Get
            Return LocalMachine.ComputerName
        End Get
    End Property
End Class
