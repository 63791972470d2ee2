Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration

    ''' <summary>
    ''' One named setting of a Registrar (its account name, password, ...), stored by
    ''' RegistrarPropertyEngine. The property name is its key.
    ''' </summary>
    Public Class RegistrarProperty
        Inherits HelmDataObject

        ''' <summary>
        ''' Set only by the constructor, so a property stays tied to the Registrar it was created
        ''' with.
        ''' </summary>
        Private Const CLASS_NAME As String = "RegistrarProperty"
        Private ReadOnly _registrarId As Integer
        ''' <summary>
        ''' The name has no setter, so it, and with it Key, is fixed once the object exists.
        ''' </summary>
        Private _propertyName As String
        Private _propertyValue As String

        ''' <summary>
        ''' The constructor takes the stored dates as given and does not set IsDirty itself, so a
        ''' fresh object is written by Save only through IsNew or a later change to PropertyValue.
        ''' </summary>
        Public Sub New(ByVal RegistrarId As Integer, ByVal PropertyName As String, ByVal PropertyValue As String, _
                       ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
            _registrarId = RegistrarId
            _propertyName = PropertyName
            _propertyValue = PropertyValue
        End Sub

        Public ReadOnly Property RegistrarId() As Integer
            Get
                Return _registrarId
            End Get
        End Property

        Public ReadOnly Property PropertyName() As String
            Get
                Return _propertyName
            End Get
        End Property

        Public Property PropertyValue() As String
            Get
                Return _propertyValue
            End Get
            Set(ByVal Value As String)
                ' The comparison is case-sensitive but culture-aware. Changing "abc" to "ABC"
                ' marks the property dirty, but assigning the current value again does not.
                ' Nothing compared with Nothing is equal, while Nothing compared with an empty
                ' string counts as a change.
                If String.Compare(_propertyValue, Value, False, Globalization.CultureInfo.InvariantCulture) <> 0 Then
                    _propertyValue = Value
                    ' IsDirty is one of the two flags that Save checks, so without this line an
                    ' edited value of an already stored property would never reach
                    ' RegistrarPropertyEngine.
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Key is the property name, so any keyed lookup in a HelmObjectList of these properties is
        ''' a lookup by name.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _propertyName
            End Get
        End Property

        ''' <summary>
        ''' Writes a new or changed property through RegistrarPropertyEngine; an unchanged one is
        ''' not written.
        ''' </summary>
        Public Overrides Function Save() As Result
            Dim objResult As New Result
            Dim objEngineResult As Result = Nothing
            ' IsNew covers a property that was never stored, even while IsDirty is still False.
            ' When neither flag is set, nothing is written and the Success with code 3 below is
            ' returned.
            If IsDirty OrElse IsNew Then
                Try
                    ' The timestamp moves before the engine call, so it has changed even when the
                    ' write then fails or throws.
                    LastModifiedDateUTC = DateTime.UtcNow
                    objEngineResult = RegistrarPropertyEngine.GetInstance.Save(Me)
                    If objEngineResult.Status = ResponseStatus.Success Then
                        objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "RegistrarPropertySuccess", String.Format("PropertyName={0}", _propertyName))
                    Else
                        objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "RegistrarPropertyError", String.Format("PropertyName={0}", _propertyName))
                        ' The engine's own Result is kept as a child, so the caller sees the
                        ' engine's reason beneath this property-level Failure.
                        objResult.AppendChild(objEngineResult)
                    End If
                Catch objEx As Exception
                    ' Exceptions never leave Save. The message is logged, and the stack trace goes
                    ' to AdvancedErrors.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the RegistrarProperty.", objEx.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the RegistrarProperty: {0}.", objEx.StackTrace)
                End Try
            Else
                objResult.SetResponse(ResponseStatus.Success, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            End If
            Return objResult
        End Function

        ''' <summary>
        ''' Unlike Save, Delete checks neither IsNew nor IsDirty, so every call goes to
        ''' RegistrarPropertyEngine.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim objResult As New Result
            Dim objEngineResult As Result = Nothing
            Try
                objEngineResult = RegistrarPropertyEngine.GetInstance.Delete(Me)
                If objEngineResult.Status = ResponseStatus.Success Then
                    ' IsDeleted is set only after the engine reports Success. A failed or throwing
                    ' delete leaves the flag as it was.
                    IsDeleted = True
                    objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "RegistrarPropertySuccess", String.Format("PropertyName={0}", _propertyName))
                Else
                    objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "RegistrarPropertyError", String.Format("PropertyName={0}", _propertyName))
                    objResult.AppendChild(objEngineResult)
                End If
            Catch objEx As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the RegistrarProperty.", objEx.Message))
                objResult.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the RegistrarProperty: {0}.", objEx.StackTrace)
            End Try
            Return objResult
        End Function

    End Class

    ''' <summary>
    ''' The properties of one Registrar, found by property name.
    ''' </summary>
    Public Class RegistrarPropertyCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of RegistrarProperty)

        Private Const CLASS_NAME As String = "RegistrarPropertyCollection"
        Private ReadOnly _registrarId As Integer

        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly builds these lists. It keeps
        ''' the RegistrarId it is given.
        ''' </summary>
        Friend Sub New(ByVal RegistrarId As Integer)
            _registrarId = RegistrarId
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' This is the default property, so list(i) works. It hands the index straight to
        ''' HelmObjectList.Item.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As RegistrarProperty
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' The name and the ByRef slot pass straight to HelmObjectList.Contains, which is given the
        ''' slot to fill with the match.
        ''' </summary>
        Public Overloads Function Contains(ByVal PropertyName As String, ByRef RegistrarPropertyRef As RegistrarProperty) As Boolean
            Return MyBase.Contains(PropertyName, RegistrarPropertyRef)
        End Function

    End Class

End Namespace
