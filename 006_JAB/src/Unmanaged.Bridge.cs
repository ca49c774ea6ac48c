using System;
using System.Runtime.InteropServices;
using System.Security;

/// <summary>
/// The Java Access Bridge's AccessibleContextInfo (AccessBridgePackages.h): wchar_t strings of
/// MAX_STRING_SIZE (1024) and SHORT_STRING_SIZE (256), six jint and five BOOL.
/// </summary>
[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
internal unsafe struct AccessibleContextInfo
{
    internal const System.Int32 MAX_STRING_SIZE = 1024;
    internal const System.Int32 SHORT_STRING_SIZE = 256;

    public fixed char name[MAX_STRING_SIZE];
    public fixed char description[MAX_STRING_SIZE];
    public fixed char role[SHORT_STRING_SIZE];
    public fixed char role_en_US[SHORT_STRING_SIZE];
    public fixed char states[SHORT_STRING_SIZE];
    public fixed char states_en_US[SHORT_STRING_SIZE];
    public System.Int32 indexInParent;
    public System.Int32 childrenCount;
    public System.Int32 x;
    public System.Int32 y;
    public System.Int32 width;
    public System.Int32 height;
    public System.Int32 accessibleComponent;
    public System.Int32 accessibleAction;
    public System.Int32 accessibleSelection;
    public System.Int32 accessibleText;
    public System.Int32 accessibleInterfaces;
}

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HINSTANCE__
{
    public System.Int32 unused;
}

/// <summary>
/// The bridge's entry points (WindowsAccessBridge.dll: cdecl; vmID is a Windows long, Java objects
/// are the legacy jobject handles).
/// </summary>
internal unsafe partial class Unmanaged
{
    internal const string BridgeDll = "WindowsAccessBridge";

    internal static HINSTANCE__* hJAB;

    [SuppressUnmanagedCodeSecurityAttribute, DllImport("kernel32.dll", SetLastError=true, CharSet=CharSet.Unicode)]
    public static extern unsafe HINSTANCE__* LoadLibraryW(string lpLibFileName);

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    internal delegate void dMouseFP(System.Int32 vmID, System.IntPtr e, System.IntPtr source);

    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern void Windows_run();
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern System.Int32 isJavaWindow(System.IntPtr hwnd);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern System.Int32 getAccessibleContextFromHWND(System.IntPtr hwnd, out System.Int32 vmID, out System.IntPtr ac);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern System.Int32 getAccessibleContextInfo(System.Int32 vmID, System.IntPtr ac, AccessibleContextInfo* info);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern System.IntPtr getAccessibleParentFromContext(System.Int32 vmID, System.IntPtr ac);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern System.IntPtr getAccessibleChildFromContext(System.Int32 vmID, System.IntPtr ac, System.Int32 i);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern void releaseJavaObject(System.Int32 vmID, System.IntPtr o);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern void setMouseClickedFP(dMouseFP fp);
    [DllImport(BridgeDll, CallingConvention=CallingConvention.Cdecl)]
    internal static extern void setMouseEnteredFP(dMouseFP fp);
}

/// <summary>
/// The native side: loads the bridge, turns its mouse events into context arrays and hands them to
/// the managed callback.
/// </summary>
internal static unsafe class Common
{
    internal static System.Int32 RecordTree;
    internal static nint ManagedCallback;
    internal static System.UInt32 DelayTime;
    internal static bool Running;

    static System.Int32 LastMove;
    static bool Moved;
    static readonly Unmanaged.dMouseFP Clicked = (vmID, e, source) => Send(0, vmID, e, source);
    static readonly Unmanaged.dMouseFP Entered = (vmID, e, source) => Send(1, vmID, e, source);

    /// <summary>
    /// Loads the bridge once and registers for its click and mouse-entered events; without the
    /// bridge nothing is Java.
    /// </summary>
    internal static void Load()
    {
        if (Running)
        {
            return;
        }
        try
        {
            Unmanaged.hJAB = Unmanaged.LoadLibraryW(Unmanaged.BridgeDll + ".dll");
        }
        catch (System.Exception)
        {}
        try
        {
            Unmanaged.Windows_run();
            Unmanaged.setMouseClickedFP(Clicked);
            Unmanaged.setMouseEnteredFP(Entered);
            Running = true;
        }
        catch (System.Exception)
        {}
    }

    internal static void UnLoad()
    {
        if (Running)
        {
            Running = false;
            try
            {
                Unmanaged.setMouseClickedFP(null);
                Unmanaged.setMouseEnteredFP(null);
            }
            catch (System.Exception)
            {}
        }
        Unmanaged.UnLoad();
    }

    /// <summary>
    /// Reads the event's source and its ancestors into an array, innermost first, and dispatches it.
    /// </summary>
    static void Send(System.Int32 Type, System.Int32 vmID, System.IntPtr e, System.IntPtr source)
    {
        AccessibleContextInfo** aci = null;
        System.Int32 Length = 0;
        System.IntPtr ac = source;
        while (ac != System.IntPtr.Zero)
        {
            AccessibleContextInfo* p = (AccessibleContextInfo*)Unmanaged.NewArray((System.UInt32)sizeof(AccessibleContextInfo));
            System.IntPtr parent = System.IntPtr.Zero;
            if (Unmanaged.getAccessibleContextInfo(vmID, ac, p) != 0)
            {
                AccessibleContextInfo** old = aci;
                aci = Unmanaged.Resize(old, ++Length);
                aci[Length - 1] = p;
                Marshal.FreeHGlobal((System.IntPtr)old);
                parent = Unmanaged.getAccessibleParentFromContext(vmID, ac);
            }
            else
            {
                Marshal.FreeHGlobal((System.IntPtr)p);
            }
            if (ac != source)
            {
                Unmanaged.releaseJavaObject(vmID, ac);
            }
            ac = parent;
        }
        Unmanaged.releaseJavaObject(vmID, e);
        Unmanaged.releaseJavaObject(vmID, source);
        if (Length > 0)
        {
            Dispatch(Type, aci, Length);
        }
        for (System.Int32 i = 0; i < Length; i++)
        {
            Marshal.FreeHGlobal((System.IntPtr)aci[i]);
        }
        Marshal.FreeHGlobal((System.IntPtr)aci);
    }

    /// <summary>
    /// Calls the managed callback unless unhooked. A move within DelayTime ms of the last one passed
    /// on is dropped, and without RecordTree only the innermost context is handed on.
    /// </summary>
    internal static void Dispatch(System.Int32 Type, AccessibleContextInfo** aci, System.Int32 Length)
    {
        if (ManagedCallback == 0)
        {
            return;
        }
        if (Type == 1)
        {
            System.Int32 now = System.Environment.TickCount;
            if (Moved && (System.UInt32)(now - LastMove) < DelayTime)
            {
                return;
            }
            LastMove = now;
            Moved = true;
        }
        if (RecordTree == 0 && Length > 1)
        {
            Length = 1;
        }
        ((delegate* unmanaged[Stdcall]<System.Int32, AccessibleContextInfo**, System.Int32, void>)ManagedCallback)(Type, aci, Length);
    }
}
