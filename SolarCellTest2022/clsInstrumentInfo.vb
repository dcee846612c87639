''' <summary>
''' Pairs a serial port name with an instrument identifier number and derives a label from it. The
''' IDN is compared with five instrumentIDNs constants, and any other value gives "?".
''' </summary>
Public Class clsInstrumentInfo
    Public Property COM As String
    Public Property IDN As Long
    ReadOnly Property instrType As String
        Get
            Select Case IDN
                Case instrumentIDNs.SMU1C
                    Return "1CH SMU"
                Case instrumentIDNs.SMU8C
                    Return "8CH SMU"
                Case instrumentIDNs.SMU2x8C
                    Return "2x8CH SMU"
                Case instrumentIDNs.SMU3x8C
                    Return "3x8CH SMU"
                Case instrumentIDNs.SMU4x8C
                    Return "4x8CH SMU"
                Case Else
                    Return "?"
            End Select
        End Get
    End Property
End Class
