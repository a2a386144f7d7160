' Named codes for the target client kind and the request and response topic.
Namespace AfW21
Friend Enum TargetClientEnum
    WebLink = 0
    WebAccess = 1
End Enum
Friend Enum TopicsEnum
    Undefined = 0
    Configuration = 1
    ObnevioSearch = 2
End Enum
End Namespace
