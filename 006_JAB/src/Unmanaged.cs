using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

[assembly: InternalsVisibleTo("RalsaVia.JAB.Tests")]

internal unsafe partial class Unmanaged
{
    [MethodImplAttribute(MethodImplOptions.Unmanaged), SuppressUnmanagedCodeSecurityAttribute, DllImport("kernel32.dll", SetLastError=true, CallingConvention=CallingConvention.StdCall)]
    public static extern unsafe System.Int32 FreeLibrary(HINSTANCE__* hLibModule);

    public static unsafe void* NewArray(System.UInt32 size)
    {
        return Marshal.AllocHGlobal((System.IntPtr)(System.Int64)size).ToPointer();
    }

    internal unsafe static AccessibleContextInfo** Resize(AccessibleContextInfo** old, System.Int32 Size)
    {
        System.Int32 byteCount;
        // Int32.MaxValue / sizeof(void*) is the largest count whose byte size still fits in an Int32;
        // larger or negative counts request -1 bytes instead.
        if ((System.UInt32)Size <= (System.UInt32)(System.Int32.MaxValue / sizeof(void*)))
        {
            byteCount = Size * sizeof(void*);
        }
        else
        {
            byteCount = -1;
        }
        AccessibleContextInfo** resized = ((AccessibleContextInfo**) NewArray((System.UInt32) byteCount));
        // Copies only Size - 1 pointers from the old array, leaving the last slot for the caller
        // to fill; with Size 0 or 1 nothing is copied.
        System.Int32 copyCount = Size - 1;
        for (System.Int32 i = 0; i < copyCount; i++)
        {
            resized[i] = old[i];
        }
        return resized;
    }

    internal unsafe static void UnLoad()
    {
        try
        {
            // Frees the library only while a handle is held, and clears it afterwards so a second
            // call does nothing.
            if (hJAB != null)
            {
                FreeLibrary(hJAB);
            }
            hJAB = null;
        }
        catch (System.Exception)
        {}
        return;
    }

    internal unsafe static void ManageAccessibleContextInfo(System.Int32 Type, AccessibleContextInfo** aci, System.Int32 Length)
    {
        // Type 0 means a mouse click and Type 1 a mouse move; any other value is ignored, and no
        // Info is built when nobody is listening.
        if (Type == 0)
        {
            if (RalsaVia.JAB.Managed.Instance.MouseClickHandlers != null)
            {
                RalsaVia.JAB.Managed.Instance.MouseClickHandlers(new RalsaVia.JAB.Info(aci, Length));
            }
        }
        else if (Type == 1)
        {
            if (RalsaVia.JAB.Managed.Instance.MouseMoveHandlers != null)
            {
                RalsaVia.JAB.Managed.Instance.MouseMoveHandlers(new RalsaVia.JAB.Info(aci, Length));
            }
        }
        return;
    }
}
