''' <summary>
''' Checks how .NET events reach host callbacks. A host pointer is wrapped as a delegate through
''' ManageNetDelegates and attached to an ObservableCollection event, and each Add then calls
''' TestHost.Invoke. The tests cover removing a handler, moving a held handler to another object,
''' releasing or cleaning up handlers, comparing delegate parameters, and calls made on another
''' thread, which wait until FirePendingEvent runs them.
''' </summary>
Public Class EventTests : Inherits BridgeTest

    Private Function Collection() As INetBox
        Return Box(New ObjectModel.ObservableCollection(Of String)())
    End Function

    Private Function Handler(ComDelegate As Integer) As INetBox
        ' With no holder and no event, ManageNetDelegates returns a delegate box for the host
        ' pointer; the same pointer yields the same delegate, so a later call can remove the
        ' handler that an earlier one added.
        Return Resolve("System.Collections.Specialized.NotifyCollectionChangedEventHandler").ManageNetDelegates(Nothing, New IntPtr(ComDelegate), Nothing)
    End Function

    Private Sub Add(items As INetBox, value As String)
        ' Adding through the bridge with kind 1 raises CollectionChanged inside .NET code.
        Invoke(items.GetNetType(), items, "Add", 1, Box(value))
    End Sub

    <Fact>
    Public Sub HostHandlesAnEvent()
        Dim items = Collection()
        ' The event name is matched without regard to case.
        Dim changed = items.GetEventInfo("collectionchanged")
        items.AddRemoveHandler(changed, Handler(1), True)
        Add(items, "a")
        ' The host gets target 1, an empty name, and the sender and event args as its arguments.
        Assert.Equal({"1::System.Collections.ObjectModel.ObservableCollection`1[System.String],System.Collections.Specialized.NotifyCollectionChangedEventArgs"}, Host.Calls)
        Assert.Same(Handler(1).GetValueRaw(), Handler(1).GetValueRaw())
        items.AddRemoveHandler(changed, Handler(1), False)
        Add(items, "b")
        Assert.Single(Host.Calls)
    End Sub

    <Fact>
    Public Sub ManageNetDelegatesMovesTheHandler()
        Dim first = Collection()
        Dim changed = first.GetEventInfo("CollectionChanged")
        Dim held As INetBox = Nothing
        ' Attaches pointer 1 to first's event and keeps the holding box in held.
        first.ManageNetDelegates(held, New IntPtr(1), changed)
        Dim second = Collection()
        ' Calling again with the same held moves the handler: first no longer reaches the host,
        ' second does, and held now refers to second.
        second.ManageNetDelegates(held, New IntPtr(1), changed)
        Assert.Same(second.GetValueRaw(), held.GetValueRaw())
        Add(first, "a")
        Assert.Empty(Host.Calls)
        Add(second, "a")
        Assert.Single(Host.Calls)
        ' A zero pointer detaches the handler and returns Nothing.
        Assert.Null(second.ManageNetDelegates(held, IntPtr.Zero, changed))
        Add(second, "b")
        Assert.Single(Host.Calls)
    End Sub

    <Fact>
    Public Sub ReleasedHandlersLeaveTheHostUnreached()
        Dim items = Collection()
        items.AddRemoveHandler(items.GetEventInfo("CollectionChanged"), Handler(1), True)
        ' Releasing detaches the handler, so the first Add reaches no one; then two adds and one
        ' remove leave a handler that Cleanup(True) takes away, and no call reaches the host.
        items.ReleaseNetDelegates()
        Add(items, "a")
        items.AddRemoveHandler(items.GetEventInfo("CollectionChanged"), Handler(1), True)
        items.AddRemoveHandler(items.GetEventInfo("CollectionChanged"), Handler(1), True)
        items.AddRemoveHandler(items.GetEventInfo("CollectionChanged"), Handler(1), False)
        Assert.True(Factory.Cleanup(True))
        Add(items, "b")
        Assert.Empty(Host.Calls)
    End Sub

    <Fact>
    Public Sub ValidateDelegateComparesTheParameters()
        Dim handlertype = Resolve("System.EventHandler")
        Assert.True(handlertype.ValidateDelegate({Resolve("Object"), Resolve("System.EventArgs")}, Nothing))
        Assert.True(handlertype.ValidateDelegate(Nothing, {12, 9}))
        ' A different parameter count fails, and so does a String where the delegate expects
        ' Object.
        Assert.False(handlertype.ValidateDelegate({Resolve("Object")}, Nothing))
        Assert.False(handlertype.ValidateDelegate({Resolve("String"), Resolve("System.EventArgs")}, Nothing))
    End Sub

    <Fact>
    Public Sub EventsFromOtherThreadsWaitForFirePendingEvent()
        Dim doubler = DirectCast(Resolve("System.Func(Of Integer, Integer)").ManageNetDelegates(Nothing, New IntPtr(2), Nothing).GetValueRaw(), Func(Of Integer, Integer))
        Dim answer = -1
        ' Invoked from another thread, the delegate returns the default 0 at once and queues the
        ' host call.
        Dim other As New Threading.Thread(Sub() answer = doubler(5))
        other.Start()
        other.Join()
        Assert.Equal(0, answer)
        Assert.Empty(Host.Calls)
        ' FirePendingEvent runs one queued call, logged as 2::5, and returns False once the queue
        ' is empty.
        Assert.True(Factory.FirePendingEvent())
        Assert.Equal("2::5", Host.Calls(0))
        Assert.False(Factory.FirePendingEvent())
        other = New Threading.Thread(Sub() doubler(6))
        other.Start()
        other.Join()
        ' Cleanup(False) drops the queued call for 6, so nothing remains to fire.
        Assert.True(Factory.Cleanup(False))
        Assert.False(Factory.FirePendingEvent())
    End Sub

End Class
