' Holds one report's stored fields and exposes its save, save-as-copy, delete and run operations,
' each reported back as a Result. Every setter, Save and Delete check the "UpdateAccount"
' permission, and SaveAs checks "CreateAccount". Save and Delete call the base class first and
' only go on when it succeeds; the record work itself is done by the ReportEngine singleton. Run
' feeds caller parameters into a lazily built, cached report engine instance as XSLT variables,
' then transforms the body. Properties reads the parameter list embedded in the body on every
' access.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Response
Imports System.Xml

Namespace Reports
    Public Class Report
        Inherits HelmDataObject

        Private Const CLASS_NAME As String = "Report"

#Region "Property Variables"
        ''' <summary>
        ''' Stays -1 for a report not yet stored, which makes the constructor set IsNew; Save
        ''' replaces it with the id the engine returns.
        ''' </summary>
        Private _reportId As Int32
        ''' <summary>
        ''' When this equals VoidInteger the report counts as a system report, which Delete refuses
        ''' to remove; it also drives the ParentAccount lookup.
        ''' </summary>
        Private _accountId As Int32
        Private _name As String
        Private _description As String
        Private _body As String
        Private _availableToCustomers As Boolean
#End Region

#Region "Object Variables"
        ''' <summary>
        ''' Created on first use by ReportAPI and kept for the life of this instance, so XSLT
        ''' variables set by one Run remain for later runs.
        ''' </summary>
        Private _reportAPI As SOLTAVIK.Helm.ReportEngine.ReportEngine
        Private _account As Account = Nothing
#End Region

#Region "Properties"
        Public ReadOnly Property ReportId() As Integer
            Get
                Return _reportId
            End Get
        End Property

        Public Property AccountId() As Integer
            Get
                Return _accountId
            End Get
            Set(ByVal Value As Integer)
                ' The setters share one pattern: because of AndAlso, the permission is checked
                ' only when the value differs. Without permission the assignment is dropped
                ' silently, with no error and IsDirty unchanged.
                If Value <> _accountId AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _accountId = Value

                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Name() As String
            Get
                Return (_name)
            End Get
            Set(ByVal Value As String)
                ' The comparison is case-sensitive and culture-invariant, so renaming "Sales" to
                ' "sales" counts as a change and marks the report dirty.
                If String.Compare(Value, _name, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _name = Value

                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                If String.Compare(Value, _description, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _description = Value

                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Body() As String
            Get
                Return _body
            End Get
            Set(ByVal Value As String)
                If String.Compare(Value, _body, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _body = Value

                    IsDirty = True
                End If
            End Set
        End Property

        Public Property AvailableToCustomers() As Boolean
            Get
                Return _availableToCustomers
            End Get
            Set(ByVal Value As Boolean)
                If Value <> _availableToCustomers AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    _availableToCustomers = Value

                    IsDirty = True
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                ' Report ids are turned into strings the same way by ReportCollection's id
                ' lookups, so both must keep this form.
                Return _reportId.ToString()
            End Get
        End Property

        Public ReadOnly Property IsSystem() As Boolean
            Get
                Return (_accountId = Structures.VoidValue.VoidInteger)
            End Get
        End Property

        Friend ReadOnly Property ParentAccount() As Account
            Get
                ' The lookup is handed the cache field to fill. While the field stays Nothing,
                ' each access repeats the lookup.
                If _account Is Nothing Then
                    AccountEngine.GetInstance().GetAccount(_accountId, _account)
                End If

                Return _account
            End Get
        End Property

        Public ReadOnly Property Properties() As ReportPropertyCollection
            Get
                ' A fresh collection is parsed on every access, so changes made to the returned
                ' collection are not kept and not saved.
                Dim parametersDoc As New XmlDocument()
                Dim parameters As New ReportPropertyCollection()

                Try
                    ' Only the text from the first "<parameters>" through the end of the first
                    ' "</parameters>" is parsed. Example: with the opening tag at index 3 and the
                    ' closing tag at 40, the length is 40 + 13 - 3 = 50 characters.
                    If Me.Body.IndexOf("<parameters>") <> -1 AndAlso Me.Body.IndexOf("</parameters>") <> -1 Then
                        parametersDoc.LoadXml(Me.Body.Substring(Me.Body.IndexOf("<parameters>"), (Me.Body.IndexOf("</parameters>") + "</parameters>".Length - Me.Body.IndexOf("<parameters>"))))

                        Dim parameterNode As XmlNode

                        For Each parameterNode In parametersDoc.SelectNodes("/parameters/parameter")
                            ' Each parameter element needs Name, FriendlyName, Type and
                            ' DefaultValue attributes. The value is left empty, and both
                            ' timestamps are the current local time.
                            parameters.Add(New ReportProperty(parameterNode.Attributes("Name").InnerText, parameterNode.Attributes("FriendlyName").InnerText, parameterNode.Attributes("Type").InnerText, parameterNode.Attributes("DefaultValue").InnerText, "", DateTime.Now, DateTime.Now))
                        Next
                    End If
                Catch ex As Exception
                    ' A missing attribute or malformed XML ends up here. It is logged and not
                    ' rethrown, so callers get the parameters added before the failure, or an
                    ' empty collection.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Properties", String.Format("The exception {0} occurred while attempting to retrieve the Report properties for Report Id {1}.", ex.Message, _reportId))
                End Try

                Return parameters
            End Get
        End Property

        Private ReadOnly Property ReportAPI() As SOLTAVIK.Helm.ReportEngine.ReportEngine
            Get
                ' Shared setup runs only once per instance. Culture-based separators and the
                ' currency symbol are captured from the thread culture at first use, and later
                ' culture changes on the thread do not reach this engine.
                If _reportAPI Is Nothing Then
                    _reportAPI = New SOLTAVIK.Helm.ReportEngine.ReportEngine(ParentAccount)

                    ' If the owning account cannot be loaded, the current login's account id is
                    ' used as LoginAccountID instead.
                    If Not ParentAccount Is Nothing Then
                        _reportAPI.SetXsltVar("LoginAccountID", ParentAccount.AccountId.ToString())
                    Else
                        _reportAPI.SetXsltVar("LoginAccountID", SystemSetting.CurrentLogin.AccountId.ToString())
                    End If

                    _reportAPI.SetXsltVar("REPORT_NAME", "ReportViewer.aspx")
                    _reportAPI.SetXsltVar("CURRENCY_SYMBOL", System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencySymbol)
                    _reportAPI.SetXsltVar("THOUSANDS_SEPARATOR", System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator)
                    ' The decimal separator is taken from the currency format, while the thousands
                    ' separator comes from the general number format.
                    _reportAPI.SetXsltVar("DECIMAL_SEPARATOR", System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                    _reportAPI.SetXsltVar("FLOAT_FORMAT", "###,##0.00")
                    _reportAPI.SetXsltVar("INTEGER_FORMAT", "###,##0")
                    _reportAPI.SetXsltVar("PERCENTAGE_FORMAT", "###,##0.00%")
                    _reportAPI.SetXsltVar("MONEY_FORMAT", MoneyFormat)
                End If

                Return _reportAPI
            End Get
        End Property

        Private ReadOnly Property MoneyFormat() As String
            Get
                ' A fixed pattern that does not follow the thread culture, unlike the separators
                ' and currency symbol set beside it.
                Return "&#163; ###,##0.00"
            End Get
        End Property
#End Region

#Region "Methods"
        Public Overloads Function SaveAs(ByVal AccountId As Int32) As Result
            Dim returnResult As Result = Nothing

            ' Demonstration logins are refused with code 5 before any permission check or save
            ' attempt.
            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SaveAs", "The current Login is for Demonstration only. A Report cannot be saved.")

                returnResult = New Result()
                returnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ElseIf PermissionEngine.GetInstance().CheckPermission("CreateAccount") Then
                Try
                    ' Copying to a different account turns this same instance into the copy. After
                    ' Save, _reportId and _accountId both describe the new report. Passing the
                    ' current account id skips this block and only saves this report in place.
                    If _accountId <> AccountId Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SaveAs", String.Format("Attempting to save a copy of the Report Id {0} for Account Id {1}.", _reportId, AccountId))

                        ' The field is assigned directly, so the AccountId setter's UpdateAccount
                        ' check and dirty flag play no part here.
                        _accountId = AccountId

                        ' Mark it as a new Report for the save (which is, in effect, a Save As)
                        IsNew = True
                    End If

                    ' Now perform the actual save, resulting in a new Report
                    returnResult = Save()
                Catch ex As Exception
                    ' Failures inside Save are already turned into a Result, so this catch only
                    ' sees exceptions thrown outside Save's own handler.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SaveAs", String.Format("The exception {0} occurred while attempting to save a copy of the Report.", ex.Message))

                    returnResult = New Result()
                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save a copy of the Report: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SaveAs", String.Format("The Account Id: {0} has insufficient permissions to save a copy of the Report.", SystemSetting.CurrentLogin.AccountId))

                returnResult = New Result()
                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return returnResult
        End Function

        Public Overrides Function Save() As Result
            Dim returnResult As Result = Nothing
            Dim engineResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Report Id {0}.", _reportId))

            ' Check whether the permissions are OK to save.
            returnResult = MyBase.Save()
            ' A failed base check is returned unchanged, so its response is what the caller sees.
            If returnResult.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    If IsDirty OrElse IsNew Then
                        Try
                            ' The timestamp is set before the engine call so that the stored
                            ' record carries it.
                            LastModifiedDateUTC = DateTime.UtcNow

                            ' Save the Report details to the Storage Mechanism
                            engineResult = ReportEngine.GetInstance().Save(Me)

                            If engineResult.Status = ResponseStatus.Success Then
                                ' For a new report this replaces -1 with the id the engine
                                ' assigned, and Run, Delete and Key use that id afterwards.
                                _reportId = engineResult.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Report Id {0}.", _reportId))
                                returnResult.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportSuccess", String.Format("ReportId={0}", _reportId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Report Id {0}.", _reportId))
                                returnResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportError", String.Format("ReportId={0}", _reportId))
                                ' The engine's own Result is attached as a child so its detail
                                ' reaches the caller beneath the report-level failure.
                                returnResult.AppendChild(engineResult)
                            End If
                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Report.", ex.Message))
                            returnResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                            returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Report: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Report Id {0}. A save is not required.", _reportId))
                        ' An unchanged, existing report returns success without touching storage.
                        returnResult.SetResponse(ResponseStatus.Success, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Report.", SystemSetting.CurrentLogin.AccountId))
                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return returnResult
        End Function

        Public Overrides Function Delete() As Result
            Dim returnResult As Result = Nothing
            Dim engineResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the Report Id {0}'.", _reportId))

            ' Check whether the permissions are OK to delete.
            returnResult = MyBase.Delete()
            ' As in Save, the base result is returned as-is when it fails.
            If returnResult.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                    Try
                        ' System reports are refused with code 4 before the engine is called, even
                        ' when the permission check has passed.
                        If IsSystem Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Report Id {0} could not be deleted as it is a System report.", _reportId))
                            returnResult.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportError")
                        Else
                            ' Delete the Report from the Storage Mechanism
                            engineResult = ReportEngine.GetInstance().Delete(Me)

                            If engineResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Report Id {0}.", _reportId))
                                returnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportSuccess", String.Format("ReportId={0}", _reportId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Report Id {0}.", _reportId))
                                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportError", String.Format("ReportId={0}", _reportId))
                                returnResult.AppendChild(engineResult)
                            End If
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Report.", ex.Message))
                        returnResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                        returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Report: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Report.", SystemSetting.CurrentLogin.AccountId))
                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return returnResult
        End Function

        ''' <summary>
        ''' Each pair becomes an XSLT variable on the cached engine. Variables from earlier runs on
        ''' this instance stay set unless overwritten. A Nothing collection throws, and the
        ''' exception is logged and returned as a failure.
        ''' </summary>
        Public Function Run(ByVal Parameters As System.Collections.Specialized.NameValueCollection) As Result
            ' Run does not check any permission or the demo login, unlike Save and Delete.
            Dim returnResult As New Result
            Dim reportQueryResult As SOLTAVIK.Helm.ReportEngine.ReportEngine.QueryResult = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Run", String.Format("Attempting to run Report Id {0}.", _reportId))

            Try
                ' Add the Parameters to the ReportEngine, so they can be used as variables for the report
                Dim parameterKey As String

                ' Keys are applied in collection order onto the cached engine, so a parameter
                ' named like a built-in variable such as CURRENCY_SYMBOL overwrites that built-in
                ' value.
                For Each parameterKey In Parameters.Keys
                    ReportAPI.SetXsltVar(parameterKey, Parameters(parameterKey))
                Next

                ' Run the Report
                reportQueryResult = ReportAPI.QueryXsltFromData(Me.Body, String.Format("{0}\Reports\parts", RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath").TrimEnd("/\".ToCharArray())))

                ' The query above transforms the body with a parts folder built from the
                ' InstallationPath registry setting after trailing slashes are trimmed:
                ' "C:\Install\" gives "C:\Install\Reports\parts".
                If reportQueryResult.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Run", "The report ran successfully.")
                    returnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportSuccess")
                    ' On success the transformed output is stored as the Result's string value. On
                    ' failure the engine's error text goes to AdvancedErrors.
                    returnResult.SetString(reportQueryResult.Result)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Run", String.Format("The report failed to run: {0}", reportQueryResult.ErrorText))
                    returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportError")
                    returnResult.AdvancedErrors = reportQueryResult.ErrorText
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Run", String.Format("The exception {0} occurred while attempting to run a report.", ex.Message))
                returnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                returnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to run the Report: {0}.", ex.StackTrace)
            End Try

            Return returnResult
        End Function

        Public Function Run() As Result
            ' Passes an empty collection, so only the built-in variables and any values left by
            ' earlier runs on this instance apply.
            Return Run(New System.Collections.Specialized.NameValueCollection())
        End Function
#End Region

        ''' <summary>
        ''' Fields are assigned directly, not through the setters, so loading a report needs no
        ''' permission and leaves it clean. A ReportId of -1 marks it as new.
        ''' </summary>
        Public Sub New(ByVal ReportId As Int32, ByVal AccountId As Int32, ByVal Name As String, ByVal Description As String, ByVal Body As String, ByVal AvailableToCustomers As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
            ' Set the property variables
            _reportId = ReportId
            _accountId = AccountId
            _name = Name
            _description = Description
            _body = Body
            _availableToCustomers = AvailableToCustomers

            ' If the Report Id (primary key) is set to -1, then this is a new Report. See if it's been passed in correctly.
            IsNew = _reportId = -1
        End Sub
    End Class
End Namespace
