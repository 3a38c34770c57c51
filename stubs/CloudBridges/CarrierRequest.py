#!/usr/bin/python3
# Stand-in for CarrierRequest.py, the Python bridge through which the plugin reaches the Carrier Infinity cloud: it
# keeps the account's thermostats and answers the plugin over the plugin's broker (Debian's python3-paho-mqtt).
# Usage: python3 CarrierRequest.py <user> <inverted password> <broker> <port> [<broker user> <inverted broker password>]
# There is no cloud here: the account is CarrierRequest.json beside the script, {"user":..,"password":..,"devices":[..]}
# with the devices in the shape of clsCarrierInfinity.vb (CarrierTelemetry), read afresh for every request, so an edit
# of the file is the equipment changing. Requests come on Carrier/Request as one quoted string: "Telemetry" answers the
# devices on Carrier/Telemetry, "Write,<function>,<thermostat>,..." changes the thermostat and is written back to the
# file, "Start" logs in and "Exit" ends the bridge. Carrier/LWT carries {"Online":true,"pid":<pid>} once logged in and
# {"Online":false,"pid":<pid>} when the bridge ends.
import json
import os
import sys
import time

import paho.mqtt.client as mqtt

ACCOUNT = os.path.join(os.path.dirname(os.path.abspath(__file__)), "CarrierRequest.json")
PID = os.getpid()


def invert(s):
    # The plugin sends passwords with each byte inverted to seven bits; doing it again gives them back.
    return bytes((b ^ 0xFF) & 0x7F for b in s.encode()).decode()


def load():
    with open(ACCOUNT) as f:
        return json.load(f)


def save(account):
    with open(ACCOUNT + ".new", "w") as f:  # replaced whole, so a reader never sees half a file
        json.dump(account, f, indent=2)
    os.replace(ACCOUNT + ".new", ACCOUNT)


def zone_of(device, api_id):
    for i, zone in enumerate(device["config"]["zones"]):
        if zone["api_id"] == api_id:
            return zone, device["status"]["zones"][i]
    raise KeyError("no zone " + api_id)


def activity(zone, api_id):
    for item in zone["activities"]:
        if item["api_id"] == api_id:
            return item
    raise KeyError("no activity " + api_id)


def follow(zone, status, api_id, until):
    # The zone runs the given activity; its status shows the activity's set points and fan.
    current = activity(zone, api_id)
    zone["current_activity"] = dict(current)
    status.update(current_activity=api_id, fan=current["fan"], heat_set_point=current["heat_set_point"],
                  cool_set_point=current["cool_set_point"], hold=zone["hold"], hold_until=until)
    zone["hold_until"] = until


def write(account, parms):
    function, device = parms[0], account["devices"][int(parms[1])]
    if function == "set_config_mode":
        device["config"]["mode"] = device["status"]["mode"] = parms[2]
        return
    zone, status = zone_of(device, parms[2])
    if function == "set_config_manual_activity":
        manual = activity(zone, "manual")
        # "off" is how a fan on auto is written.
        manual.update(heat_set_point=float(parms[3]), cool_set_point=float(parms[4]),
                      fan="auto" if parms[5] == "off" else parms[5])
        zone["hold"], zone["hold_activity"] = True, "manual"
        follow(zone, status, "manual", None)
    elif function == "set_config_hold":
        zone["hold"], zone["hold_activity"] = True, parms[3]
        # A time of day ends the hold then; anything else holds until resumed.
        until = parms[4] if len(parms) > 4 and len(parms[4]) == 5 and parms[4][2] == ":" else None
        follow(zone, status, parms[3], until)
    elif function == "resume_schedule":
        zone["hold"], zone["hold_activity"] = False, None
        follow(zone, status, zone.get("schedule_activity", zone["activities"][0]["api_id"]), None)
    else:
        raise KeyError("unknown function " + function)


def on_connect(client, userdata, flags, rc):
    client.subscribe("Carrier/Request")


def on_message(client, userdata, message):
    request = message.payload.decode().strip().strip('"').split(",")
    if request[0] == "Exit":
        client.publish("Carrier/LWT", json.dumps({"Online": False, "pid": PID}, separators=(",", ":")))
        client.disconnect()
        return
    try:
        account = load()
        if account.get("user") != USER or account.get("password") != PASSWORD:
            client.publish("Carrier/Telemetry", "Login failed for " + USER)
        elif request[0] == "Start":
            client.publish("Carrier/LWT", json.dumps({"Online": True, "pid": PID}, separators=(",", ":")))
        elif request[0] == "Telemetry":
            stamp = time.strftime("%Y-%m-%dT%H:%M:%S")
            for device in account["devices"]:
                device["status"]["time_stamp"] = device["config"]["time_stamp"] = stamp
            client.publish("Carrier/Telemetry", json.dumps({"devices": account["devices"]}))
        elif request[0] == "Write":
            write(account, request[1:])
            save(account)
    except Exception as ex:
        client.publish("Carrier/Telemetry", "Request " + ",".join(request) + " failed: " + str(ex))


USER, PASSWORD = sys.argv[1], invert(sys.argv[2])
bridge = mqtt.Client("CarrierRequest-%d" % PID)
if len(sys.argv) > 6:
    bridge.username_pw_set(sys.argv[5], invert(sys.argv[6]))
bridge.will_set("Carrier/LWT", json.dumps({"Online": False, "pid": PID}, separators=(",", ":")))
bridge.on_connect = on_connect
bridge.on_message = on_message
bridge.connect(sys.argv[3], int(sys.argv[4]))
bridge.loop_forever()
