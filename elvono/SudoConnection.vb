Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' The in-process pair between the local agent (side A) and its server or store (side B):
''' SendMessageA raises DataRecievedB and SendMessageB raises DataRecievedA. Each direction is a
''' queue delivered in order on its own thread, one message at a time, as a network connection
''' delivers them.
''' </summary>
Public Class SudoConnection
    Event DataRecievedA(ByVal message As String)
    Event DataRecievedB(ByVal message As String)

    Private ToA As New BlockingCollection(Of String)
    Private ToB As New BlockingCollection(Of String)
    Private debuglog As New DebugMessage

    Public Sub New()
        Deliver(ToA, Sub(message) RaiseEvent DataRecievedA(message))
        Deliver(ToB, Sub(message) RaiseEvent DataRecievedB(message))
    End Sub

    Public Sub SendMessageA(ByVal message As String)
        ToB.Add(message)
    End Sub

    Public Sub SendMessageB(ByVal message As String)
        ToA.Add(message)
    End Sub

    Private Sub Deliver(ByVal queue As BlockingCollection(Of String), ByVal raise As Action(Of String))
        Dim worker As New Thread(Sub()
                                     For Each message As String In queue.GetConsumingEnumerable
                                         Try
                                             raise(message)
                                         Catch ex As Exception
                                             debuglog.Send("main", "sudo message error: " & ex.Message)
                                         End Try
                                     Next
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub
End Class
