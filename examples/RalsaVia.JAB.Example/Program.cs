using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using RalsaVia.JAB;

namespace RalsaVia.JAB.Example
{
    // Starts the Java accessibility feed, listens for Java mouse moves and clicks for a moment, then
    // asks for each window given (default 1) whether it is Java, for the bounds of a push button "OK"
    // and for those of each control clicked (found only under the same ancestors), then unhooks.
    static class Program
    {
        static void Main(string[] args)
        {
            var jab = new Managed();
            var clicks = new List<Info>();
            jab.RecordTree = true;
            jab.SetDelay(100);
            jab.AddHandler(Managed.eHandlerType.MouseMoved, i => Console.WriteLine("Java mouse over: " + Describe(i)));
            jab.AddHandler(Managed.eHandlerType.MouseClicked, i => { Console.WriteLine("Java click on: " + Describe(i)); lock (clicks) clicks.Add(i); });
            int[] hwnds = args.Length > 0 ? Array.ConvertAll(args, int.Parse) : new[] { 1 };
            Thread.Sleep(1500);
            foreach (int hwnd in hwnds)
            {
                Console.WriteLine("Window " + hwnd + " is Java: " + jab.IsJava(hwnd));
                object r = jab.GetRectFromInfo(new Info { name = "OK", role = AccessibleRole.PushButton }, hwnd);
                Console.WriteLine("  Bounds of push button \"OK\": " + (r ?? "not found"));
                lock (clicks)
                {
                    foreach (Info i in clicks)
                    {
                        Console.WriteLine("  Bounds of " + Describe(i) + ": " + (jab.GetRectFromInfo(i, hwnd) ?? "not found"));
                    }
                }
            }
            jab.RemoveHandler(Managed.eHandlerType.MouseMoved);
            jab.RemoveHandler(Managed.eHandlerType.MouseClicked);
            jab.UnHook();
        }

        // The control's role and name, then its ancestors'.
        static string Describe(Info i)
        {
            string s = i.role + (string.IsNullOrEmpty(i.name) ? "" : " \"" + i.name + "\"");
            return i.Parent == null ? s : s + " < " + Describe(i.Parent);
        }
    }
}
