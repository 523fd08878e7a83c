Partial Public Class MELRADEXEnums
    ''' <summary>The property page an object change opens: the kind of object that changed.</summary>
    Public Enum PropertyPageTypes
        None = 0
        Schedule = 1
        GroupSchedule = 2
        Monitor = 3
        Relations = 4
        TestOptions = 5
        Scheduler = 6
        pgScheduler = 7
        pgSourceGeneral = 8
        pgMonitors = 9
    End Enum
End Class
