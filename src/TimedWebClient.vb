Imports System.Net

''' <summary>
''' A WebClient whose requests time out after Timeout milliseconds and, when ByPassProxy is True,
''' go direct instead of through the default proxy.
''' </summary>
Public Class TimedWebClient
    Inherits WebClient

    Public Property Timeout As Integer = 100000
    Public Property ByPassProxy As Boolean

    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        request.Timeout = Timeout
        If ByPassProxy Then request.Proxy = Nothing
        Return request
    End Function
End Class
