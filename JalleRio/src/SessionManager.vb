' Keeps per-user values under string keys and lets a store travel with the logical call context.
' The abstract base adds typed reads and the shared SaveToContext/LoadFromContext pair. That pair
' calls each store's hooks around placing the store in the context or taking it out.
' SimpleUserSessionData holds one dictionary. MultiUserSessionData holds many and picks one by a
' session id kept in a per-thread named slot. SessionManager wraps any store and turns enum
' values, optionally with an index, into the keys it reads, writes and clears.
Imports System.Threading

<Serializable()> _
Public MustInherit Class UserSessionData : Implements IUserSessionData

    ''' <summary>
    ''' Context slot name under which SaveToContext stores the whole session object and from which
    ''' LoadFromContext retrieves it.
    ''' </summary>
    Private Const PERSIST_SLOT_NAME As String = "UserSessionData.SessionData"

    Public MustOverride Function Read(ByVal pKey As String) As Object _
        Implements IUserSessionData.Read

    Public MustOverride Sub Write(ByVal pKey As String, ByVal pData As Object) _
        Implements IUserSessionData.Write

    Public MustOverride Sub Delete(ByVal pKey As String) _
        Implements IUserSessionData.Delete

    Protected MustOverride Sub SaveToContextHelper()

    Protected MustOverride Sub LoadFromContextHelper()

    ''' <summary>
    ''' Existence is inferred from Read, so a key whose stored value is Nothing counts as absent
    ''' here.
    ''' </summary>
    Public Overridable Function Exists(ByVal pKey As String) As Boolean _
        Implements IUserSessionData.Exists

        Return (Read(pKey) IsNot Nothing)
    End Function

    Public Overridable Function Read(Of T)(ByVal pKey As String, ByVal pDefault As T) As T _
        Implements IUserSessionData.Read

        ' Missing keys and stored Nothing both yield pDefault. A value of another type makes
        ' DirectCast throw, and that is also mapped to pDefault, so callers cannot tell these
        ' cases apart.
        Dim data As Object = Read(pKey)
        Try
            If data Is Nothing Then Return pDefault
            Return DirectCast(data, T)
        Catch e As Exception
            'If the value cannot be cast to specified type, return pDefault
            Return pDefault
        End Try
    End Function

    ''' <summary>
    ''' The store's save hook runs before the store is published, so any extra state the hook puts
    ''' in the context travels with it. Stores not derived from this class are published without a
    ''' hook.
    ''' </summary>
    Public Shared Sub SaveToContext(ByVal pSessionData As IUserSessionData)

        If TypeOf pSessionData Is UserSessionData Then CType(pSessionData, UserSessionData).SaveToContextHelper()

        System.Runtime.Remoting.Messaging.CallContext.LogicalSetData(PERSIST_SLOT_NAME, pSessionData)

    End Sub

    Public Shared Function LoadFromContext() As IUserSessionData

        ' If nothing was saved, the slot holds Nothing and the method returns Nothing without
        ' calling any hook.
        Dim retVal As IUserSessionData = CType(System.Runtime.Remoting.Messaging.CallContext.LogicalGetData(PERSIST_SLOT_NAME), IUserSessionData)

        ' The slot is freed before the hook runs, so a second call in the same context returns
        ' Nothing.
        System.Runtime.Remoting.Messaging.CallContext.FreeNamedDataSlot(PERSIST_SLOT_NAME)

        If TypeOf retVal Is UserSessionData Then CType(retVal, UserSessionData).LoadFromContextHelper()

        Return retVal

    End Function

End Class

<Serializable()> _
Public Class SimpleUserSessionData : Inherits UserSessionData

    ''' <summary>
    ''' Single key-value map: writing an existing key overwrites it, and missing keys read as
    ''' Nothing.
    ''' </summary>
    Private _data As Dictionary(Of String, Object)

    Public Sub New()
        _data = New Dictionary(Of String, Object)
    End Sub

    Public Overrides Sub Delete(ByVal pKey As String)
        If _data.ContainsKey(pKey) Then _data.Remove(pKey)
    End Sub

    Public Overrides Function Read(ByVal pKey As String) As Object
        If _data.ContainsKey(pKey) Then
            Return _data(pKey)
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub Write(ByVal pKey As String, ByVal pData As Object)
        _data(pKey) = pData
    End Sub

    ''' <summary>
    ''' The dictionary carries all of this store's state, so both hooks do nothing.
    ''' </summary>
    Protected Overrides Sub SaveToContextHelper()
        'Nothing special
    End Sub

    Protected Overrides Sub LoadFromContextHelper()
        'Nothing special
    End Sub

End Class


<Serializable()> _
Public Class MultiUserSessionData : Inherits UserSessionData

    ''' <summary>
    ''' Names the per-thread slot holding the current session id; the same name is used as the
    ''' call-context slot when the id travels with the store.
    ''' </summary>
    Private Const MULTIUSERSESSION_SESSIONID_SLOT_NAME As String = "MultiUserSessionData.SessionId"

    ''' <summary>
    ''' Guards _sessions; every access to the outer dictionary happens inside this lock.
    ''' </summary>
    Private _lockTarget As New Object()

    ''' <summary>
    ''' Maps each session id to that session's own key-value map.
    ''' </summary>
    Private _sessions As New Dictionary(Of String, Dictionary(Of String, Object))

    ''' <summary>
    ''' A duplicate id throws rather than resetting the existing session's data.
    ''' </summary>
    Public Sub AddSession(ByVal pSessionId As String)
        SyncLock (_lockTarget)
            If Not _sessions.ContainsKey(pSessionId) Then
                _sessions.Add(pSessionId, New Dictionary(Of String, Object))
            Else
                Throw New Exception("Session already exists")
            End If
        End SyncLock
    End Sub

    Public Sub RemoveSession(ByVal pSessionId As String)
        SyncLock (_lockTarget)
            If _sessions.ContainsKey(pSessionId) Then
                _sessions.Remove(pSessionId)
            Else
                Throw New Exception("Session does not exist")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The id is stored per thread, so each thread must select its session before reading or
    ''' writing. The shared _sessions map is not changed.
    ''' </summary>
    Public Sub SetCurrentSession(ByVal pSessionId As String)

        SyncLock (_lockTarget)
            ' Nothing stores an empty id rather than clearing the slot. GetSessionId then returns
            ' it instead of throwing, and lookups need a session added under that id.
            If pSessionId Is Nothing Then
                Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot(MULTIUSERSESSION_SESSIONID_SLOT_NAME)
                Thread.SetData(slot, "")
            Else
                If _sessions.ContainsKey(pSessionId) Then
                    Dim slot As LocalDataStoreSlot = Thread.GetNamedDataSlot(MULTIUSERSESSION_SESSIONID_SLOT_NAME)
                    Thread.SetData(slot, pSessionId)
                Else
                    Throw New Exception("Session does not exist")
                End If
            End If
        End SyncLock

    End Sub

    Public Overrides Sub Delete(ByVal pKey As String)
        Dim curSession As Dictionary(Of String, Object) = GetSession()
        If curSession.ContainsKey(pKey) Then curSession.Remove(pKey)
    End Sub

    ''' <summary>
    ''' Unlike the base version, a key written with Nothing still counts as existing.
    ''' </summary>
    Public Overrides Function Exists(ByVal pKey As String) As Boolean
        Return GetSession.ContainsKey(pKey)
    End Function

    Public Overrides Function Read(ByVal pKey As String) As Object
        Dim data As Object = Nothing
        ' TryGetValue leaves data as Nothing when the key is absent.
        GetSession().TryGetValue(pKey, data)
        Return data
    End Function

    Public Overrides Sub Write(ByVal pKey As String, ByVal pData As Object)
        GetSession()(pKey) = pData
    End Sub

    Private Function GetSession() As Dictionary(Of String, Object)
        SyncLock (_lockTarget)
            ' Throws KeyNotFoundException if the current id names a session that was removed or
            ' never added.
            Return _sessions(GetSessionId)
        End SyncLock
    End Function

    Private Function GetSessionId() As String
        Dim id As Object
        Dim slot As LocalDataStoreSlot

        slot = Thread.GetNamedDataSlot(MULTIUSERSESSION_SESSIONID_SLOT_NAME)
        id = Thread.GetData(slot)
        ' Raised when this thread never called SetCurrentSession, because a thread's named slot
        ' starts out empty.
        If id Is Nothing Then Throw New Exception("Session not set")

        Return CType(id, String)
    End Function

    Protected Overrides Sub SaveToContextHelper()
        ' Copies the thread's session id into the call context so LoadFromContextHelper can
        ' reselect it on the receiving side. Throws if no session is current.
        System.Runtime.Remoting.Messaging.CallContext.LogicalSetData(MULTIUSERSESSION_SESSIONID_SLOT_NAME, GetSessionId)
    End Sub

    Protected Overrides Sub LoadFromContextHelper()
        Dim sessionId As String = CType(System.Runtime.Remoting.Messaging.CallContext.LogicalGetData(MULTIUSERSESSION_SESSIONID_SLOT_NAME), String)
        ' Reselecting throws if the session was removed after it was saved.
        If sessionId IsNot Nothing Then SetCurrentSession(sessionId)
        System.Runtime.Remoting.Messaging.CallContext.FreeNamedDataSlot(MULTIUSERSESSION_SESSIONID_SLOT_NAME)
    End Sub

End Class


''' <summary>
''' Adds typed, enum-named buckets on top of any IUserSessionData. The store is exposed through
''' SessionData, so its own current-session rules still apply.
''' </summary>
Public Class SessionManager(Of TBucketEnum As {Structure})
	Private _sessionData As IUserSessionData
	Public ReadOnly Property SessionData As IUserSessionData
		Get
			Return _sessionData
		End Get
	End Property
	Public Sub New(ByVal pSessionData As IUserSessionData)
		_sessionData = pSessionData
	End Sub
	Private Sub WriteSessionBase(ByVal pKey As String, ByVal pData As Object)
		_sessionData.Write(pKey, pData)
	End Sub
	''' <summary>
	''' Converts through Utilities.ChangeType rather than a plain cast. Any exception is logged with
	''' the key and pDefault is returned, and a stored Nothing returns pDefault without conversion.
	''' </summary>
	Private Function ReadSessionBase(Of TPayload)(ByVal pKey As String, ByVal pDefault As TPayload) As TPayload
		Dim val As Object

		val = _sessionData.Read(pKey)
		If val Is Nothing Then
			Return pDefault
		End If

		Try
			Return CType(Utilities.ChangeType(val, GetType(TPayload)), TPayload)
		Catch x As Exception
			Logging.LogWarning(String.Format("ReadSessionBase: Unable to cast value in '{0}'", pKey), Nothing)
			Return pDefault
		End Try

	End Function
	Private Sub ClearSessionBase(ByVal pKey As String)
		_sessionData.Delete(pKey)
	End Sub

	Public Function ReadSession(Of T)(ByVal pKey As TBucketEnum, ByVal pDefault As T) As T
		Return ReadSessionBase(Of T)(GetBucketKey(pKey), pDefault)
	End Function
	Public Sub WriteSession(ByVal pKey As TBucketEnum, ByVal pData As Object)
		WriteSessionBase(GetBucketKey(pKey), pData)
	End Sub
	Public Sub ClearSession(ByVal pKey As TBucketEnum)
		ClearSessionBase(GetBucketKey(pKey))
	End Sub

	''' <summary>
	''' The indexed variants keep several values in one bucket, one per index string.
	''' </summary>
	Public Function ReadSession(Of T)(ByVal pKey As TBucketEnum, ByVal pIndex As String, ByVal pDefault As T) As T
		Return ReadSessionBase(Of T)(GetBucketKey(pKey, pIndex), pDefault)
	End Function
	Public Sub WriteSession(ByVal pKey As TBucketEnum, ByVal pIndex As String, ByVal pData As Object)
		WriteSessionBase(GetBucketKey(pKey, pIndex), pData)
	End Sub
	Public Sub ClearSession(ByVal pKey As TBucketEnum, ByVal pIndex As String)
		ClearSessionBase(GetBucketKey(pKey, pIndex))
	End Sub

	''' <summary>
	''' The value is formatted with its ToString, so a bucket value whose text is Cart gives
	''' "SessionManager.Cart".
	''' </summary>
	Protected Function GetBucketKey(ByVal pKey As TBucketEnum) As String
		Return String.Format("SessionManager.{0}", pKey)
	End Function

	''' <summary>
	''' For bucket Cart and index "42" the key is "SessionManager.Cart.42", which is distinct from
	''' the unindexed key of the same bucket.
	''' </summary>
	Protected Function GetBucketKey(ByVal pKey As TBucketEnum, ByVal pIndex As String) As String
		Return String.Format("SessionManager.{0}.{1}", pKey, pIndex)
	End Function

End Class
