' Tests of Battery.Widget called as a widget host calls it, with a battery folder that each test writes.
Public Class WidgetTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own freshly created folder under the temp directory, and Dispose
    ''' removes it with its contents.
    ''' </summary>
    ReadOnly TempFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    ReadOnly HostColor As Color = Color.Blue
    ReadOnly Position As New Rectangle(0, 0, 100, 50)

    Public Sub New()
        ' The variable is process-wide, so the battery status read during every widget call comes
        ' from files this test writes.
        Environment.SetEnvironmentVariable("POWER_SUPPLY", TempFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(TempFolder, True)
    End Sub

    ' Runs Action, closing each message box it shows, and returns the boxes' titles.
    Private Function BoxesShown(Action As Action) As List(Of String)
        Dim Titles As New List(Of String)
        ' Ticks every 100 ms while Action runs; each tick records the title of every open form and
        ' closes it, so a shown box cannot block the test.
        Using Closer As New Timer With {.Interval = 100}
            AddHandler Closer.Tick, Sub()
                                        ' Copied to an array first, because closing a form removes
                                        ' it from OpenForms during the loop.
                                        For Each Box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                            Titles.Add(Box.Text)
                                            Box.Close()
                                        Next
                                    End Sub
            Closer.Start()
            Action()
        End Using
        ' An empty list means Action showed no box; tests compare against exact lists of titles.
        Return Titles
    End Function

    ' A widget loaded from the build output's folder, where gfx/ lies, with the battery at Percent.
    Private Function Loaded(Percent As Integer, Status As String) As Battery.Widget
        ' Written before the widget exists, each file ending in a line feed.
        IO.File.WriteAllText(IO.Path.Combine(TempFolder, "capacity"), Percent & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(TempFolder, "status"), Status & vbLf)
        Dim W As New Battery.Widget
        ' The build output folder is used because the art must lie beside settings.xml; loading
        ' must show no error box.
        Assert.Empty(BoxesShown(Sub() W.LoadWidget(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.xml"))))
        Return W
    End Function

    ' Draws the widget onto a 100x50 bitmap filled with the host's colour.
    Private Function Draw(W As Battery.Widget) As Bitmap
        Dim Target As New Bitmap(100, 50)
        Using g As Graphics = Graphics.FromImage(Target)
            ' Filling with the host colour first lets the tests tell uncovered pixels apart, such
            ' as (0,0) and (80,40).
            g.Clear(HostColor)
            Assert.Empty(BoxesShown(Sub() W.DrawWidget(g, "Battery", Position, New ImageAttributes, 0)))
        End Using
        Return Target
    End Function

    Private Function DrawLevel(Percent As Integer, Status As String) As Bitmap
        Return Draw(Loaded(Percent, Status))
    End Function

    Private Function IsColor(Target As Bitmap, x As Integer, y As Integer, Expected As Color) As Boolean
        ' ARGB values are compared because Color equality also compares names, so Color.Blue would
        ' not equal the same colour read back from a bitmap.
        Return Target.GetPixel(x, y).ToArgb() = Expected.ToArgb()
    End Function

    ' The bar's width: the run of BarColor pixels along y=40, below the text, from x=3.
    Private Function BarWidth(Target As Bitmap, BarColor As Color) As Integer
        ' If pixels 3 to 47 are BarColor and pixel 48 is not, the loop stops at x=48 and returns
        ' 45, the width the first test expects at 50%.
        Dim x As Integer = 3
        While x < 100 AndAlso IsColor(Target, x, 40, BarColor)
            x += 1
        End While
        Return x - 3
    End Function

    ' The text's pixels: the near-white ones.
    Private Function TextPixels(Target As Bitmap) As Point()
        ' The index covers the 100x50 bitmap row by row: i=4321 gives x=21, y=43. A pixel counts
        ' as text only when all three channels are at least 192.
        Return (From i In Enumerable.Range(0, 5000) Let c = Target.GetPixel(i Mod 100, i \ 100)
                Where c.R >= 192 AndAlso c.G >= 192 AndAlso c.B >= 192 Select New Point(i Mod 100, i \ 100)).ToArray()
    End Function

    <Fact>
    Public Sub LoadThenDrawShowsTheLevelFromItsFolder()
        Dim Target As Bitmap = DrawLevel(50, "Discharging")
        Assert.Equal(45, BarWidth(Target, Color.Yellow))
        Assert.True(IsColor(Target, 0, 0, HostColor))
        Assert.True(IsColor(Target, 80, 40, HostColor))
        ' Text centred horizontally puts the average x of its pixels near 50.
        Assert.InRange(TextPixels(Target).Average(Function(p) p.X), 48, 52)
        Assert.Contains(Color.Black.ToArgb(), Enumerable.Range(0, 5000).Select(Function(i) Target.GetPixel(i Mod 100, i \ 100).ToArgb()))
    End Sub

    <Fact>
    Public Sub LoadWithoutArtShowsTheLoadError()
        Dim W As New Battery.Widget
        ' The temporary folder has no art beside settings.xml, so loading reports exactly one
        ' error box.
        Assert.Equal({"Load Widget Error"}, BoxesShown(Sub() W.LoadWidget(IO.Path.Combine(TempFolder, "settings.xml"))))
    End Sub

    <Fact>
    Public Sub BarColourFollowsTheLevel()
        ' The pairs sit on both sides of each colour change: red at 19, yellow from 20 to 59, lime
        ' from 60.
        Assert.True(BarWidth(DrawLevel(19, "Discharging"), Color.Red) > 0)
        Assert.True(BarWidth(DrawLevel(20, "Discharging"), Color.Yellow) > 0)
        Assert.True(BarWidth(DrawLevel(59, "Discharging"), Color.Yellow) > 0)
        Assert.True(BarWidth(DrawLevel(60, "Discharging"), Color.Lime) > 0)
    End Sub

    <Fact>
    Public Sub ChargingSweepsTheBarAndSaysSo()
        Dim Target As Bitmap = DrawLevel(80, "Charging")
        ' Charging accepts any lime width from 1 to 71 pixels rather than one exact value.
        Assert.InRange(BarWidth(Target, Color.Lime), 1, 71)
        Dim Text As Point() = TextPixels(Target), LevelText As Point() = TextPixels(DrawLevel(80, "Discharging"))
        ' Compared with the plain level text, the charging text must start further left and reach
        ' lower.
        Assert.True(Text.Min(Function(p) p.X) < LevelText.Min(Function(p) p.X) AndAlso Text.Max(Function(p) p.Y) > LevelText.Max(Function(p) p.Y))
    End Sub

    <Fact>
    Public Sub TapOpensThePowerSettings()
        Dim Bin As String = IO.Directory.CreateDirectory(IO.Path.Combine(TempFolder, "bin")).FullName
        Dim Record As String = IO.Path.Combine(TempFolder, "applet")
        Dim Path As String = Environment.GetEnvironmentVariable("PATH")
        Dim W As New Battery.Widget
        Dim Tap As Action = Sub() W.ClickOnWidget(Position, New Point(10, 10))
        Try
            ' PATH holds only the empty bin folder, so the first tap finds no ctlpnl and shows
            ' Click Widget Error.
            Environment.SetEnvironmentVariable("PATH", Bin)
            Assert.Equal({"Click Widget Error"}, BoxesShown(Tap))
            ' The script writes its arguments to a .part file and then moves it into place, so the
            ' poll below never reads a half-written record.
            IO.File.WriteAllText(Bin & "/ctlpnl", "#!/bin/sh" & vbLf & "echo ""$*"" > " & Record & ".part && /bin/mv " & Record & ".part " & Record & vbLf)
            Process.Start("/bin/chmod", "+x " & Bin & "/ctlpnl").WaitForExit()
            Assert.Empty(BoxesShown(Tap))
        Finally
            ' Restored even when an assertion fails, because PATH is process-wide.
            Environment.SetEnvironmentVariable("PATH", Path)
        End Try
        ' The launched script runs apart from the test, so the record is polled every 50 ms for up
        ' to 10 seconds.
        Dim Deadline As Date = Now.AddSeconds(10)
        While Not IO.File.Exists(Record) AndAlso Now < Deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal("cplmain.cpl,3", IO.File.ReadAllText(Record).Trim())
    End Sub

    <Fact>
    Public Sub DimensionIsTheWidgetsSizeInAnyCase()
        Dim W As Battery.Widget = Loaded(50, "Discharging")
        ' Names match regardless of case, the sizes equal the 100x50 drawing area, and an unknown
        ' name gives 0.
        Assert.Equal(100, W.GetDimension("Width"))
        Assert.Equal(50, W.GetDimension("HEIGHT"))
        Assert.Equal(0, W.GetDimension("depth"))
    End Sub

    <Fact>
    Public Sub ScrollChangesNothing()
        Dim W As Battery.Widget = Loaded(50, "Discharging")
        Assert.Empty(BoxesShown(Sub() W.ScrollWidget(120)))
        Assert.Equal(45, BarWidth(Draw(W), Color.Yellow))
    End Sub

    <Fact>
    Public Sub DisposeFreesTheBitmaps()
        Dim W As Battery.Widget = Loaded(50, "Discharging")
        ' Drawing once first means DisposeWidget frees bitmaps that have been used.
        Draw(W)
        W.DisposeWidget()
        Assert.Equal({"Draw Widget Error"}, BoxesShown(Sub() W.DrawWidget(Graphics.FromImage(New Bitmap(100, 50)), "Battery", Position, New ImageAttributes, 0)))
    End Sub
End Class
