Imports DorveZa

Public Class MsmqTests
    <Fact>
    Public Sub ReceivesMessagesInTheOrderSent()
        ' A GUID in the queue name gives each run a fresh queue, so no leftover messages can reach
        ' the handler.
        Dim Queue As New clsMSMQ With {.ComputerName = "localhost", .QueueName = "test" & Guid.NewGuid.ToString("N")}
        Dim Got As New List(Of String)
        Dim Times As New List(Of DateTime)
        AddHandler Queue.Received, Sub(Label, Body, Time)
                                       Times.Add(Time)
                                       Got.Add(Label & "=" & Body)
                                   End Sub
        Queue.Initialize()
        Queue.StartListening()
        ' The one-second margin lets the second message's reported time fall a little before this
        ' reading and still pass the range check.
        Dim Before As DateTime = DateTime.Now.AddSeconds(-1)
        Queue.SendMsg("first", "one")
        Queue.SendMsg("second", "two")
        WaitUntil(Function() Got.Count = 2)
        Queue.StopListening()

        Assert.Equal({"first=one", "second=two"}, Got)
        Assert.InRange(Times(1), Before, DateTime.Now)
        Assert.Equal("second", Queue.LastLabel)
        Assert.Equal("two", Queue.LastBody)
        ' After StopListening no event may fire, so the third message stays queued; restarting the
        ' listener below must still deliver it.
        Queue.SendMsg("third", "three")
        Thread.Sleep(300)
        Assert.Equal(2, Got.Count)

        Queue.StartListening()
        WaitUntil(Function() Got.Count = 3)
        Queue.StopListening()
        Assert.Equal("third=three", Got(2))
    End Sub

    <Fact>
    Public Sub SendToAMissingQueueThrows()
        ' The unique folder name means the queue path cannot exist; Initialize is expected to
        ' pass, and only SendMsg throws ApplicationException.
        Dim Queue As New clsMSMQ With {.ComputerName = "localhost", .FolderName = "missing" & Guid.NewGuid.ToString("N"), .QueueName = "test"}
        Queue.Initialize()
        Assert.Throws(Of ApplicationException)(Sub() Queue.SendMsg("label", "body"))
    End Sub
End Class
