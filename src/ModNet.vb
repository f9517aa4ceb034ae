Imports System.Net

Public Module ModNet

#Region "网络请求"

    '请求网页
    Public Function NetGetCode(Url As String) As String
        ' Reads the whole response body as UTF-8, whatever charset the server declares.
        Try
            Dim Request As HttpWebRequest = WebRequest.CreateHttp(Url)
            Request.Method = "GET"
            Using Response As HttpWebResponse = Request.GetResponse
                Using resStream = Response.GetResponseStream
                    Using sr As New IO.StreamReader(resStream, System.Text.Encoding.UTF8)
                        Return sr.ReadToEnd
                    End Using
                End Using
            End Using
        Catch ex As WebException
            ' Network failures are rewrapped as WebException, so callers can still catch that
            ' type. The source URL goes into the message and the cause is kept as InnerException.
            Throw New WebException($"获取网页内容时出现网络错误（下载源：{Url}）", ex)
        Catch ex As Exception
            Throw New Exception($"获取网页内容时出错（下载源：{Url}）", ex)
        End Try
    End Function

#End Region
End Module
