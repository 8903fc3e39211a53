#!/usr/bin/env python3
# Test-data helper: packs the files of src/ into the files-mode resource container SAMPLE.res,
# laid out as 008 TypeInfo and 004 Storage.7/Storage.2.2 read it (see /work/notes/content-format.md).
#   *.xml whose root is <Item>  -> element resource (type 1): root attributes become the general
#                                  properties, the CDATA text becomes the UTF-16 data block
#   *.xml whose root is <AddIns> -> add-in resource (type 3): root attributes become its properties
#                                  (the user interface: Frameset, read by Build.BuildSkin)
#   other *.xml, *.vbs, *.js    -> string resource (type 4), named after the file
#   any other file              -> media resource (type 2), named after the file with its extension
# Header v1.0 with no key values: no compression, no encryption, no admin password.
# Usage: python3 pack.py [srcdir] [out.res]   (defaults: src -> SAMPLE.res; the user interface
# container is packed with: python3 pack.py ui DefaultUserInterface.res)
import os, struct, sys
import xml.etree.ElementTree as ET

here = os.path.dirname(os.path.abspath(__file__))
src = sys.argv[1] if len(sys.argv) > 1 else os.path.join(here, "src")
out = sys.argv[2] if len(sys.argv) > 2 else os.path.join(here, "SAMPLE.res")
container = os.path.splitext(os.path.basename(out))[0]


def vstring(s):
    # VB6 variant of a string: VT 8, Int16 length (or -1 and Int32), Windows-1252 bytes
    b = s.encode("cp1252")
    n = struct.pack("<h", len(b)) if len(b) < 32768 else struct.pack("<hi", -1, len(b))
    return struct.pack("<h", 8) + n + b


def element(path):
    root = ET.parse(path).getroot()
    props = b"".join(vstring(k) + vstring(v) for k, v in root.attrib.items())
    data = (root.text or "").encode("utf-16-le")
    start = 38
    end = start + len(props)
    hdr = struct.pack("<hii", len(root.attrib), start, len(props))
    hdr += struct.pack("<hii", 0, end, 0) + struct.pack("<hii", 0, end, 0)
    hdr += struct.pack("<ii", end, len(data))
    return hdr + props + data


def addin(path):
    root = ET.parse(path).getroot()
    props = b"".join(vstring(k) + vstring(v) for k, v in root.attrib.items())
    # TypeAddInHeader: LinkID (128), AddInType, AddInProgID (128), NumberProperties
    return b" " * 128 + struct.pack("<h", 0) + b" " * 128 + struct.pack("<h", len(root.attrib)) + props


def string(path):
    data = open(path, encoding="utf-8").read().encode("utf-16-le")
    return struct.pack("<ii", 8, len(data)) + data


def media(path):
    data = open(path, "rb").read()
    # MediaType 9999 (emtOther), Width, Height, Colors, Cache, Offset, Length
    return struct.pack("<hiihhii", 9999, 0, 0, 0, 0, 22, len(data)) + data


entries = []
for name in sorted(os.listdir(src)):
    path = os.path.join(src, name)
    stem, ext = os.path.splitext(name)
    if ext.lower() == ".xml":
        tag = ET.parse(path).getroot().tag
        if tag == "Item":
            entries.append((stem, 1, element(path)))
        elif tag == "AddIns":
            entries.append((stem, 3, addin(path)))
        else:
            entries.append((stem, 4, string(path)))
    elif ext.lower() in (".vbs", ".js"):
        entries.append((stem, 4, string(path)))
    else:
        entries.append((name, 2, media(path)))

header = b"ITSFF" + b"RES" + struct.pack("<hhii", 1, 0, 0, 0) + bytes(492)
resheader = struct.pack("<i", len(entries)) + container.ljust(128).encode("cp1252") + struct.pack("<h", 1)
pos = len(resheader) + 141 * len(entries)  # offsets count from the end of the 512-byte header
index, blocks = b"", b""
for rid, rtype, block in entries:
    index += rid.upper().ljust(64).encode("cp1252") + b" " * 56 + b"1.000".ljust(8) + b"ENU"
    index += struct.pack("<hii", rtype, pos, len(block))
    blocks += block
    pos += len(block)

with open(out, "wb") as f:
    f.write(header + resheader + index + blocks)
print(out, len(entries), "resources")
