' Sends one encrypted value to a host as an HTTP form POST and keeps the server's decrypted reply
' in the shared PostResponse field. The body is the request key, an equals sign and the result of
' Encrypt.EncryptString, written as ASCII. The reply is read whole, cut at its first zero byte and
' passed to Encrypt.DecryptString. Postit returns True only when the reply was read and decrypted;
' any failure along the way returns False instead of raising.
Option Explicit On
Option Strict On
Imports System.Net
Imports System.IO
Imports System.Text
Public Class ipPostIt

    Public Shared Function Postit(ByVal Host As String, ByVal RequestKey As String, ByVal RequestData As String) As Boolean
        Try
            Dim StrEncData As String
            Dim Request As HttpWebRequest
            Dim StrFormToSendData As String
            Dim NewStream As StreamWriter
            Dim ByteSourceData() As Byte
            Dim HttpWebResp As HttpWebResponse
            Dim StrCollectPageResponse As StringBuilder
            Try
                ' Cleared first, so a failure before the reply is read leaves it empty, while a
                ' failure in DecryptString leaves the undecrypted text.
                PostResponse = String.Empty
                'Create the Request object
                Request = CType(WebRequest.Create(Host), HttpWebRequest)

                Request.Method = "POST"
                Request.ContentType = "application/x-www-form-urlencoded"
                Dim mBfr As String
                StrEncData = Encrypt.EncryptString(RequestData)

                mBfr = RequestKey & "=" & StrEncData

                ' With ASCII encoding each character is written as one byte, so the string length
                ' equals the number of bytes sent.
                Request.ContentLength = mBfr.Length
                NewStream = New StreamWriter(Request.GetRequestStream, System.Text.Encoding.ASCII)
                Try
                    NewStream.Write(mBfr)
                    NewStream.Close()

                    'Collect "Return from server" information
                    'Return from server
                    StrCollectPageResponse = New StringBuilder

                    ' Starts as an 8192-byte buffer with indices 0 to 8191.
                    ReDim ByteSourceData(8191)
                    ' Set after the body is sent, so the 25-second limit covers GetResponse.
                    Request.Timeout = 25000
                    HttpWebResp = Nothing
                    Dim tErr As Boolean = False
                    Dim tEx As Exception
                    Try
                        HttpWebResp = CType(Request.GetResponse, HttpWebResponse)
                    Catch myEx As Exception
                        tErr = True
                        tEx = myEx
                        ' A failed response, including a server error status or a timeout, returns
                        ' False at once, so the tErr check below always passes when reached.
                        Return False
                    End Try

                    If tErr = False Then
                        Dim StreamResponse As Stream
                        StreamResponse = HttpWebResp.GetResponseStream
                        ' Each read goes on after the bytes already read, and a full buffer is
                        ' doubled, so a reply of any length or in any number of reads is kept whole.
                        Dim ReadTotal As Integer = 0, ReadCount As Integer = -1
                        Do Until ReadCount = 0
                            ' When a reply fills all 8192 bytes, the buffer grows to 16384 and the
                            ' next read starts at offset 8192.
                            If ReadTotal = ByteSourceData.Length Then ReDim Preserve ByteSourceData(2 * ReadTotal - 1)
                            ReadCount = StreamResponse.Read(ByteSourceData, ReadTotal, ByteSourceData.Length - ReadTotal)
                            ReadTotal += ReadCount
                        Loop
                        PostResponse = CStr(String.Empty)
                        ' Only the bytes before the first zero byte in the buffer are decrypted.
                        ' The buffer is zero-filled on creation, so a short reply ends at its own
                        ' length.
                        For looper As Integer = 0 To (ByteSourceData.Length - 1)
                            ' Hex(0) is "0" and CDbl turns it into 0, so each byte is compared
                            ' with zero.
                            If ByteSourceData(looper) = CDbl(Hex(0)) Then
                                Exit For
                            Else
                                ' Chr turns each byte into one character, so the string has as
                                ' many characters as there are bytes before the zero.
                                PostResponse = PostResponse & Chr(ByteSourceData(looper))
                            End If
                        Next

                        PostResponse = Encrypt.DecryptString(PostResponse)
                        StreamResponse.Close()
                        HttpWebResp.Close()
                        Return True
                    End If
                Catch ex2 As Exception
                    Return False
                Finally
                End Try
                Return True
            Catch ex As Exception

            End Try
        Finally
        End Try
        Return False
    End Function

    Public Shared PostResponse As String
End Class
