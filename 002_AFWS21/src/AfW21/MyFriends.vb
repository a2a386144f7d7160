' Shared error message text for operations attempted while a connection or object is in the wrong
' open or closed state, visible only inside this assembly through Friend.
Imports Microsoft.VisualBasic

Namespace AfW21
Module MyFriends
  ' ---------------------------------------------------------------------------
	' Common Error Message definitions 
	' ---------------------------------------------------------------------------
	Friend Const ERM_CXN_CLOSED = "The operation is not allowed when the connection is closed."
	Friend Const ERM_CXN_OPEN = "The operation is not allowed when the connection is open."
	Friend Const ERM_OBJ_CLOSED = "The operation is not allowed when the object is closed."
	Friend Const ERM_OBJ_OPEN = "The operation is not allowed when the object is open."
  
End Module
End Namespace
