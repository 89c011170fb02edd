''' <summary>
''' Activation outcomes: OK is 0, and three failure states are numbered 1 to 3.
''' </summary>
Public Enum enumSoftwareActivationStatus
    OK
    ActivationKeyNotValid
    CdKeyNotValid
    PeriodExpired
End Enum
