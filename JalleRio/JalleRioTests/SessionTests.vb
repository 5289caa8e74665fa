Imports System.Threading
Imports JalleRio
Imports Xunit

Public Class SessionTests

  ''' <summary>
  ''' Member names form the storage keys, "SessionManager." plus the name, as the raw read shows.
  ''' </summary>
  Public Enum eBucket
    Cart
    User
  End Enum

  <Fact>
  Sub SessionManager_ConvertsStoredValuesOrGivesDefault()
    Dim lManager As New SessionManager(Of eBucket)(New SimpleUserSessionData())
    lManager.WriteSession(eBucket.Cart, "5")
    ' The sub-key "42" keeps a separate value beside the plain Cart value.
    lManager.WriteSession(eBucket.Cart, "42", "0.5")
    lManager.WriteSession(eBucket.User, "abc")
    Assert.Equal("5", lManager.SessionData.Read("SessionManager.Cart"))
    ' The stored text "5" is converted to the default's type. "abc" can't become an Integer, so
    ' the -1 default comes back.
    Assert.Equal(5, lManager.ReadSession(eBucket.Cart, 0))
    Assert.Equal(5, lManager.ReadSession(Of Integer?)(eBucket.Cart, Nothing))
    Assert.Equal(0.5, lManager.ReadSession(eBucket.Cart, "42", 0.0))
    Assert.Equal(-1, lManager.ReadSession(eBucket.User, -1))
    ' Clearing Cart removes only the plain value; the "42" sub-key value can still be read
    ' afterwards.
    lManager.ClearSession(eBucket.Cart)
    Assert.Equal(7, lManager.ReadSession(eBucket.Cart, 7))
    Assert.Equal(0.5, lManager.ReadSession(eBucket.Cart, "42", 0.0))
  End Sub

  <Fact>
  Sub SimpleStore_ReadsTypedWithDefaultAndTreatsNothingAsAbsent()
    Dim lStore As New SimpleUserSessionData()
    lStore.Write("n", 3)
    lStore.Write("none", Nothing)
    Assert.Equal(3, lStore.Read("n", 0))
    ' 3 was stored as an Integer, so asking with a String default returns the default.
    Assert.Equal("d", lStore.Read("n", "d"))
    Assert.True(lStore.Exists("n"))
    ' In this store, writing Nothing counts as absent.
    Assert.False(lStore.Exists("none"))
    lStore.Delete("n")
    Assert.Null(lStore.Read("n"))
  End Sub

  <Fact>
  Sub MultiUserStore_KeepsOneStorePerSessionAndFollowsToAnotherThread()
    Dim lStore As New MultiUserSessionData()
    lStore.AddSession("a")
    lStore.AddSession("b")
    ' Adding an existing session or switching to an unknown one throws.
    Assert.Throws(Of Exception)(Sub() lStore.AddSession("a"))
    Assert.Throws(Of Exception)(Sub() lStore.SetCurrentSession("zz"))
    lStore.SetCurrentSession("a")
    lStore.Write("k", 1)
    lStore.SetCurrentSession("b")
    ' Each session has its own values, and in this store a Nothing value still counts as existing.
    Assert.False(lStore.Exists("k"))
    lStore.Write("k", Nothing)
    Assert.True(lStore.Exists("k"))

    lStore.SetCurrentSession("a")
    UserSessionData.SaveToContext(lStore)
    Dim lRead As Object = Nothing
    ' lSecond starts out non-null, so the Null check proves the worker's second load returned
    ' Nothing: a load takes the store out of the context.
    Dim lSecond As IUserSessionData = lStore
    ' Failures on the worker are captured and asserted here, because an exception on another
    ' thread would not fail the test by itself.
    Dim lError As Exception = Nothing
    Dim lThread As New Thread(Sub()
                                Try
                                  lRead = UserSessionData.LoadFromContext().Read("k")
                                  lSecond = UserSessionData.LoadFromContext()
                                Catch ex As Exception
                                  lError = ex
                                End Try
                              End Sub)
    lThread.Start()
    lThread.Join()
    ' Loading on the main thread takes the store out of its context too, so it does not linger for
    ' later tests.
    UserSessionData.LoadFromContext()
    Assert.Null(lError)
    Assert.Equal(1, lRead)
    Assert.Null(lSecond)
  End Sub

End Class
