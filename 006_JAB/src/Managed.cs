/*
 * Connects managed code to the Java Access Bridge: the constructor stores itself in the static
 * Instance, gives Common a native-callable pointer to Unmanaged.ManageAccessibleContextInfo, then
 * calls Common.Load. Mouse handlers are kept on Instance, one per event type, while the
 * tree-recording flag and delay are passed on to Common. GetRectFromInfo walks a window's
 * accessible tree depth first to find a component matching an Info and its parent chain, releasing
 * the contexts it obtains. UnHook clears the callback pointer before unloading.
 */
#region Using

using System;
using System.Runtime.InteropServices;

#endregion

namespace RalsaVia.JAB
{
    public class Managed
    {
        #region Attributes

        /// <summary>
        /// Held in a field so the delegate stays reachable while native code holds the function
        /// pointer made from it.
        /// </summary>
        internal dManageAccessibleContextInfo NativeDelegate;
        internal dEventHandler MouseClickHandlers;
        internal dEventHandler MouseMoveHandlers;

        /// <summary>
        /// Set by each constructor call, so it refers to the most recently built object; the
        /// handler methods write through it rather than through this.
        /// </summary>
        internal static Managed Instance;

        internal unsafe delegate void dManageAccessibleContextInfo(int Type, AccessibleContextInfo** aci, int Length);

        internal bool m_recordTree;
        /// <summary>
        /// Does the same as the RecordTree setter, passing the flag on to Common as 1 or 0.
        /// </summary>
        internal void SetRecordTree([MarshalAs(UnmanagedType.U1)] bool rt)
        {
            m_recordTree = rt;
            Common.RecordTree = rt ? 1 : 0;
        }

        #endregion

        #region Constructor

        public Managed()
        {
            Instance = this;
            GC.KeepAlive(Instance);
            // The start: the managed callback is handed to the native side, which loads the bridge.
            unsafe
            {
                NativeDelegate = Unmanaged.ManageAccessibleContextInfo;
                // The pointer must be in Common before Load runs, so the callback is in place when
                // the bridge is loaded.
                Common.ManagedCallback = Marshal.GetFunctionPointerForDelegate(NativeDelegate);
            }
            Common.Load();
        }

        #endregion

        #region Properties

        public bool RecordTree
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return this.m_recordTree; }

            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                m_recordTree = value;
                Common.RecordTree = value ? 1 : 0;
            }
        }

        #endregion

        #region Enum

        public enum eHandlerType
        {
            MouseClicked = 0,
            MouseMoved = 1
        }

        #endregion

        #region Managed<->Native

        public delegate void dEventHandler(Info aci);

        /// <summary>
        /// Assigns rather than combines, so a second handler for the same type replaces the first;
        /// any other enum value is ignored.
        /// </summary>
        public void AddHandler(eHandlerType Type, dEventHandler Handler)
        {
            if (Type == Managed.eHandlerType.MouseClicked)
            {
                Instance.MouseClickHandlers = Handler;
                GC.KeepAlive(Instance.MouseClickHandlers);
            }
            else if (Type == Managed.eHandlerType.MouseMoved)
            {
                Instance.MouseMoveHandlers = Handler;
                GC.KeepAlive(Instance.MouseMoveHandlers);
            }
        }

        public void RemoveHandler(eHandlerType Type)
        {
            if (Type == Managed.eHandlerType.MouseClicked)
            {
                Instance.MouseClickHandlers = null;
            }
            else if (Type == Managed.eHandlerType.MouseMoved)
            {
                Instance.MouseMoveHandlers = null;
            }
        }

        public unsafe void UnHook()
        {
            // Zeroed before UnLoad.
            Common.ManagedCallback = 0;
            Common.UnLoad();
        }

        public void SetDelay(int Delay)
        {
            // A negative Delay wraps around, so -1 becomes 4294967295.
            Common.DelayTime = (uint)Delay;
        }

        #endregion

        #region Lookups

        public bool IsJava(int hwnd)
        {
            // When Common.Running is false, the bridge is not called and the result is false.
            return Common.Running && Unmanaged.isJavaWindow((IntPtr)hwnd) != 0;
        }

        /// <summary>
        /// Searches the Java window for the first component whose name, description and role equal
        /// those of i and whose ancestors hold i's Parent chain in order. Returns its bounds as a
        /// boxed Rectangle, or null when none is found.
        /// </summary>
        public unsafe object GetRectFromInfo(Info i, int hwnd)
        {
            int vmID;
            IntPtr ac;
            if (i == null || !Common.Running || Unmanaged.getAccessibleContextFromHWND((IntPtr)hwnd, out vmID, out ac) == 0)
            {
                return null;
            }
            object r = Find(vmID, ac, i, new System.Collections.Generic.List<Info>());
            Unmanaged.releaseJavaObject(vmID, ac);
            return r;
        }

        /// <summary>
        /// Depth first; path holds the Info of every ancestor of ac, from the root down.
        /// </summary>
        unsafe static object Find(int vmID, IntPtr ac, Info i, System.Collections.Generic.List<Info> path)
        {
            AccessibleContextInfo aci;
            if (Unmanaged.getAccessibleContextInfo(vmID, ac, &aci) == 0)
            {
                return null;
            }
            Info node = new Info(&aci);
            if (Same(node, i))
            {
                // Matches i's parents against path from the nearest ancestor upward, and gaps are
                // allowed. With path [A,B,C], a parent equal to C matches at k=2 and a grandparent
                // equal to A matches at k=0, skipping B. If any parent finds no match, k falls
                // below 0, p stays non-null and the search goes on into the children.
                int k = path.Count;
                Info p = i.Parent;
                while (p != null)
                {
                    do
                    {
                        k--;
                    } while (k >= 0 && !Same(path[k], p));
                    if (k < 0)
                    {
                        break;
                    }
                    p = p.Parent;
                }
                if (p == null)
                {
                    return new System.Drawing.Rectangle(aci.x, aci.y, aci.width, aci.height);
                }
            }
            object r = null;
            // Pushed before the children are visited and popped after them, so siblings see the
            // same ancestor list; the loop stops at the first non-null result.
            path.Add(node);
            for (int c = 0; c < aci.childrenCount && r == null; c++)
            {
                IntPtr child = Unmanaged.getAccessibleChildFromContext(vmID, ac, c);
                if (child != IntPtr.Zero)
                {
                    r = Find(vmID, child, i, path);
                    Unmanaged.releaseJavaObject(vmID, child);
                }
            }
            path.RemoveAt(path.Count - 1);
            return r;
        }

        static bool Same(Info a, Info b)
        {
            // A null name or description counts as equal to an empty one.
            return (a.name ?? "") == (b.name ?? "") && (a.description ?? "") == (b.description ?? "") && a.role == b.role;
        }

        #endregion
    }
}
