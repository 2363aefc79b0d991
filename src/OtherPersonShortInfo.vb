Imports System.Windows.Media.Imaging

''' <summary>
''' A person around a case (companion, abductor) as the window shows it in short.
''' </summary>
Public Class OtherPersonShortInfo
    Public Property companionType As String
    Public Property personName As String
    Public Property personPhoto As BitmapImage
    Public Property personDetailsDict As Dictionary(Of String, String)
End Class
