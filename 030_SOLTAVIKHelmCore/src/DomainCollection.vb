' Holds Domain objects and looks them up by integer id, loading a domain from DomainEngine and
' caching it in the list when it is not already present. Entry relies on the id-based Contains
' overload, which passes the id on as a string. Services and GetLimits walk every held domain and
' gather their services or matching limits into new lists.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class DomainCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of Domain)

#Region " Class Constants "

    Private Const ClassName As String = "DomainCollection"

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                    "Creating a new object instance.")
    End Sub

#End Region

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Domain
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached domain or tries a database load, so the result can be Nothing when the id
    ''' is unknown or an exception occurs.
    ''' </summary>
    Public Overloads ReadOnly Property Entry(ByVal DomainId As Integer) As Domain
        Get
            Dim m_Domain As Domain = Nothing
            Dim m_Ret As Result = Nothing

            Try
                If Not Contains(DomainId, m_Domain) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                      String.Format("Domain Id {0} is not in the collection. " & _
                      "Attempting to retrieve the Domain from the database.", _
                      DomainId))
                    m_Ret = DomainEngine.GetDomain(DomainId, m_Domain)

                    ' Only a successful, non-null load is added, so later calls for the same id
                    ' are served from the collection.
                    If m_Ret.Status = ResponseStatus.Success AndAlso _
                        m_Domain IsNot Nothing Then
                        Add(m_Domain)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and not rethrown, and the caller gets whatever m_Domain
                ' held at that point.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting " & _
                    "to retrieve the Domain Id {1} from the collection.", _
                    ex.Message, DomainId))
            End Try

            Return m_Domain
        End Get
    End Property

    Public ReadOnly Property Services() As SOLTAVIK.Base.HelmObjectList(Of OnlineServiceService)
        Get
            ' A new list is built on each call, so a service listed by two domains appears twice.
            Dim m_List As New SOLTAVIK.Base.HelmObjectList(Of OnlineServiceService)

            For Each m_Domain As Domain In Me
                For Each m_Service As OnlineServiceService In m_Domain.Services
                    m_List.Add(m_Service)
                Next
            Next

            Return m_List
        End Get
    End Property

    Public Overloads Function Contains(ByVal DomainId As Integer, _
                                       ByRef DomainRef As Domain) As Boolean
        ' The integer id goes to the string-keyed overload in its string form, so 42 becomes "42".
        Return Contains(DomainId.ToString, DomainRef)
    End Function

    Friend Function GetLimits(ByVal Name As String, _
                              ByVal ProviderGuid As Guid, _
                              ByVal ProviderTypeCode As Integer) _
            As OnlineServiceLimitList

        Dim m_Limits As New OnlineServiceLimitList

        For Each m_Domain As Domain In Me
            For Each m_Limit As OnlineServiceLimit In m_Domain.GetLimits()
                ' Names match without regard to case under the invariant culture, while the
                ' provider Guid and type code must be equal.
                If String.Compare(m_Limit.Name, Name, True, CultureInfo.InvariantCulture) = 0 AndAlso _
                            m_Limit.ProviderGuid.CompareTo(ProviderGuid) = 0 AndAlso _
                            m_Limit.ProviderType.Code = ProviderTypeCode Then
                    m_Limits.Add(m_Limit)
                    ' Exit For leaves only the inner loop, so each domain adds at most one limit;
                    ' three domains that each hold a match give three entries.
                    Exit For
                End If
            Next
        Next

        Return m_Limits
    End Function
End Class
