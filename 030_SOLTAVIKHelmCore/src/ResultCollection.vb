Imports SOLTAVIK.Helm.Response

''' <summary>
''' A list of results gathered one by one and handed to Result.AppendChildren at once, as
''' InternetProtocolAddressCollection.AddRange does with the results of undoing its adds.
''' </summary>
Public Class ResultCollection
    Inherits List(Of Result)
End Class
