''' <summary>
''' The start: the host creates its factory here, with its callback and init data.
''' </summary>
<Guid("5C0F3A21-6E4D-1110-9B52-3D1E7F20A0C1")>
Public Class NetUtil
    Inherits NetDef

    Private factory_ As INetFactory

    Public Sub New()
    End Sub

    Public Function CreateFactory(Callback As ICOMCallback, Optional InitData As Object = Nothing) As INetFactory
        Dim factory = NetFactory.Wrap(New NetFactoryImpl(Me, InitData))
        DirectCast(factory, NetFactory).AttachCallback(Callback)
        factory_ = factory
        Return factory
    End Function

    ''' <summary>
    ''' Called when the factory detaches its callback; the factory is forgotten.
    ''' </summary>
    Friend Sub DetachFactory()
        factory_ = Nothing
    End Sub

End Class
