' Stand-in for Rebex.Net.WebClient (the HTTP client CHTTPHelper uploads through): it hands every
' request on to the framework's own System.Net.WebClient (Headers, UploadData, Dispose).
Namespace Rebex.Net

    Public Class WebClient
        Inherits System.Net.WebClient
    End Class

End Namespace
