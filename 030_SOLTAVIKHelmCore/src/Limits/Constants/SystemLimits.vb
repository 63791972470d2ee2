' Groups limit names as string constants, so code can name each limit through one shared literal;
' a Limit's Key begins with its name, so each distinct string here names a separate limit.
Namespace Limits.Constants
    ''' <summary>
    ''' Its members are Const, so their values are compiled into calling assemblies, and changing
    ''' one needs those callers rebuilt.
    ''' </summary>
    Public NotInheritable Class SystemLimits

        '/////////////////////////////////////////////////////////////////////////
        '// General Constants                                                   //
        '/////////////////////////////////////////////////////////////////////////
        Public Const MAX_DOMAINS As String = "MaxDomains"
        Public Const MAX_DOMAIN_ALIAS As String = "MaxDomainAlias"
        Public Const MAX_IP_ADDRESSES As String = "MaxIpAddresses"
        Public Const MAX_PARKED_DOMAINS As String = "MaxParkedDomains"
        Public Const MAX_SUB_DOMAINS As String = "MaxSubDomains"
        Public Const MAX_TOTAL_BANDWIDTH As String = "MaxTotalBandwidth"
        Public Const MAX_TOTAL_DISKSPACE As String = "MaxTotalDiskspace"

        '/////////////////////////////////////////////////////////////////////////
        '// Windows Hosting Provider Constants                                  //
        '/////////////////////////////////////////////////////////////////////////
        Public Const MAX_BANDWIDTH As String = "MaxBandwidth"
        ''' <summary>
        ''' Differs from MAX_TOTAL_DISKSPACE only by the missing Total, so the two remain separate
        ''' limits.
        ''' </summary>
        Public Const MAX_DISKSPACE As String = "MaxDiskspace"

    End Class
End Namespace
