#!/usr/bin/env python3
"""Stand-in for the chat service that ProdigyCommunicatorRebuild signs on to.

The real service can't be had, so this small server speaks the same wire lines (one UTF-8 line a
message, fields split on "|", see MainWindow.ParseServerMessage) and does the work behind them for
real: sign-on with remembered passwords, areas and rooms with ENTRY and TEXT passwords and a
capacity, room chat, member profiles, nicknames, moderator kicks, alerts and instant messages.
Everything lives in memory for the life of the process. Plain TCP on 127.0.0.1 only.

    python3 local_chat_server.py [--port N] [--admin NAME ...]

The port is 7000 unless PRODIGY_SERVER_PORT or --port says otherwise. IDs named with --admin are
moderators. Seeded rooms with passwords: Lobby / Back Room (ENTRY password "letmein") and
Community / Quiet Corner (TEXT password "speak").
"""
import argparse
import os
import re
import socketserver
import threading

NAME_RULE = re.compile(r"^[A-Za-z0-9]{3,12}$")
MEMBER_ACCESS, MODERATOR_ACCESS = 1, 5


class Room:
    def __init__(self, name, kind, capacity, owner="SYSTEM", entry_password="", text_password=""):
        self.name, self.kind, self.capacity, self.owner = name, kind, capacity, owner
        self.entry_password, self.text_password = entry_password, text_password
        self.members = []

    def record(self, index):
        # index,name,type,ENTRY-or-blank,TEXT-or-blank,minAccess,capacity,owner
        return ",".join([str(index), self.name, self.kind, "ENTRY" if self.entry_password else "",
                         "TEXT" if self.text_password else "", "0", str(self.capacity), self.owner])


class ChatService:
    def __init__(self, admins):
        self.lock = threading.RLock()
        self.admins = {name.lower() for name in admins}
        self.passwords = {}   # member ID (lower) -> password, for the life of the server
        self.online = {}      # nickname (lower) -> Connection
        self.profiles = {}    # member ID (lower) -> {"CITYSTATE": ..., "INTERESTS": ...}
        self.areas = {}       # area name -> {room name -> Room}, in insertion order
        for area, rooms in (("Lobby", [Room("Anything", "PRODIGY", 25), Room("Retro Computing", "MEMBER", 25),
                                       Room("Town Hall", "AUDITORIUM", 100),
                                       Room("Back Room", "PRIVATE", 10, entry_password="letmein")]),
                            ("Community", [Room("Introductions", "PRODIGY", 25), Room("Night Owls", "MEMBER", 25),
                                           Room("Quiet Corner", "PRODIGY", 2, text_password="speak")])):
            self.areas[area] = {room.name: room for room in rooms}

    def find(self, table, name):
        for key, value in table.items():
            if key.lower() == name.strip().lower():
                return key, value
        return None, None

    def handle(self, conn, line):
        fields = (line.split("|", 4) + ["0"] * 5)[:5]
        verb, sub = fields[0].upper(), fields[1].upper()
        with self.lock:
            if (verb, sub) == ("USER", "LOGIN"):
                return self.login(conn, fields[2].strip(), fields[3])
            if conn.member_id is None:
                return
            handler = getattr(self, (verb + "_" + sub).lower(), None)
            if handler:
                handler(conn, fields)

    def login(self, conn, member_id, password):
        key = member_id.lower()
        if conn.member_id is not None or not NAME_RULE.match(member_id):
            return conn.send("USER|LOGIN|FAIL|0|REQUIREMENTS")
        if self.passwords.get(key, password) != password:
            return conn.send("USER|LOGIN|FAIL|0|INVALID")
        if key in self.online:
            return conn.send("USER|LOGIN|FAIL|0|NICKINUSE")
        self.passwords[key] = password
        conn.member_id, conn.nick = member_id, member_id
        self.online[key] = conn
        moderator = key in self.admins
        conn.send("USER|LOGIN|SUCCESS")
        conn.send("USER|SETTINGS|%s|%d|%d" % (member_id, MODERATOR_ACCESS if moderator else MEMBER_ACCESS, int(moderator)))
        conn.send("USER|IAM|0|0|" + member_id)

    def drop(self, conn):
        with self.lock:
            self.leave_room(conn, conn.nick + " has left the room.")
            if conn.nick and self.online.get(conn.nick.lower()) is conn:
                del self.online[conn.nick.lower()]

    def to_room(self, room, line, skip=None):
        for member in list(room.members):
            if member is not skip:
                member.send(line)

    def leave_room(self, conn, farewell):
        if conn.room is not None:
            conn.room.members.remove(conn)
            self.to_room(conn.room, "CHAT|LEAVE|%s|0|%s" % (conn.nick, farewell))
            conn.room, conn.text_authorized = None, False

    def chat_listofareas(self, conn, fields):
        conn.send("CHAT|LISTOFAREAS|0|0|" + ",".join(self.areas))

    def chat_arealist(self, conn, fields):
        area, rooms = self.find(self.areas, fields[4])
        records = "#".join(room.record(i) for i, room in enumerate((rooms or {}).values(), 1))
        conn.send("CHAT|AREALIST|0|%s|%s" % (area or fields[4].strip(), records))

    def chat_join(self, conn, fields):
        area, rooms = self.find(self.areas, fields[2])
        name, room = self.find(rooms or {}, fields[3])
        if room is None:
            return conn.send("CHAT|JOIN|FAIL|0|MISSING")
        if room.entry_password and fields[4] != room.entry_password:
            return conn.send("CHAT|JOIN|FAIL|0|ENTRY")
        if conn.room is not room:
            if len(room.members) >= room.capacity:
                return conn.send("CHAT|JOIN|FAIL|0|FULL")
            self.leave_room(conn, conn.nick + " has left the room.")
            room.members.append(conn)
            conn.room, conn.text_authorized = room, False
            self.to_room(room, "CHAT|ENTER|%s|0|%s has entered the room." % (conn.nick, conn.nick), skip=conn)
        conn.send("CHAT|JOIN|SUCCESS|%s|%s" % (area, name))
        conn.send("CHAT|NAMES|0|0|" + ",".join(member.nick for member in room.members))

    def chat_leave(self, conn, fields):
        self.leave_room(conn, conn.nick + " has left the room.")

    def chat_send(self, conn, fields):
        if conn.room is None:
            return conn.send("CHAT|NOWRITE|0|0|You are not in a chat room.")
        if conn.room.text_password and not conn.text_authorized:
            return conn.send("CHAT|NOWRITE|0|0|This room needs its TEXT password before you can chat in it.")
        self.to_room(conn.room, "CHAT|FROM|%s|0|%s" % (conn.nick, fields[4]))

    def chat_textauth(self, conn, fields):
        room = conn.room
        conn.text_authorized = room is not None and fields[4] == room.text_password
        conn.send("CHAT|TEXTAUTH|" + ("SUCCESS" if conn.text_authorized else "FAIL"))

    def chat_create(self, conn, fields):
        area, rooms = self.find(self.areas, fields[2])
        name = fields[4].strip()
        if rooms is None:
            return conn.send("CHAT|CREATE|FAIL|%s|MISSING" % fields[2])
        if not name or any(mark in name for mark in ",#|"):
            return conn.send("CHAT|CREATE|FAIL|%s|REQUIREMENTS" % area)
        if self.find(rooms, name)[1] is not None:
            return conn.send("CHAT|CREATE|FAIL|%s|ALREADYEXISTS" % area)
        kind = "PRIVATE" if fields[3].upper() == "PRIVATE" else "MEMBER"
        rooms[name] = Room(name, kind, 25, owner=conn.nick)
        conn.send("CHAT|CREATE|SUCCESS|%s|%s" % (area, name))

    def chat_mod(self, conn, fields):
        action, target_name = fields[3].upper(), fields[4].strip()
        if conn.member_id.lower() not in self.admins:
            return conn.send("CHAT|MOD|FAIL|%s|AUTH" % action)
        target = self.online.get(target_name.lower())
        if action != "KICK" or target is None or conn.room is None or target.room is not conn.room:
            return conn.send("CHAT|MOD|FAIL|%s|%s" % (action, target_name))
        target.send("CHAT|NOTICE|0|0|You were removed from %s by a moderator." % conn.room.name)
        self.leave_room(target, target.nick + " was removed from the room.")
        conn.send("CHAT|MOD|SUCCESS|KICK|" + target.nick)

    def user_getinfo(self, conn, fields):
        name = fields[4].strip()
        member = self.online.get(name.lower())
        member_id = member.member_id if member else name
        if member_id.lower() not in self.passwords:
            member_id = "N/A"
        profile = self.profiles.get(member_id.lower(), {})
        for field in ("CITYSTATE", "INTERESTS"):
            conn.send("USER|GETINFO|%s,%s|%s|%s" % (member_id, name, field, profile.get(field, "")))

    def user_setinfo(self, conn, fields):
        field = fields[3].upper()
        if field in ("CITYSTATE", "INTERESTS"):
            self.profiles.setdefault(conn.member_id.lower(), {})[field] = fields[4].replace("|", "/")
            conn.send("USER|SETINFO|SUCCESS")

    def user_nick(self, conn, fields):
        new_nick = fields[4].strip()
        if not NAME_RULE.match(new_nick):
            return conn.send("USER|NICK|FAIL|0|REQUIREMENTS")
        holder = self.online.get(new_nick.lower())
        registered = new_nick.lower() in self.passwords and new_nick.lower() != conn.member_id.lower()
        if (holder is not None and holder is not conn) or registered:
            return conn.send("USER|NICK|FAIL|0|ALREADYEXISTS")
        old_nick = conn.nick
        del self.online[old_nick.lower()]
        self.online[new_nick.lower()] = conn
        conn.nick = new_nick
        if conn.room is not None:
            self.to_room(conn.room, "CHAT|LEAVE|%s|0|%s is now known as %s." % (old_nick, old_nick, new_nick), skip=conn)
            self.to_room(conn.room, "CHAT|ENTER|%s|0|%s has entered the room." % (new_nick, new_nick), skip=conn)
        conn.send("USER|NICK|SUCCESS|0|" + new_nick)

    def user_alert(self, conn, fields):
        alert_type = fields[3].upper()
        print("ALERT %s from %s: %s" % (alert_type, conn.nick, fields[4]), flush=True)
        conn.send("USER|ALERT|SUCCESS|" + alert_type)

    def imsg_send(self, conn, fields):
        recipient = self.online.get(fields[2].strip().lower())
        if recipient is None:
            return conn.send("IMSG|FAIL|0|0|%s is not signed on right now." % fields[2].strip())
        recipient.send("IMSG|FROM|%s|0|%s" % (conn.nick, fields[4]))


class Connection(socketserver.StreamRequestHandler):
    def setup(self):
        super().setup()
        self.send_lock = threading.Lock()
        self.member_id, self.nick, self.room, self.text_authorized = None, "", None, False

    def send(self, line):
        with self.send_lock:
            try:
                self.wfile.write((line + "\n").encode("utf-8"))
                self.wfile.flush()
            except OSError:
                pass

    def handle(self):
        try:
            for raw in self.rfile:
                line = raw.decode("utf-8", "replace").rstrip("\r\n")
                if line:
                    self.server.service.handle(self, line)
        except OSError:
            pass
        finally:
            self.server.service.drop(self)


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    parser = argparse.ArgumentParser(description="Stand-in chat service for ProdigyCommunicatorRebuild.")
    parser.add_argument("--port", type=int, default=int(os.environ.get("PRODIGY_SERVER_PORT") or 7000))
    parser.add_argument("--admin", action="append", default=[], metavar="NAME", help="an ID that may moderate")
    args = parser.parse_args()
    try:
        server = Server(("127.0.0.1", args.port), Connection)
    except OSError as error:
        raise SystemExit("Stand-in chat service: 127.0.0.1:%d is taken (%s)" % (args.port, error.strerror))
    with server:
        server.service = ChatService(args.admin)
        print("Stand-in chat service listening on 127.0.0.1:%d" % args.port, flush=True)
        server.serve_forever()


if __name__ == "__main__":
    main()
