' Holds TaxRule objects in a HelmObjectList and finds them by their id text. Entry answers from
' the list when it can; otherwise it loads the rule through TaxRuleEngine and adds it, so the next
' lookup for that id is served from the list. GetRulesFromTaxBand returns a new collection holding
' the rules whose TaxBandId matches.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Namespace Billing

#Region " TaxRuleCollection "

    Public NotInheritable Class TaxRuleCollection
        Inherits HelmObjectList(Of TaxRule)

#Region "Private Variables"
        Private Const ClassName As String = "TaxRuleCollection"
#End Region

#Region "Constructors"
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Public Methods"
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As TaxRule
            Get
                Return MyBase.Item(Index)
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing when the rule is neither in the list nor found by the engine, or when an
        ''' exception occurs; the exception is only logged. For example, Entry(7) loads and adds
        ''' rule 7 on the first call, and a second call finds it through Contains.
        ''' </summary>
        Public ReadOnly Property Entry(ByVal TaxRuleId As Integer) As TaxRule
            Get
                Dim newtaxrule As TaxRule = Nothing
                Dim tempResult As Result = Nothing
                Try
                    If Not Me.Contains(TaxRuleId, newtaxrule) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Tax Rule Id {0} is not in the collection. Attempting to retrieve the Tax Rule from the database.", TaxRuleId))
                        tempResult = TaxRuleEngine.GetInstance().GetTaxRule(TaxRuleId, newtaxrule)
                        If tempResult.Status = Response.ResponseStatus.Success AndAlso Not newtaxrule Is Nothing Then
                            Me.Add(newtaxrule)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Tax Rule Id {1} from the collection.", ex.Message, TaxRuleId))
                End Try

                Return newtaxrule
            End Get
        End Property
        ''' <summary>
        ''' Converts the id to text, e.g. 7 to "7", to match the string Key the base lookup uses,
        ''' and returns the match through TaxRuleRef.
        ''' </summary>
        Friend Overloads Function Contains(ByVal TaxRuleId As Integer, ByRef TaxRuleRef As TaxRule) As Boolean
            Return MyBase.Contains(TaxRuleId.ToString, TaxRuleRef)
        End Function

        ''' <summary>
        ''' Applies the base Filter to this collection with one Equals criterion on the TaxBandId
        ''' property, the id passed as text (3 becomes "3"). Matches go into a fresh collection,
        ''' which stays empty when none match.
        ''' </summary>
        Friend Function GetRulesFromTaxBand(ByVal TaxBandId As Integer) As TaxRuleCollection
            Dim filterCollection As New HelmCollectionFilter
            Dim taxRulesCollection As New TaxRuleCollection

            filterCollection.Criteria.Add(New HelmCollectionFilterCriteria("TaxBandId", FilterOperators.Equals, TaxBandId.ToString))
            Me.Filter(filterCollection, CType(taxRulesCollection, HelmObjectList(Of TaxRule)))

            Return taxRulesCollection
        End Function

#End Region

    End Class

#End Region

End Namespace
