' Plain stand-in for the CoreScheduler server, which no registry serves. It listens on this
' machine (port 8523, or the first argument), answers each client's "AUTH code" line with
' "OK Authenticated" for a non-empty code and "DENIED No crypto resource code" for an empty one,
' and keeps the link open until the client or the server closes it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace CoreScheduler

    Public Class CoreSchedulerServer
        Private ReadOnly mListener As TcpListener
        Private ReadOnly mClients As New List(Of TcpClient)

        Public Sub New(port As Integer)
            mListener = New TcpListener(IPAddress.Loopback, port)
        End Sub

        Public Sub Start()
            mListener.Start()
            Dim acceptor As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
            acceptor.Start()
        End Sub

        ''' <summary>
        ''' Stops listening and drops every link.
        ''' </summary>
        Public Sub [Stop]()
            mListener.Stop()
            SyncLock mClients
                mClients.ForEach(Sub(c) c.Close())
            End SyncLock
        End Sub

        Private Sub AcceptClients()
            Try
                Do
                    Dim client As TcpClient = mListener.AcceptTcpClient()
                    SyncLock mClients
                        mClients.Add(client)
                    End SyncLock
                    Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                    worker.Start()
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Serve(client As TcpClient)
            Try
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                Dim line As String = reader.ReadLine()
                Do While line IsNot Nothing
                    If line.StartsWith("AUTH ") AndAlso line.Length > 5 Then
                        writer.WriteLine("OK Authenticated")
                        Console.WriteLine("Client authenticated")
                    Else
                        writer.WriteLine("DENIED No crypto resource code")
                        Console.WriteLine("Client refused")
                    End If
                    line = reader.ReadLine()
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
            client.Close()
            Console.WriteLine("Client left")
        End Sub
    End Class

    Module Program
        Sub Main(args As String())
            Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8523)
            Dim server As New CoreSchedulerServer(port)
            server.Start()
            Console.WriteLine("CoreScheduler stand-in listening on localhost:{0}", port)
            Thread.Sleep(Timeout.Infinite)
        End Sub
    End Module

End Namespace
