''' <summary>
''' Contract for a result that has a code, a description and an XML form.
''' </summary>
Public Interface IResultsBase

#Region " Public Methods "
    Function ResultsXML() As String
#End Region

#Region " Public Properties "
    Property ResultCode() As String
    Property ResultDescription() As String
#End Region

End Interface
