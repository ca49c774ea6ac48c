''' <summary>
''' Sequential layout keeps Size, Type and Return in their declared order when the structure is
''' marshaled to unmanaged code.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> Public Structure _Packet
    Public Size As Integer
    Public Type As Integer
    Public [Return] As Boolean
End Structure

Namespace Citrix.IcaDataTypes

    ''' <summary>
    ''' Numbers the ICA module kinds consecutively, from zero to nine.
    ''' </summary>
    Public Enum ModuleType As Integer
        UserInterface = 0
        UserInterfaceExt = 1
        WinstationDriver = 2
        VirtualDriver = 3
        ProtocolDriver = 4
        TransportDriver = 5
        NameResolver = 6
        NameEnumerator = 7
        Scripting = 8
        SubDriver = 9
    End Enum
End Namespace
