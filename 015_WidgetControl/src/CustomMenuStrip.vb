' A menu strip that differs from MenuStrip only by using CustomToolStripControlDesigner at design
' time.
Imports System.ComponentModel
Imports System.Windows.Forms

<Designer(GetType(CustomToolStripControlDesigner))> _
Public Class CustomMenuStrip
    Inherits MenuStrip
End Class
