Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics


Namespace DomainRegistration
    ''' <summary>
    ''' This class represents properties that are attached to a domain registration operator.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DomainRegistrationProperty
        Inherits HelmDataObject


#Region " Data Members "
        ''' <summary>
        ''' The class name.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const CLASS_NAME As String = "DomainRegistrationProperty"


        ''' <summary>
        ''' The DomainRegistrationId.
        ''' </summary>
        ''' <remarks></remarks>
        Private _DomainRegistrationId As Integer


        ''' <summary>
        ''' The PropertyName.
        ''' </summary>
        ''' <remarks></remarks>
        Private _PropertyName As String


        ''' <summary>
        ''' The original PropertyName.
        ''' </summary>
        ''' <remarks></remarks>
        Private _originalPropertyName As String


        ''' <summary>
        ''' The PropertyValue.
        ''' </summary>
        ''' <remarks></remarks>
        Private _PropertyValue As String
#End Region


#Region " Constructors "
        ''' <summary>
        ''' Creates a DomainRegistrationProperty object
        ''' </summary>
        ''' <param name="DomainRegistrationId"></param>
        ''' <param name="PropertyName"></param>
        ''' <param name="PropertyValue"></param>
        ''' <param name="CreationDate"></param>
        ''' <param name="LastModifiedDate"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal DomainRegistrationId As Integer, ByVal PropertyName As String, ByVal PropertyValue As String, _
        ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            ' The creation and last-modified dates are passed straight to the base object rather
            ' than stored here.
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
            _DomainRegistrationId = DomainRegistrationId
            _PropertyName = PropertyName
            ' The stored name is kept separately so that a later rename through PropertyName
            ' does not lose the name the row is stored under. Only a successful Save changes it.
            _originalPropertyName = PropertyName
            _PropertyValue = PropertyValue
        End Sub
#End Region


#Region " Methods "
        ''' <summary>
        ''' Deletes the DomainRegistrationProperty information from the database.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function Delete() As Result
            'Define local variable for method/function.
            Dim objResult As New Result
            ' This stays Nothing if the engine call throws, so it is only appended when the engine
            ' actually returned a result.
            Dim objDependencyResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the DomainRegistrationProperty '{0}' for DomainRegistration '{1}'.", _PropertyName, _DomainRegistrationId))

            ' Attempt to delete the DomainRegistrationProperty information from the database.
            Try
                ' Delete the DomainRegistrationProperty information from the database.
                objDependencyResponse = DomainRegistrationPropertyEngine.GetInstance.Delete(Me)

                ' Check the response from deleting the DomainRegistrationProperty from the database.
                If objDependencyResponse.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted DomainRegistrationProperty '{0}'.", _PropertyName))

                    ' If the DomainRegistrationProperty information is deleted successfully then send the success response back.
                    objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertySuccess", String.Format("PropertyName={0}", _PropertyName))
                Else
                    ' As in Save, the engine's failing result is kept as a child of the Failure
                    ' response rather than replacing it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete DomainRegistrationProperty '{0}'.", _PropertyName))

                    ' If the DomainRegistrationProperty information is not deleted successfully then send the failure response back.
                    objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertyError", String.Format("PropertyName={0}", _PropertyName))

                    ' Add the response from the data engine.
                    objResult.AppendChild(objDependencyResponse)
                End If
            ' Catch any exceptions that occur.
            Catch objEx As Exception
                ' Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the DomainRegistrationProperty.", objEx.Message))

                ' An unknown exception has occurred, so send the failure response back.
                objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                ' Every exception, including one from the engine call itself, is turned into a
                ' Generic failure with the stack trace in AdvancedErrors. Nothing propagates to
                ' the caller.
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DomainRegistrationProperty: {0}.", objEx.StackTrace)
            End Try

            'Return the response.
            Return objResult
        End Function


        ''' <summary>
        ''' Saves the DomainRegistrationProperty information to the database.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function Save() As Result
            'Define local variable for method/function.
            Dim objResult As New Result
            Dim objDependencyResponse As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the DomainRegistrationProperty '{0}' for Registrar '{1}'.", _PropertyName, _DomainRegistrationId))

            ' The engine is contacted only when the object is new or marked dirty. Otherwise the
            ' method returns without touching the database.
            If IsDirty OrElse IsNew Then
                'Try and save DomainRegistrationProperty information. Catch any exceptions that occur.
                Try
                    'Set the LastModifiedDateUTC
                    LastModifiedDateUTC = DateTime.UtcNow

                    'Save the DomainRegistrationProperty information to the database.
                    objDependencyResponse = DomainRegistrationPropertyEngine.GetInstance.Save(Me)

                    'Check the response from the engine.
                    If objDependencyResponse.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved DomainRegistrationProperty '{0}'.", _PropertyName))

                        ' The engine clears IsNew and IsDirty once the row is written. The row then
                        ' carries the current name, which later updates and deletes look it up by.
                        If Not IsNew AndAlso Not IsDirty Then _originalPropertyName = _PropertyName

                        'If the DomainRegistrationProperty information was successfully saved, report the success.
                        objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertySuccess", String.Format("PropertyName={0}", _PropertyName))
                    Else
                        ' On an engine failure, this object's own Failure result wraps the
                        ' engine's result as a child, so the engine's detail is not lost.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save DomainRegistrationProperty '{0}'.", _PropertyName))

                        'If the DomainRegistrationProperty information still did not save, report the failure.
                        objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationPropertyError", String.Format("PropertyName={0}", _PropertyName))

                        ' Append the child response.
                        objResult.AppendChild(objDependencyResponse)
                    End If
                Catch objEx As Exception
                    ' Log the exception.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the DomainRegistrationProperty.", objEx.Message))

                    ' An unknown exception has occurred, so send the failure response back.
                    objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    ' The exception is not rethrown, so callers only ever see a Failure result.
                    ' The log records just the message, while the full stack trace travels back in
                    ' AdvancedErrors.
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistrationProperty: {0}.", objEx.StackTrace)
                End Try
            Else
                ' This no-change path still reports Success, but with code 3 rather than the 1
                ' used after a real save or delete. Callers can therefore tell a skipped save from
                ' a performed one.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for DomainRegistrationProperty '{0}'. A save is not required.", _PropertyName))

                'If no data has changed then send the no data save response back.
                objResult.SetResponse(ResponseStatus.Success, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            End If

            ' Return the response.
            Return objResult
        End Function
#End Region


#Region " Private Properties "
        ''' <summary>
        ''' Returns the DomainRegistrationId.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property DomainRegistrationId() As Integer
            Get
                ' The id is set only by the constructor and has no setter, so a property cannot be
                ' moved to another registration.
                Return _DomainRegistrationId
            End Get
        End Property
#End Region


#Region " Public Properties "
        ''' <summary>
        ''' Sets/returns the PropertyName.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property PropertyName() As String
            Get
                Return _PropertyName
            End Get
            Set(ByVal Value As String)
                ' Only the current name changes here. OriginalPropertyName keeps the stored name
                ' until the next successful Save.
                If _PropertyName <> Value Then IsDirty = True
                _PropertyName = Value
            End Set
        End Property


        ''' <summary>
        ''' Returns the original PropertyName.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property OriginalPropertyName() As String
            Get
                Return _originalPropertyName
            End Get
        End Property


        ''' <summary>
        ''' Sets/returns the PropertyValue.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property PropertyValue() As String
            Get
                Return _PropertyValue
            End Get
            Set(ByVal Value As String)
                If _PropertyValue <> Value Then IsDirty = True
                _PropertyValue = Value
            End Set
        End Property


        ''' <summary>
        ''' Returns the Key of this object instance.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' The key follows the current PropertyName, not the original one, so a renamed
                ' property reports its new name as its key.
                Return PropertyName
            End Get
        End Property
#End Region
    End Class
End Namespace
