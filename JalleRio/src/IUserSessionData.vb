''' <summary>
''' A key-value session store, as SessionManager and UserSessionData use it.
''' </summary>
Public Interface IUserSessionData
    Function Read(ByVal pKey As String) As Object
    Sub Write(ByVal pKey As String, ByVal pData As Object)
    Sub Delete(ByVal pKey As String)
    Function Exists(ByVal pKey As String) As Boolean
    Function Read(Of T)(ByVal pKey As String, ByVal pDefault As T) As T
End Interface
