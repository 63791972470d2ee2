' Manages domain-registration template properties from two sources: rows in SQL Server reached
' through Helm4DB stored-procedure wrappers, and a registrar XML configuration file read with
' XmlDocument. Each database method opens a new SqlConnection from HelmData's connection string
' and calls one wrapper. It maps a zero return to a success Result and a SqlException to an error
' Result, logging each SqlError, then closes the connection in Finally. The XML methods find the
' extension element whose Name matches the requested extension in any letter case. They copy its
' attributes into ByRef outputs or into collections, with PopulatePropertiesFromXml turning
' property elements into DomainRegistrationTemplateProperty objects. Callers reach the engine
' through the shared instance from GetInstance and read status from the returned Result.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
    ''' <summary>
    ''' Keeps no per-call state in fields, so every method works only from its arguments, the
    ''' database and the configuration file.
    ''' </summary>
    Public Class DomainRegistrationTemplateEngine

        ''' <summary>
        ''' The single cached engine, filled on the first GetInstance call and returned on every
        ''' later one.
        ''' </summary>
        Private Shared _engine As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationTemplateEngine
        ''' <summary>
        ''' Passed as the class argument of every Log call so that entries can be traced back to
        ''' this engine.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistrationTemplateEngine"

        '''<exclude/>
        Friend Sub New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

        End Sub

        '''<exclude/>
        Friend Shared Function GetInstance() As DomainRegistrationTemplateEngine

            ' Creates the engine on first use only; later calls skip the construction and return
            ' the stored object.
            If _engine Is Nothing Then
                _engine = New DomainRegistrationTemplateEngine
            End If

            Return _engine

        End Function

        ''' <summary>
        ''' Writes one property to the database and picks insert or update from its state flags.
        ''' IsNew sends it to DomainRegistrationManualPropertyAdd, otherwise IsDirty sends it to
        ''' DomainRegistrationManualPropertyUpdate. A property that is neither is not written, and
        ''' its Result never has SetResponse called. Both flags are cleared only after the procedure
        ''' returns zero, so a failed save leaves the object marked for the same action on the next
        ''' attempt.
        ''' </summary>
        Friend Function Save(ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty) As Result

            ' Returned as constructed unless a branch below sets a response, so a nonzero
            ' procedure result reaches the caller without a status set by this method.
            Dim RetVal As New Result
            Dim cn As New SqlConnection
            ' Holds only a readable parameter list for the debug log; the stored procedure
            ' receives its values directly as arguments.
            Dim commandText As New StringBuilder
            Dim ReturnValue As Integer
            Dim ProcResult As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save DomainRegistrationTemplateProperty data to the database.")

            If DomainRegistrationTemplatePropertyRef.IsNew Then

                ' Each save gets its own connection from the shared connection string; the engine
                ' holds no connection between calls.
                cn.ConnectionString = HelmData.GetInstance.GetConnStr

                Try
                    ' Mirrors the arguments passed below, with the creation date written as its
                    ' Ticks count; ticks are 100-nanosecond units, so two dates one second apart
                    ' differ by 10,000,000.
                    commandText.AppendFormat("(@DomainRegistrationExtId: {0}, @PropertyName {1} @FriendlyName {2} @PropertyType {3} @DataType {4} @RegularExpression {5} @MinimumValue {6} @MaximumValue {7} @DefaultValue {8} @Required {9} @IsTransferProperty {10} @CreationDate {11}", DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId, DomainRegistrationTemplatePropertyRef.PropertyName, DomainRegistrationTemplatePropertyRef.GetFriendlyName(False), DomainRegistrationTemplatePropertyRef.PropertyTypeNo, DomainRegistrationTemplatePropertyRef.DataType, DomainRegistrationTemplatePropertyRef.RegularExpression, DomainRegistrationTemplatePropertyRef.MinimumValue, DomainRegistrationTemplatePropertyRef.MaximumValue, DomainRegistrationTemplatePropertyRef.DefaultValue, DomainRegistrationTemplatePropertyRef.Required, DomainRegistrationTemplatePropertyRef.IsTransferProperty, DomainRegistrationTemplatePropertyRef.CreationDateUTC.Ticks)
                    cn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationPropertyUpdate with parameters {0}.", commandText.ToString))
                    ' An insert carries CreationDateUTC ticks, while the update branch carries
                    ' LastModifiedDateUTC; GetFriendlyName is called with False both for the log
                    ' text and for the stored value.
                    ProcResult = Helm4DB.DomainRegistrationManualPropertyAdd(cn, DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId, DomainRegistrationTemplatePropertyRef.PropertyName, DomainRegistrationTemplatePropertyRef.GetFriendlyName(False), DomainRegistrationTemplatePropertyRef.PropertyTypeNo, DomainRegistrationTemplatePropertyRef.DataType, DomainRegistrationTemplatePropertyRef.RegularExpression, DomainRegistrationTemplatePropertyRef.MinimumValue, DomainRegistrationTemplatePropertyRef.MaximumValue, DomainRegistrationTemplatePropertyRef.DefaultValue, DomainRegistrationTemplatePropertyRef.Required, DomainRegistrationTemplatePropertyRef.IsTransferProperty, DomainRegistrationTemplatePropertyRef.CreationDateUTC.Ticks, ReturnValue)

                    ' If the return value is zero then we know that
                    ' the update was successful and we can simply 
                    ' return the Result. 
                    If (ProcResult = 0) Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationManualPropertyAdd executed successfully.")

                        ' Set the response for the Result
                        ' to complete.
                        RetVal.SetResponse(ResponseStatus.SuccessInformation, _
                                                    2, _
                                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                    "storedprocedurename=DomainRegistrationManualPropertyAdd")

                        ' Clearing both flags after a zero result makes a second Save on the
                        ' unchanged object skip the database entirely.
                        DomainRegistrationTemplatePropertyRef.IsNew = False
                        DomainRegistrationTemplatePropertyRef.IsDirty = False

                    End If

                Catch er As SqlException

                    ' Only SqlException is handled here; any other exception raised while opening
                    ' or executing leaves Save after the Finally block has run.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationManualPropertyAdd failed with the following exceptions...")
                    RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                                3, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                "storedprocedurename=DomainRegistrationManualPropertyAdd")

                    ' One SqlException can carry several SqlError entries, one per server message,
                    ' so each is logged with its procedure name and number.
                    For Each errorSql As SqlError In er.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorSql.Procedure, errorSql.Number, errorSql.Message))
                    Next
                    ' The stack trace goes into AdvancedErrors, separate from the response status
                    ' set just above.
                    RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to add an DomainRegistrationManualPropertyAdd: {0}", er.StackTrace)

                Finally

                    ' Closing is conditional because Open may have failed, in which case the
                    ' connection never reached the Open state.
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                        cn.Dispose()
                    End If

                End Try

            Else

                ' An existing property is written only when something has marked it dirty; a clean
                ' existing object returns without touching the database.
                If DomainRegistrationTemplatePropertyRef.IsDirty Then

                    cn.ConnectionString = HelmData.GetInstance.GetConnStr

                    Try
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationManualPropertyUpdate with parameters {0}.", commandText.ToString))
                        commandText.AppendFormat("(@DomainRegistrationExtId: {0}, @PropertyName {1} @FriendlyName {2} @PropertyType {3} @DataType {4} @RegularExpression {5} @MinimumValue {6} @MaximumValue {7} @DefaultValue {8} @Required {9} @Required {10} @CreationDate {11}", DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId, DomainRegistrationTemplatePropertyRef.PropertyName, DomainRegistrationTemplatePropertyRef.GetFriendlyName(False), DomainRegistrationTemplatePropertyRef.PropertyTypeNo, DomainRegistrationTemplatePropertyRef.DataType, DomainRegistrationTemplatePropertyRef.RegularExpression, DomainRegistrationTemplatePropertyRef.MinimumValue, DomainRegistrationTemplatePropertyRef.MaximumValue, DomainRegistrationTemplatePropertyRef.DefaultValue, DomainRegistrationTemplatePropertyRef.Required, DomainRegistrationTemplatePropertyRef.IsTransferProperty, DomainRegistrationTemplatePropertyRef.CreationDateUTC.Ticks)
                        cn.Open()
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainRegistrationManualPropertyUpdate with parameters {0}.", commandText.ToString))
                        ' Passes both OriginalPropertyName and PropertyName, so the procedure
                        ' receives the name the object had before and the name it has now, plus
                        ' LastModifiedDateUTC ticks instead of the creation date.
                        ProcResult = Helm4DB.DomainRegistrationManualPropertyUpdate(cn, DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId, DomainRegistrationTemplatePropertyRef.OriginalPropertyName, DomainRegistrationTemplatePropertyRef.PropertyName, DomainRegistrationTemplatePropertyRef.GetFriendlyName(False), DomainRegistrationTemplatePropertyRef.PropertyTypeNo, DomainRegistrationTemplatePropertyRef.DataType, DomainRegistrationTemplatePropertyRef.RegularExpression, DomainRegistrationTemplatePropertyRef.MinimumValue, DomainRegistrationTemplatePropertyRef.MaximumValue, DomainRegistrationTemplatePropertyRef.DefaultValue, DomainRegistrationTemplatePropertyRef.Required, DomainRegistrationTemplatePropertyRef.IsTransferProperty, DomainRegistrationTemplatePropertyRef.LastModifiedDateUTC.Ticks, ReturnValue)

                        ' If the return value is zero then we know that
                        ' the update was successful and we can simply 
                        ' return the Result. 
                        If (ProcResult = 0) Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationManualPropertyUpdate executed successfully.")

                            ' Set the response for the Result
                            ' to complete.
                            RetVal.SetResponse(ResponseStatus.SuccessInformation, _
                                                        2, _
                                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                        "storedprocedurename=DomainRegistrationManualPropertyUpdate")

                            ' IsNew is already False on this branch; setting it again leaves the
                            ' object in the same saved state that the insert branch produces.
                            DomainRegistrationTemplatePropertyRef.IsNew = False
                            DomainRegistrationTemplatePropertyRef.IsDirty = False

                        End If

                    Catch er As SqlException

                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainRegistrationManualPropertyUpdate failed with the following exceptions...")

                        RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                                                        3, _
                                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                        "storedprocedurename=DomainRegistrationManualPropertyUpdate")
                        For Each errorSql As SqlError In er.Errors
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorSql.Procedure, errorSql.Number, errorSql.Message))
                        Next
                        RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to update an DomainRegistrationManualPropertyUpdate: {0}", er.StackTrace)

                    Finally

                        If cn.State = ConnectionState.Open Then
                            cn.Close()
                            cn.Dispose()
                        End If

                    End Try

                End If

            End If

            ' Reached by all three paths: after an insert, after an update, or with no write at
            ' all.
            Return RetVal

        End Function

        ''' <summary>
        ''' Builds a new property from the given values and persists it through the property's own
        ''' Save. The object is handed back through the ByRef argument even when saving fails. Any
        ''' exception, not only SqlException, is turned into an error Result here, so a Create
        ''' caller receives a Result in place of the exception.
        ''' </summary>
        Friend Function Create(ByVal DomainRegistrationExtId As Integer, _
                                 ByVal PropertyName As String, _
                                 ByVal FriendlyName As String, _
                                 ByVal PropertyType As String, _
                                 ByVal DataType As String, _
                                 ByVal RegularExpression As String, _
                                 ByVal MinimumValue As Int32, _
                                 ByVal MaximumValue As Int32, _
                                 ByVal DefaultValue As String, _
                                 ByVal Required As Boolean, _
                                 ByVal IsTransferProperty As Boolean, _
                                 ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty _
                                 ) As Result

            Dim RetVal As Result = Nothing
            Dim Utc As DateTime
            Utc = DateTime.UtcNow

            Try

                ' The argument order here starts with the extension id and ends with the transfer
                ' flag. The constructor call in PopulatePropertiesFromXml differs: it has no
                ' extension id and adds a checkbox group.
                DomainRegistrationTemplatePropertyRef = New DomainRegistrationTemplateProperty(DomainRegistrationExtId, PropertyName, FriendlyName, PropertyType, DataType, RegularExpression, MinimumValue, MaximumValue, DefaultValue, Required, IsTransferProperty)

                ' Marking the object new before saving sends it down the insert path, as the Save
                ' method in this class does for IsNew.
                DomainRegistrationTemplatePropertyRef.IsNew = True
                RetVal = DomainRegistrationTemplatePropertyRef.Save
                ' Success is judged by status alone; any other status is logged as a failure but
                ' still returned to the caller unchanged.
                If RetVal.Status = ResponseStatus.SuccessInformation Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created DomainRegistrationTemplateProperty '{0}'.", PropertyName))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create DomainRegistrationTemplateProperty '{0}'.", PropertyName))
                End If

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a DomainRegistrationTemplateProperty.", ex.Message))
                ' A new Result is created because the exception may have been thrown before RetVal
                ' was ever assigned by Save.
                RetVal = New Result
                RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                            1, _
                            "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                RetVal.AdvancedErrors = String.Format("The following exception occurred while attempting to create a DomainRegistrationTemplateProperty: {0}.", ex.StackTrace)

            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Removes the stored row matching the property's extension id and current PropertyName.
        ''' OriginalPropertyName is not consulted, so a property renamed in memory but not yet saved
        ''' is deleted by its new name. The object's IsNew and IsDirty flags are left as they were.
        ''' </summary>
        Friend Function Delete(ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty) As Result

            Dim RetVal As New Result
            Dim cn As New SqlConnection
            Dim ReturnValue As Integer
            Dim ProcResult As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a DomainRegistrationTemplateProperty from the database.")

            cn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                ' Opening inside Try means a SqlException from Open is reported through the error
                ' Result rather than escaping.
                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure DomainRegistrationManualPropertyDelete with parameters (@PropertyName: {0} @DomainRegistrationExtId: {1}).", DomainRegistrationTemplatePropertyRef.PropertyName, DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId))
                ProcResult = Helm4DB.DomainRegistrationManualPropertyDelete(cn, DomainRegistrationTemplatePropertyRef.DomainRegistrationExtId, DomainRegistrationTemplatePropertyRef.PropertyName, ReturnValue)

                ' If the return value is zero then we know that
                ' the update was successful and we can simply 
                ' return the Result. 
                If (ProcResult = 0) Then

                    ' A nonzero procedure result skips this block and leaves RetVal without a
                    ' response, as in Save.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationManualPropertyDelete executed successfully.")

                    ' Set the response for the Result
                    ' to complete.
                    RetVal.SetResponse(ResponseStatus.SuccessInformation, _
                                                2, _
                                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                "storedprocedurename=DomainRegistrationManualPropertyDelete")

                End If

            Catch er As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainRegistrationManualPropertyDelete failed with the following exceptions...")

                RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                                                3, _
                                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                "storedprocedurename=DomainRegistrationManualPropertyDelete")
                For Each errorSql As SqlError In er.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorSql.Procedure, errorSql.Number, errorSql.Message))
                Next
                RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to delete an DomainRegistrationManualPropertyDelete: {0}", er.StackTrace)

            Finally

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Reads the whois settings for one extension from the registrar XML file into the four
        ''' ByRef arguments. Only attributes present on the matching extension element overwrite
        ''' their argument, and absent ones keep the caller's value, so defaults must be set before
        ''' the call. A missing file or an unmatched extension still returns success with every
        ''' argument untouched.
        ''' </summary>
        Friend Function GetDomainRegistrationTemplateWhoisData(ByVal DomainExtension As String, ByVal RegistrarConfigFile As String, ByRef PerformWhoisOnDomain As Boolean, ByRef WhoisServer As String, ByRef WhoisPort As Integer, ByRef ExpectedResultForRegisteredDomain As String) As Result

            Dim result As New Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateWhoisData", String.Format("Attempting to load Whois data From template for Domain {0}'.", DomainExtension))

            Dim registrarConfigPath As String
            Dim registrarDoc As XmlDocument
            Dim extensionsNode As XmlNode
            Dim extensionNode As XmlNode
            Dim attributeNode As XmlAttribute
            Try

                registrarConfigPath = RegistrarConfigFile
                registrarDoc = New XmlDocument
                ' With no resolver, Load does not fetch external DTDs or entities that the file
                ' refers to.
                registrarDoc.XmlResolver = Nothing
                ' Upper-casing once here lets each element's Name be compared after its own
                ' ToUpper, so com, COM and Com all match.
                DomainExtension = DomainExtension.ToUpper()

                ' A missing file is not treated as an error: control falls through to the success
                ' response below.
                If File.Exists(registrarConfigPath) Then

                    registrarDoc.Load(registrarConfigPath)
                    ' If the settings path is absent, SelectSingleNode returns Nothing and the
                    ' loop below throws, which the Catch turns into an error Result.
                    extensionsNode = registrarDoc.SelectSingleNode("/configuration/settings/extensions")
                    ' Every child of extensions must be an element carrying a Name attribute. A
                    ' child without one, or a comment node, throws on the lookup below and ends
                    ' the search with an error.
                    For Each extensionNode In extensionsNode.ChildNodes

                        If extensionNode.Attributes("Name").InnerText.ToUpper = DomainExtension Then

                            For Each attributeNode In extensionNode.Attributes

                                ' Attribute names are matched in any letter case, and attributes
                                ' not listed here are ignored.
                                Select Case attributeNode.Name.ToUpper

                                    Case "PERFORMWHOIS"

                                        ' Boolean.Parse accepts True or False in any letter case;
                                        ' any other text throws and produces the error Result.
                                        PerformWhoisOnDomain = Boolean.Parse(attributeNode.InnerText)

                                    Case "WHOISSERVER"

                                        WhoisServer = attributeNode.InnerText

                                    Case "WHOISPORT"

                                        ' IsNumeric keeps empty or text values from being parsed,
                                        ' leaving WhoisPort unchanged. A value it accepts but
                                        ' Int32.Parse rejects, such as 43.5, still throws into the
                                        ' Catch.
                                        If IsNumeric(attributeNode.InnerText) Then
                                            WhoisPort = Int32.Parse(attributeNode.InnerText)
                                        End If

                                    Case "EXPECTEDRESULTFORREGISTEREDDOMAIN"

                                        ExpectedResultForRegisteredDomain = attributeNode.InnerText

                                End Select

                            Next

                            ' Stops at the first element whose Name matches, so a later element
                            ' for the same extension is never read.
                            Exit For

                        End If

                    Next

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateWhoisData", String.Format("DomainRegistrationTemplateEngine for extension {0} loaded whois data succesfully.", DomainExtension))
                ' The upper-cased extension text is passed as the response's final argument.
                result.SetResponse(ResponseStatus.SuccessInformation, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", DomainExtension)

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "GetDomainRegistrationTemplateWhoisData", _
                          String.Format("The exception {0} occurred while attempting to load Whois data From template.", ex.Message))
                result.SetResponse(ResponseStatus.ErrorInformation, _
                                                    1, _
                                                    "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to load Whois data From template: {0}.", ex.StackTrace)

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Builds the property list and checkbox groups for one extension from the registrar XML
        ''' file. Properties come first from the extension's own properties element, then from the
        ''' matching extensiongroups entry, both appended through PopulatePropertiesFromXml.
        ''' Checkbox groups come only from that entry. Collections passed as Nothing are created;
        ''' otherwise new items are appended, and items added before an exception stay in them.
        ''' </summary>
        Friend Function GetDomainRegistrationTemplateProperties(ByVal DomainExtension As String, ByVal RegistrarConfigFile As String, ByRef DomainRegistrationTemplatePropertyCollectionRef As DomainRegistrationTemplatePropertyCollection, ByRef DomainRegistrationTemplateCheckboxGroupCollectionRef As DomainRegistrationTemplateCheckboxGroupCollection) As Result

            Dim result As New Result
            Dim xmlPropertiesNode As XmlNode = Nothing
            Dim extensionGroups As XmlNode = Nothing
            Dim xmlGroupNames As XmlNode = Nothing
            Dim registrarConfigPath As String = RegistrarConfigFile
            Dim checkboxGroupName As String = ""
            Dim friendlyName As String = ""
            Dim registrarPropertyFriendlyName As String = ""
            Dim dataType As String = ""
            Dim regularExpression As String = ""
            Dim minimumValue As Integer = 0
            Dim maximumValue As Integer = 0
            Dim required As Boolean = False
            Dim propertyValues As String = ""

            Dim checkboxGroup As DomainRegistrationTemplateCheckboxGroup
            Dim checkboxGroupNode As XmlNode
            Dim checkboxGroupCollection As XmlNode = Nothing
            Dim registrarDoc As New XmlDocument

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", "Attempting to retrieve Domain Extension Config")

            Try

                ' Creating the collections only when they are Nothing lets a caller gather results
                ' from several calls into one collection.
                If DomainRegistrationTemplatePropertyCollectionRef Is Nothing Then DomainRegistrationTemplatePropertyCollectionRef = New DomainRegistrationTemplatePropertyCollection() ' Create an collection object with the results
                If DomainRegistrationTemplateCheckboxGroupCollectionRef Is Nothing Then DomainRegistrationTemplateCheckboxGroupCollectionRef = New DomainRegistrationTemplateCheckboxGroupCollection

                DomainExtension = DomainExtension.ToUpper()

                ' As in the whois reader, a missing file returns success with the collections left
                ' as they came in.
                If File.Exists(registrarConfigPath) Then
                    registrarDoc.XmlResolver = Nothing
                    registrarDoc.Load(registrarConfigPath)
                    Dim extensionsNode As XmlNode = registrarDoc.SelectSingleNode("/configuration/settings/extensions")
                    ' extensiongroups is used only once an extension matches; if it is absent at
                    ' that point, iterating its children throws and the Catch reports an error.
                    extensionGroups = registrarDoc.SelectSingleNode("/configuration/settings/extensiongroups")
                    For Each extensionNode As XmlNode In extensionsNode.ChildNodes
                        ' This loop has no Exit For, so every element with a matching Name is
                        ' processed and each one adds its properties again.
                        If extensionNode.Attributes("Name").InnerText.ToUpper = DomainExtension Then
                            xmlPropertiesNode = extensionNode.SelectSingleNode("properties")
                            ' Each group lists the extensions it applies to in a names attribute
                            ' separated by semicolons. For names="com;net" and extension NET, the
                            ' split gives com and net, and net matches after upper-casing. Spaces
                            ' are not trimmed, so "com; net" yields " net", which does not match.
                            For Each extensionGroup As XmlNode In extensionGroups.ChildNodes
                                Dim xmlNames As XmlAttribute = extensionGroup.Attributes("names")

                                If Not xmlNames Is Nothing Then

                                    For Each name As String In xmlNames.InnerText.Split(";"c)
                                        If name.ToUpper = DomainExtension.ToUpper Then
                                            xmlGroupNames = extensionGroup.SelectSingleNode("properties")
                                            checkboxGroupCollection = extensionGroup.SelectSingleNode("CheckboxGroups")
                                            ' Exit For leaves only the name loop, and the scan
                                            ' goes on to later groups. A later group that also
                                            ' lists the extension replaces both nodes chosen here,
                                            ' with Nothing if it lacks those children.
                                            Exit For
                                        End If
                                    Next

                                End If

                            Next
                            'Get Property Settings
                            If Not xmlPropertiesNode Is Nothing Then
                                ' The extension's own properties are added before the group's, so
                                ' extension-specific entries come first in the collection.
                                PopulatePropertiesFromXml(xmlPropertiesNode, DomainRegistrationTemplatePropertyCollectionRef)
                            End If

                            If Not xmlGroupNames Is Nothing Then
                                PopulatePropertiesFromXml(xmlGroupNames, DomainRegistrationTemplatePropertyCollectionRef)
                            End If

                            If Not checkboxGroupCollection Is Nothing Then

                                ' Get Checkbox Groups
                                For Each checkboxGroupNode In checkboxGroupCollection.ChildNodes

                                    ' Reset for each group so that a missing attribute does not
                                    ' inherit the previous group's value.
                                    checkboxGroupName = ""
                                    friendlyName = ""

                                    Dim invertSelection As Boolean = False
                                    Dim selected As Boolean = False

                                    For Each attributeNode As XmlAttribute In checkboxGroupNode.Attributes

                                        Select Case attributeNode.Name.ToUpper

                                            Case "NAME"

                                                checkboxGroupName = attributeNode.InnerText

                                            Case "FRIENDLYNAME"

                                                friendlyName = attributeNode.InnerText

                                            Case "INVERSESELECTION"

                                                ' As with the other flags, only True or False in any
                                                ' letter case parse; other text throws.
                                                invertSelection = Boolean.Parse(attributeNode.InnerText)

                                            Case "ISSELECTED"

                                                selected = Boolean.Parse(attributeNode.InnerText)

                                        End Select

                                    Next

                                    ' A group without a name attribute is still added, with an
                                    ' empty name.
                                    checkboxGroup = New DomainRegistrationTemplateCheckboxGroup(checkboxGroupName, friendlyName, invertSelection, selected)
                                    DomainRegistrationTemplateCheckboxGroupCollectionRef.Add(checkboxGroup)

                                Next
                            End If
                        End If
                    Next
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", String.Format("DomainRegistrationTemplateEngine for extension {0} loaded succesfully.", DomainExtension))
                result.SetResponse(ResponseStatus.SuccessInformation, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", DomainExtension)

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", "Failed load Domain Extension template file.")
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", String.Format("Extension: {0}, Error Number: {1}.", DomainExtension, ex.Message))
                ' This path reports under DomainRegistrationRegistrarPropertyError rather than the
                ' Generic key used by the other failures in this class.
                result.SetResponse(ResponseStatus.ErrorInformation, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationRegistrarPropertyError")
                result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Domain Extension (Extension: {0} : {1}", DomainExtension, ex.StackTrace)

            Finally

            End Try

            Return result

        End Function

        ''' <summary>
        ''' Loads every stored property row for one extension id and appends each as a
        ''' DomainRegistrationTemplateProperty, creating the collection only when it is passed as
        ''' Nothing. Unlike the XML overload, these properties carry their extension id and no
        ''' checkbox group.
        ''' </summary>
        Friend Function GetDomainRegistrationTemplateProperties(ByVal DomainRegistrationExtId As Integer, ByRef DomainRegistrationTemplatePropertyCollectionRef As DomainRegistrationTemplatePropertyCollection) As Result

            Dim RetVal As New Result
            Dim cn As New SqlConnection
            Dim dr As IDataReader = Nothing
            Dim ReturnValue As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", "Attempting to retrieve DomainRegistrationTemplateProperties from the database.")

            cn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                If DomainRegistrationTemplatePropertyCollectionRef Is Nothing Then DomainRegistrationTemplatePropertyCollectionRef = New DomainRegistrationTemplatePropertyCollection() ' Create an collection object with the results

                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", String.Format("Executing stored procedure DomainRegistrationManualPropertyGet with DomainRegistrationExtensionID {0}.", DomainRegistrationExtId))
                ' The reader comes back through the ByRef argument, and the wrapper's integer
                ' result decides whether any rows are read.
                ReturnValue = Helm4DB.DomainRegistrationManualPropertiesGet(cn, DomainRegistrationExtId, dr)

                If (ReturnValue = 0) Then

                    Dim DomainRegistrationTemplateProperty As DomainRegistrationTemplateProperty

                    ' Zero rows still count as success: the collection is left as it came in, and
                    ' the success response is set.
                    While (dr.Read())

                        ' Each column goes through CInt, CStr or CBool. A NULL in any of them
                        ' makes the conversion throw, which is not a SqlException and so leaves
                        ' the method after Finally runs.
                        DomainRegistrationTemplateProperty = New DomainRegistrationTemplateProperty( _
                                                                CInt(dr("DomainRegistrationExtID")), _
                                                                CStr(dr("PropertyName")), _
                                                                CStr(dr("FriendlyName")), _
                                                                CStr(dr("PropertyType")), _
                                                                CStr(dr("DataType")), _
                                                                CStr(dr("RegularExpression")), _
                                                                CInt(dr("MinimumValue")), _
                                                                CInt(dr("MaximumValue")), _
                                                                CStr(dr("DefaultValue")), _
                                                                CBool(dr("Required")), _
                                                                CBool(dr("IsTransferProperty")))

                        DomainRegistrationTemplatePropertyCollectionRef.Add(DomainRegistrationTemplateProperty)
                    End While

                    ' Dispose in Finally follows this Close and also covers the paths that never
                    ' reach this line.
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", "The stored procedure DomainRegistrationManualPropertiesGet executed successfully.")
                    RetVal.SetResponse(ResponseStatus.SuccessInformation, _
                                                        2, _
                                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                        "storedprocedurename=DomainRegistrationManualPropertiesGet")

                End If

            Catch er As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", "The stored procedure DomainRegistrationManualPropertiesGet failed with the following exceptions...")
                RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                                                    3, _
                                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                    "storedprocedurename=DomainRegistrationManualPropertiesGet")
                For Each errorSql As SqlError In er.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorSql.Procedure, errorSql.Number, errorSql.Message))
                Next
                RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrationManualPropertiesGet: {0}", er.StackTrace)

            Finally
                ' The reader is disposed before its connection is closed, since it reads over that
                ' connection.
                If Not dr Is Nothing Then dr.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Loads one stored property by extension id and name into the ByRef argument. When no row
        ''' matches, the argument keeps whatever the caller passed, yet the Result still reports
        ''' success. Callers must therefore check the argument itself, for example for Nothing, not
        ''' just the status.
        ''' </summary>
        Friend Function GetDomainRegistrationTemplateProperty(ByVal DomainRegistrationExtId As Integer, _
                                                           ByVal PropertyName As String, _
                                                           ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty) As Result

            Dim RetVal As New Result
            Dim cn As New SqlConnection
            Dim dr As IDataReader = Nothing
            Dim ReturnValue As Integer

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperty", "Attempting to retrieve GetDomainRegistrationTemplateProperty from the database.")

            cn.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                cn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperty", String.Format("Executing stored procedure DomainRegistrationManualPropertyGet with DomainRegistrationExtensionID {0}.", DomainRegistrationExtId))
                ReturnValue = Helm4DB.DomainRegistrationManualPropertyGet(cn, DomainRegistrationExtId, PropertyName, dr)

                If (ReturnValue = 0) Then

                    ' Only the first row is read; any further rows returned for the same id and
                    ' name are ignored.
                    If (dr.Read()) Then
                        DomainRegistrationTemplatePropertyRef = New DomainRegistrationTemplateProperty( _
                                                                    CInt(dr("DomainRegistrationExtID")), _
                                                                    CStr(dr("PropertyName")), _
                                                                    CStr(dr("FriendlyName")), _
                                                                    CStr(dr("PropertyType")), _
                                                                    CStr(dr("DataType")), _
                                                                    CStr(dr("RegularExpression")), _
                                                                    CInt(dr("MinimumValue")), _
                                                                    CInt(dr("MaximumValue")), _
                                                                    CStr(dr("DefaultValue")), _
                                                                    CBool(dr("Required")), _
                                                                    CBool(dr("IsTransferProperty")))
                    End If

                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperty", "The stored procedure DomainRegistrationManualPropertyGet executed successfully.")
                    RetVal.SetResponse(ResponseStatus.SuccessInformation, _
                                                        2, _
                                                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                        "storedprocedurename=DomainRegistrationManualPropertyGet")

                End If

            Catch er As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperty", "The stored procedure DomainRegistrationManualPropertyGet failed with the following exceptions...")
                RetVal.SetResponse(ResponseStatus.ErrorInformation, _
                                                    3, _
                                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                                    "storedprocedurename=DomainRegistrationManualPropertyGet")
                For Each errorSql As SqlError In er.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainRegistrationTemplateProperty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorSql.Procedure, errorSql.Number, errorSql.Message))
                Next
                RetVal.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve DomainRegistrationManualPropertyGet: {0}", er.StackTrace)

            Finally
                If Not dr Is Nothing Then dr.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                    cn.Dispose()
                End If

            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Converts each child element of a properties node into a
        ''' DomainRegistrationTemplateProperty, appends it to the collection, then fills its list of
        ''' allowed values. Values come from the country list when the VALUES attribute reads
        ''' country in any letter case, and otherwise from a propertyvalues child element.
        ''' Exceptions are not caught here and surface in the calling reader's Catch.
        ''' </summary>
        Private Sub PopulatePropertiesFromXml(ByVal PropertiesNode As XmlNode, ByRef DomainRegistrationTemplatePropertyCollectionRef As DomainRegistrationTemplatePropertyCollection)

            Dim propertyName As String = ""
            Dim friendlyName As String = ""
            Dim dataType As String = ""
            Dim registrarPropertyFriendlyName As String = ""
            Dim regularExpression As String = ""
            Dim minimumValue As Integer = 0
            Dim maximumValue As Integer = 0
            Dim defaultValue As String = ""
            Dim required As Boolean = False
            Dim propertyType As String = ""
            Dim propertyValues As String = ""
            Dim checkboxGroup As String = ""
            Dim isTransferProperty As Boolean = False

            Dim extensionProperty As DomainRegistrationTemplateProperty
            Dim extensionPropertyNode As XmlNode
            Dim xmlAttribute As XmlAttribute

            For Each extensionPropertyNode In PropertiesNode.ChildNodes

                ' Every field is reset per element so that an attribute absent on one property
                ' does not take the previous property's value.
                propertyName = ""
                friendlyName = ""
                dataType = ""
                registrarPropertyFriendlyName = ""
                minimumValue = 0
                maximumValue = 0
                defaultValue = ""
                required = False
                regularExpression = ""
                propertyType = ""
                propertyValues = ""
                checkboxGroup = ""
                isTransferProperty = False

                For Each xmlAttribute In extensionPropertyNode.Attributes

                    ' Attribute names are compared upper-cased, so friendlyName and FRIENDLYNAME
                    ' are the same key; unknown attributes are skipped.
                    Select Case xmlAttribute.Name.ToUpper

                        Case "NAME"
                            propertyName = xmlAttribute.InnerText
                        Case "FRIENDLYNAME"
                            friendlyName = xmlAttribute.InnerText
                        Case "DATATYPE"
                            dataType = xmlAttribute.InnerText
                        Case "REGULAREXPRESSION"
                            regularExpression = xmlAttribute.InnerText
                        Case "MINIMUMVALUE"
                            ' Non-numeric text leaves the limit at 0, while text IsNumeric accepts
                            ' but Int32.Parse rejects, such as 2.5, throws.
                            If IsNumeric(xmlAttribute.InnerText) Then
                                minimumValue = Int32.Parse(xmlAttribute.InnerText)
                            End If
                        Case "MAXIMUMVALUE"
                            If IsNumeric(xmlAttribute.InnerText) Then
                                maximumValue = Int32.Parse(xmlAttribute.InnerText)
                            End If
                        Case "DEFAULT"
                            defaultValue = xmlAttribute.InnerText
                        Case "REQUIRED"
                            required = Boolean.Parse(xmlAttribute.InnerText)
                        Case "TYPE"
                            ' TYPE and VALUES are upper-cased, so type="text" is stored as TEXT
                            ' and values="Country" selects the country branch below.
                            propertyType = xmlAttribute.InnerText.ToUpper
                        Case "CHECKBOXGROUP"
                            checkboxGroup = xmlAttribute.InnerText
                        Case "VALUES"
                            propertyValues = xmlAttribute.InnerText.ToUpper
                        Case "ISTRANSFERPROPERTY"
                            ' Boolean.Parse ignores case, so TRUE, true and True all give True;
                            ' any other text throws.
                            isTransferProperty = Boolean.Parse(xmlAttribute.InnerText.ToUpper)

                    End Select

                Next

                ' This constructor takes no extension id and includes the checkbox group name
                ' instead.
                extensionProperty = New DomainRegistrationTemplateProperty(propertyName, friendlyName, propertyType, dataType, regularExpression, minimumValue, maximumValue, defaultValue, required, checkboxGroup, isTransferProperty)
                ' The property is added to the collection first, and its allowed values go into
                ' its own PropertyValues list afterwards.
                DomainRegistrationTemplatePropertyCollectionRef.Add(extensionProperty)

                Select Case propertyValues

                    Case "COUNTRY"

                        Dim countries As CountryCollection

                        Dim result As Result

                        countries = New CountryCollection()
                        ' The country list is fetched again for every property marked COUNTRY. A
                        ' failed fetch is not reported and leaves the property with no values.
                        result = CountryEngine.GetInstance.GetCountries(countries)

                        If result.Status = ResponseStatus.SuccessInformation Then
                            Dim enumeratorValue As EnumeratorValue

                            For Each country As Country In countries
                                ' The country name becomes the description and the country code
                                ' the value, the same description-then-value order used for XML
                                ' values below.
                                enumeratorValue = New EnumeratorValue(country.Name, country.CountryCode)

                                extensionProperty.PropertyValues.Values.Add(enumeratorValue)
                            Next

                        End If

                    Case Else

                        ' The propertyvalues child is optional; without it, the property has no
                        ' allowed values.
                        Dim propertyValuesNode As XmlNode = extensionPropertyNode.SelectSingleNode("propertyvalues")

                        If Not propertyValuesNode Is Nothing Then

                            Dim enumeratorValue As EnumeratorValue
                            Dim valueNode As XmlNode

                            For Each valueNode In propertyValuesNode.ChildNodes

                                ' Every child must carry both description and value attributes; a
                                ' missing one makes the Value lookup throw and aborts the whole
                                ' read.
                                enumeratorValue = New EnumeratorValue(valueNode.Attributes("description").Value, valueNode.Attributes("value").Value)

                                extensionProperty.PropertyValues.Values.Add(enumeratorValue)

                            Next

                        End If

                End Select

            Next

        End Sub

    End Class
End Namespace
