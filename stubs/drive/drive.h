/* Stand-in for a motor drive (inverter) answering Modbus: a small table of holding registers
 * and coils. Shared by the USB, serial line and Modbus TCP stand-ins, which only frame what
 * goes in and out. */
#ifndef DRIVE_H
#define DRIVE_H
#include <stdint.h>

#define DRIVE_REGISTERS 64
#define DRIVE_COILS 64

struct drive {
    uint8_t unit;                       /* Modbus address (unit id) the drive answers on */
    uint16_t registers[DRIVE_REGISTERS];
    uint8_t coils[DRIVE_COILS];
    const char *vendor, *product, *revision;  /* device identification objects 0, 1, 2 */
};

/* Sets up a drive: registers 0 and 1 hold its model code and revision. */
void drive_init(struct drive *d, uint8_t unit, uint16_t model, uint16_t revision);

/* Answers one request PDU with a reply PDU written to out (room for 253 bytes); returns its
 * length. What the drive does not hold gets an exception reply. */
int drive_answer(struct drive *d, const uint8_t *pdu, int len, uint8_t *out);

/* Modbus RTU CRC-16 (polynomial 0xA001, initial 0xFFFF), sent low byte first. */
uint16_t drive_crc16(const uint8_t *data, int len);

#endif
