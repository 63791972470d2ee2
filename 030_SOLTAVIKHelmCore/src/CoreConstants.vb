''' <summary>
''' Names the core's files use for values every class shares: the module name passed to every log
''' call (Constants.AssemblyName under the other names the files give it), the translation file and
''' section of the core's messages, the result codes passed to Result.SetResponse, and the markers
''' of unset values.
''' </summary>
Friend Module CoreConstants

    ' The assembly name written at the head of each log line.
    Friend Const MODULE_NAME As String = Constants.AssemblyName
    Friend Const CORE_DLL_NAME As String = Constants.AssemblyName
    Friend Const HELM_CORE_DLL As String = Constants.AssemblyName
    Friend Const LOG_HEADER_NAME As String = Constants.AssemblyName
    Friend Const CORE_ASSEMBLY As String = Constants.AssemblyName
    Friend Const CoreAssemblyName As String = Constants.AssemblyName
    Friend Const AssemblyFileName As String = Constants.AssemblyName
    Friend Const AssemblyName As String = Constants.AssemblyName

    ' The translation file of the core's messages and its generic section.
    Friend Const RESOURCE_MANAGER As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
    Friend Const GENERIC_ERROR_GUID As String = RESOURCE_MANAGER
    Friend Const GENERIC_TOPIC_ID As String = RESOURCE_MANAGER
    Friend Const GENERIC_ERROR_SECTION As String = "Generic"
    Friend Const GENERIC_SUBJECT_NAME As String = "Generic"

    ' Result codes: 1 an exception or refused permission, 2 a stored procedure that succeeded, 3
    ' one that failed, 5 a demonstration login.
    Friend Const GENERIC_ERROR_CODE As Integer = 1
    Friend Const SECURITY_ERROR_CODE As Integer = 1
    Friend Const APPLICATION_ERROR_CODE As Integer = 5
    Friend Const CORE_GENERIC_ERROR As Integer = 1
    Friend Const CORE_SUCCESSFUL As Integer = 2
    Friend Const CORE_RECORDNOTRETRIEVED As Integer = 3
    Friend Const SUCCESSFUL_LIMIT_SAVE_CODE As Integer = 10
    Friend Const ERROR_LIMIT_SAVE_CODE As Integer = 11
    Friend Const NO_CHANGE_LIMIT_ERROR As Integer = 12

    ' The permission a message property's save and delete need.
    Friend Const PERMISSION_UPDATE_MESSAGE As String = "UpdateMessage"

    ' The id a plan cost has until it is stored.
    Friend Const PLANCOST_DEFAULT_NEW_PLANCOSTID As Integer = -1

    ''' <summary>
    ''' A date without its seconds, so the scheduler compares run times to the minute.
    ''' </summary>
    Friend Function RoundDate(ByVal Value As Date) As Date
        Return New Date(Value.Year, Value.Month, Value.Day, Value.Hour, Value.Minute, 0, Value.Kind)
    End Function

End Module

''' <summary>The translation files the core's messages are in.</summary>
Friend NotInheritable Class ComponentIDs
    Friend Const Geographical As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
End Class

''' <summary>The translation sections of the core's messages.</summary>
Friend NotInheritable Class ComponentArea
    Friend Const Generic As String = "Generic"
End Class

''' <summary>The markers of unset values the database holds.</summary>
Friend NotInheritable Class DatabaseConstants
    Friend Const DateFieldNull As Long = -777745684L
End Class

Friend NotInheritable Class WebsiteConfiguration
    Friend Const DB_NULL As String = "!$%NULL%$!"
End Class

Namespace Structures
    Friend NotInheritable Class VoidValue
        Friend Const VoidInteger As Integer = -777745684
        Friend Const VoidInteger64 As Long = -777745684L
    End Class
End Namespace

''' <summary>
''' The value of an extended limit: not set, or unlimited (Constants.UNLIMITED).
''' </summary>
Friend Enum ExtendedValueType As Long
    NotSet = -777745684L
    Unlimited = Constants.UNLIMITED
End Enum

''' <summary>
''' An extra feature bought through billing belongs to no plan template, so its PlanTemplateId
''' holds the unset marker.
''' </summary>
Friend Enum ExtraFeatureTypeEnum As Integer
    Billing = -777745684
End Enum

''' <summary>
''' The online service type of a Domain Service Extension: the extensions of a Domain's services
''' carry the Domain type.
''' </summary>
Friend Enum OnlineServiceTypeId As Integer
    SERVICE_EXTENSION = OnlineServiceType.Types.DOMAIN
End Enum

''' <summary>
''' The online service type codes under the name PlanTemplateEngine uses.
''' </summary>
Friend Enum CoreObjectType As Integer
    Domain = OnlineServiceType.Types.DOMAIN
End Enum

''' <summary>
''' The states of a scheduled task in its "success" attribute (Enumerators.TaskStatusEnum) under
''' the names the scheduler's files use.
''' </summary>
Friend Enum ScheduledTaskStatusEnum As Byte
    NotExecuted = Enumerators.TaskStatusEnum.SCHEDULED_TASK_AWAITING_EXECUTION
    Executing = Enumerators.TaskStatusEnum.SCHEDULED_TASK_EXECUTING
    CompletedSuccessfully = Enumerators.TaskStatusEnum.SCHEDULED_TASK_SUCCESSFUL
    CompletedWithErrors = Enumerators.TaskStatusEnum.SCHEDULED_TASK_FAILED
    Aborted = Enumerators.TaskStatusEnum.SCHEDULED_TASK_ABORTED
End Enum

Friend Enum OperationOutcomeEnum As Byte
    Past = Enumerators.TaskStatusEnum.SCHEDULED_TASK_AWAITING_EXECUTION
    InProgress = Enumerators.TaskStatusEnum.SCHEDULED_TASK_EXECUTING
    Aborted = Enumerators.TaskStatusEnum.SCHEDULED_TASK_ABORTED
End Enum

Friend Enum StatusReturned As Byte
    Aborted = Enumerators.TaskStatusEnum.SCHEDULED_TASK_ABORTED
End Enum

''' <summary>The return value of a stored procedure that succeeded.</summary>
Friend Enum ReturnValue As Integer
    OKAY = 0
End Enum

Friend Enum BillingResultCodeEnum As Integer
    Success = 0
End Enum

''' <summary>
''' How long a recurring transaction keeps its promotion: not at all, for the account's lifetime,
''' or for the promotion's duration.
''' </summary>
Friend Enum PromotionDurationTypeEnum As Integer
    None = 0
    LifeTimeOfCustomerAccount = 1
    TimeSpan = 2
End Enum

''' <summary>
''' The recurrence of a recurring transaction (Enumerators.RecurringTransactionIntervalEnum).
''' </summary>
Friend Enum RecurringTransactionRecurrenceTypeEnum As Byte
    Day = Enumerators.RecurringTransactionIntervalEnum.Days
    Week = Enumerators.RecurringTransactionIntervalEnum.Weeks
    Month = Enumerators.RecurringTransactionIntervalEnum.Months
    Year = Enumerators.RecurringTransactionIntervalEnum.Years
End Enum

' The result codes the files pass to Result.SetResponse, by the names each file gives them.

Friend Enum CoreMessages As Integer
    ErrorGeneral = 1
    SprocExecuteSuccess = 2
    SprocExecuteFailed = 3
End Enum

Friend Enum GenericMessages As Integer
    Generic_Exception = 1
    Generic_Success = 2
    Stored_Procedure_Exception = 3
End Enum

Friend Enum SuccessCodes As Integer
    Success = 2
End Enum

Friend Enum FailedCodes As Integer
    SPCallFailed = 3
End Enum

Friend Enum ErrorCodes As Integer
    GenericError = 1
    TaskExecutedSuccessfully = 2
    SQLServerException = 3
    InvalidRole = 4
    InvalidCountry = 5
End Enum

Friend Enum ResultCodes As Integer
    GenericError = 1
    SecurityWarning = 2
    GeographicalSuccessUpdate = 3
    GeographicalFailureUpdate = 4
    GeographicalSuccessRemove = 5
    GeographicalFailureRemove = 6
    GeographicalFailureAssign = 7
End Enum

Friend Enum LanguageCode As Integer
    GENERAL_EXCEPTION_MESSAGE = 1
    ACCOUNT_MESSAGE_SAVE_SUCCESS = 2
    ACCOUNT_MESSAGE_SAVE_FAILURE = 3
    ACCOUNT_MESSAGE_DELETE_SUCCESS = 4
    ACCOUNT_MESSAGE_DELETE_FAILURE = 5
    ACCOUNT_MESSAGES_SAVE_SUCCESS = 6
End Enum

Friend Enum LogicalContainer As Integer
    BusinessLogic = 1
    DataEntry = 2
    DataAccess = 3
End Enum

Friend Enum MessageType As Integer
    Information = 2
    [Error] = 3
    Confirmation = 4
    Delete = 5
End Enum

Friend Enum SystemFailureEnum As Integer
    General = 1
End Enum

Friend Enum SystemSuccessEnum As Integer
    NoChanges = 3
End Enum

Friend Enum BillingTransactionSuccessEnum As Integer
    Complete = 10
    Addition = 11
    Deletion = 12
End Enum

Friend Enum BillingTransactionFailureEnum As Integer
    ClosureFailure = 20
    AdditionFailure = 21
    DeletionFailure = 22
End Enum
