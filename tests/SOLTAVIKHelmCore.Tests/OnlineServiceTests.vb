Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core
Imports Xunit

''' <summary>
''' An online service's services as the core keeps them once loaded, read without Helm's database.
''' </summary>
Public Class OnlineServiceTests

    <Fact>
    Public Sub ServiceLimitsStayWhenReadAgainLessThoseDeleted()
        Dim service As OnlineServiceService = NewService(7, 11, Iis7Guid)
        Dim limits As New OnlineServiceLimitList
        Dim removed As New OnlineServiceLimit("MaxBandwidth", "Bandwidth", DataTypeEnum.Integer, 7, New Guid(Iis7Guid), 1, 2, True, 3, Date.UtcNow, Date.UtcNow)
        limits.Add(New OnlineServiceLimit("MaxDiskspace", "Disk space", DataTypeEnum.Integer, 7, New Guid(Iis7Guid), 1, 2, True, 5, Date.UtcNow, Date.UtcNow))
        limits.Add(removed)
        removed.IsDeleted = True
        ' The limits were read once already.
        Field("OnlineServiceService", "_limits").SetValue(service, limits)

        Assert.Equal("MaxDiskspace", Assert.Single(service.Limits).Name)
        Assert.Equal("MaxDiskspace", Assert.Single(service.Limits).Name)
    End Sub

End Class
