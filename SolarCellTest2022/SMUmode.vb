''' <summary>
''' Lists the two modes, VFIX and MPPT, that an SMU can run in.
''' </summary>
Public Enum SMUmode
    VFIX
    MPPT
End Enum
