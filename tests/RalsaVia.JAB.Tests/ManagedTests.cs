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
            var p = (AccessibleContextInfo*)Module1.NewArray((uint)(2 * sizeof(AccessibleContextInfo)));
            *p = default(AccessibleContextInfo);
            p[1] = default(AccessibleContextInfo);
            Put(p[0].name, "OK"); Put(p[0].role_en_US, "push button"); p[0].x = 5; p[0].width = 80;
            Put(p[1].name, "Main"); Put(p[1].role_en_US, "frame");
            var a = (AccessibleContextInfo**)Module1.NewArray((uint)(2 * sizeof(void*)));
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
            Module1.ManageAccessibleContextInfo(1 - type, Chain(), 2);
            Assert.Null(got);
            Module1.ManageAccessibleContextInfo(type, Chain(), 2);
            Assert.Equal("OK", got.name);
            Assert.Equal(AccessibleRole.PushButton, got.role);
            Assert.Equal(80, (int)got.width);
            Assert.Equal(AccessibleRole.Window, got.Parent.role);
            Assert.Same(got, got.Parent.Child);
            got = null;
            m.RemoveHandler(handler);
            Module1.ManageAccessibleContextInfo(type, Chain(), 2);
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
        public void StartLoadsBridgeAndFindsNoJavaWindow()
        {
            var m = new Managed();
            Assert.True(Common.Running);
            Assert.False(m.IsJava(1));
            Assert.Null(m.GetRectFromInfo(new Info { name = "OK", role = AccessibleRole.PushButton }, 1));
        }
    }
}
