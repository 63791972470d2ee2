Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace DomainRegistration
Public Class DomainRegistrationExtPeriodCollection
    Inherits Base.HelmObjectList(Of DomainRegistrationExtPeriod)

    Private Const CLASS_NAME As String = "DomainRegistrationExtPeriodCollection"

    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Provides an indexer for the item or items in the DomainRegistrationExtPeriod collection.
    ''' </summary>
    ''' <param name="Index">The index at which to retrieve the object from the collection.</param>
    ''' <returns>The object at the specified index.</returns>
    Default Public Shadows ReadOnly Property Item(Index As Integer) As DomainRegistrationExtPeriod
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Provides the entry with the given identifier in the DomainRegistrationExtPeriod collection.
    ''' </summary>
    ''' <param name="DomainRegistrationExtPeriodId">The entry in the DomainRegistrationExtPeriod collection to be retrieved.</param>
    ''' <returns>Returns a reference to the DomainRegistrationExtPeriod object if it was retrieved successfully.
    ''' If the object could not be retrieved, returns Nothing (in VB.NET) or
    ''' NULL (in C++/C#). </returns>
    Public ReadOnly Property Entry(DomainRegistrationExtPeriodId As Integer) As DomainRegistrationExtPeriod
        Get
            Dim retobj As DomainRegistrationExtPeriod = Nothing

            Try
                ' The loaded items are searched first, and only a miss goes to the data layer. A
                ' period found there is added, so later reads are served from the collection.
                If (Contains(DomainRegistrationExtPeriodId, retobj) = False) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", $"DomainRegistrationExtPeriod '{DomainRegistrationExtPeriodId}' is not in the collection. Attempting to retrieve the DomainRegistrationExtPeriod from the database.")

                    ' Get the DomainRegistrationExtPeriod from the DB.
                    DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriod(DomainRegistrationExtPeriodId, retobj)

                    If (retobj Is Nothing = False) Then
                        ' Add to the collection
                        Add(retobj)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and swallowed here, so the caller gets no exception, only
                ' the value of retobj at that point.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", $"The exception '{ex.Message}' occurred while attempting to retrieve the DomainRegistrationExtPeriod '{DomainRegistrationExtPeriodId}' from the collection.")
            End Try

            ' Nothing comes back both when the id is unknown and when loading failed.
            Return retobj
        End Get
    End Property


    Public Function Create(DomainRegistrationExtPeriodId As Integer, DomainRegistrationExtId As Integer, ParentDomainRegistrationExtPeriodId As Integer, Years As Integer, IsAvailable As Boolean, IsRenewable As Boolean, AvailableStartDate As Date, AvailableEndDate As Date, RenewalFee As Decimal, RegistrationFee As Decimal, ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Response.Result
        Dim result As Response.Result = DomainRegistrationExtPeriodEngine.GetInstance().Create(DomainRegistrationExtPeriodId, DomainRegistrationExtId, ParentDomainRegistrationExtPeriodId, Years, IsAvailable, IsRenewable, AvailableStartDate, AvailableEndDate, RenewalFee, RegistrationFee, DomainRegistrationExtPeriodRef)

        ' The new period is added only when the data layer reports success. The result is passed
        ' back unchanged either way.
        If (result.Status = ResponseStatus.Success) Then
            Add(DomainRegistrationExtPeriodRef)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Deletes a DomainRegistrationExtPeriod that is in the collection.
    ''' </summary>
    ''' <param name="DomainRegistrationExtPeriodId">The identifier for the DomainRegistrationExtPeriod to delete.</param>
    ''' <returns>Returns the result of the DomainRegistrationExtPeriod.Delete() method if the object is in the
    ''' collection; otherwise a Failure status is returned.</returns>
    Public Shadows Function Delete(DomainRegistrationExtPeriodId As Integer) As Response.Result
        Dim retval As Response.Result = Nothing
        Dim DomainRegistrationExtPeriod As DomainRegistrationExtPeriod = Nothing

        ' Only periods already in the collection are deleted. An id that is not loaded is not
        ' looked up and yields a bare Failure status with no message.
        If (Contains(DomainRegistrationExtPeriodId, DomainRegistrationExtPeriod) = True) Then
            retval = DomainRegistrationExtPeriod.Delete()
        Else
            retval = New Response.Result()

            retval.Status = ResponseStatus.Failure
        End If

        Return retval
    End Function


    ''' <summary>
    ''' Determines if a DomainRegistrationExtPeriod object (by reference) exists within the collection.
    ''' </summary>
    ''' <param name="DomainRegistrationExtPeriodId">Id to find.</param>
    ''' <returns>Returns TRUE if the item exists, FALSE if it does not.</returns>
    Public Overloads Function Contains(DomainRegistrationExtPeriodId As Integer, ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Boolean
        ' Ids are matched as strings against each item's Key, so 7 looks up "7".
        Return MyBase.Contains(DomainRegistrationExtPeriodId.ToString(), DomainRegistrationExtPeriodRef)
    End Function

    Public Overloads Function Contains(ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Boolean
        ' The reference must not be Nothing, because its Key is read. The match is by key, so a
        ' different object with the same id also counts as contained.
        Return MyBase.Contains(DomainRegistrationExtPeriodRef.Key)
    End Function

    ''' <summary>
    ''' Determines if a DomainRegistrationExtPeriod object (by value) exists within the collection.
    ''' </summary>
    ''' <param name="DomainRegistrationExtPeriodId">Key to find.</param>
    ''' <returns>Returns TRUE if the item exists, FALSE if it does not.</returns>
    Friend Overloads Function Contains(DomainRegistrationExtPeriodId As Integer) As Boolean
        Return MyBase.Contains(DomainRegistrationExtPeriodId.ToString())
    End Function

    Public Overloads Function Contains(Years As String, ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Boolean
        Dim retbool As Boolean = False

        For Each period As DomainRegistrationExtPeriod In Me
            ' Years is parsed once for each item. A string that is not a whole number throws
            ' FormatException, except on an empty collection, which returns False without parsing.
            ' When several periods share the same length, the first one in the collection wins.
            If (period.Years = Integer.Parse(Years)) Then
                DomainRegistrationExtPeriodRef = period
                retbool = True
                Exit For
            End If
        Next

        Return retbool
    End Function
End Class
End Namespace
