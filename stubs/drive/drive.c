/* Stand-in for a motor drive answering Modbus from a table (see drive.h). */
#include <string.h>
#include "drive.h"

void drive_init(struct drive *d, uint8_t unit, uint16_t model, uint16_t revision)
{
    memset(d, 0, sizeof *d);
    d->unit = unit;
    d->registers[0] = model;
    d->registers[1] = revision;
    d->vendor = "Soltezo";
    d->product = "SX-DRIVE";
    d->revision = "1.0";
}

uint16_t drive_crc16(const uint8_t *data, int len)
{
    uint16_t crc = 0xFFFF;
    for (int i = 0; i < len; i++) {
        crc ^= data[i];
        for (int bit = 0; bit < 8; bit++)
            crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1;
    }
    return crc;
}

static int exception(uint8_t function, uint8_t code, uint8_t *out)
{
    out[0] = function | 0x80;
    out[1] = code;
    return 2;
}

static uint16_t word(const uint8_t *p) { return (uint16_t)(p[0] << 8 | p[1]); }

static int add_object(uint8_t *out, int at, uint8_t id, const char *value)
{
    int length = (int)strlen(value);
    out[at] = id;
    out[at + 1] = (uint8_t)length;
    memcpy(out + at + 2, value, length);
    return at + 2 + length;
}

int drive_answer(struct drive *d, const uint8_t *pdu, int len, uint8_t *out)
{
    uint8_t function = pdu[0];
    uint16_t start = len >= 3 ? word(pdu + 1) : 0;
    uint16_t count = len >= 5 ? word(pdu + 3) : 0;
    switch (function) {
    case 0x01: /* read coils */
        if (len < 5) return exception(function, 3, out);
        if (count == 0 || start + count > DRIVE_COILS) return exception(function, 2, out);
        out[0] = function;
        out[1] = (uint8_t)((count + 7) / 8);
        memset(out + 2, 0, out[1]);
        for (int i = 0; i < count; i++)
            if (d->coils[start + i]) out[2 + i / 8] |= (uint8_t)(1 << (i % 8));
        return 2 + out[1];
    case 0x03: /* read holding registers */
        if (len < 5) return exception(function, 3, out);
        if (count == 0 || count > 125 || start + count > DRIVE_REGISTERS) return exception(function, 2, out);
        out[0] = function;
        out[1] = (uint8_t)(count * 2);
        for (int i = 0; i < count; i++) {
            out[2 + i * 2] = (uint8_t)(d->registers[start + i] >> 8);
            out[3 + i * 2] = (uint8_t)d->registers[start + i];
        }
        return 2 + out[1];
    case 0x05: /* write single coil: 0xFF00 on, 0x0000 off */
        if (len < 5 || (count != 0xFF00 && count != 0)) return exception(function, 3, out);
        if (start >= DRIVE_COILS) return exception(function, 2, out);
        d->coils[start] = count == 0xFF00;
        memcpy(out, pdu, 5);
        return 5;
    case 0x06: /* write single register */
        if (len < 5) return exception(function, 3, out);
        if (start >= DRIVE_REGISTERS) return exception(function, 2, out);
        d->registers[start] = count;
        memcpy(out, pdu, 5);
        return 5;
    case 0x08: /* diagnostics: sub-function 0 returns the query data */
        if (len < 3) return exception(function, 3, out);
        if (start != 0) return exception(function, 1, out);
        memcpy(out, pdu, len);
        return len;
    case 0x0F: /* write multiple coils */
        if (len < 6 || len < 6 + pdu[5] || pdu[5] != (count + 7) / 8) return exception(function, 3, out);
        if (count == 0 || start + count > DRIVE_COILS) return exception(function, 2, out);
        for (int i = 0; i < count; i++)
            d->coils[start + i] = (pdu[6 + i / 8] >> (i % 8)) & 1;
        memcpy(out, pdu, 5);
        return 5;
    case 0x10: /* write multiple registers */
        if (len < 6 || len < 6 + pdu[5] || pdu[5] < count * 2) return exception(function, 3, out);
        if (count == 0 || start + count > DRIVE_REGISTERS) return exception(function, 2, out);
        for (int i = 0; i < count; i++)
            d->registers[start + i] = word(pdu + 6 + i * 2);
        memcpy(out, pdu, 5);
        return 5;
    case 0x2B: /* read device identification (MEI 0x0E), basic objects 0 to 2 */
        if (len < 4 || pdu[1] != 0x0E) return exception(function, 1, out);
        if (pdu[2] < 1 || pdu[2] > 4) return exception(function, 3, out);
        if (pdu[3] > 2) return exception(function, 2, out);
        {
            const char *objects[] = { d->vendor, d->product, d->revision };
            int first = pdu[2] == 4 ? pdu[3] : 0, last = pdu[2] == 4 ? pdu[3] : 2, at = 7;
            memcpy(out, pdu, 3);
            out[3] = 0x01;  /* conformity level: basic, stream access */
            out[4] = 0x00;  /* no more follows */
            out[5] = 0x00;
            out[6] = (uint8_t)(last - first + 1);
            for (int id = first; id <= last; id++)
                at = add_object(out, at, (uint8_t)id, objects[id]);
            return at;
        }
    default:
        return exception(function, 1, out);
    }
}
