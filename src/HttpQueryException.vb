''' <summary>
''' Compose_HTTP_Request throws this when a monitoring request fails, with the WebException kept
''' as the inner exception.
''' </summary>
Public Class HttpQueryException
    Inherits Exception

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class
