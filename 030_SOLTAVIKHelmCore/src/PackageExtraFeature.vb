' Represents one extra feature attached to a package. It adds the link id, the package id and a
' quantity to the extra feature data it inherits. Save and Delete each run the base class
' operation first, then check a permission and persist through PackageExtraFeatureEngine. After
' that they ask the parent package to reapply its extra features, so the package reflects the
' change. The parent package is loaded lazily through PackageEngine unless SetParent has already
' supplied it.
#Region " Imports "

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#End Region

Public NotInheritable Class PackageExtraFeature

    Inherits ExtraFeature

#Region " Class Members "

    Private Const ClassName As String = "PackageExtraFeature"
    ''' <summary>
    ''' Stored identifier of the link record; -1 marks an instance that has not been saved yet, and
    ''' Save replaces it with the id returned by the engine.
    ''' </summary>
    Private _packageExtraFeatureId As Integer
    Private _packageId As Integer
    Private _quantity As Integer
    ''' <summary>
    ''' Cached parent; it stays Nothing until SetParent assigns it or ParentPackage loads it on
    ''' first use.
    ''' </summary>
    Private _package As Package = Nothing

#End Region

#Region " Constructors "

    ''' <param name="PackageId">The ID of the Package to associate this Extra Feature with.</param>
    ''' <param name="PlanId">The ID of the Plan, this defines the current characteristics of the Extra Feature.</param>
    ''' <param name="Quantity">Once applied, this defines how many times the Extra Feature appears in the Package.</param>
    Friend Sub New(ByVal PackageExtraFeatureId As Integer, _
                   ByVal PackageId As Integer, _
                   ByVal ExtraFeatureId As Integer, _
                   ByVal Quantity As Integer, _
                   ByVal PlanId As Integer, _
                   ByVal PlanTemplateId As Integer, _
                   ByVal ExtraFeatureName As String, _
                   ByVal Description As String, _
                   ByVal Available As Boolean, _
                   ByVal StartDate As Long, _
                   ByVal EndDate As Long, _
                   ByVal IsAvailableToAllRoles As Boolean, _
                   ByVal AdditionTemplateId As Integer, _
                   ByVal DeletionTemplateId As Integer, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        ' The base class receives every general extra-feature field, so only the package-specific
        ' values are kept in this class.
        MyBase.New(ExtraFeatureId, PlanId, PlanTemplateId, ExtraFeatureName, Description, Available, StartDate, EndDate, _
            IsAvailableToAllRoles, AdditionTemplateId, DeletionTemplateId, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _packageExtraFeatureId = PackageExtraFeatureId
        _packageId = PackageId
        _quantity = Quantity
        ' An id of -1 makes the object new, so Save persists it even when nothing is dirty; an id
        ' of 12, for example, gives IsNew = False.
        IsNew = _packageExtraFeatureId = -1

    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property PackageExtraFeatureId() As Integer
        Get
            Return _packageExtraFeatureId
        End Get
    End Property

    ''' <exclude />
    Public ReadOnly Property PackageId() As Integer
        Get
            Return _packageId
        End Get
    End Property

    Public Property Quantity() As Integer
        Get
            Return _quantity
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the current value is ignored, so a write that changes nothing does not
            ' raise IsDirty.
            If Value <> _quantity Then
                ' Without the update permission the write is dropped silently; the property keeps
                ' its old value and no error is reported.
                If PermissionEngine.GetInstance().CheckPermission("UpdatePackageExtraFeature") Then
                    _quantity = Value
                    IsDirty = True
                End If
            End If
        End Set
    End Property

    ''' <exclude />
    Friend ReadOnly Property ParentPackage() As Package
        Get
            ' The package is fetched only on first access; later calls return the cached
            ' reference.
            If _package Is Nothing Then PackageEngine.GetPackage(_packageId, _package)
            Return _package
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the link id as text, which is the same string form that
            ' PackageExtraFeatureCollection.Contains passes to its base lookup; an unsaved
            ' instance has the key "-1".
            Return _packageExtraFeatureId.ToString()
        End Get
    End Property

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Set the Parent object by reference or handle.
    ''' </summary>
    ''' <param name="PackageRef">The Parent object.</param>
    Friend Sub SetParent(ByRef PackageRef As Package)

        ' A caller that already holds the package can set it here, so ParentPackage does not look
        ' it up.
        _package = PackageRef

    End Sub

#End Region

#Region " Public Methods "

    ''' <exclude />
    Public Overrides Function Save() As Result

        Dim result As Result = Nothing
        Dim parentResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            String.Format("Attempting to save the Package Extra Feature Id {0}.", _packageExtraFeatureId))

        ' The base save runs first; if it fails, its Result is returned unchanged and nothing
        ' package-specific is stored.
        result = MyBase.Save()

        If result.Status = ResponseStatus.Success Then

            If PermissionEngine.GetInstance().CheckPermission("UpdatePackageExtraFeature") Then

                ' A clean record that is already stored skips the engine call but still reports
                ' success.
                If IsDirty OrElse IsNew Then

                    ' The timestamp is set before the engine call, so the stored record carries
                    ' it.
                    LastModifiedDateUTC = System.DateTime.UtcNow

                    parentResult = PackageExtraFeatureEngine.GetInstance().Save(Me)

                    If parentResult.Status = ResponseStatus.Success Then

                        ' The engine's result carries the stored id, which replaces -1 for a newly
                        ' inserted record.
                        _packageExtraFeatureId = parentResult.GetInteger
                        ' The package recomputes its features from the saved link; its result
                        ' replaces the engine result, so a failure in either step reaches the
                        ' check below.
                        parentResult = ParentPackage.ApplyExtraFeatures

                    End If

                    If parentResult.Status = ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Successfully saved Package Extra Feature Id {0}.", _packageExtraFeatureId))

                        result.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess")

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("Failed to save Package Extra Feature Id {0}.", _packageExtraFeatureId))

                        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError")
                        ' The failing inner result is attached so callers can see which step
                        ' failed.
                        result.AppendChild(parentResult)

                    End If

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("No data has changed for Package Extra Feature Id {0}. A save is not required.", _packageExtraFeatureId))
                    result.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess")

                End If

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("The Account Id: {0} has insufficient permissions to save a Package Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                ' A permission failure is reported as an error without touching storage.
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return result

    End Function

    ''' <exclude />
    Public Overrides Function [Delete]() As Result

        Dim result As Result = Nothing
        Dim parentResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            String.Format("Attempting to delete the Package Extra Feature Id {0}.", _packageExtraFeatureId))

        ' As in Save, a failing base delete is returned as is, and no engine or package work is
        ' done.
        result = MyBase.Delete()

        If result.Status = ResponseStatus.Success Then

            If PermissionEngine.GetInstance().CheckPermission("DeletePackageExtraFeature") Then

                Try

                    parentResult = PackageExtraFeatureEngine.GetInstance().Delete(Me)

                    If parentResult.Status = ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Successfully deleted Package Extra Feature Id {0}.", _packageExtraFeatureId))

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess")
                        ' The object is marked deleted as soon as the engine succeeds, even if
                        ' reapplying the package's features afterwards fails.
                        IsDeleted = True

                        ' The package reapplies its features so that the removed link no longer
                        ' affects it.
                        If parentResult.Status = ResponseStatus.Success Then parentResult = ParentPackage.ApplyExtraFeatures()

                        If parentResult.Status <> ResponseStatus.Success Then
                            result.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError")
                            result.AppendChild(parentResult)
                        End If

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Failed to delete Package Extra Feature Id {0}.", _packageExtraFeatureId))

                        result.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError")

                    End If

                Catch ex As Exception

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The exception {0} occurred while attempting to delete the Package Extra Feature.", ex.Message))
                    ' Exceptions from the engine or the parent package become an error Result,
                    ' with the message and stack trace kept in AdvancedErrors.
                    result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Package Extra Feature: {0} : {1}.", _
                        ex.Message, ex.StackTrace)

                End Try

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("The Account Id: {0} has insufficient permissions to delete a Package Extra Feature.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return result

    End Function

#End Region

End Class
