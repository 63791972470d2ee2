' Links one country code to a tax rule through the rule's id, and is stored and removed through
' TaxRuleCountryEngine. Unlike TaxRule, its setter and its Save and Delete check no permission.
' Save runs the base Save first, persists only new or dirty objects, and takes the stored id from
' the engine's result. Delete skips the base class and calls the engine directly. Every outcome,
' exceptions included, comes back as a Result.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

#Region " TaxRuleCountry "
    Public NotInheritable Class TaxRuleCountry
        Inherits HelmDataObject

#Region "Private Variables"

        Private Const ClassName As String = "TaxRuleCountry"

        ''' <summary>
        ''' -1 means the link has not been stored yet; Save replaces it with the id the engine
        ''' returns.
        ''' </summary>
        Private _TaxRuleCountryId As Integer
        ''' <summary>
        ''' The parent rule's id, fixed at construction and exposed read-only.
        ''' </summary>
        Private _TaxRuleId As Integer
        Private _countryCode As String

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Friend, so only code in this assembly creates instances; an id of -1 sets IsNew, so Save
        ''' will insert the link.
        ''' </summary>
        Friend Sub New(ByVal TaxRuleCountryId As Integer, ByVal TaxRuleId As Integer, ByVal CountryCode As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            Me._TaxRuleCountryId = TaxRuleCountryId
            Me._TaxRuleId = TaxRuleId
            Me._countryCode = CountryCode
            Me.IsNew = (_TaxRuleCountryId = -1)
        End Sub
#End Region

#Region "Public Properties"
        Public ReadOnly Property TaxRuleCountryId() As Integer
            Get
                Return _TaxRuleCountryId
            End Get
        End Property

        Public ReadOnly Property TaxRuleId() As Integer
            Get
                Return _TaxRuleId
            End Get
        End Property

        Public Property CountryCode() As String
            Get
                Return Me._countryCode
            End Get
            Set(ByVal Value As String)
                Dim modified As Boolean = False
                ' There is no permission check here, unlike TaxRule.CountryCode. VB string <>
                ' treats Nothing and "" as equal, so switching between them does not mark the
                ' object dirty.
                If Me._countryCode <> Value Then
                    Me._countryCode = Value
                    modified = True
                End If
                If modified Then
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The link's own id as text, which TaxRuleCountryCollection.Contains matches against; it
        ''' changes when Save assigns the stored id.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return Me._TaxRuleCountryId.ToString()
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Proceeds only when the base Save succeeds and the object is new or dirty; otherwise the
        ''' base result, or a success with no engine call, is returned. The logged ids are this
        ''' link's id, not the parent rule's.
        ''' </summary>
        Public Overrides Function Save() As Result

            Dim result As Result = Nothing
            Dim tempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save the Tax Rule.")

            ' call superclass
            result = MyBase.Save()
            If result.Status = Response.ResponseStatus.Success Then
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' The UTC timestamp is set before the engine call so the stored record
                        ' carries it.
                        Me.LastModifiedDateUTC = DateTime.UtcNow
                        tempResult = TaxRuleCountryEngine.GetInstance().Save(Me)
                        ' On success, the integer carried by the engine result becomes
                        ' _TaxRuleCountryId on every save, so a new link stops being -1
                        ' afterwards.
                        If tempResult.Status = Response.ResponseStatus.Success Then
                            ' When an object is saved, the control is passed back so
                            ' That we can update the unique id in this level for future
                            ' Updates. We only do this when the object was initially
                            ' New.
                            Me._TaxRuleCountryId = tempResult.GetInteger
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Tax Rule Id {0}.", _TaxRuleCountryId))
                            result.SetResponse(Response.ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("TaxRuleCountryCode={0}", _countryCode))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Tax Rule Id {0}.", _TaxRuleCountryId))
                            result.SetResponse(Response.ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("TaxRuleCountryCode={0}", _countryCode))
                            ' The engine's failing Result is nested so its details reach the
                            ' caller.
                            result.AppendChild(tempResult)
                        End If
                    Catch ex As Exception
                        ' Exceptions are caught and turned into an error Result with the stack
                        ' trace in AdvancedErrors, so callers such as
                        ' TaxRuleCountryCollection.Clear see a status instead of a throw.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Tax Rule.", ex.Message))
                        result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Tax Rule: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Tax Rule Id {0}. A save is not required.", _TaxRuleCountryId))
                    result.SetResponse(Response.ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess")
                End If
            End If
            Return result

        End Function

        ''' <summary>
        ''' Starts from a fresh Result instead of MyBase.Delete, so no base check and no permission
        ''' check runs before the engine delete.
        ''' </summary>
        Public Overrides Function [Delete]() As Result
            Dim result As Result = New Result
            Dim tempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Tax Rule Id {0}.", _TaxRuleCountryId))

            Try
                tempResult = TaxRuleCountryEngine.GetInstance().Delete(Me)
                If tempResult.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Tax Rule Id {0}.", _TaxRuleCountryId))
                    result.SetResponse(Response.ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("TaxRuleCountryCode={0}", _countryCode))
                    ' IsDeleted is set only after the engine confirms the delete.
                    Me.IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Tax Rule Id {0}.", _TaxRuleCountryId))
                    result.SetResponse(Response.ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("TaxRuleCountryCode={0}", _countryCode))
                    result.AppendChild(tempResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Tax Rule.", ex.Message))
                result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Tax Rule: {0}.", ex.StackTrace)
            End Try

            Return result
        End Function

#End Region

    End Class
#End Region


End Namespace
