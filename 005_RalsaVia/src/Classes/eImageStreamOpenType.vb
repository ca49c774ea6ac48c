' Lists the two modes, encoding or decoding, for opening an image stream.
Namespace Classes
Public Enum eImageStreamOpenType
    Encoding
    Decoding
End Enum
End Namespace
