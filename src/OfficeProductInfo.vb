''' <summary>
''' One installed Office product, as listed in SystemDetailsPayload.OfficeProducts.
''' </summary>
Public Class OfficeProductInfo
    Public Property Name As String
    Public Property Version As String
End Class
