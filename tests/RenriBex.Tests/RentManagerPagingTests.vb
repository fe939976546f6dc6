Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class RentManagerPagingTests

    Public Class Item
        Public Property ID As Integer
    End Class

    ' Pages are read while the reply's link header names a next page and x-total-results is above
    ' one page; 5003 records come as a full first page and a second page of three.
    <Fact>
    Public Sub GetRentManagerDataFollowsTheNextLinkOverAllPages()
        Const total As Integer = 5003
        Const pageSize As Integer = 5000
        Dim port As Integer
        Using probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
        End Using
        Dim baseUrl = $"http://127.0.0.1:{port}"
        Dim requestedPages As New List(Of Integer)

        Using listener As New HttpListener
            listener.Prefixes.Add(baseUrl & "/")
            listener.Start()
            Dim server = Task.Run(
                Sub()
                    While listener.IsListening
                        Dim ctx As HttpListenerContext
                        Try
                            ctx = listener.GetContext()
                        Catch ex As HttpListenerException
                            Exit While
                        Catch ex As ObjectDisposedException
                            Exit While
                        End Try
                        Dim page = Integer.Parse(ctx.Request.QueryString("pagenumber"))
                        requestedPages.Add(page)
                        Dim first = (page - 1) * pageSize + 1
                        Dim last = Math.Min(page * pageSize, total)
                        Dim body = "[" & String.Join(",", Enumerable.Range(first, last - first + 1).Select(Function(i) $"{{""ID"":{i}}}")) & "]"
                        Dim link = $"<{baseUrl}/Items?pagenumber=1>; rel=""first"""
                        If last < total Then link &= $", <{baseUrl}/Items?pagenumber={page + 1}>; rel=""next"""
                        link &= $", <{baseUrl}/Items?pagenumber=2>; rel=""last"""
                        ctx.Response.Headers("x-total-results") = total.ToString()
                        ctx.Response.Headers("link") = link
                        ctx.Response.ContentType = "application/json"
                        Dim bytes = Encoding.UTF8.GetBytes(body)
                        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                        ctx.Response.Close()
                    End While
                End Sub)

            Dim result = New RentManagerAPIHelper().GetRentManagerData(Of Item)(baseUrl, "token-1|1", "/Items?fields=ID")

            listener.Stop()
            server.Wait(TimeSpan.FromSeconds(5))

            Assert.Equal(0, result.ReturnCode)
            Assert.Equal({1, 2}, requestedPages)
            Assert.Equal(total, result.ValueList.Count)
            Assert.Equal(Enumerable.Range(1, total), result.ValueList.Select(Function(i) i.ID))
        End Using
    End Sub

End Class
