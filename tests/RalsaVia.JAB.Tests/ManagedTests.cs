using System;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using RalsaVia.JAB;
using Xunit;

namespace RalsaVia.JAB.Tests
{
    public unsafe class ManagedTests
    {
        // A push button "OK" (innermost) inside a frame "Main", as the bridge's context array holds them.
        static AccessibleContextInfo** Chain()
        {
            var p = (AccessibleContextInfo*)Unmanaged.NewArray((uint)(2 * sizeof(AccessibleContextInfo)));
            *p = default(AccessibleContextInfo);
            p[1] = default(AccessibleContextInfo);
            Put(p[0].name, "OK"); Put(p[0].role_en_US, "push button"); p[0].x = 5; p[0].width = 80;
            Put(p[1].name, "Main"); Put(p[1].role_en_US, "frame");
            var a = (AccessibleContextInfo**)Unmanaged.NewArray((uint)(2 * sizeof(void*)));
            a[0] = p; a[1] = p + 1;
            return a;
        }

        static void Put(char* dst, string s)
        {
            for (int i = 0; i < s.Length; i++) dst[i] = s[i];
        }

        [Theory]
        [InlineData(0, Managed.eHandlerType.MouseClicked)]
        [InlineData(1, Managed.eHandlerType.MouseMoved)]
        public void HandlerReceivesInfoChainUntilRemoved(int type, Managed.eHandlerType handler)
        {
            var m = new Managed();
            Info got = null;
            m.AddHandler(handler, i => got = i);
            Unmanaged.ManageAccessibleContextInfo(1 - type, Chain(), 2);
            Assert.Null(got);
            Unmanaged.ManageAccessibleContextInfo(type, Chain(), 2);
            Assert.Equal("OK", got.name);
            Assert.Equal(AccessibleRole.PushButton, got.role);
            Assert.Equal(80, (int)got.width);
            Assert.Equal(AccessibleRole.Window, got.Parent.role);
            Assert.Same(got, got.Parent.Child);
            got = null;
            m.RemoveHandler(handler);
            Unmanaged.ManageAccessibleContextInfo(type, Chain(), 2);
            Assert.Null(got);
        }

        [Fact]
        public void RecordTreeHandsOnAncestors()
        {
            var m = new Managed();
            Info got = null;
            m.AddHandler(Managed.eHandlerType.MouseClicked, i => got = i);
            m.RecordTree = false;
            Common.Dispatch(0, Chain(), 2);
            Assert.Null(got.Parent);
            m.RecordTree = true;
            Common.Dispatch(0, Chain(), 2);
            Assert.Equal("Main", got.Parent.name);
        }

        [Fact]
        public void SetDelayDropsMovesWithinDelay()
        {
            var m = new Managed();
            int n = 0;
            m.AddHandler(Managed.eHandlerType.MouseMoved, i => n++);
            m.SetDelay(0);
            Common.Dispatch(1, Chain(), 1);
            m.SetDelay(60000);
            Common.Dispatch(1, Chain(), 1);
            Assert.Equal(1, n);
            m.SetDelay(0);
            Common.Dispatch(1, Chain(), 1);
            Assert.Equal(2, n);
        }

        [Fact]
        public void UnHookStopsEvents()
        {
            var m = new Managed();
            int n = 0;
            m.AddHandler(Managed.eHandlerType.MouseClicked, i => n++);
            Common.Dispatch(0, Chain(), 1);
            m.UnHook();
            Common.Dispatch(0, Chain(), 1);
            Assert.Equal(1, n);
        }

        [Fact]
        public void StartLoadsBridgeAndLooksUpJavaWindows()
        {
            var m = new Managed();
            Assert.True(Common.Running);
            Assert.False(m.IsJava(1));
            Assert.Null(m.GetRectFromInfo(new Info { name = "OK", role = AccessibleRole.PushButton }, 1));
            m.UnHook();
            // Restarted on a bridge that lists two Java windows with an "OK" in each and a click on the first.
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "window 7\ncontext 1 0 0 0 400 300 frame|Main|\ncontext 2 1 0 0 400 300 panel||\ncontext 3 2 5 10 80 20 push button|OK|\n" +
                "window 8\ncontext 4 0 0 0 200 100 dialog|Confirm|\ncontext 5 4 9 9 60 20 push button|OK|\nclick 3\n");
            Environment.SetEnvironmentVariable("JAB_WINDOWS", file);
            try
            {
                m = new Managed();
                m.RecordTree = true;
                var clicked = new ManualResetEvent(false);
                Info got = null;
                m.AddHandler(Managed.eHandlerType.MouseClicked, i => { got = i; clicked.Set(); });
                Assert.True(clicked.WaitOne(10000));
                Assert.True(m.IsJava(7) && m.IsJava(8));
                Assert.False(m.IsJava(1));
                Assert.Equal("Main", got.Parent.Parent.name);
                Assert.Equal(new Rectangle(5, 10, 80, 20), m.GetRectFromInfo(got, 7));
                Assert.Null(m.GetRectFromInfo(got, 8));
            }
            finally
            {
                m.UnHook();
                Environment.SetEnvironmentVariable("JAB_WINDOWS", null);
                File.Delete(file);
            }
        }
    }
}
