''' <summary>
''' Hands out eight distinct proxy types by index, with GetNextProxyType advancing the caller's
''' counter on each call; indexes past the last proxy give Object.
''' </summary>
Friend Class _TypeProxy

  Friend Shared Function GetNextProxyType(ByRef proxyindex As Integer) As Type
    Dim t As Type
    t = GetProxyType(proxyindex)
    proxyindex += 1
    Return t
  End Function

  Friend Shared Function GetProxyType(ByRef proxyindex As Integer) As Type
    ' Unlike GetNextProxyType, this only reads the index, so repeated calls with one index return
    ' the same type.
    If proxyindex >= proxytypes_.Length Then
      Return GetType(Object)
    Else
      Return proxytypes_(proxyindex)
    End If
  End Function

  ''' <summary>
  ''' The order fixes which proxy each index yields; the subclasses declare no members, so they
  ''' differ only as types.
  ''' </summary>
  Private Shared proxytypes_() As Type = {GetType(_TypeProxy0), GetType(_TypeProxy1), GetType(_TypeProxy2), GetType(_TypeProxy3), GetType(_TypeProxy4), GetType(_TypeProxy5), GetType(_TypeProxy6), GetType(_TypeProxy7)}

End Class

Friend Class _TypeProxy0 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy1 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy2 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy3 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy4 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy5 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy6 : Inherits _TypeProxy
End Class

Friend Class _TypeProxy7 : Inherits _TypeProxy
End Class
