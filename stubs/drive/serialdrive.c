/* Stand-in for motor drives on a serial line: answers the Modbus RTU frames,
 * [address][PDU][CRC-16], that arrive on the terminal given (the far end of a pty pair) for each
 * address given (1 when none is), from its table (drive.c). A frame ends with a silence of
 * 5 ms; a frame for another address or with a wrong CRC gets no answer.
 * Usage: serialdrive DEVICE [ADDRESS ...] */
#include <fcntl.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <termios.h>
#include <unistd.h>
#include "drive.h"

#define MAX_UNITS 16

int main(int argc, char **argv)
{
    struct drive drives[MAX_UNITS];
    int count = 0;
    if (argc < 2) {
        fprintf(stderr, "usage: %s DEVICE [ADDRESS ...]\n", argv[0]);
        return 2;
    }
    for (int i = 2; i < argc && count < MAX_UNITS; i++)
        drive_init(&drives[count++], (uint8_t)atoi(argv[i]), 0x5358, 0x0100);
    if (count == 0) drive_init(&drives[count++], 1, 0x5358, 0x0100);
    int fd = open(argv[1], O_RDWR | O_NOCTTY);
    if (fd < 0) {
        perror(argv[1]);
        return 1;
    }
    struct termios raw;
    tcgetattr(fd, &raw);
    cfmakeraw(&raw);
    tcsetattr(fd, TCSANOW, &raw);
    printf("serialdrive: serving %s\n", argv[1]);
    fflush(stdout);

    uint8_t frame[300];
    int length = 0;
    struct pollfd input = { .fd = fd, .events = POLLIN };
    for (;;) {
        int ready = poll(&input, 1, length ? 5 : -1);
        if (ready > 0) {
            ssize_t n = read(fd, frame + length, sizeof frame - length);
            if (n <= 0) { usleep(10000); continue; }
            length += (int)n;
            if (length < (int)sizeof frame) continue;
        }
        for (int i = 0; i < count && length >= 4; i++) {
            if (frame[0] != drives[i].unit || drive_crc16(frame, length - 2) != (frame[length - 2] | frame[length - 1] << 8))
                continue;
            uint8_t reply[300];
            reply[0] = frame[0];
            int n = 1 + drive_answer(&drives[i], frame + 1, length - 3, reply + 1);
            uint16_t crc = drive_crc16(reply, n);
            reply[n++] = (uint8_t)crc;
            reply[n++] = (uint8_t)(crc >> 8);
            if (write(fd, reply, n) != n) perror("serialdrive");
        }
        length = 0;
    }
}
