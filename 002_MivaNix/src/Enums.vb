''' <summary>
''' The eight syslog severity levels; a lower value is more severe.
''' </summary>
Public Enum SyslogSeverity
    Emergency = 0
    Alert = 1
    Critical = 2
    [Error] = 3
    Warning = 4
    Notice = 5
    Informational = 6
    Debug = 7
End Enum

Public Enum TaskType
    taskTypeGetSystemInfo
    taskTypeDeviceUpdate
End Enum

Public Enum AMCTaskResultCode
    Success
    Failed
End Enum

''' <summary>
''' How clsDevDBView groups devices; IPv4Address gives each address its own group.
''' </summary>
Public Enum amcGroupKeys
    DeviceType
    IPv4SubnetClassC
    IPv4SubnetClassB
    IPv4Address
End Enum

''' <summary>
''' The syslog severity of a <see cref="MessageEntry" />.
''' </summary>
Public Enum MessageEntryType
    Emergency = 0
    Alert = 1
    Critical = 2
    [Error] = 3
    Warning = 4
    Notice = 5
    Informational = 6
    Debug = 7
End Enum

''' <summary>
''' The syslog facility of a <see cref="MessageEntry" />.
''' </summary>
Public Enum MessageEntryFacility
    Kernel = 0
    User = 1
    Mail = 2
    Daemon = 3
    Auth = 4
    Syslog = 5
    Printer = 6
    News = 7
    Uucp = 8
    Clock = 9
    AuthPriv = 10
    Ftp = 11
    Ntp = 12
    Audit = 13
    Alert = 14
    Cron = 15
    Local0 = 16
    Local1 = 17
    Local2 = 18
    Local3 = 19
    Local4 = 20
    Local5 = 21
    Local6 = 22
    Local7 = 23
End Enum
