namespace RalsaVia.JAB
{
    public unsafe partial class Info
    {
        public string name;
        public string description;
        public System.Windows.Forms.AccessibleRole role;
        public string role_en_US;
        public string states;
        public string states_en_US;
        public Info Parent;
        public Info Child;
        public System.ValueType indexInParent;
        public System.ValueType childrenCount;
        public System.ValueType x;
        public System.ValueType y;
        public System.ValueType width;
        public System.ValueType height;
        public System.ValueType accessibleComponent;
        public System.ValueType accessibleAction;
        public System.ValueType accessibleSelection;
        public System.ValueType accessibleText;
        public System.ValueType accessibleInterfaces;
        /// <summary>
        /// Reads one native record; Parent and Child stay null.
        /// </summary>
        internal Info(AccessibleContextInfo* p)
        {
            Update(p);
        }
        /// <summary>
        /// Builds a chain from an array ordered innermost first: ppInfos[0] fills this object and
        /// each later entry becomes the Parent of the one before, with Child pointing back down. An
        /// empty or zero-length array leaves every field unset.
        /// </summary>
        internal Info(AccessibleContextInfo** ppInfos, int Length)
        {
            if (Length > 0)
            {
                // Tracks the outermost element linked so far, so each new entry attaches above it.
                Info p = this;
                for (int i = 0; i < Length; i++)
                {
                    AccessibleContextInfo* pInfo = ppInfos[i];
                    if (i == 0)
                    {
                        p.Update(pInfo);
                    }
                    else
                    {
                        Info info = new Info(pInfo);
                        p.Parent = info;
                        info.Child = p;
                        p = p.Parent;
                    }
                }
            }
        }
        public Info()
        {
        }
    }
}
