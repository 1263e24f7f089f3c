''' <summary>
''' Sends script debug output to the host's immediate window.
''' </summary>
Public Class _Debug

  Friend Sub New(callbackimpl As ComCallbackImpl)
    callbackimpl_ = callbackimpl
  End Sub

  Public Sub Clear()
    callbackimpl_.DebugClear()
  End Sub

  ''' <summary>
  ''' Print always ends the line. Write does not.
  ''' </summary>
  Public Sub Print(message As String)
    callbackimpl_.DebugPrint(message)
    callbackimpl_.DebugPrintLine()
  End Sub

  Public Sub Print(format As String, ByVal ParamArray args As Object())
    ' A malformed format string makes String.Format throw before anything is printed.
    callbackimpl_.DebugPrint(String.Format(format, args))
    callbackimpl_.DebugPrintLine()
  End Sub

  ' Writes the specified object's name to the Immediate pane in the trace. 
  Public Sub Write(obj As Object)
    ' Nothing prints no text, but WriteLine still ends the line.
    If obj IsNot Nothing Then
      callbackimpl_.DebugPrint(obj.ToString())
    End If
  End Sub

  Public Sub WriteIf(condition As Boolean, obj As Object)
    If condition Then Write(obj)
  End Sub

  ' Writes the name of the specified object's and a line terminator to the Immediate pane in the trace.
  Public Sub WriteLine(obj As Object)
    Write(obj)
    callbackimpl_.DebugPrintLine()
  End Sub

  Public Sub WriteLineIf(condition As Boolean, obj As Object)
    If condition Then WriteLine(obj)
  End Sub

  Private callbackimpl_ As ComCallbackImpl

End Class
