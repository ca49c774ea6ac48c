' Lists the states an image stream can be in, including an error state.
Namespace Classes
Public Enum eImageStreamStatus
    None
    OpenForEncoding
    OpenForDecoding
    [Error]
End Enum
End Namespace
