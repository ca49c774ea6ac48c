' Lists the frame kinds an image stream tells apart, plus None.
Namespace Classes
Public Enum eImageStreamFrameType
    None
    IFrame
    PFrame
End Enum
End Namespace
