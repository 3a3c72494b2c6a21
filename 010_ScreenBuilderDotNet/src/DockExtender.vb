Namespace ControlExtenders

    ''' <summary>
    ''' A pane of the main window that DockExtender shows and hides.
    ''' </summary>
    Public Interface IFloaty
        Property Text() As String
        Property DockOnInside() As Boolean
        Property DockOnHostOnly() As Boolean
        Event Hidden As EventHandler
        Event Shown As EventHandler
    End Interface

    ''' <summary>
    ''' Keeps the docked panes of a host control: each pane with its bar, whose button closes it,
    ''' and the splitter beside it, which is hidden and shown with the pane.
    ''' </summary>
    Public Class DockExtender
        Private m_host As Control
        ''' <summary>
        ''' Holds the panes in the order Attach adds them. Find searches them in that order.
        ''' </summary>
        Private m_floaties As New List(Of Floaty)

        Public Sub New(ByVal host As Control)
            m_host = host
        End Sub

        ''' <summary>
        ''' Nothing stops the same container from being attached twice. Show and Hide then reach
        ''' only the first Floaty made for it.
        ''' </summary>
        Public Function Attach(ByVal container As Control, ByVal dragBar As Control, ByVal splitter As Splitter) As IFloaty
            Dim f As New Floaty(Me, container, splitter)
            m_floaties.Add(f)
            ' The bar's button is the pane's close button.
            Dim bar As ToolStrip = TryCast(dragBar, ToolStrip)
            ' Only the bar's first item gets the close handler. A bar that is not a ToolStrip, or
            ' has no items, leaves the pane with no close button.
            If bar IsNot Nothing AndAlso bar.Items.Count > 0 Then
                AddHandler bar.Items(0).Click, AddressOf f.CloseClicked
            End If
            Return f
        End Function

        Public Sub Show(ByVal container As Control)
            ' A container that was never attached makes Find return Nothing, and SetVisible then
            ' throws. Hide behaves the same way.
            Find(container).SetVisible(True)
        End Sub

        Public Sub Hide(ByVal container As Control)
            Find(container).SetVisible(False)
        End Sub

        ''' <summary>
        ''' Compares by reference, so only the exact control passed to Attach matches.
        ''' </summary>
        Private Function Find(ByVal container As Control) As Floaty
            For Each f As Floaty In m_floaties
                If f.Container Is container Then
                    Return f
                End If
            Next
            Return Nothing
        End Function

        Private Class Floaty
            Implements IFloaty

            Public Container As Control
            Private m_owner As DockExtender
            Private m_splitter As Splitter
            Private m_text As String
            Private m_dockOnInside As Boolean
            Private m_dockOnHostOnly As Boolean

            Public Event Hidden As EventHandler Implements IFloaty.Hidden
            Public Event Shown As EventHandler Implements IFloaty.Shown

            Public Sub New(ByVal owner As DockExtender, ByVal container As Control, ByVal splitter As Splitter)
                m_owner = owner
                ' A public field that Find compares against. Changing it after Attach breaks the
                ' lookup for the old control.
                Me.Container = container
                m_splitter = splitter
            End Sub

            ' The bar's button: hides the pane the way DockExtender.Hide does.
            Public Sub CloseClicked(ByVal sender As Object, ByVal e As EventArgs)
                ' Goes through the owner rather than calling SetVisible directly, so a close click
                ' also raises Hidden.
                m_owner.Hide(Container)
            End Sub

            Public Sub SetVisible(ByVal visible As Boolean)
                Container.Visible = visible
                ' The splitter follows the pane. Otherwise an empty splitter would be left beside
                ' a hidden pane.
                m_splitter.Visible = visible
                ' The events are raised after both Visible flags are set, so handlers already see
                ' the new state.
                If visible Then
                    RaiseEvent Shown(Me, EventArgs.Empty)
                Else
                    RaiseEvent Hidden(Me, EventArgs.Empty)
                End If
            End Sub

            ''' <summary>
            ''' Only stored. Nothing in DockExtender reads Text, DockOnInside or DockOnHostOnly.
            ''' </summary>
            Public Property Text() As String Implements IFloaty.Text
                Get
                    Return m_text
                End Get
                Set(ByVal value As String)
                    m_text = value
                End Set
            End Property

            Public Property DockOnInside() As Boolean Implements IFloaty.DockOnInside
                Get
                    Return m_dockOnInside
                End Get
                Set(ByVal value As Boolean)
                    m_dockOnInside = value
                End Set
            End Property

            Public Property DockOnHostOnly() As Boolean Implements IFloaty.DockOnHostOnly
                Get
                    Return m_dockOnHostOnly
                End Get
                Set(ByVal value As Boolean)
                    m_dockOnHostOnly = value
                End Set
            End Property
        End Class

    End Class

End Namespace
