' Fetches an HTTP resource and returns its status code, passing the body text out through a ByRef
' string. Every request carries the shared user-agent. Non-empty post data makes it a form-encoded
' POST, and a 302 reply is followed by calling Download again on its Location header.
Imports System.Net
Imports System.IO

''' <summary>
''' Helper functions for networking.
''' </summary>
Public NotInheritable Class NetHelper
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Shared by every call to Download; stays Nothing until the property is set.
    ''' </summary>
    Private Shared _UserAgent As String
    ''' <summary>
    ''' Gets or sets the product name, version and copyright.
    ''' </summary>
    Public Shared Property UserAgent() As String
        Get
            Return _UserAgent
        End Get
        Set(ByVal Value As String)
            _UserAgent = Value
        End Set
    End Property
    ''' <summary>
    ''' Downloads the data from the URI into a string and also returns the http status code.
    ''' </summary>
    Public Shared Function Download(ByVal uri As Uri, ByVal postData As String, ByRef data As String) As HttpStatusCode
        Dim request As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
        request.AllowAutoRedirect = True
        request.Credentials = CredentialCache.DefaultCredentials
        request.UserAgent = UserAgent
        ' Nothing or an empty string leaves the request as a GET.
        If Not (postData Is Nothing) AndAlso (postData.Length > 0) Then
            request.Method = "POST"
            Dim encoding As New System.Text.UTF8Encoding()
            Dim bytes() As Byte = encoding.GetBytes(postData)
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bytes.Length
            Dim stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
            stream.Close()
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            ' Error statuses such as 404 still come with a response, so their code and body are
            ' returned; only a failure with no response gives BadRequest and an empty string.
            response = CType(ex.Response, System.Net.HttpWebResponse)
            If response Is Nothing Then
                data = String.Empty
                Return HttpStatusCode.BadRequest
            End If
        End Try
        Try
            Dim code As HttpStatusCode = response.StatusCode
            Dim location As String = response.GetResponseHeader("Location")
            ' The same post data is sent again, and the Finally still closes this response once
            ' the nested call returns.
            If code = HttpStatusCode.Found Then Return Download(New Uri(location), postData, data)
            Dim stream As Stream = response.GetResponseStream()
            Using stream
                Dim sr As StreamReader = New StreamReader(stream)
                data = sr.ReadToEnd()
            End Using
            Return code
        Finally
            response.Close()
        End Try
    End Function
End Class
