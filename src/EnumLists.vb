Public Enum StimulusType
    None = -1
    LowPassStep = 0
    Frequency = 1
    ConversionOrPlacement = 2
End Enum

Public Enum Velocity
    Feet = 1
    Inches = 2
End Enum

Public Enum DistanceToTimeUnits
    Feet = 1
    Inches = 2
End Enum

Public Enum TimeReturnType
    Ohms = 0
    Rho = 1

End Enum

''' <summary>
''' Kept apart from VNAErrors, though both use zero for NoError.
''' </summary>
Public Enum ErrorCode

    NoError = 0
    InstrumentCommunicationError = 1
    FileError = 2
End Enum

Public Enum MeasurementType
    TransferImpedance = 0
    ScreeningAttenuation = 1
    CouplingAttenuation = 2
    ZopenZshortImpedance = 3
End Enum

''' <summary>
''' Starts at 1, so a BalancedMode left at its default 0 matches no member.
''' </summary>
Public Enum BalancedMode
    BalancedBalanced = 1
    SingleEndedBalanced = 2
    SingleSingleBalanced = 3
End Enum

Public Enum DisplayFormat
    LinMag = 0
    LogMag = 1
    Phase = 2
    UnwrappedPhase = 3
    Imaginary = 4
    Real = 5
    Polar = 6
    Smith = 7
    SWR = 8
    GroupDelay = 9
    SmithAdmittance = 10
    Celsius = 11
    Fahrenheit = 12
    Kelvin = 13
End Enum

''' <summary>
''' Same names carry other values than in FrequencyReturnType, e.g. LogMagDegrees is 1 here but 0
''' there, so map between them by name.
''' </summary>
Public Enum DataFormat
    LinMagDegrees = 0
    LogMagDegrees = 1
    RealImag = 2
    Auto = 3
End Enum

Public Enum FrequencyReturnType
    LogMagDegrees = 0
    RealImag = 1
End Enum

''' <summary>
''' Bit flags: members combine with Or, e.g. Stimulus Or Window gives 5, and DisableAll is the empty
''' set.
''' </summary>
<Flags()>
Public Enum TransformCoupling
    DisableAll = 0
    Stimulus = 1
    State = 2
    Window = 4
    Mode = 8
    DistanceMarkerUnits = 16
End Enum

''' <summary>
''' The hundreds digit encodes the mode pair (1 dd, 2 cd, 3 dc, 4 cc) and the last two digits the
''' ports, e.g. Scd12 is 212.
''' </summary>
Public Enum BalMeasurement
    Sdd21 = 121
    Sdd12 = 112
    Sdd22 = 122
    Sdd11 = 111
    Scd21 = 221
    Scd12 = 212
    Scd22 = 222
    Scd11 = 211
    Sdc21 = 321
    Sdc12 = 312
    Sdc22 = 322
    Sdc11 = 311
    Scc21 = 421
    Scc12 = 412
    Scc22 = 422
    Scc11 = 411
    Sdd43 = 143
    Sdd34 = 134
    Sdd44 = 144
    Sdd33 = 133
    Scd43 = 243
    Scd34 = 234
    Scd44 = 244
    Scd33 = 233
    Sdc43 = 343
    Sdc34 = 334
    Sdc44 = 344
    Sdc33 = 333
    Scc43 = 443
    Scc34 = 434
    Scc44 = 444
    Scc33 = 433
End Enum

Public Enum FilterMode
    Full = 0
    Valid = 1
    Same = 2

End Enum
