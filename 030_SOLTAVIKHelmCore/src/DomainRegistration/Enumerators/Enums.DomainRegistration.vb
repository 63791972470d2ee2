Namespace DomainRegistration.Enumerators

    ''' <summary>
    ''' Values start at 1, so a default of 0 matches no member.
    ''' </summary>
    Public Enum DomainRegistrationTypeEnum As Integer
        Registration = 1
        Transfer = 2
        Renewal = 3
        NoRegistrationAndTransfer = 4
        Register = Registration
        Renew = Renewal
    End Enum

    ''' <summary>
    ''' Integer-based so DoNotModify can be -1. Statuses are grouped by range: 1x completion, 2x
    ''' payment, 30-34 processing, 35-38 confirmation, 40-44 rejected, and 45 and 46 for final
    ''' states.
    ''' </summary>
    Public Enum DomainRegistrationStatusEnum As Integer
        DoNotModify = -1  ' do not use - place holder only (data will not be updated in this case)

        ' Active 
        Active = 1

        ' Awaiting Completion
        AwaitingNewRegistrationCompletion = 10
        AwaitingNewTransferCompletion = 11

        ' Awaiting Payment Status
        AwaitingRegistrationPayment = 20  ' check order
        AwaitingRenewalPayment = 21  ' check order
        AwaitingTransferPayment = 22  ' check order

        ' Awaiting Processing
        AwaitingRegistrationProcessing = 30
        AwaitingRenewalProcessing = 31
        AwaitingTransferProcessing = 32
        AwaitingInformationUpdateProcessing = 33
        AwaitingCancellationProcessing = 34

        ' Awaiting Confirmation
        AwaitingTransferConfirmation = 35
        AwaitingRegistrationConfirmation = 36
        AwaitingRenewalConfirmation = 37
        AwaitingCancellationConfirmation = 38

        ' Rejected by Registrar Info
        RegistrationRejectedByRegistrar = 40
        RenewalRejectedByRegistrar = 41
        TransferRejectedByRegistrar = 42
        CancellationRejectedByRegistrar = 43
        InformationUpdateRejectedByRegistrar = 44

        ' Transferred Out 
        TransferedOut = 45
        ' Cancelled
        Cancelled = 46
        ' Further statuses the code names.
        AwaitingNewRenewalCompletion = 12
        AwaitingNewCancellationCompletion = 13
        AwaitingRegistrarResponse = 29
        AwaitingInformationUpdateConfirmation = 39
        PendingRegistrationRejectedByRegistrar = 47
        RenewalFailed = 48
        CancellationFailed = 49
    End Enum

End Namespace
