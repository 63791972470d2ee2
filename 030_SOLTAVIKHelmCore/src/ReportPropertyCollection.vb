Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
''' <summary>
''' Report properties keyed by property name, report name and account id together.
''' </summary>
Public NotInheritable Class ReportPropertyCollection
   Inherits HelmObjectList(Of ReportProperty)

#Region "Private Class Members"

   ' The name of this class.
   Private Const CLASS_NAME As String = "ReportPropertyCollection"

#End Region

#Region "Class Constructor"

   ''' <summary>
   ''' Friend, so only code in this assembly creates these collections.
   ''' </summary>
   Friend Sub New()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
         "Creating a new object instance.")
   End Sub

#End Region

#Region "Public Methods"

   ''' <summary>
   ''' Indexer into the collection by index.
   ''' Returns a ReportProperty from the collection based on index.
   ''' </summary>
   ''' <param name="Index">The index into the collection. </param>
   ''' <value>A ReportProperty object in the collection based at the specified 
   ''' index</value>
   ''' <remarks></remarks>
   Default Public ReadOnly Property Item(ByVal Index As Integer) As ReportProperty
      Get
         Return MyBase.Item(Index)
      End Get
   End Property

   ''' <summary>
   ''' Indexer into the collection. Returns a ReportProperty from the collection
   ''' based on PropertyName.
   ''' </summary>
   ''' <param name="PropertyName">The name of the property.</param>
   ''' <param name="ReportName">The name of the report.</param>
   ''' <param name="AccountId">The account Id of the report.</param>
   ''' <value>A ReportProperty object.</value>
   ''' <remarks></remarks>
   Friend Overloads ReadOnly Property Entry(ByVal PropertyName As String, _
         ByVal ReportName As String, _
         ByVal AccountId As Integer) As ReportProperty

      Get
         ' Returns Nothing when no entry matches or when the lookup throws; the exception is
         ' logged, not raised.
         Dim ReportPropertyRef As ReportProperty = Nothing

         Try
            If Me.Contains(PropertyName, ReportName, AccountId, ReportPropertyRef) Then
               Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
               String.Format("Report Property (PropertyName: {0}, ReportName: " & _
                  "{1}, AccountId: {2}) is retrieved from the collection.", _
                  PropertyName, ReportName, AccountId))
            End If
         Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                  String.Format("The exception {0} occurred while attempting " & _
                     "to retrieve the Report Property from the collection.", ex.Message))
         End Try

         Return ReportPropertyRef
      End Get
   End Property


   ''' <summary>
   ''' Determines if a property is contained in the collection based on property name.
   ''' </summary>
   ''' <param name="PropertyName">The name of the Property.</param>
   ''' <param name="ReportName">The name of the report.</param>
   ''' <param name="AccountId">The account Id of the report.</param>
   ''' <returns>True if the Property exists in the collection, false otherwise.
   ''' </returns>
   ''' <remarks></remarks>   
   Friend Overloads Function Contains(ByVal PropertyName As String, _
         ByVal ReportName As String, _
         ByVal AccountId As Integer, _
         ByRef ReportPropertyRef As ReportProperty) As Boolean

      ' The key joins the three parts with "|". Property "Port", report "Usage" and account 42
      ' give "Port|Usage|42". Names must not contain "|", or two different sets of parts can share
      ' a key, such as "a|b" with "c" and "a" with "b|c".
      Return MyBase.Contains(PropertyName & "|" & ReportName & "|" & _
         AccountId, ReportPropertyRef)
   End Function

#End Region

End Class
