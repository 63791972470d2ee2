' Models one county entry of a tax rule, and a keyed list of such entries. Both persist through
' the TaxRuleCountyEngine singleton. A TaxRuleCounty tracks edits through IsDirty and treats an id
' of -1 as not yet stored. Save runs the base Save first and calls the engine only when that
' succeeds and there is something to write, then adopts the id the engine returns. Each outcome
' comes back as a Result with a status and message key, plus the engine's child result or the
' exception stack trace on failure. The collection creates entries through the engine, loads
' missing ones by id on demand, finds them by county code, and deletes them one at a time when
' cleared.
Imports System.Data
Imports System.Data.Common
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.BusinessBase
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Base.Extensions
Imports SOLTAVIK.Base

Namespace Billing

  ' ************************************************************************************************
  ''' <summary>
  ''' Tax Rule County Object
  ''' </summary>
  ''' <remarks>This class is contained in the TaxRuleCountyCollection class</remarks>
  Public NotInheritable Class TaxRuleCounty : Inherits HelmDataObject

#Region "Private Declarations"

    Const ClassName = "TaxRuleCounty"
    Private _taxRuleCountyId As Integer
    Private _taxRuleId As Integer
    Private _countyCode As String
    Private _countryCode As String

#End Region

#Region "Public Properties"
    Public ReadOnly Property TaxRuleCountyId() As Integer
      Get
        Return _taxRuleCountyId
      End Get
    End Property

    Public ReadOnly Property TaxRuleId() As Integer
      Get
        Return _taxRuleId
      End Get
    End Property

    Public Property CountyCode() As String
      Get
        Return _countyCode
      End Get
      Set(ByVal value As String)
        ' Assigning the value already held leaves IsDirty untouched, so an unchanged object skips
        ' the engine call in Save.
        If String.Compare(value, _countyCode) <> 0 Then
          _countyCode = value
          IsDirty = True
        End If
      End Set
    End Property

    Public Property CountryCode() As String
      Get
        Return _countryCode
      End Get
      Set(ByVal value As String)
        If String.Compare(value, _countryCode) <> 0 Then
          _countryCode = value
          IsDirty = True
        End If
      End Set
    End Property
#End Region

#Region "Friend Properties"
    ''' <summary>
    ''' The id as text is the lookup key the collection's Contains(Integer) searches by; an unsaved
    ''' object has the key "-1".
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
      Get
        Return _taxRuleCountyId.ToString
      End Get
    End Property
#End Region

#Region "Friend Methods"
    Friend Sub New( _
      ByVal TaxRuleCountyId As Integer, _
      ByVal TaxRuleId As Integer, _
      ByVal CountyCode As String, _
      ByVal CountryCode As String, _
      ByVal CreationDate As Date, _
      ByVal LastModifiedDate As Date)

      MyBase.New(CreationDate, LastModifiedDate)
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

      _taxRuleCountyId = TaxRuleCountyId
      _taxRuleId = TaxRuleId
      _countyCode = CountyCode
      _countryCode = CountryCode
      ' An id of -1 marks an object the data store has not yet assigned an id to; IsNew then makes
      ' Save call the engine even if no property was changed.
      IsNew = _taxRuleCountyId = -1

    End Sub
#End Region

#Region "Public Methods"
    ' ********************************************************************************************
    ''' <summary>
    ''' Saves the data defined in the object to the data store.
    ''' </summary>
    Public Overrides Function Save() As Result

      ' _response is replaced by the base Save result; if that is not Success it is returned as is
      ' and the engine is never called.
      Dim _response As Result = Nothing
      Dim _subResponse As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save the Tax Rule County.")

      ' Save the Boject
      _response = MyBase.Save()

      If _response.Status = ResponseStatus.Success Then
        ' A new object is written even when IsDirty is False.
        If IsDirty OrElse IsNew = True Then

          Try

            ' The timestamp is set before the engine call so the engine sees it, and it is not
            ' restored if the save fails.
            LastModifiedDateUTC = DateTime.UtcNow
            ' Call the method in the engine
            _subResponse = TaxRuleCountyEngine.GetInstance.Save(Me)

            If _subResponse.Status = ResponseStatus.Success Then
              ' The engine result's integer becomes the stored id, so a new object's -1 is
              ' replaced by the id the engine reports, for example 57.
              _taxRuleCountyId = _subResponse.GetInteger
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Tax Rule Id {0}.", _taxRuleCountyId))
              _response.SetResponse(ResponseStatus.Success, LogicalContainer.BusinessLogic, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("TaxRuleCountyCode={0}", _countyCode))
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Tax Rule County Id {0}.", _taxRuleCountyId))
              _response.SetResponse(ResponseStatus.Fail, LogicalContainer.BusinessLogic, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("TaxRuleCountyCode={0}", _countyCode))
              ' The engine's own Result is nested so callers can see the underlying reason, not
              ' just the generic error key.
              _response.AppendChild(_subResponse)

            End If

          Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Tax Rule County.", ex.Message))
            ' Exceptions report under DataEntry rather than BusinessLogic, and the stack trace
            ' goes into AdvancedErrors.
            _response.SetResponse(ResponseStatus.Fail, LogicalContainer.DataEntry, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError")
            _response.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Tax Rule County: {0}.", ex.StackTrace)
          End Try

        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", "TaxRuleCounty", "Save", String.Format("No data has changed for Tax Rule County Id {0}. A save is not required.", _taxRuleCountyId))
          ' Nothing to write is still reported as Success, without touching the engine.
          _response.SetResponse(ResponseStatus.Success, LogicalContainer.BusinessLogic, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess")
        End If

      End If

      Return _response
    End Function

    Public Overrides Function Delete() As Result
      ' Unlike Save, Delete does not run a base Delete first; it builds its own Result.
      Dim _response As New Result
      Dim _subResponse As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Tax Rule County Id {0}.", _taxRuleCountyId))

      Try
        _subResponse = TaxRuleCountyEngine.GetInstance.Delete(Me)
        If _subResponse.Status = ResponseStatus.Success Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Tax Rule County Id {0}.", _taxRuleCountyId))
          _response.SetResponse(ResponseStatus.Success, LogicalContainer.DataAccess, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxSuccess", String.Format("TaxRuleCountyCode={0}", _countyCode))
          ' IsDeleted is set only after the engine succeeds; the object stays in any collection,
          ' and only Clear removes it.
          IsDeleted = True
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Tax Rule County Id {0}.", _taxRuleCountyId))
          _response.SetResponse(ResponseStatus.Fail, LogicalContainer.DataAccess, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTaxError", String.Format("TaxRuleCountyCode={0}", _countyCode))
          _response.AppendChild(_subResponse)
        End If
      Catch ex As Exception
        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Tax Rule County.", ex.Message))
        _response.SetResponse(ResponseStatus.Fail, LogicalContainer.DataEntry, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
        _response.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Tax Rule County: {0}.", ex.StackTrace)
      End Try

      Return _response

    End Function

#End Region

  End Class

  ' ************************************************************************************************
  ''' <summary>
  ''' Tax Rule County Collection Class
  ''' </summary>
  ''' <remarks>This class contains one or more TaxRuleCounty objects</remarks>
  Public NotInheritable Class TaxRuleCountyCollection : Inherits HelmObjectList(Of TaxRuleCounty)

#Region "Private Declarations"
    Const ClassName = "TaxRuleCountyCollection"
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Shadows the base indexer so callers get a typed TaxRuleCounty by position.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As TaxRuleCounty
      Get
        Return MyBase.Item(Index)
      End Get
    End Property

    Public ReadOnly Property Entry(ByVal TaxRuleCountyId As Integer) As TaxRuleCounty
      Get
        Dim _taxRuleCounty As TaxRuleCounty = Nothing
        Dim _response As Result = Nothing

        Try

          ' Checks the cached entries first; only a miss goes to the engine, and a loaded entry is
          ' cached so later calls skip the engine.
          If Contains(TaxRuleCountyId, _taxRuleCounty) = False Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Tax Rule Id {0} is not in the collection. Attempting to retrieve the Tax Rule from the database.", TaxRuleCountyId))
            _response = TaxRuleCountyEngine.GetInstance.GetTaxRuleCounty(TaxRuleCountyId, _taxRuleCounty)
            ' Whatever the engine placed in _taxRuleCounty is returned even on a non-Success
            ' status, but it is cached only on Success with a non-Nothing object; an exception
            ' returns whatever value was assigned before the exception was raised, which may be
            ' Nothing.
            If _response.Status = ResponseStatus.Success AndAlso _taxRuleCounty IsNot Nothing Then
              Me.Add(_taxRuleCounty)
            End If
          End If

        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Tax Rule Id {1} from the collection.", ex.Message, TaxRuleCountyId))
        End Try

        Return _taxRuleCounty
      End Get
    End Property

    Public ReadOnly Property Entry(ByVal CountyCode As String) As TaxRuleCounty
      Get
        Dim _taxRuleCounty As TaxRuleCounty = Nothing

        ' Linear scan returning the first match; when several entries share a county code the
        ' earlier one wins. VB string equality treats Nothing and "" as equal, so a Nothing
        ' argument matches an empty code.
        For Each _item As TaxRuleCounty In Me
          If _item.CountyCode = CountyCode Then
            _taxRuleCounty = _item
            Exit For
          End If
        Next

        Return _taxRuleCounty
      End Get
    End Property

    Public ReadOnly Property Exists(ByVal CountyCode As String) As Boolean
      Get
        Dim _taxRuleCounty As TaxRuleCounty
        Dim _exists As Boolean = False

        ' Uses the same matching rule as Entry(String), so Exists is True exactly when
        ' Entry(String) would return an object.
        For Each _taxRuleCounty In Me
          If _taxRuleCounty.CountyCode = CountyCode Then
            _exists = True
            Exit For
          End If
        Next

        Return _exists

      End Get
    End Property
#End Region

#Region "Friend Methods"
    Friend Sub New()
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Public Methods"

    Public Function Clear() As Result
      Dim _index As Integer
      Dim _response As New Result
      Dim _taxRuleCounty As TaxRuleCounty = Nothing

      ' The index never advances: each successful Remove shifts the next entry into position 0.
      ' The loop stops at the first failed Delete, leaving that entry and all later ones in the
      ' list, and returns that failure; an empty collection returns the new Result untouched.
      _index = 0
      While _index < MyBase.Count
        _taxRuleCounty = Me(_index)
        _response = _taxRuleCounty.Delete
        If _response.Status = ResponseStatus.Success Then
          MyBase.Remove(_taxRuleCounty)
        Else
          Exit While
        End If
      End While

      Return _response
    End Function

    Public Function Create(ByVal TaxRuleId As Integer, ByVal CountyCode As String, ByVal CountryCode As String) As Result
      Dim _response As Result = Nothing
      Dim _taxRuleCounty As TaxRuleCounty = Nothing

      ' The engine builds and stores the entry; it is added here only on Success, and the engine's
      ' Result is returned either way.
      _response = TaxRuleCountyEngine.GetInstance().Create(TaxRuleId, CountyCode, CountryCode, _taxRuleCounty)
      If _response.Status = ResponseStatus.Success Then
        Add(_taxRuleCounty)
      End If

      Return _response
    End Function
#End Region

#Region "Friend Methods"

    Friend Overloads Function Contains(ByVal TaxRuleCountyId As Integer, ByRef TaxRuleCountyRef As TaxRuleCounty) As Boolean
      ' Converts the id to the same string form as TaxRuleCounty.Key, so id 42 is looked up under
      ' "42".
      Contains = MyBase.Contains(TaxRuleCountyId.ToString(), TaxRuleCountyRef)
    End Function

#End Region

  End Class

End Namespace
