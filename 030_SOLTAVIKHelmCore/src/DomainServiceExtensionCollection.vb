' Holds DomainServiceExtension objects in a HelmObjectList and looks them up by a composite id
' key. A missing entry is loaded through DomainServiceExtensionEngine.GetExtension and added, so
' the next lookup finds it in memory. A second lookup scans the list by provider GUID.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

'*****************************************************************
Public NotInheritable Class DomainServiceExtensionCollection
    Inherits HelmObjectList(Of DomainServiceExtension)

#Region " Private Members "
    Private Const ClassName As String = "DomainServiceExtensionCollection"
#End Region

#Region " Constructors "

    '************************************************************************
    Public Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Typed indexer that forwards to the base list, so callers get a DomainServiceExtension
    ''' without a cast.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DomainServiceExtension
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when neither the list nor the engine yields an entry.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal DomainId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer) As DomainServiceExtension
        Get
            Dim domainServiceExtension As DomainServiceExtension = Nothing
            Dim result As Result = Nothing
            Try
                ' Example: ids 5, 12 and 3 are looked up under the key "5|12|3".
                If Not Contains(DomainId, ServiceId, ServiceExtensionId, domainServiceExtension) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", "Domain Service Extension is not in the collection. Attempting to retrieve the Domain Service Extension from the database.")
                    ' The engine fills domainServiceExtension by reference. The entry is added
                    ' only when the engine reports Success and the object is set.
                    result = DomainServiceExtensionEngine.GetExtension(DomainId, ServiceId, ServiceExtensionId, domainServiceExtension)
                    If result.Status = ResponseStatus.Success AndAlso Not domainServiceExtension Is Nothing Then
                        Add(domainServiceExtension)
                    End If
                End If
            Catch ex As System.Exception
                ' The exception is logged and swallowed, so the caller gets whatever was found
                ' before the failure, which may be Nothing.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Domain Service Extension from the collection.", ex.Message))
            End Try
            Return domainServiceExtension
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Overloads Function Contains(ByVal DomainId As Integer, ByVal ServiceId As Integer, ByVal ServiceExtensionId As Integer, ByRef DomainServiceExtensionRef As DomainServiceExtension) As Boolean
        ' The three ids are joined with "|" into one string key for the base lookup.
        Return MyBase.Contains(DomainId.ToString & "|" & ServiceId.ToString & "|" & ServiceExtensionId.ToString, DomainServiceExtensionRef)
    End Function

    Public Overloads Function Contains(ByVal ProviderGuid As Guid, ByRef DomainServiceExtensionRef As DomainServiceExtension) As Boolean
        Dim result As Boolean = False
        'check for an entry by GUID
        For Each ExtensionIterator As DomainServiceExtension In Me
            ' A linear scan that stops at the first entry with an equal GUID. With no match, the
            ' ByRef argument is left unchanged and False is returned.
            If ExtensionIterator.ProviderGuid.CompareTo(ProviderGuid) = 0 Then
                DomainServiceExtensionRef = ExtensionIterator
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

#End Region

End Class
'*****************************************************************
