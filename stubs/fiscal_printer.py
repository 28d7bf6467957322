#!/usr/bin/env python3
"""Stand-in for the fiscal printer, a device on a serial port.

socat makes a linked pair of pseudo-terminals: FiServ opens FOLDER/COMn as its printer port, and
this program reads and writes FOLDER/printer.tty in the printer's place. It reads each
"\\n"-terminated command. A FiscalReceipt (the text that the fiscal module's
Paragon.ParagonUzatvorit builds) is parsed and its printed lines are written to standard output;
the answer is one "\\n"-terminated line computed from what was printed:
"OK ID=<receipt ID> LINES=<printed lines> TOTAL=<sum of the printed amounts>".
Anything that cannot be parsed is answered with an "ERROR ..." line.

Usage: python3 stubs/fiscal_printer.py COMn [FOLDER]    (FOLDER: where FiServ runs, default .)
"""
import os
import signal
import subprocess
import sys
import time
import xml.etree.ElementTree as ET
from decimal import Decimal

ITEMS = {"PrintRecItem": (1, ""), "PrintRecItemRefund": (-1, "REFUND "), "PrintRecItemVoid": (-1, "VOID ")}
ADJUSTMENTS = {"PrintRecItemAdjustment": -1, "PrintRecItemAdjustmentRefund": 1}


def print_receipt(command):
    """Returns the printed lines and the answer line of one command."""
    try:
        receipt = ET.fromstring(command)
        if receipt.tag != "FiscalReceipt":
            raise ValueError("not a FiscalReceipt: " + receipt.tag)
        lines, total = [], Decimal(0)
        for cmd in receipt:
            a = cmd.attrib
            if cmd.tag == "PrintRecMessage":
                lines.append(a["Message"])
            elif cmd.tag in ITEMS:
                sign, label = ITEMS[cmd.tag]
                lines.append(label + a["Description"])
                lines.append("  %s %s x %s  %s %s" % (a["Quantity"], a["UnitName"], a["UnitPrice"],
                                                   Decimal(a["Price"]) * sign, a["VatInfo"]))
                total += Decimal(a["Price"]) * sign
            elif cmd.tag in ADJUSTMENTS:
                amount = Decimal(a["Amount"]) * ADJUSTMENTS[cmd.tag]
                lines.append("%s  %s %s" % (a["Description"], amount, a["VatInfo"]))
                total += amount
            elif cmd.tag == "PrintRecTotal":
                lines.append("TOTAL %s %s" % (a["Total"], a["Description"]))
            elif cmd.tag == "PrintRecTotalPayment":
                lines.append("TOTAL %s" % a["Total"])
                lines.append("PAID %s %s" % (a["Payment"], a["Description"]))
                lines.append("CHANGE %s" % (Decimal(a["Payment"]) - Decimal(a["Total"])))
            else:
                raise ValueError("unknown command " + cmd.tag)
        return lines, "OK ID=%s LINES=%d TOTAL=%.2f" % (receipt.get("ID"), len(lines), total)
    except (ET.ParseError, KeyError, ValueError, ArithmeticError) as error:
        return [], "ERROR cannot print: %s" % error


def main():
    if len(sys.argv) < 2:
        sys.exit(__doc__)
    folder = sys.argv[2] if len(sys.argv) > 2 else "."
    port, tty = os.path.join(folder, sys.argv[1]), os.path.join(folder, "printer.tty")
    socat = subprocess.Popen(["socat", "pty,raw,echo=0,link=" + port, "pty,raw,echo=0,link=" + tty],
                             stdout=subprocess.DEVNULL)
    signal.signal(signal.SIGTERM, lambda signum, frame: sys.exit(0))
    try:
        while not os.path.exists(tty):
            time.sleep(0.05)
        fd = os.open(tty, os.O_RDWR | os.O_NOCTTY)
        print("printer ready on " + port, flush=True)
        pending = b""
        while True:
            pending += os.read(fd, 4096)
            while b"\n" in pending:
                command, pending = pending.split(b"\n", 1)
                lines, answer = print_receipt(command.decode("utf-8", "replace"))
                for line in lines:
                    print("| " + line)
                print(">> " + answer, flush=True)
                os.write(fd, (answer + "\n").encode("utf-8"))
    except KeyboardInterrupt:
        pass
    finally:
        socat.terminate()
        socat.wait()


if __name__ == "__main__":
    main()
