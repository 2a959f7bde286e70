#!/usr/bin/env python3
"""Stand-in for the serial recording pulse oximeter that AppSync/Oximetry drive, for runs
and tests on this machine. Not the real device: it serves the recordings of a small text file on
a pseudo-terminal, one request at a time, and prints the pty path as its first line on stdout.

Run:     python3 oxiemu.py [--data FILE] [--log FILE] [--corrupt N] [--cut N] [--drop N] [--lie K]
         [--silent]
Stops:   on SIGTERM or when stdin reaches EOF (keep stdin open, e.g. a pipe from the parent).
Log:     one line per state change: date, time, erase, counter, reset, and the faults applied.
Frames:  A5 | code | status | number (2) | L (2) | body (L) | CRC-16/CCITT-FALSE (2), big-endian.
"""
import argparse
import datetime
import os
import select
import signal
import sys
import termios
import time
import tty

SYNC, NOT_DATA = 0xA5, 0xFFFC
STATUS, INFO, FRAME, RESET, ERASE = 0x10, 0x20, 0x21, 0x30, 0x40
DATE, TIME, COUNTER, COUNTER_CHECK = 0x50, 0x51, 0x60, 0x61
FRAME_SAMPLES = 60                      # samples (seconds) per data frame at most
MAX_BODY = 64                           # longer request bodies are taken for line noise
NO_MEASUREMENT = bytes([0, 0, 0, 1])
STATUS_BODY = (115200).to_bytes(4, "big") + b"".join(
    field.ljust(8, b"\0") for field in (b"OK", b"SleepSat", b"8N1", b"1.00", b"0001234"))
SPEEDS = {getattr(termios, n): int(n[1:]) for n in dir(termios) if n[0] == "B" and n[1:].isdigit()}


def crc16(data):
    """CRC-16/CCITT-FALSE: poly 0x1021, init 0xFFFF, no reflection, no final xor."""
    crc = 0xFFFF
    for byte in data:
        crc ^= byte << 8
        for _ in range(8):
            crc = (crc << 1 ^ 0x1021 if crc & 0x8000 else crc << 1) & 0xFFFF
    return crc


def frame(code, number=NOT_DATA, body=b"", status=0):
    head = bytes([SYNC, code, status]) + number.to_bytes(2, "big") + len(body).to_bytes(2, "big")
    return head + body + crc16(head + body).to_bytes(2, "big")


def sample(word):
    """One sample, 4 bytes: '95.3/62' or 'nm' (no measurement)."""
    if word == "nm":
        return NO_MEASUREMENT
    spo2, pulse = word.split("/")
    whole, _, tenths = spo2.partition(".")
    if len(tenths) > 1:
        raise ValueError(word)
    return bytes([int(whole), int(tenths or 0), int(pulse), 0])


def load(path):
    """The recordings of the data file: [(start, [sample, ...]), ...]."""
    recordings = []
    with open(path) as f:
        for number, line in enumerate(f, 1):
            words = line.split("#")[0].split()
            try:
                if words[:1] == ["recording"]:
                    start = datetime.datetime.strptime(" ".join(words[1:]), "%Y-%m-%d %H:%M:%S")
                    recordings.append((start, []))
                elif words:
                    for word in words:
                        count, _, value = word.rpartition("*")
                        recordings[-1][1].extend([sample(value)] * int(count or 1))
            except (ValueError, IndexError):
                sys.exit(f"oxiemu: {path}:{number}: cannot read '{line.strip()}'")
    return recordings


def data_frames(recordings):
    """The body of every data frame, in recording order."""
    bodies = []
    for start, samples in recordings:
        chunks = [samples[i:i + FRAME_SAMPLES] for i in range(0, len(samples), FRAME_SAMPLES)]
        for i, chunk in enumerate(chunks):
            t = start + datetime.timedelta(seconds=FRAME_SAMPLES * i)
            flags = (i == 0) | (i == len(chunks) - 1) << 1          # bit 0 first, bit 1 last
            head = bytes([t.year - 2000, t.month, t.day, t.hour, t.minute, t.second, flags])
            bodies.append(head + b"".join(chunk))
    return bodies


def requests(buffer):
    """Take every complete request with a good CRC off the front of buffer."""
    while True:
        del buffer[:buffer.find(SYNC) if SYNC in buffer else len(buffer)]
        if len(buffer) < 7:
            return
        size = 9 + int.from_bytes(buffer[5:7], "big")
        if size > 9 + MAX_BODY:
            del buffer[0]
            continue
        if len(buffer) < size:
            return
        if crc16(buffer[:size - 2]) != int.from_bytes(buffer[size - 2:size], "big"):
            del buffer[0]                   # bad CRC: no reply, look for the next A5
            continue
        request = buffer[1], int.from_bytes(buffer[3:5], "big"), bytes(buffer[7:size - 2])
        del buffer[:size]
        yield request


class Oximeter:
    def __init__(self, frames, options, log):
        self.frames, self.options, self.log = frames, options, log
        self.corrupt = options.corrupt          # data frame whose next reply gets a wrong CRC
        self.cut = options.cut                  # data frame whose next reply stops halfway
        self.counter = None                     # value of the last COUNTER, until checked

    def note(self, text):
        if self.log:
            self.log.write(text + "\n")
            self.log.flush()

    def info(self):
        count = len(self.frames) + self.options.lie
        return frame(INFO, body=count.to_bytes(4, "big") + b"\xff" * 25)

    def data(self, index):
        if index == self.options.drop:
            self.note(f"drop {index}")
            return None
        if index >= len(self.frames):
            return self.info()
        reply = frame(FRAME, index, self.frames[index])
        if index == self.corrupt:
            self.corrupt = None
            self.note(f"corrupt {index}")
            reply = reply[:-2] + bytes([reply[-2] ^ 0x5A, reply[-1] ^ 0xA5])
        if index == self.cut:
            self.cut = None
            self.note(f"cut {index}")
            reply = reply[:len(reply) // 2]
        return reply

    def answer(self, code, number, body):
        """The reply to one request, None for no reply."""
        if self.options.silent and code != STATUS:
            return None
        if code == STATUS:
            return frame(STATUS, body=STATUS_BODY)
        if code == INFO:
            return self.info()
        if code == FRAME:
            return self.data(number)
        if code == RESET:
            self.note("reset")
        elif code == ERASE:
            time.sleep(1)                                   # erasing
            self.frames = []
            self.note("erase")
        elif code == DATE and len(body) == 3:
            self.note("date %04d-%02d-%02d" % (2000 + body[0], body[1], body[2]))
        elif code == TIME and len(body) == 3:
            self.note("time %02d:%02d:%02d" % tuple(body))
        elif code == COUNTER and len(body) == 4:
            self.counter = int.from_bytes(body, "big")
        elif code == COUNTER_CHECK and len(body) == 4:
            if int.from_bytes(body, "big") == self.counter:
                self.note(f"counter {self.counter}")
        else:
            return frame(code, status=1)                    # NAK
        return frame(code)                                  # ACK


def main():
    here = os.path.dirname(os.path.abspath(__file__))
    parser = argparse.ArgumentParser(description="Serial recording pulse oximeter on a pty.")
    parser.add_argument("--data", default=os.path.join(here, "recordings.txt"))
    parser.add_argument("--log", help="file that gets one line per state change")
    parser.add_argument("--corrupt", type=int, metavar="N", help="first reply for frame N: bad CRC")
    parser.add_argument("--cut", type=int, metavar="N", help="first reply for frame N: first half only")
    parser.add_argument("--drop", type=int, metavar="N", help="never answer for data frame N")
    parser.add_argument("--lie", type=int, default=0, metavar="K", help="INFO reports K more frames")
    parser.add_argument("--silent", action="store_true", help="answer STATUS only")
    options = parser.parse_args()

    frames = data_frames(load(options.data))
    master, slave = os.openpty()
    tty.setraw(master)
    tty.setraw(slave)                       # no echo, bytes unchanged for the .NET side
    print(os.ttyname(slave), flush=True)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    log = open(options.log, "a") if options.log else None
    device = Oximeter(frames, options, log)
    buffer, speed = bytearray(), termios.tcgetattr(slave)[5]
    try:
        while True:
            ready = select.select([master, sys.stdin], [], [], 0.5)[0]
            if sys.stdin in ready and not os.read(sys.stdin.fileno(), 4096):
                break                                       # parent gone
            if master in ready:
                buffer += os.read(master, 4096)
                for request in requests(buffer):
                    reply = device.answer(*request)
                    if reply:
                        os.write(master, reply)
            if termios.tcgetattr(slave)[5] != speed:        # irrelevant on a pty: only told
                speed = termios.tcgetattr(slave)[5]
                print(f"oxiemu: speed {SPEEDS.get(speed, speed)}", file=sys.stderr, flush=True)
    finally:
        for fd in (master, slave):
            os.close(fd)
        if log:
            log.close()


if __name__ == "__main__":
    main()
