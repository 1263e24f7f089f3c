''' <summary>
''' A host object seen as a .NET interface (ModuleCast): each call goes to the host's procedure
''' punk_ with the method's name and arguments, the answer converted to the return type.
''' </summary>
Friend Class _ModuleProxy : Inherits DispatchProxy

    Friend factoryimpl_ As NetFactoryImpl
    Friend punk_ As IntPtr

    Protected Overrides Function Invoke(targetMethod As MethodInfo, args() As Object) As Object
        Return factoryimpl_.InvokeHost(punk_, targetMethod.Name, targetMethod.ReturnType, args)
    End Function

End Class
