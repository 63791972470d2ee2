' Stand-in for Helm's base assembly (SOLTAVIK.Base.Enumerators): what a change does to a limit's usage, and
' how a method's limit is checked. The core's files name each action in several ways; a name is put on the
' value whose work its callers do (PlanLimit's Reset and PackageLimit's OverwriteEvaluate do Add's,
' Overwrite, Replace and SelfSet do Set's, a service extension method's limit is checked as a service
' method's SinglePoint one, and SinglePoint and Enforce pair with Add and Use).
Namespace SOLTAVIK.Base.Enumerators

    Public Enum LimitActionType As Byte
        ''' <summary>Stores the value as the usage and passes the change on as an increment or decrement;
        ''' checked as "one more would pass the limit".</summary>
        Add = 0
        AddData = Add
        Reset = Add
        OverwriteEvaluate = Add
        SinglePoint = Add
        ServiceExtensionMethod = Add
        ''' <summary>Stores the value as the usage.</summary>
        [Set] = 1
        SetUsage = [Set]
        Overwrite = [Set]
        Replace = [Set]
        SelfSet = [Set]
        NotApplicable = [Set]
        Uninstall = [Set]
        ''' <summary>Adds the value to the usage.</summary>
        Increment = 2
        Increase = Increment
        ''' <summary>Takes the value from the usage.</summary>
        Decrement = 3
        Deletion = Decrement
        Release = Decrement
        ''' <summary>Checked as "the usage may pass the limit only while nothing uses it".</summary>
        Override = 4
        Enforce = Override
        Use = Override
        ''' <summary>Left to the provider.</summary>
        PassThrough = 5
        PassThroughToHsp = PassThrough
        None = 6
    End Enum

End Namespace
