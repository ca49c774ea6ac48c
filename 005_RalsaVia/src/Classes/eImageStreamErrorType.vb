' Lists the kinds of error an image stream can report.
Namespace Classes
Public Enum eImageStreamErrorType
    None
    File
    Encoding
    Decoding
End Enum
End Namespace
