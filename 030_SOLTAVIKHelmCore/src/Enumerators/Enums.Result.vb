Namespace Enumerators

    ''' <summary>
    ''' The result codes DomainEngine passes to Result.SetResponse with its Domain resource keys.
    ''' </summary>
    Public Enum ResultCodeEnum As Integer
        Success = 1
        Failure = 2
        DomainSuccessInstall = 10
        DomainFailureInstall = 11
        DomainFailureLimitsReached = 12
        DomainFailurePrimaryNameServerNotFound = 13
        DomainFailureDnsServiceNotFound = 14
        DomainFailureIpAddressNotFound = 15
        DomainFailureMissingRecords = 16
        DomainSuccessBuildZone = 17
        DomainFailureBuildZone = 18
        DomainFailureLicence = 19
        DomainFailureStatus = 20
        DomainSuccessStatus = 21
    End Enum

End Namespace
