Option Explicit On
Option Infer Off
Option Strict On

Imports System.Net

''' <summary>
''' Contains HTTP-related utility methods.
''' </summary>
Public NotInheritable Class Http
    Private Sub New()
        ' Classes that consist entirely of Shared members should not be instantiated
    End Sub

    ''' <summary>
    ''' The credentials associated with this class.
    ''' </summary>
    Public Shared ReadOnly Property Credentials() As CredentialCache
        Get
            Return pCredentials
        End Get
    End Property

    ''' <summary>
    ''' The credentials associated with this class.
    ''' </summary>
    Private Shared pCredentials As New CredentialCache

    ''' <summary>
    ''' Whether requests made with this class should be preauthenticated. 
    ''' </summary>
    Public Shared Property PreAuthenticate() As Boolean
        Get
            Return pPreAuthenticate
        End Get
        Set(ByVal value As Boolean)
            pPreAuthenticate = value
        End Set
    End Property

    ''' <summary>
    ''' Whether requests made with this class should be preauthenticated. 
    ''' </summary>
    Private Shared pPreAuthenticate As Boolean

    ''' <summary>
    ''' Creates an HTTP request.
    ''' </summary>
    ''' <param name="requestUriString">
    ''' The URI of the requested resource. 
    ''' </param>
    Public Shared Function Create(ByVal requestUriString As String) As HttpWebRequest
        If requestUriString Is Nothing Then
            Throw New ArgumentNullException("requestUriString")
        End If

        Return Create(New Uri(requestUriString))
    End Function

    ''' <summary>
    ''' Creates an HTTP request.
    ''' </summary>
    ''' <param name="requestUri">
    ''' The URI of the requested resource. 
    ''' </param>
    Public Shared Function Create(ByVal requestUri As Uri) As HttpWebRequest
        If requestUri Is Nothing Then
            Throw New ArgumentNullException("requestUri")
        End If
        If requestUri.Scheme <> Uri.UriSchemeHttp AndAlso requestUri.Scheme <> Uri.UriSchemeHttps Then
            Throw New ArgumentException("Protocol is not HTTP", "requestUri")
        End If

        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(requestUri), HttpWebRequest)
        request.Credentials = Credentials
        request.PreAuthenticate = PreAuthenticate

        ' Add basic authentication header if preauthenticating
        If PreAuthenticate Then
            Dim basicCredential As NetworkCredential = Credentials.GetCredential(requestUri, "Basic")
            If basicCredential IsNot Nothing Then
                SetBasicAuth(request, basicCredential.UserName, basicCredential.Password)
            End If
        End If

        SetUserAgent(request, Application.ProductName, Application.ProductVersion)
        Return request
    End Function

    ''' <summary>
    ''' Creates an HTTP request and returns the response from the web server.
    ''' </summary>
    ''' <param name="requestUriString">
    ''' The URI of the requested resource. 
    ''' </param>
    Public Shared Function GetResponse(ByVal requestUriString As String) As HttpWebResponse
        If requestUriString Is Nothing Then
            Throw New ArgumentNullException("requestUriString")
        End If

        Return GetResponse(New Uri(requestUriString))
    End Function

    ''' <summary>
    ''' Creates an HTTP request and returns the response from the web server.
    ''' </summary>
    ''' <param name="requestUri">
    ''' The URI of the requested resource. 
    ''' </param>
    Public Shared Function GetResponse(ByVal requestUri As Uri) As HttpWebResponse
        If requestUri Is Nothing Then
            Throw New ArgumentNullException("requestUri")
        End If

        Return GetResponse(Create(requestUri))
    End Function

    ''' <summary>
    ''' Issues an HTTP request and returns the response from the web server.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    Public Shared Function GetResponse(ByVal request As WebRequest) As HttpWebResponse
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
        If httpRequest Is Nothing Then
            Throw New ArgumentException("Type of request is not HttpWebRequest", "request")
        End If

        Return DirectCast(httpRequest.GetResponse(), HttpWebResponse)
    End Function

    ''' <summary>
    ''' Defines the basic authentication header for the given instance of 
    ''' <see cref="WebRequest"/>.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    ''' <param name="username">
    ''' The username used to authenticate. 
    ''' </param>
    ''' <param name="password">
    ''' The password used to authenticate. 
    ''' </param>
    Public Shared Sub SetBasicAuth(ByVal request As WebRequest, ByVal username As String, ByVal password As String)
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
        If httpRequest Is Nothing Then
            Throw New ArgumentException("Type of request is not HttpWebRequest", "request")
        End If

        httpRequest.Headers(HttpRequestHeader.Authorization) = "Basic " + Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(username + ":" + password))
    End Sub

    ''' <summary>
    ''' Defines the user agent for the given instance of <see cref="WebRequest"/>.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    ''' <param name="product">
    ''' The name of the software product. 
    ''' </param>
    ''' <param name="version">
    ''' The version of the software product. 
    ''' </param>
    Public Shared Sub SetUserAgent(ByVal request As WebRequest, ByVal product As String, ByVal version As String)
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
        If httpRequest Is Nothing Then
            Throw New ArgumentException("Type of request is not HttpWebRequest", "request")
        End If

        httpRequest.UserAgent = product + "/" + version
    End Sub

    ''' <summary>
    '''  Defines the user agent for the given instance of <see cref="WebRequest"/>.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    ''' <param name="product">
    ''' The name of the software product. 
    ''' </param>
    ''' <param name="version">
    ''' The version of the software product. 
    ''' </param>
    Public Shared Sub SetUserAgent(ByVal request As WebRequest, ByVal product As String, ByVal version As Version)
        SetUserAgent(request, product, version.ToString())
    End Sub

    ''' <summary>
    ''' Uploads form data to the specified URL.
    ''' </summary>
    ''' <param name="url">
    ''' The location to which to the form data will be uploaded. 
    ''' </param>
    ''' <param name="formData">
    ''' The form data to be uploaded. The array contains the names of the form 
    ''' fields and values. 
    ''' </param>
    Public Shared Function UploadFormData(ByVal url As Uri, ByVal ParamArray formData() As Object) As HttpWebResponse
        Return UploadFormData(Create(url), formData)
    End Function

    ''' <summary>
    ''' Uploads form data to the specified URL.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    ''' <param name="formData">
    ''' The form data to be uploaded. The array contains the names of the form 
    ''' fields and values. 
    ''' </param>
    Public Shared Function UploadFormData(ByVal request As WebRequest, ByVal ParamArray formData() As Object) As HttpWebResponse
        If formData Is Nothing Then
            Throw New ArgumentNullException("formData")
        End If
        If formData.Length Mod 2 > 0 Then
            Throw New ArgumentException("The number of formData arguments must be divisible by two")
        End If

        Dim fdDictionary As New Dictionary(Of String, Object)(formData.Length \ 2)
        For i As Integer = 0 To formData.Length - 1 Step 2
            If formData(i) Is Nothing Then
                Throw New ArgumentNullException("formData")
            End If

            Dim name As String = TryCast(formData(i), String)
            If name Is Nothing Then
                Throw New ArgumentException("", "formData")
            End If

            fdDictionary.Add(name, formData(i + 1))
        Next

        Return UploadFormData(request, fdDictionary)
    End Function

    ''' <summary>
    ''' Uploads form data to the specified URL.
    ''' </summary>
    ''' <param name="request">
    ''' The web request. 
    ''' </param>
    ''' <param name="formData">
    ''' The form data to be uploaded. The dictionary contains the names of the form 
    ''' fields and values. 
    ''' </param>
    Public Shared Function UploadFormData(ByVal request As WebRequest, ByVal formData As Dictionary(Of String, Object)) As HttpWebResponse
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If
        If formData Is Nothing Then
            Throw New ArgumentNullException("formData")
        End If


        ' Check for valid arguments
        Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
        If httpRequest Is Nothing Then
            Throw New ArgumentException("Type of request is not HttpWebRequest", "request")
        End If

        ' Initialize variables
        Static boundary As String = Guid.NewGuid().ToString("N") + DateTime.Now.Ticks.ToString("x")
        Static CrLf() As Byte = System.Text.Encoding.UTF8.GetBytes(vbCrLf)
        Static finalBoundaryBytes() As Byte = System.Text.Encoding.UTF8.GetBytes("--" + boundary + "--")
        Static partHeaderBytes() As Byte = System.Text.Encoding.UTF8.GetBytes("--" + boundary + vbCrLf + "Content-Disposition: form-data; name=""")
        Static partFilenameBytes() As Byte = System.Text.Encoding.UTF8.GetBytes("; filename=""")
        Static partDataBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(vbCrLf + "Content-Type: application/octet-stream" + vbCrLf + vbCrLf)
        Static partClosingBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(ControlChars.Quote)
        Dim contentLength As Long = 0
        Dim key As String
        Dim value As Object

        ' Calculate the size of the request data
        For Each key_value As KeyValuePair(Of String, Object) In formData
            key = key_value.Key
            value = key_value.Value

            ' Add the boundary and header
            contentLength += (partHeaderBytes.Length + Text.Encoding.UTF8.GetByteCount(key) + partClosingBytes.Length)

            If TypeOf value Is String Then
                Dim str As String = DirectCast(value, String)
                ' Add the string data
                contentLength += (CrLf.Length * 2 + Text.Encoding.UTF8.GetByteCount(str))

            ElseIf TypeOf value Is Byte() Then
                Dim bytes() As Byte = DirectCast(value, Byte())

                ' Add the byte array
                contentLength += (partDataBytes.Length + bytes.Length)

            ElseIf TypeOf value Is System.IO.Stream Then
                Dim stream As System.IO.Stream = DirectCast(value, System.IO.Stream)
                If Not stream.CanRead Then
                    Throw New ArgumentException("Stream cannot be read", "formData")
                End If
                If Not stream.CanSeek Then
                    Throw New ArgumentException("Stream cannot be seeked", "formData")
                End If

                ' Add the stream data
                contentLength += (partDataBytes.Length + stream.Length)

            ElseIf TypeOf value Is System.IO.FileInfo Then
                ' Determine the stream
                Dim file As System.IO.FileInfo = DirectCast(value, System.IO.FileInfo)
                If Not file.Exists Then
                    Throw New ArgumentException("File " + file.Name + " cannot be read", "formData")
                End If

                ' Add the filename, headers, and file length
                contentLength += (partFilenameBytes.Length + Text.Encoding.UTF8.GetByteCount(file.Name) + partClosingBytes.Length + partDataBytes.Length + file.Length)

            Else
                ' Form data type is not supported
                Throw New NotSupportedException("Supported value types are byte[], FileInfo, Stream, and string")

            End If

            ' CrLf gets added to the end of each form data entry
            contentLength += CrLf.Length

        Next

        ' Add final boundary
        contentLength += (finalBoundaryBytes.Length)

        ' Define the HTTP request
        httpRequest.Method = "POST"
        httpRequest.ContentType = "multipart/form-data; boundary=" & boundary
        httpRequest.ContentLength = contentLength

        ' Write the content
        Using stream As System.IO.Stream = httpRequest.GetRequestStream()
            For Each key_value As KeyValuePair(Of String, Object) In formData
                key = key_value.Key
                value = key_value.Value

                stream.Write(partHeaderBytes, 0, partHeaderBytes.Length)
                Dim keyBytes() As Byte = Text.Encoding.UTF8.GetBytes(key)
                stream.Write(keyBytes, 0, keyBytes.Length)
                stream.Write(partClosingBytes, 0, partClosingBytes.Length)

                If TypeOf value Is String Then
                    Dim valueBytes() As Byte = Text.Encoding.UTF8.GetBytes(DirectCast(value, String))
                    stream.Write(CrLf, 0, CrLf.Length)
                    stream.Write(CrLf, 0, CrLf.Length)
                    stream.Write(valueBytes, 0, valueBytes.Length)

                ElseIf TypeOf value Is Byte() Then
                    Dim valueBytes() As Byte = DirectCast(value, Byte())
                    stream.Write(partDataBytes, 0, partDataBytes.Length)
                    stream.Write(valueBytes, 0, valueBytes.Length)

                ElseIf TypeOf value Is System.IO.Stream Then
                    Dim valueStream As System.IO.Stream = DirectCast(value, System.IO.Stream)
                    stream.Write(partDataBytes, 0, partDataBytes.Length)
                    valueStream.Seek(0, System.IO.SeekOrigin.Begin)
                    Dim buffer(4096 - 1) As Byte
                    Dim bytesRead As Integer
                    Do
                        bytesRead = valueStream.Read(buffer, 0, buffer.Length)
                        stream.Write(buffer, 0, bytesRead)
                        If bytesRead = 0 Then
                            Exit Do
                        End If
                    Loop

                ElseIf TypeOf value Is System.IO.FileInfo Then
                    Dim file As System.IO.FileInfo = DirectCast(value, System.IO.FileInfo)
                    Dim filenameBytes() As Byte = Text.Encoding.UTF8.GetBytes(file.Name)
                    stream.Write(partFilenameBytes, 0, partFilenameBytes.Length)
                    stream.Write(filenameBytes, 0, filenameBytes.Length)
                    stream.Write(partClosingBytes, 0, partClosingBytes.Length)

                    stream.Write(partDataBytes, 0, partDataBytes.Length)

                    Using fs As System.IO.FileStream = file.OpenRead()
                        ' Write the file
                        Dim buffer(4096 - 1) As Byte
                        Dim readCount As Integer
                        Do
                            readCount = fs.Read(buffer, 0, buffer.Length)
                            stream.Write(buffer, 0, readCount)
                            If readCount < buffer.Length Then
                                Exit Do
                            End If
                        Loop
                    End Using
                End If

                stream.Write(CrLf, 0, CrLf.Length)
            Next

            ' Write the final boundary
            stream.Write(finalBoundaryBytes, 0, finalBoundaryBytes.Length)
        End Using

        ' Return the response
        Return Http.GetResponse(httpRequest)
    End Function

End Class
