' Serves extra-feature requests for a login. Delete removes a purchased feature from whichever
' package of the login's account holds it. AddNew buys a plan's feature onto a package of the
' login's parent account. Create fills this collection with one APIExtraFeature record per feature
' of a chosen plan. Every method first sets ResultCode to "0" and ResultDescription to "OK" and
' stores the login, but the real outcome travels in the returned Result, so callers must check
' that Result rather than ResultCode. Parameters arrive in a Hashtable whose keys are upper-cased
' with the invariant culture before matching, and ResultsXML serializes the filled collection with
' the two result properties.
Imports System.Globalization
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holder class for APIExtraFeature objects.
''' </summary>
<System.Xml.Serialization.XmlType("ResultData")> _
Public Class APIExtraFeatures
    Inherits CollectionBase
    Implements IResultsBase

#Region "Private variables"

    ''' <summary>
    ''' Backs ResultCode; the methods in this class only ever set it to "0", whatever Result they
    ''' return.
    ''' </summary>
    Private _ResultsCode As String
    Private _ResultsDescription As String
    ''' <summary>
    ''' Login passed to the most recent Delete, AddNew or Create call on this instance.
    ''' </summary>
    Private _LoginRef As Login

#End Region

#Region "Methods"

    ''' <summary>
    ''' Delete the specified extra features
    ''' </summary>
    Public Function [Delete](ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim returnValue As New Result
        Dim purchasedFeatureId As Integer
        Dim paramValue As String
        Dim customerAccountName As String = ""
        Dim customerAccount As Account = Nothing
        Dim apiUserObj As New Helm.Core.APIUser

        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef

        ' The login's own account is resolved first; if that lookup fails, its Result is returned
        ' unchanged and no parameter is read.
        returnValue = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, customerAccount)

        If returnValue.Status = ResponseStatus.Success Then

            Dim i As String
            ' Presets a failure with code 4. A missing, non-numeric or non-positive id, or an id
            ' no package knows, therefore returns this failure rather than the lookup's success;
            ' only the feature's own Delete replaces it.
            returnValue.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8ED" & _
                 "CCF70", "API")

            For Each ele As String In Params.Keys
                paramValue = CStr(Params(ele))
                ' Keys are upper-cased with the invariant culture, so "purchasedFeatureId" and
                ' "PURCHASEDFEATUREID" both match; if both are present, the one enumerated last
                ' wins.
                i = ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                ' Extract parameters
                Select Case i
                    Case "PURCHASEDFEATUREID"
                        ' A value that does not parse leaves the id at 0, e.g. "abc" gives 0,
                        ' which the check below treats as no id.
                        Integer.TryParse(paramValue, purchasedFeatureId)
                End Select
            Next

            If purchasedFeatureId > 0 Then

                ' Packages are searched in order, and only the first one whose ExtraFeatures
                ' yields an entry for the id is touched.
                For Each pkg As Package In customerAccount.Packages

                    Dim feature As ExtraFeature = pkg.ExtraFeatures.Entry(purchasedFeatureId)

                    If feature IsNot Nothing Then
                        returnValue = feature.Delete
                        Exit For
                    End If

                Next

            End If

        End If

        Return returnValue
    End Function

    Public Function AddNew(ByVal LoginRef As Login, ByVal Params As Hashtable, ByRef NewExtraFeatureObj As Helm.Core.PackageExtraFeature) As Result

        Dim returnValue As New Result
        ' The target here is the login's parent account, not the account looked up by id as in
        ' Delete and Create.
        Dim parentAcct As Account = LoginRef.ParentAccount
        Dim parentPlan As Account = Nothing
        Dim pkgId, featureId, quantity As Integer

        ' -- Set the result code and description up front.
        ResultCode = "0"
        ResultDescription = "OK"
        Me._LoginRef = LoginRef
        ' Preset failure with code 666, returned when any guard below fails: no parent account,
        ' any of the three numbers missing or not positive, no such package, or no such feature on
        ' its plan.
        returnValue.SetResponse(ResponseStatus.Failure, 666, "", "")

        If parentAcct IsNot Nothing Then

            ' Extract parameters
            For Each ele As String In Params.Keys
                Dim paramValue As String = CStr(Params(ele))
                Select Case ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "PACKAGEID"
                        Int32.TryParse(paramValue, pkgId)
                    Case "EXTRAFEATUREID"
                        Int32.TryParse(paramValue, featureId)
                    Case "QUANTITY"
                        Int32.TryParse(paramValue, quantity)
                End Select
            Next

            ' All three values must be positive. For example, PackageId=3, ExtraFeatureId=7,
            ' Quantity=0 stops here with the preset failure.
            If pkgId > 0 And featureId > 0 And quantity > 0 Then

                ' Only consider the first matching feature.
                Dim currentPkg As Package = parentAcct.Packages.Entry(pkgId)

                If currentPkg IsNot Nothing Then
                    Dim currentPlan As Plan = currentPkg.ParentPlan
                    ' The feature is looked up on the package's parent plan, so only features that
                    ' plan offers can be bought for the package.
                    Dim feature As ExtraFeature = currentPlan.ExtraFeatures.Entry(featureId)

                    If feature IsNot Nothing Then
                        ' NewExtraFeatureObj is handed on ByRef only on this path; on every
                        ' earlier exit, the method leaves it as the caller passed it.
                        returnValue = currentPkg.PurchaseExtraFeature(feature, quantity, NewExtraFeatureObj)
                    End If
                End If
            End If


        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Retrieve a list of extra features for the specified account
    ''' </summary>
    Public Function Create(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result
        Dim returnValue As New Result
        Dim customerAccount As Account = Nothing
        Dim acctNo As String
        Dim planId As Integer

        ' -- Set the result code and description up front.
        ResultCode = "0"
        ResultDescription = "OK"
        Me._LoginRef = LoginRef

        ' Extract parameters
        For Each ele As String In Params.Keys
            Dim paramValue As String = CStr(Params(ele))
            Select Case ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "PACKAGETYPEID"
                    ' The plan is chosen by the PACKAGETYPEID key; without that key, planId stays
                    ' 0.
                    Int32.TryParse(paramValue, planId)
            End Select
        Next

        ' A failed lookup is returned as it is and adds no records. On success, that same success
        ' Result is returned even when the plan is not found or has no features.
        returnValue = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, customerAccount)

        If returnValue.Status = ResponseStatus.Success Then
            Dim resellerAccount As Account = customerAccount.Parent
            Dim resellerName As String = ""

            If resellerAccount IsNot Nothing Then
                resellerName = resellerAccount.Name
            End If

            'From the plan you can get the list of available features
            Dim currentPlan As Plan = customerAccount.Plans.Entry(planId)

            If currentPlan IsNot Nothing Then
                For Each feature As ExtraFeature In currentPlan.ExtraFeatures

                    Dim newAPIExtraFeature As APIExtraFeature

                    Dim SetupFee, RecurringFee As String
                    Dim RecurrenceInterval, RecurrenceIntervalType As String

                    ' -- Get the first recurrence arrangement
                    SetupFee = ""
                    RecurringFee = ""
                    RecurrenceInterval = ""
                    RecurrenceIntervalType = ""

                    ' Any further cost entries are ignored, and a feature without costs keeps the
                    ' four empty strings set above.
                    If feature.Billing.ExtraFeatureCosts.Count > 0 Then
                        ' -- Get the first recurrence
                        Dim featureCost As SOLTAVIK.Helm.Core.Billing.ExtraFeatureCost = feature.Billing.ExtraFeatureCosts.Item(0)

                        ' Fees use the "0.00" pattern, e.g. a setup fee of 12.5 becomes "12.50".
                        SetupFee = featureCost.SetupFee.ToString("0.00")
                        RecurringFee = featureCost.RecurringFee.ToString("0.00")
                        RecurrenceInterval = featureCost.Recurrence.ToString()
                        RecurrenceIntervalType = featureCost.RecurrenceType.ToString()

                    End If

                    ' The date is the plan's last-modified date, not the feature's, and the
                    ' last argument is the parent reseller's name, empty when there is none.
                    newAPIExtraFeature = New APIExtraFeature(feature.ExtraFeatureId.ToString, _
                                                            currentPlan.PlanId.ToString, _
                                                            "", _
                                                            feature.Name, _
                                                            "", _
                                                            SetupFee, _
                                                            RecurringFee, _
                                                            RecurrenceInterval, _
                                                            RecurrenceIntervalType, _
                                                            "", _
                                                            feature.Availability, _
                                                            currentPlan.LastModifiedDateLocal.ToShortDateString, _
                                                            "", _
                                                            resellerName)

                    ' Records are appended to the inherited list and nothing here clears it, so a
                    ' second Create on the same instance adds a second set.
                    List.Add(newAPIExtraFeature)
                Next

            End If

        End If

        Return returnValue
    End Function

#End Region

#Region "Properties"

    <System.Xml.Serialization.XmlElement("ResultCode")> _
    Public Property ResultCode() As String Implements IResultsBase.ResultCode
        Get
            Return _ResultsCode
        End Get
        Set(ByVal value As String)
            _ResultsCode = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("ResultDescription")> _
    Public Property ResultDescription() As String Implements IResultsBase.ResultDescription
        Get
            Return _ResultsDescription
        End Get
        Set(ByVal value As String)
            _ResultsDescription = value
        End Set
    End Property

    Public Function ResultsXML() As String Implements IResultsBase.ResultsXML
        Dim returnXML As String = ""

        Dim reply As New Result
        ' Serializes this object, with its result properties and records, into returnXML.
        reply = HelmSerializer.PikeySerialize(Me, returnXML)

        ' On a serializer failure the caller still gets XML: a BasicResult whose ResultData
        ' carries the serializer's status description.
        If reply.Status = ResponseStatus.Failure Then
            Dim failXml As New BasicResult
            failXml.ResultCode = "-2147220270"
            failXml.ResultData = reply.StatusDescription
            failXml.ResultDescription = "Failed"
            returnXML = failXml.ResultsXML
        End If

        Return returnXML
    End Function

#End Region

End Class
