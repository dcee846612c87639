Public Class clsInstrumentInfo
    Public Property COM As String
    Public Property IDN As Long
    ''' <summary>
    ''' Display name for the identity number read from the instrument. Any number not listed,
    ''' including the default zero, shows as "?".
    ''' </summary>
    ReadOnly Property instrType As String
        Get
            Select Case IDN
                Case 1000009
                    Return "1CH SMU"
                Case 1000010
                    Return "8CH SMU"
                Case 1000011
                    Return "2x8CH SMU"
                Case 1000012
                    Return "3x8CH SMU"
                Case 1000013
                    Return "4x8CH SMU"
                Case Else
                    Return "?"
            End Select
        End Get
    End Property
End Class
