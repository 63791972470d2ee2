' Keeps a keyed list of DomainRegistrationExt objects, where each entry's key is its id as text,
' as produced by DomainRegistrationExt.Key. Lookups by id go through the base list's string-keyed
' Contains. Entry adds a load from DomainRegistrationExtEngine when an id is missing, while the
' extension-name overload of Contains scans the entries in list order instead.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
    Public Class DomainRegistrationExtCollection
        Inherits HelmObjectList(Of DomainRegistrationExt)

#Region " Data Attributes "
        Private Const CLASS_NAME As String = "DomainRegistrationExtCollection"
#End Region


#Region "  Public Shared Methods "
        ''' <summary>
        ''' DomainRegistrationExtCollection constructor.
        ''' </summary>
        Public Sub New()
            Log.Debug(CoreAssemblyName, CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region "  Public Properties"

        ''' <summary>
        ''' Access the DomainRegistrationExt in the collection via its position
        ''' </summary>
        ''' <param name="Index">The position in the collection.</param>
        ''' <returns>DomainRegistrationExt</returns>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DomainRegistrationExt
            Get
                ' Looks up by position in the list, not by id.
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Access the DomainRegistrationExt in the collection via the DomainRegistrationExtId
        ''' </summary>
        ''' <param name="DomainRegistrationExtId">The DomainRegistrationExt identifier.</param>
        ''' <returns>DomainRegistrationExt</returns>
        Public ReadOnly Property Entry(ByVal DomainRegistrationExtId As Integer) As DomainRegistrationExt
            Get
                Dim localDomainRegistrationExt As DomainRegistrationExt = Nothing
                Try
                    ' On a miss the extension is loaded from the engine and added, so a later
                    ' Entry for the same id is served from the list. An id the engine cannot find
                    ' is not added, and Nothing is returned.
                    If Not Contains(DomainRegistrationExtId, localDomainRegistrationExt) Then
                        Log.Debug(CoreAssemblyName, CLASS_NAME, "Entry", String.Format("DomainRegistrationExt '{0}' is not in the collection. Attempting to retrieve the DomainRegistrationExt from the database.", DomainRegistrationExtId))
                        DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(DomainRegistrationExtId, localDomainRegistrationExt)
                        If Not localDomainRegistrationExt Is Nothing Then
                            Add(localDomainRegistrationExt)
                        End If
                    End If
                Catch e As Exception
                    ' The exception is logged and not rethrown, so the caller gets whatever was
                    ' found before the failure, possibly Nothing.
                    Log.Error(CoreAssemblyName, CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the DomainRegistrationExt '{1}' from the collection.", e.Message, DomainRegistrationExtId))
                End Try

                Return localDomainRegistrationExt
            End Get
        End Property


#End Region

#Region "  Public Methods "

        ''' <summary>
        ''' Deletes a DomainRegistrationExt
        ''' </summary>
        ''' <returns>Result</returns>
        Public Function Delete(ByVal DomainRegistrationExtId As Integer) As Result
            Dim result As Result = Nothing
            Dim localDomainRegistrationExt As DomainRegistrationExt = Nothing


            ' Deletes only an entry already in the list. An id that is not present yields a
            ' Failure result with no message, and the store is not consulted.
            If Contains(DomainRegistrationExtId, localDomainRegistrationExt) Then
                result = localDomainRegistrationExt.Delete()
            Else
                result = New Result
                result.Status = ResponseStatus.Failure
            End If

            Return result
        End Function

        Public Overloads Function Contains(ByVal DomainRegistrationExtId As Integer, ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Boolean
            ' Converts the id to the same text form that Key uses, so id 42 matches the entry
            ' keyed "42".
            Return MyBase.Contains(DomainRegistrationExtId.ToString(), DomainRegistrationExtRef)
        End Function


        Public Overloads Function Contains(ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Boolean
            ' Matches by key rather than by reference, so a separately loaded object with the same
            ' id counts as contained.
            Return MyBase.Contains(DomainRegistrationExtRef.Key)
        End Function

        Friend Overloads Function Contains(ByVal DomainRegistrationExtId As Integer) As Boolean
            Return MyBase.Contains(DomainRegistrationExtId.ToString())
        End Function
        'Will have currently limitation of same extension for two registrars at the same time.
        Public Overloads Function Contains(ByVal Extension As String, ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Boolean
            ' Scans in list order and stops at the first name match. DomainRegistrationExtRef is
            ' left untouched when nothing matches.
            For Each localDomainRegistrationExt As DomainRegistrationExt In Me
                If localDomainRegistrationExt.ExtensionName = Extension Then
                    DomainRegistrationExtRef = localDomainRegistrationExt
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

    End Class
End Namespace
