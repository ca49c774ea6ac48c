using System.Windows.Forms;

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
        /// <summary>
        /// Copies one native record; the role comes from the locale-independent role_en_US text.
        /// </summary>
        internal void Update(AccessibleContextInfo* p)
        {
            name = new string(p->name);
            description = new string(p->description);
            role_en_US = new string(p->role_en_US);
            role = RoleFromText(role_en_US);
            states = new string(p->states);
            states_en_US = new string(p->states_en_US);
            indexInParent = p->indexInParent;
            childrenCount = p->childrenCount;
            x = p->x;
            y = p->y;
            width = p->width;
            height = p->height;
            accessibleComponent = p->accessibleComponent != 0;
            accessibleAction = p->accessibleAction != 0;
            accessibleSelection = p->accessibleSelection != 0;
            accessibleText = p->accessibleText != 0;
            accessibleInterfaces = p->accessibleInterfaces;
        }
        static readonly System.Collections.Generic.Dictionary<string, AccessibleRole> Roles = new System.Collections.Generic.Dictionary<string, AccessibleRole>(System.StringComparer.OrdinalIgnoreCase)
        {
            { "alert", AccessibleRole.Alert }, { "column header", AccessibleRole.ColumnHeader }, { "canvas", AccessibleRole.Client },
            { "combo box", AccessibleRole.ComboBox }, { "desktop icon", AccessibleRole.Graphic }, { "internal frame", AccessibleRole.Window },
            { "desktop pane", AccessibleRole.Pane }, { "option pane", AccessibleRole.Pane }, { "window", AccessibleRole.Window },
            { "frame", AccessibleRole.Window }, { "dialog", AccessibleRole.Dialog }, { "color chooser", AccessibleRole.Dialog },
            { "directory pane", AccessibleRole.Pane }, { "file chooser", AccessibleRole.Dialog }, { "filler", AccessibleRole.WhiteSpace },
            { "hyperlink", AccessibleRole.Link }, { "icon", AccessibleRole.Graphic }, { "label", AccessibleRole.StaticText },
            { "root pane", AccessibleRole.Pane }, { "glass pane", AccessibleRole.Pane }, { "layered pane", AccessibleRole.Pane },
            { "list", AccessibleRole.List }, { "list item", AccessibleRole.ListItem }, { "menu bar", AccessibleRole.MenuBar },
            { "popup menu", AccessibleRole.MenuPopup }, { "menu", AccessibleRole.MenuItem }, { "menu item", AccessibleRole.MenuItem },
            { "separator", AccessibleRole.Separator }, { "page tab list", AccessibleRole.PageTabList }, { "page tab", AccessibleRole.PageTab },
            { "panel", AccessibleRole.Pane }, { "progress bar", AccessibleRole.ProgressBar }, { "password text", AccessibleRole.Text },
            { "push button", AccessibleRole.PushButton }, { "toggle button", AccessibleRole.PushButton }, { "check box", AccessibleRole.CheckButton },
            { "radio button", AccessibleRole.RadioButton }, { "row header", AccessibleRole.RowHeader }, { "scroll pane", AccessibleRole.Pane },
            { "scroll bar", AccessibleRole.ScrollBar }, { "viewport", AccessibleRole.Pane }, { "slider", AccessibleRole.Slider },
            { "split pane", AccessibleRole.Pane }, { "table", AccessibleRole.Table }, { "text", AccessibleRole.Text },
            { "tree", AccessibleRole.Outline }, { "tool bar", AccessibleRole.ToolBar }, { "tool tip", AccessibleRole.ToolTip },
            { "status bar", AccessibleRole.StatusBar }, { "spin box", AccessibleRole.SpinButton }, { "group box", AccessibleRole.Grouping },
            { "paragraph", AccessibleRole.Text }, { "edit bar", AccessibleRole.Text }, { "progress monitor", AccessibleRole.ProgressBar }
        };
        /// <summary>
        /// Maps the bridge's role text onto AccessibleRole; a role with no counterpart is None.
        /// </summary>
        internal static AccessibleRole RoleFromText(string text)
        {
            AccessibleRole r;
            return text != null && Roles.TryGetValue(text, out r) ? r : AccessibleRole.None;
        }
    }
}
