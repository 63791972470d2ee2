' RegistrarCollection holds Registrar objects keyed by the string form of their RegistrarId, which
' is the same string Registrar.Key returns. Entry looks a registrar up by id and, on a miss, loads
' it through RegistrarEngine and adds it, so the list fills as ids are asked for. The Contains
' overloads turn ids into that string key before calling the base list. EnabledCount, ContainsGuid
' and ContainsAutoRegistrar scan only the registrars already held.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
''' <summary>Collection of Registrars.</summary>
Public Class RegistrarCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of Registrar)

#Region "Constants"
    Private Const CLASS_NAME As String = "RegistrarCollection"
#End Region

#Region "Constructors"
    ''' <summary>Constructor for the RegistrarCollection class.</summary>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Overloaded Methods/Functions/Properties"

    ''' <summary>Accessor function for collection index.</summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Registrar
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>Accessor function for Registrar search by Id.</summary>
    Public Overloads ReadOnly Property Entry(ByVal RegistrarId As Integer) As Registrar
        Get
            Dim objRegistrar As Registrar = Nothing

            Try
                ' On a hit, Contains fills objRegistrar through its ByRef argument. On a miss,
                ' GetRegistrar is asked to fill it instead. If it is still Nothing, nothing is
                ' added and Nothing is returned.
                If Me.Contains(RegistrarId, objRegistrar) = False Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("Registrar '{0}' is not in the collection. Attempting to retrieve the Registrar from the database.", RegistrarId))
                    RegistrarEngine.GetInstance.GetRegistrar(RegistrarId, objRegistrar)

                    If Not objRegistrar Is Nothing Then
                        ' Adding the loaded registrar means a later Entry call with the same id is
                        ' answered from the list, without going to the data store.
                        Me.Add(objRegistrar)
                    End If
                End If
            Catch ex As Exception
                ' The exception is only logged, so the caller gets whatever objRegistrar held at
                ' that point, which may be Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the Registrar '{1}' from the collection.", ex.Message, RegistrarId))
            End Try

            Return objRegistrar
        End Get
    End Property

    ''' <summary>Counts Enabled Registrars.</summary>
    ''' <note>Registrars that are disabled are skipped.</note>
    Public ReadOnly Property EnabledCount() As Int32
        Get
            ' iCount starts at zero, so an empty collection, or one with no enabled registrar,
            ' returns 0.
            Dim iCount As Int32

            For Each Registrar As Registrar In Me
                If Registrar.Enabled = True Then
                    iCount += 1
                End If
            Next

            Return iCount
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>Remove a Registrar.</summary>
    ''' <param name="RegistrarId">Id of the Registrar to be removed.</param>
    ''' <returns>Result object</returns>
    Public Function Delete(ByVal RegistrarId As Integer) As Result
        Dim objRegistrar As Registrar = Nothing
        Dim objResult As Result = Nothing

        ' Only a registrar already in the list is deleted. For an unknown id, the returned Result
        ' has only its Status set to Error, and Entry is not used to load it.
        If (Contains(RegistrarId, objRegistrar)) Then
            objResult = objRegistrar.Delete
        Else
            objResult = New Result
            objResult.Status = ResponseStatus.Error
        End If

        Return objResult
    End Function

    ''' <summary>Check if a Registrar exists in the Collection.</summary>
    ''' <param name="RegistrarId">Id of the Registrar to be checked.</param>
    ''' <param name="RegistrarRef">Reference to the discovered Registrar.</param>
    ''' <returns>True or False</returns>
    Public Function Contains(ByVal RegistrarId As Integer, ByRef RegistrarRef As Registrar) As Boolean
        ' The key is the id as text, matching Registrar.Key. For example, id 42 is looked up as
        ' "42".
        Return MyBase.Contains(RegistrarId.ToString(), RegistrarRef)
    End Function

    Public Function Contains(ByRef RegistrarRef As Registrar) As Boolean
        Return MyBase.Contains(RegistrarRef.Key)
    End Function

    Friend Function Contains(ByVal RegistrarId As Integer) As Boolean
        Return MyBase.Contains(RegistrarId.ToString())
    End Function

    Public Function ContainsGuid(ByVal Guid As Guid) As Boolean
        For Each _reg As Registrar In Me
            ' The scan stops at the first registrar whose GUID compares equal. An empty collection
            ' returns False.
            If _reg.RegistrarGUID.CompareTo(Guid) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function ContainsAutoRegistrar() As Boolean
        For Each _reg As Registrar In Me
            ' True as soon as any held registrar has AutoProcess set. An empty collection returns
            ' False.
            If _reg.AutoProcess = True Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

End Class
End Namespace
