/*
 * Stand-in for the HID_CP2110 device library (a USB device that is not here). It answers as a
 * connected interface box and keeps its flash memory in an image file:
 *   HID_CP2110_ABSENT  set: Open fails, as with no box plugged in
 *   HID_CP2110_VERSION the firmware version ReadVersion reports (default 01.00)
 *   HID_CP2110_FLASH   the flash image file (default flash.bin in the current folder)
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static const char *flash_path(void)
{
    const char *p = getenv("HID_CP2110_FLASH");
    return p && *p ? p : "flash.bin";
}

int HID_CP2110_Open(int product_id, int vendor_id, int *dev_id)
{
    if (getenv("HID_CP2110_ABSENT")) return 1;
    *dev_id = (product_id ^ vendor_id) | 1;
    return 0;
}

int HID_CP2110_ReadVersion(char *firmware_version, char *dll_version)
{
    const char *v = getenv("HID_CP2110_VERSION");
    strcpy(firmware_version, v && *v ? v : "01.00");
    return 0;
}

int HID_CP2110_FlashEnv(void) { return 0; }

int HID_CP2110_FlashExit(void) { return 0; }

int HID_CP2110_Close(int dev_id) { return 0; }

int HID_CP2110_FlashWordWrite(unsigned int address, int length, const unsigned char *data)
{
    FILE *fp = fopen(flash_path(), "r+b");
    if (!fp) fp = fopen(flash_path(), "w+b");
    if (!fp) return 1;
    if (fseek(fp, (long)address, SEEK_SET) != 0 || fwrite(data, 1, (size_t)length, fp) != (size_t)length) {
        fclose(fp);
        return 1;
    }
    fclose(fp);
    return 0;
}
