/*
 * Implements the "SYSTEM" widget, which creates the host's other widgets, addresses their
 * attributes by name and rebuilds whole widget sets from a definition file. Attribute lists enter
 * through SetAttributes and pass through SYS_bp_set, SetSYSAttr and SYS_bp_create. A "*CREATE"
 * entry runs the Create setter, which calls the native BPWSysCreateWidget, makes a hosting form
 * for top-level widgets, and builds the managed instance in createWidget. Load runs ReadFile,
 * which sends each definition line to ProcessWidget and each attribute line to ProcessAttributes.
 * The parse helpers read continuation lines through the shared reader sr. Name must be set before
 * Create, because the full slash-separated name selects both the parent and the map key, and
 * m_widgetCreateCount ties each new name's list index to its form.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Text;
using System.Runtime.CompilerServices;
using WidgetControl;
using Microsoft.VisualBasic;
using System.Runtime.InteropServices;
using System.Security;

namespace WSystemWidget {
    /// <summary>
    /// Implements ICustomTypeDescriptor so that property browsing sees only the VisibleProperties
    /// names, and IWidget so the host can treat it like any other widget.
    /// </summary>
    public class WSystemWidget : ICustomTypeDescriptor, IWidget {
        private short m_ID;
        private short m_SysID;
        /// <summary>
        /// The only property names that FilterProperties lets through and that PropertyNames
        /// reports.
        /// </summary>
        private string[] VisibleProperties = new string[] { "Create",
                                                            "EventNamefilter",
                                                            "EventWidgetfilter",
                                                            "FlushQueuedEvents",
                                                            "Load",
                                                            "Name",
                                                            "QueueEvents",
                                                            "QueuedEvent",
                                                            "QueuedEvents",
                                                            "WidgetNames",
                                                            "Widgets" };
        /// <summary>
        /// Keyed by creation index, the same number as the widget's position in m_myWidgetList.
        /// Only widgets that got their own hosting form have an entry.
        /// </summary>
        private Dictionary<int, ContainedForm> m_Forms;
        /// <summary>
        /// Maps a full name such as "MAIN/OK" to its widget. Create refuses a name already present,
        /// and createWidget's Add throws on a duplicate key.
        /// </summary>
        private Dictionary<string, IWidget> m_myWidgets;
        /// <summary>
        /// Full names in creation order. The parent index in a definition file is a position in
        /// this list, so its order must match the order of the definition blocks.
        /// </summary>
        private List<string> m_myWidgetList;
        /// <summary>
        /// Widget that unprefixed attribute calls go to. It is chosen by the Name setter and
        /// replaced after each successful Create.
        /// </summary>
        private IWidget m_currentWidget;
        private ContainedForm m_currentForm;
        /// <summary>
        /// Native parent ID of the last widget made by Create. Zero means it is top-level, which
        /// lets SYS_bp_create decide whether to show its form.
        /// </summary>
        private short m_currentWidgParentID;
        /// <summary>
        /// Host object recorded by AddToParent. GetParentWidgetID and GetParentWidget fall back to
        /// it when a name has no parent part.
        /// </summary>
        private object m_MyParent;
        /// <summary>
        /// Creation index of the widget being built. It starts at -1 before anything is created and
        /// is always set to the current list count before a create.
        /// </summary>
        private int m_widgetCreateCount;
        /// <summary>
        /// Height of the last pull-down menu's owner. ProcessWidget subtracts it from the Y of
        /// child widgets whose container holds a menu strip.
        /// </summary>
        private int m_pdmAdjust;
        private string m_Name;
        /// <summary>
        /// Open only while ReadFile runs, so that ReadAnotherLine can pull continuation lines for
        /// multi-line values from the same file position.
        /// </summary>
        private TextReader sr;
 
        #region SYSTEM WIDGET
        /// <summary>
        /// Native creation call. It returns the ID the native side gives the new widget, and it is
        /// passed parent ID 0 for widgets that get their own form.
        /// </summary>
        [DllImport("bplus.dw6"), SuppressUnmanagedCodeSecurity]
        public static extern short BPWSysCreateWidget(StringBuilder lpName, short hParent);
        /// <summary>
        /// Called after each creation with this system widget's ID and the new widget's ID, before
        /// the new widget is registered by name.
        /// </summary>
        [DllImport("bplus.dw6"), SuppressUnmanagedCodeSecurity]
        public static extern Int32 BPWSysSetEvents(short sysWidgetID, short widgetID);

        /// <summary>
        /// Starts with empty maps and no current widget or form. A creation count of -1 marks that
        /// nothing has been created yet.
        /// </summary>
        public WSystemWidget() {
            m_ID = 0;
            m_SysID = 0;
            m_currentForm = null;
            m_currentWidgParentID = 0;
            m_MyParent = null;
            m_widgetCreateCount = -1;
            m_pdmAdjust = 0;
            m_Name = string.Empty;
            sr = null;
            m_Forms = new Dictionary<int, ContainedForm>();
            m_myWidgets = new Dictionary<string, IWidget>();
            m_myWidgetList = new List<string>();
        }
        public short ID { get { return m_ID; } set { m_ID = value; } }
        public short SysID { get { return m_SysID; } set { m_SysID = value; } }
        /// <summary>
        /// A "*" prefix addresses this system widget itself, and the prefix is stripped, so "*NAME"
        /// reads NAME here. Without the prefix the current widget answers, or this object when none
        /// is selected.
        /// </summary>
        public object get_Attribute(string name) {
            if (name.StartsWith("*"))
                return WidgetSharedLibrary.get_Attribute(this, name.Remove(0, 1));
            else
                if (m_currentWidget != null)
                    return WidgetSharedLibrary.get_Attribute(m_currentWidget, name);
            else
                    return WidgetSharedLibrary.get_Attribute(this, name);
        }
        /// <summary>
        /// Clears the last error first so that callers can check it afterwards. Unlike
        /// get_Attribute, an unprefixed name with no current widget has no fallback to this object,
        /// and the value is not applied.
        /// </summary>
        public void set_Attribute(string name, object value) {
            WidgetManagement.Report_Error(Errors.ERR_NO_ERROR);
            if (name.StartsWith("*"))
                WidgetSharedLibrary.set_Attribute(this, name.Remove(0, 1), value);
            else
                if (m_currentWidget != null)
                    WidgetSharedLibrary.set_Attribute(m_currentWidget, name, value);
        }
        /// <summary>
        /// Uses the same routing as get_Attribute: "*" means this object, otherwise the current
        /// widget, otherwise this object.
        /// </summary>
        public Type get_AttributeType(string name) {
            if (name.StartsWith("*"))
                return WidgetSharedLibrary.get_AttributeType(this, name.Remove(0, 1));
            else
                if (m_currentWidget != null)
                    return WidgetSharedLibrary.get_AttributeType(m_currentWidget, name);
            else
                    return WidgetSharedLibrary.get_AttributeType(this, name);
        }
        /// <summary>
        /// Uses the same routing as get_Attribute, so a name without "*" is checked against the
        /// current widget whenever one is selected.
        /// </summary>
        public bool get_HasAttribute(string name) {
            if (name.StartsWith("*"))
                return WidgetSharedLibrary.get_HasAttribute(this, name.Remove(0, 1));
            else
                if (m_currentWidget != null)
                    return WidgetSharedLibrary.get_HasAttribute(m_currentWidget, name);
            else
                    return WidgetSharedLibrary.get_HasAttribute(this, name);
        }
        public string[] PropertyNames {
            get { return VisibleProperties; }
        }
        /// <summary>
        /// A non-null parent is recorded. A null parent returns ERR_BPLUS_NOTIMPLEMENTED, the same
        /// code createWidget reads as "attach this Control to its parent yourself".
        /// </summary>
        public Errors AddToParent(object parent) {
            if (parent != null) {
                m_MyParent = parent;
                return Errors.ERR_NO_ERROR;
            }
            else {
                return Errors.ERR_BPLUS_NOTIMPLEMENTED;
            }
        }

        /// <summary>
        /// Returns false, so this widget has no window of its own. The forms it creates belong to
        /// the widgets it builds.
        /// </summary>
        public static bool CreatesWindow {
            get { return false; }
        }

        public static string WidgetName {
            get { return "SYSTEM"; }
        }

        #region AMBIENT PROPERTIES
        /// <summary>
        /// Keeps only the descriptors whose names appear in VisibleProperties. Each name is removed
        /// from the working list once it has matched, so only the first descriptor found for a name
        /// is kept.
        /// </summary>
        private PropertyDescriptorCollection FilterProperties(PropertyDescriptorCollection pdc) {
            // Only include the properties that we expose
            List<string> _visibleProps = new List<string>();
            foreach (string s in VisibleProperties) _visibleProps.Add(s);

            PropertyDescriptorCollection _filteredProps = new PropertyDescriptorCollection(new PropertyDescriptor[0]);

            foreach (PropertyDescriptor item in pdc) {
                if (_visibleProps.Contains(item.Name)) {
                    _filteredProps.Add(item);
                    _visibleProps.Remove(item.Name);
                }
            }
            return _filteredProps;
        }
        /// <summary>
        /// These members pass noCustomTypeDesc true, so TypeDescriptor reads the class metadata
        /// directly instead of calling back into this ICustomTypeDescriptor and recursing.
        /// </summary>
        public AttributeCollection GetAttributes() {
            return TypeDescriptor.GetAttributes(this, true);
        }
        public string GetClassName() {
            return TypeDescriptor.GetClassName(this, true);
        }
        public string GetComponentName() {
            return TypeDescriptor.GetComponentName(this, true);
        }
        public TypeConverter GetConverter() {
            return TypeDescriptor.GetConverter(this, true);
        }
        public EventDescriptor GetDefaultEvent() {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }
        public PropertyDescriptor GetDefaultProperty() {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }
        public object GetEditor(Type editorBaseType) {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }
        public EventDescriptorCollection GetEvents(Attribute[] attributes) {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }
        public EventDescriptorCollection GetEvents() {
            return TypeDescriptor.GetEvents(this, true);
        }
        /// <summary>
        /// Both property overloads go through FilterProperties, so a property grid shows only the
        /// listed system properties.
        /// </summary>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes) {
            return this.FilterProperties(TypeDescriptor.GetProperties(this, attributes, true));
        }
        public PropertyDescriptorCollection GetProperties() {
            return this.FilterProperties(TypeDescriptor.GetProperties(this, true));
        }

        /// <summary>
        /// Every descriptor returned here belongs to this instance, so this instance is the owner.
        /// </summary>
        public object GetPropertyOwner(PropertyDescriptor pd) {
            return this;
        }
        #endregion
        /// <summary>
        /// Sets the System Widget Attributes.
        /// </summary>
        /// <param name="attr">Attribute/Value pair</param>
        private void SetSYSAttr(KeyValuePair<string, Param_Value> attr) {
            // Keys match exactly, including case and the leading "*". For example "*QUEUE EVENTS"
            // with IntegerValue 2 sets QueueEvents to true. An unknown key reports
            // ERR_BPLUS_BADATTRIBUTE, and SYS_bp_set stops at that error.
            switch (attr.Key) {
                case "*NAME": Name = attr.Value.s;
                    break;
                case "*LOAD": Load = attr.Value.s;
                    break;
                case "*QUEUE EVENTS": QueueEvents = attr.Value.IntegerValue != 0;
                    break;
                case "*EVENT WIDGET FILTER": EventWidgetfilter = attr.Value.s;
                    break;
                case "*EVENT NAME FILTER": EventNamefilter = attr.Value.s;
                    break;
                default: WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADATTRIBUTE);
                    break;
            }
        }
        /// <summary>
        /// You cannot create a widget by simply setting attributes!
        /// Need to set parent, name, etc to create the correct object.
        /// </summary>
        private void SYS_bp_create(int StartIdx, KeyValuePair<string, Param_Value>[] value) {
            // The compare is case-sensitive because its ignoreCase argument is false. Any entry
            // other than exactly "*CREATE" leaves without doing anything.
            if (string.Compare(value[StartIdx].Key, "*CREATE", false) != 0) return;

            // A widget is treated as visible unless a VISIBLE entry with value 0 follows the
            // create.
            bool visibleFlag = true;
            int j = StartIdx;
            bool recordsAreVisible = false;
            
            // Set Widget Type
            Create = value[j].Value.s;
            // The Create setter reports failures through WidgetManagement instead of throwing, so
            // the last error is read here to stop before m_currentWidget is used.
            if (WidgetManagement.GetLastError() != Errors.ERR_NO_ERROR) return;           // Error during widget creation, exit.
            
            // The widget Create just made. Each following plain attribute is addressed to its
            // native ID.
            IWidget widg = m_currentWidget;

            j++;
            // Consumes the plain entries after "*CREATE" up to the next "*" key. For example,
            // [*CREATE, VISIBLE, TEXT, *NAME] applies VISIBLE and TEXT here and leaves j on *NAME.
            while (j < value.Length && !value[j].Key.StartsWith("*")) {
                KeyValuePair<string, Param_Value> av = value[j];
                // Any VISIBLE entry means that attribute decides visibility, so the form is not
                // shown below. A value of 0 also clears visibleFlag.
                if (string.Compare(av.Key, "VISIBLE", false) == 0) {
                    if (av.Value.intg == 0) {
                        visibleFlag = false;
                    }
                    recordsAreVisible = true;
                }
                // Each entry is stamped with the new widget's ID before it is passed to
                // WidgetManagement.
                av.Value.wid = widg.ID;
                WidgetManagement.SysSetBPlusAttribute(av.Key, av.Value);
                j++;
            }

            // Create builds a top-level widget's form hidden. Here the form is shown only for a
            // top-level widget whose entries set no VISIBLE.
            if (!recordsAreVisible && m_currentWidgParentID == 0) {
                WidgetManagement.ShowDialog(m_currentForm, visibleFlag);
            }

            // Hands the remaining entries, from the next "*" key on, back to SYS_bp_set. The two
            // methods call each other until the list ends.
            if (j < value.Length) SYS_bp_set(j, value);
        }
        /// <summary>
        /// Recursive method for parsing BPlus SET attributes and calling the appropriate widget.
        /// </summary>
        private void SYS_bp_set(int StartIdx, KeyValuePair<string, Param_Value>[] value) {
            // Walks the list in order. After a "*CREATE" the loop breaks, because SYS_bp_create
            // has already handled every later entry.
            for (int i = StartIdx; i <= value.Length - 1; i++) {
                KeyValuePair<string, Param_Value> av = value[i];
                // "*" keys are system attributes for this widget. Other keys go to the widget
                // whose ID is looked up from m_Name.
                if (av.Key.StartsWith("*")) {
                    if (string.Compare(av.Key, "*CREATE", false) == 0) {
                        SYS_bp_create(i, value);
                        break;
                    } else {
                        SetSYSAttr(av);
                    }
                } else {
                    // Resolves the native ID again for each plain entry, using the current m_Name
                    // and this widget's ID.
                    short wid = WidgetManagement.GetNamedWidgetID(m_Name, ID);                     // !!!! should never have to do this
                    av.Value.wid = wid;
                    WidgetManagement.SysSetBPlusAttribute(av.Key, av.Value);
                }

                // Processing stops at the first reported error, so entries after a failed one are
                // not applied.
                if (WidgetManagement.GetLastError() != Errors.ERR_NO_ERROR) break;
            }
        }
        /// <summary>
        /// Entry point for the host's attribute lists. It clears the error state first, and an
        /// empty array does nothing.
        /// </summary>
        public KeyValuePair<string, Param_Value> [] SetAttributes {
            set {
                WidgetManagement.Report_Error(Errors.ERR_NO_ERROR);
                if (value.Length > 0) SYS_bp_set(0, value);
            }
        }
        /// <summary>
        /// An empty parent name gives the ID of m_MyParent when that is an IWidget, and otherwise
        /// 0. Zero makes Create and ProcessWidget build a top-level form. A non-empty name must
        /// already be a key in m_myWidgets, or the indexer throws KeyNotFoundException.
        /// </summary>
        private short GetParentWidgetID(string parentName) {
            if (string.IsNullOrEmpty(parentName)) {
                // We are in a "Create:" call. We are not yet a dialog form.
                // In this case the static MS host object is our parent.
                if (m_MyParent != null) {
                    if (m_MyParent is IWidget) {
                        return WidgetManagement.GetWidgetID(m_MyParent as IWidget);
                    }
                }
            } else {
                return m_myWidgets[parentName].ID;
            }
            return 0;
        }
        /// <summary>
        /// Needs a non-empty type name, a non-empty m_Name, and a full name not yet created. Each
        /// failure reports its own error code and creates nothing.
        /// </summary>
        public string Create {
            set {
                if (string.IsNullOrEmpty(value)) {
                    WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADVALUE);
                    return;
                }
                if (string.IsNullOrEmpty(m_Name)) {
                    WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADATTRIBUTE);
                    return;
                }
                if (m_myWidgets.ContainsKey(m_Name)) {
                    WidgetManagement.Report_Error(Errors.ERR_WIDGET_EXISTS);
                    return;
                }

                ContainedForm wForm;
                string parentName;
                short parentID;
                short myID;
                StringBuilder typeName = new StringBuilder(value);

                IWidget myWidget = null;
                short createID;

                // Splits the full name. For example "MAIN/OK" gives control name "OK" and parent
                // "MAIN", while "MAIN" gives an empty parent.
                string control_name = ParseWidgetName(m_Name);
                parentName = ParseParentName(m_Name);

                parentID = 0;
                createID = 0;
                // This system widget's own ID. It becomes the new widget's SysID and the first
                // argument to BPWSysSetEvents.
                myID = WidgetManagement.GetWidgetID(this);
                wForm = null;

                // The counter is the index this widget's name gets in m_myWidgetList and the key
                // of its form in m_Forms.
                m_widgetCreateCount = m_myWidgetList.Count;

                // The native widget is created before the managed one, so a top-level widget's
                // form can be built around the returned ID.
                parentID = GetParentWidgetID(parentName);
                createID = BPWSysCreateWidget(typeName, parentID);

                // Parent ID 0 means the widget is top-level. Its form is created hidden and stored
                // under the creation index, where GetParentWidget finds it.
                if (parentID == 0) {
                    // We have to create a form to host the widget.
                    wForm = WidgetManagement.SysCreateDialog(createID);
                    WidgetManagement.ShowDialog(wForm, false);
                    m_Forms[m_widgetCreateCount] = wForm;
                    m_currentForm = wForm;
                }

                // createWidget appends the full name at index m_widgetCreateCount. The next line
                // reads it back, so "OK" under "MAIN" is registered as "MAIN/OK".
                myWidget = createWidget(control_name, parentName, m_widgetCreateCount, value);
                if (myWidget != null) {
                    control_name = m_myWidgetList[m_widgetCreateCount];
                    // The managed widget takes both the native ID and the system widget's ID
                    // before it is registered under its full name.
                    myWidget.SysID = myID;
                    myWidget.ID = createID;
                    BPWSysSetEvents(myID, createID);
                    WidgetManagement.AddNamedWidget(control_name, createID, myWidget, myID);
                    // The new widget becomes current, so later unprefixed attributes and
                    // SYS_bp_create target it.
                    m_currentWidget = myWidget;
                    m_currentWidgParentID = parentID;
                }
            
            }
        }
        /// <summary>
        /// Returns the text after the last slash, so "A/B/C" gives "C". A name without a slash is
        /// returned whole.
        /// </summary>
        private string ParseWidgetName(string name) {
            int pos = name.LastIndexOf("/");
            if (pos != -1) {
                pos++;
                return name.Substring(pos);
            }
            return name;
        }
        /// <summary>
        /// Returns everything before the last slash, so "A/B/C" gives "A/B", which is the parent's
        /// full name. A name without a slash gives an empty string.
        /// </summary>
        private string ParseParentName(string name) {
            if (name.IndexOf("/") != -1) {
                return name.Substring(0, name.LastIndexOf("/"));
            } else {
                return string.Empty;
            }
        }
        /// <summary>
        /// With no parent name, it returns m_MyParent while no forms exist. Otherwise it returns
        /// the form stored at widgNo and makes that form current. A named parent must be in
        /// m_myWidgets.
        /// </summary>
        private object GetParentWidget(string parentName, int widgNo) {
            if (string.IsNullOrEmpty(parentName)) {
                if (m_Forms.Count == 0) {
                    return m_MyParent;
                } else {
                    m_currentForm = m_Forms[widgNo];
                    return m_currentForm;
                }
            } else {
                return m_myWidgets[parentName];
            }
        }
        
        /// <summary>
        /// Turns a type name into a live widget. WidgetManagement resolves the Type, and the
        /// instance is created by name from the type's assembly, which uses its parameterless
        /// constructor. The widget is then named, recorded, attached and initialised.
        /// </summary>
        private IWidget createWidget(string name, string parentName, int widgNo, string type) {
            Type t;
            Control c;
            IWidget newWidg = null;
            c = null;

            t = WidgetManagement.GetWidgetType(type);
            if (t != null) {
                object parent = GetParentWidget(parentName,widgNo);
                if (parent != null) {
                    // Builds the full name from the parent's full name, so a child "OK" under
                    // "MAIN" becomes "MAIN/OK", while a widget without a parent keeps its bare
                    // name.
                    string fullName = parentName;
                    if (!string.IsNullOrEmpty(parentName)) {
                        fullName += "/";
                    }
                    fullName += name;
                    newWidg = t.Assembly.CreateInstance(t.FullName) as IWidget;
                    if (newWidg != null) {
                        c = newWidg as Control;
                        if (c == null) {
                            // this may be a menu
                            ToolStripMenuItem menuWidget = newWidg as ToolStripMenuItem;
                            if (menuWidget != null) {
                                menuWidget.Name = fullName;
                            }
                        } else {
                            c.Name = fullName;
                        }
                        // The name is recorded before AddToParent runs. Even if attaching fails
                        // afterwards, the list index matches the creation index the callers read
                        // back.
                        m_myWidgets.Add(fullName, newWidg);
                        m_myWidgetList.Add(fullName);
                        // ERR_BPLUS_NOTIMPLEMENTED means the widget leaves attaching to this code.
                        // The Control is added to the parent's Controls; it fills a form or client
                        // window, and otherwise it is brought to the front of the parent's
                        // controls.
                        Errors err = newWidg.AddToParent(parent);
                        if (err == Errors.ERR_BPLUS_NOTIMPLEMENTED) {
                            Control parentC = (Control)parent;
                            c.Parent = parentC;
                            parentC.Controls.Add(c);
                            if (parent.GetType() == typeof(ContainedForm) || parent.GetType() == typeof(WidgetClientWindow)) {
                                c.Dock = DockStyle.Fill;
                            } else {
                                c.BringToFront();
                            }
                        } else {
                            if (err != Errors.ERR_NO_ERROR) {
                                WidgetManagement.Report_Error(err);
                                return null;
                            }
                        }
                        // Widgets that are not menu items become the top control and active
                        // control of their form before Init_Object. InitializeWidget runs for
                        // every new widget.
                        if (! WidgetManagement.IsMenuItemType(((ICustomTypeDescriptor)newWidg).GetClassName())) {
                            WidgetForm wform = (WidgetForm)c.FindForm();
                            wform.TopControl = c;
                            wform.ActiveControl = wform.TopControl;
                            WidgetManagement.Init_Object(newWidg);
                        }
                        WidgetManagement.InitializeWidget(newWidg);
                    } else {                                                 // Create instance of widget failed.
                        // Reached when the created object is not an IWidget. newWidg stays null,
                        // so the caller gets null.
                        WidgetManagement.Report_Error(Errors.ERR_BPLUS_NOFREEMEM);
                    }
                } else {
                    // Reached when GetParentWidget gives null, for example when no forms exist and
                    // AddToParent was never given a parent.
                    WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADPARENT);
                }
            } else {
                // Reached when WidgetManagement knows no type for the given name. No instance is
                // made and null is returned.
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADVALUE);
            }
            return newWidg;
        }
        /// <summary>
        /// The event filter and queue properties below are stored in WidgetManagement, not in this
        /// instance, and are only passed through.
        /// </summary>
        public string EventNamefilter {
            get { return WidgetManagement.SysEventNamefilter; }
            set { WidgetManagement.SysEventNamefilter = value; }
        }
        public string EventWidgetfilter {
            get { return WidgetManagement.SysEventWidgetfilter; }
            set { WidgetManagement.SysEventWidgetfilter = value; }
        }
        public long FlushQueuedEvents {
            get { return WidgetManagement.SysFlushQueuedEvents; }
        }
        /// <summary>
        /// Write-only. An existing path is read by ReadFile. A missing path reports
        /// ERR_BPLUS_BADOCXFILE and leaves the current widgets unchanged.
        /// </summary>
        public string Load {
            set {
                if (File.Exists(value)) {
                    ReadFile(value);
                } else {
                    WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADOCXFILE);
                }
            }
        }
        public string Name {
            get { return m_Name; }
            // Setting a name selects the widget with that full name as current. An unknown name
            // clears the selection, and Create then needs that state for a new name.
            set {
                 m_Name = value;
                 // Rebuilds all three maps together if the widget map is missing, so the
                 // ContainsKey call below always has a map to search.
                 if (m_myWidgets == null) {
                     m_Forms = new Dictionary<int, ContainedForm>();
                     m_myWidgets = new Dictionary<string, IWidget>();
                     m_myWidgetList = new List<string>();
                 }
                 if (m_myWidgets.ContainsKey(m_Name)) {
                     m_currentWidget = m_myWidgets[m_Name];
                 }
                 else {
                     m_currentWidget = null;
                 }
            }
        }
        public bool QueueEvents {
            get { return WidgetManagement.SysQueueEvents; }
            set { WidgetManagement.SysQueueEvents = value; }
        }
        public string[] QueuedEvent {
            get { return WidgetManagement.SysQueuedEvent(); }
        }
        public long QueuedEvents {
            get { return WidgetManagement.SysQueuedEvents; }
        }
        public string[] WidgetNames {
            get {
                int i;
                // Names come out in Dictionary enumeration order, not necessarily creation order.
                string[] names = new string[m_myWidgets.Count];
                i = 0;
                foreach (string s in m_myWidgets.Keys) {
                    names[i] = s;
                    i++;
                }
                return names;
            }
        }
        /// <summary>
        /// Counts the widgets in the name map, which ReadFile resets when a file is loaded.
        /// </summary>
        public int Widgets {
            get { return m_myWidgets.Count; }
        }

        /// <summary>
        /// A line starting with "WIDGET" opens a block. The lines after it are attribute lines for
        /// that widget until one starting with "4::END". Outside a block, a line that is only an
        /// integer is read as a count, and other lines and all empty lines are skipped.
        /// </summary>
        private bool ReadFile(string fileName) {
            bool eofFlag = false;
            string bufLine = null;

            int widgetCount = 0;
            IWidget w = null;
            // Loading a file starts fresh maps; m_widgetCreateCount follows m_myWidgetList.
            m_Forms = new Dictionary<int, ContainedForm>();
            m_myWidgets = new Dictionary<string, IWidget>();
            m_myWidgetList = new List<string>();
  
            try {
                // The reader is kept in a field because the array parsers called from
                // ProcessAttributes read further lines from it while this loop is running.
                sr = new StreamReader(fileName, Encoding.UTF7);
                do {
                    bufLine = sr.ReadLine();
                    if (!string.IsNullOrEmpty(bufLine)) {
                        // While a widget is open, every non-empty line is an attribute line for
                        // it. A failed ProcessWidget leaves w null, so that block's attribute
                        // lines fall through to the outside-block rules.
                        if (w != null) {
                            if (bufLine.StartsWith("4::END")) {
                                w = null;
                            }
                            else {
                                ProcessAttributes(w, bufLine);
                            }
                        }
                        else {
                            if (bufLine.StartsWith("WIDGET")) {
                                m_widgetCreateCount = m_myWidgetList.Count;
                                // ProcessWidget gets the index that this widget's name will take
                                // in m_myWidgetList, and also uses it as its key in m_Forms.
                                w = ProcessWidget(bufLine, m_widgetCreateCount);
                                // A definition that failed before its name was listed still takes its
                                // block's place, so later parent indexes keep naming their parents.
                                if (m_myWidgetList.Count == m_widgetCreateCount) m_myWidgetList.Add(string.Empty);
                            }
                            else {
                                int count = 0;
                                // A line that parses as an integer is stored in widgetCount.
                                // Anything else outside a widget block is skipped.
                                if (int.TryParse(bufLine, out count)) {
                                    widgetCount = count;
                                }
                            }
                        }
                    }
                } while (bufLine != null);
            }
            catch (ArgumentException argEx) {
                // Error Parsing again
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADOCXFILE);
            }
            catch (FileNotFoundException fileNotFoundEx) {
                // FileNotFoundException is a kind of IOException, so it is caught before the
                // IOException handler and reported as a bad file instead of an I/O error.
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADOCXFILE);
            }
            catch (System.IO.IOException ioEx) {
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_IOERROR);
            }
            catch (System.OutOfMemoryException outOfMemEx) {
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_NOFREEMEM);
            }
            catch (Exception ex) {
                // A value that does not parse, or a file that ends inside a value, is a bad file.
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADOCXFILE);
            }
            finally {
                // Closing and clearing the reader means ReadAnotherLine returns an empty string
                // outside a load.
                if (sr != null) {
                    sr.Close();
                    sr = null;
                }
            }
            return eofFlag;
        }
        /// <summary>
        /// Returns the next line from the file being loaded, trimmed. With no open reader it
        /// returns an empty string.
        /// </summary>
        private string ReadAnotherLine() {
            string s = string.Empty;
            if (sr != null) {
                s = sr.ReadLine().Trim();
            }
            return s;
        }
        /// <summary>
        /// Reads one definition line. The first seven characters are skipped; next come a type
        /// length, ':' and that many type characters, then a name length, ':' and the name, then
        /// parent index, x, y, width, height and visible. For example "WIDGET 6:BUTTON2:OK 0 10 20
        /// 80 24 1" gives type "BUTTON", name "OK" and parent index 0.
        /// </summary>
        private IWidget ProcessWidget(string definition, int widgNumber) {
            const int id_size = 7;

            string[] parms;
            Control c;
            IWidget widg = null;
            int definition_size, index;

            try {
                definition_size = 0;
                index = definition.IndexOf(':');
                if (int.TryParse(definition.Substring(id_size, index - id_size), out definition_size)) {
                    int parentIndex;
                    short widgetID, createID, parentWidgetID;
                    int x, y, width, height;
                    bool visible;
                    string parent, name;
                    string controlName;

                    int starting_index = index + 1;
                    string widgetType = definition.Substring(starting_index, definition_size);
                    
                    starting_index += definition_size;
                    index = definition.IndexOf(':', starting_index);
                    if (int.TryParse(definition.Substring(starting_index, index - starting_index), out definition_size)) {
                        starting_index = index + 1;
                        // Because lengths are given explicitly, the type and name may contain
                        // spaces, as "PULLDOWN MENU" does, without disturbing the split that
                        // follows.
                        name = definition.Substring(starting_index, definition_size);

                        starting_index += definition_size;

                        string definitionStr = definition.Substring(starting_index);

                        parms = definitionStr.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

                        // The system widget's own ID. Every widget loaded from the file gets it as
                        // SysID.
                        widgetID = WidgetManagement.GetWidgetID(this);
                        createID = 0;

                        parentIndex = int.Parse(parms[0]);
                        x = int.Parse(parms[1]);
                        y = int.Parse(parms[2]);
                        width = int.Parse(parms[3]);
                        height = int.Parse(parms[4]);
                        StringBuilder typeName = new StringBuilder(widgetType);
                        parent = string.Empty;
                        controlName = string.Empty;
                        parentWidgetID = 0;

                        ContainedForm wForm = null;
                        visible = (int.Parse(parms[5]) != 0);
                        // Parent index -1 is a top-level widget. It is created with parent ID 0
                        // and gets a new form, stored at its own index and made current. Any other
                        // index names an earlier block's widget in m_myWidgetList and reuses the
                        // current form.
                        if (parentIndex == -1) {
                            createID = BPWSysCreateWidget(typeName, parentWidgetID);
                            wForm = WidgetManagement.SysCreateDialog(createID);
                            m_Forms[widgNumber] = wForm;
                            m_currentForm = wForm;
                        } else {
                            wForm = m_currentForm;
                            parent = m_myWidgetList[parentIndex];
                            parentWidgetID = GetParentWidgetID(parent);
                            createID = BPWSysCreateWidget(typeName, parentWidgetID);
                        }

                        // If createWidget returns null, the member access that follows throws, and
                        // the catch reports ERR_BPLUS_BADWIDGET for this definition.
                        widg = createWidget(name, parent, widgNumber, widgetType);

                        // Applies the system font from WidgetManagement to each loaded widget that
                        // has a Font attribute, and only when such a font exists.
                        Font aNewFont = WidgetManagement.GetSystemFont();
                        if (aNewFont != null) {
                            if (widg.get_HasAttribute("Font")) {
                                widg.set_Attribute("Font", aNewFont);
                            }
                        }

                        if (string.Compare(widgetType, "PULLDOWN MENU", false) == 0) {
                            ToolStripMenuItem tsMenu = widg as ToolStripMenuItem;
                            // The menu owner's height is kept and subtracted from the Y of every
                            // child widget placed after it in the control that holds the menu, so
                            // those positions start below the menu bar.
                            m_pdmAdjust = tsMenu.Owner.Height;
                        }
                        // Only widgets that are Controls take size, visibility and position from
                        // the definition. Menu items keep their defaults.
                        c = widg as Control;
                        if (c != null) {
                            WidgetSharedLibrary.set_Attribute(widg, "Width", width);
                            WidgetSharedLibrary.set_Attribute(widg, "Height", height);
                            WidgetSharedLibrary.set_Attribute(widg, "Visible", visible);
                            // Child widgets are given x, y in the coordinate space of their
                            // container; a top-level form is placed by Location once the widget's
                            // Initialize has run.
                            if (parentIndex > -1) {
                                Point p = new Point(x,y);
                                // Converts the definition's x, y through ClientPointToControl
                                // before X and Y are set.
                                Point p2 = WidgetSharedLibrary.ClientPointToControl(p, c);
                                WidgetSharedLibrary.set_Attribute(widg, "X", p2.X);
                                int pdmAdjust = 0;
                                // The menu height is subtracted only when the widget's container
                                // holds a CustomMenuStrip. For example, with m_pdmAdjust 24 a
                                // converted Y of 30 becomes 6.
                                foreach (Control s in c.Parent.Controls) {
                                    if (s.GetType() == typeof(CustomMenuStrip)) pdmAdjust = m_pdmAdjust;
                                }
                                WidgetSharedLibrary.set_Attribute(widg, "Y", p2.Y - pdmAdjust);
                            } else {
                                // A top-level widget places its hosting form at x, y, not the
                                // widget itself.
                                wForm.Location = new Point(x, y);
                            }
                        }
                        widg.SysID = widgetID;
                        widg.ID = createID;
                        BPWSysSetEvents(widgetID, createID);
                        // The full name comes back from the list at this widget's index, so it is
                        // registered as "parent/name" and not as the short name from the line.
                        controlName = m_myWidgetList[widgNumber];
                        WidgetManagement.AddNamedWidget(controlName, createID, widg, widgetID);
                    }
                }
            }
            catch (Exception ex) {
                WidgetManagement.Report_Error(Errors.ERR_BPLUS_BADWIDGET);
            }
            return widg;
        }
        /// <summary>
        /// The line is "length:name value". Spaces are removed from the name and the value is
        /// trimmed, so "7:CAPTION 5:Hello" gives name "CAPTION" and value "5:Hello". How the value
        /// is parsed depends on the runtime type of the widget's current value, and a null current
        /// value means nothing is set.
        /// </summary>
        private void ProcessAttributes(IWidget widget, string definition) {
            string name, att;
            int definition_size, index;
            int starting_index = 0;

            index = definition.IndexOf(':');
            definition_size = 0;
            name = null;
            att = null;
            if (int.TryParse(definition.Substring(starting_index, index - starting_index), out definition_size)) {
                starting_index = index + 1;
                name = definition.Substring(starting_index, definition_size).Replace(" ","");
                starting_index += definition_size;
                att = definition.Substring(starting_index).Trim();
            }
            if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(att)) {
                object o = WidgetSharedLibrary.get_Attribute(widget,name);
                if (o != null) {
                    Type t = o.GetType();
                    //  Handle different object types
                    if (t.BaseType == typeof(System.Enum)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, int.Parse(att));
                        return;
                    }
                    if (t == typeof(bool)) {
                        bool a = false;
                        // Only the exact text "1" is true. Any other value, including "2" or
                        // "true", sets false.
                        if (string.Compare(att, "1", false) == 0) {
                            a = true;
                        }
                        WidgetSharedLibrary.set_Attribute(widget, name, a);
                        return;
                    }
                    if (t == typeof(double)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, double.Parse(att));
                        return;
                    }
                    if (t == typeof(int)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, int.Parse(att));
                        return;
                    }
                    if (t == typeof(long)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, long.Parse(att));
                        return;
                    }
                    if (t == typeof(Complex_Number)) {
                        Complex_Number r;
                        string[] parms = att.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                        r.r = double.Parse(parms[0]);
                        r.i = double.Parse(parms[1]);
                        WidgetSharedLibrary.set_Attribute(widget, name, r);
                        return;
                    }
                    if (t == typeof(string)) {
                        // Drops everything up to the first ':', so "5:Hello" sets "Hello". The
                        // length prefix itself is not checked.
                        WidgetSharedLibrary.set_Attribute(widget, name, att.Substring(att.IndexOf(":") + 1));
                        return;
                    }
                    if (t == typeof(int[])) {
                        int[] a = ParseIntegerArray(att);
                        WidgetSharedLibrary.set_Attribute(widget, name, a);
                        return;
                    }
                    if (t == typeof(string[])) {
                        string[] a = ParseStringArray(att);
                        if (a.Length > 0) {
                            WidgetSharedLibrary.set_Attribute(widget, name, a);
                        }
                        return;
                    }
                    if (t == typeof(double[])) {
                        double[] a = ParseDoubleArray(att);
                        WidgetSharedLibrary.set_Attribute(widget, name, a);
                        return;
                    }
                    if (t == typeof(Font)) {
                        Font newFont = ParseFontDefinition(att);
                        WidgetSharedLibrary.set_Attribute(widget, name, newFont);
                        return;
                    }
                    if (t == typeof(System.Drawing.Color)) {
                        int penNumber;
                        // The number after ':' is a Screen Builder pen number, turned into a Color
                        // by ScreenBuilderGetColor. A number that does not parse leaves the
                        // attribute unchanged.
                        if (int.TryParse(att.Substring(att.IndexOf(":") + 1), out penNumber)) {
                            Color c = WidgetSharedLibrary.ScreenBuilderGetColor(penNumber);
                            WidgetSharedLibrary.set_Attribute(widget, name, c);
                        }
                        return;
                    }
                    // The wrapper types are read as the Screen Builder writes them: an array is a
                    // count, a space and its elements; a single value is "length:text".
                    bool isArray = att.IndexOf(' ') >= 0 && att.IndexOf(' ') < att.IndexOf(':');
                    if (t == typeof(NumberOrString[])) {
                        List<NumberOrString> l = new List<NumberOrString>();
                        // This array type is always parsed as a string array. Each element is
                        // wrapped as a NumberOrString.
                        foreach (string s in ParseStringArray(att)) l.Add(new NumberOrString(s));
                        WidgetSharedLibrary.set_Attribute(widget, name, l.ToArray());
                        return;
                    }
                    if (t == typeof(StringOrStringArray)) {
                        if (isArray) WidgetSharedLibrary.set_Attribute(widget, name, new StringOrStringArray(ParseStringArray(att)));
                        else WidgetSharedLibrary.set_Attribute(widget, name, new StringOrStringArray(att.Substring(att.IndexOf(":") + 1)));
                        return;
                    }
                    if (t == typeof(NumberOrString)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, new NumberOrString(att.Substring(att.IndexOf(":") + 1)));
                        return;
                    }
                    if (t == typeof(IntegerOrIntegerArray)) {
                        IntegerOrIntegerArray ia = new IntegerOrIntegerArray();
                        // An array fills the a field and a single value fills n. Only one of the
                        // two is set for a given line.
                        if (isArray) ia.a = ParseIntegerArray(att);
                        else ia.n = int.Parse(att.Substring(att.IndexOf(":") + 1));
                        WidgetSharedLibrary.set_Attribute(widget, name, ia);
                        return;
                    }
                    if (t == typeof(Number)) {
                        WidgetSharedLibrary.set_Attribute(widget, name, new Number(att.Substring(att.IndexOf(":") + 1)));
                        return;
                    }
                }

            }
        }
        
        
        
        /// <summary>
        /// The value is "count records", where each record is "length:text" followed by one
        /// separator. A record is cut by its length, so the text may hold spaces or colons. When a
        /// line runs out before the count is reached, the next line is read through
        /// ReadAnotherLine.
        /// </summary>
        private string [] ParseStringArray(string attributeLine) {
            int nRecords, reclen, index;
            int starting_index;
            List<string> list = new List<string>();
            string buffer;
            
            reclen = 0;
            starting_index = 0;
            index = attributeLine.IndexOf(' ');
            nRecords = int.Parse(attributeLine.Substring(starting_index, index));
            starting_index = 0;
            int i = 0;
            buffer = attributeLine.Substring(index + 1);
            while (i < nRecords) {
                if (i > 0) {
                    buffer = ReadAnotherLine();
                    if (buffer == null) break;
                }
                starting_index = 0;
                while (i < nRecords) {              
                    index = buffer.IndexOf(':');
                    if (index < 0) break;
                    reclen = int.Parse(buffer.Substring(0, index));
                    starting_index = index + 1;
                    // Tracing "2 3:abc 2:de": the buffer is "3:abc 2:de", the first record is
                    // "abc", and starting_index becomes 2 + 3 + 1 = 6. That leaves "2:de" for the
                    // second record.
                    string s = buffer.Substring(starting_index, reclen);
                    list.Add(s);
                    i++;
                    starting_index += reclen + 1;
                    // The current line is used up, so the outer loop reads the next one for the
                    // remaining records.
                    if (starting_index >= buffer.Length) break;
                    buffer = buffer.Substring(starting_index);
                }
            }
            return list.ToArray();
        }
        /// <summary>
        /// The value is "count" followed by space-separated "length:value" tokens, and only the
        /// part after each ':' is kept. Every token on a line is added. Further lines are read
        /// through ReadAnotherLine until at least count values are collected, so "3 1:5 2:10" takes
        /// 5 and 10 and reads one more line.
        /// </summary>
        private int[] ParseIntegerArray(string attributeLine) {
            List<int> list = new List<int>();
            string[] parm;
            int nRecords, reclen;
            int index, starting_index;

            starting_index = 0;
            index = attributeLine.IndexOf(' ');
            nRecords = int.Parse(attributeLine.Substring(starting_index, index));
            starting_index = 0;
            int nIndex = 0;
            int i = 0;
            string buffer = attributeLine.Substring(index + 1);
            {
                parm = buffer.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                nIndex = parm.Length;
            }
            while (i < nRecords) {
                if (i > 0) {
                    buffer = ReadAnotherLine();
                    if (buffer != null) {
                        {
                            parm = buffer.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                            nIndex = parm.Length;
                        }                
                    }
                }
                int val;
                for (int j = 0; j <= nIndex - 1; j++) {
                    index = parm[j].IndexOf(':');
                    reclen = int.Parse(parm[j].Substring(0, index));
                    val = int.Parse(parm[j].Substring(index + 1));
                    list.Add(val);
                    i++;
                }
            }
            return list.ToArray();
        }
        /// <summary>
        /// Uses the same layout and line continuation as ParseIntegerArray, but each value after
        /// ':' is parsed as a double.
        /// </summary>
        private double[] ParseDoubleArray(string attributeLine) {
            List<double> list = new List<double>();
            string[] parm;
            int nRecords, reclen;
            int index, starting_index;

            starting_index = 0;
            index = attributeLine.IndexOf(' ');
            nRecords = int.Parse(attributeLine.Substring(starting_index, index));
            starting_index = 0;
            int nIndex = 0;
            int i = 0;
            string buffer = attributeLine.Substring(index + 1);
            {
                parm = buffer.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                nIndex = parm.Length;
            }
            while (i < nRecords) {
                if (i > 0) {
                    buffer = ReadAnotherLine();
                    if (buffer != null) {
                        {
                            parm = buffer.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                            nIndex = parm.Length;
                        }
                    }
                }
                double val;
                for (int j = 0; j <= nIndex - 1; j++) {
                    index = parm[j].IndexOf(':');
                    reclen = int.Parse(parm[j].Substring(0, index));
                    val = double.Parse(parm[j].Substring(index + 1));
                    list.Add(val);
                    i++;
                }
            }
            return list.ToArray();
        }
        /// <summary>
        /// The value is "length:N BY size" with optional ",flags". For example "14:8 BY 16,BOLD"
        /// gives a 16-pixel bold font. Flags are found by substring, so "BOLD,ITALIC" sets both.
        /// </summary>
        private Font ParseFontDefinition(string attributeLine) {
            bool bBold, bItalic, bUnderLine, kana;
            FontFamily newFontFamily;
            byte newCharSet;
            int size_in_pixels;
            int starting_index;
            Font newFont;
            int index;
            FontStyle newFontStyle;
            string fontName;

            int nChars = 0;
            size_in_pixels = 0;
            bBold = false;
            bItalic = false;
            bUnderLine = false;
            kana = false;
            fontName = string.Empty;
            starting_index = 0;

            // Parse font description and return Font.
            index = attributeLine.IndexOf(':');
            nChars = int.Parse(attributeLine.Substring(0, index));                     // Number of chars on line
            fontName = attributeLine.Substring(index + 1);                          // Font

            index = fontName.IndexOf(" BY ");
            nChars = int.Parse(fontName.Substring(0, index));
            starting_index = index + 4;
            index = fontName.IndexOf(",");
            // Without a comma, everything after " BY " is the size and no style flags apply.
            if (index < 0) size_in_pixels = int.Parse(fontName.Substring(starting_index));     // Size
            else {
                size_in_pixels = int.Parse(fontName.Substring(starting_index, index - starting_index));
                fontName = fontName.Substring(index + 1);              // Bold|Italic|UnderLine|Kana

                bUnderLine = fontName.Contains("UNDERLINE");
                bBold = fontName.Contains("BOLD");
                bItalic = fontName.Contains("ITALIC");
                if (fontName.Contains("KATAKANA")) kana = true;
            }

            // Build the new object.
            newFontStyle = FontStyle.Regular;
            if (bBold) {
                newFontStyle = newFontStyle | FontStyle.Bold;
            }
            if (bUnderLine) {
                newFontStyle = newFontStyle | FontStyle.Underline;
            }
            if (bItalic) {
                newFontStyle = newFontStyle | FontStyle.Italic;
            }

            // The character set is 128 when the flags contain "KATAKANA", and 0 otherwise.
            newCharSet = 0;
            if (kana) newCharSet = 128;
            // The family is always the generic sans serif, whatever the file holds.
            // GraphicsUnit.Pixel makes the parsed size a pixel height, not a point size.
            newFontFamily = new FontFamily(GenericFontFamilies.SansSerif);
            newFont = new Font(newFontFamily, size_in_pixels, newFontStyle, GraphicsUnit.Pixel, newCharSet);
            return newFont;
        }
        public void Initialize() {
        }
        #endregion
    }
}
