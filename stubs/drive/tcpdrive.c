/* Stand-in for a motor drive on Modbus TCP (a drive behind an Ethernet module): serves MBAP
 * frames on the address and port given, answering each unit id given (1 when none is) from its
 * own table (drive.c). A unit it does not hold gets exception 0x0B, as a gateway answers for a
 * target that does not respond. Like a drive, it takes a few milliseconds to answer.
 * Usage: tcpdrive ADDRESS PORT [UNIT ...] */
#include <netdb.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>
#include "drive.h"

#define MAX_CLIENTS 64
#define MAX_UNITS 16
#define RESPONSE_TIME_US 5000

static struct drive drives[MAX_UNITS];
static int drive_count;

static struct drive *unit_drive(uint8_t unit)
{
    for (int i = 0; i < drive_count; i++)
        if (drives[i].unit == unit) return &drives[i];
    return NULL;
}

/* Answers every whole frame at the start of buffer; returns the bytes used, or -1 on a frame
 * that cannot be valid. */
static int serve(int fd, uint8_t *buffer, int length)
{
    int used = 0;
    while (length - used >= 7) {
        uint8_t *frame = buffer + used;
        int follow = frame[4] << 8 | frame[5];
        if (follow < 2 || follow > 254) return -1;
        if (length - used < 6 + follow) break;
        uint8_t reply[7 + 253];
        struct drive *d = unit_drive(frame[6]);
        int n;
        if (d) {
            n = drive_answer(d, frame + 7, follow - 1, reply + 7);
        } else {
            reply[7] = frame[7] | 0x80;
            reply[8] = 0x0B;
            n = 2;
        }
        memcpy(reply, frame, 4);
        reply[4] = (uint8_t)((n + 1) >> 8);
        reply[5] = (uint8_t)(n + 1);
        reply[6] = frame[6];
        usleep(RESPONSE_TIME_US);
        if (write(fd, reply, 7 + n) != 7 + n) return -1;
        used += 6 + follow;
    }
    return used;
}

int main(int argc, char **argv)
{
    if (argc < 3) {
        fprintf(stderr, "usage: %s ADDRESS PORT [UNIT ...]\n", argv[0]);
        return 2;
    }
    for (int i = 3; i < argc && drive_count < MAX_UNITS; i++)
        drive_init(&drives[drive_count++], (uint8_t)atoi(argv[i]), 0x5358, 0x0100);
    if (drive_count == 0) drive_init(&drives[drive_count++], 1, 0x5358, 0x0100);

    struct addrinfo hints = { .ai_flags = AI_PASSIVE | AI_NUMERICHOST, .ai_socktype = SOCK_STREAM }, *address;
    int error = getaddrinfo(argv[1], argv[2], &hints, &address);
    if (error) {
        fprintf(stderr, "%s: %s\n", argv[1], gai_strerror(error));
        return 1;
    }
    int listener = socket(address->ai_family, SOCK_STREAM, 0), on = 1;
    setsockopt(listener, SOL_SOCKET, SO_REUSEADDR, &on, sizeof on);
    if (bind(listener, address->ai_addr, address->ai_addrlen) < 0 || listen(listener, 16) < 0) {
        perror("tcpdrive");
        return 1;
    }
    freeaddrinfo(address);
    printf("tcpdrive: serving %s port %s\n", argv[1], argv[2]);
    fflush(stdout);

    struct pollfd fds[1 + MAX_CLIENTS];
    static uint8_t buffers[MAX_CLIENTS][1024];
    int lengths[MAX_CLIENTS] = { 0 }, count = 0;
    fds[0].fd = listener;
    fds[0].events = POLLIN;
    for (;;) {
        if (poll(fds, 1 + count, -1) < 0) continue;
        if ((fds[0].revents & POLLIN) && count < MAX_CLIENTS) {
            int client = accept(listener, NULL, NULL);
            if (client >= 0) {
                fds[1 + count].fd = client;
                fds[1 + count].events = POLLIN;
                fds[1 + count].revents = 0;
                lengths[count++] = 0;
            }
        }
        for (int i = 0; i < count; i++) {
            if (!(fds[1 + i].revents & (POLLIN | POLLHUP | POLLERR))) continue;
            ssize_t n = read(fds[1 + i].fd, buffers[i] + lengths[i], sizeof buffers[i] - lengths[i]);
            int used = n > 0 ? serve(fds[1 + i].fd, buffers[i], lengths[i] + (int)n) : -1;
            if (used < 0) {
                close(fds[1 + i].fd);
                fds[1 + i] = fds[count];
                memcpy(buffers[i], buffers[count - 1], lengths[count - 1]);
                lengths[i] = lengths[count - 1];
                count--;
                i--;
                continue;
            }
            lengths[i] += (int)n - used;
            memmove(buffers[i], buffers[i] + used, lengths[i]);
        }
    }
}
