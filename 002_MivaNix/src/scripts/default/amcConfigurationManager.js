// The default configuration manager, for devices whose management pattern names none. It reads a
// device's configuration over LWRP, one section a command, and sends a saved one back.
var sections = [
    ["IP", "global", "Global settings"],
    ["SRC", "audioSources", "Audio sources"],
    ["DST", "audioDestinations", "Audio destinations"],
    ["GPO", "gpioPorts", "GPIO ports"]
];

// Fills conf with a configuration element of format "LWRP" holding the device's lwrpCommand lines.
function ConfigurationBackup(DeviceId, conf) {
    var root = conf.CreateElement("configuration");
    root.SetAttribute("format", "LWRP");
    conf.AppendChild(root);
    for (var i = 0; i < sections.length; i++) {
        AMC.AMCProgressInformation("Reading " + sections[i][2]);
        AMC.LWRPReadConfSubset(DeviceId, sections[i][0], conf, root, sections[i][1], "lwrpCommand", sections[i][2], "");
    }
    if (root.ChildNodes.Count == 0) throw new Error("The device sent no configuration.");
}

// Sends the lwrpCommand lines of a saved configuration back to the device.
function ConfigurationRestore(DeviceId, conf) {
    var commands = conf.SelectNodes("configuration/*/lwrpCommand");
    if (commands.Count == 0) throw new Error("The file holds no configuration.");
    var lines = "";
    for (var i = 0; i < commands.Count; i++) lines += commands.Item(i).InnerText + "\r\n";
    AMC.AMCProgressInformation("Restoring " + commands.Count + " settings");
    AMC.AMCExecLWRP(DeviceId, 93, lines);
}
