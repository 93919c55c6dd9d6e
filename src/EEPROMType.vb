''' <summary>
''' The ways to a device's EEPROM, as GetEEPROMType gives them for a device ID.
''' </summary>
Public Enum EEPROMType
    UNKNOWN = 0
    PCI_CARDBUS = 1
    PCI_CARDBUS_GPIO = 2
    PCI_1394 = 3
    PCI4410 = 4
End Enum
