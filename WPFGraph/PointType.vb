''' <summary>
''' The marker that the DrawPolyLine overload with markers draws at each point.
''' </summary>
Public Enum PointType
    Circle
    FilledCircle
    Square
    FilledSquare
End Enum
