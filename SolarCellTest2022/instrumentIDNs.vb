''' <summary>
''' Identity numbers that the SMUs answer to GetIDN, as named by clsInstrumentInfo.instrType.
''' </summary>
Public Enum instrumentIDNs
    SMU1C = 1000009
    SMU8C = 1000010
    SMU2x8C = 1000011
    SMU3x8C = 1000012
    SMU4x8C = 1000013
End Enum
