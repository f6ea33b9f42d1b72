' Example host: does a widget host's part for Battery.Widget in a plain window, so the widget can be
' started and used off the phone.
Public Class Host
    Inherits Form

    ''' <summary>
    ''' The one widget this form hosts, from load on opening to dispose on closing; every paint,
    ''' click and wheel event is passed on to it.
    ''' </summary>
    Dim WidgetBattery As New Battery.Widget
    Dim IA As New ImageAttributes
    ''' <summary>
    ''' A one-second tick forces a repaint, so the drawn level follows the battery without any user
    ''' input.
    ''' </summary>
    Dim RefreshTimer As New Timer With {.Interval = 1000}

    Public Sub New()
        ' Must run before the next line, which sizes the window from the widget's own width and
        ' height.
        WidgetBattery.LoadWidget(IO.Path.Combine(Application.StartupPath, "settings.xml"))
        ClientSize = New Size(WidgetBattery.GetDimension("width"), WidgetBattery.GetDimension("height"))
        BackColor = Color.SteelBlue
        ' Invalidate only queues a repaint; the drawing itself happens in Host_Paint.
        AddHandler RefreshTimer.Tick, Sub() Invalidate()
        RefreshTimer.Start()
    End Sub

    Private Sub Host_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        WidgetBattery.DrawWidget(e.Graphics, "Battery", ClientRectangle, IA, 0)
    End Sub

    Private Sub Host_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        WidgetBattery.ClickOnWidget(ClientRectangle, e.Location)
    End Sub

    Private Sub Host_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        WidgetBattery.ScrollWidget(e.Delta)
    End Sub

    Private Sub Host_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Stopped before disposal, since a paint after DisposeWidget shows a Draw Widget Error
        ' box, as the tests check.
        RefreshTimer.Stop()
        WidgetBattery.DisposeWidget()
    End Sub

    Public Shared Sub Main()
        Application.Run(New Host)
    End Sub
End Class
