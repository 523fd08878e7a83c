Option Explicit On

''' <summary>Columns of the tables that the master's job definitions carry to a Sync Endpoint (SyncEndpointGlobals.PerformLocalUpdates).</summary>
Partial Public Class DBTables
    Partial Public Class SchedulesRow
        ''' <summary>
        ''' The column is read by name, so the row's table must have an AlertThreshold column or the
        ''' lookup throws. DBNull reads as 0, and CType converts the stored value, so a value
        ''' outside Short range throws OverflowException.
        ''' </summary>
        Public Property AlertThreshold() As Short
            Get
                Return If(Me.IsNull("AlertThreshold"), 0, CType(Me("AlertThreshold"), Short))
            End Get
            Set(value As Short)
                Me("AlertThreshold") = value
            End Set
        End Property

        ''' <summary>
        ''' DBNull reads as an empty string, the same as a stored empty id.
        ''' </summary>
        Public Property AlertUserId() As String
            Get
                Return If(Me.IsNull("AlertUserId"), "", CType(Me("AlertUserId"), String))
            End Get
            Set(value As String)
                Me("AlertUserId") = value
            End Set
        End Property
    End Class

    Partial Public Class ServersRow
        Public Property ClientCert() As String
            Get
                Return If(Me.IsNull("ClientCert"), "", CType(Me("ClientCert"), String))
            End Get
            Set(value As String)
                Me("ClientCert") = value
            End Set
        End Property

        ''' <summary>
        ''' This follows the same pattern as AlertThreshold: DBNull reads as 0 and the value is
        ''' converted to Short.
        ''' </summary>
        Public Property EventLogLevel() As Short
            Get
                Return If(Me.IsNull("EventLogLevel"), 0, CType(Me("EventLogLevel"), Short))
            End Get
            Set(value As Short)
                Me("EventLogLevel") = value
            End Set
        End Property
    End Class

    Partial Public Class RootPathsRow
        ''' <summary>
        ''' A DBNull RootSetId reads as 0, so 0 cannot be told apart from an unset value.
        ''' </summary>
        Public Property RootSetId() As Integer
            Get
                Return If(Me.IsNull("RootSetId"), 0, CType(Me("RootSetId"), Integer))
            End Get
            Set(value As Integer)
                Me("RootSetId") = value
            End Set
        End Property
    End Class

    Partial Public Class SmtpProfilesRow
        Public Property ConnectionName() As String
            Get
                Return If(Me.IsNull("ConnectionName"), "", CType(Me("ConnectionName"), String))
            End Get
            Set(value As String)
                Me("ConnectionName") = value
            End Set
        End Property

        Public Property ConnectionName2() As String
            Get
                Return If(Me.IsNull("ConnectionName2"), "", CType(Me("ConnectionName2"), String))
            End Get
            Set(value As String)
                Me("ConnectionName2") = value
            End Set
        End Property
    End Class

    Partial Public Class AgentConfigsRow
        ''' <summary>
        ''' These three columns are added at the end of AgentConfigsDataTable.InitClass, at indexes
        ''' 9 to 11. AddAgentConfigsRow sets only nine values through ItemArray, so on a row it
        ''' creates these stay DBNull and read as 0 until they are set here.
        ''' </summary>
        Public Property LimitBytesPerMS() As Single
            Get
                Return If(Me.IsNull("LimitBytesPerMS"), 0, CType(Me("LimitBytesPerMS"), Single))
            End Get
            Set(value As Single)
                Me("LimitBytesPerMS") = value
            End Set
        End Property

        ''' <summary>
        ''' A result of 0 may mean either DBNull or a stored 0.
        ''' </summary>
        Public Property LimitPercentOfNet() As Single
            Get
                Return If(Me.IsNull("LimitPercentOfNet"), 0, CType(Me("LimitPercentOfNet"), Single))
            End Get
            Set(value As Single)
                Me("LimitPercentOfNet") = value
            End Set
        End Property

        ''' <summary>
        ''' The column is typed Short, so values above 32767 cannot be stored.
        ''' </summary>
        Public Property TimeoutSeconds() As Short
            Get
                Return If(Me.IsNull("TimeoutSeconds"), 0, CType(Me("TimeoutSeconds"), Short))
            End Get
            Set(value As Short)
                Me("TimeoutSeconds") = value
            End Set
        End Property
    End Class
End Class
