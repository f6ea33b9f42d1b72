' Stand-in for the phone's status API (Microsoft.WindowsMobile.Status): reads the battery's state from
' the file "status" of a folder in Linux's power-supply format, named by the environment variable
' POWER_SUPPLY, else /sys/class/power_supply/BAT0. The word Charging means charging.
Public Enum BatteryState
    Normal
    Charging
End Enum

Public NotInheritable Class SystemState
    Public Shared ReadOnly Property PowerBatteryState As BatteryState
        Get
            Dim Folder As String = Environment.GetEnvironmentVariable("POWER_SUPPLY")
            If String.IsNullOrEmpty(Folder) Then Folder = "/sys/class/power_supply/BAT0"
            Dim StatusFile As String = IO.Path.Combine(Folder, "status")
            If IO.File.Exists(StatusFile) AndAlso IO.File.ReadAllText(StatusFile).Trim() = "Charging" Then Return BatteryState.Charging
            Return BatteryState.Normal
        End Get
    End Property
End Class
