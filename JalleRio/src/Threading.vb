Public Class Threading

  ''' <summary>
  ''' Runs pAction once, on a pool thread, after pDelay.
  ''' </summary>
  Public Shared Sub DelayDo(pAction As Action, pDelay As TimeSpan)
    System.Threading.Tasks.Task.Delay(pDelay).ContinueWith(Sub(t) pAction())
  End Sub

End Class
