// Stand-in for Interop.SAPFEWSELib, the interop assembly of SAP GUI Scripting (SAP GUI for
// Windows, a host program that is not available here). It holds only the interfaces and members
// that 005's Monitor calls; nothing implements them, as in the real interop assembly, whose
// objects come from a running SAP GUI (GetObject("SAPGUI")). Without SAP GUI no session exists.
using System.Collections;

namespace Interop.SAPFEWSELib
{
    public interface GuiApplication
    {
        GuiComponentCollection Connections { get; }
    }

    public interface GuiConnection
    {
        GuiComponentCollection Sessions { get; }
    }

    public interface GuiSession
    {
        /// <summary>The ids of the components at the screen point, innermost first.</summary>
        GuiCollection FindByPosition(int X, int Y, object Raise);
        GuiComponent FindById(string Id);
    }

    public interface GuiComponentCollection : IEnumerable
    {
        int Count { get; }
    }

    public interface GuiCollection : IEnumerable
    {
        int Count { get; }
        object ElementAt(int Index);
    }

    public interface GuiComponent
    {
        string Id { get; }
        string Name { get; }
    }

    public interface GuiVComponent : GuiComponent
    {
        string Text { get; }
        string Tooltip { get; }
        int ScreenLeft { get; }
        int ScreenTop { get; }
        int Width { get; }
        int Height { get; }
    }
}
