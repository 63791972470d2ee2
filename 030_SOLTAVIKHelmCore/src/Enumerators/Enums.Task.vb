Namespace Enumerators

    ''' <summary>
    ''' Friend, so this is usable only inside this assembly.
    ''' </summary>
    Friend Enum TaskTypeEnum As Byte
        Service = 0
        ServerExtension = 1
        ServiceExtension = 2 ' not implemented - depencency issue probably (ProviderServiceExtension, ProviderServiceExtensionSpace and all the ones in its hierarchy)
        Server = 3
        Provider = 4
        OnlineServiceService = 5
        OnlineServiceServiceExtension = 6
        ServiceBackup = 7
        OnlineServiceServiceBackup = 8
    End Enum

    ' only the below ones are available when manually setting task parameters
    Public Enum ScheduledTaskIntervalEnum As Byte
        Minutes = 0  ' not used
        Hours = 1
        Days = 2
        Weeks = 3
        Months = 4
    End Enum


    ''' <summary>
    ''' Values run from 26 to 30, not from 0. A default-initialised TaskStatusEnum is 0 and matches
    ''' no member.
    ''' </summary>
    Public Enum TaskStatusEnum As Byte
        SCHEDULED_TASK_ABORTED = 26
        SCHEDULED_TASK_AWAITING_EXECUTION = 27
        SCHEDULED_TASK_SUCCESSFUL = 28
        SCHEDULED_TASK_FAILED = 29
        SCHEDULED_TASK_EXECUTING = 30
    End Enum

End Namespace
