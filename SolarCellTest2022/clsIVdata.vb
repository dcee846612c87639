' Holds an IV measurement's points, owning channel and derived figures; the constructor stamps
' each object with its local creation time.
Imports System.Windows

Public Class clsIVdata
    Property dataPoints As New List(Of Point)
    Property owner As clsChannelVM
    Property Voc As Double
    Property Isc As Double
    Property Jsc As Double
    Property PCE As Double
    Property FF As Double
    Property MPPV As Double
    Property MPPI As Double
    Property timeStamp As Date

    Public Sub New()
        timeStamp = Now
    End Sub

End Class
