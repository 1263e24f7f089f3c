''' <summary>
''' Checks that the constructor's argument comes back as init data, that a delegate built through
''' ManageNetDelegates reaches the host only while a callback is attached, and that Cleanup reports
''' whether anything was released.
''' </summary>
Public Class StartTests : Inherits BridgeTest

    Public Sub New()
        MyBase.New("init")
    End Sub

    <Fact>
    Public Sub StartGivesInitDataAndDetachingLeavesTheHostUnreached()
        Assert.Equal("init", CStr(Factory.GetInitData()))
        Dim func = Resolve("System.Func(Of Integer, Integer)").ManageNetDelegates(Nothing, New IntPtr(2), Nothing)
        Dim doubler = DirectCast(func.GetValueRaw(), Func(Of Integer, Integer))
        Assert.Equal(8, doubler(4))
        Factory.AttachCallback(Nothing)
        ' Once the callback is detached, the same delegate yields 0 without reaching the host, so
        ' only the earlier call is recorded.
        Assert.Equal(0, doubler(4))
        Assert.Single(Host.Calls)
    End Sub

    <Fact>
    Public Sub CleanupTellsWhetherAnythingWasReleased()
        Assert.False(Factory.Cleanup(False))
        Resolve("System.Func(Of Integer, Integer)").ManageNetDelegates(Nothing, New IntPtr(2), Nothing)
        Assert.True(Factory.Cleanup(True))
        Assert.False(Factory.Cleanup(False))
    End Sub

End Class
