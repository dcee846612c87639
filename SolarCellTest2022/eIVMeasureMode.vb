''' <summary>
''' Sweep direction of an IV scan, in the order of clsMainVM.ivScanType_str, whose index is the
''' channel's ivMeasureMode.
''' </summary>
Public Enum eIVMeasureMode
    fwd = 0
    bwd = 1
    both = 2
End Enum
