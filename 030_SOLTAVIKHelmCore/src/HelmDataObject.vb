' Serves as the abstract base for stored data objects. It keeps creation and last-modified dates
' and offers them converted to local time. It also gives Save and Delete a default that only
' checks the update or delete permission through the CoreEngine instance. Both return that check's
' Result, and an exception thrown during the check is logged and turned into a failure Result
' instead of propagating.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Enumerators

Public MustInherit Class HelmDataObject
    Inherits HelmObjectBase

    Const ClassName As String = "HelmDataObject"
    Private _creationDateUTC As Date                    ' The date the object was created
    Private _lastModifiedDateUTC As Date               ' The date the object was last modified


    ''' <summary>
    ''' Dates are stored exactly as passed, with no conversion, so the UTC properties hold UTC only
    ''' when callers pass UTC values.
    ''' </summary>
    Protected Sub New(ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _creationDateUTC = CreationDate
        _lastModifiedDateUTC = LastModifiedDate
    End Sub

    Public ReadOnly Property CreationDateUTC() As Date
        Get
            CreationDateUTC = _creationDateUTC
        End Get
    End Property
    Public Property LastModifiedDateUTC() As Date
        Get
            LastModifiedDateUTC = _lastModifiedDateUTC
        End Get
        Set(ByVal Value As Date)
            If _lastModifiedDateUTC <> Value Then
                _lastModifiedDateUTC = Value
            End If
        End Set
    End Property
    Public ReadOnly Property CreationDateLocal() As Date
        Get
            ' ToLocalTime treats a Date of Unspecified kind as UTC and returns a Local-kind Date
            ' unchanged, so the result depends on the Kind the constructor received.
            CreationDateLocal = _creationDateUTC.ToLocalTime
        End Get
    End Property
    Public ReadOnly Property LastModifiedDateLocal() As Date
        Get
            LastModifiedDateLocal = _lastModifiedDateUTC.ToLocalTime
        End Get
    End Property

    Public Overridable Function Save() As Result

        Dim objResult As Result = Nothing

        Try

            ' The permission check's Result is returned as is, success or failure, and this method
            ' does nothing beyond the check.
            objResult = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Update)

        Catch ex As Exception

            ' an error has occurred
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the object.", ex.Message))
            ' The failure Result carries code 1 and a fixed identifier. The log gets the exception
            ' message, while AdvancedErrors gets the stack trace.
            objResult = New Result()

            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the object: {0}.", ex.StackTrace)

        End Try
        Return objResult

    End Function

    Public Overridable Function Delete() As Result
        Dim objResult As Result = Nothing

        Try

            objResult = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Delete)

        Catch ex As Exception

            ' an error has occurred
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the object.", ex.Message))
            objResult = New Result()
            ' This is the same failure shape as Save, so callers can handle errors from both
            ' methods alike.
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the object: {0}.", ex.StackTrace)

        End Try
        Return objResult
    End Function


End Class
