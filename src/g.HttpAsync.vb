' Sends GET or POST requests through the HttpClient held by the flow object of the current channel
' and stores the response body as a string in that object's bDataReturn. On any exception, the
' flow object's bStatus is set to -2, its client goes to httpClientDispose, bDataReturn becomes
' Nothing, and the error is passed to debugReport.
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Media
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Net.Http

Public Module g

    ''' <summary>
    ''' As an Async Sub this cannot be awaited, so callers see completion only through the flow
    ''' object's bDataReturn and bStatus.
    ''' </summary>
    Public Async Sub requestHttpAsyncGET(theUrl As String) ' Asynchronous HTTP reqeust.
        ' The channel is read before the Await, so the result is written to the slot that started
        ' the request even if M1.mtChannel changes meanwhile.
        Dim mtChannel As Integer = M1.mtChannel
        Try
            Dim theResult As HttpResponseMessage = Await M1.flObject(mtChannel).bHttpClient.GetAsync(theUrl)
            Using theResult
                If Not theResult Is Nothing Then
                    ' Reading .Result blocks this continuation until the whole body has been read.
                    M1.flObject(mtChannel).bDataReturn = theResult.Content.ReadAsStringAsync.Result
                Else
                    M1.flObject(mtChannel).bDataReturn = ""
                End If
            End Using
        Catch ex As Exception
            M1.flObject(mtChannel).bStatus = -2 'Mark flow object as aborted.
            httpClientDispose(mtChannel)
            ' Nothing here differs from the empty string set when no response object exists.
            M1.flObject(mtChannel).bDataReturn = Nothing
            debugReport("Error in HTTP request: " + ex.ToString, "")
        End Try
    End Sub

    Public Async Sub requestHttpAsyncPOST(theUrl As String, content As StringContent) ' Asynchronous HTTP reqeust.
        Dim mtChannel As Integer = M1.mtChannel
        Try
            Dim httpRequestMessage As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, theUrl)
            Dim httpPostContent As HttpContent = content
            httpRequestMessage.Content = httpPostContent
            Dim theResult As HttpResponseMessage = Await M1.flObject(mtChannel).bHttpClient.PostAsync(theUrl, httpPostContent)
            Using theResult
                If Not theResult Is Nothing Then
                    M1.flObject(mtChannel).bDataReturn = theResult.Content.ReadAsStringAsync.Result
                Else
                    M1.flObject(mtChannel).bDataReturn = ""
                End If
            End Using
        Catch ex As Exception
            M1.flObject(mtChannel).bStatus = -2 'Mark flow object as aborted.
            httpClientDispose(mtChannel)
            M1.flObject(mtChannel).bDataReturn = Nothing
            debugReport("Error in HTTP request: " + ex.ToString, "")
        End Try
    End Sub

End Module
