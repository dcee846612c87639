''' <summary>
''' Names the five measurement kinds: IV, MPP, LampPower and two TempHum variants.
''' </summary>
Public Enum eMeasurementType
    IV
    MPP
    TempHum
    LampPower
    TempHumGaltec
End Enum
