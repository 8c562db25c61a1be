''' <summary>
''' Members take implicit values from zero in declared order.
''' </summary>
Public Enum WatermarkEffect
    Fixed
    Moving
    Wave
End Enum

''' <summary>
''' Members take implicit values from zero in declared order.
''' </summary>
Public Enum WatermarkMode
    Basic
    Distributed
    Strong
End Enum
