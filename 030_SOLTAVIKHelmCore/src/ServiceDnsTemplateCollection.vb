' Holds service DNS templates on top of TemplateCollection, keyed by the template id converted to
' a string. Entry acts as a read-through cache. It looks up the id with Contains, and on a miss it
' loads the template through ServiceDnsTemplateEngine.GetDnsTemplate and adds it, so the next
' lookup is served from memory.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class ServiceDnsTemplateCollection

    Inherits TemplateCollection

#Region "  Variables  "

    Private Const ClassName As String = "ServiceDnsTemplateCollection"

#End Region

#Region "  Constructor's  "

    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "  Property's  "

    ''' <summary>
    ''' CType throws InvalidCastException if the base holds a Template at this index that is not a
    ''' ServiceDnsTemplate.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ServiceDnsTemplate
        Get
            Return CType(MyBase.Item(Index), ServiceDnsTemplate)
        End Get
    End Property

    Public Overloads ReadOnly Property Entry(ByVal DnsTemplateId As Integer) As ServiceDnsTemplate
        Get
            Dim serviceDnsTemplateRef As ServiceDnsTemplate = Nothing
            Dim responseRef As Result = Nothing

            Try
                If Not Contains(DnsTemplateId, serviceDnsTemplateRef) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("Service Dns Template Id {0} is not in the collection. " & _
                        "Attempting to retrieve the Service Dns Template from the database.", _
                        DnsTemplateId))

                    responseRef = ServiceDnsTemplateEngine.GetDnsTemplate(DnsTemplateId, serviceDnsTemplateRef)
                    ' A template is cached only when the load succeeded and a row was found, so a
                    ' missing id is looked up in the database again on every call.
                    If responseRef.Status = Response.ResponseStatus.Success AndAlso Not serviceDnsTemplateRef Is Nothing Then Add(serviceDnsTemplateRef)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to " & _
                    "retrieve the Service Dns Template Id {1} from the collection.", _
                    ex.Message, DnsTemplateId))
            End Try

            ' Returns Nothing when the id is neither cached nor found, or when an exception was
            ' logged.
            Return serviceDnsTemplateRef
        End Get
    End Property

#End Region

#Region "  Function's  "

    Public Overloads Function Contains(ByVal DnsTemplateId As Integer, ByRef ServiceDnsTemplateRef As ServiceDnsTemplate) As Boolean
        Dim valueRef As Template = Nothing
        ' The base is keyed by the id's string form, so id 42 is looked up as "42".
        Contains = MyBase.Contains(DnsTemplateId.ToString, valueRef)
        ServiceDnsTemplateRef = CType(valueRef, ServiceDnsTemplate)
    End Function

#End Region

End Class
