Imports System.Text
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Represents a strongly-typed collection of Sub Domain objects.
''' </summary>
Public NotInheritable Class SubDomainCollection
    Inherits HelmObjectList(Of SubDomain)

#Region "Declarations"
    Private Const ClassName As String = "SubDomainCollection"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="SubDomainCollection" /> class.
    ''' </summary>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the Sub Domain at the specified index. 
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As SubDomain
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Gets the <see cref="SubDomain" /> with the specified Sub Domain id.
    ''' </summary>
    ''' <param name="SubDomainId">The Sub Domain id.</param>
    Public Overloads ReadOnly Property Entry(ByVal SubDomainId As Integer) As SubDomain
        Get
            ' A sub domain already in the collection is returned without a database call.
            ' Otherwise it is loaded and cached. Nothing is returned when it is not found or
            ' when an exception occurs; exceptions are logged, not thrown.
            Dim SubDomain As SubDomain = Nothing
            Dim Result As Result = Nothing
            Try
                If Not Contains(SubDomainId, SubDomain) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Sub Domain Id {0} is not in the collection. Attempting to retrieve the Sub Domain from the database.", SubDomainId))
                    Result = SubDomainEngine.GetInstance.GetSubDomain(SubDomainId, SubDomain)
                    ' Only a successful, non-empty result is added, so a failed lookup is
                    ' tried again on the next call.
                    If Result.Status = ResponseStatus.Success AndAlso Not SubDomain Is Nothing Then
                        Add(SubDomain)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Sub Domain Id {1} from the collection.", ex.Message, SubDomainId))
            End Try
            Return SubDomain
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Determines whether the collection contains an Sub Domain with the specified id.
    ''' </summary>
    ''' <param name="SubDomainId">The Sub Domain id.</param>
    ''' <param name="SubDomainRef">An Sub Domain object.</param>
    ''' <returns><b>True</b> if the collection contains an Sub Domain with the specified id; otherwise <b>False</b>.</returns>
    Public Overloads Function Contains(ByVal SubDomainId As Integer, ByRef SubDomainRef As SubDomain) As Boolean
        ' The lookup uses the id's string form, which matches SubDomain.Key.
        Return MyBase.Contains(SubDomainId.ToString, SubDomainRef)
    End Function

    ''' <summary>
    ''' Returns a <see cref="System.String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String" /> that represents this instance.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' Names are joined with "|", so sub domains "a" and "b" give "a|b". An empty
        ' collection gives an empty string.
        Dim StringBuilder As New StringBuilder
        For Each SubDomain As SubDomain In Me
            StringBuilder.AppendFormat("{0}|", SubDomain.Name)
        Next
        If StringBuilder.Length <> 0 Then
            ' This drops the trailing separator; the length check keeps an empty builder from
            ' being trimmed.
            StringBuilder.Remove(StringBuilder.Length - 1, 1)
        End If
        Return StringBuilder.ToString
    End Function
#End Region

End Class
