' Represents one online service type as a code, a name and a description, with its creation and
' modification dates held by the HelmDataObject base. The code also serves as the object's key,
' and the name passes through the shared translation engine each time it is read. A shared
' property fetches the system type from OnlineServiceTypeEngine when asked, and the Types
' enumeration lists the known codes.
#Region " Imports "

Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Diagnostics

#End Region

Public NotInheritable Class OnlineServiceType
    Inherits HelmDataObject

#Region " Class Constants "

    Private Const CLASS_NAME As String = "OnlineServiceType"

#End Region

#Region " Class Member Declarations "

    Private _onlineServiceTypeCode As Integer
    Private _name As String
    Private _description As String

#End Region

#Region " Class Property Procedures "

    Public ReadOnly Property Code() As Integer
        Get
            Return _onlineServiceTypeCode
        End Get
    End Property

    ''' <summary>
    ''' The key is the code as text, so code 1 gives "1", and two instances with the same code share
    ''' a key.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _onlineServiceTypeCode.ToString
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Translated on every read; the constructors store only the untranslated name.
            Return SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_name)
        End Get
    End Property

#End Region

#Region " Shared Property Procedures "

    Public Shared ReadOnly Property System() As OnlineServiceType
        Get
            Dim serviceType As OnlineServiceType = Nothing

            ' The engine is queried on every access, and
            ' the Result it returns is ignored, so the property returns Nothing if the engine
            ' leaves the reference unset.
            OnlineServiceTypeEngine.GetOnlineServiceType(Types.SYSTEM, serviceType)

            Return serviceType
        End Get
    End Property

#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Backed by Byte, so ALL takes 255, the highest value that type can hold.
    ''' </summary>
    Public Enum Types As Byte
        SYSTEM = 0
        DOMAIN = 1
        ALL = 255
    End Enum
#End Region

#Region " Friend Class Methods "

    Friend Sub New( _
        ByVal OnlineServiceTypeCode As Integer, _
        ByVal Name As String, _
        ByVal Description As String, _
        ByVal CreationDate As DateTime, _
        ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _onlineServiceTypeCode = OnlineServiceTypeCode
        _name = Name
        _description = Description

    End Sub

    ''' <summary>
    ''' Copy constructor: it takes the dates and all three fields from another instance, reading its
    ''' private fields directly, which Visual Basic allows within the same class.
    ''' </summary>
    Friend Sub New(ByVal OnlineServiceTypeObj As OnlineServiceType)
        MyBase.New(OnlineServiceTypeObj.CreationDateUTC, OnlineServiceTypeObj.LastModifiedDateUTC)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _onlineServiceTypeCode = OnlineServiceTypeObj._onlineServiceTypeCode
        _name = OnlineServiceTypeObj._name
        _description = OnlineServiceTypeObj._description

    End Sub

#End Region
End Class
