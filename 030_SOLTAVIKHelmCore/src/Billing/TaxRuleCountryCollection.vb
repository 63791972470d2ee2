' Holds TaxRuleCountry links in a HelmObjectList. Lookup by id falls back to TaxRuleCountryEngine
' and caches what it loads. Lookups by country code only scan the items already in the list. Clear
' asks each item to delete itself and stops at the first error. Create has the engine build a new
' link and adds it to the list only on success.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

#Region " TaxRuleCountryCollection "

    Public NotInheritable Class TaxRuleCountryCollection
        Inherits HelmObjectList(Of TaxRuleCountry)

#Region "Private Variables"
        Private Const ClassName As String = "TaxRuleCountryCollection"
#End Region

#Region "Constructors"
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Public Methods"
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As TaxRuleCountry
            Get
                Return MyBase.Item(Index)
            End Get
        End Property
        ''' <summary>
        ''' Looks in the list first; on a miss, loads through the engine and adds the result.
        ''' Returns Nothing when neither finds the link, and exceptions are only logged.
        ''' </summary>
        Public ReadOnly Property Entry(ByVal TaxRuleCountryId As Integer) As TaxRuleCountry
            Get
                Dim tempTaxRuleCountry As TaxRuleCountry = Nothing
                Dim tempResult As Result = Nothing
                Try
                    If Not Me.Contains(TaxRuleCountryId, tempTaxRuleCountry) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Tax Rule Id {0} is not in the collection. Attempting to retrieve the Tax Rule from the database.", TaxRuleCountryId))
                        tempResult = TaxRuleCountryEngine.GetInstance().GetTaxRuleCountry(TaxRuleCountryId, tempTaxRuleCountry)
                        If tempResult.Status = Response.ResponseStatus.Success AndAlso Not tempTaxRuleCountry Is Nothing Then
                            Me.Add(tempTaxRuleCountry)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Tax Rule Id {1} from the collection.", ex.Message, TaxRuleCountryId))
                End Try

                Return tempTaxRuleCountry
            End Get
        End Property

        ''' <summary>
        ''' Returns the first item whose code matches with VB string equality, so Nothing and ""
        ''' match each other. Returns Nothing when no item matches; there is no engine fallback.
        ''' </summary>
        Public ReadOnly Property Entry(ByVal CountryCode As String) As TaxRuleCountry
            Get
                Dim targetCountry As TaxRuleCountry = Nothing
                Dim element As TaxRuleCountry

                For Each element In Me
                    If element.CountryCode = CountryCode Then
                        targetCountry = element
                        Exit For
                    End If
                Next

                Return targetCountry
            End Get
        End Property

        ''' <summary>
        ''' Uses the same match as Entry(CountryCode) but returns True or False.
        ''' </summary>
        Public ReadOnly Property Exists(ByVal CountryCode As String) As Boolean
            Get
                Dim taxRule As TaxRuleCountry
                Dim returnvalue As Boolean = False

                For Each taxRule In Me
                    If taxRule.CountryCode = CountryCode Then
                        returnvalue = True
                        Exit For
                    End If
                Next

                Return returnvalue
            End Get
        End Property

        ''' <summary>
        ''' Like Exists, but an item whose TaxRuleCountryId equals Structures.VoidValue.VoidInteger
        ''' does not count as a match.
        ''' </summary>
        Public ReadOnly Property ExistsIgnoringNullCountryId(ByVal CountryCode As String) As Boolean
            Get
                Dim taxRule As TaxRuleCountry
                Dim returnvalue As Boolean = False

                For Each taxRule In Me
                    If taxRule.CountryCode = CountryCode AndAlso taxRule.TaxRuleCountryId <> Structures.VoidValue.VoidInteger Then
                        returnvalue = True
                        Exit For
                    End If
                Next

                Return returnvalue
            End Get
        End Property

        ''' <summary>
        ''' Calls Delete on each item in list order and keeps the last Result. It stops at the first
        ''' Error, and items deleted before that stay deleted. Items are not removed from the list
        ''' here. An empty list returns a Success result.
        ''' </summary>
        Public Function Clear() As Result
            Dim result As New Result

            If Me.Count > 0 Then
                For Each item As TaxRuleCountry In Me
                    result = item.Delete()
                    If result.Status = Response.ResponseStatus.Error Then Exit For
                Next
            Else
                result.Status = Response.ResponseStatus.Success
            End If

            Return result
        End Function

        ''' <summary>
        ''' The engine creates the link for TaxRuleId and CountryCode and hands it back through item
        ''' by reference. It is added to the list only on Success, and the engine's Result is
        ''' returned unchanged.
        ''' </summary>
        Public Function Create(ByVal TaxRuleId As Integer, ByVal CountryCode As String) As Result
            Dim result As New Result
            Dim item As TaxRuleCountry = Nothing

            result = TaxRuleCountryEngine.GetInstance.Create(TaxRuleId, CountryCode, item)

            If result.Status = Response.ResponseStatus.Success Then
                ' Add the object to the list
                Me.Add(item)
            End If

            Return result
        End Function
        ''' <summary>
        ''' Converts the id to its string Key form, e.g. 12 to "12", for the base lookup, and
        ''' returns the match through TaxRuleCountryRef.
        ''' </summary>
        Friend Overloads Function Contains(ByVal TaxRuleCountryId As Integer, ByRef TaxRuleCountryRef As TaxRuleCountry) As Boolean
            Return MyBase.Contains(TaxRuleCountryId.ToString, TaxRuleCountryRef)
        End Function

#End Region

    End Class

#End Region

End Namespace
