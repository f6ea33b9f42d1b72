' Draws a battery gauge widget into a host-supplied Graphics, using images loaded from a gfx
' folder beside the settings file and battery data read through the Windows Mobile status API and
' a coredll P/Invoke. LoadWidget must run first, because it sets the scale, bitmaps and font that
' DrawWidget relies on. DrawWidget rebuilds a cached 100x50 bitmap at most once per second and
' blits that cache on every call. DisposeWidget frees the bitmaps, and each public member reports
' any exception in a message box instead of throwing.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class Widget
    Dim DirWidget As String
    Dim DimScale As Single

    Dim WidthWidget As Integer
    Dim HeightWidget As Integer
    Dim BatteryBmp As Bitmap
    Dim bgBattery As Bitmap
    Dim bgRed As Bitmap
    Dim bgYellow As Bitmap
    Dim bgGreen As Bitmap
    Dim brsBlack As New SolidBrush(Color.Black)
    Dim brsWhite As New SolidBrush(Color.White)
    Dim fntBattery As Font
    Dim StrForm As New StringFormat
    ''' <summary>
    ''' Starts at DateTime's default value, so the first DrawWidget call always builds the bitmap.
    ''' </summary>
    Dim LastRefresh As DateTime
    ''' <summary>
    ''' Field order and sizes must match the native layout the P/Invoke fills by reference, so
    ''' fields must not be reordered or retyped.
    ''' </summary>
    Private Structure SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
    End Structure
    Private Declare Function GetSystemPowerStatusEx Lib "coredll" (ByRef sps As SYSTEM_POWER_STATUS_EX) As Boolean
    Private SPS As New SYSTEM_POWER_STATUS_EX
    ''' <summary>
    ''' Width of the coloured fill, in percent. While not charging it equals the real level; while
    ''' charging it grows on each refresh and wraps back to 0.
    ''' </summary>
    Dim PercOnCharge As Integer


    Public Sub LoadWidget(ByVal PathSettingsFile As String)
        Try
            DirWidget = System.IO.Path.GetDirectoryName(PathSettingsFile)
            WidthWidget = 100
            HeightWidget = 50
            ' Takes the larger of two ratios against the screen's short and long sides. For
            ' example, a 240x320 screen gives max(480/240, 640/320) = 2.
            DimScale = Math.Max(480 / Math.Min(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height), 640 / Math.Max(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height))
            bgBattery = New Bitmap(DirWidget & "/gfx/bg.png")
            bgRed = New Bitmap(DirWidget & "/gfx/red.png")
            bgYellow = New Bitmap(DirWidget & "/gfx/yellow.png")
            bgGreen = New Bitmap(DirWidget & "/gfx/green.png")
            fntBattery = New Font("Arial", 10 * DimScale, FontStyle.Bold)
            StrForm.Alignment = StringAlignment.Center
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Load Widget Error")
        End Try
    End Sub

    ''' <summary>
    ''' On a refresh it builds BatteryBmp from the background, a coloured fill and outlined text. On
    ''' every call it draws the cached bitmap into Position.
    ''' </summary>
    Public Sub DrawWidget(ByRef g As Graphics, ByVal Name As String, ByVal Position As Rectangle, ByVal IA As ImageAttributes, ByVal Inflate As Single)
        Try
            ' Throttles the rebuild to once per second. Between rebuilds the existing BatteryBmp
            ' is reused.
            If DateDiff(DateInterval.Second, LastRefresh, Now) >= 1 Then
                LastRefresh = Now
                Dim onCharge As Boolean = Microsoft.WindowsMobile.Status.SystemState.PowerBatteryState = Microsoft.WindowsMobile.Status.BatteryState.Charging
                ' Charging text spans two lines, so the font shrinks to 6*DimScale. A new font is
                ' made only when the size differs, and the old one is disposed only after it has
                ' been replaced.
                If onCharge Then
                    If fntBattery.Size <> 6 * DimScale Then
                        Dim fntOld As Font = fntBattery
                        fntBattery = New System.Drawing.Font(fntBattery.Name, 6 * DimScale, fntBattery.Style)
                        fntOld.Dispose()
                    End If
                Else
                    If fntBattery.Size <> 10 * DimScale Then
                        Dim fntOld As Font = fntBattery
                        fntBattery = New System.Drawing.Font(fntBattery.Name, 10 * DimScale, fntBattery.Style)
                        fntOld.Dispose()
                    End If
                End If
                If Not BatteryBmp Is Nothing Then
                    BatteryBmp.Dispose()
                    BatteryBmp = Nothing
                End If
                BatteryBmp = New Bitmap(WidthWidget, HeightWidget)
                Using gBitmap As Graphics = Graphics.FromImage(BatteryBmp)
                    gBitmap.DrawImage(bgBattery, New Rectangle(0, 0, BatteryBmp.Width, BatteryBmp.Height), New Rectangle(0, 0, bgBattery.Width, bgBattery.Height), GraphicsUnit.Pixel)
                    Try
                        ' Errors are swallowed, so SPS keeps whatever it last held.
                        GetSystemPowerStatusEx(SPS)
                    Catch
                    End Try
                    Dim PercText As String
                    Dim PercOnCycle As Integer = SPS.BatteryLifePercent
                    If onCharge Then
                        ' The step is 2/DimScale rounded to an Integer. DimScale 1 gives +2 and
                        ' DimScale 2 gives +1. When the value passes the real percent it resets to
                        ' 0, which produces a repeating fill animation.
                        PercOnCharge = PercOnCharge + (2 / DimScale)
                        If PercOnCharge > PercOnCycle Then PercOnCharge = 0
                        PercText = "In charging" & System.Environment.NewLine & "(" & PercOnCycle & "%)"
                    Else
                        PercOnCharge = PercOnCycle
                        PercText = PercOnCharge & "%"
                    End If
                    Dim bg As Bitmap
                    ' The colour follows the real percent, not the animated one: below 20 is red,
                    ' 20 to 59 is yellow, and 60 or more is green.
                    Select Case PercOnCycle
                        Case Is < 20
                            bg = bgRed
                        Case Is < 60
                            bg = bgYellow
                        Case Else
                            bg = bgGreen
                    End Select
                    ' Scales the fill to at most 90 pixels, so 50% gives a width of 45, offset 3
                    ' pixels inside the frame.
                    gBitmap.DrawImage(bg, New Rectangle(3, 3, PercOnCharge * 90 / 100, 44), New Rectangle(0, 0, bg.Width, bg.Height), GraphicsUnit.Pixel)
                    ' Four black copies offset by 2/DimScale in each direction sit under the final
                    ' white copy, which outlines the centred text.
                    gBitmap.DrawString(PercText, fntBattery, brsBlack, 50 - 2 / DimScale, 6, StrForm)
                    gBitmap.DrawString(PercText, fntBattery, brsBlack, 50 + 2 / DimScale, 6, StrForm)
                    gBitmap.DrawString(PercText, fntBattery, brsBlack, 50, 6 - 2 / DimScale, StrForm)
                    gBitmap.DrawString(PercText, fntBattery, brsBlack, 50, 6 + 2 / DimScale, StrForm)
                    gBitmap.DrawString(PercText, fntBattery, brsWhite, 50, 6, StrForm)
                End Using
            End If
            ' Treats the cached bitmap's top-left pixel colour as transparent when blitting.
            IA.SetColorKey(BatteryBmp.GetPixel(0, 0), BatteryBmp.GetPixel(0, 0))
            g.DrawImage(BatteryBmp, Position, 0, 0, BatteryBmp.Width, BatteryBmp.Height, GraphicsUnit.Pixel, IA)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Draw Widget Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each bitmap is disposed and set to Nothing, so a repeated call skips resources already
    ''' released.
    ''' </summary>
    Public Sub DisposeWidget()
        Try
            SPS = Nothing
            If Not BatteryBmp Is Nothing Then
                BatteryBmp.Dispose()
                BatteryBmp = Nothing
            End If
            If Not bgBattery Is Nothing Then
                bgBattery.Dispose()
                bgBattery = Nothing
            End If
            If Not bgRed Is Nothing Then
                bgRed.Dispose()
                bgRed = Nothing
            End If
            If Not bgYellow Is Nothing Then
                bgYellow.Dispose()
                bgYellow = Nothing
            End If
            If Not bgGreen Is Nothing Then
                bgGreen.Dispose()
                bgGreen = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Dispose Widget Error")
        End Try
    End Sub


    Public Sub ClickOnWidget(ByVal Position As Rectangle, ByVal PointMouse As Point)
        Try
            ' Ignores the click position and always launches ctlpnl with the fixed argument
            ' cplmain.cpl,3.
            System.Diagnostics.Process.Start("ctlpnl", "cplmain.cpl,3")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Click Widget Error")
        End Try
    End Sub


    ''' <summary>
    ''' Matching is case-insensitive. Any string other than width or height falls through and
    ''' returns 0.
    ''' </summary>
    Public Function GetDimension(ByVal WidthHeight As String) As Integer
        Try
            Select Case WidthHeight.ToLower
                Case "width"
                    Return WidthWidget
                Case "height"
                    Return HeightWidget
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Get Dimension Widget Error")
        End Try
    End Function


    Public Sub ScrollWidget(ByVal ScrollY As Integer)
        Try
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

End Class
