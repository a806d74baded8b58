''' <summary>
''' Holds two date strings as public fields: SelDate and SAPDate.
''' </summary>
Public Class xCalendarDate
    Public SelDate As String
    Public SAPDate As String

End Class
