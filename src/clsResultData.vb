''' <summary>
''' Holds a status value and a message as public fields.
''' </summary>
Public Class clsResultData
    Public Status As Object
    Public Message As String
End Class
