''' <summary>
''' Turns a clsIVdata into display text, with each figure starting as "-". loadFrom copies the
''' owner, source and timestamp, then formats each nonzero value with fixed decimals in the current
''' culture; for example, a PCE of 12.34567 with "f3" gives "12.346". A zero value keeps the text
''' already there.
''' </summary>
Public Class clsIVparam
    Public Property PCE As String = "-"
    Public Property Voc As String = "-"
    Public Property Isc As String = "-"
    Public Property Jsc As String = "-"
    Public Property FF As String = "-"
    Public Property Owner As clsChannelVM
    Public Property iv As clsIVdata
    Public Property MPPV As String = "-"
    Public Property MPPI As String = "-"
    Public Property timeStamp As Date

    Public Sub loadFrom(iv As clsIVdata)
        With iv
            _Owner = iv.owner
            _iv = iv

            If .PCE <> 0 Then _PCE = iv.PCE.ToString("f3")
            If .Voc <> 0 Then _Voc = iv.Voc.ToString("f4")
            If .Isc <> 0 Then _Isc = iv.Isc.ToString("f4")
            If .Jsc <> 0 Then _Jsc = iv.Jsc.ToString("f4")
            If .FF <> 0 Then _FF = iv.FF.ToString("f2")
            If .MPPV <> 0 Then _MPPV = iv.MPPV.ToString("f4")
            If .MPPI <> 0 Then _MPPI = iv.MPPI.ToString("f4")

            _timeStamp = iv.timeStamp

        End With

    End Sub
End Class
