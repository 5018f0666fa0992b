''' <summary>
''' Length units, numbered from zero; no other values are defined.
''' </summary>
Public Enum MeasurementUnit
    Meters = 0
    Feet = 1
    Inches = 2
End Enum
