' Stand-in for Helm's response assembly (SOLTAVIK.Helm.Response): the outcome of an operation and the
' numbered codes the core passes with it. The core's files name each outcome in several ways; every
' name here is one of three outcomes (0 success, 1 failure, 2 error), as their callers compare them.
Namespace SOLTAVIK.Helm.Response

    ''' <summary>The outcome of an operation. Success is 0.</summary>
    Public Enum ResponseStatus
        Success = 0
        Successful = Success
        OK = Success
        Okay = Success
        STATUS_SUCCESS = Success
        responseSuccess = Success
        NO_ERROR_RESPONSE = Success
        SuccessInformation = Success

        Failure = 1
        Fail = Failure
        Failed = Failure
        STATUS_FAILED = Failure
        FailureError = Failure
        GenericFailure = Failure
        DataFailure = Failure
        InternalFailure = Failure
        NotFound = Failure
        ValidatorError = Failure
        Warning = Failure
        ErrorInformation = Failure

        [Error] = 2
        SystemError = [Error]
        GeneralError = [Error]
        Generic_Exception = [Error]
        ERROR_RESPONSE = [Error]
        ResponseError = [Error]
        FatalError = [Error]
        NonFatalError = [Error]
        Exception = [Error]
    End Enum

    ''' <summary>Kinds of message a response carries, passed where a code is expected.</summary>
    Public Enum ResponseType
        Unknown = 0
        Success = 1
        Information = 2
        [Error] = 3
        NotAvailable = 4
        InvalidPermissions = 5
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseStatusDetail
        ExceptionOccurred = 1
        DataRetrieved = 2
        DataRetrievalFailed = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseKnowledgeCode
        Information = 1
        [Error] = 2
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseCode
        OK = 0
        GenericError = 1
        UnknownError = 2
        DatabaseCommandFailed = 3
        AccountSuccess = 4
        AccountError = 5
        BillingTaxError = 6
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseId
        Exception_Unexpected = 1
        DatabaseProcedureSuccess = 2
        DatabaseProcedureFailure = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseError
        Success = 0
        Generic = 1
        SQLError = 2
        DomainRegistrationError = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseModuleId
        Billing = 1
        CreditCard = 2
        DirectPayment = 3
        Licensing = 4
        PaymentGateway = 5
        Plugin = 6
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseEnumeration
        [Error] = 1
        AccessDenied = 2
        Created = 3
        Updated = 4
        DateRangeInvalid = 5
        DuplicateResource = 6
        ScheduledTaskCreate = 7
        ScheduledTaskNotCreated = 8
        ScheduledTaskNotFound = 9
        ScheduledTaskProgress = 10
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseIndex
        GenericError = 1
        SystemSuccess = 2
        CoreEngineOperationSuccess = 3
        CoreEngineRegisterServerExtensionNoFile = 4
        CoreEngineRegisterServerExtensionSuccess = 5
        CoreEngineUnregisterServerError = 6
        CoreEngineUnregisterServerExtensionFailure = 7
        CoreEngineUnregisterServerExtensionSuccess = 8
        CoreEngineUnregisterServerSuccess = 9
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseSeverity
        Success = 1
        Information = 2
        Confirmation = 3
        Failure = 4
        [Error] = 5
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseMessage
        ProcedureSuccessful = 1
        ProcedureFailure = 2
        MessageSuccess = 3
        MessageError = 4
        SecurityError = 5
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseKey
        SP_SUCCESS = 1
        SP_ERROR = 2
        GEN_EXCEPTION = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseRank
        Internal = 1
        External = 2
        System = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseMessagesEnum
        GenericError = 1
        LogicSuccess = 2
        LogicFailure = 3
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseErrorCode
        None = 0
        General = 1
        ProcedureFailure = 2
    End Enum

    ''' <summary>Codes of a response's message.</summary>
    Public Enum ResponseDetail
        GenericError = 1
        OperationNotRequired = 2
        BillingTaxRetrieved = 3
        BillingTaxSaveFailure = 4
        BillingTaxDeleted = 5
        BillingTaxDeleteFailure = 6
        BillingTaxDeleteFailureOtherAccountsAssigned = 7
        BillingTaxDeleteFailureRulesConfigured = 8
    End Enum

    ''' <summary>Codes of a response's message (the kind of advanced error).</summary>
    Public Enum AdvancedErrorType
        ConfirmationSuccess = 1
        MethodDeleted = 2
        Invalid = 3
        ConnectionError = 4
        CustomError = 5
        Unexpected = 6
    End Enum

    ''' <summary>Names of translation categories and files, passed where text is expected.</summary>
    Public NotInheritable Class ResponseModule
        Private Sub New()
        End Sub
        Public Const Generic As String = "Generic"
    End Class

    ''' <summary>Names of translation categories and files, passed where text is expected.</summary>
    Public NotInheritable Class ResponseComponent
        Private Sub New()
        End Sub
        Public Const Generic As String = "Generic"
    End Class

    ''' <summary>Values shared by the response types.</summary>
    Public Module ResponseConstants
        ''' <summary>What a stored procedure returns when it succeeds.</summary>
        Public Const ProcedureReturnValueIfSuccessful As Integer = 0
    End Module

End Namespace
