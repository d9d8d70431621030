/* Stand-in for coredll, the Windows CE system library of the terminal: only the calls the program
 * makes. PlaySound returns at once (no sound device here); the power status tells this machine's
 * mains state: on mains unless a battery says it is discharging. */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define AC_LINE_OFFLINE 0
#define AC_LINE_ONLINE 1

void PlaySound(const uint8_t *sound, void *module, int64_t flags) {
    (void)sound; (void)module; (void)flags;
}

static uint8_t ac_line_status(void) {
    DIR *dir = opendir("/sys/class/power_supply");
    struct dirent *entry;
    uint8_t status = AC_LINE_ONLINE;
    if (dir == NULL) return status;
    while ((entry = readdir(dir)) != NULL) {
        char path[512], text[32] = "";
        snprintf(path, sizeof path, "/sys/class/power_supply/%s/status", entry->d_name);
        FILE *file = fopen(path, "r");
        if (file == NULL) continue;
        if (fgets(text, sizeof text, file) != NULL && strncmp(text, "Discharging", 11) == 0) status = AC_LINE_OFFLINE;
        fclose(file);
    }
    closedir(dir);
    return status;
}

/* Both structures begin with ACLineStatus, a byte. */
uint32_t GetSystemPowerStatusEx(uint8_t *status, int32_t update) {
    (void)update;
    status[0] = ac_line_status();
    return 1;
}

uint32_t GetSystemPowerStatusEx2(uint8_t *status, uint32_t length, int32_t update) {
    (void)update;
    if (length < 1) return 0;
    status[0] = ac_line_status();
    return length;
}
