' Reads provider definitions from a remote server and keeps the local database and web interface
' files in step with them. The definitions cover identity, properties, limits and methods. Remote
' reads each queue one named broker task through CoreEngine, wait for it, and parse the XML the
' broker returns into the ByRef collection or object the caller supplied. Database writes go
' through Helm4DB stored-procedure wrappers on a connection opened per call from the HelmData
' connection string. UpdateProvider saves the provider row through Save before it reconciles
' methods and parameters. UpdateProviderInterface uses GetProviderInterfaceLocation to decide
' whether DistributeProviderFiles must fetch and redistribute the interface archive.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Text
Imports System.Data.SqlClient
Imports SOLTAVIK.Base
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Base.OnlineService
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only Shared members and a shared constructor, so it is used without creating an instance.
''' Friend scope limits it to this assembly, and NotInheritable stops other classes from deriving
''' from it.
''' </summary>
Friend NotInheritable Class ProviderEngine

    ''' <summary>
    ''' Passed as the class argument to every Log.Debug and Log.Error call in this class, so all
    ''' entries from these methods carry the same class label.
    ''' </summary>
    Private Const ClassName As String = "ProviderEngine"

    ''' <summary>
    ''' Runs once, before the first use of any Shared member of the class. It only writes a debug
    ''' entry, because the class keeps no shared state that needs setting up.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
            String.Format("Creating a new object instance.") _
            )
    End Sub

    ''' <summary>
    ''' Returns the Exists flag that Helm4DB.CheckProviderExists fills through its ByRef argument.
    ''' The function does not check the procedure's return code, so that code only decides whether
    ''' the success message is logged. A SqlException is logged and turns into a False result, which
    ''' the caller cannot tell apart from a provider that does not exist. Any other exception
    ''' propagates once the Finally block has run.
    ''' </summary>
    Friend Shared Function CheckProviderExists(ByVal ProviderGuid As Guid) As Boolean
        'Create the result object
        Dim Connection As New SqlConnection()
        Dim ResponseId As Integer
        ' Starts as False so that any path on which the procedure never assigns it, such as a
        ' SqlException during Open or execution, reports the provider as absent.
        Dim Exists As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckProviderExists", _
            String.Format("Attempting to check for the existance of a Provider from the database.") _
            )
        'Connection string retrieved from the Core Engine
        Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try
            'Open the connection
            Connection.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckProviderExists", _
               String.Format("Executing stored procedure CheckProviderExists with parameters (@ProviderGuid: {0}).", _
                   ProviderGuid.ToString) _
               )
            ' A return code of 0 is only used to choose the log message; Exists is returned
            ' whatever the code was.
            If Helm4DB.CheckProviderExists(Connection, ProviderGuid, Exists, ResponseId) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckProviderExists", _
                    "The stored procedure CheckProviderExists executed successfully." _
                    )
            End If
        Catch Ex As SqlClient.SqlException
            ' Only SqlException is caught here; a different exception type passes through to the
            ' caller after the Finally block closes the connection.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckProviderExists", _
                "The stored procedure CheckProviderExists failed with the following exceptions..." _
                )
            ' A single SqlException can hold several SqlError entries, one for each message the
            ' server raised, so each one is logged with its procedure name and number.
            For Each Err As SqlError In Ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckProviderExists", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, _
                        Err.Number.ToString, Err.Message) _
                    )
            Next
        Finally
            'Close the connection
            If Connection.State = ConnectionState.Open Then
                ' Reached only when the connection got as far as the Open state; if Open itself
                ' failed, neither Close nor Dispose is called in this block.
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        ' False both for a provider that is not found and for a database error, as described
        ' above.
        Return Exists
    End Function

    ''' <summary>
    ''' Saves the provider row first and then reconciles each provider method against the database,
    ''' one method at a time. A method that no service uses yet is created with all its parameters.
    ''' A method already used by a service is refreshed only when the provider version is at least
    ''' that service's version. ServerRef is read only for log messages. The returned Result is a
    ''' success or an error, and on error the last sub-result is attached as a child.
    ''' </summary>
    Friend Shared Function UpdateProvider(ByRef ProviderRef As Provider, ByRef ServerRef As Server) As Result
        ' Any failing step sets this flag to False, and the flag alone decides the top-level
        ' status of the returned Result. Once it is False the flag is never set back to True.
        Dim UpdateProviderOK As Boolean = True
        Dim Result As New Result
        ' Holds the Result of the most recent sub-call (Save, lookup, create or save of a method
        ' or parameter); this is what gets appended as a child when the update fails.
        Dim Res As Result = Nothing
        Dim LatestService As Service = Nothing
        Dim Method As ModuleMethod = Nothing
        Dim Parameter As ProviderMethodParameter = Nothing
        ' Kept across every method in this call and never cleared between methods; it holds
        ' whichever service version CompareDottedNumber ranked highest so far and is only written
        ' to a log message.
        Dim LatestServiceVersion As New StringBuilder
        Dim Parameters As ProviderMethodParameterCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
            String.Format("Attempting to update Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
                ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ServerRef.ServerId) _
            )

        Try
            'Create the provider record after the data has been installed
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                String.Format("Updating the Provider (Guid: {0}, Version: {1}) on the database.", _
                    ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version) _
                )

            'Update the provider on the database
            Res = ProviderEngine.Save(ProviderRef.ProviderGuid, ProviderRef.Type.Code, ProviderRef.OnlineServiceType.Code, _
                ProviderRef.Name, ProviderRef.GetFriendlyName(False), ProviderRef.IsIpAddressRequired, ProviderRef.Version)

            'Check if the stored procedure executed successfully
            If Res.Status = ResponseStatus.Error Then
                ' A failed Save skips the whole method loop, so the returned error carries Save's
                ' own Result as its child.
                UpdateProviderOK = False
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            '''   Update Methods
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            If UpdateProviderOK Then
                ' Method reconciliation only starts once the provider row has been saved, so the
                ' module methods created below belong to a provider that already has a database
                ' row.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                    "Attempting to update the Provider Methods." _
                    )

                'Get the most recent service (regardless of it's status) that has a reference to this Method
                'We do this so that we can check if the Method is currently in use by any Services. 
                'If it is, then we compare the service version to our provider version. If the service
                'version is found to be less than our virtual version, then we update the Method to 
                'the new definition. 
                For Each m As ProviderMethod In ProviderRef.Methods

                    'Clear the latest service object
                    LatestService = Nothing

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                        String.Format("Checking if the Provider Method {0} is registered with any existing Services.", _
                            m.Name) _
                        )

                    'Check if the latest service (regardless of status) is using this method
                    Res = ServiceEngine.GetLatestServiceUsingMethod(ProviderRef.ProviderGuid, m.Name, LatestService)
                    ' Three outcomes. A failed lookup stops the whole method loop. A Nothing
                    ' service means no service references the method, so the method and all its
                    ' parameters are created fresh. Otherwise the provider version is compared
                    ' with the service version before anything is touched. LatestService is
                    ' cleared before each lookup so a previous method's service cannot leak into
                    ' this check.
                    If Res.Status <> ResponseStatus.Success Then
                        UpdateProviderOK = False
                        Exit For
                    ElseIf LatestService Is Nothing Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                            String.Format("The Provider Method {0} is not registered with any existing Services. Preparing to create Provider Method on the database...", _
                            m.Name) _
                            )

                        'Create a new method record and inherit it's ModuleMethodId
                        Res = ModuleMethodEngine.GetInstance.Create(ProviderRef.ProviderGuid, m.Name, m.GetFriendlyName(False), m.IsReadOnly, Method)
                        ' Create returns the stored module method through its ByRef Method
                        ' argument, and the parameter inserts below rely on its MethodId as their
                        ' parent key.
                        If Res.Status <> ResponseStatus.Success Then
                            UpdateProviderOK = False
                            Exit For
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                "Attempting to create Provider Method Parameters." _
                                )

                            'Loop through the Method parameters and insert them into the database
                            For Each p As ProviderMethodParameter In m.Parameters
                                ' Each parameter of the provider definition is inserted under the
                                ' new MethodId with its full definition copied: type, reference
                                ' GUID, regex, bounds, default, possible values, required flag and
                                ' tag settings.
                                Res = ProviderMethodParameterEngine.Create(Method.MethodId, p.Name, p.GetFriendlyName(False), _
                                    p.Type, p.ReferenceGuid, p.RegularExpression, p.MinimumValue, p.MaximumValue, p.DefaultValue, _
                                    p.PossibleValues, p.IsRequired, p.AllowTagText, p.PermittedTags, Parameter)

                                'Update the parameter status
                                If Res.Status = ResponseStatus.Error Then
                                    ' Only a response status of Error counts as failure here. Exit
                                    ' For leaves just the parameter loop, so the outer method loop
                                    ' goes on to the next method with UpdateProviderOK already
                                    ' False.
                                    UpdateProviderOK = False
                                    Exit For
                                End If
                            Next

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                "Completed creating Provider Method Parameters." _
                                )
                        End If
                    Else
                        'Get the lowest supported version
                        If LatestServiceVersion.Length = 0 Then
                            ' The first service version seen in this call fills the empty builder,
                            ' so the next comparison has a value to compare against.
                            LatestServiceVersion.Append(LatestService.Version)
                        ElseIf Utility.CompareDottedNumber(LatestService.Version, LatestServiceVersion.ToString) > 0 Then
                            ' Remove(0, Length) empties the builder before the new version is
                            ' appended, so the builder always holds one version string and not a
                            ' concatenation.
                            LatestServiceVersion.Remove(0, LatestServiceVersion.Length)
                            LatestServiceVersion.Append(LatestService.Version)
                        End If

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                            String.Format("The latest Service (Service Id: {0}) is using the Method {1}.", _
                            LatestServiceVersion.ToString, m.Name) _
                            )

                        'Compare the latest service version with this version.
                        'If the Provider version is >= the service version then...
                        '   - If the Provider Method definition has changed, then update them and 
                        '     ensure they are synchronised.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                            String.Format("Comparing Provider Version {0} to Service Version {1}", _
                            ProviderRef.Version, LatestService.Version) _
                            )
                        ' Methods are refreshed only when CompareDottedNumber gives zero or a
                        ' positive value for the provider version against the latest service
                        ' version. A lower provider version leaves the stored method and
                        ' parameters as they are and does not mark the update as failed.
                        If Utility.CompareDottedNumber(ProviderRef.Version, LatestService.Version) >= 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                 String.Format("The definition for Provider Method {0} requires updating.", m.Name) _
                                 )

                            ' Re-reads the stored module method by provider GUID and method name,
                            ' which gives a saveable object and the MethodId that the parameter
                            ' lookup needs.
                            Res = ModuleMethodEngine.GetInstance.GetMethod(ProviderRef.ProviderGuid, m.Name, Method)

                            'Check if we got the Method OK
                            If Res.Status = ResponseStatus.Success Then
                                'Update the Method
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                    String.Format("Updating Provider Method {0}", m.Name) _
                                    )
                                ' Only the friendly name from the provider definition is copied
                                ' onto the stored method before it is saved; no other method field
                                ' is changed here.
                                Method.SetFriendlyName(m.GetFriendlyName(False))
                                Res = Method.Save()
                                If Res.Status = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                        String.Format("Updated Provider Method {0} successfully.", m.Name) _
                                        )

                                    'Get the parameters of this method from the database
                                    Parameters = New ProviderMethodParameterCollection
                                    ' A fresh collection is filled for each method, so Find below
                                    ' only sees the parameters stored under this MethodId.
                                    Res = ProviderMethodParameterEngine.GetParameters(Method.MethodId, Parameters)

                                    'Check the status of the request
                                    If Res.Status = ResponseStatus.Success Then
                                        'Update the Method Parameters
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                            String.Format("Updating Parameters for Provider Method {0}", m.Name) _
                                            )
                                        ' Parameters are matched by name. A match has every
                                        ' setting overwritten and is saved, and an unmatched name
                                        ' is created under the existing MethodId. Stored
                                        ' parameters that no longer appear in the provider
                                        ' definition are not removed by this loop.
                                        For Each p As ProviderMethodParameter In m.Parameters
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                                String.Format("Attempting to retrieve Parameter {0} for Provider Method {1}", p.Name, m.Name) _
                                                )
                                            'Attempt to find the parameter in the collection
                                            If Parameters.Find(p.Name, Parameter) Then
                                                'Update Parameter settings
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                                     String.Format("Parameter {0} for Provider Method {1} found. Performing update.", p.Name, m.Name) _
                                                     )
                                                ' The name is the lookup key and stays as it is;
                                                ' every other setting is replaced from the provider
                                                ' definition, with AllowTagText going into
                                                ' SetEnabledTags.
                                                Parameter.SetFriendlyName(p.GetFriendlyName(False))
                                                Parameter.SetReferenceGuid(p.ReferenceGuid)
                                                Parameter.SetType(p.Type)
                                                Parameter.SetRegularExpression(p.RegularExpression)
                                                Parameter.SetMinimumValue(p.MinimumValue)
                                                Parameter.SetMaximumValue(p.MaximumValue)
                                                Parameter.SetDefaultValue(p.DefaultValue)
                                                Parameter.SetPossibleValues(p.PossibleValues)
                                                Parameter.SetIsRequired(p.IsRequired)
                                                Parameter.SetEnabledTags(p.AllowTagText)
                                                Parameter.SetPermittedTags(p.PermittedTags)
                                                ' The save result goes into Res and is checked after
                                                ' the If block, together with the create path.
                                                Res = Parameter.Save()
                                            Else
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                                                    String.Format("Parameter {0} for Provider Method {1} was not found. Attempting to create parameter on the database.", p.Name, m.Name) _
                                                    )
                                                ' Same insert as for a brand-new method, but under
                                                ' the MethodId of the method that already exists.
                                                Res = ProviderMethodParameterEngine.Create(Method.MethodId, p.Name, p.GetFriendlyName(False), _
                                                    p.Type, p.ReferenceGuid, p.RegularExpression, p.MinimumValue, p.MaximumValue, p.DefaultValue, _
                                                    p.PossibleValues, p.IsRequired, p.AllowTagText, p.PermittedTags, Parameter)
                                            End If

                                            'Check the status
                                            If Res.Status = ResponseStatus.Error Then
                                                    ' As in the create path, only an Error status counts
                                                    ' as failure, whereas the method-level lookups above
                                                    ' treat any status other than Success as failure.
                                                    ' Exit For leaves only the parameter loop.
                                                    UpdateProviderOK = False
                                                    Exit For
                                            End If
                                        Next
                                    Else
                                        ' A failed read of the stored parameters stops the whole
                                        ' method loop, because this Exit For sits in the outer
                                        ' loop.
                                        UpdateProviderOK = False
                                        Exit For
                                    End If
                                Else
                                    ' Saving the method's new friendly name failed; the method
                                    ' loop stops and Res carries the save error.
                                    UpdateProviderOK = False
                                    Exit For
                                End If
                            Else
                                ' The stored method could not be read back, so the method loop
                                ' stops and Res carries the lookup result.
                                UpdateProviderOK = False
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            'Determine the status of the transaction and set as a success if everything passed
            If UpdateProviderOK Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                    String.Format("Successfully updated Provider (Guid: {0}, Version: {1}) on Server Id {2}.", _
                        ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ServerRef.ServerId) _
                    )
                ' Reached only when the provider row and every processed method and parameter step
                ' succeeded.
                Result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderSuccess")
            Else
                'Log the exception
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                     String.Format("Failed to update Provider (Guid: {0}, Version: {1}) on Server Id {2}.", _
                         ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ServerRef.ServerId) _
                     )
                Result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError")
                ' Attaches the last sub-result held in Res, so a caller can look past the generic
                ' provider error to the step that was evaluated last.
                Result.AppendChild(Res)
            End If

        Catch Ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProvider", _
                String.Format("The exception {0} occurred while attempting to update a Provider.", Ex.Message) _
                )
            ' An unexpected exception discards whatever Result was being built and returns a
            ' generic error with the stack trace in AdvancedErrors. Database writes made before
            ' the exception are not undone here.
            Result = New Result
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to update a Provider: {0}.", _
                Ex.StackTrace)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Refreshes the provider's interface files when ForceRefresh is set or when the versioned
    ''' interface folder is missing; otherwise it returns success without contacting the broker.
    ''' ProviderRef.ParentServer must be set, because the log line reads its ServerId before the Try
    ''' block. When a refresh happens, the Result from DistributeProviderFiles is returned as it is.
    ''' </summary>
    Friend Shared Function UpdateProviderInterface(ByRef ProviderRef As Provider, ByVal ForceRefresh As Boolean) As Result
        Dim Result As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
            String.Format("Attempting to update interface files for Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
            ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ParentServer.ServerId) _
            )

        Try
            'If ever the any of the versions of the Provider interface files have been modified with a new
            'version or the new version does not exist, then 
            If ForceRefresh OrElse Not System.IO.Directory.Exists(ProviderEngine.GetProviderInterfaceLocation(ProviderRef)) Then
                ' Cleanup of old version folders has its own Try, so a registry, listing or delete
                ' failure is only logged and distribution still goes ahead.
                Try
                    Dim ProviderDirInIIS As String = Nothing
                    ' Builds SitePath\bin\GUID-in-upper-case. For example a SitePath of D:\Web
                    ' gives D:\Web\bin\GUID, which is a different tree from the
                    ' SitePath\Providers\GUID\Version folder that GetProviderInterfaceLocation
                    ' returns.
                    ProviderDirInIIS = System.IO.Path.Combine(System.IO.Path.Combine(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath"), "bin"), ProviderRef.ProviderGuid.ToString.ToUpper())

                    ' Nothing is pruned when the provider has no folder under bin yet.
                    If System.IO.Directory.Exists(ProviderDirInIIS) Then
                        Dim InstalledVersions As New List(Of String)
                        Dim IisVersionDirs() As String
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                            "Getting installed Provider versions")
                        IisVersionDirs = System.IO.Directory.GetDirectories(ProviderDirInIIS)
                        For Each ViDir As String In IisVersionDirs
                            ' The folder name is compared with the provider version ignoring case.
                            ' With subfolders 1.0 and 1.1 and a provider version of 1.1, only 1.0
                            ' is queued for deletion.
                            If Not System.IO.Path.GetFileName(ViDir).Equals(ProviderRef.Version.ToString(), StringComparison.InvariantCultureIgnoreCase) Then
                                InstalledVersions.Add(ViDir)
                            End If
                        Next
                        If Not InstalledVersions.Count = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                                "Deleting redundant versions...")
                            For Each dir As String In InstalledVersions
                                ' Deletes recursively. An exception part-way stops the remaining
                                ' deletions, is logged by the inner Catch, and the code then goes
                                ' on to distribution.
                                System.IO.Directory.Delete(dir, True)
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                                String.Format("Directory ""{0}"" deleted", _
                                dir))
                            Next
                        End If
                    End If
                    
                Catch ex As Exception
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                                String.Format("Check installed versions or delete directory error. Exception: {0}", ex))
                End Try

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                        "Attempting to install Provider interface files.")
                ' Runs whether or not cleanup succeeded, and returns DistributeProviderFiles'
                ' Result unchanged to the caller.
                Result = ProviderEngine.DistributeProviderFiles(ProviderRef)
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                        "The Provider interface files are up to date. No interface streaming is required.")

                'Set the result as successful as everything has just completed successfully
                Result = New Result
                ' The interface folder already exists and no refresh was forced, so the broker is
                ' not contacted.
                Result.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderSuccess")
            End If
            
        Catch Ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateProviderInterface", _
                String.Format("The exception {0} occurred while attempting to update Provider interface files.", Ex.Message) _
                )
            ' Catches failures outside the cleanup block, such as an exception while building the
            ' interface path check or an exception thrown out of DistributeProviderFiles itself,
            ' and returns a generic error with the stack trace.
            Result = New Result
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to update Provider interface files: {0}.", _
                Ex.StackTrace)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Asks the broker on the provider's parent server for the property definitions of this
    ''' provider GUID and version, then adds one entry per property node to ProviderPropertiesRef.
    ''' The broker call sits outside any Try, so an exception from it reaches the caller. A parse
    ''' failure appends an error child to the broker's Result; properties added before the failing
    ''' node stay in the collection.
    ''' </summary>
    Friend Shared Function GetProviderProperties(ByRef ProviderRef As Provider, ByRef ProviderPropertiesRef As SOLTAVIK.Base.Provider.ProviderPropertyCollection) As Result
        Dim Result As Result = Nothing
        Dim ErrorResult As Result = Nothing
        Dim Tasks As New TaskCollection
        Dim TaskParameters As New SOLTAVIK.Base.ParameterPropertyCollection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderProperties", _
            String.Format("Attempting to retrieve Properties for Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
            ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ParentServer.ServerId) _
            )

        'Add parameters
        TaskParameters.Add("ProviderGuid", ProviderRef.ProviderGuid.ToString.ToUpper)
        ' The GUID is sent upper-case, the same form that is used in the folder names and log
        ' lines elsewhere in this class.
        TaskParameters.Add("ProviderVersion", ProviderRef.Version)

        'Prepare core broker tasks in order to retrieve information on the remote machie
        Tasks.Add("GetProviderProperties", ProviderRef.ParentServer, TaskParameters, True)

        'Execute tasks and wait for a response
        Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        'Initiate variables
        Dim Xml As XmlDocument = Nothing
        Dim Nodes As XmlNodeList = Nothing
        Dim RegexObject As Regex = Nothing
        Dim MinimumValue As Integer
        Dim MaximumValue As Integer
        Dim DefaultValue As String
        Dim PossibleValues As String
        ' These holders are declared once and reused for every node; each one is reassigned on
        ' every branch of its If block, so no value carries over from one property node to the
        ' next.
        Dim IsRequired As Boolean = False
        Dim AllowTagText As Boolean = False
        Dim PermittedTags As String = String.Empty

        'Check if our provider data collection was successfully extracted
        If Result.Status = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderProperties", _
                String.Format("Successfully retrieved Provider Properties from the Broker.") _
                )
            Xml = Result.GetXml
            'Load the nodes into the array
            Try
                ' The XPath is relative to the document node, so only property elements directly
                ' under a root element named properties are read.
                Nodes = Xml.SelectNodes("properties/property")

                'Loop through each node and extract info
                For Each n As XmlNode In Nodes
                    ' A missing or empty attribute gives no regex. Otherwise the pattern is built
                    ' into a Regex object right away, so an invalid pattern throws here and aborts
                    ' the whole parse.
                    If n.Attributes("RegularExpression") Is Nothing OrElse n.Attributes("RegularExpression").Value = String.Empty Then
                        RegexObject = Nothing
                    Else
                        RegexObject = New Regex(n.Attributes("RegularExpression").Value)
                    End If

                    'Check the values
                    If n.Attributes("MinimumValue") Is Nothing Then
                        ' A missing attribute becomes -1. A present but empty or non-numeric value
                        ' makes Integer.Parse throw, which aborts the parse; for example
                        ' MinimumValue="5" gives 5, while MinimumValue="" goes to the Catch block.
                        MinimumValue = -1
                    Else
                        MinimumValue = Integer.Parse(n.Attributes("MinimumValue").Value)
                    End If

                    If n.Attributes("MaximumValue") Is Nothing Then
                        MaximumValue = -1
                    Else
                        MaximumValue = Integer.Parse(n.Attributes("MaximumValue").Value)
                    End If

                    ' This reader uses the attribute name Default, whereas GetMethods reads
                    ' DefaultValue; an empty value is kept as an empty string.
                    If n.Attributes("Default") Is Nothing Then
                        DefaultValue = String.Empty
                    Else
                        DefaultValue = n.Attributes("Default").Value
                    End If

                    If n.Attributes("PossibleValues") Is Nothing OrElse n.Attributes("PossibleValues").Value = String.Empty Then
                        ' A missing or empty list is replaced by the literal marker "!$%NULL%$!",
                        ' the same literal GetMethods uses for absent values.
                        PossibleValues = "!$%NULL%$!"
                    Else
                        PossibleValues = n.Attributes("PossibleValues").Value
                    End If

                    If n.Attributes("IsRequired") Is Nothing Then
                        IsRequired = False
                    Else
                        ' CBool accepts True or False text and also numeric text such as "1" or
                        ' "0", unlike the Boolean.Parse calls used for other flags here, which
                        ' accept only true or false text.
                        IsRequired = CBool(n.Attributes("IsRequired").Value)
                    End If

                    If n.Attributes("ShowTagText") Is Nothing OrElse n.Attributes("ShowTagText").Value = String.Empty Then
                        AllowTagText = False
                    Else
                        ' Boolean.Parse accepts only true or false, ignoring case; any other text
                        ' throws and aborts the parse.
                        AllowTagText = Boolean.Parse(n.Attributes("ShowTagText").Value)
                    End If

                    PermittedTags = String.Empty
                    If AllowTagText Then
                        ' PermittedTags is read only when tag text is allowed; with AllowTagText
                        ' False it stays empty even if the attribute is present.
                        If n.Attributes("PermittedTags") IsNot Nothing AndAlso n.Attributes("PermittedTags").Value <> String.Empty Then
                            PermittedTags = n.Attributes("PermittedTags").Value
                        End If
                    End If

                    'Add the property to the collection
                    ProviderPropertiesRef.Add(n.Attributes("Name").Value, n.Attributes("FriendlyName").Value, n.Attributes("Type").Value, _
                        Boolean.Parse(n.Attributes("IsPublic").Value), _
                         RegexObject, MinimumValue, MaximumValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags)
                Next
                ' Reached only when every node parsed. Name, FriendlyName, Type and IsPublic must
                ' be present on each node, because a missing one makes the Add call throw and
                ' sends control to the Catch block.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderProperties", _
                    "Successfully extracted Provider Property data." _
                    )
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderProperties", _
                    String.Format("The exception {0} occurred while attempting to retrieve Provider Properties.", Ex.Message) _
                    )
                ErrorResult = New Result
                ' The error names the provider through a name=value argument; it is appended as a
                ' child to the broker's Result, and that Result is what the caller receives.
                ErrorResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError", String.Format("providername={0}", ProviderRef.Name))
                ErrorResult.AdvancedErrors = String.Format("The Provider: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
                    ProviderRef.Name, ProviderRef.ProviderGuid.ToString, ProviderRef.Version)
                Result.AppendChild(ErrorResult)
            End Try
        Else
            ' When the broker call fails, the collection is left untouched and the broker's Result
            ' is returned as it is.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderProperties", _
                String.Format("Failed to extracted Provider Property data.") _
                )
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Asks the broker for the provider's limit definitions and adds entries to ProviderLimitsRef.
    ''' A pass-through limit produces one entry, and any other limit produces one entry for each
    ''' method child it lists. The broker call is outside the Try, so an exception from it
    ''' propagates. Entries added before a parse failure stay in the collection, and an error child
    ''' is appended to the returned Result.
    ''' </summary>
    Friend Shared Function GetLimits(ByRef ProviderRef As Provider, ByRef ProviderLimitsRef As ProviderLimitCollection) As Result
        Dim Result As Result = Nothing
        Dim ErrorResult As Result = Nothing
        Dim Tasks As New TaskCollection
        Dim TaskParameters As New SOLTAVIK.Base.ParameterPropertyCollection
        Dim Nodes As XmlNodeList = Nothing
        Dim Xml As XmlDocument = Nothing
        Dim FriendlyName As String
        Dim DataType As String
        Dim IsPassThrough As Boolean
        ' Taken once, so every limit built in this call gets the same UTC timestamp for both of
        ' its date arguments.
        Dim CreationDate As DateTime = DateTime.UtcNow()
        Dim MethodName As String
        Dim Action As Base.Enumerators.LimitActionType

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLimits", _
            String.Format("Attempting to retrieve Limits for Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
            ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ParentServer.ServerId) _
            )

        'Add parameters
        TaskParameters.Add("ProviderGuid", ProviderRef.ProviderGuid.ToString.ToUpper)
        TaskParameters.Add("ProviderVersion", ProviderRef.Version)

        'Prepare core broker tasks in order to retrieve information on the remote machine
        Tasks.Add("GetProviderLimits", ProviderRef.ParentServer, TaskParameters, True)

        'Execute tasks and wait for a response
        Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        'Check if our provider limit record was successfully extracted
        If Result.Status = ResponseStatus.Success Then
            Dim MethodNode As XmlNode
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLimits", _
                    String.Format("Successfully retrieved Provider Limits from the Broker.") _
                    )

                'Load the raw XML binary into the xml document
                Xml = Result.ConvertByteArrayToXml(Result.GetBytes)

                'Load the nodes into the array
                Nodes = Xml.SelectNodes("limits/limit")

                'Loop through each node and extract info
                For Each n As XmlNode In Nodes
                    ' Reset for each limit node, so a pass-through node never carries the method
                    ' name of an earlier node.
                    MethodName = String.Empty
                    FriendlyName = n.Attributes("FriendlyName").Value
                    DataType = n.Attributes("Type").Value
                    ' FriendlyName, Type and IsPassThrough are required; a missing one throws, and
                    ' a non-boolean IsPassThrough makes Boolean.Parse throw.
                    IsPassThrough = Boolean.Parse(n.Attributes("IsPassThrough").Value)

                    ' A pass-through limit becomes a single entry with an empty method name and
                    ' the action None. For example, a non-pass-through limit whose methods element
                    ' holds three children becomes three entries that share the same friendly name
                    ' and data type.
                    If IsPassThrough Then
                        'Process the bypass limit
                        ProviderLimitsRef.Add(New ProviderLimit(FriendlyName, FriendlyName, Base.Enumerators.DataType.ConvertToDataType(DataType), _
                                                                ProviderRef.ProviderGuid, ProviderRef.Type.Code, ProviderRef.OnlineServiceType.Code, _
                                                                String.Empty, Base.Enumerators.LimitActionType.None, _
                                                                CreationDate, CreationDate))

                    Else
                        ' A non-pass-through limit must have a methods child; without one
                        ' MethodNode is Nothing and the loop throws. Every child node is read for
                        ' attributes, so a non-element child such as an XML comment, whose
                        ' Attributes is Nothing, also throws.
                        MethodNode = n.SelectSingleNode("./methods")
                        For Each m As XmlNode In MethodNode.ChildNodes
                            MethodName = m.Attributes("Name").Value
                            ' Enum.Parse here is case-sensitive and needs the Action text to be a
                            ' LimitActionType member name or a numeric value, otherwise it throws
                            ' and aborts the parse.
                            Action = CType([Enum].Parse(GetType(Base.Enumerators.LimitActionType), m.Attributes("Action").Value), Base.Enumerators.LimitActionType)

                            ProviderLimitsRef.Add(New ProviderLimit(FriendlyName, FriendlyName, Base.Enumerators.DataType.ConvertToDataType(DataType), _
                                                                    ProviderRef.ProviderGuid, ProviderRef.Type.Code, ProviderRef.OnlineServiceType.Code, _
                                                                    m.Attributes("Name").Value, Action, CreationDate, CreationDate))

                        Next
                    End If
                Next

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLimits", _
                    String.Format("Successfully extracted Provider Limit data.") _
                    )
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLimits", _
                    String.Format("The exception {0} occurred while attempting to retrieve Provider Limits.", Ex.Message) _
                    )
                ErrorResult = New Result
                ErrorResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError", String.Format("providername={0}", ProviderRef.Name))
                ErrorResult.AdvancedErrors = String.Format("The Provider: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
                    ProviderRef.Name, ProviderRef.ProviderGuid.ToString, ProviderRef.Version)
                Result.AppendChild(ErrorResult)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLimits", _
                String.Format("Failed to extracted Provider Limit data.") _
                )
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Asks the broker for the provider's public methods and builds one ProviderMethod per method
    ''' node. Each method gets its ordinary parameters first and then its reference parameters, so
    ''' the collection order does not follow the XML order when the two kinds are interleaved. Parse
    ''' failures append an error child to the broker's Result; methods added before the failure stay
    ''' in ProviderMethodsRef.
    ''' </summary>
    Friend Shared Function GetMethods(ByRef ProviderRef As Provider, ByRef ProviderMethodsRef As ProviderMethodCollection) As Result
        Dim Result As Result = Nothing
        Dim ErrorResult As Result = Nothing
        Dim Tasks As New TaskCollection
        Dim TaskParameters As New SOLTAVIK.Base.ParameterPropertyCollection
        Dim Nodes As XmlNodeList = Nothing
        Dim Xml As XmlDocument = Nothing
        Dim Parameters As XmlNodeList = Nothing
        Dim Method As ProviderMethod = Nothing
        Dim Parameter As ProviderMethodParameter = Nothing
        ' One UTC timestamp is shared by every method and parameter built in this call, as both of
        ' their date arguments.
        Dim DataDate As DateTime = DateTime.UtcNow
        Dim ParameterName As String
        Dim FriendlyName As String
        Dim Type As String
        Dim MinimumValue As Integer
        Dim MaximumValue As Integer
        Dim DefaultValue As String
        Dim PossibleValues As String
        Dim RegExp As Regex = Nothing
        Dim ReferenceGuid As New Guid
        Dim IsRequired As Boolean = False
        Dim AllowTagText As Boolean = False
        Dim PermittedTags As String = String.Empty
        Dim MethodFriendlyName As String

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", _
            String.Format("Attempting to retrieve Methods for Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
            ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ParentServer.ServerId) _
            )

        'Add parameters
        TaskParameters.Add("ProviderGuid", ProviderRef.ProviderGuid.ToString.ToUpper)
        TaskParameters.Add("ProviderVersion", ProviderRef.Version)

        'Prepare core broker tasks in order to retrieve information on the remote machine
        Tasks.Add("GetProviderMethods", ProviderRef.ParentServer, TaskParameters, True)

        'Execute tasks and wait for a response
        Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        If Result.Status = ResponseStatus.Success Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", _
                "Successfully retrieved Provider Methods from the Broker.")

                Xml = Result.GetXml

                'Load the nodes into the array
                Nodes = Xml.SelectNodes("public_methods/method")

                'Loop through each node and extract info
                For Each node As XmlNode In Nodes

                    'Define method friendly name
                    If node.Attributes("FriendlyName") Is Nothing Then
                        ' A missing friendly name is replaced by the literal marker "!$%NULL%$!";
                        ' an empty one is kept as empty.
                        MethodFriendlyName = "!$%NULL%$!"
                    Else
                        MethodFriendlyName = node.Attributes("FriendlyName").Value
                    End If

                    If node.Attributes("IsReadOnly") Is Nothing Then
                        ' The shared IsRequired variable carries this method's IsReadOnly value
                        ' into the ProviderMethod constructor that follows. The parameter loops
                        ' reassign it afterwards, so the constructor call has to come before them.
                        IsRequired = False
                    Else
                        IsRequired = Boolean.Parse(node.Attributes("IsReadOnly").Value)
                    End If

                    ' Name, IsSubDomainListRequired and IsDomainAliasListRequired must be present
                    ' on every method node, and -1 is passed as the first constructor argument for
                    ' every method built here.
                    Method = New ProviderMethod(-1, ProviderRef.ProviderGuid, node.Attributes("Name").Value, _
                        MethodFriendlyName, IsRequired, CBool(node.Attributes("IsSubDomainListRequired").Value), CBool(node.Attributes("IsDomainAliasListRequired").Value), DataDate, DataDate)

                    'Load the nodes into the array
                    Parameters = node.SelectNodes("./parameters/parameter")

                    'Loop through each node and extract info
                    For Each n As XmlNode In Parameters
                        ' Name, FriendlyName and Type are required on every ordinary parameter; a
                        ' missing one throws and aborts the parse.
                        ParameterName = n.Attributes("Name").Value
                        FriendlyName = n.Attributes("FriendlyName").Value
                        Type = n.Attributes("Type").Value
                        If n.Attributes("RegularExpression") Is Nothing OrElse n.Attributes("RegularExpression").Value = String.Empty Then
                            RegExp = Nothing
                        Else
                            RegExp = New Regex(n.Attributes("RegularExpression").Value)
                        End If
                        ' Unlike GetProviderProperties, an empty value here also becomes -1, so
                        ' MinimumValue="" is accepted rather than throwing.
                        If n.Attributes("MinimumValue") Is Nothing OrElse n.Attributes("MinimumValue").Value = String.Empty Then
                            MinimumValue = -1
                        Else
                            MinimumValue = Integer.Parse(n.Attributes("MinimumValue").Value)
                        End If
                        If n.Attributes("MaximumValue") Is Nothing OrElse n.Attributes("MaximumValue").Value = String.Empty Then
                            MaximumValue = -1
                        Else
                            MaximumValue = Integer.Parse(n.Attributes("MaximumValue").Value)
                        End If
                        ' Read from DefaultValue here, whereas GetProviderProperties uses Default;
                        ' an empty or missing value becomes an empty string.
                        If n.Attributes("DefaultValue") Is Nothing OrElse n.Attributes("DefaultValue").Value = String.Empty Then
                            DefaultValue = String.Empty
                        Else
                            DefaultValue = n.Attributes("DefaultValue").Value
                        End If
                        If n.Attributes("PossibleValues") Is Nothing OrElse n.Attributes("PossibleValues").Value = String.Empty Then
                            PossibleValues = "!$%NULL%$!"
                        Else
                            PossibleValues = n.Attributes("PossibleValues").Value
                        End If
                        If n.Attributes("IsRequired") Is Nothing Then
                            IsRequired = False
                        Else
                            ' Convert.ToBoolean on a string accepts only true or false text,
                            ' ignoring case, so a value such as "1" throws here, while CBool in
                            ' GetProviderProperties would accept it.
                            IsRequired = Convert.ToBoolean(n.Attributes("IsRequired").Value)
                        End If
                        If n.Attributes("ShowTagText") Is Nothing OrElse n.Attributes("ShowTagText").Value = String.Empty Then
                            AllowTagText = False
                        Else
                            AllowTagText = Boolean.Parse(n.Attributes("ShowTagText").Value)
                        End If

                        PermittedTags = String.Empty
                        If AllowTagText Then
                            If n.Attributes("PermittedTags") IsNot Nothing AndAlso n.Attributes("PermittedTags").Value <> String.Empty Then
                                PermittedTags = n.Attributes("PermittedTags").Value
                            End If
                        End If

                        ' Ordinary parameters get -1 for both leading id arguments and Guid.Empty
                        ' as their reference, since they point at nothing.
                        Method.Parameters.Add(New ProviderMethodParameter(-1, -1, ParameterName, FriendlyName, Type, _
                            Guid.Empty, RegExp, MinimumValue, MaximumValue, DefaultValue, PossibleValues, _
                            IsRequired, AllowTagText, PermittedTags, DataDate, DataDate))

                    Next

                    'Load the nodes into the array
                    Parameters = node.SelectNodes("./parameters/reference_parameter")

                    'Loop through each node and extract info
                    For Each n As XmlNode In Parameters
                        ' Reference parameters read only Name, ReferenceGuid, Type and IsRequired.
                        ' ReferenceGuid must be valid GUID text, or New Guid throws and aborts the
                        ' parse.
                        ParameterName = n.Attributes("Name").Value
                        ReferenceGuid = New Guid(n.Attributes("ReferenceGuid").Value)
                        Type = n.Attributes("Type").Value
                        If n.Attributes("IsRequired") Is Nothing Then
                            IsRequired = False
                        Else
                            IsRequired = Convert.ToBoolean(n.Attributes("IsRequired").Value)
                        End If

                        ' The attributes this branch does not read are filled with the
                        ' "!$%NULL%$!" literal and VoidValue.VoidInteger, with no regex and tag
                        ' text disabled.
                        Method.Parameters.Add(New ProviderMethodParameter(-1, -1, ParameterName, "!$%NULL%$!", Type, _
                            ReferenceGuid, Nothing, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, "!$%NULL%$!", "!$%NULL%$!", IsRequired, False, _
                            String.Empty, DataDate, DataDate))
                    Next

                    'Add the method to the collection of methods
                    ProviderMethodsRef.Add(Method)
                Next

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", _
                    "Successfully extracted Provider Method data." _
                    )
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", _
                    String.Format("The exception {0} occurred while attempting to retrieve Provider Methods.", Ex.Message) _
                    )

                ErrorResult = New Result
                ErrorResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError", String.Format("providername={0}", ProviderRef.Name))
                ErrorResult.AdvancedErrors = String.Format("The Provider: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
                    ProviderRef.Name, ProviderRef.ProviderGuid.ToString, ProviderRef.Version)
                Result.AppendChild(ErrorResult)

            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetMethods", _
                String.Format("Failed to extracted Provider Method data.") _
                )
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Asks the broker for one provider's configuration and replaces ProviderRef with a new
    ''' Provider built from it, including its limits when there are any. The broker call is outside
    ''' the Try, so an exception from it propagates. On a parse failure ProviderRef may hold nothing
    ''' new, or may hold a provider built before the failure point, and an error child is appended
    ''' to the returned Result.
    ''' </summary>
    Friend Shared Function GetProvider(ByRef ServerRef As Server, ByVal ProviderGuid As Guid, ByVal ProviderVersion As String, ByRef ProviderRef As Provider) As Result
        Dim Result As Result = Nothing
        Dim ErrorResult As Result = Nothing
        Dim Tasks As New TaskCollection
        Dim TaskParameters As New SOLTAVIK.Base.ParameterPropertyCollection
        Dim Xml As XmlDocument = Nothing
        Dim n As XmlNode = Nothing
        Dim pNode As XmlNode = Nothing
        Dim lNodes As XmlNodeList = Nothing
        Dim pl As ProviderLimitCollection
        Dim FriendlyName As String
        Dim DataType As String
        Dim IsPassThrough As Boolean
        Dim CreationDate As DateTime = DateTime.UtcNow()
        Dim OnlineServiceType As XmlNode = Nothing
        ' Kept as 1 when the configuration has no OnlineServiceType property.
        Dim OnlineServiceTypeCode As Integer = 1 'default is Web server

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
            String.Format("Attempting to retrieve Provider (Guid: {0}, Version: {1}) installed on Server Id {2}.", _
            ProviderGuid.ToString.ToUpper, ProviderVersion, ServerRef.ServerId) _
            )

        'Add parameters
        TaskParameters.Add("ProviderGuid", ProviderGuid.ToString.ToUpper)
        TaskParameters.Add("ProviderVersion", ProviderVersion)

        'Prepare core broker tasks in order to retrieve information on the remote machine
        Tasks.Add("GetProvider", ServerRef, TaskParameters, True)

        'Execute tasks and wait for a response
        Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        'Check if our provider data collection was successfully extracted
        If Result.Status = ResponseStatus.Success Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                    String.Format("Successfully retrieved Provider from the Broker.") _
                    )

                'Load the raw XML binary into the xml document
                Xml = Result.ConvertByteArrayToXml(Result.GetBytes)

                'Load the nodes into the array
                n = Xml.SelectSingleNode("configuration/assembly")

                'selcect onlineservice code
                OnlineServiceType = n.SelectSingleNode("./properties/property[@Name='OnlineServiceType']")

                ' OnlineServiceType is optional. Every other property the Provider constructor
                ' reads is required, and a missing one throws and aborts the parse: Type,
                ' FriendlyName, Version, Culture, PublicKeyToken, IsIpRequired, CreationDate and
                ' LastModifiedDate. The two dates are parsed as Long tick counts and marked as
                ' UTC.
                If OnlineServiceType IsNot Nothing Then
                    OnlineServiceTypeCode = Integer.Parse(OnlineServiceType.Attributes("Value").Value)
                End If

                'Add our data into the provider object
                ProviderRef = New Provider(New Guid(n.Attributes("Guid").Value), _
                    Integer.Parse(n.SelectSingleNode("./properties/property[@Name='Type']").Attributes("Value").Value), _
                    OnlineServiceTypeCode, _
                    ServerRef.ServerId, n.Attributes("Name").Value, _
                    n.SelectSingleNode("./properties/property[@Name='FriendlyName']").Attributes("Value").Value, _
                    n.SelectSingleNode("./properties/property[@Name='Version']").Attributes("Value").Value, _
                    n.SelectSingleNode("./properties/property[@Name='Culture']").Attributes("Value").Value, _
                    n.SelectSingleNode("./properties/property[@Name='PublicKeyToken']").Attributes("Value").Value, _
                    Boolean.Parse(n.SelectSingleNode("./properties/property[@Name='IsIpRequired']").Attributes("Value").Value), _
                    New DateTime(Long.Parse(n.SelectSingleNode("./properties/property[@Name='CreationDate']").Attributes("Value").Value), DateTimeKind.Utc), _
                    New DateTime(Long.Parse(n.SelectSingleNode("./properties/property[@Name='LastModifiedDate']").Attributes("Value").Value), DateTimeKind.Utc))

                'Add limits
                lNodes = Xml.SelectNodes("configuration/settings/limits/limit")

                ' SetLimits is called only when at least one limit node exists; with none, the
                ' provider keeps whatever limits its constructor gave it.
                If lNodes.Count <> 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                        "Processing Provider Limits.")

                    ' Built with the same rules as GetLimits. It has to come after the Provider is
                    ' constructed, because every entry copies the type codes from the new
                    ' ProviderRef.
                    pl = New ProviderLimitCollection

                    'Process each of the limits
                    For Each node As XmlNode In lNodes
                        FriendlyName = node.Attributes("FriendlyName").Value
                        DataType = node.Attributes("Type").Value
                        IsPassThrough = Boolean.Parse(node.Attributes("IsPassThrough").Value)

                        If IsPassThrough Then
                            pl.Add(New ProviderLimit(FriendlyName, FriendlyName, Base.Enumerators.DataType.ConvertToDataType(DataType), _
                                                     ProviderRef.ProviderGuid, ProviderRef.Type.Code, ProviderRef.OnlineServiceType.Code, _
                                                     String.Empty, Base.Enumerators.LimitActionType.None, CreationDate, CreationDate))
                        Else
                            pNode = node.SelectSingleNode("./methods")
                            For Each lm As XmlNode In pNode.ChildNodes
                                pl.Add(New ProviderLimit(FriendlyName, FriendlyName, Base.Enumerators.DataType.ConvertToDataType(DataType), _
                                                     ProviderRef.ProviderGuid, ProviderRef.Type.Code, ProviderRef.OnlineServiceType.Code, lm.Attributes("Name").Value, _
                                                     CType([Enum].Parse(GetType(Base.Enumerators.LimitActionType), lm.Attributes("Action").Value), Base.Enumerators.LimitActionType), _
                                                     CreationDate, CreationDate))
                            Next
                        End If
                    Next

                    'Set Provider Limits
                    ProviderRef.SetLimits(pl)

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                        "Completed Processing Provider Limits.")
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                    String.Format("Successfully extracted Provider data.") _
                    )
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                    String.Format("The exception {0} occurred while attempting to retrieve Provider.", Ex.Message) _
                    )

                ErrorResult = New Result
                ' ProviderRef may still be Nothing when parsing failed before the constructor ran,
                ' so the error text falls back to the GUID and version this call was given.
                ErrorResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError", String.Format("providername={0}", If(ProviderRef Is Nothing, String.Empty, ProviderRef.Name)))
                ErrorResult.AdvancedErrors = String.Format("The Provider: (Name: {0}, Guid: {1}, Version: {2} has an invalid Config XML document.", _
                    If(ProviderRef Is Nothing, String.Empty, ProviderRef.Name), If(ProviderRef Is Nothing, ProviderGuid, ProviderRef.ProviderGuid).ToString, If(ProviderRef Is Nothing, ProviderVersion, ProviderRef.Version))
                Result.AppendChild(ErrorResult)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProvider", _
                String.Format("Failed to extracted Provider data.") _
                )
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Asks the broker on ServerRef for every installed provider, with no task parameters, and
    ''' appends one Provider per configuration node to ProvidersRef. Items already in the collection
    ''' are kept. A parse failure stops at the failing node, keeps the providers added so far, and
    ''' appends a single error child that carries the exception message.
    ''' </summary>
    Friend Shared Function GetProviders(ByRef ServerRef As Server, ByRef ProvidersRef As ProviderCollection) As Result

        Dim Result As Result = Nothing
        Dim ErrorResult As Result = Nothing
        Dim Tasks As New TaskCollection
        Dim Xml As XmlDocument = Nothing
        Dim Nodes As XmlNodeList = Nothing
        Dim p As Provider = Nothing
        Dim OnlineServiceType As Integer = 1 ' default is web server
        Dim onlineServiceTypeXml As XmlNode = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviders", _
            String.Format("Attempting to retrieve the Providers installed on Server Id {0}.", _
                ServerRef.ServerId) _
            )

        'Get providers
        Tasks.Add("GetProviders", ServerRef, Nothing, True)

        Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

        'Check if the tasks were successfully executed
        If Result.Status = ResponseStatus.Success Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviders", _
                    "Successfully retrieved Providers from the Broker.")

                Xml = Result.GetXml

                'Load the nodes into the array
                Nodes = Xml.SelectNodes("providers/provider/configuration")

                ' An empty provider list adds nothing and still returns the broker's successful
                ' Result.
                If Nodes.Count <> 0 Then

                    'Loop through each node and extract info
                    For Each n As XmlNode In Nodes
                        ' Reset for each provider so a later provider without the property does
                        ' not inherit an earlier provider's code.
                        OnlineServiceType = 1 ' default is web server
                        'check if online service xml tag exists
                        onlineServiceTypeXml = n.SelectSingleNode("./assembly/properties/property[@Name='OnlineServiceType']")
                        ' When present, the property's Value must be integer text, otherwise
                        ' Integer.Parse throws and aborts the parse; the remaining properties are
                        ' required exactly as in GetProvider.
                        If onlineServiceTypeXml IsNot Nothing Then
                            OnlineServiceType = Integer.Parse(onlineServiceTypeXml.Attributes("Value").Value)
                        End If

                        'Add our data into the provider object
                        p = New Provider(New Guid(n.SelectSingleNode("./assembly").Attributes("Guid").Value), _
                            Integer.Parse(n.SelectSingleNode("./assembly/properties/property[@Name='Type']").Attributes("Value").Value), _
                            OnlineServiceType, _
                            ServerRef.ServerId, _
                            n.SelectSingleNode("./assembly").Attributes("Name").Value, _
                            n.SelectSingleNode("./assembly/properties/property[@Name='FriendlyName']").Attributes("Value").Value, _
                            n.SelectSingleNode("./assembly/properties/property[@Name='Version']").Attributes("Value").Value, _
                            n.SelectSingleNode("./assembly/properties/property[@Name='Culture']").Attributes("Value").Value, _
                            n.SelectSingleNode("./assembly/properties/property[@Name='PublicKeyToken']").Attributes("Value").Value, _
                            Boolean.Parse(n.SelectSingleNode("./assembly/properties/property[@Name='IsIpRequired']").Attributes("Value").Value), _
                            New DateTime(Long.Parse(n.SelectSingleNode("./assembly/properties/property[@Name='CreationDate']").Attributes("Value").Value), DateTimeKind.Utc), _
                             New DateTime(Long.Parse(n.SelectSingleNode("./assembly/properties/property[@Name='LastModifiedDate']").Attributes("Value").Value), DateTimeKind.Utc))

                        'Add our provider to the provider collection
                        ProvidersRef.Add(p)
                    Next

                End If

                ' Logged both when providers were added and when the list was empty.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviders", _
                    "Successfully extracted Providers data." _
                    )
            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviders", _
                    String.Format("The exception {0} occurred while attempting to retrieve Providers.", Ex.Message) _
                    )

                ErrorResult = New Result
                ErrorResult.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ProviderError")
                ErrorResult.AdvancedErrors = String.Format("There is an invalid Config XML document in one of the Providers on the remote machine, which has cause the exception: {0}.", _
                    Ex.Message)
                Result.AppendChild(ErrorResult)

            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviders", _
                String.Format("Failed to extracted Providers data.") _
                )
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Builds SitePath\Providers\GUID-in-upper-case\Version from the registry. For example, a
    ''' SitePath of D:\Web and version 2.1 give D:\Web\Providers\GUID\2.1. Any exception is logged
    ''' and yields an empty string. Directory.Exists returns False for an empty path, so
    ''' UpdateProviderInterface then goes on to refresh the files.
    ''' </summary>
    Friend Shared Function GetProviderInterfaceLocation(ByRef ProviderRef As Provider) As String
        Dim TempLocation As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderInterfaceLocation", _
            String.Format("Attempting to determine the interface location for the Provider (Guid: {0}, Version: {1}).", _
                ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version) _
            )

        Try
            ' SitePath is appended exactly as stored, so the result is only well formed when that
            ' value has no trailing backslash.
            TempLocation.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath"))
            TempLocation.Append("\Providers\")
            TempLocation.Append(ProviderRef.ProviderGuid.ToString.ToUpper)
            TempLocation.Append("\")
            TempLocation.Append(ProviderRef.Version)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderInterfaceLocation", _
                String.Format("Successfully determined the interface location for Provider (Guid: {0}, Version: {1} as {2}).", _
                    ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, TempLocation.ToString) _
                )
        Catch Ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProviderInterfaceLocation", _
                String.Format("The exception {0} occurred while attempting to determine the Provider interface location.", Ex.Message) _
                )
            ' Clears any partially built path so the caller gets an empty string rather than a
            ' truncated location.
            TempLocation.Remove(0, TempLocation.Length)
        End Try

        Return TempLocation.ToString
    End Function

    ''' <summary>
    ''' Makes two broker round trips. The first fetches the interface archive from the provider's
    ''' server; unless its error code is -2, the archive is sent on in a DistributeFiles task to the
    ''' control server. The Result returned is from the last call made, or the first call's Result
    ''' rewritten as a success in the -2 case. A broker failure on the first call is returned
    ''' unchanged.
    ''' </summary>
    Friend Shared Function DistributeProviderFiles(ByRef ProviderRef As Provider) As Result
        Dim Result As Result = Nothing
        Dim Tasks As TaskCollection = Nothing
        Dim TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
        Dim Xml As XmlDocument = Nothing
        Dim ProviderInterfaceNode As XmlNode = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
            String.Format("Attempting to retrieve the interface files for the Provider (Guid: {0}, Version: {1}) from Server Id: {2}.", _
                ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ServerId) _
            )
        Try
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                "Attempting to distribute Provider interface files." _
                )

            'Initialise object
            Tasks = New TaskCollection
            TaskParameters = New SOLTAVIK.Base.ParameterPropertyCollection

            'Add parameters
            TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("ProviderGuid", ProviderRef.ProviderGuid.ToString.ToUpper))
            TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("ProviderVersion", ProviderRef.Version))
            'Prepare core broker tasks in order to retrieve information on the remote machine
            Tasks.Add("GetProviderFiles", ProviderRef.ParentServer, TaskParameters, True)

            'Execute tasks and wait for a response
            Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
            ' Both collections are emptied once the first call returns, so the Tasks collection
            ' reused below carries only the DistributeFiles task.
            Tasks.Clear()
            TaskParameters.Clear()

            'Check if our module interface file stream was successfully extracted
            If Result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                    "Successfully retrieved Provider interface files from the Broker.")

                ' Any error code other than -2 goes on to unpack and distribute the archive; -2
                ' skips distribution.
                If Result.ErrorCode <> -2 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                         "Attempting to distribute Provider interface files.")

                    'Build the interface file location
                    Xml = Result.GetXml

                    'Get the file node
                    ProviderInterfaceNode = Xml.SelectSingleNode("interface_files")

                    'Add parameters
                    TaskParameters = New SOLTAVIK.Base.ParameterPropertyCollection
                    ' Guid and Version are taken from the returned interface_files node rather
                    ' than from ProviderRef. A missing node, attribute or archive child throws
                    ' here and produces the generic error.
                    TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("Guid", ProviderInterfaceNode.Attributes("Guid").Value))
                    TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("Version", ProviderInterfaceNode.Attributes("Version").Value))
                    TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("InterfaceType", "Providers"))
                    TaskParameters.Add(New SOLTAVIK.Base.ParameterProperty("InterfaceArchive", ProviderInterfaceNode.SelectSingleNode("./archive").InnerText))

                    ' This task goes to the control server, not to the provider's own server that
                    ' supplied the archive.
                    Tasks.Add("DistributeFiles", SystemSetting.ControlServer, TaskParameters, True)

                    'Execute tasks and wait for a response
                    Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
                    ' The second call's Result replaces the first and is returned whether it
                    ' succeeded or not; a failure is only logged at debug level.
                    If Result.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                            String.Format("The Broker has successfully distributed interface files for Provider (Guid: {0}, Version: {1}).", ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version) _
                        )
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                            String.Format("The Broker has failed to distribute interface files for Provider (Guid: {0}, Version: {1}).", ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version) _
                        )
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                         String.Format("No interface files were present for the Provider (Guid: {0}, Version: {1}) from Server Id: {2}.", ProviderRef.ProviderGuid.ToString.ToUpper, ProviderRef.Version, ProviderRef.ServerId) _
                     )
                    ' Overwrites the first call's Result with a success status, so a provider
                    ' without interface files is not reported as a failure.
                    Result.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                End If

            End If

        Catch Ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DistributeProviderFiles", _
                String.Format("The exception {0} occurred while attempting to distribute Provider interface files.", Ex.Message) _
                )
            Result = New Result
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")


            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to distribute Provider interface files: {0}.", _
                Ex.StackTrace)

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Writes the provider row through the ProviderUpdate procedure, with LastModifiedDate set to
    ''' the current UTC time in ticks. A zero return code gives a success Result whose string is the
    ''' upper-case GUID. A non-zero code with no exception leaves the Result as constructed, with no
    ''' response set here. A SqlException gives an error with the stack trace, and any other
    ''' exception propagates after the connection is closed.
    ''' </summary>
    Friend Shared Function Save(ByVal ProviderGuid As Guid, ByVal ProviderType As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ProviderName As String, ByVal ProviderFriendlyName As String, ByVal IsIpRequired As Boolean, ByVal ProviderVersion As String) As Result
        'Create the result object
        Dim Result As New Result
        Dim Connection As New SqlConnection
        Dim ResponseId As Integer
        ' Collects the parameter values only for the debug message, so they are formatted before
        ' the connection is opened.
        Dim Out As New StringBuilder
        Dim DateTimeNow As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            String.Format("Attempting to save Provider data to the database.") _
            )

        'Connection string retrieved from the Core Engine
        Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try
            'Append the values for logging purposes
            Out.AppendFormat("(@ProviderGuid: {0}, ProviderTypeCode: {1}", ProviderGuid.ToString.ToUpper, ProviderType)
            Out.AppendFormat("@OnlineServiceTypeCode: {0}, @Name: {1}, ", OnlineServiceTypeCode, ProviderName)
            Out.AppendFormat("@FriendlyName: {0}, @IsIpRequired: {1}, ", ProviderFriendlyName, IsIpRequired)
            ' The same tick value of DateTimeNow is both logged and passed to the procedure, so
            ' the log matches what was stored.
            Out.AppendFormat("@ProviderVersion: {0}, @LastModifiedDate: {1})", ProviderVersion, DateTimeNow.Ticks)

            'Open the connection
            Connection.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                String.Format("Executing stored procedure ProviderUpdate with parameters {0}.", Out.ToString) _
                )
            ' The returned ResponseId is not used; only the procedure's return code decides the
            ' outcome.
            If Helm4DB.ProviderUpdate(Connection, ProviderGuid, ProviderType, OnlineServiceTypeCode, ProviderName, ProviderFriendlyName,
                IsIpRequired, ProviderVersion, DateTimeNow.Ticks, ResponseId) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure ProviderUpdate executed successfully." _
                    )
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ProviderUpdate")
                ' UpdateProvider checks only for an Error status, so this string is extra
                ' information for other callers.
                Result.SetString(ProviderGuid.ToString().ToUpper)
            End If

        Catch Ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                "The stored procedure ProviderUpdate failed with the following exceptions..." _
                )
            ' Every SqlError is logged below, but only the stack trace goes into AdvancedErrors;
            ' the individual server messages reach the log only.
            Result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                 "storedprocedurename=ProviderUpdate")
            For Each Err As SqlError In Ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number.ToString, _
                         Err.Message))
            Next
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Provider: {0}", Ex.StackTrace)
        Finally
            'Close the connection
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                ' As in the other database methods, cleanup runs only if Open succeeded.
                Connection.Dispose()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes the provider row by GUID alone through ProviderDelete. The result handling follows
    ''' Save: a zero return code gives success, a SqlException gives an error, and other exceptions
    ''' propagate after the Finally block. On success the Result string is the provider's Key rather
    ''' than its GUID.
    ''' </summary>
    Friend Shared Function Delete(ByRef ProviderRef As Provider) As Result
        'Create the result object
        Dim Result As New Result
        Dim Connection As New SqlConnection
        Dim ResponseId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            String.Format("Attempting to delete a Provider from the database.") _
            )

        'Connection string retrieved from the Core Engine
        Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try
            'Open the connection
            Connection.Open()

            'Execute the stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
               String.Format("Executing stored procedure ProviderDelete with parameters (@ProviderGuid: {0}).", _
                   ProviderRef.ProviderGuid.ToString.ToUpper) _
               )
            If Helm4DB.ProviderDelete(Connection, ProviderRef.ProviderGuid, ResponseId) = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure ProviderDelete executed successfully." _
                    )
                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ProviderDelete")
                ' Returns ProviderRef.Key, unlike Save, which returns the upper-case GUID.
                Result.SetString(ProviderRef.Key)
            End If

        Catch Ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "The stored procedure ProviderDelete failed with the following exceptions..." _
                )
            ' Error text and logging follow the same pattern as Save, naming ProviderDelete as the
            ' failed procedure.
            Result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ProviderDelete")
            For Each Err As SqlError In Ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", Err.Procedure, Err.Number.ToString, _
                         Err.Message))
            Next
            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Provider: {0}", Ex.StackTrace)
        Finally
            'Close the connection
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        Return Result
    End Function

End Class
