/*
 * Wraps the Windows Forms WebBrowser as a widget whose settings can be read and written by name.
 * Attribute access by name, dialog geometry, title, system menu and window flags go through
 * WidgetSharedLibrary with this control passed in. Browser-specific settings map directly onto the
 * base WebBrowser members. ICustomTypeDescriptor passes every query to TypeDescriptor, and the
 * property lists are cut down to the names in VisibleProperties, so a property grid shows only
 * those.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Drawing.Design;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using WidgetControl;

namespace WWebBrowser {
  [ToolboxBitmap(typeof(System.Windows.Forms.WebBrowser))]
  [Designer(typeof(WidgetControl.CustomControlDesigner))]
  public class WWebBrowser : System.Windows.Forms.WebBrowser, ICustomTypeDescriptor, WidgetControl.IWidget, WidgetControl.IGenericAttributes, WidgetControl.IDialogAttributes {
    /// <summary>
    /// Fields are set before the properties below run. Height, Width and Title here are the hiding
    /// properties of this class, so they go to the WidgetSharedLibrary dialog setters and not to
    /// Control.Height or Control.Width.
    /// </summary>
    public WWebBrowser() {
      m_ID = 0;
      m_SysID = 0;
      m_hFont = IntPtr.Zero;
      // Acts as a whitelist for FilterProperties. A name only shows up if a public browsable
      // property with that exact name exists. FontSize is listed and shown, but FONTS is not
      // listed, so it stays hidden. Name is listed yet is marked Browsable(false), so it is still
      // dropped.
      VisibleProperties = new string[] { "Background", "Border", "Closeable", "DropAllowed", "EnableScrollBars", "FontSize", "CanGoBack", "CanGoForward", "Columns", "GoBack", "GoForward", "GoHome", "Height", "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", "Maximizable", "Minimizable", "Movable", "NavigationAllowed", "Pen", "Resizable", "Rows", "StackingOrder", "SuppressScriptErrors", "SystemMenu", "SystemMenuCount", "SystemMenuEvent", "Title", "UserData", "Version", "WebUrl", "WebPageText", "Width", "X", "Y", "Visible", "Location", "Size", "Name" };

      m_border = true;
      m_helpFile = "";
      m_helpTopic = "";
      m_userData = "";
      m_Visible = true;
      m_url = "";

      Height = 300;
      Width = 150;
      Title = "WEBBROWSER";
      this.AutoSize = true;
      this.ScriptErrorsSuppressed = true;
    }
    /// <summary>
    /// The constructor does not call this, so callers must invoke it to get system colours, the
    /// title "WebBrowser" in place of the constructor's "WEBBROWSER", and Border set to true.
    /// </summary>
    public void Initialize() {
      base.BackColor = System.Drawing.SystemColors.Control;
      base.ForeColor = System.Drawing.SystemColors.ControlText;
      Title = "WebBrowser";
      Border = true;
    }
    private System.Windows.Forms.Form ImmediateParentForm {
      get {
        return FindForm();
      }
    }
    
    private short m_ID;
    public short ID {
      get {
        return m_ID;
      }
      set {
        m_ID = value;
      }
    }
    
    private short m_SysID;
    public short SysID {
      get {
        return m_SysID;
      }
      set {
        m_SysID = value;
      }
    }
    
    /// <summary>
    /// Attribute access by name is handed to the shared library along with this instance, so it
    /// works on the public properties of this class.
    /// </summary>
    public object get_Attribute(string name) {
      return WidgetSharedLibrary.get_Attribute(this, name);
    }
    public void set_Attribute(string name, object value) {
      WidgetSharedLibrary.set_Attribute(this, name, value);
    }
    
    public System.Type get_AttributeType(string name) {
      return WidgetSharedLibrary.get_AttributeType(this, name);
    }
    public bool get_HasAttribute(string name) {
      return WidgetSharedLibrary.get_HasAttribute(this, name);
    }
    
    private string[] VisibleProperties;
    
    /// <summary>
    /// Returns the whitelist array itself rather than a copy. Changing its elements changes what
    /// FilterProperties lets through.
    /// </summary>
    public string[] PropertyNames {
      get {
        return VisibleProperties;
      }
    }
    
    // behavior
    public static bool CreatesWindow {
      get {
        return true;
      }
    }
    
    public Errors AddToParent(object parent) {
      return Errors.ERR_BPLUS_NOTIMPLEMENTED;
    }
    public static string WidgetName {
      get {
        return "WebBrowser";
      }
    }
    
    private IntPtr m_hFont;  // keep to call WidgetCreateFont() for changes
    
    // appearance
    public string FONTS {
      get {
        return WidgetManagement.WidgetGetFontSpec(m_hFont);
      }
      set {
        this.Font = WidgetControl.WidgetManagement.WidgetCreateFont(value, ref m_hFont);
      }
    }
    public string FontSize {
      get {
        return this.FONTS;
      }
      set {
        this.FONTS = value;
      }
    }
    /// <summary>
    /// Passes straight through to the base Font. FONTS and FontSize are the way to set it from a
    /// spec string.
    /// </summary>
    public override System.Drawing.Font Font {
      get {
        return base.Font;
      }
      set {
        base.Font = value;
      }
    }
    #region ICustomTypeDescriptor explicit interface definitions
    // Most members of the ICustomTypeDescriptor interface are handled by the
    // TypeDescriptor object. We just pass the calls on to that object.
    // From : http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpguide/html/cpconextendingdesign-timeenvironmentpropertybrowser.asp
    private PropertyDescriptorCollection FilterProperties(PropertyDescriptorCollection pdc) {
      // Collect the names of the visible properties
      var visibleNames = new List<string>();
      // Copies the array into a List so that Contains can be used for the name checks below.
      foreach (var name in VisibleProperties) {
        visibleNames.Add(name);
      }
      // Create a new collection object PropertyDescriptorCollection
      var filtered = new PropertyDescriptorCollection(new PropertyDescriptor[0]);
      foreach (PropertyDescriptor propertyDescriptor in pdc) {
        // For each property descriptor in the control collection verify
        // that its name is in the list of visible properties.
        // Also, filter out any properties that have been marked Browsable(false)
        if ((visibleNames.Contains(propertyDescriptor.Name) && propertyDescriptor.IsBrowsable) && !filtered.Contains(propertyDescriptor)) {
          filtered.Add(propertyDescriptor);
        }
      }
      // If no name matches, the result is an empty collection, not null.
      return filtered;
    }
    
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
    
    public object GetEditor(System.Type editorBaseType) {
      return TypeDescriptor.GetEditor(this, editorBaseType, true);
    }
    
    public EventDescriptorCollection GetEvents() {
      return TypeDescriptor.GetEvents(this, true);
    }
    
    public EventDescriptorCollection GetEvents(Attribute[] attributes) {
      return TypeDescriptor.GetEvents(this, attributes, true);
    }
    
    /// <summary>
    /// Passing true for noCustomTypeDesc makes TypeDescriptor use reflection and skip this
    /// ICustomTypeDescriptor. Without it, these calls would come back here recursively.
    /// </summary>
    public PropertyDescriptorCollection GetProperties() {
      return FilterProperties(TypeDescriptor.GetProperties(this, true));
    }
    
    public PropertyDescriptorCollection GetProperties(Attribute[] attributes) {
      return FilterProperties(TypeDescriptor.GetProperties(this, attributes, true));
    }
    
    /// <summary>
    /// Every descriptor returned above belongs to this control, so it is reported as the owner.
    /// </summary>
    public object GetPropertyOwner(PropertyDescriptor pd) {
      return this;
    }
    #endregion
    public System.Drawing.Color Background {
      get {
        return base.BackColor;
      }
      set {
        base.BackColor = value;
      }
    }
    
    private bool m_border;
    /// <summary>
    /// The value is only stored. Nothing in this class reads it apart from its own getter.
    /// </summary>
    public bool Border {
      get {
        return m_border;
      }
      set {
        m_border = value;
      }
    }
    
    /// <summary>
    /// Reading gives the base Focused state. Writing sets ContainedForm.ApplicationFocus to the
    /// opposite of the value when the parent form is a ContainedForm. False shows the parent form
    /// and focuses the browser. True hides the parent form and calls BPW_FocusHTBasicWindow.
    /// </summary>
    public new bool Focus {
      get {
        return base.Focused;
      }
      set {
        var win = ImmediateParentForm as ContainedForm;
        if (win != null) win.ApplicationFocus = !value;
        if (!value) {
          ImmediateParentForm.Show();
          base.Focus();
        }
        else {
          ImmediateParentForm.Hide();
          WidgetManagement.BPW_FocusHTBasicWindow();
        }
      }
    }
    
    /// <summary>
    /// Hides Control.Height, so any read or write through this type goes through the dialog-height
    /// functions.
    /// </summary>
    public new int Height {
      get {
        return WidgetSharedLibrary.get_DialogHeight(this);
      }
      set {
        WidgetSharedLibrary.set_DialogHeight(this, value);
      }
    }
    
    private string m_helpFile;
    public string HelpFile {
      get {
        return m_helpFile;
      }
      set {
        m_helpFile = value;
      }
    }
    
    private string m_helpTopic;
    public string HelpTopic {
      get {
        return m_helpTopic;
      }
      set {
        m_helpTopic = value;
      }
    }
    
    /// <summary>
    /// Normally the browser's own client height. For a level-0 widget the parent form's client
    /// height is used instead: for example, a form client height of 400 gives 400, whatever the
    /// control's own size.
    /// </summary>
    public int InsideHeight {
      get {
        var height = this.ClientSize.Height;
        if (WidgetSharedLibrary.IsLevel0Widget(this)) {
          height = ImmediateParentForm.ClientSize.Height;
        }
        return height;
      }
    }
    public int InsideWidth {
      get {
        var width = this.ClientSize.Width;
        if (WidgetSharedLibrary.IsLevel0Widget(this)) {
          width = ImmediateParentForm.ClientSize.Width;
        }
        return width;
      }
    }
    
    /// <summary>
    /// Always reads false, and assignments are ignored.
    /// </summary>
    public bool RestoreScreen {
      get {
        return false;
      }
      set {
      }
    }
    
    /// <summary>
    /// The index in the parent's Controls collection, where index 0 is the front of the z-order.
    /// Reads give -1 when there is no parent, and writes are ignored in that case.
    /// </summary>
    public int StackingOrder {
      get {
        if (this.Parent != null) {
          return this.Parent.Controls.IndexOf(this);
        }
        else {
          return -1;
        }
      }
      set {
        if (this.Parent != null) this.Parent.Controls.SetChildIndex(this, value);
      }
    }
    
    private string m_userData;
    public string UserData {
      get {
        return m_userData;
      }
      set {
        m_userData = value;
      }
    }
    
    private const string m_Version = "10.0";
    public string Version {
      get {
        return m_Version;
      }
    }
    
    /// <summary>
    /// At design time, Visible only records the value and returns it back, leaving the real base
    /// visibility unchanged. At run time, reads return base.Visible and writes go through the
    /// shared library.
    /// </summary>
    private bool m_Visible;
    public new bool Visible {
      get {
        if (this.DesignMode) {
          return m_Visible;
        }
        else {
          return base.Visible;
        }
      }
      set {
        m_Visible = value;
        if (!this.DesignMode)
          WidgetSharedLibrary.set_Visible(this, value);
      }
    }
    
    public new int Width {
      get {
        return WidgetSharedLibrary.get_DialogWidth(this);
      }
      set {
        WidgetSharedLibrary.set_DialogWidth(this, value);
      }
    }
    
    /// <summary>
    /// Built from the hiding Width and Height properties, so both parts go through the dialog
    /// functions. The setter applies width first, then height.
    /// </summary>
    public new Size Size {
      get {
        return new Size(Width, Height);
      }
      set {
        Width = value.Width;
        Height = value.Height;
      }
    }
    
    /// <summary>
    /// The position is read and written through the shared library rather than through Control.Left
    /// and Control.Top.
    /// </summary>
    public int X {
      get {
        return WidgetSharedLibrary.get_DialogX(this);
      }
      set {
        WidgetSharedLibrary.set_DialogX(this, value);
      }
    }
    
    public int Y {
      get {
        return WidgetSharedLibrary.get_DialogY(this);
      }
      set {
        WidgetSharedLibrary.set_DialogY(this, value);
      }
    }
    
    public bool Maximizable {
      get {
        return WidgetSharedLibrary.get_Maximizable(this);
      }
      set {
        WidgetSharedLibrary.set_Maximizable(this, value);
      }
    }
    
    public bool Minimizable {
      get {
        return WidgetSharedLibrary.get_Minimizable(this);
      }
      set {
        WidgetSharedLibrary.set_Minimizable(this, value);
      }
    }
    
    public bool Movable {
      get {
        return WidgetSharedLibrary.get_Movable(this);
      }
      set {
        WidgetSharedLibrary.set_Movable(this, value);
      }
    }
    
    public bool Resizable {
      get {
        return WidgetSharedLibrary.get_Resizable(this);
      }
      set {
        WidgetSharedLibrary.set_Resizable(this, value);
      }
    }
    
    public string[] SystemMenu {
      get {
        return WidgetSharedLibrary.get_SystemMenu(this);
      }
      set {
        WidgetSharedLibrary.set_SystemMenu(this, value);
      }
    }
    
    /// <summary>
    /// Single-entry view of SystemMenu. The getter returns the first entry, or an empty string if
    /// the menu is empty. The setter replaces the whole menu: {"A","B"} becomes {"C"} after
    /// assigning "C".
    /// </summary>
    public string S_SYS_MENU {
      get {
        if (SystemMenu.Length == 0) return string.Empty;
        else {
          return SystemMenu[0];
        }
      }
      set {
        var entries = new List<string>();
        entries.Add(value);
        SystemMenu = entries.ToArray();
      }
    }
    
    /// <summary>
    /// An array alias for SystemMenu with no extra processing.
    /// </summary>
    public string[] A_SYS_MENU {
      get {
        return SystemMenu;
      }
      set {
        SystemMenu = value;
      }
    }
    
    /// <summary>
    /// Read-only; the count comes from the shared library.
    /// </summary>
    public int SystemMenuCount {
      get {
        return WidgetSharedLibrary.get_SystemMenuCount(this);
      }
    }
    public int SystemMenuEvent {
      get {
        return WidgetSharedLibrary.get_SystemMenuEvent(this);
      }
    }
    
    public string Title {
      get {
        return WidgetSharedLibrary.get_DialogTitle(this);
      }
      set {
        WidgetSharedLibrary.set_DialogTitle(this, value);
      }
    }
    
    public bool Closeable {
      get {
        return WidgetSharedLibrary.get_Closable(this);
      }
      set {
        WidgetSharedLibrary.set_Closable(this, value);
      }
    }
    
    public int Columns {
      get {
        return WidgetSharedLibrary.get_DialogColumns(this);
      }
      set {
        WidgetSharedLibrary.set_DialogColumns(this, value);
      }
    }
    /// <summary>
    /// Maps to ForeColor, with a custom colour editor and name converter for the property grid.
    /// </summary>
    [Editor(typeof(PhysicalPenColorUITypeEditor), typeof(UITypeEditor))]
    [TypeConverter(typeof(ColorNameTypeConverter))]
    [Category("Appearance")]
    public System.Drawing.Color Pen {
      get {
        return this.ForeColor;
      }
      set {
        this.ForeColor = value;
      }
    }
    public int Rows {
      get {
        return WidgetSharedLibrary.get_DialogRows(this);
      }
      set {
        WidgetSharedLibrary.set_DialogRows(this, value);
      }
    }
    private string m_url;
    /// <summary>
    /// Assigning navigates at once. The getter returns the last assigned string, not the browser's
    /// current Url after links are followed.
    /// </summary>
    public string WebUrl {
      get {
        return m_url;
      }
      set {
        m_url = value;
        this.Navigate(m_url);
      }
    }
    
    public bool SuppressScriptErrors {
      get {
        return this.ScriptErrorsSuppressed;
      }
      set {
        this.ScriptErrorsSuppressed = value;
      }
    }
    
    public bool NavigationAllowed {
      get {
        return this.AllowNavigation;
      }
      set {
        this.AllowNavigation = value;
      }
    }
    
    public bool DropAllowed {
      get {
        return this.AllowDrop;
      }
      set {
        this.AllowDrop = value;
      }
    }
    
    public bool EnableScrollBars {
      get {
        return this.ScrollBarsEnabled;
      }
      set {
        this.ScrollBarsEnabled = value;
      }
    }
    /// <summary>
    /// Assigning replaces the loaded page with this HTML text. Reading returns the current document
    /// text.
    /// </summary>
    public string WebPageText {
      get {
        return this.DocumentText;
      }
      set {
        this.DocumentText = value;
      }
    }
    public new bool CanGoBack {
      get {
        return base.CanGoBack;
      }
    }
    public new bool CanGoForward {
      get {
        return base.CanGoForward;
      }
    }
    /// <summary>
    /// Write-only triggers. Any assignment, true or false, performs the navigation and the value is
    /// ignored. This lets set_Attribute by name invoke the action.
    /// </summary>
    public new bool GoBack {
      set {
        base.GoBack();
      }
    }
    public new bool GoForward {
      set {
        base.GoForward();
      }
    }
    public new bool GoHome {
      set {
        base.GoHome();
      }
    }
    /// <summary>
    /// Returning true for F1 makes it an input key, so the control receives it instead of having it
    /// preprocessed away.
    /// </summary>
    protected override bool IsInputKey(Keys keyData) {
      if (keyData == Keys.F1) {
        return true;
      }
      return base.IsInputKey(keyData);
    }
    /// <summary>
    /// When sited with a non-empty site name, the getter first copies that name into base.Name. The
    /// setter updates both, which keeps the designer name and the control name the same.
    /// </summary>
    [Browsable(false)]
    public new string Name {
      get {
        if (this.Site != null && !string.IsNullOrEmpty(this.Site.Name)) base.Name = this.Site.Name;
        return base.Name;
      }
      set {
        base.Name = value;
        if (this.Site != null)
          this.Site.Name = value;
      }
    }
  }
}
