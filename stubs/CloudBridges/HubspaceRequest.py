#!/usr/bin/python3
# Stand-in for the Hubspace bridge, the Python script through which the plugin reaches the Hubspace (Afero) cloud: it
# keeps the account's lights, switches and outlets and answers the plugin over the plugin's broker (Debian's
# python3-paho-mqtt).
# Usage: python3 HubspaceRequest.py <user> <inverted password> <broker> <port> [<broker user> <inverted broker password>]
# There is no cloud here: the account is HubspaceRequest.json beside the script, {"user":..,"password":..,"meta":[..],
# "attributes":[..]} with the devices' meta data in the shape of HubspaceData.vb (HubspaceMetaData) and their
# attributes in that of HubspaceAttributes, read afresh for every request, so an edit of the file is a device changing.
# Requests come on Hubspace/request as one quoted string: "Meta" and "Attributes" answer the two lists on Hubspace/Meta
# and Hubspace/Attributes, "Write,<device id>,<attribute id>,<hex data>" sets the attribute and is written back to the
# file, "Start" logs in and "Exit" ends the bridge. Hubspace/LWT carries {"Online":true,"pid":<pid>} once logged in and
# {"Online":false,"pid":<pid>} when the bridge ends.
import json
import os
import sys
import time

import paho.mqtt.client as mqtt

ACCOUNT = os.path.join(os.path.dirname(os.path.abspath(__file__)), "HubspaceRequest.json")
PID = os.getpid()


def invert(s):
    # The plugin sends passwords with each byte inverted to seven bits; doing it again gives them back.
    return bytes((b ^ 0xFF) & 0x7F for b in s.encode()).decode()


def lwt(online):
    return json.dumps({"Online": online, "pid": PID}, separators=(",", ":"))


def decode(meta, key, data):
    # The data is hex: six digits of colour for color-rgb, two bytes low byte first for color-temperature and
    # presets, one byte for everything else.
    for function in meta["description"]["functions"]:
        for value in function.get("values", []):
            if any(v["key"] == key for v in value.get("deviceValues", [])):
                if function["functionClass"] == "color-rgb":
                    return data
                if function["functionClass"] == "color-temperature" or function.get("functionInstance") == "preset":
                    return str(int.from_bytes(bytes.fromhex(data), "little"))
    return str(int(data, 16))


def write(account, device_id, key, data):
    meta = next(m for m in account["meta"] if m["id"] == device_id)
    device = next(d for d in account["attributes"] if d["deviceID"] == device_id)
    attribute = next(a for a in device["attributes"] if str(a["id"]) == key)
    attribute.update(data=data, value=decode(meta, key, data), updatedTimestamp=int(time.time() * 1000))


def on_connect(client, userdata, flags, rc):
    client.subscribe("Hubspace/request")


def on_message(client, userdata, message):
    request = message.payload.decode().strip().strip('"').split(",")
    if request[0] == "Exit":
        client.publish("Hubspace/LWT", lwt(False))
        client.disconnect()
        return
    try:
        with open(ACCOUNT) as f:
            account = json.load(f)
        if account.get("user") != USER or account.get("password") != PASSWORD:
            client.publish("Hubspace/Meta", "Login failed for " + USER)
        elif request[0] == "Start":
            client.publish("Hubspace/LWT", lwt(True))
        elif request[0] == "Meta":
            client.publish("Hubspace/Meta", json.dumps(account["meta"]))
        elif request[0] == "Attributes":
            client.publish("Hubspace/Attributes", json.dumps(account["attributes"]))
        elif request[0] == "Write":
            write(account, request[1], request[2], request[3])
            with open(ACCOUNT + ".new", "w") as f:  # replaced whole, so a reader never sees half a file
                json.dump(account, f, indent=2)
            os.replace(ACCOUNT + ".new", ACCOUNT)
    except Exception as ex:
        client.publish("Hubspace/Meta", "Request " + ",".join(request) + " failed: " + repr(ex))


USER, PASSWORD = sys.argv[1], invert(sys.argv[2])
bridge = mqtt.Client("HubspaceRequest-%d" % PID)
if len(sys.argv) > 6:
    bridge.username_pw_set(sys.argv[5], invert(sys.argv[6]))
bridge.will_set("Hubspace/LWT", lwt(False))
bridge.on_connect = on_connect
bridge.on_message = on_message
bridge.connect(sys.argv[3], int(sys.argv[4]))
bridge.loop_forever()
