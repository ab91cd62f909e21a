Public Class SASAMSInterfaceFTPProcessor
    Public Sub New(host As String, rootDirectory As String, userId As String, password As String, port As Integer)
    End Sub
    Public Function Login() As Boolean
        Return False
    End Function
    Public Sub UploadFile(localPath As String)
    End Sub
End Class
