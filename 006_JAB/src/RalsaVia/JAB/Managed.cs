#region Using

using System;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Runtime.InteropServices;

#endregion

namespace RalsaVia.JAB
{
    public class Managed
    {
        #region Attributes

        internal dManageAccessibleContextInfo NativeDelegate;
        internal dEventHandler MouseClickHandlers;
        internal dEventHandler MouseMoveHandlers;

        internal static Managed Instance;

        internal unsafe delegate void dManageAccessibleContextInfo(int Type, AccessibleContextInfo** aci, int Length);

        internal bool m_recordTree;
        internal void SetRecordTree([MarshalAs(UnmanagedType.U1)] bool rt)
        {
            Common.RecordTree = rt ? 1 : 0;
        }

        #endregion

        #region Constructor

        public Managed()
        {
            // Each new Managed overwrites the static Instance, so handlers and state always refer
            // to the most recently constructed object.
            Instance = this;
            // GC.KeepAlive only extends a reference's lifetime up to this call; the static
            // Instance field is what keeps the object reachable.
            GC.KeepAlive(Instance);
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
                // Common.RecordTree takes 1 or 0 and is kept in step with m_recordTree.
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

        public void AddHandler(eHandlerType Type, dEventHandler Handler)
        {
            if (Type == Managed.eHandlerType.MouseClicked)
            {
                // Assignment replaces any earlier handler, so each event type holds at most one
                // handler, and a later AddHandler drops the previous one.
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
            // The callback is cleared before Common.UnLoad runs.
            Common.ManagedCallback = 0;
            Common.UnLoad();
        }

        public void SetDelay(int Delay)
        {
            // A negative Delay becomes a large unsigned value, for example -1 becomes 4294967295.
            Common.DelayTime = (uint)Delay;
        }

        #endregion
    }
}
