Option Strict On
Option Explicit On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
    ''' <summary>
    ''' Represents a collection of Tax Bands.
    ''' </summary>
    Public NotInheritable Class TaxBandCollection
        Inherits HelmObjectList(Of TaxBand)

        Private Const ClassName As String = "TaxBandCollection"

        ''' <summary>
        ''' Internal constructor to stop anything other than other Core Assembly classes from instantiating this object.
        ''' </summary>
        Friend Sub New()
            MyBase.New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

        ''' <summary>
        ''' Returns the specified Tax Band from the collection.
        ''' </summary>
        ''' <param name="Index">The index position of the Tax Band to be returned from the collection.</param>
        ''' <value>An integer containing the index position in the collection.</value>
        ''' <returns>A Tax Band object instance with the specified index position.</returns>
        ''' <remarks>
        ''' The purpose of this property is to ensure that one cannot assign a value to an index of the collection from outside of the collection.
        ''' </remarks>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As TaxBand
            Get
                ' The cast keeps callers typed to TaxBand. Because the property is read-only,
                ' entries can only be changed through the collection's own methods.
                Return DirectCast(MyBase.Item(Index), TaxBand)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Tax Band with the specified Id, retrieving it from the database and adding it to the collection if it isn't already contained.
        ''' </summary>
        ''' <param name="TaxBandId">The unique identifier of the Tax Band to be returned.</param>
        ''' <remarks>
        ''' The Tax Band is only added to the collection if it isn't already contained.
        ''' </remarks>
        Public ReadOnly Property Entry(ByVal TaxBandId As Integer) As TaxBand
            Get
                Dim result As Result = Nothing
                Dim taxBand As TaxBand = Nothing

                ' A band found in the database is added, so later reads are served from the
                ' collection. A missing id is not remembered, so each read for it queries the
                ' database again. On any failure the property returns Nothing rather than raising.
                Try
                    ' Is the Tax Band already contained?
                    If (Contains(TaxBandId, taxBand) = False) Then
                        ' Attempt to Retrieve the Tax Band from the Database.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Tax Band Id {0} is not in the collection. Attempting to retrieve the Tax Band from the database.", TaxBandId))

                        result = TaxBandEngine.GetInstance.GetTaxBand(TaxBandId, taxBand)
                        ' Both a success status and a filled band are required, so a successful
                        ' lookup that found nothing adds no entry.
                        If (result.Status = ResponseStatus.Success) AndAlso (taxBand IsNot Nothing) Then
                            Add(taxBand)
                        End If
                    End If
                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Tax Band Id {1} from the collection.", Ex.Message, TaxBandId))
                End Try

                Return taxBand
            End Get
        End Property

        ''' <summary>
        ''' Returns a boolean flag determining whether the collection contains the specified Tax Band.
        ''' </summary>
        ''' <param name="TaxBandId">The unique identifier of Tax Band to check if the collection contains.</param>
        ''' <returns>A boolean flag. True if the collection contains the Tax Bands object instance, otherwise False.</returns>
        ''' <remarks>
        ''' Inherits the base collection method.
        ''' </remarks>
        Friend Overloads Function Contains(ByVal TaxBandId As Integer, ByRef TaxBandRef As TaxBand) As Boolean
            ' The lookup uses the id as text, matching TaxBand.Key.
            Return MyBase.Contains(TaxBandId.ToString(), TaxBandRef)
        End Function

        ''' <summary>
        ''' Returns the specified Tax Band from the collection.
        ''' </summary>
        ''' <param name="Name">The name of the Tax Band to be returned from the collection.</param>
        ''' <returns>A Tax Band object instance with the specified name.</returns>
        Friend Function GetByName(ByVal Name As String) As TaxBand
            Dim taxBand As TaxBand = Nothing
            Dim collection As TaxBandCollection = New TaxBandCollection()
            Dim collectionFilter As HelmCollectionFilter = New HelmCollectionFilter()

            ' Names must match exactly. Matches go into a separate collection. If several bands
            ' share the name, the first match is returned, and Nothing is returned when there is
            ' none.
            collectionFilter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Equal, Name))
            Filter(collectionFilter, CType(collection, HelmObjectList(Of TaxBand)))

            If (collection.Count <> 0) Then
                taxBand = collection.Item(0)
            End If

            Return taxBand
        End Function
    End Class
End Namespace
