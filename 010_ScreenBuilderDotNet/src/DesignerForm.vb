''' <summary>
''' The design area of the main window: a HostSurface loaded by a WidgetLoader, blank or from a
''' .scr file, with the surface's view docked inside.
''' </summary>
Public Class DesignerForm
    Inherits UserControl

    Private m_surface As HostSurface
    Private m_loader As WidgetLoader
    Private m_toolbox As BPToolbox

    ''' <summary>
    ''' A blank design form.
    ''' </summary>
    Public Sub New(ByVal grid As PropertyGrid, ByVal toolbox As BPToolbox)
        CreateSurface(grid, toolbox)
        LoadSurface(New WidgetLoader(m_surface, toolbox.ControlToolTypes))
    End Sub

    ''' <summary>
    ''' A design form that LoadFile fills from the file.
    ''' </summary>
    Public Sub New(ByVal grid As PropertyGrid, ByVal toolbox As BPToolbox, ByVal fileName As String)
        CreateSurface(grid, toolbox)
    End Sub

    Private Sub CreateSurface(ByVal grid As PropertyGrid, ByVal toolbox As BPToolbox)
        m_toolbox = toolbox
        m_surface = New HostSurface()
        m_surface.AddService(GetType(PropertyGrid), grid)
        m_surface.AddService(GetType(System.Drawing.Design.IToolboxService), toolbox)
        toolbox.DesignerHost = m_surface.DesignerHost
        toolbox.SetHost(m_surface)
    End Sub

    Public Sub LoadFile(ByVal fileName As String)
        LoadSurface(New WidgetLoader(fileName, m_surface, m_toolbox.ControlToolTypes))
    End Sub

    ''' <summary>
    ''' Undo starts only after loading, so the loaded widgets cannot be undone.
    ''' </summary>
    Private Sub LoadSurface(ByVal loader As WidgetLoader)
        m_loader = loader
        m_surface.BeginLoad(loader)
        MenuItemSelection.Allow(CType(m_surface.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService))
        ToolboxDrop.Accept(m_surface)
        m_surface.UndoEngineInstance.Enabled = True
        Dim view As Control = CType(m_surface.View, Control)
        view.Dock = DockStyle.Fill
        Controls.Add(view)
    End Sub

    Public ReadOnly Property Surface() As HostSurface
        Get
            Return m_surface
        End Get
    End Property

    Public ReadOnly Property Loader() As WidgetLoader
        Get
            Return m_loader
        End Get
    End Property

    ''' <summary>
    ''' The file being designed; empty for a design not saved yet.
    ''' </summary>
    Public Function CurrentFileName() As String
        Return m_surface.ProjectFileName
    End Function

    ''' <summary>
    ''' The grid and the toolbox are taken off the surface first: disposing the surface disposes
    ''' the services it holds, and these two outlive it.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim services As System.ComponentModel.Design.IServiceContainer = CType(m_surface.GetService(GetType(System.ComponentModel.Design.IServiceContainer)), System.ComponentModel.Design.IServiceContainer)
            services.RemoveService(GetType(PropertyGrid))
            services.RemoveService(GetType(System.Drawing.Design.IToolboxService))
            m_surface.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
