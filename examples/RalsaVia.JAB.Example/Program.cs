using System;
using System.Threading;
using RalsaVia.JAB;

namespace RalsaVia.JAB.Example
{
    // Starts the Java accessibility feed, listens for Java mouse moves and clicks for a second,
    // asks whether a window is Java and for a recorded control's bounds, then unhooks.
    static class Program
    {
        static void Main(string[] args)
        {
            var jab = new Managed();
            jab.RecordTree = true;
            jab.SetDelay(100);
            jab.AddHandler(Managed.eHandlerType.MouseMoved, i => Console.WriteLine("Java mouse over: " + i.name + " (" + i.role + ")"));
            jab.AddHandler(Managed.eHandlerType.MouseClicked, i => Console.WriteLine("Java click on: " + i.name + " (" + i.role + ")"));
            int hwnd = args.Length > 0 ? int.Parse(args[0]) : 1;
            Thread.Sleep(1000);
            Console.WriteLine("Window " + hwnd + " is Java: " + jab.IsJava(hwnd));
            object r = jab.GetRectFromInfo(new Info { name = "OK", role = System.Windows.Forms.AccessibleRole.PushButton }, hwnd);
            Console.WriteLine("Bounds of push button \"OK\": " + (r ?? "not found"));
            jab.RemoveHandler(Managed.eHandlerType.MouseMoved);
            jab.RemoveHandler(Managed.eHandlerType.MouseClicked);
            jab.UnHook();
        }
    }
}
