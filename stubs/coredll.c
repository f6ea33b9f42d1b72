/* Stand-in for GetSystemPowerStatusEx of Windows CE's coredll, in the form src/Widget.vb declares it:
   fills BatteryLifePercent from the file "capacity" of the folder named by the environment variable
   POWER_SUPPLY, else /sys/class/power_supply/BAT0. Returns false, leaving the structure as it was,
   when it cannot read it. */
#include <stdio.h>
#include <stdlib.h>

typedef struct {
    unsigned char ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    unsigned int BatteryLifeTime, BatteryFullLifeTime;
    unsigned char Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    unsigned int BackupBatteryLifeTime, BackupBatteryFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

int GetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *sps)
{
    char path[4096];
    const char *folder = getenv("POWER_SUPPLY");
    int percent, read;
    FILE *f;

    snprintf(path, sizeof path, "%s/capacity", folder && *folder ? folder : "/sys/class/power_supply/BAT0");
    f = fopen(path, "r");
    if (!f)
        return 0;
    read = fscanf(f, "%d", &percent);
    fclose(f);
    if (read != 1)
        return 0;
    sps->BatteryLifePercent = (unsigned char)percent;
    return 1;
}
