#!/usr/bin/python3
# Stand-in for OmnilogicRequest.py, the Python bridge through which the plugin reaches Hayward's OmniLogic cloud: it
# keeps the account's pool controller and answers the plugin over the plugin's broker (Debian's python3-paho-mqtt).
# Usage: python3 OmnilogicRequest.py <user> <inverted password> <broker> <port> [<broker user> <inverted broker password>]
# There is no cloud here: the account is OmnilogicRequest.json beside the script, {"user":..,"password":..,"devices":
# [..]} with the backyards in the shape of OmnilogicTelemetry.vb (OmnilogicTelemetry), read afresh for every request, so
# an edit of the file is the equipment changing. Requests come on Omnilogic/Request as one quoted string: "Telemetry"
# answers the backyards on Omnilogic/Telemetry, "Write,<function>,<backyard>,<bow>,..." changes the equipment and is
# written back to the file, "Start" logs in and "Exit" ends the bridge. Omnilogic/LWT carries {"Online":true,
# "pid":<pid>} once logged in and {"Online":false,"pid":<pid>} when the bridge ends.
import json
import os
import sys
import time

import paho.mqtt.client as mqtt

ACCOUNT = os.path.join(os.path.dirname(os.path.abspath(__file__)), "OmnilogicRequest.json")
PID = os.getpid()


def invert(s):
    # The plugin sends passwords with each byte inverted to seven bits; doing it again gives them back.
    return bytes((b ^ 0xFF) & 0x7F for b in s.encode()).decode()


def lwt(online):
    return json.dumps({"Online": online, "pid": PID}, separators=(",", ":"))


def equipment(bow, system_id):
    # Every piece of equipment of a body of water with its state and speed keys.
    items = [(bow["Filter"], "filterState", "filterSpeed")]
    items += [(pump, "pumpState", "pumpSpeed") for pump in bow.get("Pumps") or []]
    items += [(relay, "relayState", None) for relay in bow.get("Relays") or []]
    items += [(light, "lightState", None) for light in bow.get("Lights") or []]
    for item in items:
        if item[0]["systemId"] == system_id:
            return item
    raise KeyError("no equipment " + system_id)


def heater(bow, system_id):
    for item in bow["Heaters"]:
        if item["Operation"]["VirtualHeater"]["systemId"] == system_id:
            return item
    raise KeyError("no heater " + system_id)


def write(account, parms):
    function = parms[0]
    backyard = next(d for d in account["devices"] if d["systemId"] == parms[1])
    bow = next(b for b in backyard["BOWS"] if b["systemId"] == parms[2])
    if function == "set_heater_onoff":
        heater(bow, parms[3])["heaterState"] = str(int(float(parms[4])))
    elif function == "set_heater_temperature":
        heater(bow, parms[3])["Operation"]["VirtualHeater"]["Current-Set-Point"] = str(int(float(parms[4])))
    elif function == "set_relay_valve":
        item, state, speed = equipment(bow, parms[3])
        item[state] = parms[4]
    elif function == "set_pump_speed":
        item, state, speed = equipment(bow, parms[3])
        item[speed] = str(int(float(parms[4])))
        item[state] = "0" if float(parms[4]) == 0 else "1"
    elif function == "set_spillover_speed":
        bow["spilloverSpeed"] = parms[3]
    elif function == "set_superchlorination":
        bow["Chlorinator"]["scMode"] = parms[4]
    elif function in ("set_lightshow", "set_lightshowv2"):
        light, state, speed = equipment(bow, parms[3])
        light.update(currentShow=parms[4], lightState="1")
        if function == "set_lightshowv2":
            light.update(speed=parms[5], brightness=parms[6])
    elif function == "set_group_onoff":
        next(g for g in bow["Groups"] if g["systemId"] == parms[3])["groupState"] = parms[4]
    else:
        raise KeyError("unknown function " + function)


def on_connect(client, userdata, flags, rc):
    client.subscribe("Omnilogic/Request")


def on_message(client, userdata, message):
    request = message.payload.decode().strip().strip('"').split(",")
    if request[0] == "Exit":
        client.publish("Omnilogic/LWT", lwt(False))
        client.disconnect()
        return
    try:
        with open(ACCOUNT) as f:
            account = json.load(f)
        if account.get("user") != USER or account.get("password") != PASSWORD:
            client.publish("Omnilogic/Telemetry", "Login failed for " + USER)
        elif request[0] == "Start":
            client.publish("Omnilogic/LWT", lwt(True))
        elif request[0] == "Telemetry":
            for backyard in account["devices"]:
                backyard["datetime"] = time.strftime("%Y-%m-%dT%H:%M:%S")
            client.publish("Omnilogic/Telemetry", json.dumps({"devices": account["devices"]}))
        elif request[0] == "Write":
            write(account, request[1:])
            with open(ACCOUNT + ".new", "w") as f:  # replaced whole, so a reader never sees half a file
                json.dump(account, f, indent=2)
            os.replace(ACCOUNT + ".new", ACCOUNT)
    except Exception as ex:
        client.publish("Omnilogic/Telemetry", "Request " + ",".join(request) + " failed: " + repr(ex))


USER, PASSWORD = sys.argv[1], invert(sys.argv[2])
bridge = mqtt.Client("OmnilogicRequest-%d" % PID)
if len(sys.argv) > 6:
    bridge.username_pw_set(sys.argv[5], invert(sys.argv[6]))
bridge.will_set("Omnilogic/LWT", lwt(False))
bridge.on_connect = on_connect
bridge.on_message = on_message
bridge.connect(sys.argv[3], int(sys.argv[4]))
bridge.loop_forever()
