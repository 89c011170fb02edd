Public Enum enumSTDProt_PacketType
    WithGPS
    WithoutGPS
End Enum

Public Enum enumSTDProt_DataType
    Alive
    Alarm
    Reading
    LogEvent
    OnlyTask  'It is a Alive package that can request a task
    Unknown = 999
End Enum
Public Enum enumSTDProt_AlarmType
    Panic
    ManDown
    LossVert
    LowBattery
    Unknown = 999
End Enum
Public Enum enumSTDProt_ReadingType
    Ingresso
    Uscita
    Continua
    Unknown = 999
End Enum
Public Enum enumSTDProt_LogEventType
    Shock
    UsbIN
    UsbOUT
    Unknown = 999
End Enum
