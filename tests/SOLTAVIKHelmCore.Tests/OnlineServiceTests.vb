Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' An online service's services as the core keeps them once loaded, read without Helm's database.
''' </summary>
Public Class OnlineServiceTests

    ''' <summary>
    ''' Setting the field stands for limits that have already been read once. Reading Limits twice
    ''' checks that dropping the deleted limit leaves the next read unchanged: each read gives back
    ''' only MaxDiskspace.
    ''' </summary>
    <Fact>
    Public Sub ServiceLimitsStayWhenReadAgainLessThoseDeleted()
        Dim service As OnlineServiceService = NewService(7, 11, Iis7Guid)
        Dim limits As New OnlineServiceLimitList
        Dim removed As New OnlineServiceLimit("MaxBandwidth", "Bandwidth", DataTypeEnum.Integer, 7, New Guid(Iis7Guid), 1, 2, True, 3, Date.UtcNow, Date.UtcNow)
        limits.Add(New OnlineServiceLimit("MaxDiskspace", "Disk space", DataTypeEnum.Integer, 7, New Guid(Iis7Guid), 1, 2, True, 5, Date.UtcNow, Date.UtcNow))
        limits.Add(removed)
        ' The flag is set after the add, so the list holds both limits and only IsDeleted tells
        ' them apart.
        removed.IsDeleted = True
        ' The limits were read once already.
        Field("OnlineServiceService", "_limits").SetValue(service, limits)

        Assert.Equal("MaxDiskspace", Assert.Single(service.Limits).Name)
        Assert.Equal("MaxDiskspace", Assert.Single(service.Limits).Name)
    End Sub

    <Fact>
    Public Sub ALimitWhoseRowCannotBeDeletedIsNotReportedAsDeleted()
        Dim limit As New OnlineServiceLimit("MaxDiskspace", "Disk space", DataTypeEnum.Integer, 7, Guid.Empty, 0, 0, True, 5, Date.UtcNow, Date.UtcNow)
        ' With the system online-service type set, Delete goes on to the database instead of
        ' stopping earlier.
        Field("Limit", "_onlineServiceType").SetValue(limit, Create("OnlineServiceType", 0, "System", "", Date.UtcNow, Date.UtcNow))
        ' A database server that refuses the connection, so the engine's delete fails.
        Dim connection As Reflection.FieldInfo = Field("Data.HelmData", "_connectionString")
        ' The field is shared, so this connection string reaches every user of HelmData. Port 1
        ' with a two-second timeout makes the connection fail quickly, and Finally puts back the
        ' empty string for later tests.
        connection.SetValue(Nothing, "Data Source=127.0.0.1,1;User ID=helm;Password=secret;Connect Timeout=2")
        Try
            Dim result As Result = DirectCast([Call](limit, "OnlineServiceLimit", "Delete"), Result)

            Assert.Equal(ResponseStatus.Failure, result.Status)
            ' After the failed delete, the limit must still read as not deleted.
            Assert.False(limit.IsDeleted)
        Finally
            connection.SetValue(Nothing, String.Empty)
        End Try
    End Sub

End Class
